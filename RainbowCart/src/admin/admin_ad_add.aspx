<%@ Page Inherits="RainbowCart.admin_ad_add" %>
