Option Strict On
Option Explicit On

Partial Public Class admin_prod3_add
End Class
