Imports System.Data.SqlClient

Partial Module Module1

    Sub Populate_ValidatedValues(ByVal TableName As String, ByVal CurrentValue As String)

        ' Writes HTML option elements through ctSend. The options come from a table, a literal
        ' bracket list or a query, on the connection picked by an optional two-digit prefix.
        ' Connection strings starting with DSN= go to the ODBC routine. Otherwise a SqlClient
        ' connection is opened, a query is built and probed for column names, and one of two read
        ' loops writes the options.
        Dim TableNameOrigin As String = TableName
        Dim CurrentValueOrigin As String = CurrentValue

        Dim myId As String = ""
        Dim MyCampoLabel As String = ""

        '------------------------------------------------------------------------------------------------------------

        MyCampoLabel = TableName
        ' The ODBC routine is given the inputs as they arrived, because it repeats the prefix and
        ' bracket parsing on its own.
        MyCampoLabel = Replace(MyCampoLabel, vbCr, "")
        MyCampoLabel = Replace(MyCampoLabel, vbLf, "")
        MyCampoLabel = Trim(MyCampoLabel)
        ' A label written as a bracket list becomes a literal query. Example: "[a] [b]" loses the
        ' space between brackets to give "[a][b]", then becomes "select 'a' as n union all select
        ' 'b' as n order by n". Apostrophes are doubled first so items stay inside their literals.
        ' "][" is replaced before the lone brackets so inner boundaries are not taken as ends. The
        ' test runs before any server prefix is removed.
        If Left(MyCampoLabel, 1) = "[" And Right(MyCampoLabel, 1) = "]" Then
            Do
                MyCampoLabel = Replace(MyCampoLabel, " [", "[")
                MyCampoLabel = Replace(MyCampoLabel, "] ", "]")
            Loop Until InStr(MyCampoLabel, " [") = 0 And InStr(MyCampoLabel, "] ") = 0
            MyCampoLabel = Replace(MyCampoLabel, "'", "''")
            MyCampoLabel = Replace(MyCampoLabel, "][", "' as n union all select '")
            MyCampoLabel = Replace(MyCampoLabel, "]", "' as n order by n")
            MyCampoLabel = Replace(MyCampoLabel, "[", "select '")
            TableName = MyCampoLabel
        End If
        '------------------------------------------------------------------------------------------------------------
        DB_Connection_Selected = MAIN_Db_Connection_Selected
        ' Two characters followed by ":" or "^" pick the connection slot. Example: "03:Customers"
        ' selects slot 3 and leaves "Customers". The range test compares the two characters as
        ' strings, and Val turns them into the index.
        Dim MyToSelectServer As String = Left(TableName, 3)
        If (Right(MyToSelectServer, 1) = ":" Or Right(MyToSelectServer, 1) = "^") And Left(MyToSelectServer, 2) >= "00" And Left(MyToSelectServer, 2) <= "99" Then
            DB_Connection_Selected = CInt(Val(Left(MyToSelectServer, 2)))
            TableName = Right(TableName, Len(TableName) - 3)
        Else
            DB_Connection_Selected = MAIN_Db_Connection_Selected
            ' A ":" or "^" in third place without a qualifying prefix is still cut off, together
            ' with the two characters before it, and the main connection is kept.
            If Right(MyToSelectServer, 1) = ":" Or Right(MyToSelectServer, 1) = "^" Then
                TableName = Right(TableName, Len(TableName) - 3)
            End If
        End If
        '------------------------------------------------------------------------------------------------------------

        If Left(DB_Connection_Server(DB_Connection_Selected), 4).ToUpper = "DSN=" Then
            ' We are working with ODBC connection

            PopulateODBC_ValidatedValues(TableNameOrigin, CurrentValueOrigin)
        Else

            '------------------------------------------------------------------------------------------------------------


            ' We are (supposed) working with SQLSERVER
            Dim conn As New SqlConnection()
            conn.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
            conn.Open()

            Dim i As Integer = 0

            Dim MyOrderBy As String = ""
            Dim SQL As String = ""
            Dim AllowOrderBy As Integer = 0
            Dim NoIdColum As Integer = 0
            ' A trailing "-" marks a table read without an id column. The flag is stored as -1 so
            ' it tests as True in the If statements below.
            If Right(TableName, 1) = "-" Then
                NoIdColum = -1
                TableName = Left(TableName, Len(TableName) - 1)
            End If
            Try
                ' Plain table names are wrapped in a Select and flagged for ordering. Text that
                ' already starts with SELECT runs as given and never gets an order by.
                If Left(TableName, 6).ToUpper <> "SELECT" Then
                    If NoIdColum Then
                        SQL = "Select * from " & TableName
                    Else
                        SQL = "Select id,* from " & TableName
                    End If
                    AllowOrderBy = True
                Else
                    SQL = TableName
                End If
                Dim sqlCmd1 As New SqlCommand(SQL, conn)
                Dim reader1 = sqlCmd1.ExecuteReader()
                ' Only the result's schema is used here, to learn column names; no rows are read
                ' from this reader.
                Dim dt = reader1.GetSchemaTable()
                Dim ii As Integer = 0
                ' MyOrderBy ends on the name of column 4 of the result when id was prepended, or
                ' column 3 without it, because the loop exits there. Example: a three-column
                ' result with id leaves ii = 3, and the check below blanks MyOrderBy.
                For Each row As DataRow In dt.Rows
                    ii += 1
                    MyOrderBy = row(dt.Columns("ColumnName")).ToString
                    If NoIdColum Then
                        If ii = 3 Then
                            Exit For
                        End If
                    Else
                        If ii = 4 Then
                            Exit For
                        End If
                    End If
                Next
                If NoIdColum Then
                    If ii <= 2 Then
                        MyOrderBy = ""
                    End If
                Else
                    If ii <= 3 Then
                        MyOrderBy = ""
                    End If
                End If
                sqlCmd1.Dispose()
            Catch
                MyOrderBy = ""
            End Try
            ' The schema reader is never closed, so the connection is closed and reopened before
            ' the next command runs on it.
            conn.Close()
            conn.Open()
            ' Example: "Select id,* from T" whose fourth column is Name becomes "Select id,Name
            ' from T order by Name". That puts the value in column 0 and the label in column 1.
            ' AllowOrderBy holds -1 when set, so the And is nonzero only when both conditions
            ' hold.
            If AllowOrderBy And MyOrderBy <> "" Then
                SQL = Replace(SQL, "*", MyOrderBy) & " order by " & MyOrderBy
            End If
            ' Clearing MyOrderBy sends every no-id query to the single-column branch, where one
            ' column serves as the option text.
            If NoIdColum Then
                MyOrderBy = ""
                SQL = Replace(SQL, "Select id,", "Select ")
            End If


            If MyOrderBy <> "" Then
                i = 0
                Dim sqlCmd As New SqlCommand(SQL, conn)
                Dim reader = sqlCmd.ExecuteReader()

                Do
                    Try
                        ' The result of Read is not checked. After the last row, reading reader(0)
                        ' throws, and the Catch that sets i to -1 is what ends the loop. Any other
                        ' error while reading ends it too.
                        reader.Read()
                        myId = reader(0).ToString
                        MyCampoLabel = reader(1).ToString

                        ' Stored line break markers are turned back into CR LF before output. This
                        ' covers both the raw form and the form with the middle dots written as
                        ' &#183; entities.
                        myId = Replace(myId, "··[ENTER]··", vbCrLf)
                        myId = Replace(myId, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)
                        MyCampoLabel = Replace(MyCampoLabel, "··[ENTER]··", vbCrLf)
                        MyCampoLabel = Replace(MyCampoLabel, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)

                        ' The option is preselected when its value equals CurrentValue.
                        If CurrentValue = myId Then
                            ctSend("<option value=" & Chr(34) & HtmlValue(myId) & Chr(34) & " selected>" & HtmlValue(MyCampoLabel) & "</option>")
                        Else
                            ctSend("<option value=" & Chr(34) & HtmlValue(myId) & Chr(34) & ">" & HtmlValue(MyCampoLabel) & "</option>")
                        End If
                    Catch ex As Exception
                        i = -1
                    End Try
                Loop Until i = -1
                reader.Close()
                sqlCmd.Dispose()
            Else
                ' With no order column, the query is first read for at most two rows, to learn
                ' whether it returns exactly one value.
                i = 0
                Dim c As Integer = 0
                Dim sqlCmd As New SqlCommand(SQL, conn)
                Dim reader = sqlCmd.ExecuteReader()
                myId = ""
                Do
                    Try
                        reader.Read()
                        c += 1
                        myId = reader(0).ToString
                    Catch ex As Exception
                        ' c was already incremented before reader(0) threw on the missing row, so
                        ' it is taken back. c ends as the number of rows actually read, capped at
                        ' 2 by the exit below.
                        c -= 1
                        i = -1
                    End Try
                    If c >= 2 Then
                        Exit Do
                    End If
                Loop Until i = -1
                reader.Close()
                sqlCmd.Dispose()

                ' A single non-empty cell becomes the query to run in place of SQL, after the same
                ' bracket list conversion as the label. Example: one row holding "[Yes] [No]"
                ' yields "select 'Yes' as n union all select 'No' as n order by n". With zero
                ' rows, or two or more, SQL runs again unchanged.
                If myId <> "" And c = 1 Then
                    myId = Replace(myId, vbCr, "")
                    myId = Replace(myId, vbLf, "")
                    myId = Trim(myId)
                    If Left(myId, 1) = "[" And Right(myId, 1) = "]" Then
                        Do
                            myId = Replace(myId, " [", "[")
                            myId = Replace(myId, "] ", "]")
                        Loop Until InStr(myId, " [") = 0 And InStr(myId, "] ") = 0
                        myId = Replace(myId, "'", "''")
                        myId = Replace(myId, "][", "' as n union all select '")
                        myId = Replace(myId, "]", "' as n order by n")
                        myId = Replace(myId, "[", "select '")
                    End If
                    SQL = myId
                End If
                ' This loop ends the same way as the one above, on the exception thrown once the
                ' rows run out.
                i = 0
                Dim sqlcmd3 As New SqlCommand(SQL, conn)
                reader = sqlcmd3.ExecuteReader()
                Do
                    Try
                        reader.Read()
                        myId = reader(0).ToString

                        myId = Replace(myId, "··[ENTER]··", vbCrLf)
                        myId = Replace(myId, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)

                        ' A value holding the seven-character marker "...|..." is matched on the
                        ' text after the marker, while the whole text is still shown. Example:
                        ' "Red...|...R" has the marker at 4 and a length of 11, so Right takes 11
                        ' - 4 - 6 = 1 character, "R".
                        If InStr(myId, "...|...") Then
                            If CurrentValue = Right(myId, Len(myId) - InStr(myId, "...|...") - 6) Then
                                ctSend("<option selected>" & HtmlValue(myId) & "</option>")
                            Else
                                ctSend("<option>" & HtmlValue(myId) & "</option>")
                            End If
                        Else
                            If CurrentValue = myId Then
                                ctSend("<option selected>" & HtmlValue(myId) & "</option>")
                            Else
                                ctSend("<option>" & HtmlValue(myId) & "</option>")
                            End If
                        End If
                    Catch ex As Exception
                        i = -1
                    End Try
                Loop Until i = -1
                reader.Close()
                sqlcmd3.Dispose()
            End If
            conn.Close()

            ' The connection slot is set back to 0 once the list is written.
            DB_Connection_Selected = 0
        End If
    End Sub

    ''' <summary>
    ''' Same flow as Populate_ValidatedValues, over an OdbcConnection. Here the server prefix is
    ''' removed before the bracket list check, so a prefixed list such as "02:[a] [b]" still becomes
    ''' a select on slot 2.
    ''' </summary>
    Sub PopulateODBC_ValidatedValues(ByVal TableName As String, ByVal CurrentValue As String)

        Dim conn As New Odbc.OdbcConnection()
        Dim myId As String = ""
        Dim MyCampoLabel As String = ""

        '------------------------------------------------------------------------------------------------------------

        DB_Connection_Selected = MAIN_Db_Connection_Selected
        Dim MyToSelectServer As String = Left(TableName, 3)
        If (Right(MyToSelectServer, 1) = ":" Or Right(MyToSelectServer, 1) = "^") And Left(MyToSelectServer, 2) >= "00" And Left(MyToSelectServer, 2) <= "99" Then
            DB_Connection_Selected = CInt(Val(Left(MyToSelectServer, 2)))
            TableName = Right(TableName, Len(TableName) - 3)
        Else
            DB_Connection_Selected = MAIN_Db_Connection_Selected
            If Right(MyToSelectServer, 1) = ":" Or Right(MyToSelectServer, 1) = "^" Then
                TableName = Right(TableName, Len(TableName) - 3)
            End If
        End If
        '------------------------------------------------------------------------------------------------------------
        MyCampoLabel = TableName
        MyCampoLabel = Replace(MyCampoLabel, vbCr, "")
        MyCampoLabel = Replace(MyCampoLabel, vbLf, "")
        MyCampoLabel = Trim(MyCampoLabel)
        If Left(MyCampoLabel, 1) = "[" And Right(MyCampoLabel, 1) = "]" Then
            Do
                MyCampoLabel = Replace(MyCampoLabel, " [", "[")
                MyCampoLabel = Replace(MyCampoLabel, "] ", "]")
            Loop Until InStr(MyCampoLabel, " [") = 0 And InStr(MyCampoLabel, "] ") = 0
            MyCampoLabel = Replace(MyCampoLabel, "'", "''")
            MyCampoLabel = Replace(MyCampoLabel, "][", "' as n union all select '")
            MyCampoLabel = Replace(MyCampoLabel, "]", "' as n order by n")
            MyCampoLabel = Replace(MyCampoLabel, "[", "select '")
            TableName = MyCampoLabel
        End If
        '------------------------------------------------------------------------------------------------------------

        conn.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
        conn.Open()

        Dim i As Integer = 0
        Dim MyOrderBy As String = ""
        Dim SQL As String = ""
        Dim AllowOrderBy As Integer = 0
        Dim NoIdColum As Integer = 0
        If Right(TableName, 1) = "-" Then
            NoIdColum = -1
            TableName = Left(TableName, Len(TableName) - 1)
        End If
        ' The schema probe, the order by rewrite and both read loops follow the SqlClient version
        ' step for step.
        Try
            If Left(TableName, 6).ToUpper <> "SELECT" Then
                If NoIdColum Then
                    SQL = "Select * from " & TableName
                Else
                    SQL = "Select id,* from " & TableName
                End If
                AllowOrderBy = True
            Else
                SQL = TableName
            End If
            Dim sqlCmd1 As New Odbc.OdbcCommand(SQL, conn)
            Dim reader1 = sqlCmd1.ExecuteReader()
            Dim dt = reader1.GetSchemaTable()
            Dim ii As Integer = 0
            For Each row As DataRow In dt.Rows
                ii += 1
                MyOrderBy = row(dt.Columns("ColumnName")).ToString
                If NoIdColum Then
                    If ii = 3 Then
                        Exit For
                    End If
                Else
                    If ii = 4 Then
                        Exit For
                    End If
                End If
            Next
            If NoIdColum Then
                If ii <= 2 Then
                    MyOrderBy = ""
                End If
            Else
                If ii <= 3 Then
                    MyOrderBy = ""
                End If
            End If
            sqlCmd1.Dispose()
        Catch
            MyOrderBy = ""
        End Try
        ' As above, the open schema reader is left behind by closing and reopening the connection.
        conn.Close()
        conn.Open()
        If AllowOrderBy And MyOrderBy <> "" Then
            SQL = Replace(SQL, "*", MyOrderBy) & " order by " & MyOrderBy
        End If
        If NoIdColum Then
            MyOrderBy = ""
            SQL = Replace(SQL, "Select id,", "Select ")
        End If


        If MyOrderBy <> "" Then
            i = 0
            Dim sqlCmd As New Odbc.OdbcCommand(SQL, conn)
            Dim reader = sqlCmd.ExecuteReader()

            Do
                Try
                    ' The loop ends on the exception raised by reading a column after Read has
                    ' passed the last row.
                    reader.Read()
                    myId = reader(0).ToString
                    MyCampoLabel = reader(1).ToString

                    myId = Replace(myId, "··[ENTER]··", vbCrLf)
                    myId = Replace(myId, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)
                    MyCampoLabel = Replace(MyCampoLabel, "··[ENTER]··", vbCrLf)
                    MyCampoLabel = Replace(MyCampoLabel, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)

                    If CurrentValue = myId Then
                        ctSend("<option value=" & Chr(34) & HtmlValue(myId) & Chr(34) & " selected>" & HtmlValue(MyCampoLabel) & "</option>")
                    Else
                        ctSend("<option value=" & Chr(34) & HtmlValue(myId) & Chr(34) & ">" & HtmlValue(MyCampoLabel) & "</option>")
                    End If
                Catch ex As Exception
                    i = -1
                End Try
            Loop Until i = -1
            reader.Close()
            sqlCmd.Dispose()
        Else
            i = 0
            Dim c As Integer = 0
            Dim sqlCmd As New Odbc.OdbcCommand(SQL, conn)
            Dim reader = sqlCmd.ExecuteReader()
            myId = ""
            Do
                Try
                    ' Read's result is ignored here too. The exception from reading past the last
                    ' row ends the loop, and c is stepped back to the true row count.
                    reader.Read()
                    c += 1
                    myId = reader(0).ToString
                Catch ex As Exception
                    c -= 1
                    i = -1
                End Try
                If c >= 2 Then
                    Exit Do
                End If
            Loop Until i = -1
            reader.Close()
            sqlCmd.Dispose()

            ' Exactly one non-empty cell becomes the query to run, after the bracket list
            ' conversion.
            If myId <> "" And c = 1 Then
                myId = Replace(myId, vbCr, "")
                myId = Replace(myId, vbLf, "")
                myId = Trim(myId)
                If Left(myId, 1) = "[" And Right(myId, 1) = "]" Then
                    Do
                        myId = Replace(myId, " [", "[")
                        myId = Replace(myId, "] ", "]")
                    Loop Until InStr(myId, " [") = 0 And InStr(myId, "] ") = 0
                    myId = Replace(myId, "'", "''")
                    myId = Replace(myId, "][", "' as n union all select '")
                    myId = Replace(myId, "]", "' as n order by n")
                    myId = Replace(myId, "[", "select '")
                End If
                SQL = myId
            End If
            i = 0
            Dim sqlcmd3 As New Odbc.OdbcCommand(SQL, conn)
            reader = sqlcmd3.ExecuteReader()
            Do
                Try
                    reader.Read()
                    myId = reader(0).ToString

                    myId = Replace(myId, "··[ENTER]··", vbCrLf)
                    myId = Replace(myId, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)

                    ' Len - InStr - 6 skips the marker's seven characters, so CurrentValue is
                    ' compared only with the text after "...|...".
                    If InStr(myId, "...|...") Then
                        If CurrentValue = Right(myId, Len(myId) - InStr(myId, "...|...") - 6) Then
                            ctSend("<option selected>" & HtmlValue(myId) & "</option>")
                        Else
                            ctSend("<option>" & HtmlValue(myId) & "</option>")
                        End If
                    Else
                        If CurrentValue = myId Then
                            ctSend("<option selected>" & HtmlValue(myId) & "</option>")
                        Else
                            ctSend("<option>" & HtmlValue(myId) & "</option>")
                        End If
                    End If
                Catch ex As Exception
                    i = -1
                End Try
            Loop Until i = -1
            reader.Close()
            sqlcmd3.Dispose()
        End If
        conn.Close()

        ' The connection slot is reset to 0 here as well, once the list is written.
        DB_Connection_Selected = 0
    End Sub

End Module
