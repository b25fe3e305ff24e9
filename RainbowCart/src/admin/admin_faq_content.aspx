<%@ Page Inherits="RainbowCart.admin_faq_content" %>
