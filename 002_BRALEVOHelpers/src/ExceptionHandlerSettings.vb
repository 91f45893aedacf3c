''' <summary>
''' Holds a single flag for whether errors are to be logged.
''' </summary>
Public Class ExceptionHandlerSettings
    Public Property LogErrors As Boolean
End Class
