Imports System.Net.Mail

''' <summary>
''' Sends e-mail through System.Net.Mail.SmtpClient, set up by the configuration's system.net/mailSettings
''' (host, credentials, or a pickup folder).
''' </summary>
Public Module Emailer
    ''' <summary>
    ''' Sends one message to the comma-separated toAddress list (and ccAddress list), with the files named in
    ''' attachments. Returns the number of recipients it was sent to; a failed send throws.
    ''' </summary>
    Public Function SendEmail(ByVal fromAddress As String, ByVal ccAddress As String, ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByVal isHtml As Boolean, ByVal attachments As List(Of String), ByVal deleteAttachmentsAfterSend As Boolean) As Integer
        Using msg As New MailMessage()
            If fromAddress <> "" Then msg.From = New MailAddress(fromAddress)
            msg.To.Add(toAddress)
            If ccAddress <> "" Then msg.CC.Add(ccAddress)
            msg.Subject = subject
            msg.Body = body
            msg.IsBodyHtml = isHtml
            If attachments IsNot Nothing Then
                For Each f In attachments
                    msg.Attachments.Add(New Attachment(f))
                Next
            End If
            Using client As New SmtpClient()
                ' Mono's SmtpClient reads the host but not the delivery method of system.net/mailSettings.
                Dim smtp = TryCast(System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), System.Net.Configuration.SmtpSection)
                If smtp IsNot Nothing AndAlso smtp.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                    client.DeliveryMethod = smtp.DeliveryMethod
                    client.PickupDirectoryLocation = smtp.SpecifiedPickupDirectory.PickupDirectoryLocation
                End If
                client.Send(msg)
            End Using
            msg.Attachments.Dispose()
            If deleteAttachmentsAfterSend AndAlso attachments IsNot Nothing Then attachments.ForEach(AddressOf IO.File.Delete)
            Return msg.To.Count + msg.CC.Count
        End Using
    End Function
End Module
