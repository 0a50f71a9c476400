' Runs a query against one of the configured database connections and either writes the rows to a
' tab-separated text file or stores every value, the column metadata and the counts through
' AsignaValor under a caller-given variable name. Each routine first strips double quotes from the
' query, reads an optional two-digit connection prefix, and resolves the connection string from
' DB_Connection_Server. RetrieveSql_Detailed uses SqlClient but hands its untouched arguments to
' RetrieveODBC_Detailed when the resolved string begins with DSN=. All three share the module
' fields WarningError, WarningErrorMessage, Rec_Structure and DB_Connection_Selected, reset them
' on entry and set DB_Connection_Selected back to 0 on exit, so overlapping calls would overwrite
' each other's state.
Partial Module Module1
#Region "FUNCIONES ODBC DETAILED"
    ''' <summary>
    ''' Deletes the target file first, so a failed run leaves no stale output; the file is written
    ''' again only when the open, the query and every row succeed. Data rows are tab-separated and
    ''' end with CRLF, optionally preceded by one comma-separated line of quoted column names.
    ''' </summary>
    Public Sub ExportODBC_Detailed(ByVal DbConnectionString As String, ByVal QuerytoRetrieve As String, ByVal FullPathFileName As String, ByVal IncludeTitles As Boolean, Optional ByVal ReplaceSpecialChars As Integer = -1)
        Dim SqlCommanddb As Odbc.OdbcCommand

        'Extraemos caracteres no deseados
        DeleteFile(FullPathFileName)
        ' Every double quote is removed from the query text, so quoted identifiers or string
        ' literals in the SQL lose their quotes as well.
        QuerytoRetrieve = Replace(QuerytoRetrieve, Chr(34), "")

        ' The incoming connection string is replaced here, so the connection always comes from
        ' DB_Connection_Server at the index chosen by the query prefix below.
        DbConnectionString = "WEBSITEDB"
        WarningError = False
        WarningErrorMessage = ""
        ' The reset goes both to the module fields and, through AsignaValor, to the named values
        ' WarningError and WarningErrorMessage as "F" and an empty string.
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        DB_Connection_Selected = 0
        Dim dummy = Left(QuerytoRetrieve, 3)
        ' A query may begin with two characters and a ':' or '^' to pick a connection: "03:SELECT
        ' x" gives index 3 and runs "SELECT x". The digit test is a string comparison of the first
        ' two characters against "00" and "99".
        If (Right(dummy, 1) = ":" Or Right(dummy, 1) = "^") And (Left(dummy, 2) >= "00" And Left(dummy, 2) <= "99") Then
            DB_Connection_Selected = CInt(Val(Left(dummy, 2)))
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else
            DB_Connection_Selected = 0
            ' A separator in the third position without an in-range prefix still drops the first
            ' three characters, so "ab^SELECT x" runs "SELECT x" on connection 0.
            If Right(dummy, 1) = ":" Or Right(dummy, 1) = "^" Then
                QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
            End If
        End If
        ' Always true after the assignment above; the lookup uses the index set by the prefix, or
        ' 0.
        If DbConnectionString.ToUpper.Trim = "WEBSITEDB" Then
            DbConnectionString = DB_Connection_Server(DB_Connection_Selected)
        End If

        Dim Fields_Count As Integer

        Rec_Structure = ""
        Dim SqlConnectiondb As New Odbc.OdbcConnection

        Try
            ' Only the first five characters plus "***" are stored as the named ConnectionString
            ' value, so the full string is not kept there.
            AsignaValor(Left(DbConnectionString, 5) & "***", "ConnectionString")
            SqlConnectiondb.ConnectionString = DbConnectionString
            AsignaValor("ODBC", "ConnectionType")
            SqlConnectiondb.Open()

        Catch XError As Exception
            WarningError = True
            WarningErrorMessage = XError.Message.ToString()
            AsignaValor("T", "WarningError")
            ' A ReplaceSpecialChars of -1, the default, passes the message through
            ' Replace_Special_Chars first; any other value stores it unchanged.
            If ReplaceSpecialChars = -1 Then
                AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
            Else
                AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End If
        End Try

        ' An open failure skips the query entirely, so no file is written and the file deleted
        ' above stays absent.
        If Not WarningError Then
            Dim ColumnName As String
            Dim dummyvalue As String
            Dim ERROr_exit As Integer

            SqlCommanddb = New Odbc.OdbcCommand(QuerytoRetrieve, SqlConnectiondb)

            Try
                Dim rdr1 As Odbc.OdbcDataReader = SqlCommanddb.ExecuteReader()
                ' The first Read happens before the loop. An empty result is detected at column 0
                ' inside the loop; RowRead tells a value that fails on a real row from the end.
                Dim RowRead As Boolean = rdr1.Read()
                dummyvalue = ""
                ColumnName = ""
                ERROr_exit = 0

                Dim schema As DataTable = rdr1.GetSchemaTable()



                Fields_Count = 0
                ' Fields_Count here only counts header columns; it is reused as the column index
                ' in the row loop. Titles are comma-separated while data values are tab-separated.
                If IncludeTitles Then
                    'FOREACH para recorrer el conjunto de filas del datatable

                    For Each r As DataRow In schema.Rows
                        Fields_Count = Fields_Count + 1
                        Rec_Structure = Rec_Structure & Chr(34) & r(schema.Columns("ColumnName")).ToString & Chr(34) & ","
                    Next

                    'Elimino la última coma.
                    If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)

                    Rec_Structure = Rec_Structure & vbCrLf
                End If

                ' Each pass writes one row. The pass after the last row, with RowRead False, fails
                ' at column 0, which sets ERROr_exit and ends this loop.
                Do
                    Try
                        Fields_Count = 0
                        Dim EndLoop As Integer = 0
                        Do
                            dummyvalue = ""
                            ColumnName = ""
                            Try
                                ' Columns are probed by index until a call throws: on a real row
                                ' with 3 columns, indices 0 to 2 are appended and GetName(3) ends
                                ' the row.
                                ColumnName = rdr1.GetName(Fields_Count).ToString()
                                dummyvalue = rdr1.GetValue(Fields_Count).ToString()

                            Catch xError As Exception
                                ' A failure below FieldCount on a real row is a genuine read error
                                ' and is rethrown to the outer handler; past the last column, or
                                ' when no row is current, it only ends the inner loop.
                                If RowRead And Fields_Count < rdr1.FieldCount Then Throw
                                ' Failing at column 0 means there is no current row, which is what
                                ' stops the outer row loop.
                                If Fields_Count = 0 Then ERROr_exit = -1
                                EndLoop = -1
                            Finally
                                ' The Finally also runs after the catch, so this check keeps the
                                ' failing column from adding an empty value and a tab.
                                If EndLoop = 0 Then
                                    ' Values holding the marker "··[ENTER]··" are turned back into
                                    ' real line breaks before being written.
                                    dummyvalue = Replace(dummyvalue, "··[ENTER]··", vbCrLf)
                                    Rec_Structure = Rec_Structure & dummyvalue & vbTab
                                End If
                            End Try
                            Fields_Count = Fields_Count + 1
                            If EndLoop = -1 Then
                                Exit Do
                            End If
                        Loop
                        'Elimino el último tabulador.
                        If Right(Rec_Structure, 1) = Chr(9) Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                        ' This CRLF is also appended on the end-of-rows pass, giving the text one
                        ' trailing empty line.
                        Rec_Structure = Rec_Structure & vbCrLf
                    Catch xError2 As Exception
                        ' Any unexpected failure while handling a row stops the whole row loop and is
                        ' reported as the query's error.
                        ERROr_exit = -1
                        ' Rethrowing skips the Read below and reaches the handler that sets
                        ' WarningError, so nothing is saved.
                        Throw
                    Finally
                        If ERROr_exit = 0 Then
                        End If
                    End Try

                    RowRead = rdr1.Read()
                Loop Until ERROr_exit <> 0
                rdr1.Close()
                SqlCommanddb.Dispose()
            Catch xError As Exception
                WarningError = True
                WarningErrorMessage = xError.Message.ToString()
                AsignaValor("T", "WarningError")
                If ReplaceSpecialChars = -1 Then
                    AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
                Else
                    AsignaValor(WarningErrorMessage, "WarningErrorMessage")
                End If
            End Try

            ' Closed on every path that got past a successful open, whether or not the query
            ' failed.
            SqlConnectiondb.Close()
            ' After any successful reader, the end-of-rows pass leaves at least a line break here.
            ' No file is written when the open, the query or a row failed.
            If Rec_Structure <> "" And Not WarningError Then
                SavetoDisk(FullPathFileName, Rec_Structure)

            End If
        End If
        ' Reset on every path, including an open failure, because the index lives in shared module
        ' state.
        DB_Connection_Selected = 0

    End Sub
    ''' <summary>
    ''' Stores each value under XbuilderVarName.Column[n] with n counting rows from 1, then
    ''' per-column metadata under XbuilderVarName.FIELDS.*[n], plus Fieldcount and Recordcount;
    ''' Rec_Structure is left holding a brace text listing the column names.
    ''' </summary>
    Public Sub RetrieveSql_Detailed(ByVal DbConnectionString As String, ByVal QuerytoRetrieve As String, ByVal XbuilderVarName As String, Optional ByVal ReplaceSpecialChars As Integer = -1)
        ' The original arguments are kept because the query and connection string are rewritten
        ' below; the ODBC branch receives the untouched ones and parses the prefix itself, which
        ' would fail if it got the already stripped query.
        Dim sDBConnectionString = DbConnectionString
        Dim sQuerytoRetrieve = QuerytoRetrieve
        Dim sXbuilderVarName = XbuilderVarName
        Dim sReplaceSpecialChars = ReplaceSpecialChars

        'Extraemos caracteres no deseados
        QuerytoRetrieve = Replace(QuerytoRetrieve, Chr(34), "")

        DbConnectionString = "WEBSITEDB"
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        DB_Connection_Selected = 0
        Dim dummy = Left(QuerytoRetrieve, 3)
        If (Right(dummy, 1) = ":" Or Right(dummy, 1) = "^") And (Left(dummy, 2) >= "00" And Left(dummy, 2) <= "99") Then
            DB_Connection_Selected = CInt(Val(Left(dummy, 2)))
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else
            DB_Connection_Selected = 0
            If Right(dummy, 1) = ":" Or Right(dummy, 1) = "^" Then
                QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
            End If
        End If
        If DbConnectionString.ToUpper.Trim = "WEBSITEDB" Then
            DbConnectionString = DB_Connection_Server(DB_Connection_Selected)
        End If

        ' A resolved string starting with DSN=, in any case, is not opened through SqlClient; the
        ' whole job is handed to RetrieveODBC_Detailed and this method returns.
        If Left(DbConnectionString, 4).ToUpper = "DSN=" Then
            RetrieveODBC_Detailed(sDBConnectionString, sQuerytoRetrieve, sXbuilderVarName, sReplaceSpecialChars)
            Exit Sub
        End If

        Dim SqlCommanddb As SqlClient.SqlCommand
        Dim SqlConnectiondb As SqlClient.SqlConnection



        Dim IntColumn As Integer
        IntColumn = 0

        ' Rec_Structure starts a brace text named after the value of Q_R_VAR plus _DB_REC; the
        ' schema loop appends one entry per column and then closes it with " }".
        Rec_Structure = ValorVariable("Q_R_VAR") & "_DB_REC = {FIELDCOUNT = 0, RECORDCOUNT = 0, FIELDS = {NAME = {}, FIELDTYPE = {}, PROVIDERTYPE = {}, SIZE = {}, NUMERICPRECISION = {}, NUMERICSCALE = {}}, "

        SqlConnectiondb = New SqlClient.SqlConnection

        Try
            AsignaValor(Left(DbConnectionString, 5) & "***", "ConnectionString")
            SqlConnectiondb.ConnectionString = DbConnectionString
            AsignaValor("SQL", "ConnectionType")
            SqlConnectiondb.Open()

        Catch xError As Exception
            WarningError = True
            WarningErrorMessage = xError.Message.ToString()
            AsignaValor("T", "WarningError")
            If ReplaceSpecialChars = -1 Then
                AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
            Else
                AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End If
        End Try

        If Not WarningError Then
            Dim TotalRecords As Long, RecCount As Long
            Dim ColumnName As String
            Dim dummyvalue As String
            Dim ERROr_exit As Integer
            TotalRecords = 0

            SqlCommanddb = New SqlClient.SqlCommand(QuerytoRetrieve, SqlConnectiondb)

            Try
                Dim rdr1 As SqlClient.SqlDataReader = SqlCommanddb.ExecuteReader()
                ' Reading the first row before the loop lets each pass handle the current row and
                ' then advance, and lets the catch below tell a failing real row from the end of
                ' the data.
                Dim RowRead As Boolean = rdr1.Read()
                dummyvalue = ""
                ColumnName = ""
                ERROr_exit = 0
                Do
                    ' RecCount starts at 0 and rises at the start of every pass, including the
                    ' final end-of-rows pass, while only passes that finish with ERROr_exit 0 add
                    ' to TotalRecords. With two rows RecCount ends at 3 and Recordcount is 2.
                    RecCount = RecCount + 1
                    Try
                        IntColumn = 0
                        Dim EndLoop As Integer = 0
                        Do
                            dummyvalue = ""
                            ColumnName = ""
                            Try
                                ColumnName = rdr1.GetName(IntColumn).ToString()
                                dummyvalue = rdr1.GetValue(IntColumn).ToString()

                            Catch xError As Exception
                                ' Same stop rule as in the export: rethrown below FieldCount on a
                                ' real row, end of row past the last column, end of all rows at
                                ' column 0.
                                If RowRead And IntColumn < rdr1.FieldCount Then Throw
                                If IntColumn = 0 Then ERROr_exit = -1
                                EndLoop = -1
                            Finally
                                If EndLoop = 0 Then
                                    dummyvalue = Replace(dummyvalue, "··[ENTER]··", vbCrLf)
                                    ' With XbuilderVarName "Q", the second row's CUSTNAME value is
                                    ' stored as Q.CUSTNAME[2], using the column name as the reader
                                    ' returns it; double quotes in the value become two single
                                    ' quotes.
                                    AsignaValor(Replace(dummyvalue, Chr(34), "''"), XbuilderVarName & "." & ColumnName & "[" & RecCount.ToString.Trim & "]")
                                End If
                            End Try
                            IntColumn = IntColumn + 1
                            If EndLoop = -1 Then
                                Exit Do
                            End If
                        Loop
                    Catch xError2 As Exception
                        ERROr_exit = -1
                        ' The rethrow skips the metadata pass, so neither the FIELDS entries nor
                        ' Fieldcount are stored for this call.
                        Throw
                    Finally
                        If ERROr_exit = 0 Then
                            TotalRecords = TotalRecords + 1
                        End If
                    End Try

                    RowRead = rdr1.Read()
                Loop Until ERROr_exit <> 0

                'Obtenemos la estructura de los datos
                Dim schema As DataTable = rdr1.GetSchemaTable()
                IntColumn = 0

                'FOREACH para recorrer el conjunto de filas del datatable
                For Each r As DataRow In schema.Rows

                    IntColumn = IntColumn + 1
                    ' The brace text gets upper-cased column names, while the value keys above and
                    ' FIELDS.name keep the reader's casing.
                    Rec_Structure = Rec_Structure & r(schema.Columns("ColumnName")).ToString.ToUpper & " = {},"

                    'una vez obtenida la combinación columna-fila en un bucle FOR obtenemos el valor para enviar al array que contiene los valores (r.Item(i).ToString())
                    AsignaValor(r(schema.Columns("ColumnName")).ToString, XbuilderVarName & ".FIELDS.name[" & IntColumn.ToString.Trim & "]")
                    AsignaValor(r(schema.Columns("ColumnSize")).ToString, XbuilderVarName & ".FIELDS.size[" & IntColumn.ToString.Trim & "]")
                    ' SqlClient schema rows give the server's type name through DataTypeName; the
                    ' ODBC routine stores DataType instead.
                    AsignaValor(r(schema.Columns("DataTypeName")).ToString, XbuilderVarName & ".FIELDS.fieldtype[" & IntColumn.ToString.Trim & "]")
                    AsignaValor(r(schema.Columns("NumericPrecision")).ToString, XbuilderVarName & ".FIELDS.numericprecision[" & IntColumn.ToString.Trim & "]")
                    AsignaValor(r(schema.Columns("NumericScale")).ToString, XbuilderVarName & ".FIELDS.numericscale[" & IntColumn.ToString.Trim & "]")
                    AsignaValor(r(schema.Columns("ProviderType")).ToString, XbuilderVarName & ".FIELDS.providertype[" & IntColumn.ToString.Trim & "]")
                Next
                'Elimino la última coma.
                If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                Rec_Structure = Rec_Structure & " }"
                ' Fieldcount equals the number of schema rows, counted from 1 in IntColumn.
                AsignaValor(IntColumn.ToString, XbuilderVarName & ".Fieldcount")
                rdr1.Close()
                SqlCommanddb.Dispose()
            Catch xError As Exception
                WarningError = True
                WarningErrorMessage = xError.Message.ToString()
                AsignaValor("T", "WarningError")
                If ReplaceSpecialChars = -1 Then
                    AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
                Else
                    AsignaValor(WarningErrorMessage, "WarningErrorMessage")
                End If
            End Try

            ' When the failure came while IntColumn was still 0, for example in ExecuteReader, the
            ' brace text was never closed, so it is closed here.
            If IntColumn = 0 Then
                'Elimino la última coma.
                If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                Rec_Structure = Rec_Structure & " }"
            End If
            SqlConnectiondb.Close()
            ' Recordcount is stored even after a query error and then holds the rows completed
            ' before it; an open failure stores neither count.
            AsignaValor(TotalRecords.ToString, XbuilderVarName & ".Recordcount")

        End If
        DB_Connection_Selected = 0

    End Sub

    ''' <summary>
    ''' ODBC counterpart of RetrieveSql_Detailed with the same stored names and counting rules; when
    ''' reached from there it receives the caller's original arguments and repeats the prefix
    ''' parsing and connection lookup on its own.
    ''' </summary>
    Public Sub RetrieveODBC_Detailed(ByVal DbConnectionString As String, ByVal QuerytoRetrieve As String, ByVal XbuilderVarName As String, Optional ByVal ReplaceSpecialChars As Integer = -1)
        Dim SqlCommanddb As Odbc.OdbcCommand



        'Extraemos caracteres no deseados
        QuerytoRetrieve = Replace(QuerytoRetrieve, Chr(34), "")

        ' As in the other routines the passed connection string is replaced, so the DSN= string
        ' that led here is looked up again from DB_Connection_Server.
        DbConnectionString = "WEBSITEDB"
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        DB_Connection_Selected = 0
        Dim dummy = Left(QuerytoRetrieve, 3)
        If (Right(dummy, 1) = ":" Or Right(dummy, 1) = "^") And (Left(dummy, 2) >= "00" And Left(dummy, 2) <= "99") Then
            DB_Connection_Selected = CInt(Val(Left(dummy, 2)))
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else
            DB_Connection_Selected = 0
            If Right(dummy, 1) = ":" Or Right(dummy, 1) = "^" Then
                QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
            End If
        End If
        If DbConnectionString.ToUpper.Trim = "WEBSITEDB" Then
            DbConnectionString = DB_Connection_Server(DB_Connection_Selected)
        End If

        Rec_Structure = ValorVariable("Q_R_VAR") & "_DB_REC = {FIELDCOUNT = 0, RECORDCOUNT = 0, FIELDS = {NAME = {}, FIELDTYPE = {}, PROVIDERTYPE = {}, SIZE = {}, NUMERICPRECISION = {}, NUMERICSCALE = {}}, "

        Dim IntColumn As Integer
        Dim SqlConnectiondb As New Odbc.OdbcConnection

        Try
            AsignaValor(Left(DbConnectionString, 5) & "***", "ConnectionString")
            SqlConnectiondb.ConnectionString = DbConnectionString
            AsignaValor("ODBC", "ConnectionType")
            SqlConnectiondb.Open()
        Catch XError As Exception
            WarningError = True
            WarningErrorMessage = XError.Message.ToString()
            AsignaValor("T", "WarningError")
            If ReplaceSpecialChars = -1 Then
                AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
            Else
                AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End If
        End Try

        If Not WarningError Then
            Dim TotalRecords As Long, RecCount As Long
            Dim ColumnName As String
            Dim dummyvalue As String
            Dim ERROr_exit As Integer
            TotalRecords = 0

            SqlCommanddb = New Odbc.OdbcCommand(QuerytoRetrieve, SqlConnectiondb)

            Try
                Dim rdr1 As Odbc.OdbcDataReader = SqlCommanddb.ExecuteReader()
                Dim RowRead As Boolean = rdr1.Read()
                dummyvalue = ""
                ColumnName = ""
                ERROr_exit = 0

                Do
                    ' RecCount also counts the end-of-rows pass, so it ends one above Recordcount;
                    ' only TotalRecords is reported.
                    RecCount = RecCount + 1
                    Try
                        IntColumn = 0
                        Dim EndLoop As Integer = 0
                        Do
                            dummyvalue = ""
                            ColumnName = ""
                            Try
                                ColumnName = rdr1.GetName(IntColumn).ToString()
                                dummyvalue = rdr1.GetValue(IntColumn).ToString()

                            Catch xError As Exception
                                ' A failure below FieldCount on a real row propagates and ends the
                                ' whole query as an error.
                                If RowRead And IntColumn < rdr1.FieldCount Then Throw
                                If IntColumn = 0 Then ERROr_exit = -1
                                EndLoop = -1
                            Finally
                                If EndLoop = 0 Then
                                    dummyvalue = Replace(dummyvalue, "··[ENTER]··", vbCrLf)
                                    ' Keys follow the pattern XbuilderVarName.Column[row], with
                                    ' rows counted from 1.
                                    AsignaValor(Replace(dummyvalue, Chr(34), "''"), XbuilderVarName & "." & ColumnName & "[" & RecCount.ToString.Trim & "]")
                                End If
                            End Try
                            IntColumn = IntColumn + 1
                            If EndLoop = -1 Then
                                Exit Do
                            End If
                        Loop
                    Catch xError2 As Exception
                        ERROr_exit = -1
                        ' The rethrow skips the metadata pass, so FIELDS entries and Fieldcount
                        ' are not stored.
                        Throw
                    Finally
                        If ERROr_exit = 0 Then
                            TotalRecords = TotalRecords + 1
                        End If
                    End Try

                    RowRead = rdr1.Read()
                Loop Until ERROr_exit <> 0

                'Obtenemos la estructura de los datos
                Dim schema As DataTable = rdr1.GetSchemaTable()
                IntColumn = 0

                'FOREACH para recorrer el conjunto de filas del datatable
                For Each r As DataRow In schema.Rows

                    IntColumn = IntColumn + 1
                    Rec_Structure = Rec_Structure & r(schema.Columns("ColumnName")).ToString.ToUpper & " = {},"

                    'una vez obtenida la combinación columna-fila en un bucle FOR obtenemos el valor para enviar al array que contiene los valores (r.Item(i).ToString())
                    AsignaValor(r(schema.Columns("ColumnName")).ToString, XbuilderVarName & ".FIELDS.name[" & IntColumn.ToString.Trim & "]")
                    AsignaValor(r(schema.Columns("ColumnSize")).ToString, XbuilderVarName & ".FIELDS.size[" & IntColumn.ToString.Trim & "]")
                    ' ODBC schema rows hold a .NET type in DataType, so ToString stores its full
                    ' type name such as System.Int32.
                    AsignaValor(r(schema.Columns("DataType")).ToString, XbuilderVarName & ".FIELDS.fieldtype[" & IntColumn.ToString.Trim & "]")
                    AsignaValor(r(schema.Columns("NumericPrecision")).ToString, XbuilderVarName & ".FIELDS.numericprecision[" & IntColumn.ToString.Trim & "]")
                    AsignaValor(r(schema.Columns("NumericScale")).ToString, XbuilderVarName & ".FIELDS.numericscale[" & IntColumn.ToString.Trim & "]")
                    AsignaValor(r(schema.Columns("ProviderType")).ToString, XbuilderVarName & ".FIELDS.providertype[" & IntColumn.ToString.Trim & "]")
                Next
                'Elimino la última coma.
                If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                Rec_Structure = Rec_Structure & " }"
                ' Fieldcount equals the number of schema rows.
                AsignaValor(IntColumn.ToString, XbuilderVarName & ".Fieldcount")
                rdr1.Close()
                SqlCommanddb.Dispose()
            Catch xError As Exception
                WarningError = True
                WarningErrorMessage = xError.Message.ToString()
                AsignaValor("T", "WarningError")
                If ReplaceSpecialChars = -1 Then
                    AsignaValor(Replace_Special_Chars(WarningErrorMessage), "WarningErrorMessage")
                Else
                    AsignaValor(WarningErrorMessage, "WarningErrorMessage")
                End If
            End Try

            ' Closes the brace text when the failure came while IntColumn was still 0, for example
            ' in ExecuteReader.
            If IntColumn = 0 Then
                'Elimino la última coma.
                If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                Rec_Structure = Rec_Structure & " }"
            End If
            SqlConnectiondb.Close()
            ' Stored after a query error too, holding the rows completed before it.
            AsignaValor(TotalRecords.ToString, XbuilderVarName & ".Recordcount")
        End If
        ' Cleared on every exit so the shared index does not carry over into the next call.
        DB_Connection_Selected = 0


    End Sub


#End Region


End Module
