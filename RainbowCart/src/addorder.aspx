<%@ Page Inherits="RainbowCart.addorder" %>
