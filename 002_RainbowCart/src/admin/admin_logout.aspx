<%@ Page Inherits="RainbowCart.logout" %>
