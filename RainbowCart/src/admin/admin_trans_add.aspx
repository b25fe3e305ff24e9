<%@ Page Inherits="RainbowCart.admin_trans_add" %>
