<%@ Page Inherits="RainbowCart.reg_check" %>
