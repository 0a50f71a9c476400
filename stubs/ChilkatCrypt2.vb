' Stand-in for the outside COM library CHILKATCRYPT2Lib.ChilkatCrypt2 (not to be had here).
' Only the members the engine calls; Twofish-CBC with PKCS#7 padding through BouncyCastle.Cryptography,
' key and IV given as hex, cipher text as uppercase hex. UnlockComponent always refuses.
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Paddings
Imports Org.BouncyCastle.Crypto.Parameters

Namespace CHILKATCRYPT2Lib
    Public Class ChilkatCrypt2
        Public Property CryptAlgorithm As String = "twofish"
        Public Property CipherMode As String = "cbc"
        Public Property KeyLength As Integer = 256
        Public Property PaddingScheme As Integer = 0
        Public Property EncodingMode As String = "hex"
        Private _key As Byte() = New Byte(31) {}
        Private _iv As Byte() = New Byte(15) {}

        Public Function UnlockComponent(code As String) As Integer
            Return 0
        End Function

        Public Sub SetEncodedKey(value As String, encoding As String)
            _key = HexText.ToBytes(value)
        End Sub

        Public Sub SetEncodedIV(value As String, encoding As String)
            _iv = HexText.ToBytes(value)
        End Sub

        Private Function Run(forEncryption As Boolean, data As Byte()) As Byte()
            Dim cipher As New PaddedBufferedBlockCipher(New CbcBlockCipher(New TwofishEngine()), New Pkcs7Padding())
            cipher.Init(forEncryption, New ParametersWithIV(New KeyParameter(_key), _iv))
            Return cipher.DoFinal(data)
        End Function

        Public Function EncryptStringENC(text As String) As String
            Return HexText.FromBytes(Run(True, System.Text.Encoding.UTF8.GetBytes(If(text, ""))))
        End Function

        ' Anything that is not hex of whole blocks, or does not decrypt and unpad, gives "".
        Public Function DecryptStringENC(text As String) As String
            Try
                Dim data As Byte() = HexText.ToBytes(text)
                If data.Length = 0 OrElse data.Length Mod 16 <> 0 Then Return ""
                Return New System.Text.UTF8Encoding(False, True).GetString(Run(False, data))
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class

    Friend Module HexText
        Public Function FromBytes(data As Byte()) As String
            Return BitConverter.ToString(data).Replace("-", "")
        End Function

        ' Throws FormatException for text that is not hex.
        Public Function ToBytes(text As String) As Byte()
            text = If(text, "").Trim()
            If text.Length Mod 2 <> 0 Then Throw New FormatException("odd hex length")
            Dim data(text.Length \ 2 - 1) As Byte
            For i As Integer = 0 To data.Length - 1
                data(i) = Convert.ToByte(text.Substring(i * 2, 2), 16)
            Next
            Return data
        End Function
    End Module
End Namespace
