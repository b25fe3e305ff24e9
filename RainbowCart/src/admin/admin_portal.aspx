<%@ Page Inherits="RainbowCart.admin_portal" %>
