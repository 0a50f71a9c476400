' Stand-in for the outside library type Chilkat.HttpRequest (not to be had here).
' Only the members the engine calls: it collects verb, headers, params and files and writes the
' request as text (request line, headers, multipart/form-data or url-encoded body).
Namespace Chilkat
    Public Class HttpRequest
        Public Property HttpVerb As String = "GET"
        Public Property Path As String = "/"
        Public Property ContentType As String = "application/x-www-form-urlencoded"
        Private ReadOnly _headers As New List(Of KeyValuePair(Of String, String))
        Private ReadOnly _params As New List(Of KeyValuePair(Of String, String))
        Private ReadOnly _files As New List(Of KeyValuePair(Of String, String))

        Public Sub AddHeader(name As String, value As String)
            _headers.Add(New KeyValuePair(Of String, String)(name, value))
        End Sub

        Public Sub AddParam(name As String, value As String)
            _params.Add(New KeyValuePair(Of String, String)(name, value))
        End Sub

        ' False, and nothing added, when the file is not there.
        Public Function AddFileForUpload(name As String, filePath As String) As Boolean
            If Not System.IO.File.Exists(filePath) Then Return False
            _files.Add(New KeyValuePair(Of String, String)(name, filePath))
            Return True
        End Function

        ' File bytes are written one character each (Latin-1), so the text holds them unchanged.
        Public Function GenerateRequestText() As String
            Dim body As New System.Text.StringBuilder()
            Dim contentTypeLine As String = ContentType
            If ContentType.StartsWith("multipart/", StringComparison.OrdinalIgnoreCase) Then
                Dim boundary As String = "------------" & Guid.NewGuid().ToString("N")
                contentTypeLine = ContentType & "; boundary=" & boundary
                For Each p In _params
                    body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & p.Key & """" & vbCrLf & vbCrLf & p.Value & vbCrLf)
                Next
                For Each f In _files
                    Dim content As String = System.Text.Encoding.GetEncoding(28591).GetString(System.IO.File.ReadAllBytes(f.Value))
                    body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Key & """; filename=""" & System.IO.Path.GetFileName(f.Value) & """" & vbCrLf &
                                "Content-Type: application/octet-stream" & vbCrLf & vbCrLf & content & vbCrLf)
                Next
                body.Append("--" & boundary & "--" & vbCrLf)
            Else
                body.Append(String.Join("&", _params.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value))))
            End If
            Dim text As New System.Text.StringBuilder()
            text.Append(HttpVerb & " " & Path & " HTTP/1.1" & vbCrLf)
            For Each h In _headers
                text.Append(h.Key & ": " & h.Value & vbCrLf)
            Next
            text.Append("Content-Type: " & contentTypeLine & vbCrLf)
            text.Append("Content-Length: " & System.Text.Encoding.UTF8.GetByteCount(body.ToString()) & vbCrLf & vbCrLf)
            text.Append(body.ToString())
            Return text.ToString()
        End Function
    End Class
End Namespace
