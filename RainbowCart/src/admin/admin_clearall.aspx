<%@ Page Inherits="RainbowCart.admin_clearall" %>
