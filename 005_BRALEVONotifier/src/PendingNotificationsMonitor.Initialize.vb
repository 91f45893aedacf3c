Partial Public Class PendingNotificationsMonitor
    ''' <summary>
    ''' Gives the monitor its NotificationManager and hands the monitor's own pending messages to it.
    ''' </summary>
    Private Sub Initialize()
        _manager = New NotificationManager(_dda)
        AddHandler NotificationAvailableForProcessing, Sub(sender As Object, ByRef e As NotificationMonitorEventArgs)
                                                           If e.Monitor Is Me Then _manager.HandleNotificationAvailableForProcessing(sender, e)
                                                       End Sub
    End Sub
End Class
