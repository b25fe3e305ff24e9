<%@ Page Inherits="RainbowCart.admin_order" %>
