<%@ Page Inherits="RainbowCart.siteforum" %>
