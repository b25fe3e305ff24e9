<%@ Page Inherits="RainbowCart.admin_grade" %>
