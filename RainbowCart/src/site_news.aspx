<%@ Page Inherits="RainbowCart.site_news" %>
