Option Strict Off
Option Explicit On

Imports System.IO

Partial Module Module1

    ' Warning marker

#Region "2020"


    '*******************************************************************************
    ' Function Encrypt_Simple2(txt)
    ' Output as numeric String
    '*******************************************************************************
    Function Encrypt_Simple2(ByVal txt As Object) As String
        ' Builds the encoded text in three steps. First it sums every character code as a
        ' checksum. Then it pads the text with carriage returns to a multiple of ten and passes
        ' each ten-character block to SubEncrypt2, along with the count of real characters in the
        ' last block. Finally it converts the joined blocks with ToNumber2 and appends the
        ' checksum as a 20-digit zero-padded number. An empty input skips the blocks, so the
        ' result is ToNumber2 of an empty string followed by twenty zeros.
        Dim RepodHu As Long

        Dim Search_Spaces As String


        Dim Sum_Chars As Long

        RepodHu = 0
        Search_Spaces = vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr
        Encrypt_Simple2 = ""
        Dim Control As Long
        Dim tlen As Long
        Sum_Chars = 0

        Control = Len(txt)
        tlen = 1
        Do While tlen <= Control
            ' The sum is taken before padding, so the checksum covers only the caller's
            ' characters. dEncrypt_Simple2 checks it against the decoded text after the padding is
            ' trimmed.
            Sum_Chars = Sum_Chars + Asc(Mid(txt, tlen, 1))
            tlen = tlen + 1
        Loop

        If txt <> "" Then

            Dim BB As Long
            Dim LinToTxt As String
            Dim LinTo_Encod As String

            tlen = Len(txt)
            ' BB is ten minus the length mod ten, so it is always 1 to 10. The 0.0001 keeps a
            ' rounding result such as 2.9999 from dropping to 2. For 23 characters: Int(3.0001)=3,
            ' BB=7, seven carriage returns are added and RepodHu=3. For 20 characters BB=10, so a
            ' whole block of padding is added and RepodHu=0.
            BB = 10 - Int(10 * ((tlen / 10) - Int(tlen / 10)) + 0.0001)

            If BB <> 0 Then
                txt = txt & Left(Search_Spaces, BB)
                ' RepodHu is the number of real characters in the last block. SubDencrypt2 reads
                ' it back to cut the padding off.
                RepodHu = 10 - BB
            Else
                RepodHu = Val(Right(CStr(Asc(Left(txt, 1))) & "", 1))
            End If

            ' Because of the padding, the length is an exact multiple of ten here.
            For tlen = 1 To Len(txt) / 10

                LinToTxt = Mid(txt, (((tlen - 1) * 10) + 1), 10)
                LinTo_Encod = SubEncrypt2(LinToTxt, RepodHu)
                Encrypt_Simple2 = Encrypt_Simple2 & LinTo_Encod
            Next tlen
        End If


        Encrypt_Simple2 = ToNumber2(Encrypt_Simple2) + Right("00000000000000000000" & Sum_Chars, 20)

    End Function

    ''' <summary>
    ''' Each key must be at least 20 characters, and the two keys must differ both in content and in
    ''' length. Any failure prints to the debug output and returns an empty string. dDen_Type2
    ''' repeats the same check before decoding.
    ''' </summary>
    Public Function dEnc_Type2(txt As Object, key1 As Object, key2 As Object) As String


        If Len(key1) < 20 Then GoTo 10
        If Len(key2) < 20 Then GoTo 10
        If key1 = key2 Then GoTo 10
        If Len(key1) = Len(key2) Then GoTo 10
        GoTo 15

10:     Debug.Print("Both Keys to Encrypt must at least 20 chars length and must be different in content and in size !")
        dEnc_Type2 = ""
        Exit Function

15:     'Encrypt using Txt

        Dim v As String
        Dim LenRepo As Long

        v = ""
        v = Encrypt_Simple2(txt)
        ' The halves are rounded down, so a 21-character key gives 10.
        LenRepo = CLng(Int(Len(key1) / 2))
        Dim LenRepo_2 As Long
        LenRepo_2 = CLng(Int(Len(key2) / 2))
        'Encrypt Key1+Key2
        Dim Nueva_clave As String
        ' The combined key is key1's right half, key2's left half, key2's right half, then key1's
        ' left half. With an odd length, each key's middle character is left out. The encoded form
        ' goes into the output so dDen_Type2 can confirm the same keys are supplied.
        Nueva_clave = Encrypt_Simple2(Right(key1, LenRepo) & Left(key2, LenRepo_2) & Right(key2, LenRepo_2) & Left(key1, LenRepo))

        Dim LenClaveNva As Long
        Dim LenClaveNva_toSave As String
        Dim RepoLen As Long
        Dim RepoLen_toSave As String

        LenClaveNva = Len(Nueva_clave)
        LenClaveNva_toSave = Right("00000000000000000000" & LenClaveNva, 10)

        RepoLen = 10
        RepoLen_toSave = Right("00000000000000000000" & RepoLen, 10)
        ' The result is laid out as: the first 10 characters of v, the encoded key, the rest of v,
        ' the 10-digit offset 0000000010, and the 10-digit length of the encoded key. v always
        ' holds at least the 20-digit checksum, so both parts of the split exist. dDen_Type2 reads
        ' these fields back from the right.
        v = Left(v, RepoLen) & Nueva_clave & Right(v, Len(v) - RepoLen) & RepoLen_toSave & LenClaveNva_toSave

        dEnc_Type2 = v

    End Function

    '*******************************************************************************
    ' Function FromNumber2(txt)
    ' Input as Numeric String
    '*******************************************************************************
    Function FromNumber2(ByVal txt As Object) As String
        Dim i As Long
        Dim LtxtDiv3 As Long

        FromNumber2 = ""

        ' Each three-digit group becomes one character with that code. A length that is not a
        ' multiple of three is rounded to a whole number of groups by the Long assignment.
        LtxtDiv3 = (Len(txt) / 3)
        For i = 1 To LtxtDiv3
            FromNumber2 = FromNumber2 & Chr(Mid(txt, (3 * (i - 1)) + 1, 3))
        Next i

    End Function

    '*******************************************************************************
    ' Function SubDencrypt2(txt, t)
    ' Output as AlphaNumeric String
    '*******************************************************************************
    Function SubDencrypt2(ByVal txt As Object, ByVal t As Object) As String
        ' Decodes one 22-character block back to ten characters. t is True only for the last
        ' block, where the result is cut to the real-character count stored inside the block.
        Dim jota As Long
        Dim RepodHu2 As String
        Dim RespHu As String
        Dim tmp1 As String
        Dim tmp2 As String
        Dim resp As String
        Dim tmpx As String

        SubDencrypt2 = ""

        RepodHu2 = Right(txt, 4)
        Dim tmps As String
        tmps = ""
        ' Drops the last four characters of the block, leaving 18.
        tmps = Left(txt, Len(txt) - 4)

        tmp1 = Mid(RepodHu2, 3, 1)
        tmp2 = Left(RepodHu2, 1)
        Dim tmp22 As Integer

        tmp22 = Asc(tmp2) + (Asc(tmp1) * 255)

        Dim resto As String
        resto = Right(tmps, 3)

        ' The last three of those 18 are kept apart in resto, leaving 15 characters.
        tmps = Left(tmps, Len(tmps) - 3)

        resp = ""

        Dim v As String

        RespHu = ""
        For jota = 1 To 15
            ' Each of the 15 codes is written as exactly two digits: the last two digits of the
            ' code, zero-padded below 10. This gives 30 digits.
            v = Right("00" & Asc(Mid(tmps, jota, 1)), 2)

            resp = resp & v
        Next jota

        ' resto is read as a number, and the character with that code is appended, making 31
        ' characters.
        resp = resp & Chr(Val(resto))

        Dim RepodHu As Long

        ' The first digit is the real-character count (0 to 9). The remaining 30 characters are
        ' read as ten three-character groups, each turned into a character through Val and Chr.
        RepodHu = Val(Left(resp, 1))
        tmpx = Right(resp, Len(resp) - 1)
        jota = 1
        RespHu = ""
        For jota = 1 To 10

            RespHu = RespHu & Chr(Val(Mid(tmpx, ((3 * (jota - 1)) + 1), 3)))
        Next jota

        ' Cutting to the count removes the carriage-return padding. A count of 0 leaves the final
        ' block empty.
        If t Then RespHu = Left(RespHu, RepodHu)
        SubDencrypt2 = RespHu

    End Function

    '*******************************************************************************
    ' Function dEncrypt_Simple2(txt)
    ' Input as All char Txt Format
    '*******************************************************************************
    Function dEncrypt_Simple2(ByVal txt As Object) As String

        '******** dEncrypt_Simple2

        Dim jota As Long
        Dim BB As Long

        Dim resp As String = ""
        Dim Sum_Chars As Long
        Dim Control As Long
        Dim sum As Long

        ' Input of 20 characters or fewer holds at most the checksum, so the result is empty.
        If Len(txt) <= 20 Then
            dEncrypt_Simple2 = ""
        End If

        If Len(txt) > 20 Then

            ' The last 20 characters are the checksum written by Encrypt_Simple2, and the rest is
            ' the numeric body.
            Sum_Chars = Val(Right(txt, 20))


            txt = Left(txt, Len(txt) - 20)
            'Do Decrypt again
            txt = FromNumber2(txt)


            ' After FromNumber2, the text is split into 22-character blocks. Only the block whose
            ' index equals the block count is decoded with True, so padding is trimmed only at the
            ' end.
            BB = Len(txt) / 22
            For jota = 1 To BB
                If jota = Len(txt) / 22 Then
                    resp = resp + SubDencrypt2(Mid(txt, (((jota - 1) * 22) + 1), 22), True)
                Else
                    resp = resp + SubDencrypt2(Mid(txt, (((jota - 1) * 22) + 1), 22), False)
                End If
            Next jota
            jota = 1
            Control = Len(resp)
            sum = 0
            Do While jota <= Control
                sum = sum + Asc(Mid(resp, jota, 1))
                jota = jota + 1
            Loop

            ' If the recomputed sum differs from the stored checksum, the whole result becomes an
            ' empty string. Wrong or altered input therefore returns nothing rather than garbled
            ' text.
            If sum <> Sum_Chars Then resp = ""

        End If

        dEncrypt_Simple2 = resp


    End Function

    '*******************************************************************************
    ' Function dDen_Type2
    ' Input as All char Txt Format
    '*******************************************************************************
    Function dDen_Type2(ByVal txt As Object, key1 As Object, key2 As Object) As String


        ' At least 40 characters are needed: the two 10-digit trailing fields plus the 20-digit
        ' checksum.
        If Len(txt) < 40 Then GoTo 3610
        GoTo 3611

3610:   Debug.Print("Invalid Encrypted Content ! (error1)")
        dDen_Type2 = ""
        Exit Function
3611:

        If Len(key1) < 20 Then GoTo 3620
        If Len(key2) < 20 Then GoTo 3620
        If key1 = key2 Then GoTo 3620
        If Len(key1) = Len(key2) Then GoTo 3620
        GoTo 3621

3620:   Debug.Print("Both Keys to Encrypt must at least 20 chars length and must be different in content and in size ! (error2)")
        dDen_Type2 = ""
        Exit Function
3621:


        Dim RepoLen_toSave As String
        Dim ClaveNueva_toSave As String
        Dim ClaveNueva_toSave_Len As String
        Dim CharsCicle As Long
        Dim TotalChars As Long

        ' Despite its name, this variable takes the last 10-digit field, which dEnc_Type2 writes
        ' as the encoded key's length.
        RepoLen_toSave = Right(txt, 10)

        txt = Left(txt, Len(txt) - 10)

        'Find Non "0" character
        CharsCicle = 0
        TotalChars = 0
        Dim FlagFound As Integer
        FlagFound = 0
        ' Finds the first non-zero digit and keeps the digits from there. For example, 0000000010
        ' has its first non-zero at position 9, leaves "10" and gives 10. An all-zero field leaves
        ' TotalChars at 0, keeps the whole field, and Val gives 0.
        For CharsCicle = 1 To Len(RepoLen_toSave)
            If Mid(RepoLen_toSave, CharsCicle, 1) <> "0" And FlagFound = 0 Then
                TotalChars = CharsCicle
                FlagFound = -1
            End If
        Next
        RepoLen_toSave = Right(RepoLen_toSave, Len(RepoLen_toSave) - (TotalChars - 1))
        RepoLen_toSave = Val(RepoLen_toSave)

        ' This is the field before it, the offset that dEnc_Type2 always writes as 10.
        ClaveNueva_toSave_Len = Right(txt, 10)

        txt = Left(txt, Len(txt) - 10)

        'Find Non "0" character
        FlagFound = 0
        ' TotalChars is not reset before this loop. An all-zero field keeps the earlier position,
        ' but the digits left are still zeros, so Val gives 0.
        For CharsCicle = 1 To Len(ClaveNueva_toSave_Len)
            If Mid(ClaveNueva_toSave_Len, CharsCicle, 1) <> "0" And FlagFound = 0 Then
                TotalChars = CharsCicle
                FlagFound = -1
            End If
        Next
        ClaveNueva_toSave_Len = Right(ClaveNueva_toSave_Len, Len(ClaveNueva_toSave_Len) - (TotalChars - 1))
        ClaveNueva_toSave_Len = Val(ClaveNueva_toSave_Len)

        ' With offset 10, the embedded key starts at character 11 and runs for the stored length.
        ClaveNueva_toSave = Mid(txt, ClaveNueva_toSave_Len + 1, RepoLen_toSave)

        Dim LenRepo As Long
        Dim LenRepo_2 As Long
        Dim Nueva_clave As String

        ' Rebuilds the combined key exactly as dEnc_Type2 does. Only the same pair of keys, in the
        ' same roles, reproduces it; swapping key1 and key2 changes the order of the halves.
        LenRepo = CLng(Int(Len(key1) / 2))
        LenRepo_2 = CLng(Int(Len(key2) / 2))
        'Encrypt Key1+Key2
        Nueva_clave = Encrypt_Simple2(Right(key1, LenRepo) & Left(key2, LenRepo_2) & Right(key2, LenRepo_2) & Left(key1, LenRepo))

        If ClaveNueva_toSave <> Nueva_clave Then
            Debug.Print("Key1 and Key2 don`t match ! Dencryption is not possible !")
            dDen_Type2 = ""
            Exit Function
        End If

        ' Cuts out the embedded key, leaving the text Encrypt_Simple2 produced.
        txt = Left(txt, ClaveNueva_toSave_Len) & Right(txt, Len(txt) - ClaveNueva_toSave_Len - RepoLen_toSave)

        Dim v As String
        v = ""
        v = dEncrypt_Simple2(txt)
        dDen_Type2 = v

    End Function

    '*******************************************************************************
    ' Function ToNumber
    '*******************************************************************************
    Function ToNumber(ByVal txt As String) As String
        ' Writes each character code as three digits, so "Ab" becomes 065098. A code above 999
        ' would keep only its last three digits. With On Error Resume Next, a step that fails is
        ' skipped and the loop carries on.
        On Error Resume Next
        '   **** Changes 3 places putting numbers
        Dim toltxt As String
        Dim i As Double

        ToNumber = ""

        For i = 1 To Len(txt)
            toltxt = Trim(" " & Asc(Mid(txt, i, 1)))
            toltxt = StrDup(3, "0") + toltxt
            ToNumber = ToNumber + Right(toltxt, 3)
        Next i

    End Function

    ''' <summary>
    ''' Reverses the three-digit form, so 065098 gives "Ab". With a Double limit, a length of 7 runs
    ''' two groups and the trailing digit is ignored. A group that Chr rejects is skipped by On
    ''' Error Resume Next and adds nothing.
    ''' </summary>
    Function FromNumber(ByVal txt As String) As String
        On Error Resume Next
        '   **** Changes 3 places putting numbers
        Dim toltxt As String
        Dim i As Double
        Dim LtxtDiv3 As Double

        FromNumber = ""

        LtxtDiv3 = (Len(txt) / 3)
        For i = 1 To LtxtDiv3
            toltxt = Trim(" " & Mid(txt, (3 * (i - 1)) + 1, 3))
            FromNumber = FromNumber & Chr(toltxt)
        Next i

    End Function

