<%@ Page Inherits="RainbowCart.FAQ" %>
