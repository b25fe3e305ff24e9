<%@ Page Inherits="RainbowCart.mymsg_hand" %>
