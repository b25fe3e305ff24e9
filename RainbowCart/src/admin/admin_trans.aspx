<%@ Page Inherits="RainbowCart.admin_trans" %>
