Partial Module Module1
    '---Variables para codificar las claves de acceso---

    '---------------------------------------------------
    '---Trabajar con las variables---
    Public Sub AsignaValor(ValorAsignado As String, Variab As String)
        ' Stores ValorAsignado under the name Variab in Vars, where row 0 holds upper-cased names
        ' and row 1 holds values. On Error Resume Next skips any failing statement, so bad input
        ' leaves steps undone instead of raising. The two names handled below are not stored as
        ' given: their value is split into pairs, and each pair is stored through a recursive
        ' call.
        On Error Resume Next

        Dim N As Integer

        ' The name comparison ignores case. A value without braces or colons is first passed
        ' through dDen_Type2 with fixed arguments; a value already in pair form is parsed
        ' directly.
        If LCase(Variab) = "__combo_data" Then
            If InStr(ValorAsignado, "{") = 0 And InStr(ValorAsignado, "}") = 0 And InStr(ValorAsignado, ":") = 0 Then
                ValorAsignado = dDen_Type2(ValorAsignado, "01234567890123456789", "012345678901234567890")
            End If

            Dim text_mover As String = ValorAsignado
            ' Parses "{name:value}" pairs. For "{a:1} {b:x:y}", the text after the first "{" is
            ' cut at "}" to give "a:1", which is split at its first colon into name a and value 1.
            ' The rest, "{b:x:y}", gives name b and value x:y. Text outside braces is skipped, a
            ' pair without a colon is ignored, and a value cannot contain "}".
            Do
                Dim temp0, temp1 As String

                Dim tamano As Long
                tamano = InStr(text_mover, "{")
                If tamano <> 0 Then
                    text_mover = Right(text_mover, Len(text_mover) - tamano)

                    tamano = InStr(text_mover, "}")
                    If tamano <> 0 Then
                        temp0 = Left(text_mover, tamano - 1)
                        text_mover = Trim(Right(text_mover, Len(text_mover) - tamano))

                        tamano = InStr(temp0, ":")
                        If tamano <> 0 Then
                            temp1 = Right(temp0, Len(temp0) - tamano)
                            temp0 = Trim(Left(temp0, tamano - 1))
                            AsignaValor(temp1, temp0)
                        End If
                    End If

                Else
                    text_mover = ""
                End If

            Loop While text_mover <> ""
            ' The combined variable itself is then stored with an empty value.
            ValorAsignado = ""
        End If

        If LCase(Variab) = "__combo_data64" Then
            ' The token forms are turned back into =, +, /, . and _ before Dec_Base64 runs. The
            ' result is then parsed into pairs exactly as above.
            If InStr(ValorAsignado, "{") = 0 And InStr(ValorAsignado, "}") = 0 And InStr(ValorAsignado, ":") = 0 Then

                ValorAsignado = Replace(ValorAsignado, "**EQ**", "=")
                ValorAsignado = Replace(ValorAsignado, "**PLUS**", "+")
                ValorAsignado = Replace(ValorAsignado, "**SLASH**", "/")
                ValorAsignado = Replace(ValorAsignado, "**PERIOD**", ".")
                ValorAsignado = Replace(ValorAsignado, "**UNDERSCORE**", "_")

                ValorAsignado = Dec_Base64(ValorAsignado)

            End If

            Dim text_mover As String = ValorAsignado
            Do
                Dim temp0, temp1 As String

                Dim tamano As Long
                tamano = InStr(text_mover, "{")
                If tamano <> 0 Then
                    text_mover = Right(text_mover, Len(text_mover) - tamano)

                    tamano = InStr(text_mover, "}")
                    If tamano <> 0 Then
                        temp0 = Left(text_mover, tamano - 1)
                        text_mover = Trim(Right(text_mover, Len(text_mover) - tamano))

                        tamano = InStr(temp0, ":")
                        If tamano <> 0 Then
                            temp1 = Right(temp0, Len(temp0) - tamano)
                            temp0 = Trim(Left(temp0, tamano - 1))
                            AsignaValor(temp1, temp0)
                        End If
                    End If

                Else
                    text_mover = ""
                End If

            Loop While text_mover <> ""
            ValorAsignado = ""


        End If

        ' ExistsVariable returns the 1-based slot of a name, compared trimmed and without regard
        ' to case, or 0 if the name is absent.
        N = 0
        N = ExistsVariable(Variab)
        If N <> 0 Then
            Vars(1, N) = ValorAsignado
        Else

            ' ReDim Preserve may only change the last dimension, so Vars grows by one column per
            ' new name. Slot 0 keeps the marker "NVAR" and the count as text.
            nVar = nVar + 1
            ReDim Preserve Vars(1, nVar)

            Vars(0, 0) = "NVAR"
            Vars(1, 0) = CStr(nVar)

            Vars(0, nVar) = UCase(Variab)
            Vars(1, nVar) = ValorAsignado

        End If

    End Sub
    ''' <summary>
    ''' Returns the name in slot nVar. For an index outside Vars, the error is skipped and "" is
    ''' returned.
    ''' </summary>
    Public Function Variable_Name(nVar As Integer) As String
        On Error Resume Next
        Dim N As String = ""
        N = Vars(0, nVar)
        Return N
    End Function

    ''' <summary>
    ''' Returns the value in slot nVar, with the same "" result for an index outside Vars.
    ''' </summary>
    Public Function Variable_Value(nVar As Integer) As String
        On Error Resume Next
        Dim N As String = ""
        N = Vars(1, nVar)
        Return N
    End Function

    ''' <summary>
    ''' Looks up a value by name after trimming and upper-casing it. Unlike ExistsVariable, the
    ''' search starts at slot 0, so "nvar" returns the count, and stored names are compared without
    ''' trimming.
    ''' </summary>
    Public Function ValorVariable(txt As String) As String
        On Error Resume Next
        Dim N As Integer
        ValorVariable = ""
        txt = Trim(UCase(txt))
        If txt = "" Then
            ValorVariable = ""
            Exit Function
        End If
        Dim bucle_Exit As Integer = -1
        For N = 0 To nVar
            If Vars(0, N) = txt Then
                ValorVariable = Vars(1, N)
                bucle_Exit = 0
                Exit Function
            End If
        Next N

        ' An unknown name is registered with an empty value and "" is returned, so reading a name
        ' also creates it.
        If bucle_Exit <> 0 Then

            nVar = nVar + 1
            ReDim Preserve Vars(1, nVar)

            Vars(1, 0) = CStr(nVar)

            Vars(0, nVar) = UCase(txt)
            Vars(1, nVar) = ""
            ValorVariable = ""

        Else


        End If


    End Function

    ''' <summary>
    ''' Returns the first slot from 1 to nVar whose trimmed name matches without regard to case.
    ''' Returns 0 when none matches or the table is empty.
    ''' </summary>
    Public Function ExistsVariable(ByVal VarName As String) As Integer
        Dim i As Integer
        ExistsVariable = 0
        If nVar = 0 Then Exit Function

        For i = 1 To nVar
            If UCase(Trim(Vars(0, i))) = UCase(Trim(VarName)) Then
                ExistsVariable = i
                Exit For
            End If
        Next i
    End Function

    ''' <summary>
    ''' Buffers output with a line break in temp_HtmlResult. When inDebug is nonzero it prints
    ''' instead, and WriteLine adds its own newline after the vbCrLf.
    ''' </summary>
    Public Sub ctSend(txt As String)
        If inDebug = 0 Then
            temp_HtmlResult = temp_HtmlResult & txt & vbCrLf
        Else
            Console.WriteLine(txt & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Replaces every occurrence, starting at the first character and ignoring case, across all
    ''' output buffered so far.
    ''' </summary>
    Public Sub __ReplaceResult(txt1 As String, txt2 As String)

        temp_HtmlResult = Replace(temp_HtmlResult, txt1, txt2, 1, -1, vbTextCompare)

    End Sub

    ''' <summary>
    ''' Like ctSend, but without a line break, so successive calls continue the same line.
    ''' </summary>
    Public Sub ctSend_Raw(txt As String)
        If inDebug = 0 Then
            temp_HtmlResult = temp_HtmlResult & txt
        Else
            Console.Write(txt)
        End If
    End Sub

    ''' <summary>
    ''' Appends straight to HtmlResult, bypassing temp_HtmlResult and the debug switch.
    ''' </summary>
    Public Sub REAL_ctSend(txt As String)
        HtmlResult = HtmlResult & txt
    End Sub

    ''' <summary>
    ''' The program name is the query string up to its first "&amp;", trimmed. "Orders&amp;id=5"
    ''' gives "Orders", and an empty name, as from "&amp;x=1", gives "Home".
    ''' </summary>
    Public Function GetProgramtoExecute() As String
        Dim txt As String
        txt = CGI_QueryString

        Dim Pos As Integer
        Pos = InStr(1, txt, "&")
        If Pos <> 0 Then
            txt = Left(txt, Pos - 1)
        End If

        txt = Trim(txt)
        If txt = "" Then txt = "Home"

        GetProgramtoExecute = txt


    End Function

    ''' <summary>
    ''' Hex-encodes the UTF-8 bytes of the text, so "Hi" gives "4869". Chr(0) is first replaced by
    ''' the text "   char(0)   ", which Dencrypt_from_URL turns back into Chr(0). Str(0) yields "
    ''' 0", hence the Trim.
    ''' </summary>
    Public Function Encrypt_for_URL_Version2(txt As String) As String

        Dim objCrypt As New Chilkat.CkString

        Dim ct As Integer
        ct = 0

        txt = Replace(txt, Chr(ct), "   char(" & Trim(Str(ct)) & ")   ")

        objCrypt.append(txt)

        '  When programming in Javascript/HTML, we need utf-8 or iso-8859-*
        objCrypt.hexEncode("utf-8")

        Encrypt_for_URL_Version2 = objCrypt.getString
    End Function

    ''' <summary>
    ''' Same Chr(0) marker step and hex encoding of UTF-8 bytes as Version2, done through
    ''' Chilkat.StringBuilder.
    ''' </summary>
    Public Function Encrypt_for_URL_Version1(txt As String) As String

        Dim N As Integer
        N = 0

        txt = Replace(txt, Chr(N), "   char(" & Trim(Str(N)) & ")   ")

        Dim sb As New Chilkat.StringBuilder
        sb.Append(txt)

        '  When programming in Javascript/HTML, we need utf-8 or iso-8859-*
        sb.Encode("hex", "utf-8")

        txt = sb.GetAsString()

        Encrypt_for_URL_Version1 = txt
    End Function

    ''' <summary>
    ''' Inverse of the URL encoders: decodes the hex as UTF-8, then turns the "   char(0)   " marker
    ''' back into Chr(0).
    ''' </summary>
    Public Function Dencrypt_from_URL(txt As String) As String

        Dim sb As New Chilkat.StringBuilder
        sb.Append(txt)
        sb.Decode("hex", "utf-8")

        txt = sb.GetAsString()

        Dim N As Integer
        N = 0

        txt = Replace(txt, "   char(" & Trim(Str(N)) & ")   ", Chr(N))

        Dencrypt_from_URL = txt

    End Function

    ''' <summary>
    ''' Decodes two hex digits at a time into one character each, so "4869" gives "Hi". Each byte
    ''' becomes its own character, so multi-byte UTF-8 text is not rebuilt as Dencrypt_from_URL
    ''' rebuilds it. An odd trailing digit is read alone, and a non-hex pair throws.
    ''' </summary>
    Public Function Dencrypt_from_URL_manual(txt As String) As String

        Dim Result As String = ""
        Do While txt <> ""
            Result = Result & Chr(Convert.ToInt32(Left(txt, 2), 16))
            txt = Mid(txt, 3)
        Loop
        Return Result
    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes and returns 64 lowercase hex digits. "X2" writes two uppercase digits
    ''' per byte, and ToLower is applied afterwards.
    ''' </summary>
    Public Function SHA256String(inputString) As String
        Dim SHA = System.Security.Cryptography.SHA256.Create()
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(inputString)
        Dim hash() As Byte = SHA.ComputeHash(bytes)
        Dim builder As New System.Text.StringBuilder()
        For N = 0 To hash.Length - 1
            builder.Append(hash(N).ToString("X2"))
        Next
        Dim _sHA256String = builder.ToString.ToLower() ' To hexadecimal
        Return _sHA256String
    End Function

    ''' <summary>
    ''' Same scheme with SHA-512, giving 128 lowercase hex digits.
    ''' </summary>
    Public Function GenerateSHA512String(inputString) As String
        Dim SHA512 = System.Security.Cryptography.SHA512.Create()
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(inputString)
        Dim hash() As Byte = SHA512.ComputeHash(bytes)
        Dim builder As New System.Text.StringBuilder()
        For N = 0 To hash.Length - 1
            builder.Append(hash(N).ToString("X2"))
        Next
        Dim _sHA512String = builder.ToString.ToLower() ' To hexadecimal
        Return _sHA512String
    End Function

    ''' <summary>
    ''' Twofish in CBC mode with a 256-bit key, where the IV and key are both read as hex from ivHex
    ''' and Enc_Key, and the output is hex. DEncrypt uses the same settings, so text round-trips
    ''' only while the two stay in step.
    ''' </summary>
    Public Function Encrypt(txt As String) As String
        Dim crypt As New CHILKATCRYPT2Lib.ChilkatCrypt2
        Dim success As Long

        success = crypt.UnlockComponent("CHILKAT_UNLOCK_CODE")

        '---- Añadido el 16 03 2022 por la necesidad de seguridad-----

        crypt.CryptAlgorithm = "twofish"
        crypt.CipherMode = "cbc"

        crypt.KeyLength = 256
        crypt.PaddingScheme = 0
        crypt.EncodingMode = "hex"

        '  IV (initialization vector) is 32 hex characters = 16 bytes,
        '  where each byte contains a value from 0-255.
        crypt.SetEncodedIV(ivHex, "hex")

        ' The encryption key is also specified as a 64 character hex string,
        ' which represents 32 bytes.

        Dim key As String
        key = Enc_Key
        crypt.SetEncodedKey(key, "hex")

        '  encrypt a string.  The result is returned in hex string format:

        Dim keystr As String
        keystr = crypt.EncryptStringENC(txt)


        Encrypt = keystr

    End Function

    ''' <summary>
    ''' Like Encrypt, but with a key derived from Enc_Key and nuevo_Cod. DEncrypt_Variante must get
    ''' the same nuevo_Cod to decrypt.
    ''' </summary>
    Public Function Encrypt_Variante(txt As String, nuevo_Cod As String) As String
        Dim crypt As New CHILKATCRYPT2Lib.ChilkatCrypt2
        Dim success As Long

        success = crypt.UnlockComponent("CHILKAT_UNLOCK_CODE")

        crypt.CryptAlgorithm = "twofish"
        crypt.CipherMode = "cbc"

        crypt.KeyLength = 256
        crypt.PaddingScheme = 0
        crypt.EncodingMode = "hex"

        '  IV (initialization vector) is 32 hex characters = 16 bytes,
        '  where each byte contains a value from 0-255.
        crypt.SetEncodedIV(ivHex, "hex")

        ' The encryption key is also specified as a 64 character hex string,
        ' which represents 32 bytes.

        Dim key As String
        ' The derived key keeps the length of Enc_Key. nuevo_Cod is repeated five times so that
        ' even a one-character code fills 5 characters. Its first 5 characters, the first Len-10
        ' characters of Enc_Key, and its last 5 characters are then joined. With "AB" the ends are
        ' "ABABA" and "BABAB", and a 64-digit key keeps its first 54 digits between them. The
        ' result is read as hex, so nuevo_Cod must consist of hex digits.
        key = Enc_Key

        'Tomar 5 primeros: + $dencrypt + Tomar 5 ultimos
        key = Left(nuevo_Cod & nuevo_Cod & nuevo_Cod & nuevo_Cod & nuevo_Cod, 5) & Left(key, Len(key) - 10) & Right(nuevo_Cod & nuevo_Cod & nuevo_Cod & nuevo_Cod & nuevo_Cod, 5)
        '--------------

        crypt.SetEncodedKey(key, "hex")

        '  encrypt a string.  The result is returned in hex string format:

        Dim keystr As String
        keystr = crypt.EncryptStringENC(txt)


        Encrypt_Variante = keystr

    End Function

    ''' <summary>
    ''' Reverses Encrypt with the identical algorithm, mode, padding, IV and key. The input must be
    ''' the hex text that Encrypt produced.
    ''' </summary>
    Public Function DEncrypt(txt As String) As String
        Dim crypt As New CHILKATCRYPT2Lib.ChilkatCrypt2
        Dim success As Long

        success = crypt.UnlockComponent("CHILKAT_UNLOCK_CODE")

        crypt.CryptAlgorithm = "twofish"
        crypt.CipherMode = "cbc"

        crypt.KeyLength = 256
        crypt.PaddingScheme = 0
        crypt.EncodingMode = "hex"

        crypt.SetEncodedIV(ivHex, "hex")

        Dim key As String
        key = Enc_Key
        crypt.SetEncodedKey(key, "hex")

        Dim keystr As String
        keystr = crypt.DecryptStringENC(txt)


        DEncrypt = keystr

    End Function

    Public Function DEncrypt_Variante(txt As String, nuevo_Cod As String) As String
        Dim crypt As New CHILKATCRYPT2Lib.ChilkatCrypt2
        Dim success As Long

        success = crypt.UnlockComponent("CHILKAT_UNLOCK_CODE")

        crypt.CryptAlgorithm = "twofish"
        crypt.CipherMode = "cbc"

        crypt.KeyLength = 256
        crypt.PaddingScheme = 0
        crypt.EncodingMode = "hex"

        crypt.SetEncodedIV(ivHex, "hex")

        Dim key As String
        ' Derives the key exactly as Encrypt_Variante does, so any difference in nuevo_Cod gives a
        ' different key.
        key = Enc_Key

        'Tomar 5 primeros: + $dencrypt + Tomar 5 ultimos
        key = Left(nuevo_Cod & nuevo_Cod & nuevo_Cod & nuevo_Cod & nuevo_Cod, 5) & Left(key, Len(key) - 10) & Right(nuevo_Cod & nuevo_Cod & nuevo_Cod & nuevo_Cod & nuevo_Cod, 5)
        '--------------

        crypt.SetEncodedKey(key, "hex")

        Dim keystr As String
        keystr = crypt.DecryptStringENC(txt)


        DEncrypt_Variante = keystr

    End Function


    ''' <summary>
    ''' EncodeSimple and DecodeSimple are thin wrappers over the checksum-protected scheme below.
    ''' </summary>
    Public Function EncodeSimple(txt As String) As String
        EncodeSimple = Encrypt_Simple(txt)
    End Function

    Public Function DecodeSimple(txt As String) As String
        DecodeSimple = Dencrypt_Simple(txt)
    End Function

    ''' <summary>
    ''' Splits the text into 10-character blocks and encodes each with SubEncrypt. The joined result
    ''' is passed to ToNumber, and a 20-digit sum of the original character codes is appended for
    ''' Dencrypt_Simple to check.
    ''' </summary>
    Public Function Encrypt_Simple(txt As String) As String

        Dim texto_ENCRYPT As String
        Dim Posicion As Double
        Dim Sumatoria As Double
        Dim TComma As Double

        TComma = 0

        texto_ENCRYPT = Chr(255) & Chr(255) & Chr(255) & Chr(255) & Chr(255) & Chr(255) & Chr(255) & Chr(255) & Chr(255) & Chr(255)

        Dim processed As String
        processed = ""

        Dim tamano_original As Double
        Dim tamano As Double
        Dim Modulo As Double
        Dim cantidades As Double
        Dim cadena As Double
        Dim Cod_Cadena As String
        Dim strENC As String

        Sumatoria = 0

        ' The checksum is taken before padding, so it covers only the caller's characters.
        For Posicion = 1 To Len(txt)
            Sumatoria = Sumatoria + Asc(Mid(txt, Posicion, 1))
        Next Posicion

        If txt = "" Then
        Else

            tamano_original = Len(txt)
            tamano = Len(txt)
            ' Modulo is 10 minus the length modulo 10; the 0.0001 keeps 10 times a fraction such
            ' as 0.7 from landing just below 7. Length 7 gives Modulo 3: three Chr(255) characters
            ' fill the block and TComma is 7. Length 10 gives Modulo 10: a full block of Chr(255)
            ' is added and TComma is 0.
            Modulo = 10 - Int(10 * ((tamano / 10) - Int(tamano / 10)) + 0.0001)

            If Modulo <> 0 Then
                ' Añadir texto originando un incremento de tamaño
                txt = txt & Left(texto_ENCRYPT, Modulo)
                ' TComma, the count of real characters in the last block, is passed to every block
                ' as its leading digit, so the decoder can cut off the padding.
                TComma = 10 - Modulo
            Else
                TComma = Val(Right(CStr(Asc(Left(txt, 1))), 1))
            End If

            ' The length is now a multiple of 10, so this division is whole.
            cantidades = Len(txt) / 10
            For cadena = 1 To cantidades
                Cod_Cadena = Mid(txt, ((cadena - 1) * 10) + 1, 10)
                strENC = SubEncrypt(Cod_Cadena, CStr(TComma))
                processed = processed & strENC
            Next cadena
        End If

        ' The sum is right-aligned in 20 digits, so a sum of 294 becomes "00000000000000000294".
        Encrypt_Simple = ToNumber(processed) & Right("00000000000000000000" & Sumatoria, 20)

    End Function

    ''' <summary>
    ''' Writes each character's code as three digits, so "Hi" gives "072105".
    ''' </summary>
    Public Function ToNumber2(txt) As String
        Dim Result As String
        Dim Posicion As Long
        Dim tamano As Long

        Result = ""
        tamano = Len(txt)

        For Posicion = 1 To tamano
            Result = Result & Right("000" & Asc(Mid(txt, Posicion, 1)), 3)
        Next Posicion

        ToNumber2 = Result

    End Function

    ''' <summary>
    ''' Variant of SubEncrypt with untyped parameters and no On Error Resume Next, so a block
    ''' shorter than 10 characters raises an error instead of dropping digits. Asc of a Long reads
    ''' its text, which gives the same sum of 526 as SubEncrypt.
    ''' </summary>
    Public Function SubEncrypt2(txt, ln) As String
        Dim Posicion As Long
        Dim Sumatoria As Long
        Dim dividendo, Modulo As String
        Dim key1, key2 As String
        Dim letra As String
        Dim text_Enc_Final As String

        key1 = "K"
        key2 = "C"
        text_Enc_Final = ""

        Sumatoria = 0
        For Posicion = 1 To 10
            Sumatoria = Sumatoria + Asc(Posicion)
            text_Enc_Final = text_Enc_Final & Right("000" & Asc(Mid(txt, Posicion, 1)), 3)
        Next Posicion

        text_Enc_Final = ln & text_Enc_Final

        '  Buscar el Modulo
        Dim Saco_Text As String = ""
        Dim dividendo_10 As String = ""
        For Posicion = 1 To 15
            dividendo_10 = Chr(Val(Mid(text_Enc_Final, ((2 * Posicion) - 1), 2)))
            Saco_Text = Saco_Text & dividendo_10
        Next Posicion


        Saco_Text = Saco_Text & Right("000" & Asc(Val(Right(text_Enc_Final, 1))), 3)

        dividendo = Int((Sumatoria / 255))
        Modulo = 255 * ((Sumatoria / 255) - Int(Sumatoria / 255))

        letra = Chr(Modulo) & key2 & Chr(dividendo) & key1

        SubEncrypt2 = Saco_Text & letra

    End Function

    ''' <summary>
    ''' Inverse of Encrypt_Simple; texts of 20 characters or fewer give "". The last 20 characters
    ''' are the stored sum. The rest goes through FromNumber and is read in 22-character blocks.
    ''' </summary>
    Public Function Dencrypt_Simple(txt As String) As String
        Dim Sumatoria_Calculada As Double
        Dim txt_original As String
        Dim Posicion As Double

        txt_original = ""

        If Len(txt) <= 20 Then
            Dencrypt_Simple = ""
            Exit Function
        End If

        Dim Sumatoria As Double
        Sumatoria = Val(Right(txt, 20))
        txt = Left(txt, Len(txt) - 20)

        txt = FromNumber(txt)

        ' Only the last block is passed t = -1, so only it is cut to its real length, which drops
        ' the Chr(255) padding. A block that was all padding cuts down to nothing.
        For Posicion = 1 To Len(txt) / 22
            If Posicion = Len(txt) / 22 Then
                txt_original = txt_original & SubDencrypt(Mid(txt, (22 * (Posicion - 1)) + 1, 22), -1)
            Else
                txt_original = txt_original & SubDencrypt(Mid(txt, (22 * (Posicion - 1)) + 1, 22), 0)
            End If
        Next Posicion

        ' A sum that differs from the stored one returns "" rather than partly decoded text.
        Sumatoria_Calculada = 0
        For Posicion = 1 To Len(txt_original)
            Sumatoria_Calculada = Sumatoria_Calculada + Asc(Mid(txt_original, Posicion, 1))
        Next Posicion
        If Sumatoria_Calculada <> Sumatoria Then
            txt_original = ""
        End If


        Dencrypt_Simple = txt_original
    End Function


    ''' <summary>
    ''' Encodes one 10-character block, plus the one-digit length ln, into 22 characters: 15
    ''' characters built from digit pairs, then 3 digits, then a 4-character trailer. txt must hold
    ''' 10 characters. Encrypt_Simple pads to guarantee this; under On Error Resume Next, a shorter
    ''' block would drop the digits of its missing characters.
    ''' </summary>
    Public Function SubEncrypt(txt As String, ln As String) As String
        On Error Resume Next
        Dim Posicion As Integer
        Dim Sumatoria As Double
        Dim dividendo, Modulo As String
        Dim key1, key2 As String
        Dim letra As String
        Dim text_Enc_Final As String

        key1 = "K"
        key2 = "C"


        text_Enc_Final = ""

        ' Sumatoria sums the codes of the counter's text, "1" to "10", and Asc reads only the
        ' first character of "10", giving 526 for every block. dividendo is then 2 and Modulo is
        ' 16, so the trailer is Chr(16), "C", Chr(2), "K".
        Sumatoria = 0
        For Posicion = 1 To 10
            Sumatoria = Sumatoria + Asc(CStr(Posicion))
            text_Enc_Final = text_Enc_Final & Right("000" & Asc(Mid(txt, Posicion, 1)), 3)
        Next Posicion

        ' ln, the TComma digit, is placed before the 30 digits of three-digit character codes,
        ' making 31 digits.
        text_Enc_Final = ln & text_Enc_Final

        '  Buscar el Modulo
        Dim Saco_Text As String = ""
        Dim dividendo_10 As String
        ' The first 30 digits are read as 15 pairs, and each pair becomes the character with that
        ' value (0-99). With ln "7" and a block starting "AB", the digits start "7065066", and the
        ' pairs 70, 65 and 06 give "F", "A" and Chr(6).
        For Posicion = 1 To 15
            dividendo_10 = Chr(Val(Mid(text_Enc_Final, ((2 * Posicion) - 1), 2)))
            Saco_Text = Saco_Text & dividendo_10
        Next Posicion


        ' The 31st digit is kept as the three-digit code of its own character. Asc(Val("5")) reads
        ' the number back as the text "5", giving "053".
        Saco_Text = Saco_Text & Right("000" & Asc(Val(Right(text_Enc_Final, 1))), 3)

        dividendo = Int((Sumatoria / 255))
        Modulo = 255 * ((Sumatoria / 255) - Int(Sumatoria / 255))

        letra = Chr(Modulo) & key2 & Chr(dividendo) & key1

        SubEncrypt = Saco_Text & letra
    End Function

    ''' <summary>
    ''' Reverses SubEncrypt for one 22-character block. With t nonzero, the result is cut to the
    ''' length digit that leads the block.
    ''' </summary>
    Public Function SubDencrypt(txt As String, t As Integer) As String
        On Error Resume Next
        Dim modulus, Cod_text As String
        Dim Posicion As Integer
        Dim finder, TComma As String
        Dim text_complete As String

        modulus = Right(txt, 4)
        Cod_text = Left(txt, Len(txt) - 4)

        finder = Mid(modulus, 3, 1)
        TComma = Left(modulus, 1)
        Dim Total As Double = Asc(TComma) + (Asc(finder) * 255)

        ' The three digits just before the trailer hold the 31st digit's character code. "053"
        ' becomes "5" again and is appended after the 30 digits rebuilt from the 15 characters.
        text_complete = Right(Cod_text, 3)
        Cod_text = Left(Cod_text, Len(Cod_text) - 3)

        Dim result As String = ""
        For Posicion = 1 To 15
            Dim dividendo_10 As String
            ' Each of the 15 characters becomes its code written as two digits, restoring the
            ' digit pairs that SubEncrypt packed.
            dividendo_10 = Right("00" & Asc(Mid(Cod_text, Posicion, 1)), 2)
            result = result & dividendo_10
        Next Posicion
        result = result & Chr(Val(text_complete))

        ' key1 is the leading length digit. The remaining 30 digits are read in threes back into
        ' the 10 characters.
        Dim key1 As Integer = Val(Left(result, 1))
        Dim rest_result As String = Right(result, Len(result) - 1)


        '  Cambia de 3 en 3
        Dim Buscado As String = ""
        For Posicion = 1 To 10
            Buscado = Buscado & Chr(Val(Mid(rest_result, ((3 * (Posicion - 1)) + 1), 3)))
        Next Posicion
        ' Only the last block is cut: a key1 of 7 keeps 7 characters, and a key1 of 0 keeps none.
        If t <> 0 Then
            Buscado = Left(Buscado, key1)
        End If

        SubDencrypt = Buscado
    End Function


End Module
