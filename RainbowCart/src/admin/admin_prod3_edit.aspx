<%@ Page Inherits="RainbowCart.admin_prod3_edit" %>
