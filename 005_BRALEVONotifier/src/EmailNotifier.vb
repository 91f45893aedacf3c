' Sends one stored notification message by email and keeps at most one live EmailNotifier per
' message ID in the process. The constructor registers the instance in a shared dictionary and
' throws on a duplicate ID. Dispose removes the entry, so a notifier must be disposed before
' another can take the same message. Notify loads the message row through the manager's data
' access when none was set, reads recipient, subject and body, and passes them to
' Emailer.SendEmail, reporting the outcome as a NotificationResult.
Imports BRALEVO.Helpers.Data
Imports BRALEVO.Notifier.NotificationManager
Imports BRALEVO.Helpers
Public Class EmailNotifier
    Implements INotifier
    Implements IDisposable

    ''' <summary>
    ''' Process-wide registry of live notifiers keyed by message ID. Every read and write goes
    ''' through SyncLock on the dictionary itself, which also serves as the lock object.
    ''' </summary>
    Private Shared _allnotifiers As New Dictionary(Of Guid, EmailNotifier)

    Private _lockTime As DateTime

    Public ReadOnly Property Method As NotificationManager.NotificationMethod Implements INotifier.Method
        Get
            Return NotificationManager.NotificationMethod.Email
        End Get
    End Property

    Public ReadOnly Property LockTime As DateTime Implements INotifier.LockTime
        Get
            Return _lockTime
        End Get
    End Property

    ''' <summary>
    ''' Starts as an empty settings object, but the constructor replaces it with whatever value it
    ''' is given.
    ''' </summary>
    Private _Settings As New EmailNotifierSettings
    Public Property Settings As EmailNotifierSettings
        Get
            Return _Settings
        End Get
        Set(value As EmailNotifierSettings)
            _Settings = value
        End Set
    End Property

    Private _messageid As Guid
    Public ReadOnly Property MessageID As Guid Implements INotifier.MessageID
        Get
            Return _messageid
        End Get
    End Property

    Private _manager As NotificationManager
    Public ReadOnly Property Manager As NotificationManager
        Get
            Return _manager
        End Get
    End Property

    Public Class EmailNotifierSettings
        Public Property FromEmailAddress As String
        Public Property Host As String
        Public Property Username As String
        Public Property Password As String

        Public Property CatchAllEmailProcessingAvailable As Boolean = False
        Public Property CatchAllEmailDomain As String
    End Class

    ''' <summary>
    ''' Claims MessageID for this instance. Example: creating a second notifier for the same Guid
    ''' throws until the first has been disposed, because only Dispose removes the entry.
    ''' </summary>
    Public Sub New(ByVal MessageID As Guid, ByVal manager As NotificationManager, ByVal settings As EmailNotifierSettings)
        _messageid = MessageID
        _manager = manager
        Me.Settings = settings
        ' Checked before the ID is registered, so a refused notifier leaves no entry behind.
        If manager Is Nothing Then
            Throw New Exception("Notifier manager cannot be empty.")
        End If
        SyncLock _allnotifiers
            If _allnotifiers.ContainsKey(MessageID) Then
                Throw New Exception("A notifier instance is already working on this.")
            End If
            _allnotifiers.Add(MessageID, Me)
        End SyncLock
    End Sub

    ''' <summary>
    ''' A caller may assign this before Notify to skip the database lookup; Notify fills it only
    ''' while it is still Nothing.
    ''' </summary>
    Public Property NotificationMessageData As DataRow Implements INotifier.NotificationMessageData

    Public Function Notify() As NotificationResult Implements INotifier.Notify
        If Me.NotificationMessageData Is Nothing Then
            Me.NotificationMessageData = NotificationManager.GetNotification(Me.Manager.DDA, Me.MessageID)
        End If
        If Me.NotificationMessageData IsNot Nothing Then
            Dim fromEmail As String = ""
            Dim toEmail As String = ""
            Dim subject As String = ""
            Dim body As String = ""
            Dim finalEmailSubject As String = ""
            Dim attachments As List(Of String) = Nothing

            fromEmail = Me.Settings.FromEmailAddress
            ' ToString on a DBNull column yields an empty string, and Trim turns a whitespace-only
            ' value such as three spaces into one too, so both are refused before any send is
            ' tried.
            toEmail = Me.NotificationMessageData.Item("Email").ToString.Trim
            If toEmail = "" Then
                Return CreateErrorNotificationResult("Invalid TO email address. Need a valid email address to send email notification. ")
            End If

            subject = Me.NotificationMessageData.Item("ShortMessage").ToString
            body = Me.NotificationMessageData.Item("DetailedMessage").ToString
            attachments = Nothing

            Try
                Dim done As Integer = Emailer.SendEmail(fromEmail, finalEmailSubject, toEmail, subject, body, True, attachments, False)
                ' Only a positive return from SendEmail counts as delivered; zero or a negative
                ' value is reported as an unknown error.
                If done > 0 Then
                    Return New NotificationResult() With {.MessageID = Me.MessageID, .IsNotified = True, .NotificationMessageData = Me.NotificationMessageData}
                Else
                    Return CreateErrorNotificationResult("Unknown error")
                End If
            Catch ex As Exception
                ' Send exceptions become an error result carrying the exception message, so
                ' callers see these failures only through IsError and ErrorDetails.
                Return CreateErrorNotificationResult(ex.Message)
            End Try
        Else
            Return CreateErrorNotificationResult("Notification message not found.")
        End If
    End Function

    ''' <summary>
    ''' Builds the shape shared by every error path: IsNotified False, IsError True, plus the row,
    ''' which is Nothing when the lookup found nothing.
    ''' </summary>
    Private Function CreateErrorNotificationResult(ByVal ErrorMessage As String) As NotificationResult
        Return New NotificationResult() With {.MessageID = Me.MessageID, .NotificationMessageData = Me.NotificationMessageData, .IsNotified = False, .IsError = True, .ErrorDetails = ErrorMessage}
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Frees the message ID for a new notifier; the disposed flag makes repeat calls do
        ' nothing.
        If Not Me.disposedValue Then
            If disposing Then
                SyncLock _allnotifiers
                    _allnotifiers.Remove(Me.MessageID)
                End SyncLock
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose, INotifier.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
