<%@ Page Inherits="RainbowCart.admin_order_edit" %>
