<%@ Page Inherits="RainbowCart.forgot" %>
