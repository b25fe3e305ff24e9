<%@ Page Inherits="RainbowCart.acceptant_step" %>
