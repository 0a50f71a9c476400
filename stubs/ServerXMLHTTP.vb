' Stand-in for the outside COM class MSXML2.ServerXMLHTTP (not to be had here), found by CreateObject
' through its ProgId. Only the members the engine calls; the request goes through HttpWebRequest.
Imports System.Net
Imports System.Runtime.InteropServices

Namespace MSXML2
    <ProgId("MSXML2.ServerXMLHTTP"), ComVisible(True)>
    Public Class ServerXMLHTTP
        Private _request As HttpWebRequest
        Public ReadOnly Property ResponseText As String = ""

        Public Sub Open(method As String, url As String, Optional async As Boolean = False)
            _request = CType(WebRequest.Create(url), HttpWebRequest)
            _request.Method = method
        End Sub

        Public Sub SetRequestHeader(name As String, value As String)
            If String.Equals(name, "Content-Type", StringComparison.OrdinalIgnoreCase) Then
                _request.ContentType = value
            Else
                _request.Headers(name) = value
            End If
        End Sub

        Public Sub Send(Optional body As String = "")
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(If(body, ""))
            _request.ContentLength = data.Length
            Using stream = _request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
            Using response = _request.GetResponse(), reader As New System.IO.StreamReader(response.GetResponseStream())
                _ResponseText = reader.ReadToEnd()
            End Using
        End Sub
    End Class
End Namespace
