' Polls the NotificationMessages table on a background thread and announces due messages through a
' shared event. Each instance registers in a shared dictionary by string ID, and constructing
' another with the same ID stops and replaces the earlier one. Start launches the polling thread,
' aborting any previous one. Poll counts eligible rows and, when there are any, selects up to 100
' IDs oldest first and raises NotificationAvailableForProcessing. Stop and Dispose clear the
' keep-polling flag and abort the thread. Because the event is Shared, one handler hears every
' monitor and can tell them apart by the Monitor property of the arguments.
Imports BRALEVO.Helpers.Data
Imports BRALEVO.Helpers
Partial Public Class PendingNotificationsMonitor
    Implements IDisposable

    ''' <summary>
    ''' Keyed by monitor ID and guarded by SyncLock on itself; holds at most one monitor per ID.
    ''' </summary>
    Private Shared _allMonitors As New Dictionary(Of String, PendingNotificationsMonitor)
    Private _manager As NotificationManager
    Public ReadOnly Property NotificationManager As NotificationManager
        Get
            Return _manager
        End Get
    End Property

    ''' <summary>
    ''' The older monitor for this ID is stopped before the new one is added, so its polling thread
    ''' no longer raises events under a replaced entry.
    ''' </summary>
    Public Sub New(ByVal dda As DirectDataAccess, ByVal ID As String)
        _id = ID
        _dda = dda
        If dda Is Nothing Then
            Throw New Exception("Data access object cannot be Nothing.")
        End If
        SyncLock _allMonitors
            If _allMonitors.ContainsKey(ID) Then
                _allMonitors(ID).Stop()
                _allMonitors(ID) = Nothing
                _allMonitors.Remove(ID)
            End If
            _allMonitors.Add(ID, Me)
        End SyncLock
        Initialize()
    End Sub

    ''' <summary>
    ''' Handlers run synchronously on the polling thread, so a slow handler delays the next poll by
    ''' its own run time plus PollingInterval.
    ''' </summary>
    Public Shared Event NotificationAvailableForProcessing(ByVal sender As Object, ByRef e As NotificationMonitorEventArgs)

    Private _id As String
    Public ReadOnly Property ID As String
        Get
            Return _id
        End Get
    End Property

    Private _dda As DirectDataAccess
    Public ReadOnly Property DDA As DirectDataAccess
        Get
            Return _dda
        End Get
    End Property

    ''' <summary>
    ''' Caller-supplied object that the monitor only stores and returns.
    ''' </summary>
    Private _ctx As Object
    Public Property Context As Object
        Get
            Return _ctx
        End Get
        Set(value As Object)
            _ctx = value
        End Set
    End Property

    Private _isRunning As Boolean = False
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds passed to Thread.Sleep; the default 5000 waits five seconds between polls,
    ''' including after a failed one.
    ''' </summary>
    Public Property PollingInterval As Integer = 5000

    Private startTime As DateTime
    Private lastQueryTime As DateTime

    ''' <summary>
    ''' Returns quietly when there is no data access object, and swallows any exception, so a failed
    ''' start is visible only through IsRunning.
    ''' </summary>
    Public Sub Start()
        Try
            If DDA Is Nothing Then
                Return
            End If
            startTime = Now()
            lastQueryTime = Now()
            pollErrorCount = 0
            If polling_thread IsNot Nothing AndAlso polling_thread.IsAlive Then
                Me._keepPolling = False
                polling_thread.Abort()
                ' Waits for the old thread to end, so its PollingStopped sees _keepPolling False.
                polling_thread.Join()
            End If
            polling_thread = New Threading.Thread(AddressOf Poll)
            ' A background thread does not keep the process alive after the foreground threads
            ' end.
            polling_thread.IsBackground = True
            ' Set before Start so the new loop's first check of the flag passes.
            Me._keepPolling = True
            polling_thread.Start()
        Catch ex As Exception

        End Try
    End Sub

    Private WithEvents polling_thread As Threading.Thread
    Private pollErrorCount As Integer = 0
    Private _keepPolling As Boolean = True

    Public Sub Poll()
        Try
            Do While _keepPolling
                _isRunning = True
                Try
                    ' A row is due when it is unlocked or its lock is older than the timeout, is
                    ' not completed, has a NotifyAfter that is null or past, and has IsReady set
                    ' to 1. With a 2-hour timeout, a lock taken 3 hours ago gives DATEDIFF 3 > 2
                    ' and is eligible again, while one at exactly 2 is not. Without a timeout
                    ' value the limit is 1 hour.
                    Dim pendingNextNotificationQuery As String = "SELECT TOP 100 NotificationMessageID FROM NotificationMessages n WHERE (n.ProcessorLockTime IS NULL OR DATEDIFF(hour,ProcessorLockTime, GETDATE()) > " & BRALEVO.Helpers.ValueOrDefault(NotificationManager.ProcessorTimeoutInHours, 1).ToString & ") AND ISNULL(n.IsCompleted,0) = 0 AND ISNULL(n.NotifyAfter, GETDATE()) <= GETDATE() AND ISNULL(n.IsReady,0) = 1 ORDER BY CreatedDate ASC "
                    Dim pendingNextNotificationQueryCount As String = "SELECT COUNT(NotificationMessageID) FROM NotificationMessages n WHERE (n.ProcessorLockTime IS NULL OR DATEDIFF(hour,ProcessorLockTime, GETDATE()) > " & BRALEVO.Helpers.ValueOrDefault(NotificationManager.ProcessorTimeoutInHours, 1).ToString & ") AND ISNULL(n.IsCompleted,0) = 0 AND ISNULL(n.NotifyAfter, GETDATE()) <= GETDATE() AND ISNULL(n.IsReady,0) = 1 "
                    ' The count query runs first, so the ID query and the event are skipped when
                    ' nothing is due.
                    Dim nextCount As Integer = CInt(BRALEVO.Helpers.ValueOrDefault(DDA.ExecuteScalar(pendingNextNotificationQueryCount), 0))
                    If nextCount > 0 Then
                        ' A value that Guid.Parse rejects throws here and counts as a failed poll.
                        Dim nextNotification As List(Of Guid) = ToListOfFirstColumn(DDA.SelectData(pendingNextNotificationQuery)).ConvertAll(Function(inp) Guid.Parse(inp.ToString))
                        ' Nothing in this loop locks or completes the rows, so the same IDs come
                        ' back on the next poll unless the handlers change those columns.
                        RaiseEvent NotificationAvailableForProcessing(Me, New NotificationMonitorEventArgs() With {.MessageIDs = nextNotification, .Monitor = Me})
                    End If
                    lastQueryTime = Now
                    pollErrorCount = 0
                Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
                    ' A failed poll is tried again after the interval; 100 failures in a row stop the loop.
                    pollErrorCount += 1
                    If pollErrorCount > 100 Then
                        _keepPolling = False
                    End If
                End Try
                ' Runs after a failure as well, so an error never makes the loop spin without
                ' pausing.
                Threading.Thread.Sleep(PollingInterval)
            Loop
            _isRunning = False
        Catch aborted As Threading.ThreadAbortException
            ' The runtime raises ThreadAbortException again at the end of this handler, so the
            ' thread still ends after PollingStopped returns.
            PollingStopped()
        End Try
    End Sub

    ''' <summary>
    ''' Restarts polling only when _keepPolling is still True, that is, when the abort came from
    ''' neither Stop nor Start, since both clear the flag first.
    ''' </summary>
    Private Sub PollingStopped()
        Try
            _isRunning = False
            If _keepPolling Then
                Start()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clearing _keepPolling before Abort keeps PollingStopped from starting a new thread.
    ''' </summary>
    Public Sub [Stop]()
        Try
            _isRunning = False
            _keepPolling = False
            If polling_thread IsNot Nothing AndAlso polling_thread.IsAlive Then
                polling_thread.Abort()
            End If
        Catch ex As Exception
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Stops polling once; the disposed flag turns later calls into no-ops.
        If Not Me.disposedValue Then
            If disposing Then
                [Stop]()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
Public Class NotificationMonitorEventArgs
    Inherits EventArgs

    Public Property Monitor As PendingNotificationsMonitor
    Public Property MessageIDs As List(Of Guid)

End Class
