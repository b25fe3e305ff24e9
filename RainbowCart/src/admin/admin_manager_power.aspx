<%@ Page Inherits="RainbowCart.admin_manager_power" %>
