<%@ Page Inherits="RainbowCart.portal" %>
