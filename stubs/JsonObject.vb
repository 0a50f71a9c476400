' Stand-in for the outside library type Chilkat.JsonObject (not to be had here).
' Only the members the engine calls; parsing and writing through Newtonsoft.Json.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Chilkat
    Public Class JsonObject
        Public Property EmitCompact As Boolean = True
        Public Property EmitCrLf As Boolean = True
        Private _root As JObject = New JObject()

        ' False for text that is not one JSON object.
        Public Function Load(json As String) As Boolean
            Try
                _root = JObject.Parse(json)
                Return True
            Catch ex As JsonReaderException
                Return False
            End Try
        End Function

        ' Indented: two spaces a level, "key": value.
        Public Function Emit() As String
            Using text As New System.IO.StringWriter()
                text.NewLine = If(EmitCrLf, vbCrLf, vbLf)
                Using writer As New JsonTextWriter(text)
                    writer.Formatting = If(EmitCompact, Formatting.None, Formatting.Indented)
                    _root.WriteTo(writer)
                End Using
                Return text.ToString()
            End Using
        End Function
    End Class
End Namespace
