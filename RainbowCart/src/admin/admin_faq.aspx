<%@ Page Inherits="RainbowCart.admin_faq" %>
