<%@ Page Inherits="RainbowCart.admin_message" %>
