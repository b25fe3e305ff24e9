<%@ Page Inherits="RainbowCart.admin_hand" %>
