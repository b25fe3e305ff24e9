<%@ Page Inherits="RainbowCart.admin_news" %>
