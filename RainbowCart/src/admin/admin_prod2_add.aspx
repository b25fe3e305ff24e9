<%@ Page Inherits="RainbowCart.admin_prod2_add" %>
