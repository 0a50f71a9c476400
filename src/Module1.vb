Imports System.Data.SqlClient
Imports System.Data.Odbc

Partial Module Module1

    ''' <summary>
    ''' AttachConsole takes a process id; under Win32, -1 means the parent process. AllocConsole
    ''' creates a new console instead. GetStdHandle returns the handle for a standard device code.
    ''' </summary>
    Public Declare Function AllocConsole Lib "kernel32" () As Boolean
    Public Declare Function AttachConsole Lib "kernel32" (ByVal ProcessId As Integer) As Boolean
    Public Declare Function GetStdHandle Lib "kernel32" (ByVal StdHandle As Integer) As IntPtr

    Public vVersionNumber As String = "2.1.7"

    ''' <summary>
    ''' This field has an initializer, so the PDFlib COM object is created when the module is first
    ''' touched. The COM class must therefore be registered before any member of Module1 is used.
    ''' </summary>
    Public oPDF As New PDFlib_com.PDF
    Public inDebug As Integer = 0


    Public Enable_Write_Output As Integer = 0
    Public Full_Break As Integer = 0
    Public Backup_Connection_0 As String = ""

    Public PDF_File_name As String

    Public PDF_text_flow_options As String = ""
    Public PDFWidth As Double
    Public PDFHeight As Double
    Public PDFOptions As String
    Public LastSetFont As String
    Public PDF_lastX As Long = 50
    Public PDF_lastY As Long = 50
    Public PDF_fit_optlist As String = ""
    Public PDF_last_font As String = "Calibri"
    Public PDF_last_fontsize As Double = 11
    Public PDF_right_margin As Double = 30

    Public PDF_i As Integer
    Public PDF_ret As Long
    Public PDF_Prm1 As String
    Public PDF_Prm2 As String
    Public PDF_Prm3 As String
    Public PDF_Prm4 As String
    Public PDF_image As Long
    Public PDF_imagefile As String
    Public PDF_font As Long

    Public CGI_Accept As String
    Public CGI_AuthType As String
    Public CGI_ContentLength As String
    Public CGI_ContentType As String
    Public CGI_GatewayInterface As String
    Public CGI_PathInfo As String
    Public CGI_PathTranslated As String
    Public CGI_QueryString As String
    Public SavedCGI_QueryString As String
    Public CGI_Referer As String
    Public CGI_RemoteAddr As String
    Public CGI_RemoteHost As String
    Public CGI_RemoteIdent As String
    Public CGI_RemoteUser As String
    Public CGI_RequestMethod As String
    Public CGI_ScriptName As String
    Public CGI_ServerSoftware As String
    Public CGI_ServerName As String
    Public CGI_ServerPort As String
    Public CGI_ServerProtocol As String
    Public CGI_UserAgent As String

    Public nVar As Integer = 0
    Public Vars(1, 0) As String

    Public MAIN_Db_Connection_Selected As Integer = 0
    Public HtmlResult As String = ""
    Public temp_HtmlResult As String = ""

    Public Database As SqlConnection = New SqlConnection()

    ''' <summary>
    ''' ExecuteSql, ExecuteODBC and ExportSql_Detailed reset this to False at entry. Each sets it to
    ''' True when opening the connection or running the query throws. The same state is also handed
    ''' to AsignaValor as "T" or "F" under the name "WarningError".
    ''' </summary>
    Public WarningError As Boolean = False
    Public WarningErrorMessage As String = ""
    ''' <summary>
    ''' Set from the query prefix for the length of one call. The SQL-side branches and ExecuteODBC
    ''' put it back to 0 before returning.
    ''' </summary>
    Public DB_Connection_Selected As Integer = 0

    ''' <summary>
    ''' Holds 100 connection strings, indexed 00–99 by the two-digit query prefix. Slot 0 is used
    ''' whenever the query carries no valid prefix. The SQL and ODBC routines look up a slot here
    ''' when the caller passes "WEBSITEDB".
    ''' </summary>
    Public DB_Connection_Server(99) As String

    Private HDConfig As String = ""
    Private DirConfig As String = ""
    Private DirFiles As String = ""
    Private Display_Fatal_Errors As Integer = 0
    Private TimeOutAmount As Integer = 30
    Private MoreFormula As String = ""
    Private FatalError As Integer = 0
    Private FatalErrorMessage As String = ""
    Private nRec_Generated As Integer = 0
    Private KendoElement As Integer = 0
    Public Enclosed_text(0) As String
    Public nEnclosings As Integer = 0
    Public ShowSourceCode As Integer = 0

    Public Enc_Key As String = ""
    Public ivHex As String = ""

    Public _DB_REC_Var As String

    Public tPair() As FormPair
    Private Const Separa As String = "@@"
    Private gTimer As System.Timers.Timer
    Private aTimer As System.Timers.Timer
    Public RunTimeMsecs As Double

    ''' <summary>
    ''' ExportSql_Detailed fills this with tab-separated text: an optional header line, then one
    ''' CRLF-terminated line per row. It is written to disk only when non-empty and no warning was
    ''' raised.
    ''' </summary>
    Public Rec_Structure As String = ""

    ''' <summary>
    ''' Turns every character in SpecialChars into text of the form `" .. string.char(n) .. "`,
    ''' where n is its Asc code under the current ANSI code page. For example, "a+b" becomes `a" ..
    ''' string.char(43) .. "b`. The argument is an Object, and Replace converts it to a string.
    ''' </summary>
    Public Function Replace_Special_Chars(txt As Object) As String

        ' vbCrLf adds CR and LF as two separate entries. The "·" character appears twice, but the
        ' second pass finds nothing left to replace.
        Dim SpecialChars As String = "%+-*[^$" & vbCrLf & "#&',/:;<=>_`{¦|}⌂ªº⌐¬½¼¡«»░▒▓│┤╡╢╖╕╣║╗╝╜╛┐└┴┬├─┼╞╟╚╔╩τ╠═╬╧╨╤╥╙╘╒╓╫╪┘┌█▄▌▐▀αßΓπΣσµτΦΘΩδ∞φε∩≡±≥≤⌠⌡÷≈°··√²■"

        txt = Replace(txt, "(", " .. ~xxxxxxxxxxx1xxxxxxxxxxx~ .. ")
        txt = Replace(txt, ")", " .. ~xxxxxxxxxxx2xxxxxxxxxxx~ .. ")

        Dim nChar As Integer
        For nChar = 1 To Len(SpecialChars)
            ' No replacement text contains a character from SpecialChars, so later passes of the
            ' loop never rewrite output from earlier ones.
            txt = Replace(txt, Mid(SpecialChars, nChar, 1), """ .. string.char(" & Asc(Mid(SpecialChars, nChar, 1)) & ") .. """)
        Next

        txt = Replace(txt, "~xxxxxxxxxxx1xxxxxxxxxxx~", """ .. string.char(" & 40 & ") .. """)
        txt = Replace(txt, "~xxxxxxxxxxx2xxxxxxxxxxx~", """ .. string.char(" & 41 & ") .. """)

        Return txt

    End Function

    ''' <summary>
    ''' Reverses the per-character encoding of Replace_Special_Chars by searching for each exact `"
    ''' .. string.char(n) .. "` sequence and putting the character back. Parentheses are not in
    ''' SpecialChars, so their string.char(40)/(41) form and the surrounding " .. " text are left
    ''' unchanged.
    ''' </summary>
    Public Function UnReplace_Special_Chars(txt As Object) As String

        Dim SpecialChars As String = "%+-*[^$" & vbCrLf & "#&',/:;<=>_`{¦|}⌂ªº⌐¬½¼¡«»░▒▓│┤╡╢╖╕╣║╗╝╜╛┐└┴┬├─┼╞╟╚╔╩τ╠═╬╧╨╤╥╙╘╒╓╫╪┘┌█▄▌▐▀αßΓπΣσµτΦΘΩδ∞φε∩≡±≥≤⌠⌡÷≈°··√²■"

        Dim nChar As Integer
        For nChar = 1 To Len(SpecialChars)
            txt = Replace(txt, """ .. string.char(" & Asc(Mid(SpecialChars, nChar, 1)) & ") .. """, Mid(SpecialChars, nChar, 1))
        Next

        Return txt

    End Function

    ''' <summary>
    ''' Runs a non-query command. It decodes ~~tokens~~, strips a two-character connection prefix
    ''' plus ":" or "^", resolves "WEBSITEDB" through DB_Connection_Server, and sends DSN= targets
    ''' to ExecuteODBC. Failures are not thrown to the caller; they surface through WarningError,
    ''' WarningErrorMessage and AsignaValor.
    ''' </summary>
    Public Sub ExecuteSql(DbConnectionString As String, QuerytoExecute As String, Optional ReplaceSpecialChars As Integer = -1)

        ' The untouched arguments are kept so that the DSN path can pass the caller's original
        ' text to ExecuteODBC. ExecuteODBC then repeats the decoding, prefix parsing and WEBSITEDB
        ' lookup itself.
        Dim AlternateDbConnectionString As String = DbConnectionString
        Dim AlternateQuerytoExecute As String = QuerytoExecute
        Dim AlternateReplaceSpecialChars As String = ReplaceSpecialChars

        ' Token decoding runs innermost first. For example, "~~Open~~x~~Close~~" becomes "(x)".
        ' Note that ~~SQuote~~ becomes a backtick, not an apostrophe.
        QuerytoExecute = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(QuerytoExecute, "~~SQuote~~", "`"), "~~DQuote~~", Chr(34)), "~~Amp~~", "&"), "~~Slash~~", "/"), "~~Colon~~", ":"), "~~HashTag~~", "#"), "~~PERC~~", "%"), "~~Open~~", "("), "~~Close~~", ")"), "~~Question~~", "?"), "~~o~~", "ó"), "~~a~~", "á"), "~~e~~", "é"), "~~i~~", "í"), "~~u~~", "ú"), "~~n~~", "ñ")

        ' This runs after the decoding, so a double quote produced from ~~DQuote~~ is also removed
        ' here.
        QuerytoExecute = Replace(QuerytoExecute, Chr(34), "")
        WarningError = False
        WarningErrorMessage = ""
        ' The mirrored values are cleared before any work, so a caller that reads them after a
        ' successful run sees "F" and "".
        Call AsignaValor("F", "WarningError")
        Call AsignaValor("", "WarningErrorMessage")
        DB_Connection_Selected = 0

        Dim QueryPrefix As String = Left(QuerytoExecute, 3)

        ' The range test compares strings, not digits. For "03:SELECT 1", the prefix "03:" passes,
        ' Val gives 3, and the query becomes "SELECT 1". A prefix such as "1x:" also falls in the
        ' range, and Val reads it as 1.
        If (Right(QueryPrefix, 1) = ":" Or Right(QueryPrefix, 1) = "^") And (Left(QueryPrefix, 2) >= "00" And Left(QueryPrefix, 2) <= "99") Then

            DB_Connection_Selected = Val(Left(QueryPrefix, 2))
            QuerytoExecute = Right(QuerytoExecute, Len(QuerytoExecute) - 3)

        Else
            DB_Connection_Selected = 0
            ' A ":" or "^" prefix outside the range is still cut off, but connection 0 is used.
            If (Right(QueryPrefix, 1) = ":" Or Right(QueryPrefix, 1) = "^") Then

                QuerytoExecute = Right(QuerytoExecute, Len(QuerytoExecute) - 3)

            End If

        End If

        If DbConnectionString.ToUpper.Trim = "WEBSITEDB" Then

            DbConnectionString = DB_Connection_Server(DB_Connection_Selected)

        End If

        ' The test runs on the resolved string, so a DB_Connection_Server slot holding "DSN=..."
        ' routes the call to ODBC.
        If Left(DbConnectionString, 4).ToUpper = "DSN=" Then

            Call ExecuteODBC(AlternateDbConnectionString, AlternateQuerytoExecute, AlternateReplaceSpecialChars)

        Else

            Dim myAux_Connection As SqlConnection = New SqlConnection()

            Try

                ' Only the first five characters plus "***" are handed on. For example,
                ' "Server=db1;..." becomes "Serve***".
                Call AsignaValor(Left(DbConnectionString, 5) & "***", "ConnectionString")

                myAux_Connection.ConnectionString = DbConnectionString
                Call AsignaValor("SQL", "ConnectionType")
                myAux_Connection.Open()

            Catch ex As Exception
                WarningError = True
                WarningErrorMessage = ex.Message.ToString
                Call AsignaValor("T", "WarningError")
                ' With the default of -1, the exception message is passed through
                ' Replace_Special_Chars before it goes to AsignaValor.
                If ReplaceSpecialChars = -1 Then
                    Call AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
                Else
                    Call AsignaValor(WarningErrorMessage, "WarningErrorMessage")
                End If

            End Try

            If Not WarningError Then

                Try
                    ' The command only runs if the connection opened; otherwise WarningError is
                    ' already True from the catch above.
                    Dim myAux_Command As SqlCommand = New SqlCommand(QuerytoExecute, myAux_Connection)
                    myAux_Command.ExecuteNonQuery()

                    myAux_Command.Dispose()
                Catch ex As Exception
                    WarningError = True
                    WarningErrorMessage = ex.Message.ToString
                    Call AsignaValor("T", "WarningError")
                    If ReplaceSpecialChars Then
                        Call AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
                    Else
                        Call AsignaValor(WarningErrorMessage, "WarningErrorMessage")
                    End If
                End Try

                ' The connection is closed whether or not the command threw, since the exception
                ' is caught inside the Try above.
                myAux_Connection.Close()

            End If

            ' Reset so that the next call starts from connection 0 unless its own prefix says
            ' otherwise.
            DB_Connection_Selected = 0

        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' Does the same as the SQL path of ExecuteSql, but through OdbcConnection and OdbcCommand. It
    ''' reports errors through the same WarningError fields and AsignaValor names, using "ODBC" as
    ''' the ConnectionType.
    ''' </summary>
    Public Sub ExecuteODBC(DbConnectionString As String, QuerytoExecute As String, Optional ReplaceSpecialChars As Integer = -1)

        ' Quotes are stripped before the token decoding below. Because of this order, a ~~DQuote~~
        ' token here survives as a double quote in the executed text.
        QuerytoExecute = Replace(QuerytoExecute, Chr(34), "")
        WarningError = False
        WarningErrorMessage = ""
        Call AsignaValor("F", "WarningError")
        Call AsignaValor("", "WarningErrorMessage")

        QuerytoExecute = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(QuerytoExecute, "~~SQuote~~", "`"), "~~DQuote~~", Chr(34)), "~~Amp~~", "&"), "~~Slash~~", "/"), "~~Colon~~", ":"), "~~HashTag~~", "#"), "~~PERC~~", "%"), "~~Open~~", "("), "~~Close~~", ")"), "~~Question~~", "?"), "~~o~~", "ó"), "~~a~~", "á"), "~~e~~", "é"), "~~i~~", "í"), "~~u~~", "ú"), "~~n~~", "ñ")
        DB_Connection_Selected = 0

        Dim QueryPrefix As String = Left(QuerytoExecute, 3)

        ' This is the same prefix rule as in ExecuteSql. For example, "07^DELETE FROM t" selects
        ' slot 7 and runs "DELETE FROM t".
        If (Right(QueryPrefix, 1) = ":" Or Right(QueryPrefix, 1) = "^") And (Left(QueryPrefix, 2) >= "00" And Left(QueryPrefix, 2) <= "99") Then

            DB_Connection_Selected = Val(Left(QueryPrefix, 2))
            QuerytoExecute = Right(QuerytoExecute, Len(QuerytoExecute) - 3)

        Else
            DB_Connection_Selected = 0
            If (Right(QueryPrefix, 1) = ":" Or Right(QueryPrefix, 1) = "^") Then

                QuerytoExecute = Right(QuerytoExecute, Len(QuerytoExecute) - 3)

            End If

        End If

        If DbConnectionString.ToUpper.Trim = "WEBSITEDB" Then

            DbConnectionString = DB_Connection_Server(DB_Connection_Selected)

        End If

        Dim myAux_Connection As OdbcConnection = New OdbcConnection()

        Try

            Call AsignaValor(Left(DbConnectionString, 5) & "***", "ConnectionString")

            myAux_Connection.ConnectionString = DbConnectionString
            Call AsignaValor("ODBC", "ConnectionType")
            myAux_Connection.Open()


        Catch ex As Exception
            WarningError = True
            WarningErrorMessage = ex.Message.ToString
            Call AsignaValor("T", "WarningError")
            If ReplaceSpecialChars = -1 Then
                Call AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
            Else
                Call AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End If


        End Try

        If Not WarningError Then

            Try
                Dim myAux_Command As OdbcCommand = New OdbcCommand(QuerytoExecute, myAux_Connection)
                myAux_Command.ExecuteNonQuery()

                myAux_Command.Dispose()
            Catch ex As Exception
                WarningError = True
                WarningErrorMessage = ex.Message.ToString
                Call AsignaValor("T", "WarningError")
                If ReplaceSpecialChars Then
                    Call AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
                Else
                    Call AsignaValor(WarningErrorMessage, "WarningErrorMessage")
                End If
            End Try

            myAux_Connection.Close()

        End If

        DB_Connection_Selected = 0

        Exit Sub

    End Sub

    ''' <summary>
    ''' Runs a query and writes its result set to FullPathFileName as tab-separated lines. It can
    ''' add a header line of column names, and it turns "··[ENTER]··" inside values into CRLF. DSN=
    ''' targets are sent to ExportODBC_Detailed with the caller's original arguments.
    ''' </summary>
    Public Sub ExportSql_Detailed(DbConnectionString As String, QuerytoRetrieve As String, FullPathFileName As String, IncludeTitles As Boolean, Optional ReplaceSpecialChars As Integer = -1)

        Dim Aux_ConnectionString As String = DbConnectionString
        Dim Aux_QuerytoRetrieve As String = QuerytoRetrieve
        Dim Aux_FullPathFileName As String = FullPathFileName
        Dim Aux_IncludeTitles As Boolean = IncludeTitles
        Dim Aux_ReplaceSpecialChars As Integer = ReplaceSpecialChars

        ' This is called before any query work, so it runs even if the connection or query later
        ' fails; in that case SavetoDisk below is skipped.
        Call DeleteFile(FullPathFileName)
        QuerytoRetrieve = Replace(QuerytoRetrieve, Chr(34), "")
        ' The argument is overwritten, so the check below always passes and the server always
        ' comes from DB_Connection_Server by prefix. The caller's connection string only reaches
        ' ExportODBC_Detailed, through Aux_ConnectionString.
        DbConnectionString = "WEBSITEDB"
        WarningError = False
        WarningErrorMessage = ""
        Call AsignaValor("F", "WarningError")
        Call AsignaValor("", "WarningErrorMessage")

        DB_Connection_Selected = 0

        Dim QueryPrefix As String = Left(QuerytoRetrieve, 3)

        If (Right(QueryPrefix, 1) = ":" Or Right(QueryPrefix, 1) = "^") And (Left(QueryPrefix, 2) >= "00" And Left(QueryPrefix, 2) <= "99") Then

            DB_Connection_Selected = Val(Left(QueryPrefix, 2))
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else
            DB_Connection_Selected = 0
            If (Right(QueryPrefix, 1) = ":" Or Right(QueryPrefix, 1) = "^") Then

                QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
            End If

        End If

        If DbConnectionString.ToUpper.Trim = "WEBSITEDB" Then

            DbConnectionString = DB_Connection_Server(DB_Connection_Selected)
        End If

        If Left(DbConnectionString, 4).ToUpper = "DSN=" Then

            Call ExportODBC_Detailed(Aux_ConnectionString, Aux_QuerytoRetrieve, Aux_FullPathFileName, Aux_IncludeTitles, Aux_ReplaceSpecialChars)

        Else

            Rec_Structure = ""

            Dim myAux_Connection As SqlConnection = New SqlConnection()

            Try
                Call AsignaValor(Left(DbConnectionString, 5) & "***", "ConnectionString")

                myAux_Connection.ConnectionString = DbConnectionString
                Call AsignaValor("SQL", "ConnectionType")
                myAux_Connection.Open()
            Catch Ex As Exception
                WarningError = True
                WarningErrorMessage = Ex.Message.ToString
                Call AsignaValor("T", "WarningError")

                If ReplaceSpecialChars = -1 Then
                    Call AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
                Else
                    Call AsignaValor(WarningErrorMessage, "WarningErrorMessage")
                End If

            End Try

            If Not WarningError Then

                Dim myAux_Command As SqlCommand = New SqlCommand(QuerytoRetrieve, myAux_Connection)
                Try
                    Dim myAux_dataReader As SqlDataReader

                    myAux_dataReader = myAux_Command.ExecuteReader()
                    ' The first row is read before the schema is taken. RowRead records whether a
                    ' current row exists, and the field loop relies on it to tell real errors from
                    ' end of data.
                    Dim RowRead As Boolean = myAux_dataReader.Read()

                    Dim FieldName As String = ""
                    Dim FieldValue As String = ""
                    Dim Ended As Integer = 0
                    Dim schemaTable As DataTable
                    schemaTable = myAux_dataReader.GetSchemaTable

                    ' Begin Load records
                    Dim AuxVar As Integer
                    AuxVar = 0

                    ' The header is built from the schema's ColumnName values. For columns Id and
                    ' Name, it yields "Id" TAB "Name" CRLF.
                    If IncludeTitles Then

                        For Each myField As DataRow In schemaTable.Rows
                            AuxVar = AuxVar + 1
                            Rec_Structure = Rec_Structure & myField.Item(schemaTable.Columns("ColumnName")).ToString & Chr(9)


                        Next

                        If Right(Rec_Structure, 1) = Chr(9) Then

                            Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                        End If

                        Rec_Structure = Rec_Structure & vbCrLf

                    End If


                    ' Each pass of this loop writes one row. The inner loop reads fields by index
                    ' until GetName or GetValue throws, and that exception is the only thing that
                    ' ends it.
                    Do

                        Try
                            AuxVar = 0
                            Dim EndedFields As Integer = 0
                            Do

                                FieldName = ""
                                FieldValue = ""
                                Try
                                    FieldName = myAux_dataReader.GetName(AuxVar).ToString()
                                    FieldValue = myAux_dataReader.GetValue(AuxVar).ToString()
                                Catch Ex As Exception

                                    ' Past the last column, AuxVar equals FieldCount, so the error
                                    ' is treated as end of row. When no row remains, GetValue(0)
                                    ' throws with RowRead False, and that case marks the end of
                                    ' data. Any other error is rethrown.
                                    If RowRead And AuxVar < myAux_dataReader.FieldCount Then Throw
                                    If AuxVar = 0 Then
                                        Ended = -1
                                    End If
                                    EndedFields = -1

                                Finally
                                    ' Finally also runs when the catch rethrows. The field is
                                    ' appended only while EndedFields is still 0.
                                    If EndedFields = 0 Then
                                        ' Begin- Create Field
                                        FieldValue = Replace(FieldValue, "··[ENTER]··", vbCrLf)
                                        Rec_Structure = Rec_Structure & FieldValue & Chr(9)


                                        ' End- Create Field

                                    End If

                                End Try

                                AuxVar = AuxVar + 1
                            Loop Until EndedFields = -1
                            If Right(Rec_Structure, 1) = Chr(9) Then

                                Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                            End If

                            ' On the final pass, which finds no row, nothing is appended except
                            ' this CRLF. For two rows with titles, the result is
                            ' "Id\tName\r\n1\tA\r\n2\tB\r\n\r\n".
                            Rec_Structure = Rec_Structure & vbCrLf


                        Catch Ex As Exception

                            Ended = -1
                            ' The error is rethrown to the outer Try, which sets WarningError.
                            ' This blocks the save at the end, so a partly built Rec_Structure is
                            ' never written.
                            Throw

                        Finally
                            If Ended = 0 Then

                            End If
                        End Try

                        ' The next row is read at the bottom of the loop, so RowRead always
                        ' describes the row that the next pass will try to read.
                        RowRead = myAux_dataReader.Read()

                    Loop While Ended = 0

                    myAux_dataReader.Close()

                    myAux_Command.Dispose()

                Catch ex As Exception
                    WarningError = True
                    WarningErrorMessage = ex.Message.ToString
                    Call AsignaValor("T", "WarningError")
                    If ReplaceSpecialChars = -1 Then
                        Call AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
                    Else
                        Call AsignaValor(WarningErrorMessage, "WarningErrorMessage")
                    End If
                End Try

                myAux_Connection.Close()

                ' An empty result with no titles still leaves a single CRLF here, so a file is
                ' written in that case too.
                If Not Rec_Structure = "" And Not WarningError Then

                    Call SavetoDisk(FullPathFileName, Rec_Structure)

                End If

            End If

            ' Connection 0 is restored after the SQL branch; the DSN branch leaves the reset to
            ' ExportODBC_Detailed.
            DB_Connection_Selected = 0

        End If

    End Sub

End Module
