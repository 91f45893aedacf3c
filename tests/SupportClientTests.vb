Imports NUnit.Framework
Imports BRALEVO.Support.Client

<TestFixture>
Public Class SupportClientTests
    <Test>
    Public Sub ServerCOMMStartRunsUntilStop()
        Using comm As New ServerCOMM()
            comm.Initialize()
            Assert.That(comm.PollingInterval, [Is].EqualTo(100))
            comm.Start()
            ' Polls IsRunning every 20 ms for up to 2000 ms, so Start may return before the loop
            ' is actually running.
            Assert.That(New Constraints.ActualValueDelegate(Of Boolean)(Function() comm.IsRunning), [Is].True.After(2000, 20))
            comm.Stop()
            ' Checked at once, without waiting, so Stop must not return until running has ended.
            Assert.That(comm.IsRunning, [Is].False)
        End Using
    End Sub

    <Test>
    Public Sub TraceListenerRegisteredInConfigurationTakesTraceOutput()
        ' Exactly one listener of this type must be present; none or a duplicate fails here.
        Assert.That(System.Diagnostics.Trace.Listeners.OfType(Of BRALEVO.Support.Client.Trace.TraceListener).Count, [Is].EqualTo(1))
        System.Diagnostics.Trace.WriteLine("to the support client")
        System.Diagnostics.Trace.Write("and once more")
    End Sub
End Class
