''' <summary>
''' Carries one message-processing event's details, plus IsReceived and DeleteMessage flags, both
''' starting False, that handlers can set.
''' </summary>
Public Class MessageProcessorEventArgs
    Inherits System.EventArgs

    Public Property Processor As DBCOMMMessageMonitor
    Public Property CommID As Guid
    Public Property Time As DateTime
    Public Property Code As String
    Public Property Message As String
    Public Property IsReceived As Boolean = False
    Public Property DeleteMessage As Boolean = False

End Class
