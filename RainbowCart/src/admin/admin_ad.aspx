<%@ Page Inherits="RainbowCart.admin_ad" %>
