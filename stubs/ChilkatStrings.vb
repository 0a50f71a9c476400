' Stand-in for the outside library types Chilkat.CkString and Chilkat.StringBuilder (not to be had here).
' Only the members the engine calls: text held in a System.Text.StringBuilder, hex encoding and decoding
' of its bytes in the charset named.
Namespace Chilkat
    Public Class CkString
        Private ReadOnly _text As New System.Text.StringBuilder()

        Public Sub append(text As String)
            _text.Append(text)
        End Sub

        Public Sub hexEncode(charset As String)
            Dim encoded As String = CHILKATCRYPT2Lib.HexText.FromBytes(System.Text.Encoding.GetEncoding(charset).GetBytes(_text.ToString()))
            _text.Clear().Append(encoded)
        End Sub

        Public Function getString() As String
            Return _text.ToString()
        End Function
    End Class

    Public Class StringBuilder
        Private ReadOnly _text As New System.Text.StringBuilder()

        Public Function Append(text As String) As Boolean
            _text.Append(text)
            Return True
        End Function

        ' Only the "hex" encoding is called.
        Public Function Encode(encoding As String, charset As String) As Boolean
            If Not String.Equals(encoding, "hex", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim encoded As String = CHILKATCRYPT2Lib.HexText.FromBytes(System.Text.Encoding.GetEncoding(charset).GetBytes(_text.ToString()))
            _text.Clear().Append(encoded)
            Return True
        End Function

        Public Function Decode(encoding As String, charset As String) As Boolean
            If Not String.Equals(encoding, "hex", StringComparison.OrdinalIgnoreCase) Then Return False
            Try
                Dim decoded As String = System.Text.Encoding.GetEncoding(charset).GetString(CHILKATCRYPT2Lib.HexText.ToBytes(_text.ToString()))
                _text.Clear().Append(decoded)
                Return True
            Catch ex As FormatException
                Return False
            End Try
        End Function

        Public Function GetAsString() As String
            Return _text.ToString()
        End Function
    End Class
End Namespace
