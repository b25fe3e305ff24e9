<%@ Page Inherits="RainbowCart.admin_administrator" %>
