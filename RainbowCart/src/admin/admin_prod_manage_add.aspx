<%@ Page Inherits="RainbowCart.admin_prod_manage_add" %>
