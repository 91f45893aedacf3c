Option Strict On
Option Explicit On


Partial Public Class dashboard
End Class
