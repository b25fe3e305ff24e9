<%@ Page Inherits="RainbowCart.admin_grade_add" %>
