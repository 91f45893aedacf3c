Option Strict On
Option Explicit On

Partial Public Class Clients
End Class
