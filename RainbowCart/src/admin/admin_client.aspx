<%@ Page Inherits="RainbowCart.admin_client" %>
