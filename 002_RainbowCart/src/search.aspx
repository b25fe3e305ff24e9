<%@ Page Inherits="RainbowCart.search" %>
