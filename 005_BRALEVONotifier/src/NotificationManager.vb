Imports BRALEVO.Helpers
Imports BRALEVO.Helpers.Data
Imports System.Threading


Public NotInheritable Class NotificationManager

#Region " Properties & Private Data "


    Public Enum NotificationMethod
        Email = 0
        SMS = 1
        IOSPush = 2
        AndroidPush = 3
        PhoneCall = 4
        Fax = 5
        LiveAlert = 6
    End Enum


    Private _dda As Helpers.Data.DirectDataAccess
    Public ReadOnly Property DDA As Helpers.Data.DirectDataAccess
        Get
            Return _dda
        End Get
    End Property
    Private _EmailNotifierSettings As New EmailNotifier.EmailNotifierSettings
    Public Property EmailNotifierSettings As EmailNotifier.EmailNotifierSettings
        Get
            Return _EmailNotifierSettings
        End Get
        Set(value As EmailNotifier.EmailNotifierSettings)
            _EmailNotifierSettings = value
        End Set
    End Property
    ''' <summary>
    ''' These lists are Shared, so every NotificationManager in the process sees the same pending
    ''' and active IDs.
    ''' </summary>
    Shared AllNotifiers As New List(Of INotifier)
    Shared ActiveMessageIDsBeingProcessed As New List(Of Guid)
    Shared PendingMessageIDsToProcess As New List(Of Guid)


