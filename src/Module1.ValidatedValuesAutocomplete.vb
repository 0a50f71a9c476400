Imports System.Data.SqlClient
Imports System.Data.Odbc

Partial Module Module1

    ''' <summary>
    ''' Builds a comma-separated list of double-quoted entries for an autocomplete control and hands
    ''' it to ctSend as one line. The source can be a table name, a SELECT statement or a bracketed
    ''' literal list. A trailing "-" on a table name drops the id column, an "NN:" or "NN^" prefix
    ''' picks connection NN, and connection strings starting with "DSN=" are handed to the ODBC
    ''' routine.
    ''' </summary>
    Sub Populate_ValidatedValues_Autocomplete(ByVal TableName As String, ByVal CurrentValue As String)

        ' Untouched copies of the arguments. The ODBC routine gets these because TableName is
        ' rewritten below, before the DSN check.
        Dim _TableName As String = TableName
        Dim _CurrentValue As String = CurrentValue


        Dim in_Value As String = ""
        Dim in_Description As String = ""


        ' A value written as bracketed items becomes a literal query. For "[Red] [Blue]", the
        ' spaces around brackets are squeezed to give "[Red][Blue]" and quotes are doubled. Then
        ' "][", "]" and "[" are replaced in that order, giving "select 'Red' as n union all select
        ' 'Blue' as n order by n". Replacing "][" first keeps the joins between items from being
        ' turned into query ends.
        in_Value = TableName
        in_Value = Replace(in_Value, vbCr, "")
        in_Value = Replace(in_Value, vbLf, "")
        in_Value = Trim(in_Value)
        If Left(in_Value, 1) = "[" And Right(in_Value, 1) = "]" Then
            ' Repeats until no space sits before "[" or after "]", so runs of several spaces
            ' collapse as well.
            Do
                in_Value = Replace(in_Value, " [", "[")
                in_Value = Replace(in_Value, "] ", "]")
            Loop Until Not (InStr(in_Value, " [") <> 0 Or InStr(in_Value, "] ") <> 0)

            ' Doubling single quotes keeps an item such as O'Neil inside its quoted literal.
            in_Value = Replace(in_Value, "'", "''")
            in_Value = Replace(in_Value, "][", "' as n union all select '")
            in_Value = Replace(in_Value, "]", "' as n order by n")
            in_Value = Replace(in_Value, "[", "select '")
            TableName = in_Value
        End If




        Dim temp_action As String
        temp_action = ""

        ' DB_Connection_Selected is shared module state read by the connection lookups; it is set
        ' here and put back to 0 at the end.
        DB_Connection_Selected = MAIN_Db_Connection_Selected


        ' An "NN:" or "NN^" prefix chooses connection NN. For "02:Customers", _ext is "02:", its
        ' first two characters compare as text between "00" and "99", Val gives 2, and TableName
        ' becomes "Customers".
        Dim _ext As String = Left(TableName, 3)
        If ((Right(_ext, 1) = ":" Or Right(_ext, 1) = "^") And (Left(_ext, 2) >= "00" And Left(_ext, 2) <= "99")) Then
            DB_Connection_Selected = Val(Left(_ext, 2))
            TableName = Right(TableName, Len(TableName) - 3)
        Else
            DB_Connection_Selected = MAIN_Db_Connection_Selected
            ' A third character of ":" or "^" without a two-digit number still removes three
            ' characters, but the main connection is kept.
            If Right(_ext, 1) = ":" Or Right(_ext, 1) = "^" Then TableName = Right(TableName, Len(TableName) - 3)
        End If


        ' Connection strings starting with "DSN=" (in any case) go to the ODBC version with the
        ' original arguments, and that version repeats the prefix and bracket handling itself.
        ' This routine then returns without opening a SqlConnection.
        If Left(DB_Connection_Server(DB_Connection_Selected), 4).ToUpper = "DSN=" Then
            call PopulateODBC_ValidatedValues_Autocomplete(_TableName, _CurrentValue)
            return
        End If


        Dim cnDatabaseTable As New SqlConnection()
        cnDatabaseTable.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
        cnDatabaseTable.Open()

        Dim _End As Integer = 0
        Dim FirstColumnName As String = ""
        Dim cmdDbTable_SearchRows As String = ""

        ' Both flags use -1 for true and 0 for false. AddIDField marks a query built here from a
        ' bare table name; false_noIDfield marks a name that ended in "-".
        Dim AddIDField As Integer = 0
        Dim false_noIDfield As Integer = 0

        If Right(TableName, 1) = "-" Then
            false_noIDfield = -1
            TableName = Left(TableName, Len(TableName) - 1)
        End If

        Try
            ' Text that does not start with SELECT, in any case, is treated as a table name and
            ' wrapped as "Select id,* from T", or as "Select * from T" when the id column is
            ' dropped. Anything else runs as written.
            If Left(TableName, 6).ToUpper <> "SELECT" Then


                If false_noIDfield <> 0 Then
                    cmdDbTable_SearchRows = "Select * from " & TableName
                Else
                    cmdDbTable_SearchRows = "Select id,* from " & TableName
                End If


                AddIDField = -1
            Else
                cmdDbTable_SearchRows = TableName
            End If
            ' This first run only reads the result's column schema; no rows are fetched from it.
            Dim cmdDbTable_GetFirstRowName As New SqlCommand(cmdDbTable_SearchRows, cnDatabaseTable)
            Dim dtrDatabaseTable_GetFirstRowName As SqlDataReader
            dtrDatabaseTable_GetFirstRowName = cmdDbTable_GetFirstRowName.ExecuteReader()

            Dim schemaTable As DataTable = dtrDatabaseTable_GetFirstRowName.GetSchemaTable()
            Dim _TEMP_ROW As Integer = 0
            ' Keeps the name of the 4th result column, or the 3rd when the id column is dropped,
            ' and clears it when the result has fewer columns. For "Select id,* from T" on a table
            ' with id, code and descr, the schema rows are id, id, code, descr, so descr is kept.
            ' With only id and code, the loop ends at row 3 and the name is cleared.
            For Each row As DataRow In schemaTable.Rows
                _TEMP_ROW = _TEMP_ROW + 1
                FirstColumnName = row.Item(schemaTable.Columns("ColumnName")).ToString
                If false_noIDfield <> 0 Then
                    If _TEMP_ROW = 3 Then Exit For
                Else
                    If _TEMP_ROW = 4 Then Exit For
                End If
            Next
            If false_noIDfield <> 0 Then
                If _TEMP_ROW <= 2 Then FirstColumnName = ""
            Else
                If _TEMP_ROW <= 3 Then FirstColumnName = ""
            End If

            cmdDbTable_GetFirstRowName.Dispose()
        Catch
            ' Any failure in building or probing the query leaves the name empty, which routes the
            ' work to the single-column branch below.
            FirstColumnName = ""
        End Try
        ' Closing the connection also closes the probe's reader, which is never closed on its own.
        ' Reopening gives the next ExecuteReader a connection with no open reader.
        cnDatabaseTable.Close()
        cnDatabaseTable.Open()


        ' For a built query, the "*" becomes the chosen column and the rows are sorted by it.
        ' "Select id,* from T" with descr chosen becomes "Select id,descr from T order by descr",
        ' so column 0 is the value and column 1 the description.
        If AddIDField <> 0 And FirstColumnName <> "" Then


            cmdDbTable_SearchRows = Replace(cmdDbTable_SearchRows, "*", FirstColumnName) & " order by " & FirstColumnName
        End If

        ' With the id column dropped, only the chosen column is listed, through the single-column
        ' branch. For "Colors-" with columns a, b and c, the query is now "Select c from Colors
        ' order by c".
        If false_noIDfield <> 0 Then
            FirstColumnName = ""
            cmdDbTable_SearchRows = Replace(cmdDbTable_SearchRows, "Select id,", "Select ")
        End If


        ' Every list starts with a literal "Select ..." entry. Each entry is closed by a comma,
        ' and the comma after the last one is trimmed at the end.
        temp_action = temp_action & """Select ...""," 'Temp_FREE 24/05/2019


        If FirstColumnName <> "" Then

            _End = 0
            Dim cmd_cmd_expression1 As New SqlCommand(cmdDbTable_SearchRows, cnDatabaseTable)

            Dim dtr_cmd_expression1 As SqlDataReader
            dtr_cmd_expression1 = cmd_cmd_expression1.ExecuteReader()
            ' Read's result is not tested. Once the rows run out, indexing the reader throws and
            ' the Catch ends the loop, so rows are read until that exception.
            Do
                Try
                    dtr_cmd_expression1.Read()
                    in_Value = dtr_cmd_expression1(0).ToString
                    in_Description = dtr_cmd_expression1(1).ToString


                    ' Stored line-break markers, written plainly or with the middle dot as the
                    ' HTML entity &#183;, are turned back into CRLF.
                    in_Value = Replace(in_Value, "··[ENTER]··", vbCrLf)
                    in_Value = Replace(in_Value, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)

                    in_Description = Replace(in_Description, "··[ENTER]··", vbCrLf)
                    in_Description = Replace(in_Description, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)

                    ' Each entry has the form "description...|...value". Double quotes inside
                    ' either part become backticks so they cannot end the quoted entry. An id of 5
                    ' with the description Big "A" gives "Big `A`...|...5",.
                    temp_action = temp_action & """" & Replace(in_Description, """", "`") & "..." & "|" & "..." & Replace(in_Value, """", "`") & """," 'Temp_FREE 24/05/2019


                Catch ex As Exception
                    _End = -1
                End Try
            Loop Until _End = -1
            dtr_cmd_expression1.Close()

            cmd_cmd_expression1.Dispose()


        Else

            _End = 0
            ' Counts rows up to two to tell whether the query returned exactly one row. The count
            ' rises after every Read and drops back by one when indexing throws. One row gives 1
            ' (a good read, then a failed second read), no rows give 0, and two rows stop the loop
            ' at 2 without an exception.
            Dim SearchIndex_DistinctValue As Integer = 0
            Dim cmd_cmd_expression1 As New SqlCommand(cmdDbTable_SearchRows, cnDatabaseTable)

            Dim dtr_cmd_expression1 As SqlDataReader
            dtr_cmd_expression1 = cmd_cmd_expression1.ExecuteReader()
            in_Value = ""
            Do
                Try
                    dtr_cmd_expression1.Read()
                    SearchIndex_DistinctValue = SearchIndex_DistinctValue + 1
                    in_Value = dtr_cmd_expression1(0).ToString
                Catch ex As Exception
                    SearchIndex_DistinctValue = SearchIndex_DistinctValue - 1
                    _End = -1
                End Try
            Loop Until _End = -1 Or SearchIndex_DistinctValue >= 2
            dtr_cmd_expression1.Close()
            cmd_cmd_expression1.Dispose()

            ' A single non-empty row is treated as the real query text. A bracketed list is
            ' converted as at the top, and anything else runs as it stands. With zero rows or
            ' several rows, the original query is run again.
            If in_Value <> "" And SearchIndex_DistinctValue = 1 Then

                in_Value = Replace(in_Value, vbCr, "") 'Temp_FREE 24/05/2019
                in_Value = Replace(in_Value, vbLf, "")
                in_Value = Trim(in_Value)
                If Left(in_Value, 1) = "[" And Right(in_Value, 1) = "]" Then
                    Do
                        in_Value = Replace(in_Value, " [", "[")
                        in_Value = Replace(in_Value, "] ", "]")
                    Loop Until Not (InStr(in_Value, " [") <> 0 Or InStr(in_Value, "] ") <> 0)

                    in_Value = Replace(in_Value, "'", "''")
                    in_Value = Replace(in_Value, "][", "' as n union all select '")
                    in_Value = Replace(in_Value, "]", "' as n order by n")
                    in_Value = Replace(in_Value, "[", "select '")
                End If

                cmdDbTable_SearchRows = in_Value
            End If



            _End = 0
            ' Runs the final query and adds the first column of each row as its own quoted entry,
            ' with the same marker and quote handling as the two-column branch.
            Dim cmd_cmd_expression1_2 As New SqlCommand(cmdDbTable_SearchRows, cnDatabaseTable)

            Dim dtr_cmd_expression1_2 As SqlDataReader
            dtr_cmd_expression1_2 = cmd_cmd_expression1_2.ExecuteReader()

            Do
                Try
                    dtr_cmd_expression1_2.Read()
                    in_Value = dtr_cmd_expression1_2(0).ToString


                    in_Value = Replace(in_Value, "··[ENTER]··", vbCrLf)
                    in_Value = Replace(in_Value, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)


                    temp_action = temp_action & """" & Replace(in_Value, """", "`") & """," 'Temp_FREE 24/05/2019


                Catch ex As Exception
                    _End = -1
                End Try
            Loop Until _End = -1
            dtr_cmd_expression1_2.Close()


            cmd_cmd_expression1_2.Dispose()

        End If


        cnDatabaseTable.Close()

        ' Drops the comma after the last entry. The list is never empty here because of the
        ' leading "Select ..." entry.
        If Right(temp_action, 1) = "," Then temp_action = Left(temp_action, Len(temp_action) - 1)

        ' ctSend appends the list and a line break to the shared output buffer, or writes it to
        ' the console in debug mode.
        ctSend(temp_action)

        ' Resets the shared selection so later callers start from 0 rather than from this
        ' connection.
        DB_Connection_Selected = 0

    End Sub


    ''' <summary>
    ''' ODBC counterpart for connection strings starting with "DSN=". It receives the caller's
    ''' original arguments and builds the same list, except that no leading "Select ..." entry is
    ''' added.
    ''' </summary>
    Sub PopulateODBC_ValidatedValues_Autocomplete(ByVal TableName As String, ByVal CurrentValue As String)

        Dim temp_action As String
        ' Starts empty, so a query with no rows sends an empty line.
        temp_action = ""

        Dim cnDatabaseTable As New OdbcConnection

        Dim in_Value As String = ""
        Dim in_Description As String = ""


        DB_Connection_Selected = MAIN_Db_Connection_Selected


        ' Here the connection prefix is removed before the bracketed list is converted.
        ' "02:[a][b]" therefore uses connection 2 and becomes "select 'a' as n union all select
        ' 'b' as n order by n".
        Dim _ext As String = Left(TableName, 3)
        If ((Right(_ext, 1) = ":" Or Right(_ext, 1) = "^") And (Left(_ext, 2) >= "00" And Left(_ext, 2) <= "99")) Then
            DB_Connection_Selected = Val(Left(_ext, 2))
            TableName = Right(TableName, Len(TableName) - 3)
        Else
            DB_Connection_Selected = MAIN_Db_Connection_Selected
            If Right(_ext, 1) = ":" Or Right(_ext, 1) = "^" Then TableName = Right(TableName, Len(TableName) - 3)
        End If


        in_Value = TableName
        in_Value = Replace(in_Value, vbCr, "")
        in_Value = Replace(in_Value, vbLf, "")
        in_Value = Trim(in_Value)
        If Left(in_Value, 1) = "[" And Right(in_Value, 1) = "]" Then
            Do
                in_Value = Replace(in_Value, " [", "[")
                in_Value = Replace(in_Value, "] ", "]")
            Loop Until Not (InStr(in_Value, " [") <> 0 Or InStr(in_Value, "] ") <> 0)

            in_Value = Replace(in_Value, "'", "''")
            in_Value = Replace(in_Value, "][", "' as n union all select '")
            in_Value = Replace(in_Value, "]", "' as n order by n")
            in_Value = Replace(in_Value, "[", "select '")
            TableName = in_Value
        End If

        cnDatabaseTable.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
        cnDatabaseTable.Open()

        Dim _End As Integer = 0
        Dim FirstColumnName As String = ""
        Dim cmdDbTable_SearchRows As String = ""

        Dim AddIDField As Integer = 0
        Dim false_noIDfield As Integer = 0

        If Right(TableName, 1) = "-" Then
            false_noIDfield = -1
            TableName = Left(TableName, Len(TableName) - 1)
        End If

        Try
            If Left(TableName, 6).ToUpper <> "SELECT" Then


                If false_noIDfield <> 0 Then
                    cmdDbTable_SearchRows = "Select * from " & TableName
                Else
                    cmdDbTable_SearchRows = "Select id,* from " & TableName
                End If


                AddIDField = -1
            Else
                cmdDbTable_SearchRows = TableName
            End If
            Dim cmdDbTable_GetFirstRowName As New OdbcCommand(cmdDbTable_SearchRows, cnDatabaseTable)
            Dim dtrDatabaseTable_GetFirstRowName As OdbcDataReader
            dtrDatabaseTable_GetFirstRowName = cmdDbTable_GetFirstRowName.ExecuteReader()

            Dim schemaTable As DataTable = dtrDatabaseTable_GetFirstRowName.GetSchemaTable()
            Dim _TEMP_ROW As Integer = 0
            For Each row As DataRow In schemaTable.Rows
                _TEMP_ROW = _TEMP_ROW + 1
                FirstColumnName = row.Item(schemaTable.Columns("ColumnName")).ToString
                If false_noIDfield <> 0 Then
                    If _TEMP_ROW = 3 Then Exit For
                Else
                    If _TEMP_ROW = 4 Then Exit For
                End If
            Next
            If false_noIDfield <> 0 Then
                If _TEMP_ROW <= 2 Then FirstColumnName = ""
            Else
                If _TEMP_ROW <= 3 Then FirstColumnName = ""
            End If

            cmdDbTable_GetFirstRowName.Dispose()
        Catch
            FirstColumnName = ""
        End Try
        ' Closing and reopening ends the open probe reader, as in the SqlClient routine.
        cnDatabaseTable.Close()
        cnDatabaseTable.Open()


        If AddIDField <> 0 And FirstColumnName <> "" Then


            cmdDbTable_SearchRows = Replace(cmdDbTable_SearchRows, "*", FirstColumnName) & " order by " & FirstColumnName
        End If

        If false_noIDfield <> 0 Then
            FirstColumnName = ""
            cmdDbTable_SearchRows = Replace(cmdDbTable_SearchRows, "Select id,", "Select ")
        End If


        ' Same split into two-column and single-column branches as the SqlClient routine, chosen
        ' by whether a column name survived the probe.
        If FirstColumnName <> "" Then

            _End = 0
            Dim cmd_cmd_expression1 As New OdbcCommand(cmdDbTable_SearchRows, cnDatabaseTable)

            Dim dtr_cmd_expression1 As OdbcDataReader
            dtr_cmd_expression1 = cmd_cmd_expression1.ExecuteReader()
            Do
                Try
                    dtr_cmd_expression1.Read()
                    in_Value = dtr_cmd_expression1(0).ToString
                    in_Description = dtr_cmd_expression1(1).ToString


                    in_Value = Replace(in_Value, "··[ENTER]··", vbCrLf)
                    in_Value = Replace(in_Value, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)

                    in_Description = Replace(in_Description, "··[ENTER]··", vbCrLf)
                    in_Description = Replace(in_Description, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)

                    temp_action = temp_action & """" & Replace(in_Description, """", "`") & "..." & "|" & "..." & Replace(in_Value, """", "`") & """," 'Temp_FREE 24/05/2019


                Catch ex As Exception
                    _End = -1
                End Try
            Loop Until _End = -1
            dtr_cmd_expression1.Close()

            cmd_cmd_expression1.Dispose()


        Else

            _End = 0
            Dim SearchIndex_DistinctValue As Integer = 0
            Dim cmd_cmd_expression1 As New OdbcCommand(cmdDbTable_SearchRows, cnDatabaseTable)

            Dim dtr_cmd_expression1 As OdbcDataReader
            dtr_cmd_expression1 = cmd_cmd_expression1.ExecuteReader()
            in_Value = ""
            Do
                Try
                    dtr_cmd_expression1.Read()
                    SearchIndex_DistinctValue = SearchIndex_DistinctValue + 1
                    in_Value = dtr_cmd_expression1(0).ToString
                Catch ex As Exception
                    SearchIndex_DistinctValue = SearchIndex_DistinctValue - 1
                    _End = -1
                End Try
            Loop Until _End = -1 Or SearchIndex_DistinctValue >= 2
            dtr_cmd_expression1.Close()
            cmd_cmd_expression1.Dispose()

            ' Exactly one non-empty row means that row holds the query to run; the count is
            ' produced the same way as in the SqlClient routine.
            If in_Value <> "" And SearchIndex_DistinctValue = 1 Then

                in_Value = Replace(in_Value, vbCr, "")
                in_Value = Replace(in_Value, vbLf, "")
                in_Value = Trim(in_Value)
                If Left(in_Value, 1) = "[" And Right(in_Value, 1) = "]" Then
                    Do
                        in_Value = Replace(in_Value, " [", "[")
                        in_Value = Replace(in_Value, "] ", "]")
                    Loop Until Not (InStr(in_Value, " [") <> 0 Or InStr(in_Value, "] ") <> 0)

                    in_Value = Replace(in_Value, "'", "''")
                    in_Value = Replace(in_Value, "][", "' as n union all select '")
                    in_Value = Replace(in_Value, "]", "' as n order by n")
                    in_Value = Replace(in_Value, "[", "select '")
                End If

                cmdDbTable_SearchRows = in_Value
            End If


            _End = 0
            Dim cmd_cmd_expression1_2 As New OdbcCommand(cmdDbTable_SearchRows, cnDatabaseTable)

            Dim dtr_cmd_expression1_2 As OdbcDataReader
            dtr_cmd_expression1_2 = cmd_cmd_expression1_2.ExecuteReader()
            Do
                Try
                    dtr_cmd_expression1_2.Read()
                    in_Value = dtr_cmd_expression1_2(0).ToString


                    in_Value = Replace(in_Value, "··[ENTER]··", vbCrLf)
                    in_Value = Replace(in_Value, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)


                    temp_action = temp_action & """" & Replace(in_Value, """", "`") & """," 'Temp_FREE 24/05/2019


                Catch ex As Exception
                    _End = -1
                End Try
            Loop Until _End = -1
            dtr_cmd_expression1_2.Close()

            cmd_cmd_expression1_2.Dispose()

        End If


        cnDatabaseTable.Close()

        ' If nothing was added, temp_action is empty and is sent as it is.
        If Right(temp_action, 1) = "," Then temp_action = Left(temp_action, Len(temp_action) - 1)

        ctSend(temp_action)

        ' Puts the shared connection selection back to 0, as the SqlClient routine does after its
        ' own work.
        DB_Connection_Selected = 0
    End Sub

End Module
