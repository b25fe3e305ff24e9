<%@ Page Inherits="RainbowCart._default" %>