#End Region

    ''' <summary>
    ''' Entry point for external code
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Sub HandleNotificationAvailableForProcessing(ByVal sender As Object, ByRef e As NotificationMonitorEventArgs)
        Dim MessageIDs As List(Of Guid) = e.MessageIDs
        ' do own check & selection to ensure this does not overload host app so it just keeps registering that more items to process become available 
        If ActiveMessageIDsBeingProcessed.Count > 1000 Then
            Exit Sub
        End If
        ' Reading the lists and marking IDs as pending happen inside these locks, so a second
        ' thread can't queue the same ID while this batch is added. They are taken in the same
        ' order as in ProcessNotification, pending first.
        SyncLock PendingMessageIDsToProcess ' only ever allow 1 thread to pass here at a time to ensure each notification is assigned to 1 recepient - otherwise we get race conditions when same notification is pulled for processing twice if multiple hosts are adding notifications to the queue
            SyncLock ActiveMessageIDsBeingProcessed ' only ever allow 1 thread to pass here at a time to ensure each notification is assigned to 1 recepient - otherwise we get race conditions when same notification is pulled for processing twice if multiple hosts are adding notifications to the queue
                ' check we are not processing these already & exclude them if we are
                Dim msgnotprocessing As List(Of Guid)
                ' Except also removes duplicates, so an ID listed twice in e.MessageIDs is queued at most
                ' once.
                msgnotprocessing = MessageIDs.Except(ActiveMessageIDsBeingProcessed).ToList
                If msgnotprocessing.Count > 0 Then
                    Dim msgnotpendingprocessing As List(Of Guid) = msgnotprocessing.Except(PendingMessageIDsToProcess).ToList ' we can add some throtteling here
                    If msgnotpendingprocessing.Count > 0 Then
                        For Each msgID As Guid In msgnotpendingprocessing
                            ' The copy gives each queued lambda its own ID instead of a shared
                            ' loop variable.
                            Dim msgID2 As Guid = msgID
                            PendingMessageIDsToProcess.Add(msgID)
                            ' Sending runs on the thread pool, so this handler returns before any
                            ' message is processed.
                            Threading.ThreadPool.QueueUserWorkItem(Sub() ProcessNotification(msgID2))
                        Next
                    End If
                End If
            End SyncLock
        End SyncLock
        ' release all locks that has timed out
        ReleaseTimedOutLocks()
    End Sub


    Shared Function GetNotification(ByVal DDA As Helpers.Data.DirectDataAccess, ByVal MessageID As Guid) As DataRow
        Dim SQL As String
        SQL = "SELECT * FROM NotificationMessages WHERE NotificationMessageID='" & MessageID.ToString & "' "
        Dim data As DataRow = ToDataTable(DDA.SelectData(SQL)).FirstOrNothing
        Return data
    End Function

    Private Sub ProcessNotification(MessageID As Guid)
        ' The database lock decides ownership; when it fails, this call only drops the ID from the pending list.
        If LockNotification(MessageID) Then
            SyncLock PendingMessageIDsToProcess
                SyncLock ActiveMessageIDsBeingProcessed
                    ' An ID moves from pending to active only after the database lock has been
                    ' taken.
                    ActiveMessageIDsBeingProcessed.Add(MessageID)

                End SyncLock

                PendingMessageIDsToProcess.Remove(MessageID)
            End SyncLock

            Try
                Dim result As NotificationResult
                Dim data As DataRow = GetNotification(DDA, MessageID)
                If data IsNot Nothing Then
                    Dim method As NotificationMethod
                    ' Enum.TryParse also accepts numeric text, so "0" parses as Email. An undefined
                    ' number such as "9" still parses and is reported as not supported.
                    If NotificationMethod.TryParse(data("NotificationMethodID").ToString, True, method) Then
                        Try
                            Select Case method
                                Case NotificationMethod.Email
                                    Using Notifier As New EmailNotifier(MessageID, Me, EmailNotifierSettings)
                                        Notifier.NotificationMessageData = data
                                        result = Notifier.Notify()
                                    End Using
                                Case Else
                                    result = New NotificationResult
                                    result.MessageID = MessageID
                                    result.IsError = True
                                    result.ErrorDetails = "Notification method not supported."
                                    result.NotificationMessageData = data
                            End Select
                        Catch ex As Exception
                            result = New NotificationResult
                            result.MessageID = MessageID
                            result.IsError = True
                            result.ErrorDetails = "Error occured while processing. Details: " & ex.Message
                            result.NotificationMessageData = data
                        End Try
                    Else
                        result = New NotificationResult
                        result.MessageID = MessageID
                        result.IsError = True
                        result.ErrorDetails = "Unknown Notification Method."
                        result.NotificationMessageData = data
                    End If
                    ' The outcome is written while the row is still locked, and only then is the lock
                    ' cleared.
                    NotificationCompleted(MessageID, result)
                    ReleaseNotification(MessageID)
                Else ' no noti
                    ' A missing row still has its lock cleared, but no result is recorded.
                    ReleaseNotification(MessageID)
                End If
            Catch ex As Exception
                ' A database error on this pool thread: the message is released where the database
                ' lets it, to be taken again by a later poll.
                Try
                    ReleaseNotification(MessageID)
                Catch
                End Try
            End Try
        Else ' no lock
            ' Another processor holds it: it is no longer pending here, so a later poll can queue it again.
            SyncLock PendingMessageIDsToProcess
                PendingMessageIDsToProcess.Remove(MessageID)
            End SyncLock
        End If
    End Sub

#Region " Retry & Timeout Management Properties"
    Public Shared ReadOnly Property ProcessorTimeoutInHours As Double
        Get
            ' Defaults to 1 hour when the setting is not given.
            Return ValueOrDefault(Core.GetAppSetting("Notifier.ProcessTimeOutInHours"), 1)
        End Get
    End Property
    Private Shared _RetryAttemptsBeforeFail As Integer = -1
    Public Shared Property RetryAttemptsBeforeFail As Integer
        Get
            ' A value of 0 or less counts as unset, so it is read from the setting again on each
            ' get, with 3 as the default.
            If _RetryAttemptsBeforeFail <= 0 Then
                _RetryAttemptsBeforeFail = ValueOrDefault(Core.GetAppSetting("Notifier.RetryAttemptsBeforeFail"), 3)
            End If
            Return _RetryAttemptsBeforeFail
        End Get
        Set(value As Integer)
            _RetryAttemptsBeforeFail = value
        End Set
    End Property
