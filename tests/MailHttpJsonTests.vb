Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks

' Mail, HTTP and JSON commands, through the Chilkat and MSXML2 stand-ins, against small SMTP and
' HTTP listeners on 127.0.0.1 that the test runs.
Public Class MailHttpJsonTests
    ' One SMTP session: every command answered OK; the message (DATA) comes back as text.
    Private Shared Function SmtpOnce(listener As TcpListener) As Task(Of String)
        ' Each command other than DATA and QUIT is recorded with a "> " prefix and answered 250,
        ' which lets the test find the RCPT TO lines. Lines between DATA and a lone "." are
        ' recorded as they arrive. The session ends on QUIT or when the client closes the stream.
        Return Task.Run(Function()
                            Using client = listener.AcceptTcpClient(), stream = client.GetStream(),
                                  reader As New StreamReader(stream, Text.Encoding.ASCII), writer As New StreamWriter(stream, Text.Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                                writer.WriteLine("220 test")
                                Dim message As New Text.StringBuilder()
                                Do
                                    Dim line = reader.ReadLine()
                                    If line Is Nothing Then Exit Do
                                    If line.StartsWith("DATA") Then
                                        writer.WriteLine("354 go")
                                        Do
                                            line = reader.ReadLine()
                                            If line = "." Then Exit Do
                                            message.AppendLine(line)
                                        Loop
                                        writer.WriteLine("250 queued")
                                    ElseIf line.StartsWith("QUIT") Then
                                        writer.WriteLine("221 bye")
                                        Exit Do
                                    Else
                                        message.AppendLine("> " & line)
                                        writer.WriteLine("250 OK")
                                    End If
                                Loop
                                Return message.ToString()
                            End Using
                        End Function)
    End Function

    ' One HTTP exchange: answers "got <method> <path> <body>"; the request comes back as text.
    Private Shared Function HttpOnce(listener As TcpListener) As Task(Of String)
        ' Reads header lines up to the blank line, then exactly Content-Length characters of body,
        ' and answers with the method and path taken from the request line.
        Return Task.Run(Function()
                            Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                                Dim reader As New StreamReader(stream, Text.Encoding.UTF8)
                                Dim head As New Text.StringBuilder(), length = 0
                                Do
                                    Dim line = reader.ReadLine()
                                    If String.IsNullOrEmpty(line) Then Exit Do
                                    head.AppendLine(line)
                                    ' "Content-Length:" is 15 characters, so Substring(15) leaves
                                    ' just the number.
                                    If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15).Trim())
                                Loop
                                ' With no Content-Length, length stays 0 and body(-1) is an empty
                                ' array, so a GET is answered with an empty body part.
                                Dim body(length - 1) As Char
                                If length > 0 Then reader.ReadBlock(body, 0, length)
                                ' Splitting the whole header on spaces puts the method in parts(0)
                                ' and the path in parts(1), because the request line comes first.
                                Dim parts = head.ToString().Split(" "c)
                                ' The reply's Content-Length counts the UTF-8 bytes of the answer,
                                ' not its characters.
                                Dim answer = Text.Encoding.UTF8.GetBytes("got " & parts(0) & " " & parts(1) & " " & New String(body))
                                Dim reply = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: " & answer.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                                stream.Write(reply, 0, reply.Length)
                                stream.Write(answer, 0, answer.Length)
                                Return head.ToString() & New String(body)
                            End Using
                        End Function)
    End Function

    ''' <summary>
    ''' The recipient list mixes a display-name address with a bare one, and the attachment argument
    ''' is a comma-separated list of paths, empty for none. The page writes WARNINGERROR and its
    ''' message so the outcome can be checked.
    ''' </summary>
    Private Shared Function MailPage(port As Integer, attachment As String) As String
        Return String.Join(vbCrLf, {
            "__LET TO = ""Ann Lee <ann@example.test>, bob@example.test""", "__LET ATT = """ & attachment & """", "__LET HTML = 1",
            "__SENDEMAIL ""sender@example.test"", TO, ""Cy <cy@example.test>"", """", ""Monthly news"", HTML, ""only text"", ""plain part"", ""<b>html part</b>"", ATT, ""127.0.0.1"", " & port & ", 0, """", """"",
            "__WRITE ""w="" .. WARNINGERROR .. "" "" .. WARNINGERRORMESSAGE"})
    End Function

    <Fact>
    Public Sub SendEmailDeliversRecipientsBodiesAndAttachment()
        Dim attachment = Path.Combine(SiteFolder, "mail_att.txt"), second = Path.Combine(SiteFolder, "mail_att2.bin")
        File.WriteAllText(attachment, "attached text")
        File.WriteAllBytes(second, {0, 1, 2, 255})
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            ' The accept is started before the page runs, so the engine finds the listener already
            ' waiting.
            Dim session = SmtpOnce(listener)
            Dim output = RunPage("mail_send", MailPage(CType(listener.LocalEndpoint, IPEndPoint).Port, attachment & ", " & second))
            Assert.Contains("w=F", output)
            Assert.True(session.Wait(10000))
            Dim message = session.Result
            Assert.Contains("> RCPT TO:<ann@example.test>", message)
            Assert.Contains("> RCPT TO:<bob@example.test>", message)
            Assert.Contains("> RCPT TO:<cy@example.test>", message)
            Assert.Contains("Subject: Monthly news", message)
            ' Read as a mail reader reads it: the bodies from their parts, then the attachments.
            Dim data = message.Substring(message.IndexOf(vbLf, message.LastIndexOf("> RCPT TO:")) + 1)
            Dim mail = MimeKit.MimeMessage.Load(New MemoryStream(Text.Encoding.ASCII.GetBytes(data)))
            Assert.Equal("plain part", mail.TextBody.Trim())
            Assert.Equal("<b>html part</b>", mail.HtmlBody.Trim())
            Assert.Equal({"mail_att.txt", "mail_att2.bin"}, mail.Attachments.Select(Function(a) a.ContentDisposition.FileName))
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SendEmailToUnreachableHostSetsWarning()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        ' Starting and then stopping a listener yields a port with nothing behind it, so the send
        ' must fail and set the warning.
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim output = RunPage("mail_fail", MailPage(port, ""))
        Assert.Contains("w=T", output)
        Assert.Contains("SendEmail", output)
        ' A missing attachment file is reported as "File not found", with the warning set.
        output = RunPage("mail_noatt", MailPage(port, Path.Combine(SiteFolder, "no_such_att.txt")))
        Assert.Contains("w=T", output)
        Assert.Contains("File not found", output)
    End Sub

    <Fact>
    Public Sub PostUrlAndGetUrlReachTheServer()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim url = "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/api"
            Dim exchange = HttpOnce(listener)
            ' "X-Token=abc" asks for a header, which the server sees as "X-Token: abc". The server
            ' echoes the method, path and form body, so the bracketed text shows that its reply
            ' reached the page.
            Dim output = RunPage("http_post", "__WRITE ""["" .. __POSTURL(""" & url & """, ""a=1&b=2"", ""X-Token=abc"", """") .. ""]""")
            Assert.Contains("[got POST /api a=1&b=2]", output)
            Assert.True(exchange.Wait(10000))
            Assert.Contains("X-Token: abc", exchange.Result)
            Assert.Contains("Content-Type: application/x-www-form-urlencoded", exchange.Result)
            ' Each HttpOnce serves a single connection, so a new one is started before the GET.
            exchange = HttpOnce(listener)
            Assert.Contains("[got GET /api ]", RunPage("http_get", "__WRITE ""["" .. __GETURL(""" & url & """) .. ""]"""))
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub PostUrlFilesWritesMultipartRequestText()
        Dim upload = Path.Combine(SiteFolder, "post_file.txt")
        File.WriteAllText(upload, "file body")
        ' No listener is started for this URL, and the expected text is the multipart request
        ' itself. Fields are split on "|", and the file field is given as name=path but sent under
        ' its bare file name.
        Dim output = RunPage("http_files", "__LET F = ""doc=" & upload & """" & vbCrLf &
                             "__WRITE __POSTURL_FILES(""http://127.0.0.1/x"", ""k1=v1|k2=v2"", F, ""X-A=1"", """")")
        Assert.Contains("POST / HTTP/1.1", output)
        Assert.Contains("X-A: 1", output)
        Assert.Contains("Content-Type: multipart/form-data; boundary=", output)
        Assert.Contains("Content-Disposition: form-data; name=""k2""" & vbCrLf & vbCrLf & "v2", output)
        Assert.Contains("name=""doc""; filename=""post_file.txt""", output)
        Assert.Contains("file body", output)
    End Sub

    <Fact>
    Public Sub JsonToArrayNamesNestedValues()
        ' The page string writes ~q~ where the JSON needs a double quote, and __REPLACE with
        ' __CHR(34) puts the quotes in. Names join the prefix and keys with "_" and number array
        ' items from 1, so a[2].id becomes P_A_2_ID. P_JSON_CREATED is 4, the number of leaf
        ' values here, while the malformed text leaves Q_JSON_CREATED empty.
        Dim output = RunPage("json_arr", String.Join(vbCrLf, {
            "__LET J = ""{~q~name~q~:~q~Ann~q~,~q~a~q~:[{~q~id~q~:1},{~q~id~q~:2}],~q~b~q~:[{~q~id~q~:9}]}""", "__LET J = __REPLACE(J, ""~q~"", __CHR(34))",
            "__JSON_TO_ARRAY J, ""P""", "__WRITE P_NAME .. ""|"" .. P_A_1_ID .. ""|"" .. P_A_2_ID .. ""|"" .. P_B_1_ID .. ""|"" .. P_JSON_CREATED",
            "__JSON_TO_ARRAY ""{bad"", ""Q""", "__WRITE ""|bad="" .. Q_JSON_CREATED .. ""|"""}))
        Assert.Contains("Ann|1|2|9|4|bad=|", output)
    End Sub
End Class
