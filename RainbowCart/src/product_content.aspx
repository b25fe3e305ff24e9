<%@ Page Inherits="RainbowCart.product_content" %>