#End Region

#Region " API Methods - Entities "
    Public Sub NotificationCompleted(MessageID As Guid, result As NotificationResult)
        ' update notification tabel with result

        Dim Params As New Dictionary(Of String, Object)


        If result.IsError Then ' increment
            ' Example: a stored value of 2 becomes 3, which reaches the default limit of 3 and
            ' marks the message completed.
            Dim failedatt As Integer = CInt(ValueOrDefault(result.NotificationMessageData("FailedAttempts"), 0)) + 1
            Params.Add("FailedAttempts", failedatt)
            ' Earlier error text is kept, and the new attempt is appended on its own line, e.g.
            ' "Attempt3:<details>".
            Params.Add("ErrorDetails", result.NotificationMessageData("ErrorDetails").ToString & vbCrLf & "Attempt" & failedatt & ":" & result.ErrorDetails)
            If failedatt >= RetryAttemptsBeforeFail Then ' give up after X tries
                Params.Add("IsCompleted", True)

            End If
        End If
        ' A successful send completes the message whatever its failure count is.
        If result.IsNotified Then
            Params.Add("IsNotified", True)
            Params.Add("NotificationTime", Now)
            Params.Add("IsCompleted", True)
        End If

        ' Values supplied by the notifier override the ones computed above, including IsCompleted.
        For Each kvp As KeyValuePair(Of String, Object) In result.ResultParametersToUpdate
            If Params.ContainsKey(kvp.Key) Then
                Params(kvp.Key) = kvp.Value
            Else
                Params.Add(kvp.Key, kvp.Value)
            End If
        Next

        DDA.Update("NotificationMessages", Params, "NotificationMessageID='" & MessageID.ToString & "'")
    End Sub
#End Region

