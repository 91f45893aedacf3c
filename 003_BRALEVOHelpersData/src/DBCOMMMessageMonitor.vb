''' <summary>
''' The monitor named as the Processor of MessageProcessorEventArgs. The first commit holds none of its code
''' and nothing raises those events, so it has no members.
''' </summary>
Public Class DBCOMMMessageMonitor
End Class
