<%@ Page Inherits="RainbowCart.admin_about_us" %>
