Option Strict On
Option Explicit On

Partial Public Class admin_prod2_edit
End Class
