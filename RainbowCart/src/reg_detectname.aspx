<%@ Page Inherits="RainbowCart.reg_detectname" %>
<html><body><%= message %></body></html>
