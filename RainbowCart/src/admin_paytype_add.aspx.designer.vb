Option Strict On
Option Explicit On

Partial Public Class admin_paytype_add
End Class
