Option Strict On
Option Explicit On

Partial Public Class admin_portal
End Class
