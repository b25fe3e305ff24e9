<%@ Page Inherits="RainbowCart.default2" %>
