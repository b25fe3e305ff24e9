<%@ Page Inherits="RainbowCart.member" %>
