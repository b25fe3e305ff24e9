<%@ Page Inherits="RainbowCart.admin_feedback" %>
