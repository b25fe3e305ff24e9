<%@ Page Inherits="RainbowCart.error" %>
