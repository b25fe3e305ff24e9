<%@ Page Inherits="RainbowCart.admin_client_detail" %>
