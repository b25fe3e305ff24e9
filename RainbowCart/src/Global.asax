<%@ Application Inherits="RainbowCart.Global_asax" %>
