' Supplies a trace listener that accepts and discards every Write and WriteLine message.
Namespace Trace


    Public Class TraceListener
        Inherits Diagnostics.TraceListener

        Public Overrides Sub Write(message As String)

        End Sub

        Public Overrides Sub WriteLine(message As String)

        End Sub


    End Class

End Namespace
