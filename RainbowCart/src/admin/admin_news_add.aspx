<%@ Page Inherits="RainbowCart.admin_news_add" %>
