<%@ Page Inherits="RainbowCart.admin_paytype" %>
