<%@ Page Inherits="RainbowCart.admin_feedback_detail" %>
