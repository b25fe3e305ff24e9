<%@ Page Inherits="RainbowCart.admin_prod" %>
