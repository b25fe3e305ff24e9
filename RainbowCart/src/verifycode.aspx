<%@ Page Inherits="RainbowCart.verifycode" %>
