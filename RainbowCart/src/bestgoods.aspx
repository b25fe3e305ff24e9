<%@ Page Inherits="RainbowCart.bestgoods" %>
