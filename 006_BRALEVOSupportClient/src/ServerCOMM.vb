' Runs a background thread that wakes every PollingInterval milliseconds and records the time of
' each pass. Initialize reads the interval from app settings, Start replaces any live thread with
' a fresh one, and Stop clears the keep-polling flag and aborts the thread. The thread and its
' callers share _keepPolling: when an abort lands while it is still True, PollingStopped calls
' Start again, so polling ends for good only through Stop or Dispose.
Imports BRALEVO.Helpers
Imports System.Threading

Public Class ServerCOMM
    Implements IDisposable

#Region "Public Member Classes"

    Public Class MessageEventArgs
        Inherits EventArgs

        Public Sub New()
        End Sub

    End Class


#End Region

#Region "Public Member Variables"
#Region "Public Events and Objects"

    Public Event MessageReceived(sender As Object, args As MessageEventArgs)

    Private _isRunning As Boolean = False
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
    End Property

    Private _PollingInterval As Long = 5000
    Public Property PollingInterval As Long
        Get
            Return _PollingInterval
        End Get
        Set(value As Long)
            _PollingInterval = value
        End Set
    End Property

#End Region
#Region "Public Subs & Functions"

    Public Sub Initialize()
        ' Falls back to 15 * 60000 = 900000 ms (15 minutes); until this runs, the field default of
        ' 5000 ms applies.
        PollingInterval = CInt(Core.ValueOrDefault(Core.GetAppSetting("Support.COMM.PollingInterval"), 15 * 60000, DefaultOnInvalidDataType:=True))
    End Sub

    Dim startTime As DateTime
    Dim lastQueryTime As DateTime
    Private WithEvents polling_thread As Thread

    Dim pollErrorCount As Integer = 0
    Public Sub Start()
        Try
            startTime = Now
            lastQueryTime = Now
            pollErrorCount = 0
            If polling_thread IsNot Nothing AndAlso polling_thread.IsAlive Then
                ' Clearing the flag before the abort keeps the old thread's PollingStopped from
                ' calling Start again.
                _keepPolling = False
                polling_thread.Abort()
                ' Waits for the old thread to end, so its PollingStopped sees _keepPolling False.
                polling_thread.Join()
            End If
            polling_thread = New Thread(AddressOf Poll)
            polling_thread.IsBackground = True
            ' Set after the old thread is gone and before the new one starts, so the loop in Poll
            ' is entered at once.
            _keepPolling = True
            polling_thread.Start()
        Catch ex As Exception
        End Try
    End Sub
    Dim _keepPolling As Boolean = True

    Public Sub Poll()
        Try
            While _keepPolling
                _isRunning = True
                lastQueryTime = Now
                pollErrorCount = 0
                ' A PollingInterval above Integer.MaxValue makes CInt throw, which ends the thread
                ' through the general Catch.
                Thread.Sleep(CInt(PollingInterval))
            End While
        Catch ex As ThreadAbortException
            ' Reached when Start or Stop aborts this thread; PollingStopped restarts only if
            ' _keepPolling is still True.
            PollingStopped()
        Catch ex As Exception
            pollErrorCount += 1
            If pollErrorCount > 100 Then
                _keepPolling = False
            End If
        End Try
    End Sub

    Public Sub MessageHandled(CommID As Guid, e As MessageEventArgs)
        Try
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PollingStopped()
        Try
            _isRunning = False
            ' Start and Stop both clear the flag before aborting, so this restart happens only for
            ' aborts raised elsewhere.
            If _keepPolling Then
                Start()
            End If
        Catch ex As Exception
        End Try
    End Sub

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

#End Region
#End Region

#Region "Protected Member Variables"
#End Region

#Region "Private Member Variables"

#End Region

#Region "Public Member Properties"
#End Region

#Region "Protected Member Properties"
#End Region

#Region "Public Member Functions"
#End Region

#Region "Protected Member Functions"
#End Region

#Region "Private Member Functions"

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag is set even on the finalizer path, so later Dispose calls skip Stop.
        If Not Me.disposedValue Then
            If disposing Then
                [Stop]()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


#End Region

End Class
