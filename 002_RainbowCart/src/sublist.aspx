<%@ Page Inherits="RainbowCart.sublist" %>
