<%@ Page Inherits="RainbowCart.admin_mail" %>