#Region " API Methods - Messaging Layer "

    Public Function LockNotification(MessageID As Guid) As Boolean
        Dim Params As New Dictionary(Of String, Object)
        Params.Add("ProcessorLockTime", Now)
        ' The IS NULL condition makes this lock take effect only when no other processor holds the
        ' row.
        Return DDA.Update("NotificationMessages", Params, "NotificationMessageID='" & MessageID.ToString & "' AND ProcessorLockTime IS NULL ") ' MUST check to ensure process timeout
    End Function
    ''' <summary>
    ''' If multiple processors assigned, locks from other processors cannot be overwritten, unless the same processor, its the calling processor responsibility to ensure that parallel threads from the same processor do not interfere with each others
    ''' </summary>
    ''' <param name="MessageID"></param>
    ''' <returns></returns>
    Public Function ReLockNotification(MessageID As Guid) As Boolean
        ' If this process already owns the message, only the lock time is refreshed. Otherwise a
        ' fresh lock is attempted.
        If ActiveMessageIDsBeingProcessed.Contains(MessageID) Then
            Dim Params As New Dictionary(Of String, Object)
            Params.Add("ProcessorLockTime", Now)
            Return DDA.Update("NotificationMessages", Params, "NotificationMessageID='" & MessageID.ToString & "' AND ProcessorLockTime IS NOT NULL ") ' MUST check to ensure process timeout
        Else
            Return LockNotification(MessageID)
        End If

    End Function
    Public Shared Sub NotificationDeliveryGuaranteed(DDA As Helpers.Data.DirectDataAccess, MessageID As Guid)
        Dim Params As New Dictionary(Of String, Object)
        Params.Add("DeliveryGuaranteed", True)
        DDA.Update("NotificationMessages", Params, "NotificationMessageID='" & MessageID.ToString & "'")
    End Sub

    Public Shared Function NotificationUserConfimed(DDA As Helpers.Data.DirectDataAccess, MessageID As Guid, UserID As Integer) As NotificationRedirectAction
        Dim data As DataRow = GetNotification(DDA, MessageID)
        If data IsNot Nothing Then
            Dim Params As New Dictionary(Of String, Object)
            Params.Add("IsUserConfirmed", True)
            Params.Add("UserConfirmedTime", Now)
            Params.Add("UserConfirmedUserID", UserID)
            Params.Add("DeliveryGuaranteed", True)
            DDA.Update("NotificationMessages", Params, "NotificationMessageID='" & MessageID.ToString & "'")

            Dim URL As String = data("RedirectURL").ToString.Trim
            ' Relative and absolute URLs are both accepted. Anything else is blanked, so no
            ' redirect is made.
            If Not Uri.IsWellFormedUriString(URL, UriKind.RelativeOrAbsolute) Then
                URL = ""
            End If
            Dim action As New NotificationRedirectAction
            action.MessageID = MessageID
            action.DoRedirect = URL <> ""
            action.RedirectURL = URL

            Return action

        Else
            Dim action As New NotificationRedirectAction
            ' Guid.Empty marks that no message was found.
            action.MessageID = Guid.Empty
            action.DoRedirect = False
            Return action
        End If

    End Function

    ''' <summary>
    ''' Release a nototification - typically happens after processed and notification happened or error occured
    ''' </summary>
    ''' <param name="MessageID"></param>
    ''' <remarks></remarks>
    Public Sub ReleaseNotification(MessageID As Guid)
        SyncLock AllNotifiers
            For Each noti As INotifier In AllNotifiers
                If noti.MessageID = MessageID Then
                    ' Removing during For Each is only allowed because Exit For follows at once.
                    ' Going on with the loop would throw on the changed list.
                    AllNotifiers.Remove(noti)
                    noti.Dispose()
                    noti = Nothing
                    Exit For
                End If
            Next
        End SyncLock
        SyncLock ActiveMessageIDsBeingProcessed
            ActiveMessageIDsBeingProcessed.Remove(MessageID)
        End SyncLock
        Dim Params As New Dictionary(Of String, Object)
        ' Clearing the lock time lets LockNotification take this message again.
        Params.Add("ProcessorLockTime", Nothing)

        DDA.Update("NotificationMessages", Params, "NotificationMessageID='" & MessageID.ToString & "'")
    End Sub

    ''' <summary>
    ''' This methid requires DB server set to UTC
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReleaseTimedOutLocks()
        Dim SQL As String
        ' DATEDIFF(hour) counts hour boundaries crossed. For example, 10:59 to 11:01 counts as 1,
        ' so with a 1-hour timeout a lock must cross at least 2 boundaries to match.
        SQL = "SELECT NotificationMessageID FROM NotificationMessages n " & _
            "WHERE DATEDIFF(hour,ProcessorLockTime, GETDATE()) > " & ValueOrDefault(ProcessorTimeoutInHours, 1).ToString & _
            " ORDER BY CreatedDate ASC "
        Dim listp As List(Of Guid) = ToListOfFirstColumn(DDA.SelectData(SQL)).ConvertAll(Function(inp As Object) Guid.Parse(inp.ToString))
        ' we really should not auto-release locks this can cause chaos since a process that has timedout may still be processing the data
    End Sub

#End Region


    Public Sub New(dda As Helpers.Data.DirectDataAccess)
        Me._dda = dda
        If dda Is Nothing Then
            Throw New Exception("Data access object cannot be Nothing.")
        End If
    End Sub
End Class
Public Class NotificationResult
    Public Property MessageID As Guid
    Public Property NotificationMessageData As DataRow
    Public Property IsNotified As Boolean
    Public Property IsError As Boolean
    Public Property ErrorDetails As String
    Public Property ResultParametersToUpdate As New Dictionary(Of String, Object)
End Class

Public Class NotificationRedirectAction
    Public Property MessageID As Guid
    Public Property DoRedirect As Boolean
    Public Property RedirectURL As String
End Class