#End Region

    ''' <summary>
    ''' Reads from disk a text file
    ''' </summary>
    ''' <param name="Filename">File to read</param>
    ''' <returns>Content of text file (String)</returns>
    Function ReadFromDisk(Filename As String) As String
        ' =============================================
        ' Read from Disk a text file
        ' =============================================

        ' Initialize
        WarningError = False ' Warning F
        ' The warning state is reset both in the module variables and through AsignaValor, using
        ' F/T text flags, so a failure from an earlier call does not carry over.
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError") ' WarningError
        AsignaValor("", "WarningErrorMessage") ' WarningErrorMessage

        Dim resp As String
        resp = ""

        Try

            ' The second argument lets StreamReader choose the encoding from a byte-order mark.
            Dim Archivo As StreamReader = New StreamReader(Filename.ToString(), True) ' Streamreader to READ disk files

            Do
                ' Lines are rejoined with vbNewLine, so line endings come out as CRLF and a
                ' newline follows the last line. The Do...Loop Until form reads once before
                ' testing Peek.
                resp = resp + Archivo.ReadLine() + vbNewLine
            Loop Until Archivo.Peek() = -1 ' End Loop

            Archivo.Close()

        Catch ex As Exception
            ' On failure, resp keeps whatever was read before the exception, and the error is
            ' reported through the warning state.
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - ReadFromDisk('" & Filename & "') Error=" & ex.Message.ToString() ' Save error
            AsignaValor("T", "WarningError") ' WarningError
            AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage") ' WarningErrorMessage

        End Try


        ReadFromDisk = resp

    End Function


    ''' <summary>
    ''' Reads from disk a Binary file
    ''' </summary>
    ''' <param name="Filename">File to read</param>
    ''' <returns>Content of Binary file (String)</returns>
    Function ReadBinaryFromDisk(Filename As String) As String
        ' =============================================
        ' Read from Disk a Binary file
        ' =============================================

        ' Initialize
        WarningError = False ' Warning F
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError") ' WarningError
        AsignaValor("", "WarningErrorMessage") ' WarningErrorMessage

        Dim resp As String
        resp = ""

        Try

            Dim Archivo As FileStream = New FileStream(Filename, FileMode.Open, FileAccess.Read) ' FileStream to READ disk files
            ' The array's upper bound is Length-1, so it holds the whole file. An empty file gives
            ' a zero-length array.
            Dim Datos(Archivo.Length - 1) As Byte ' Array of Bytes

            Archivo.Read(Datos, 0, Datos.Length) ' Assign Content of file to Array
            Archivo.Close() ' Close file
            Archivo = Nothing

            ' The bytes are decoded as UTF-8.
            Dim strContents As String = System.Text.Encoding.UTF8.GetString(Datos) ' OK

            ' Ojo ! Tema codificación de caracteres !

            resp = strContents ' Assign resp

        Catch ex As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - ReadBinaryFromDisk('" & Filename & "') Error=" & ex.Message.ToString() ' Save error
            AsignaValor("T", "WarningError") ' WarningError
            AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage") ' WarningErrorMessage

        End Try

        ReadBinaryFromDisk = resp

    End Function


    Public Sub Binary_Copy_File(ByVal SourceFile As String, ByVal TargetFile As String)

        ' A missing source sets only the module variables, without AsignaValor or a reset, and
        ' returns before the target is touched.
        If Not System.IO.File.Exists(SourceFile) Then
            WarningError = True
            WarningErrorMessage = "File, " & SourceFile & ", not found"
            Exit Sub
        End If

        Dim Fs_Source As System.IO.FileStream = New System.IO.FileStream(SourceFile, IO.FileMode.Open, IO.FileAccess.Read)

        ' The target is deleted first because FileMode.CreateNew throws if the file already
        ' exists.
        If System.IO.File.Exists(TargetFile) Then
            System.IO.File.Delete(TargetFile)
        End If

        Dim Fs_Target As System.IO.FileStream = New System.IO.FileStream(TargetFile, IO.FileMode.CreateNew, IO.FileAccess.Write)

        Dim Br As System.IO.BinaryReader
        Dim Bw_Target As System.IO.BinaryWriter = New System.IO.BinaryWriter(Fs_Target)
        Br = New System.IO.BinaryReader(Fs_Source)

        Dim bt As Byte
        Br.BaseStream.Seek(0, IO.SeekOrigin.Begin)
        Do
            Try
                ' Copies one byte at a time. Reading past the end throws, and that exception is
                ' the normal way the loop stops. Any other read error also ends the copy without a
                ' report.
                bt = Br.ReadByte()
            Catch ex As Exception
                Exit Do
            End Try
            Bw_Target.Write(bt)
        Loop

        Br.Close()
        Bw_Target.Close()

        Fs_Source.Close()
        Fs_Target.Close()

    End Sub

    Public Sub CombineBinaryFilesFromDisk(sourceFileList As List(Of String), targetFile As String)
        ' =========================================================
        ' CombineBinaryFiles entre dos archivos binarios del disco duro
        ' =========================================================

        ' Initialize
        WarningError = False ' Warning F
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError") ' WarningError
        AsignaValor("", "WarningErrorMessage") ' WarningErrorMessage

        Try
            ' Create or open the target file for writing
            Using target As New FileStream(targetFile, FileMode.Create)
                ' FileMode.Create on the target truncates an existing file. Sources are appended
                ' in list order, and the Using blocks close every stream even when one fails.
                Using writer As New BinaryWriter(target)
                    For Each sourceFile As String In sourceFileList
                        Using source As New FileStream(sourceFile, FileMode.Open, FileAccess.Read)
                            ' Each source is read in one call. CInt throws for a length beyond
                            ' Integer range, which lands in the Catch with the earlier sources
                            ' already written.
                            Using reader As New BinaryReader(source)
                                ' Read the source file and write its contents to the target file
                                writer.Write(reader.ReadBytes(CInt(source.Length)))
                            End Using
                        End Using
                    Next
                End Using
            End Using
        Catch ex As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - CombineBinaryFilesFromDisk('" + targetFile + "') Error=" + ex.Message.ToString() ' Save error
            AsignaValor("T", "WarningError") ' WarningError
            AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage") ' WarningErrorMessage
        End Try
    End Sub

    ''' <summary>
    ''' Save a Binary in disk
    ''' </summary>
    ''' <param name="FileName">File to save on disk</param>
    ''' <param name="Content">Content to save</param>
    Sub SaveBinarytoDisk(ByVal FileName As String, ByVal Content As String)

        ' =========================================================
        ' Save a Binary in disk
        ' =========================================================

        ' Initialize
        WarningError = False ' Warning F
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError") ' WarningError
        AsignaValor("", "WarningErrorMessage") ' WarningErrorMessage

        Dim lenght As Long

        Try
            ' Errors here, such as a missing file, are ignored. The old file is gone even when
            ' nothing new is written afterwards.
            Kill(FileName) ' Pre-Delete file
        Catch ex As Exception
            ' Do nothing
        End Try

        Try
            ' Content that is Nothing throws here and is flagged. An empty string gives a length
            ' of 0 and exits without a flag, after the old file has already been deleted.
            lenght = Content.Length ' OK, got length
        Catch ex As Exception
            lenght = 0
            WarningError = True
            WarningErrorMessage = "LU-C Runtine Error - No Image to Save ! Error=" & ex.Message.ToString()
            AsignaValor("T", "WarningError") ' WarningError
            AsignaValor(WarningErrorMessage, "WarningErrorMessage") ' WarningErrorMessage
        End Try

        If lenght = 0 Then Exit Sub

        Try
            ' CreateNew succeeds only because of the delete above. If that delete failed, this
            ' throws into the Catch.
            Dim Archivo As FileStream = New FileStream(FileName.ToString(), IO.FileMode.CreateNew)
            Dim BinWrite As New System.IO.BinaryWriter(Archivo) ' BinaryWrite type object

            Dim I As Integer, IB() As Byte
            ReDim IB(Content.Length - 1)
            For I = 0 To Content.Length - 1
                ' Each character becomes one byte from its Asc code, and a code that does not fit
                ' in a byte throws into the Catch. For characters above 127 this is not the
                ' reverse of the UTF-8 decoding in ReadBinaryFromDisk.
                IB(I) = Asc(Mid(Content, I + 1, 1))
            Next I

            ' Write the byte array into the image file.
            BinWrite.Write(IB)

            BinWrite.Close()
            Archivo.Close()

        Catch ex As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - SaveBinaryToDisk('" & FileName & "','.....') Error=" & ex.Message.ToString() ' Save error
            AsignaValor("T", "WarningError") ' WarningError
            AsignaValor(WarningErrorMessage, "WarningErrorMessage") ' WarningErrorMessage
        End Try

    End Sub


    ''' <summary>
    ''' Expands variable references in three passes: [name], then bracketed Separa-wrapped names,
    ''' then bare Separa-wrapped names. Values come from ExistsVariable and ValorVariable.
    ''' </summary>
    Function Replace_Arrobas(ByVal lin As String) As String
        ' ============================================================
        ' Reemplaza [@@Variable@@] si se hubiese comido algun temrinador ) 
        ' por el contenido que tuviera ...
        ' ============================================================
        Dim p1 As Integer, p2 As Integer
        Dim tt As String

        ' The ENTER marker is matched case-insensitively and becomes CRLF. Backticks become
        ' apostrophes.
        lin = Replace(lin, "··[ENTER]··", vbCrLf, , , CompareMethod.Text)
        lin = Replace(lin, "`", "'", , , CompareMethod.Binary)

        'Replace [Variable]
        Do
            ' Takes the text between the first [ and the next ]. Every "[name]" is replaced by the
            ' value, or by the name itself if no such variable exists. The result is wrapped in
            ' placeholder markers so that bracket is not found again.
            p1 = InStr(lin, "[", 0)
            If p1 <> 0 Then
                tt = Right(lin, Len(lin) - p1)
                p2 = InStr(tt, "]", 0)
                If p2 <> 0 Then
                    tt = Left(tt, p2 - 1)
                    If ExistsVariable(tt) Then
                        lin = Replace(lin, "[" & tt & "]", "·····(·····" & ValorVariable(tt) & "·····)·····")
                    Else
                        lin = Replace(lin, "[" & tt & "]", "·····(·····" & tt & "·····)·····")
                    End If
                Else
                    ' With no closing bracket left, every [ is hidden, so the next search finds
                    ' none and the loop ends.
                    lin = Replace(lin, "[", "·····(·····")
                End If
            End If
        Loop Until p1 = 0
        ' Placeholders turn back into brackets. With x holding 5, "[x]" ends as "[5]", while an
        ' unknown "[y]" stays "[y]".
        lin = Replace(lin, "·····(·····", "[")
        lin = Replace(lin, "·····)·····", "]")


        'Replace [@@Variable@@]
        Do
            ' The offsets of 2 mean Separa is treated as two characters wide. Separa-name-Separa
            ' is replaced by the value and the brackets are kept.
            p1 = InStr(lin, "[" & Separa, 0)
            If p1 <> 0 Then
                tt = Right(lin, Len(lin) - p1 - 2)
                p2 = InStr(tt, Separa & "]", 0)
                If p2 <> 0 Then
                    tt = Left(tt, p2 - 1)
                    lin = Replace(lin, Separa & tt & Separa, ValorVariable(tt), , , CompareMethod.Binary)
                Else
                    ' An opening separator with no closing one is dropped after the bracket, so
                    ' the loop can move past it.
                    lin = Replace(lin, "[" & Separa, "[")
                End If
            End If
        Loop Until p1 = 0

        'Replace @@Variable@@
        Do
            p1 = InStr(lin, Separa, 0)
            If p1 <> 0 Then
                ' With separators at positions 2 and 5, the name is the single character at
                ' position 4, and positions 2 to 6 are replaced by its value.
                p2 = InStr(p1 + 2, lin, Separa, 0)
                ' An unpaired separator makes p2 equal p1, so the Else branch removes only those
                ' two characters. An adjacent pair removes all four.
                If p2 = 0 Then p2 = p1
                ' Cuidado, p1=pos primera arroba, p2=pos segunda arroba
                If p2 - p1 - 2 >= 1 Then
                    lin = Left(lin, p1 - 1) & ValorVariable(Mid(lin, p1 + 2, p2 - p1 - 2)) & Right(lin, Len(lin) - p2 - 1)
                Else
                    lin = Left(lin, p1 - 1) & Right(lin, Len(lin) - p2 - 1)
                End If
            End If
        Loop Until p1 = 0

        Replace_Arrobas = lin
    End Function

End Module
