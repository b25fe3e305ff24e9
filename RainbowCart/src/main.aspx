<%@ Page Inherits="RainbowCart.newgoods" %>
