<%@ Page Inherits="RainbowCart.admin_manager_detail" %>
