<%@ Page Inherits="RainbowCart.admin_paytype_add" %>
