<%@ Page Inherits="RainbowCart.admin" %>
