''' <summary>
''' The monitor named as the Processor of MessageProcessorEventArgs. Nothing raises those events, so it has
''' no members.
''' </summary>
Public Class DBCOMMMessageMonitor
End Class
