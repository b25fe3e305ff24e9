<%@ Page Inherits="RainbowCart.userlogin" %>
