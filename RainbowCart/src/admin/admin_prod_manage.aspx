<%@ Page Inherits="RainbowCart.admin_prod_manage" %>
