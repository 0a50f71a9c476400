' Stand-in for the outside COM library CHILKATMAILLib2 (ChilkatMailMan2, ChilkatEmail2; not to be had here).
' Only the members the engine calls; the message is sent through System.Net.Mail. Methods answer 1 for
' success as the callers test; UnlockComponent always refuses. A send that fails throws, as the caller catches.
Imports System.Net.Mail

Namespace CHILKATMAILLib2
    Public Class ChilkatEmail2
        Public Property subject As String = ""
        Public Property Body As String = ""
        Public Property From As String = ""
        Public Property LastMethodSuccess As Integer = 1
        Public Property LastErrorText As String = ""
        Friend PlainAlternative As String
        Friend HtmlAlternative As String
        Friend ReadOnly Attachments As New List(Of String)
        Friend ReadOnly ToList As New List(Of MailAddress)
        Friend ReadOnly CcList As New List(Of MailAddress)
        Friend ReadOnly BccList As New List(Of MailAddress)

        Public Sub AddPlainTextAlternativeBody(text As String)
            PlainAlternative = text
        End Sub

        Public Sub AddHtmlAlternativeBody(html As String)
            HtmlAlternative = html
        End Sub

        Public Function AddFileAttachment(filePath As String) As String
            LastMethodSuccess = If(System.IO.File.Exists(filePath), 1, 0)
            If LastMethodSuccess = 1 Then
                Attachments.Add(filePath)
                LastErrorText = ""
                ' Every attachment is reported as application/octet-stream, while Chilkat answers
                ' the content type it picks from the file's extension.
                Return "application/octet-stream"
            End If
            LastErrorText = "File not found: " & filePath
            Return ""
        End Function

        Public Function AddTo(name As String, address As String) As Integer
            ToList.Add(New MailAddress(address, Trim(name)))
            Return 1
        End Function

        Public Function AddCC(name As String, address As String) As Integer
            CcList.Add(New MailAddress(address, Trim(name)))
            Return 1
        End Function

        Public Function AddBcc(name As String, address As String) As Integer
            BccList.Add(New MailAddress(address, Trim(name)))
            Return 1
        End Function
    End Class

    Public Class ChilkatMailMan2
        Public Property SmtpHost As String = ""
        Public Property SmtpPort As Integer = 25
        Public Property SmtpSsl As Integer = 0
        Public Property SmtpUsername As String = ""
        Public Property SmtpPassword As String = ""
        Public Property LastErrorText As String = ""

        ''' <summary>
        ''' Always 0 in this stub, while in Chilkat any code starts a trial and this call answers 1.
        ''' </summary>
        Public Function UnlockComponent(code As String) As Integer
            Return 0
        End Function

        Public Function SendEmail(email As ChilkatEmail2) As Integer
            Using message As New MailMessage()
                message.From = New MailAddress(email.From)
                message.Subject = email.subject
                For Each a In email.ToList : message.To.Add(a) : Next
                For Each a In email.CcList : message.CC.Add(a) : Next
                For Each a In email.BccList : message.Bcc.Add(a) : Next
                If email.PlainAlternative Is Nothing AndAlso email.HtmlAlternative Is Nothing Then
                    message.Body = email.Body
                Else
                    ' With attachments, Mono's SmtpClient puts the alternative part inside the mixed one only for a set Body.
                    If email.Attachments.Count > 0 Then
                        message.Body = If(email.PlainAlternative, "")
                    Else
                        message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(If(email.PlainAlternative, ""), Nothing, "text/plain"))
                    End If
                    message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(If(email.HtmlAlternative, ""), Nothing, "text/html"))
                End If
                For Each f In email.Attachments : message.Attachments.Add(New Attachment(f)) : Next
                Using client As New SmtpClient(SmtpHost, SmtpPort)
                    ' SmtpClient only upgrades the plain connection with STARTTLS, so a nonzero
                    ' SmtpSsl does not give the implicit TLS from the first byte that Chilkat's
                    ' SmtpSsl stands for, as used on port 465.
                    client.EnableSsl = SmtpSsl <> 0
                    If SmtpUsername <> "" Then client.Credentials = New System.Net.NetworkCredential(SmtpUsername, SmtpPassword)
                    Try
                        client.Send(message)
                    Catch ex As Exception
                        ' A failed send answers 0 and leaves its reason in LastErrorText.
                        LastErrorText = ex.Message
                        Return 0
                    End Try
                End Using
            End Using
            Return 1
        End Function

        ' Each message is sent on a connection of its own, closed by SendEmail.
        Public Function CloseSmtpConnection() As Integer
            Return 1
        End Function
    End Class
End Namespace
