<%@ Page Inherits="RainbowCart.page" %>
