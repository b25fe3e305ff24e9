<%@ Page Inherits="RainbowCart.reg_preview" %>
