Option Strict On
Option Explicit On

Partial Public Class PortalValues_js
End Class
