Option Strict On
Option Explicit On

Partial Public Class AccessDenied
End Class
