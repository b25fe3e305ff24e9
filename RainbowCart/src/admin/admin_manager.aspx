<%@ Page Inherits="RainbowCart.admin_manager" %>
