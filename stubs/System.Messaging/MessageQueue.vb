' Stand-in for Microsoft Message Queuing (System.Messaging): MSMQ is a Windows service, and Mono's
' System.Messaging can't create a queue here. Only the members that BRALEVO.Helpers.MSMQ calls; a queue is a
' folder under MSMQ_ROOT (default: <temp>/msmq) and each message a file holding the formatter's output.
Imports System.IO
Imports System.Xml.Serialization

Namespace System.Messaging

    Public Enum QueueAccessMode
        Send = 2
        Peek = 32
        Receive = 1
        PeekAndAdmin = 160
        ReceiveAndAdmin = 129
        SendAndReceive = 3
    End Enum

    <Flags>
    Public Enum MessageQueueAccessRights
        GenericWrite = &H20000 Or 4 Or 32
        GenericRead = &H20000 Or 1 Or 2 Or 8
    End Enum

    Public Class XmlMessageFormatter
        Private ReadOnly _types As Type()

        Public Sub New(targetTypes As Type())
            _types = targetTypes
        End Sub

        Friend Sub Write(stream As Stream, body As Object)
            Dim t = If(body Is Nothing, GetType(String), body.GetType)
            If Not _types.Contains(t) Then Throw New InvalidOperationException("The formatter does not know " & t.FullName)
            Call New XmlSerializer(t).Serialize(stream, body)
        End Sub
    End Class

    Public Class MessageQueue
        Implements IDisposable

        Private ReadOnly _folder As String

        ' The label is the queue's own: kept in its folder, so every handle of the queue reads it.
        Public Property Label As String
            Get
                Dim name = IO.Path.Combine(_folder, "label.txt")
                Return If(File.Exists(name), File.ReadAllText(name), "")
            End Get
            Set(value As String)
                File.WriteAllText(IO.Path.Combine(_folder, "label.txt"), value)
            End Set
        End Property
        Public Property Formatter As XmlMessageFormatter
        Public ReadOnly Property AccessMode As QueueAccessMode

        Public Sub New(path As String, accessMode As QueueAccessMode)
            If Not Exists(path) Then Throw New InvalidOperationException("The queue does not exist: " & path)
            _folder = FolderOf(path)
            Me.AccessMode = accessMode
        End Sub

        Private Shared Function FolderOf(path As String) As String
            Dim root = If(Environment.GetEnvironmentVariable("MSMQ_ROOT"), IO.Path.Combine(IO.Path.GetTempPath, "msmq"))
            Return IO.Path.Combine(root, String.Join("_", path.ToLowerInvariant.Split(IO.Path.GetInvalidFileNameChars.Concat({"\"c, "/"c, "$"c}).ToArray)))
        End Function

        Public Shared Function Exists(path As String) As Boolean
            Return Directory.Exists(FolderOf(path))
        End Function

        Public Shared Function Create(path As String) As MessageQueue
            Directory.CreateDirectory(FolderOf(path))
            Return New MessageQueue(path, QueueAccessMode.SendAndReceive)
        End Function

        ''' <summary>
        ''' This stub only appends a user=rights line to permissions.txt and nothing enforces it,
        ''' unlike MSMQ, where this call changes the queue's access list.
        ''' </summary>
        Public Sub SetPermissions(user As String, rights As MessageQueueAccessRights)
            File.AppendAllText(IO.Path.Combine(_folder, "permissions.txt"), user & "=" & CInt(rights) & Environment.NewLine)
        End Sub

        Public Sub Send(obj As Object, label As String)
            If (AccessMode And QueueAccessMode.Send) = 0 Then Throw New InvalidOperationException("The queue was not opened for sending.")
            Dim name = IO.Path.Combine(_folder, Date.UtcNow.ToString("yyyyMMddHHmmssfffffff") & "_" & Guid.NewGuid.ToString("N") & ".msg")
            Using fs = File.Create(name)
                Dim header = Text.Encoding.UTF8.GetBytes("Label: " & label & vbLf)
                fs.Write(header, 0, header.Length)
                Call If(Formatter, New XmlMessageFormatter({GetType(String)})).Write(fs, obj)
            End Using
        End Sub

        ''' <summary>
        ''' Empty in this stub, while System.Messaging's Dispose frees the queue's native resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
