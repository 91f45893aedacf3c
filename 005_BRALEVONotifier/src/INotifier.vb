' Contract for a per-message notifier: identity, message row, a Notify returning a result, and
' Dispose.
Imports BRALEVO.Notifier.NotificationManager

Public Interface INotifier
    ReadOnly Property Method As NotificationMethod
    ReadOnly Property MessageID As Guid
    ReadOnly Property LockTime As DateTime
    Property NotificationMessageData As DataRow
    Function Notify() As NotificationResult
    Sub Dispose()
End Interface
