Partial Module Module1

    ''' <summary>
    ''' Writes the complete CGI response and then terminates the process. On Error Resume Next means
    ''' a failure in any step is skipped and the remaining steps still run, so the process is killed
    ''' even if output fails.
    ''' </summary>
    Private Sub Run_End_Of_CGI()
        On Error Resume Next
        ' La salida estándar del proceso
        Dim stdOut As System.IO.Stream = Console.OpenStandardOutput()

        ' The status line and the Content-Type header go out first. The header ends with a blank
        ' line (two CRLFs), which ends the header block before any body text is sent.
        REAL_ctSend("HTTP/1.0 200 OK" & vbCrLf)
        REAL_ctSend("Content-Type: text/html" & vbCrLf & vbCrLf)

        ' One Replace pass is not enough, because matches do not overlap. For example, ";;;;"
        ' becomes ";;" on the first pass and ";" on the second. The loop repeats until no doubled
        ' semicolon remains.
        Do
            temp_HtmlResult = Replace(temp_HtmlResult, ";;", ";")
        Loop While InStr(temp_HtmlResult, ";;") <> 0

        REAL_ctSend(temp_HtmlResult)

        ' There are two output variables. temp_HtmlResult is sent through REAL_ctSend, and
        ' HtmlResult is written straight to standard output. Enable_Write_Output chooses whether
        ' HtmlResult ends with a trailing newline (WriteLine) or without one (Write).
        If Enable_Write_Output <> 0 Then
            Using sw As New System.IO.StreamWriter(stdOut)
                sw.Write(HtmlResult)
                sw.Close()
            End Using
        Else
            Using sw As New System.IO.StreamWriter(stdOut)
                sw.WriteLine(HtmlResult)
                sw.Close()
            End Using
        End If

        ' Close has already flushed and closed standard output, so the process is killed here.
        ' Nothing after this line, or after the call in Main, runs.
        Process.GetCurrentProcess().Kill()

        End
    End Sub

    ''' <summary>
    ''' Builds a path inside CGI_PathTranslated\tmp\ and returns "" when the name leaves that
    ''' folder. GetFullPath collapses ".." segments, so a name such as "..\x.tmp" resolves outside
    ''' the base folder and fails the case-insensitive prefix check. Invalid path characters throw
    ''' and also give "". Callers treat "" as meaning there is no usable file.
    ''' </summary>
    Private Function TmpFilePath(ByVal Name As String) As String
        Try
            Dim BaseDir As String = System.IO.Path.GetFullPath(CGI_PathTranslated + "\tmp\")
            Dim FullName As String = System.IO.Path.GetFullPath(BaseDir & Name)
            If Not FullName.StartsWith(BaseDir, StringComparison.OrdinalIgnoreCase) Then Return ""
            Return FullName
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Sub Main()
        ' Records the start time from Timer before any other work is done.
        RunTimeMsecs = Timer

        oPDF.set_parameter("license", "YOUR_PDFLIB_LICENSE_KEY")

        ' The order matters. The CGI variables supply CGI_PathTranslated, which is used for every
        ' path below. The form data must be loaded before ValorVariable can return request values.
        Get_CGI_Vars()
        LoadInitialVariables()
        GetFormData()

        ' The same value, 180000, is stored as the _General_TimeOutTime variable and is also
        ' passed to Luc_SetTimer.
        AsignaValor("180000", "_General_TimeOutTime")
        Luc_SetTimer(180000, -1)

        'CGI_PathTranslated: c:\inetpub\wwwroot\Lu_C_Config

        'CGI_PathTranslated=c:\inetpub\wwwroot\Lu_C
        DB_Connection_Selected = 0
        MAIN_Db_Connection_Selected = 0
        ' Clears all 100 connection slots, 0 to 99, which matches the range filled from
        ' settings.ini below.
        For i = 0 To 99
            DB_Connection_Server(i) = ""
        Next
        Enc_Key = ""
        ivHex = ""
        Dim n As Integer
        DirConfig = CGI_PathTranslated
        DirFiles = CGI_PathTranslated
        ' HDConfig keeps everything up to and including the first backslash. For example,
        ' "c:\inetpub\wwwroot\Lu_C" gives "c:\".
        n = InStr(DirConfig, "\")
        If n <> 0 Then
            HDConfig = Left(DirConfig, n)
        Else
            HDConfig = "c:\"
        End If

        ' DirConfig becomes the last path segment with "wwwroot_" removed first and then
        ' "wwwroot". Removing "wwwroot_" first avoids leaving a stray "_". For example,
        ' "...\wwwroot_Site" gives "Site", while a segment of just "wwwroot" becomes "" and falls
        ' back to "Lu_C_Config".
        n = InStrRev(DirConfig, "\")
        If n <> 0 Then
            DirConfig = Right(DirConfig, Len(DirConfig) - n)
            DirConfig = Replace(DirConfig, "wwwroot_", "")
            DirConfig = Replace(DirConfig, "wwwroot", "")
            If DirConfig = "" Then DirConfig = "Lu_C_Config"
        Else
            DirConfig = "Lu_C_Config"
        End If

        ' Under a debugger, the program runs one fixed object read from a local file and then
        ' ends. Request handling is skipped entirely.
        If Debugger.IsAttached Then
            EjecutaObjeto(ReadBinaryFromDisk("E:\XbuilderEngine _ for Lu_C and Sites\txt.txt"), "test", -1)
            End
        End If
        Dim SettingsIni As String
        ' The settings path is the drive plus the config folder, for example
        ' "c:\Lu_C_Config\settings.ini". Empty content is treated the same as a missing file.
        SettingsIni = ReadFromDisk(HDConfig & DirConfig & "\settings.ini")
        If SettingsIni = "" Then
            ctSend("The settings.ini has not been found at [" & HDConfig & DirConfig & "\settings.ini]")
        Else
            ' Double quotes become "*", so the key patterns below can be written without escaped
            ' quotes. As a result, each value ends at its next "*".
            SettingsIni = Replace(SettingsIni, """", "*")
            Dim tmp_settings As String = ""
            Dim nsequence As Integer = 0
            ' Slot 0 reads the key "DB_Connection_Server". Other slots use a two-digit suffix.
            ' Str(5) is " 5", Trim gives "5", "0" is prefixed, and Right(...,2) gives "05". For 12
            ' the result is "012", trimmed to "12". Only the first occurrence of each key is read.
            For nsequence = 0 To 99
                tmp_settings = SettingsIni
                Dim nPos As Integer
                If nsequence = 0 Then
                    nPos = InStr(tmp_settings, "<add key=*DB_Connection_Server* value=*", vbTextCompare)
                    If nPos <> 0 Then
                        ' Keeps the text that starts just after the pattern's opening "*". The
                        ' length removed is the match position plus the pattern length minus one.
                        ' Left then takes the value up to the closing "*".
                        tmp_settings = Right(tmp_settings, Len(tmp_settings) - nPos - (Len("<add key=*DB_Connection_Server* value=*") - 1))
                        nPos = InStr(tmp_settings, "*")
                        DB_Connection_Server(nsequence) = Left(tmp_settings, nPos - 1)
                        tmp_settings = Right(tmp_settings, Len(tmp_settings) - nPos)
                    End If
                Else
                    nPos = InStr(tmp_settings, "<add key=*DB_Connection_Server" & Right("0" & Trim(Str(nsequence)), 2) & "* value=*", vbTextCompare)
                    If nPos <> 0 Then
                        tmp_settings = Right(tmp_settings, Len(tmp_settings) - nPos - (Len("<add key=*DB_Connection_Server" & Right("0" & Trim(Str(nsequence)), 2) & "* value=*") - 1))
                        nPos = InStr(tmp_settings, "*")
                        DB_Connection_Server(nsequence) = Left(tmp_settings, nPos - 1)
                        tmp_settings = Right(tmp_settings, Len(tmp_settings) - nPos)
                    End If
                End If
            Next
            ' Keeps a copy of the primary connection string separate from the slot array.
            Backup_Connection_0 = DB_Connection_Server(0)

            tmp_settings = SettingsIni
            ' Enc_Key and ivHex are parsed the same way as the connection strings. Each stays ""
            ' if its key is absent.
            n = InStr(tmp_settings, "<add key=*Enc_Key* value=*", vbTextCompare)
            If n <> 0 Then
                tmp_settings = Right(tmp_settings, Len(tmp_settings) - n - (Len("<add key=*Enc_Key* value=*") - 1))
                n = InStr(tmp_settings, "*")
                Enc_Key = Left(tmp_settings, n - 1)
                tmp_settings = Right(tmp_settings, Len(tmp_settings) - n)
            End If

            tmp_settings = SettingsIni
            n = InStr(tmp_settings, "<add key=*ivHex* value=*", vbTextCompare)
            If n <> 0 Then
                tmp_settings = Right(tmp_settings, Len(tmp_settings) - n - (Len("<add key=*ivHex* value=*") - 1))
                n = InStr(tmp_settings, "*")
                ivHex = Left(tmp_settings, n - 1)
                tmp_settings = Right(tmp_settings, Len(tmp_settings) - n)
            End If

            Dim Program As String
            Dim Program_Result As String
            Dim FileCode As String
            Dim FileName As String
            Dim pageHash As String
            Dim Tmp_FileName As String
            Dim Tmp_Code As String

            ' Program is the raw request and drives the Case Else branch. Its decrypted form,
            ' Program_Result, selects the command.
            Program = GetProgramtoExecute()
            Program_Result = DEncrypt(Program)
            ' This rewrites Program only, so the "HOME" value reaches the Case Else branch, not
            ' the Select test.
            If Left(Program, 4) = "403;" Then
                Program = "HOME"
            End If
            FileCode = ""
            FileName = ""
            Tmp_Code = ""
            pageHash = ""

            Select Case Program_Result
                ' Makes sure the tmp folder exists and removes leftover .tmp uploads. Errors are
                ' ignored, for example when the folder already exists or no files match.
                Case "HOME"
                    Try
                        MkDir(CGI_PathTranslated + "\tmp")
                    Catch ex As Exception
                    End Try
                    Try
                        Kill(CGI_PathTranslated + "\tmp\*.tmp")
                    Catch ex As Exception
                    End Try
                    Dim Q_E As String
                    ' The three optional decrypted queries run in order: Q_E executes, Q_R loads
                    ' detailed REC variables, and Q_RS loads simple ones. A query containing
                    ' Separa first goes through Replace_Arrobas.
                    Q_E = DEncrypt(ValorVariable("Q_E"))
                    If Q_E <> "" Then
                        If InStr(Q_E, Separa) <> 0 Then Q_E = Replace_Arrobas(Q_E)
                        ExecuteSql("WEBSITEDB", Q_E, -1)
                    End If
                    Dim Q_R As String
                    Q_R = DEncrypt(ValorVariable("Q_R"))

                    If Q_R <> "" Then
                        If InStr(Q_R, Separa) <> 0 Then Q_R = Replace_Arrobas(Q_R)
                        RetrieveSql_Detailed("WEBSITEDB", Q_R, "REC", -1)
                    End If
                    Dim Q_RS As String
                    Q_RS = DEncrypt(ValorVariable("Q_RS"))
                    If Q_RS <> "" Then
                        If InStr(Q_RS, Separa) <> 0 Then Q_RS = Replace_Arrobas(Q_RS)
                        RetrieveSql_Simple("WEBSITEDB", Q_RS, "REC")
                    End If

                    ' Serializes the variables into assignments prefixed with Q_R_VAR and "_DB_".
                    ' A WARNINGERROR variable adds a flag and a message, and REC.* variables add
                    ' quoted values. A ";" follows every variable except the last, even ones that
                    ' add nothing, so runs of ";" can appear.
                    For n = 1 To nVar
                        If Vars(0, n) = "WARNINGERROR" Then
                            If Vars(1, n) = "T" Then
                                Rec_Structure = Rec_Structure & ValorVariable("Q_R_VAR") & "_DB_WARNINGERROR=true;" & ValorVariable("Q_R_VAR") & "_DB_WARNINGERRORMESSAGE='" & Replace(WarningErrorMessage, "'", "`") & "';"
                            Else
                                Rec_Structure = Rec_Structure & ValorVariable("Q_R_VAR") & "_DB_WARNINGERROR=false;" & ValorVariable("Q_R_VAR") & "_DB_WARNINGERRORMESSAGE='';"
                            End If
                        Else
                            If Left(Vars(0, n), 4) = "REC." Then
                                Rec_Structure = Rec_Structure & ValorVariable("Q_R_VAR") & "_DB_" & Vars(0, n) & "=""" & Vars(1, n) & """"
                            End If
                        End If
                        If n <> nVar Then
                            Rec_Structure = Rec_Structure & ";"
                        End If
                    Next n
                    If Q_E <> "" Then
                        Rec_Structure = Replace(Rec_Structure, ";", "")
                        Rec_Structure = Replace(Rec_Structure, ValorVariable("Q_R_VAR") & "_DB_WARNINGERRORMESSAGE=", ";" & ValorVariable("Q_R_VAR") & "_DB_WARNINGERRORMESSAGE=")
                    End If
                    ctSend(Rec_Structure & ";")
                Case "CREATEPAGE"
                    ' FileCode is stored unchanged as FileName.txt in the config folder. The reply
                    ' reports whatever WarningError holds after the save.
                    FileCode = ValorVariable("FileCode")
                    FileName = DEncrypt(ValorVariable("FileName"))
                    SaveBinarytoDisk(HDConfig & DirConfig & "\" & FileName & ".txt", FileCode)
                    If WarningError Then
                        ctSend("XX_CREATEPAGE:" & WarningErrorMessage & "=[" & HDConfig & DirConfig & "\" & FileName & "]")
                    Else
                        ctSend("OK_CREATEPAGE 2=[" & HDConfig & DirConfig & "\" & FileName & "] Len(FileCode)=" & FileCode.Length)
                    End If

                Case "CREATEPAGE_CONCATENATE"
                    ' The error state is reset so that only problems from this request decide the
                    ' reply.
                    WarningError = False
                    WarningErrorMessage = ""

                    Tmp_FileName = ValorVariable("Tmp_FileName") & ".tmp"
                    FileName = DEncrypt(ValorVariable("FileName"))
                    pageHash = ValorVariable("pageHash")
                    Dim AuthorizedIP_Field As String = ValorVariable("AuthorizedIP")
                    AuthorizedIP_Field = DEncrypt(AuthorizedIP_Field)
                    Dim Tmp_Path As String = TmpFilePath(Tmp_FileName)
                    FileCode = ""
                    WarningError = False
                    ' The upload is read only when its name stays inside the tmp folder. Otherwise
                    ' FileCode stays "".
                    If Tmp_Path <> "" Then FileCode = ReadBinaryFromDisk(Tmp_Path)
                    Tmp_Code = FileCode
                    ' CR, LF, single quotes and double quotes become ~~[CHARnn]~~ tokens before
                    ' encryption, so the stored code contains none of these characters.
                    Tmp_Code = Replace(Replace(Replace(Replace(Tmp_Code, vbCr, "~~[CHAR13]~~"), vbLf, "~~[CHAR10]~~"), "'", "~~[CHAR39]~~"), """", "~~[CHAR34]~~")
                    Dim TmpLen As Long = 0
                    ' If Tmp_Code is Nothing, .Length throws, and TmpLen stays 0. That case is
                    ' then reported like empty content.
                    Try
                        TmpLen = Tmp_Code.Length
                    Catch ex As Exception
                    End Try
                    If TmpLen = 0 Then
                        WarningError = True
                        WarningErrorMessage = "Dencryption Error !"
                    Else
                        Dim x As Integer
                        Dim t As String
                        Dim fp As String
                        t = LCase(FileName)
                        fp = ""
                        ' The key is the hex ASCII codes of the first 10 characters of the
                        ' lower-cased page name. For example, "Home" gives "686F6D65".
                        For x = 1 To Len(Left(t, 10))
                            fp = fp & Hex(Asc(Mid(t, x, 1)))
                        Next
                        ' This is an upsert: the page name is counted case-insensitively, a new
                        ' row is inserted when the count is 0, and otherwise the code, IPs and
                        ' hash are updated.
                        RetrieveSql_Detailed("WEBSITEDB", "select count(pagename) as nFound from website where upper(pagename)=upper('" & Replace(FileName, "'", "''") & "')", "REC", -1)
                        If Val(ValorVariable("REC.nFound[1]")) = 0 Then
                            ExecuteSql("WEBSITEDB", "insert into website (PageName,Code,Authorized_IPs,Hash) values ('" & Replace(FileName, "'", "''") & "',N'~~~~~~~~~~|~~~~~~~~~~" & Encrypt_Variante(Tmp_Code, fp) & "','" & Replace(AuthorizedIP_Field, "'", "''") & "','" & Replace(pageHash, "'", "''") & "')", -1)
                        Else
                            ExecuteSql("WEBSITEDB", "update website set Code=N'~~~~~~~~~~|~~~~~~~~~~" & Encrypt_Variante(Tmp_Code, fp) & "',Authorized_IPs='" & Replace(AuthorizedIP_Field, "'", "''") & "',Hash='" & Replace(pageHash, "'", "''") & "' where upper(pagename)=upper('" & Replace(FileName, "'", "''") & "')", -1)
                        End If
                    End If

                    Try
                        ' The temporary upload is removed whether or not the page was stored. Kill
                        ' on "" throws, and that error is swallowed.
                        Kill(Tmp_Path)
                    Catch ex As Exception
                    End Try
                    If WarningError Then
                        ctSend("XX_CREATEPAGE_CONCATENATE:" & WarningErrorMessage & "=[" & HDConfig & DirConfig & "\" & FileName & "]")
                    Else
                        ctSend("OK_CREATEPAGE_CONCATENATE=[" & HDConfig & DirConfig & "\" & FileName & "] Len(FileCode)=" & Tmp_Code.Length)
                    End If


                Case "DELETEFILES"
                    Dim FileList As String
                    FileList = DEncrypt(ValorVariable("FileList"))

                    ' Wrapping both the id and the list in commas makes charindex match whole ids
                    ' only. For the list "3,14", id 4 looks for ",4," in ",3,14," and is not
                    ' matched.
                    RetrieveSql_Detailed("WEBSITEDB", "select fullpathimage from images where charindex(','+rtrim(ltrim(str(id)))+',','," & Replace(FileList, "'", "''") & ",')<>0", "REC", -1)

                    n = CInt(Val(ValorVariable("REC.RECORDCOUNT")))
                    If n <> 0 Then
                        ' REC rows are 1-based. Each stored path is unescaped and deleted, and a
                        ' failed delete is skipped. This command sends no reply.
                        For i = 1 To n
                            Try
                                Kill(UnReplace_Special_Chars(ValorVariable("REC.FULLPATHIMAGE[" & Trim(Str(i)) & "]")))
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Case "CREATEFILE"
                    FileCode = ValorVariable("FileCode")
                    FileName = DEncrypt(ValorVariable("FileName"))
                    ' Flattens the path into one config-folder name. For example, "/img/a.png"
                    ' becomes "img_a.png", saved as "img_a.png.txt".
                    FileName = Replace(FileName, "/", "\")
                    Tmp_FileName = FileName
                    Dim nx As Integer
                    nx = InStrRev(Tmp_FileName, "\")
                    If nx <> 0 Then
                        Tmp_FileName = Right(Tmp_FileName, Len(Tmp_FileName) - nx)
                    End If
                    If Left(FileName, 1) = "\" Then
                        FileName = Right(FileName, Len(FileName) - 1)
                    End If
                    FileName = Replace(FileName, "\", "_")
                    SaveBinarytoDisk(HDConfig & DirConfig & "\" & FileName & ".txt", FileCode)
                    If WarningError Then
                        ctSend("XX_CREATEFILE:" & WarningErrorMessage & "=[" & HDConfig & DirConfig & "\" & FileName & "]")
                    Else
                        ctSend("OK_CREATEFILE 2=[" & HDConfig & DirConfig & "\" & FileName & "] Len(FileCode)=" & FileCode.Length)
                    End If
                Case "CREATEFILE_CONCATENATE"
                    Dim Tmp_Source As String = ValorVariable("Tmp_FileName") & ".tmp"
                    FileName = DEncrypt(ValorVariable("FileName"))
                    pageHash = ValorVariable("pageHash")
                    Dim FileName_Aux As String = ""

                    ' A name that contains "c:\", "d:\" or "e:\" anywhere is used as the full
                    ' target path. Any other name is placed under DirFiles.
                    If InStr(FileName, "c:\", vbTextCompare) = 0 And
                        InStr(FileName, "d:\", vbTextCompare) = 0 And
                        InStr(FileName, "e:\", vbTextCompare) = 0 Then
                        FileName = Replace(FileName, "/", "\")
                        If Left(FileName, 1) = "\" Then
                            FileName = Right(FileName, Len(FileName) - 1)
                        End If
                        ' For "img/sub/a.png", this gives Tmp_FileName "a.png", FileName
                        ' "img_sub_a.png" (the database key), and folder part "img\sub".
                        Tmp_FileName = FileName
                        Dim FileName_Original As String = FileName
                        Dim nx As Integer
                        nx = InStrRev(Tmp_FileName, "\")
                        If nx <> 0 Then
                            Tmp_FileName = Right(Tmp_FileName, Len(Tmp_FileName) - nx)
                        End If
                        FileName = Replace(FileName, "\", "_")

                        Dim Directory_File As String
                        Dim Found As Integer = 0
                        Dim Source_File As String = FileName_Original
                        If InStr(Source_File, "\") <> 0 Then

                            Found = -1
                            nx = InStrRev(Source_File, "\")
                            Source_File = Left(Source_File, nx - 1)
                            Directory_File = DirFiles & "\"
                            ' Creates each folder level in turn: DirFiles\img, then
                            ' DirFiles\img\sub. An existing folder makes MkDir throw, which is
                            ' ignored. Directory_File ends without a trailing "\".
                            Do
                                nx = InStr(Source_File, "\")
                                If nx <> 0 Then
                                    Try
                                        MkDir(Directory_File & Left(Source_File, nx - 1))
                                    Catch ex As Exception
                                    End Try
                                    Directory_File = Directory_File & Left(Source_File, nx - 1) & "\"
                                    Source_File = Right(Source_File, Len(Source_File) - nx)
                                Else
                                    Try
                                        MkDir(Directory_File & Source_File)
                                    Catch ex As Exception
                                    End Try
                                    Directory_File = Directory_File & Source_File
                                    Source_File = ""
                                End If
                            Loop While Source_File <> ""
                        Else
                            Directory_File = DirFiles & "\"
                        End If
                        ' Without subfolders, Directory_File already ends in "\", so appending "\"
                        ' doubles it. The loop collapses every "\\" to "\".
                        FileName_Aux = Directory_File & "\" & Tmp_FileName
                        Do
                            FileName_Aux = Replace(FileName_Aux, "\\", "\")
                        Loop While InStr(FileName_Aux, "\\") <> 0
                    Else

                        FileName_Aux = FileName
                    End If

                    ' Reset so that only the tmp-name check and Binary_Copy_File decide success.
                    WarningError = False
                    Dim Tmp_Source_Path As String = TmpFilePath(Tmp_Source)
                    If Tmp_Source_Path = "" Then
                        WarningError = True
                        WarningErrorMessage = "Invalid temporary file name"
                    Else
                        Binary_Copy_File(Tmp_Source_Path, FileName_Aux)
                    End If
                    ' The images table is updated only after a successful copy. A new name is
                    ' inserted with its full path, while an existing name gets only a new hash and
                    ' keeps its stored path.
                    If WarningError Then
                    Else
                        RetrieveSql_Detailed("WEBSITEDB", "select count(Imagename) as nFound from images where upper(Imagename)=upper('" & Replace(FileName, "'", "''") & "')", "REC", -1)
                        If Val(ValorVariable("REC.nFound[1]")) = 0 Then
                            ExecuteSql("WEBSITEDB", "insert into images (ImageName,Hash,FullPathImage) values ('" & Replace(FileName, "'", "''") & "','" & Replace(pageHash, "'", "''") & "','" & Replace(FileName_Aux, "'", "''") & "')", -1)
                        Else
                            ExecuteSql("WEBSITEDB", "update images set Hash='" & Replace(pageHash, "'", "''") & "' where upper(Imagename)=upper('" & Replace(FileName, "'", "''") & "')", -1)
                        End If
                    End If


                    Try
                        Kill(Tmp_Source_Path)
                    Catch ex As Exception
                    End Try
                    If WarningError Then
                        ctSend("XX_CREATEFILE_CONCATENATE:" & WarningErrorMessage & "=[" & HDConfig & DirConfig & "\" & FileName & "]")
                    Else
                        ' The reported length is the size of the copied target file, not the size
                        ' of the request data.
                        ctSend("OK_CREATEFILE_CONCATENATE=[" & HDConfig & DirConfig & "\" & FileName & "] Len(FileCode)=" & FileSize(FileName_Aux))
                    End If
                Case Else
                    ' A request ending in "/-" returns the version banner instead of running a
                    ' page.
                    If Right(Program, 2) = "/-" Then
                        ctSend("Web Engine - Server Edition<br>Version " & vVersionNumber & "<br>Example Software<br><br>For more information go to <a href=https://vendor.example>vendor.example</a>")
                    Else
                        n = InStr(Program, "?")
                        '/cgi-bin/Lu_C.exe?Execute.py?ContratoID=1001

                        Dim ProgLength As String
                        ' The text after the first "?" is separated from Program and dropped. The
                        ' trailing "/" and everything up to the last "/" are then removed. For
                        ' example, "/site/page/?a=1" becomes "page".
                        If n <> 0 Then
                            ProgLength = ""
                            ProgLength = Right(Program, Len(Program) - n)
                            Program = Trim(Left(Program, n - 1))
                        End If

                        Program = Trim(Program)
                        If Right(Program, 1) = "/" Then
                            Program = Trim(Left(Program, Len(Program) - 1))
                        End If

                        n = InStrRev(Program, "/")
                        If n <> 0 Then
                            Program = Right(Program, Len(Program) - n)
                        End If
                        ' The bare page name is stored as PageReq before Try_to_Run executes it.
                        AsignaValor(Program, "PageReq")
                        Try_to_Run(Program)
                    End If
            End Select
        End If

        ' Every path reaches this call, including the missing-settings message, and it ends the
        ' process.
        Run_End_Of_CGI()

        End
    End Sub


End Module
