<%@ Page Inherits="RainbowCart.shoppingcart" %>
