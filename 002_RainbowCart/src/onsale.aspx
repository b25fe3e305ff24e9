<%@ Page Inherits="RainbowCart.onsale" %>
