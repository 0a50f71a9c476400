' Turns a CGI request into named values. Get_CGI_Vars copies the server's environment variables
' into the module's CGI_ fields. LoadInitialVariables passes those fields to AsignaValor under
' their CGI names. GetFormData parses the query string and any request body. Form fields go
' through StorePairs for query strings and URL-encoded or line-based bodies, or through
' StorePairs_MultiFormData for multipart bodies, and each pair ends in a call to AsignaValor.
' Get_CGI_Vars must run first, since the other two read the CGI_ fields it fills.
Imports System.IO 'Para FileStream
Imports System.Text

Partial Friend Module Module1


    '-----------------------------------------------------------------------------------------------
    'CGI Variables
    '-----------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------
    ' Get_CGI_Vars - Loads the CGI variables
    '-----------------------------------------------------------------------------------------------

    Public Sub Get_CGI_Vars()

        ' GetEnvironmentVariable returns Nothing for a variable the server did not set, and the VB
        ' string functions used later on these fields (InStr, Len) read Nothing as an empty
        ' string.
        CGI_Accept = Environment.GetEnvironmentVariable("HTTP_ACCEPT")
        CGI_AuthType = Environment.GetEnvironmentVariable("AUTH_TYPE")
        CGI_ContentLength = Environment.GetEnvironmentVariable("CONTENT_LENGTH")
        CGI_ContentType = Environment.GetEnvironmentVariable("CONTENT_TYPE")
        CGI_GatewayInterface = Environment.GetEnvironmentVariable("GATEWAY_INTERFACE")
        CGI_PathInfo = Environment.GetEnvironmentVariable("PATH_INFO")
        CGI_PathTranslated = Environment.GetEnvironmentVariable("PATH_TRANSLATED")
        CGI_QueryString = Environment.GetEnvironmentVariable("QUERY_STRING")
        CGI_Referer = Environment.GetEnvironmentVariable("HTTP_REFERER")
        CGI_RemoteAddr = Environment.GetEnvironmentVariable("REMOTE_ADDR")
        CGI_RemoteHost = Environment.GetEnvironmentVariable("REMOTE_HOST")
        CGI_RemoteIdent = Environment.GetEnvironmentVariable("REMOTE_IDENT")
        CGI_RemoteUser = Environment.GetEnvironmentVariable("REMOTE_USER")
        CGI_RequestMethod = Environment.GetEnvironmentVariable("REQUEST_METHOD")
        CGI_ScriptName = Environment.GetEnvironmentVariable("SCRIPT_NAME")
        CGI_ServerSoftware = Environment.GetEnvironmentVariable("SERVER_SOFTWARE")
        CGI_ServerName = Environment.GetEnvironmentVariable("SERVER_NAME")
        CGI_ServerPort = Environment.GetEnvironmentVariable("SERVER_PORT")
        CGI_ServerProtocol = Environment.GetEnvironmentVariable("SERVER_PROTOCOL")
        CGI_UserAgent = Environment.GetEnvironmentVariable("HTTP_USER_AGENT")

    End Sub

    '-----------------------------------------------------------------------------------------------
    ' GetFormData - Reads the GET string and the POST string into the pair
    '       array
    '-----------------------------------------------------------------------------------------------
    Public Sub GetFormData()

        Dim Data As String
        Dim QMLoc As Integer ' Question Mark Location


        Data = ""


        'CHECK QUERY STRING
        QMLoc = InStrRev(CGI_QueryString, "?")

        ' Only the text after the last "?" is parsed. Example: "page?a=1&b=2" has "?" at 5 of 12
        ' characters, so the last 7, "a=1&b=2", are kept. Without a "?", the whole string is used.
        If QMLoc <> 0 Then
            Data = Right$(CGI_QueryString, Len(CGI_QueryString) - QMLoc)
        Else
            Data = CGI_QueryString
        End If


        ' Query pairs are stored first, and the body pairs from the calls below are appended after
        ' them in tPair.
        StorePairs(Data)

        Dim iContentLength As Long
        ' The body length is looked up by name through ValorVariable. Val gives 0 for an empty or
        ' non-numeric value, and 0 skips body reading altogether.
        iContentLength = Val(Module1.ValorVariable("CONTENT_LENGTH"))

        If iContentLength > 0 Then

            'CHECK POST DATA
            Dim sMsg As String = ""
            ' iVariableSize counts the bytes still expected and drives the loop. It falls by the
            ' bytes actually read on each pass.
            Dim iVariableSize As Long = iContentLength ' variable fileLenght varaible size of the file getted
            Dim iBufferSize As Integer = 255 ' buffer size size of the buffers  in the bytes / 1 kb
            Dim iRead As Integer ' iActualRead - varable en la que pondremos el numero de datos leidos en la iteración anterior
            'iRead  numero de datos le‚dos en el buffer durante la ejecuci¢n actual del bucle
            Dim fsStdin As Stream = Console.OpenStandardInput()


            ' Reads stdin in chunks of at most 255 bytes until the announced length is used up.
            ' Example: a length of 600, with full reads, takes 255, then 255, then a last pass
            ' that asks for exactly the remaining 90.
            Do
                If iVariableSize <= iBufferSize Then ' if we are close to the end of the file
                    ' In VB this array has iVariableSize+1 elements, but only iVariableSize bytes
                    ' are requested. A short read leaves the rest for the next pass.
                    Dim bBuffer(iVariableSize) As Byte      ' resize buffer to read the remainig data
                    iRead = fsStdin.Read( _
                    bBuffer, _
                    0, _
                    iVariableSize)

                    If iRead <= 0 Then Exit Do ' end of input before the announced length

                    ' Bytes are turned into text one character each, with the ANSI code page 1252 of
                    ' the Windows host, so that Asc() gives the bytes back (__SAVEBINARY).
                    Dim charData() As Char = Encoding.GetEncoding(1252).GetChars(bBuffer, 0, iRead)
                    sMsg = sMsg & New String(charData)

                    charData = Nothing

                    iVariableSize = iVariableSize - iRead
                    bBuffer = Nothing
                Else
                    ' length bigger the buffer
                    Dim bBuffer(iBufferSize) As Byte        ' buffer can read iBufferSize

                    iRead = fsStdin.Read( _
                    bBuffer, _
                    0, _
                    iBufferSize)

                    If iRead <= 0 Then Exit Do ' end of input before the announced length

                    Dim charData() As Char = Encoding.GetEncoding(1252).GetChars(bBuffer, 0, iRead)
                    sMsg = sMsg & New String(charData)
                    charData = Nothing

                    iVariableSize = iVariableSize - iRead
                    bBuffer = Nothing
                End If
            Loop Until iVariableSize = 0

            ' A multipart body (a form with files) goes to its own parser; any other body is the
            ' page's UTF-8 text and goes through the plain parser, which splits a body containing
            ' CRLF by lines.
            If InStr(CGI_ContentType, "multipart/form-data", CompareMethod.Text) <> 0 Then
                ' The 1252 text goes in unchanged, so file contents keep one character per byte.
                StorePairs_MultiFormData(sMsg)
            Else
                ' Turning the characters back into their 1252 bytes and reading those as UTF-8
                ' restores non-ASCII text the browser sent as UTF-8, such as an "é" that arrived
                ' as two characters.
                StorePairs(Encoding.UTF8.GetString(Encoding.GetEncoding(1252).GetBytes(sMsg)))
            End If

        End If

        '''''''''''''''''''' - Fin - todo lo que lee el envio POST

    End Sub


    '-----------------------------------------------------------------------------------------------
    ' StorePairs_MultiFormData - Stores values in the name/value pair array for MULTIPART Form data

    Public Sub StorePairs_MultiFormData(ByVal sData As String)

        ' Works on the body as 1252 text, one character per byte, and finds each part by text
        ' search for its Content-Disposition header rather than by splitting on the boundary.
        Dim i, iEntries, q As Long
        Dim sResult, sTmp, sData_filename, sData_BinaryData, sData_Name As String


        sData_Name = ""
        sData_BinaryData = ""
        sTmp = sData


        'How many entries?
        '------------------------
        iEntries = 0


        ' Counts the parts by finding the Content-Disposition marker again and again and cutting
        ' past it. The count fixes how many times the loop below runs. With no marker at all, the
        ' Until test ends the loop at once and iEntries stays 0.
        Do 'LOOP
            q = InStr(sTmp, "Content-Disposition: form-data; name=", CompareMethod.Text)
            If q Then
                iEntries = iEntries + 1
                ' Cutting q + 10 characters lands inside the marker just found, so the next search
                ' finds the following one.
                sTmp = Right(sTmp, Len(sTmp) - q - 10)
            End If
        Loop Until InStr(sTmp, "Content-Disposition: form-data; name=", CompareMethod.Text) = 0


        'No hay más Entries
        If iEntries = 0 Then Exit Sub

        'Find the multipart boundary
        '------------------------------

        q = InStr(sData, vbCrLf)
        ' The boundary is taken as the whole first line of the body, including its leading dashes,
        ' which is how it appears before each later part.
        sResult = Left(sData, q - 1)

        'Step through values
        '-----------------------

        For i = 1 To iEntries
            sData_Name = ""
            sData_BinaryData = ""

            'Content-Disposition: form-data; name="Name2"
            q = InStr(sData, "Content-Disposition: form-data; name=", CompareMethod.Text)
            ' Drops everything before this part's marker plus the marker's first character, so the
            ' searches below start inside this part's header and cannot match an earlier part.
            sData = Right(sData, Len(sData) - q)


            'Get variable name
            '------------------------
            q = InStr(sData, "=""", CompareMethod.Binary)
            ' Skips through the "=" and the opening quote, so sData starts at the field name.
            sData = Right(sData, Len(sData) - q - 1)


            q = InStr(sData, """", CompareMethod.Binary)
            sTmp = Left(sData, q - 1)


            sData_Name = sTmp
            ' Cuts the name, its closing quote and the two characters after it. After name="a"
            ' this leaves "filename=..." when a filename follows, or else the CRLF of the blank
            ' line before the value.
            sData = Right(sData, Len(sData) - q - 2)

            sData_filename = ""
            'Get Filename

            '------------------

            If LCase(Left(sData, 8)) = "filename" Then
                ' For a file part, takes the quoted filename. It then skips the rest of that
                ' header line and one more line (the part's Content-Type), so sData starts at the
                ' CRLF of the blank line before the file bytes.
                q = InStr(sData, "=", CompareMethod.Binary)
                sData = Right(sData, Len(sData) - q - 1)
                q = InStr(sData, """", CompareMethod.Binary)
                sData_filename = Left(sData, q - 1)

                sData = Right(sData, Len(sData) - q)
                q = InStr(sData, vbCrLf, CompareMethod.Binary)
                sData = Right(sData, Len(sData) - q - 1)
                q = InStr(sData, vbCrLf, CompareMethod.Binary)
                sData = Right(sData, Len(sData) - q - 1)

            End If
            ' Drops that CRLF, so in both cases sData now starts at the first character of the
            ' value.
            sData = Right(sData, Len(sData) - 2) 'Even smaller

            'Get data for this entry

            q = InStr(sData, sResult, CompareMethod.Binary)

            ' The value ends where the CRLF before the next boundary line begins. Example: for
            ' "value", CRLF, "--b", the boundary is found at 8 and Left takes 8 - 3 = 5
            ' characters. When no boundary is found, q is 0 and the value is empty.
            If q - 3 > 0 Then
                sTmp = Left(sData, q - 3)
            Else
                sTmp = ""
            End If

            ' Cutting only q characters leaves sData one character into the boundary, so the next
            ' part's marker is still ahead.
            If Len(sData) - q > 0 Then
                sData = Right(sData, Len(sData) - q)
            Else
                sData = ""
            End If


            ' Only text fields are changed. Single quotes, double dashes and double quotes become
            ' HTML numeric references, then the "..." and "...|..." markers are handled as in
            ' StorePairs. File bytes are stored as read.
            If sData_filename = "" Then

                sTmp = Replace(sTmp, "'", "&#39;")
                sTmp = Replace(sTmp, "--", "&#45;&#45;")
                sTmp = Replace(sTmp, """", "&#34;")
                ' A value wrapped in "..." at both ends loses the wrapping. The length test keeps
                ' a value such as "....." (5 characters) from being cut, because its two markers
                ' overlap.
                If Left(sTmp, 3) = "..." And Right(sTmp, 3) = "..." And Len(sTmp) >= 6 Then
                    sTmp = Right(sTmp, Len(sTmp) - 3)
                    sTmp = Left(sTmp, Len(sTmp) - 3)
                End If

                Dim posición As Double
                ' When "...|..." occurs, only the text after its first occurrence is kept.
                ' Example: "abc...|...xyz" has the marker at 4, and 4 + 6 < 13, so the last 13 -
                ' 10 = 3 characters, "xyz", remain. A marker with nothing after it gives an empty
                ' value.
                posición = InStr(sTmp, "...|...")

                If posición Then
                    If posición + 6 < Len(sTmp) Then
                        sData_BinaryData = Right(sTmp, Len(sTmp) - posición - 6)
                    Else
                        sData_BinaryData = ""
                    End If
                Else
                    sData_BinaryData = sTmp
                End If

            Else
                sData_BinaryData = sTmp
            End If


            '----------------------------------------------------------------------

            AsignaValor(sData_BinaryData, sData_Name)
            Dim iLen As String


            Try
                iLen = Len(sData_BinaryData.ToString).ToString
            Catch
                iLen = "0"
                sData_BinaryData = ""
            End Try

            '----------------------------------------------------------------------


            If sData_filename <> "" Then
                ' Keeps only the part after the last backslash, so "C:\docs\a.txt" becomes
                ' "a.txt". A name that ends in a backslash becomes empty.
                q = InStrRev(sData_filename, "\", , CompareMethod.Binary)
                If q <> 0 Then
                    If Len(sData_filename) - q > 0 Then
                        sData_filename = Right(sData_filename, Len(sData_filename) - q)
                    Else
                        sData_filename = ""
                    End If
                End If

                'ahora guardamos el nombre del fichero
                ' Check if there is an extension already
                Dim sTempIn As String = sData_filename
                Dim dExtensionLocation As Double = 0

                ' Splits at the last dot. The text before it goes to <name>_filename and at most
                ' three characters after it go to <name>_fileextension. Example:
                ' "report.final.html" gives "report.final" and "htm".
                dExtensionLocation = InStrRev(sTempIn, ".")
                If dExtensionLocation <> 0 Then
                    AsignaValor(Left(sTempIn, dExtensionLocation - 1), sData_Name & "_filename")
                    AsignaValor(Mid(sTempIn, dExtensionLocation + 1, 3), sData_Name & "_fileextension")
                Else

                    AsignaValor(sTempIn, sData_Name & "_filename")
                    AsignaValor("", sData_Name & "_fileextension")

                End If
            Else
                ' Text fields also get empty _filename and _fileextension entries, so those names
                ' exist for each field handled here.
                AsignaValor("", sData_Name & "_filename")
                AsignaValor("", sData_Name & "_fileextension")
            End If



        Next i



    End Sub

    '-----------------------------------------------------------------------------------------------
    ' Use this to encode a value in order to send it through the Internet
    '-----------------------------------------------------------------------------------------------
    Public Function UrlEncode(ByVal sEncoded As String) As String
        'Does NOT seem to properly convert to any other language
        'We've done the basics of German

        Dim sThis As String
        Dim i As Long

        'Traditional HTML Safe Map
        '-------------------------
        sThis = "¡¢£¤¥¦§¨©ª«¬"
        ' Despite the name, the output uses HTML numeric character references, not %XX escapes.
        ' Each character's code point is its index in the string plus the base, so each string
        ' must stay in code point order with no gaps.
        For i = 0 To Len(sThis) - 1
            sEncoded = Replace(sEncoded, Mid(sThis, i + 1, 1), "&#" & Trim(Str(i + 161)) & ";")
        Next i

        sThis = "®¯°±²³´µ¶·¸¹º»¼½¾¿ÀÁÂÃÄÅÆÇÈÉÊËÌÍÎÏÐÑÒÓÔÕÖ×ØÙÚÛÜÝÞßàáâãäåæçèéêëìíîïðñòóôõö÷øùúûüýþÿ"
        ' 174 is the code point of ®. Example: À is at index 18, giving 174+18 = 192 and "&#192;".
        For i = 0 To Len(sThis) - 1
            sEncoded = Replace(sEncoded, Mid(sThis, i + 1, 1), "&#" & Trim(Str(i + 174)) & ";")
        Next i

        'Others
        sThis = "Œœ"
        For i = 0 To Len(sThis) - 1
            sEncoded = Replace(sEncoded, Mid(sThis, i + 1, 1), "&#" & Trim(Str(i + 338)) & ";")
        Next i

        sThis = "Šš"
        For i = 0 To Len(sThis) - 1
            sEncoded = Replace(sEncoded, Mid(sThis, i + 1, 1), "&#" & Trim(Str(i + 352)) & ";")
        Next i

        sEncoded = Replace(sEncoded, "Ÿ", "&#376;")
        sEncoded = Replace(sEncoded, "ƒ", "&#402;")

        ' Characters that are not listed, including "&", "<" and all ASCII, pass through
        ' unchanged. Every replacement is pure ASCII, so a later pass never re-encodes an earlier
        ' one.
        UrlEncode = sEncoded

    End Function


    '-----------------------------------------------------------------------------------------------
    ' Function: UrlDecode
    '-----------------------------------------------------------------------------------------------
    ' Use this to decode a value you have received through the Internet CGI interface
    '-----------------------------------------------------------------------------------------------
    Public Function UrlDecode(ByVal sEncoded As String) As String

        If sEncoded = "" Then
        Else
            Dim j As Integer
            Do
                ' Each search starts one past the previous escape, with j starting at 0. Example:
                ' "a%20b" finds "%" at 2, turns "20" into Chr(&H20), a space, and gives "a b". A
                ' "+" is not turned into a space, and a "%" without two hex digits after it raises
                ' a conversion error.
                j = InStr(j + 1, sEncoded, "%")
                If j = 0 Then Exit Do
                Dim sChar As String
                sChar = Mid$(sEncoded, j + 1, 2)
                ' Decodes escapes left to right, so a "%" that one produces is not read again. Chr
                ' maps each %XX to one character, so a multi-byte sequence becomes several characters.
                sEncoded = Left(sEncoded, j - 1) & Chr("&H" & sChar) & Mid(sEncoded, j + 3)
            Loop
        End If

        UrlDecode = sEncoded

    End Function
    Public Function From_Base64(ByVal texto As String) As String


        ' The prefix "~~BASE64~~" is 10 characters long, so any shorter text cannot carry it and
        ' is returned unchanged.
        If texto.Length <= 9 Then Return texto

        ' Only text that starts with the prefix is decoded: the rest is read as Base64 and its
        ' bytes as UTF-8. Invalid Base64 throws a FormatException.
        If Left(texto, 10) = "~~BASE64~~" Then
            texto = Right(texto, texto.Length - 10)
            Dim todecode_byte As Byte() = Convert.FromBase64String(texto)
            Dim decodedText As String = Encoding.UTF8.GetString(todecode_byte)
            Return decodedText
        Else
            Return texto

        End If

    End Function


    ''' <summary>
    ''' Reverses Dec_Base64, and also From_Base64 once "~~BASE64~~" is put in front of the result.
    ''' </summary>
    Public Function Enc_Base64(ByVal texto As String) As String
        Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(texto)
        texto = System.Convert.ToBase64String(plainTextBytes)
        Return texto
    End Function

    Public Function Dec_Base64(ByVal texto As String) As String
        Dim data As Byte() = System.Convert.FromBase64String(texto)
        texto = System.Text.Encoding.UTF8.GetString(data)
        ' NUL characters are removed after decoding, so data padded with zero bytes comes back
        ' without them.
        texto = Replace(texto, Chr(0), "")
        Return texto
    End Function

    Public Function Enc_Base64_ASCII(ByVal texto As String) As String
        ' ASCII encoding turns each character above 127 into "?", so only plain ASCII text
        ' round-trips.
        Dim plainTextBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(texto)
        texto = System.Convert.ToBase64String(plainTextBytes)
        Return texto
    End Function

    Public Function Dec_Base64_ASCII(ByVal texto As String) As String
        Dim data As Byte() = System.Convert.FromBase64String(texto)
        ' Bytes above 127 decode to "?", and NULs are then removed as in Dec_Base64.
        texto = System.Text.Encoding.ASCII.GetString(data)
        texto = Replace(texto, Chr(0), "")
        Return texto
    End Function

    '-----------------------------------------------------------------------------------------------
    ' StorePairs - Stores values in the name/value pair array for NORMAL Form data
    Public Sub StorePairs(ByVal sData As String)

        Dim tpe As Long
        Dim ItemDelimeter As String
        Dim EqualDelimLoc, ItemDelimLoc, i As Long
        Dim sTmp, namex2 As String

        ItemDelimeter = ""

        'Set the item delimeter

        If InStr(sData, vbCrLf) Then
            ItemDelimeter = vbCr
            sData = Replace(sData, vbCrLf, vbCr)
        Else
            ItemDelimeter = "&"
        End If


        ' Any runtime error from here on skips only the failing statement and parsing goes on. A
        ' bad %XX escape therefore leaves that field empty, and bad Base64 text leaves it as sent,
        ' instead of stopping.
        On Error GoTo L0
        ' New pairs go after the current upper bound of tPair, so the query call and the body call
        ' from GetFormData add to each other rather than overwrite.
        Dim lbnd As Long = UBound(tPair)
        sTmp = sData
        ' The first pass only counts tokens, so that tPair is grown once. Example: "a=1&b=2"
        ' counts "a" by cutting past "=" and the next "&". Then "b=2" has no delimiter, so it
        ' counts as the second token and empties sTmp, giving tpe = 2.
        Do
            EqualDelimLoc = InStr(sTmp, "=")
            ItemDelimLoc = InStr(sTmp, ItemDelimeter)
            If EqualDelimLoc = 0 And ItemDelimLoc = 0 Then Exit Do
            If ItemDelimLoc < EqualDelimLoc Then
                ' An "=" with no delimiter after it is the last pair, and the count ends.
                If ItemDelimLoc = 0 Then
                    tpe = tpe + 1

                    sTmp = ""

                Else
                    ' A token with no "=" of its own, before a later pair, counts as one entry.
                    tpe = tpe + 1

                    sTmp = Right(sTmp, Len(sTmp) - ItemDelimLoc)

                End If
            Else
                ' Either a name=value pair, or a bare token when no "=" is left, in which case
                ' EqualDelimLoc is 0 and the first cut changes nothing.
                tpe = tpe + 1

                sTmp = Right(sTmp, Len(sTmp) - EqualDelimLoc)

                ItemDelimLoc = InStr(sTmp, ItemDelimeter)
                sTmp = Right(sTmp, Len(sTmp) - ItemDelimLoc)
            End If


        Loop

        ' Text left with neither "=" nor delimiter is one more bare token.
        If sTmp <> "" Then tpe = tpe + 1
        ' Empty input stores nothing and leaves tPair as it was.
        If tpe = 0 Then Exit Sub
        ReDim Preserve tPair(lbnd + tpe)


        ' The second pass walks the same tokens in the same order and fills one new element each,
        ' with the same four cases as the count.
        For i = lbnd + 1 To UBound(tPair)
            namex2 = ""

            EqualDelimLoc = InStr(sData, "=")
            ItemDelimLoc = InStr(sData, ItemDelimeter)
            If EqualDelimLoc = 0 And ItemDelimLoc = 0 Then Exit For
            If ItemDelimLoc < EqualDelimLoc Then
                If ItemDelimLoc = 0 Then
                    ' Last pair: the name is before the "=" and the value is everything after it,
                    ' both URL-decoded.
                    tPair(i).Name = UrlDecode(Left(sData, EqualDelimLoc - 1))
                    namex2 = UrlDecode(Right(sData, Len(sData) - EqualDelimLoc))
                    ' Value rules, repeated in the two branches below: strip an enclosing "..."
                    ' pair, keep only the text after "...|...", then let From_Base64 decode a
                    ' "~~BASE64~~" value.
                    If Left(namex2, 3) = "..." And Right(namex2, 3) = "..." And Len(namex2) >= 6 Then
                        namex2 = Right(namex2, Len(namex2) - 3)
                        namex2 = Left(namex2, Len(namex2) - 3)
                    End If
                    Dim posición As Long
                    posición = InStr(namex2, "...|...")
                    If posición Then
                        If posición + 6 < Len(namex2) Then
                            tPair(i).Value = Right(namex2, Len(namex2) - posición - 6)
                        Else
                            tPair(i).Value = ""
                        End If
                    Else
                        tPair(i).Value = namex2
                    End If

                    tPair(i).Value = From_Base64(tPair(i).Value)

                    AsignaValor(tPair(i).Value, tPair(i).Name)
                    sData = ""
                Else

                    ' A token with no "=" before a later pair: the decoded token is both name and
                    ' value.
                    tPair(i).Name = UrlDecode(Left(sData, ItemDelimLoc - 1))

                    namex2 = UrlDecode(Left(sData, ItemDelimLoc - 1))
                    If Left(namex2, 3) = "..." And Right(namex2, 3) = "..." And Len(namex2) >= 6 Then
                        namex2 = Right(namex2, Len(namex2) - 3)
                        namex2 = Left(namex2, Len(namex2) - 3)
                    End If
                    Dim posición As Long
                    posición = InStr(namex2, "...|...")
                    If posición Then
                        If posición + 6 < Len(namex2) Then
                            tPair(i).Value = Right(namex2, Len(namex2) - posición - 6)
                        Else
                            tPair(i).Value = ""
                        End If
                    Else
                        tPair(i).Value = namex2
                    End If

                    tPair(i).Value = From_Base64(tPair(i).Value)

                    AsignaValor(tPair(i).Value, tPair(i).Name)
                    sData = Right(sData, Len(sData) - ItemDelimLoc)

                End If
            Else

                ' No "=" remains in the text: the token up to the delimiter is both name and
                ' value, and the "..." markers are not handled.
                If EqualDelimLoc = 0 Then

                    tPair(i).Name = UrlDecode(Left(sData, ItemDelimLoc - 1))
                    sData = Right(sData, Len(sData) - ItemDelimLoc)

                    tPair(i).Value = tPair(i).Name

                    tPair(i).Value = From_Base64(tPair(i).Value)

                    AsignaValor(tPair(i).Value, tPair(i).Name)
                Else
                    ' Ordinary pair: the name is before the "=" and the value runs up to the next
                    ' delimiter. That delimiter still exists, because it was found after the "=".
                    tPair(i).Name = UrlDecode(Left(sData, EqualDelimLoc - 1))
                    sData = Right(sData, Len(sData) - EqualDelimLoc)
                    ItemDelimLoc = InStr(sData, ItemDelimeter)


                    namex2 = UrlDecode(Left(sData, ItemDelimLoc - 1))
                    If Left(namex2, 3) = "..." And Right(namex2, 3) = "..." And Len(namex2) >= 6 Then
                        namex2 = Right(namex2, Len(namex2) - 3)
                        namex2 = Left(namex2, Len(namex2) - 3)
                    End If
                    Dim posición As Long
                    posición = InStr(namex2, "...|...")
                    If posición Then
                        If posición + 6 < Len(namex2) Then
                            tPair(i).Value = Right(namex2, Len(namex2) - posición - 6)
                        Else
                            tPair(i).Value = ""
                        End If
                    Else
                        tPair(i).Value = namex2
                    End If

                    sData = Right(sData, Len(sData) - ItemDelimLoc)

                    tPair(i).Value = From_Base64(tPair(i).Value)

                    AsignaValor(tPair(i).Value, tPair(i).Name)
                End If
            End If


        Next i

        ' A final token with no "=" or delimiter lands in the last element, matching the extra
        ' count, and its name is also its value.
        If sData <> "" Then
            i = UBound(tPair)
            tPair(i).Name = UrlDecode(sData)
            tPair(i).Value = tPair(i).Name
            tPair(i).Value = From_Base64(tPair(i).Value)

            AsignaValor(tPair(i).Value, tPair(i).Name)
        End If
        ' Exit Sub keeps normal flow out of the handler, since Resume Next with no active error
        ' would itself raise an error.
        Exit Sub
L0:
        Resume Next

    End Sub

    ''' <summary>
    ''' Passes each CGI field to AsignaValor under its CGI variable name, and HTTP_ACCEPT also under
    ''' "CGI_Accept". It reads the fields that Get_CGI_Vars fills, so it must run after that call.
    ''' </summary>
    Public Sub LoadInitialVariables()


        AsignaValor(CGI_Accept, "CGI_Accept")
        AsignaValor(CGI_Accept, "HTTP_ACCEPT")
        AsignaValor(CGI_AuthType, "AUTH_TYPE")
        AsignaValor(CGI_ContentLength, "CONTENT_LENGTH")
        AsignaValor(CGI_ContentType, "CONTENT_TYPE")
        AsignaValor(CGI_GatewayInterface, "GATEWAY_INTERFACE")
        AsignaValor(CGI_PathInfo, "PATH_INFO")
        AsignaValor(CGI_PathTranslated, "PATH_TRANSLATED")
        AsignaValor(CGI_QueryString, "QUERY_STRING")
        AsignaValor(CGI_Referer, "HTTP_REFERER")
        AsignaValor(CGI_RemoteAddr, "REMOTE_ADDR")
        AsignaValor(CGI_RemoteHost, "REMOTE_HOST")
        AsignaValor(CGI_RemoteIdent, "REMOTE_IDENT")
        AsignaValor(CGI_RemoteUser, "REMOTE_USER")
        AsignaValor(CGI_RequestMethod, "REQUEST_METHOD")
        AsignaValor(CGI_ScriptName, "SCRIPT_NAME")
        AsignaValor(CGI_ServerSoftware, "SERVER_SOFTWARE")
        AsignaValor(CGI_ServerName, "SERVER_NAME")
        AsignaValor(CGI_ServerPort, "SERVER_PORT")
        AsignaValor(CGI_ServerProtocol, "SERVER_PROTOCOL")
        AsignaValor(CGI_UserAgent, "HTTP_USER_AGENT")




    End Sub

End Module
