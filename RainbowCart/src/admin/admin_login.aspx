<%@ Page Inherits="RainbowCart.admin_login" %>
