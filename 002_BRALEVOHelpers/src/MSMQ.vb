' Opens a System.Messaging queue, creating it first if it is missing, and sends string messages
' through it. CreateMessageQueue gives a new queue read and write rights for Everyone plus the
' given label, then returns a fresh handle in the requested access mode. Send opens a send handle,
' sends one message and disposes the handle.
Imports System.IO
Imports System.Messaging
Imports System.Xml.Serialization

Public Module MSMQ

    Public Function CreateMessageQueue(queue As String, accessMode As QueueAccessMode, Optional Label As String = "") As Messaging.MessageQueue
        If Not MessageQueue.Exists(queue.ToString) Then
            Dim newMessageQueue = MessageQueue.Create(queue.ToString)
            newMessageQueue.SetPermissions("Everyone", MessageQueueAccessRights.GenericRead Or MessageQueueAccessRights.GenericWrite)
            ' The label is the queue's own property: given once, when the queue is made.
            newMessageQueue.Label = Label
            ' The creation handle is closed here; the caller's handle is opened below with the
            ' caller's access mode.
            newMessageQueue.Dispose()
        End If
        Dim qf As New MessageQueue(queue.ToString, accessMode)
        ' Only String is listed, so received bodies deserialize to String alone.
        qf.Formatter = New XmlMessageFormatter(New Type() {GetType(String)})
        Return qf
    End Function

    Public Sub Send(queue As String, label As String, msg As String)
        Using mq = CreateMessageQueue(queue.ToString, QueueAccessMode.Send, "")
            mq.Send(msg, label)
        End Using
    End Sub

End Module
