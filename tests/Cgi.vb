Imports System.Data.Odbc

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs the engine as the web server does: one process a request, the CGI variables in its
' environment, the POST body on its standard input. Pages go into the page store (DSN WEBSITEDB) as
' the builder stores them; rows into the application database (DSN APPDB).
Public Module Cgi
    Public ReadOnly SiteRoot As String = FindSite()
    Public ReadOnly SiteFolder As String = Path.Combine(SiteRoot, "demo")

    Private Function FindSite() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "site", "demo"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return Path.Combine(dir, "site")
    End Function

    Public Function Request(query As String, Optional body As String = Nothing, Optional remoteAddr As String = "127.0.0.1", Optional contentType As String = "text/plain") As String
        Return RequestBytes(query, If(body Is Nothing, Nothing, Text.Encoding.UTF8.GetBytes(body)), remoteAddr, contentType)
    End Function

    Public Function RequestBytes(query As String, body As Byte(), Optional remoteAddr As String = "127.0.0.1", Optional contentType As String = "text/plain", Optional pathTranslated As String = Nothing, Optional firstPart As Integer = 0) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConsoleApplication2.exe") & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.StandardOutputEncoding = Text.Encoding.UTF8
        info.EnvironmentVariables("QUERY_STRING") = query
        info.EnvironmentVariables("REQUEST_METHOD") = If(body Is Nothing, "GET", "POST")
        info.EnvironmentVariables("REMOTE_ADDR") = remoteAddr
        info.EnvironmentVariables("PATH_TRANSLATED") = If(pathTranslated, SiteRoot & "\demo")
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("CONTENT_LENGTH") = If(body Is Nothing, "0", body.Length.ToString())
        info.EnvironmentVariables("CONTENT_TYPE") = If(body Is Nothing, "", contentType)
        Using p As Process = Process.Start(info)
            ' With firstPart, the body arrives in two writes half a second apart, as a slow client sends it.
            If firstPart > 0 Then
                p.StandardInput.BaseStream.Write(body, 0, firstPart)
                p.StandardInput.BaseStream.Flush()
                Threading.Thread.Sleep(500)
            End If
            If body IsNot Nothing Then p.StandardInput.BaseStream.Write(body, firstPart, body.Length - firstPart)
            p.StandardInput.Close()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ' The page code as the builder stores it: " and ' as ~~[CHARnn]~~, lines ending in CR.
    Public Sub PutPage(name As String, code As String, Optional authorizedIPs As String = "*")
        Dim stored As String = code.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr).Replace("""", "~~[CHAR34]~~").Replace("'", "~~[CHAR39]~~")
        Sql("WEBSITEDB", "delete from website where upper(pagename)=upper(?)", name)
        Sql("WEBSITEDB", "insert into website (PageName, Code, Authorized_IPs, Hash) values (?, ?, ?, '')", name, stored, authorizedIPs)
    End Sub

    ' Runs the page code given as page "name" and answers the body of the response.
    Public Function RunPage(name As String, code As String, Optional query As String = "", Optional body As String = Nothing) As String
        PutPage(name, code)
        Return Request(name & If(query = "", "", "&" & query), body)
    End Function

    Public Function Sql(dsn As String, command As String, ParamArray values() As Object) As Integer
        Return Execute(dsn, command, values, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    Public Function Scalar(dsn As String, command As String, ParamArray values() As Object) As Object
        Return Execute(dsn, command, values, Function(cmd) cmd.ExecuteScalar())
    End Function

    ' The command with its values as positional ODBC parameters, on its own connection.
    Private Function Execute(Of T)(dsn As String, command As String, values() As Object, run As Func(Of OdbcCommand, T)) As T
        Using connection As New OdbcConnection("DSN=" & dsn), cmd As New OdbcCommand(command, connection)
            For Each v In values : cmd.Parameters.AddWithValue("", v) : Next
            connection.Open()
            Return run(cmd)
        End Using
    End Function
End Module
