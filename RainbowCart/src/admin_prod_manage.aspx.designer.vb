Option Strict On
Option Explicit On

Partial Public Class admin_prod_manage
End Class
