<%@ Page Inherits="RainbowCart.admin_config" %>
