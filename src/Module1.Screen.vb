Option Explicit On
Imports System.Data.SqlClient
Partial Module Module1
    ''' <summary>
    ''' Builds a single-record edit form for one table and carries out the command in SetiCom before
    ''' drawing it. "1" is an exact search, "2" a substring search, "3" a new record, "4" asks to
    ''' confirm a delete and "4b" performs it, "5" saves the posted fields, and anything else shows
    ''' an empty form. The insert and update branches loop back with SetiCom "1b", so the saved row
    ''' is searched for again and shown. Once the queries are built, a count of more than one row
    ''' goes to DisplayList; otherwise the fields listed in __Screen_Row are rendered from the first
    ''' matching row.
    ''' </summary>
    Public Sub ScreenShow()
        Dim ScreenError As String = ""
        ' A fresh random code with its dashes removed names this render. It is the suffix of the
        ' form's name and id ("Seti_" plus the code), the prefix of the schema variables stored
        ' further down, and the name passed to ShowFormWithError. Because it changes on every
        ' call, schema data from an earlier render in the same run is never read back under the
        ' same names.
        Dim NewUpdate As String = Replace(RandomCod(), "-", "")
        ' SetiCom is the command code sent by the page's buttons; doSubmitSetiScreenShow in the
        ' emitted script writes the clicked action into it. NewRecord and Cmp_Id are read back
        ' from hidden inputs that this method writes when it shows a placeholder record for a new
        ' entry, so they are only "T" and a number on the request that follows such a form.
        Dim SetiCom As String = ValorVariable("SetiCom")
        Dim NewRecord As String = ValorVariable("NewRecord")
        Dim Cmp_id As String = ValorVariable("Cmp_Id")
        Dim I As Integer = 0
        ' The flag is set on every call, before the ODBC branch splits off, so it is present
        ' whichever path draws the screen.
        AsignaValor("T", "__Screen_Form")
        Dim TableNamePosition As Integer = 0
        Dim ScreenName As String
        ' Example: PageReq "Clients" with query "a=1" gives "/clients?a=1"; with no query string
        ' it gives "/clients". The page part is lower-cased, but the query text is kept exactly as
        ' received.
        If ValorVariable("CGI_QUERY_STRING") = "" Then
            ScreenName = "/" & LCase(ValorVariable("PageReq"))
        Else
            ScreenName = "/" & LCase(ValorVariable("PageReq")) & "?" & ValorVariable("CGI_QUERY_STRING")
        End If
        ' Collapses a doubled slash so that a PageReq already starting with "/" does not yield
        ' "//page". Replace acts on every occurrence, so any "//" inside the query text is also
        ' shortened to "/".
        ScreenName = Replace(ScreenName, "//", "/")
        ' The delete confirmation links append "&CSeti_CmptoSearch=..." to the page address.
        ' Cutting the name at that marker, with a case-insensitive search, keeps those search
        ' parameters out of the form action and out of the error form's name.
        TableNamePosition = InStr(1, ScreenName, "&CSeti_CmptoSearch=", CompareMethod.Text)
        If TableNamePosition <> 0 Then
            ScreenName = Left(ScreenName, TableNamePosition - 1)
        End If
        Dim TableName As String = ""
        ' The table key may start with a two-digit connection number followed by ":" or "^", and
        ' may end with ",field". Both parts are stripped before TableName is used in any query.
        TableName = ValorVariable("__Screen_TableName_Key")

        ' Both selectors start at 0 for each call, so a connection number parsed on an earlier
        ' call cannot leak into this one. The non-ODBC path sets them back to 0 at its end.
        MAIN_Db_Connection_Selected = 0
        DB_Connection_Selected = 0

        Dim DbConnection_Selec As String = Left(TableName, 3)
        ' A prefix counts as a connection number when its third character is ":" or "^" and its
        ' first two characters fall between "00" and "99" in text order. Example: "03:Orders"
        ' selects connection 3 and leaves TableName "Orders".
        If (Right(DbConnection_Selec, 1) = ":" Or Right(DbConnection_Selec, 1) = "^") And Left(DbConnection_Selec, 2) >= "00" And Left(DbConnection_Selec, 2) <= "99" Then
            DB_Connection_Selected = CInt(Val(Left(DbConnection_Selec, 2)))
            TableName = Right(TableName, Len(TableName) - 3)
        Else
            DB_Connection_Selected = 0
            If Right(DbConnection_Selec, 1) = ":" Or Right(DbConnection_Selec, 1) = "^" Then
                TableName = Right(TableName, Len(TableName) - 3)
            End If
        End If
        ' The main selector keeps a copy of the chosen connection. The connection string itself is
        ' published as "_DB_Connection_Selected" so that code run later in the request can read
        ' which connection this screen uses.
        MAIN_Db_Connection_Selected = DB_Connection_Selected
        AsignaValor(DB_Connection_Server(DB_Connection_Selected), "_DB_Connection_Selected")

        Dim command As SqlConnection, commandCnt As SqlCommand, dataReader As SqlDataReader
        Dim command2 As SqlConnection, commandCnt2 As SqlCommand, dataReader2 As SqlDataReader
        Dim stmt As SqlCommand, rs As SqlDataReader, myDataTable As DataTable, dtrow As DataRow
        Dim StrQuery3 As String, StrQuery4 As String
        Dim zv_field_name As String, zv_size As Integer
        Dim ScreenSearch As String

        ' A connection string that starts with "DSN=" (in any letter case) is handled entirely by
        ' ScreenODBCShow. Nothing else in this method runs for it, including the reset of the
        ' selectors at the end.
        If Left(DB_Connection_Server(DB_Connection_Selected), 4).ToUpper = "DSN=" Then
            ScreenODBCShow()
        Else
            ' Only the text before the comma stays in TableName. The field after it is read, but
            ' FieldName is then set to "Id" on the next step, so the key column is always Id at
            ' this point.
            TableNamePosition = InStr(TableName, ",")
            Dim FieldName As String = ""
            If TableNamePosition <> 0 Then
                FieldName = Right(TableName, Len(TableName) - TableNamePosition)
                TableName = Left(TableName, TableNamePosition - 1)
            End If

            FieldName = "Id"

            Dim CmtoSearch As String = ""
            ' The posted value of the record's key field, from the "Cmp_Id" input, becomes the key
            ' searched for. When it is empty, the form is treated as having no current record: the
            ' delete, update, process, previous and next buttons are hidden further down.
            CmtoSearch = ValorVariable("Cmp_" & FieldName)

            ' The process command (6) on a form that has a current record returns before anything
            ' is written, leaving the page output to the code that called this method.
            If CmtoSearch <> "" And SetiCom = "6" Then
                Exit Sub
            End If

            ' The first delete request only draws a confirmation. YES re-requests the page with
            ' SetiCom=4b and the key in CSeti_TexttoSearch, and Return uses SetiCom=1 to search
            ' for the same record again. The page name is HTML-encoded, and the key goes through
            ' UrlPart and HtmlEncode before it enters the links. Nothing is deleted on this pass.
            If SetiCom = "4" Then
                ctSend("<br><br><br><br><br><img src='/Question_Mark.png'><br><br><font style='font-size: 20px;" &
                "font-family: Courier;color=#AAAAAA'>Are you sure you want to delete this record from '" & System.Net.WebUtility.HtmlEncode(ValorVariable("PageReq")) & "' ?" &
                "<br><br><a href='/" & System.Net.WebUtility.HtmlEncode(ValorVariable("PageReq")) &
                "?&CSeti_CmptoSearch=" & FieldName & "&CSeti_TexttoSearch=" & System.Net.WebUtility.HtmlEncode(UrlPart(CmtoSearch)) & "&SetiCom=4b'>YES</a>" &
                "&nbsp;&nbsp;&nbsp;<a href='/" & System.Net.WebUtility.HtmlEncode(ValorVariable("PageReq")) & "?&CSeti_CmptoSearch=" & FieldName & "&CSeti_TexttoSearch=" & System.Net.WebUtility.HtmlEncode(UrlPart(CmtoSearch)) &
                "&SetiCom=1'>Return</a><br><br></font>")
                Exit Sub
            End If

            Dim CSeti_temp_texttosearch As String = ""
            Dim CSeti_temp_cmptosearch As String = ""
            Dim StrQuery As String = ""
            Dim StrQuery2 As String = ""
            Dim cseti_temp_rowscount As Integer = 0
            Dim SearchFieldSql As String = ""
            Dim SearchTextSql As String = ""

            ' The confirmed delete comes from the YES link. It is turned back into command 4, and
            ' the key field and value are taken from that link's parameters, so Case "4" removes
            ' exactly the record named in the confirmation.
            If SetiCom = "4b" Then
                SetiCom = "4"
                CSeti_temp_texttosearch = ValorVariable("CSeti_TexttoSearch")
                CSeti_temp_cmptosearch = ValorVariable("CSeti_CmptoSearch")
                FieldName = CSeti_temp_cmptosearch
                CmtoSearch = CSeti_temp_texttosearch
            End If

            ' The loop normally runs once and leaves through the Exit Do after the Select. Insert
            ' and update use Continue Do with SetiCom "1b" to pass through it again, so the saved
            ' row is searched for and shown in the same response.
            Do While True
                ' A process operation, or a ProcessAgain request, clears the search and the
                ' command. The Select then falls to Case Else and shows an empty form. CmtoSearch
                ' becomes "*" so that the record buttons, which need a non-empty key, are still
                ' drawn.
                If ValorVariable("ProcessOperation") = "T" Or ValorVariable("ProcessAgain") <> "" Then
                    AsignaValor("", "CSeti_TexttoSearch")
                    CSeti_temp_texttosearch = ""
                    SetiCom = ""
                    CmtoSearch = "*"
                End If

                ' "1b" is only set by the insert and update branches. It becomes a normal exact
                ' search and clears CSeti_FindQuery, so the saved record is looked up in the base
                ' table rather than through a stored custom query.
                If SetiCom = "1b" Then
                    SetiCom = "1"
                    AsignaValor("", "CSeti_FindQuery")
                End If

                ' Only the first entry of the comma-separated search list is kept. It becomes the
                ' default search field when the request does not name one.
                ScreenSearch = Trim(ValorVariable("__Screen_Search"))

                TableNamePosition = InStr(ScreenSearch, ",")
                If TableNamePosition <> 0 Then
                    ScreenSearch = Trim(Left(ScreenSearch, TableNamePosition - 1))
                End If

                Select Case SetiCom
                    Case "1"
                        ' The exact search takes its field and text from the request. It falls
                        ' back to the first search field, and CmtoSearch takes the searched text
                        ' so that the record buttons appear when a record is found.
                        CSeti_temp_texttosearch = ValorVariable("CSeti_TexttoSearch")
                        CSeti_temp_cmptosearch = ValorVariable("CSeti_CmptoSearch")
                        If CSeti_temp_cmptosearch = "" Then
                            CSeti_temp_cmptosearch = ScreenSearch
                        End If
                        FieldName = CSeti_temp_cmptosearch
                        CmtoSearch = CSeti_temp_texttosearch
                        ' The field name is put in brackets with any "]" doubled, and quotes in
                        ' the text are doubled. Example: field "Name" and text "O'Neil" give
                        ' [Name] and O''Neil, used as [Name]=N'O''Neil'. The N prefix makes the
                        ' literal Unicode.
                        SearchFieldSql = "[" & Replace(CSeti_temp_cmptosearch, "]", "]]") & "]"
                        SearchTextSql = Replace(CSeti_temp_texttosearch, "'", "''")
                        If ValorVariable("CSeti_FindQuery") = "" Then
                            ' "*" means every row. Without a custom order, rows are sorted by the
                            ' search field, descending. StrQuery2 counts the same rows and decides
                            ' later whether a list or a single form is shown.
                            If CSeti_temp_texttosearch = "*" Then
                                If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                    StrQuery = "Select * from " & TableName & " order by " & ValorVariable("Cseti_FindQuery_Order")
                                    StrQuery2 = "Select count(*) as n from " & TableName
                                Else
                                    StrQuery = "Select * from " & TableName & " order by " & SearchFieldSql & " desc"
                                    StrQuery2 = "Select count(*) as n from " & TableName
                                End If
                            Else
                                If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                    StrQuery = "Select * from " & TableName & " where " & SearchFieldSql & "=N'" & SearchTextSql & "' order by " & ValorVariable("Cseti_FindQuery_Order")
                                    StrQuery2 = "Select count(*) as n from " & TableName & " where " & SearchFieldSql & "=N'" & SearchTextSql & "'"
                                Else
                                    StrQuery = "Select * from " & TableName & " where " & SearchFieldSql & "=N'" & SearchTextSql & "' order by " & SearchFieldSql & " desc"
                                    StrQuery2 = "Select count(*) as n from " & TableName & " where " & SearchFieldSql & "=N'" & SearchTextSql & "'"
                                End If
                            End If
                        Else
                            ' When CSeti_FindQuery holds a stored query, it is wrapped as the
                            ' derived table cseti_x, and the search filter and default order apply
                            ' to cseti_x's columns instead of the table's.
                            If CSeti_temp_texttosearch = "*" Then
                                If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                    StrQuery = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by " & ValorVariable("Cseti_FindQuery_Order")
                                    StrQuery2 = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                                Else
                                    StrQuery = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by cseti_x." & SearchFieldSql & " desc"
                                    StrQuery2 = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                                End If
                            Else
                                If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                    StrQuery = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & SearchFieldSql & "=N'" & SearchTextSql & "' order by " & ValorVariable("Cseti_FindQuery_Order")
                                    StrQuery2 = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & SearchFieldSql & "=N'" & SearchTextSql & "'"
                                Else
                                    StrQuery = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & SearchFieldSql & "=N'" & SearchTextSql & "' order by cseti_x." & SearchFieldSql & " desc"
                                    StrQuery2 = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & SearchFieldSql & "=N'" & SearchTextSql & "'"
                                End If
                            End If
                        End If

                    ' The substring search builds the same shapes as the exact search, but it
                    ' matches with charindex. Example: text "ab" matches a field holding "xaby",
                    ' because charindex returns 2, which is not 0.
                    Case "2"
                        CSeti_temp_texttosearch = ValorVariable("CSeti_TexttoSearch")
                        CSeti_temp_cmptosearch = ValorVariable("CSeti_CmptoSearch")
                        If CSeti_temp_cmptosearch = "" Then
                            CSeti_temp_cmptosearch = ScreenSearch
                        End If
                        FieldName = CSeti_temp_cmptosearch
                        CmtoSearch = CSeti_temp_texttosearch
                        SearchFieldSql = "[" & Replace(CSeti_temp_cmptosearch, "]", "]]") & "]"
                        SearchTextSql = Replace(CSeti_temp_texttosearch, "'", "''")
                        If ValorVariable("CSeti_FindQuery") = "" Then
                            If CSeti_temp_texttosearch = "*" Then
                                If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                    StrQuery = "Select * from " & TableName & " order by " & ValorVariable("Cseti_FindQuery_Order")
                                    StrQuery2 = "Select count(*) as n from " & TableName
                                Else
                                    StrQuery = "Select * from " & TableName & " order by " & SearchFieldSql & " desc"
                                    StrQuery2 = "Select count(*) as n from " & TableName
                                End If
                            Else
                                If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                    StrQuery = "Select * from " & TableName & " where charindex(N'" & SearchTextSql & "'," & SearchFieldSql & ")<>0 order by " & ValorVariable("Cseti_FindQuery_Order")
                                    StrQuery2 = "Select count(*) as n from " & TableName & " where charindex(N'" & SearchTextSql & "'," & SearchFieldSql & ")<>0"
                                Else
                                    StrQuery = "Select * from " & TableName & " where charindex(N'" & SearchTextSql & "'," & SearchFieldSql & ")<>0 order by " & SearchFieldSql & " desc"
                                    StrQuery2 = "Select count(*) as n from " & TableName & " where charindex(N'" & SearchTextSql & "'," & SearchFieldSql & ")<>0"
                                End If
                            End If
                        Else
                            If CSeti_temp_texttosearch = "*" Then
                                If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                    StrQuery = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by " & ValorVariable("Cseti_FindQuery_Order")
                                    StrQuery2 = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                                Else
                                    StrQuery = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by cseti_x." & SearchFieldSql & " desc"
                                    StrQuery2 = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                                End If

                            Else
                                If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                    ' In this branch the custom order from Cseti_FindQuery_Order
                                    ' is followed by " desc", which the other branches that use
                                    ' the custom order do not add.
                                    StrQuery = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where charindex(N'" & SearchTextSql & "',cseti_x." & SearchFieldSql & ")<>0 order by " & ValorVariable("Cseti_FindQuery_Order") & " desc"
                                    StrQuery2 = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where charindex(N'" & SearchTextSql & "',cseti_x." & SearchFieldSql & ")<>0"
                                Else
                                    StrQuery = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where charindex(N'" & SearchTextSql & "',cseti_x." & SearchFieldSql & ")<>0 order by cseti_x." & SearchFieldSql & " desc"
                                    StrQuery2 = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where charindex(N'" & SearchTextSql & "',cseti_x." & SearchFieldSql & ")<>0"
                                End If
                            End If
                        End If

                    Case "3"
                        ' Creating a record starts from __Screen_NewDefaults, a comma-separated
                        ' list of "left=right" entries. A trailing comma is appended so that the
                        ' loop below can cut every entry, including the last, at a comma.
                        command = New SqlConnection
                        command.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                        command.Open()
                        Dim temp_newdefault As String = ValorVariable("__Screen_NewDefaults") & ","
                        Dim sqlI_COL As String = ""
                        Dim sqlI_VAL As String = ""
                        Dim sqlU_COL As String = ""
                        Dim sqlU_VAL As String = ""
                        Dim sqlU_DEFVAR As String = ""
                        Dim sqlU_DEFVAL As String = ""
                        ' On a reposted placeholder form, the id sent back in Cmp_Id is reused.
                        ' Otherwise a negative random id is chosen: 100,000,000 plus up to
                        ' 9,999,999 plus up to 999,999, subtracted from zero. The result lies
                        ' between -110,999,998 and -100,000,000.
                        If NewRecord = "T" Then
                            cseti_temp_rowscount = CInt(Val(Cmp_id))
                        Else
                            cseti_temp_rowscount = CInt(-100000000 - (Int(Rnd(Timer) * 10000000)) - (Int(Rnd(Timer) * 1000000)))
                        End If
                        ' Each entry is split at its first "=". The left part goes to the column
                        ' list and the right part to the value list, while the whole entry is also
                        ' added to a where clause joined with " and ". Example: "Name='x',Age=0"
                        ' gives columns "Name,Age", values "'x',0" and the filter "Name='x' and
                        ' Age=0".
                        Do
                            TableNamePosition = InStr(temp_newdefault, ",")
                            If TableNamePosition <> 0 Then
                                sqlU_VAL = sqlU_VAL & Left(temp_newdefault, TableNamePosition - 1) & " and "
                                sqlU_DEFVAR = Left(temp_newdefault, TableNamePosition - 1)
                                temp_newdefault = Right(temp_newdefault, Len(temp_newdefault) - TableNamePosition)
                                TableNamePosition = InStr(sqlU_DEFVAR, "=")
                                sqlU_DEFVAL = Left(sqlU_DEFVAR, TableNamePosition - 1)
                                sqlU_COL = Right(sqlU_DEFVAR, Len(sqlU_DEFVAR) - TableNamePosition)
                                sqlI_COL = sqlI_COL & sqlU_DEFVAL & ","
                                sqlI_VAL = sqlI_VAL & sqlU_COL & ","
                            End If
                        Loop While temp_newdefault <> ""
                        ' These remove the trailing " and " (five characters) and the trailing
                        ' commas left by the loop.
                        sqlU_VAL = Left(sqlU_VAL, Len(sqlU_VAL) - 5)
                        sqlI_COL = Left(sqlI_COL, Len(sqlI_COL) - 1)
                        sqlI_VAL = Left(sqlI_VAL, Len(sqlI_VAL) - 1)
                        ' The batch saves the table's current identity value, turns identity
                        ' insert on so that the chosen id can be written, and inserts the row. It
                        ' then turns identity insert off and reseeds to the saved value, so the
                        ' negative placeholder id does not move the next identity number. SQL
                        ' Server requires the column list, which is why id is named explicitly.
                        StrQuery3 = "DECLARE @MyCounter INT;SET @MyCounter = (select IDENT_CURRENT('" & TableName & "'));" &
                            "set identity_insert " & TableName & " on;" &
                            "Insert into " & TableName & " (id," & sqlI_COL & ") values (" & CStr(cseti_temp_rowscount) & "," & sqlI_VAL & ");" &
                            "set identity_insert " & TableName & " off;DBCC CHECKIDENT('" & TableName & "', RESEED, @MyCounter)"

                        Try
                            commandCnt = New SqlCommand(StrQuery3, command)
                            commandCnt.ExecuteNonQuery()
                            commandCnt.Dispose()
                        Catch e As Exception
                            ' A failed insert sets FatalError, and its message is shown later by
                            ' ShowFormWithError. The connection is closed whether the insert
                            ' succeeded or not.
                            FatalError = -1
                            FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoInsert<br><br>&nbsp;Error:<i>" & e.Message.ToString() & "</i>"
                        End Try
                        command.Close()

                        ' For a reposted placeholder, the row has just been re-created at its old
                        ' id. Control jumps straight to the update code, which writes the posted
                        ' fields into it. The counter is reset to 0 so that the resulting form is
                        ' drawn as a normal record rather than as another placeholder.
                        If NewRecord = "T" Then
                            cseti_temp_rowscount = 0
                            GoTo LNK_Screen_Update
                        End If
                        ' The new row is found again by its default values, through the joined
                        ' filter, and its id is read. Continue Do then runs the exact search on
                        ' "id" with that value. cseti_temp_rowscount stays non-zero, so the form
                        ' is drawn as a placeholder carrying NewRecord and Cmp_Id.
                        If FatalError = 0 Then
                            Try
                                FieldName = "id"
                                StrQuery4 = "Select * from " & TableName & " where " & sqlU_VAL
                                command2 = New SqlConnection
                                command2.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                                command2.Open()
                                commandCnt2 = New SqlCommand(StrQuery4, command2)
                                dataReader2 = commandCnt2.ExecuteReader()
                                dataReader2.Read()
                                CmtoSearch = CStr(dataReader2(FieldName))
                                dataReader2.Close()
                                commandCnt2.Dispose()
                                command2.Close()
                                SetiCom = "1b"
                                AsignaValor(CmtoSearch, "CSeti_TexttoSearch")
                                AsignaValor(FieldName, "CSeti_CmptoSearch")
                                Continue Do
                            Catch e As Exception
                                FatalError = -1
                                FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoLocateNew<br><br>&nbsp;Error:<i>" & e.Message.ToString() & "</i>"
                            End Try
                        End If

                    Case "4"
                        ' The delete uses a parameter for the key. If turns a Nothing key into an
                        ' empty string. When it succeeds, control jumps to the retrieve step
                        ' inside Case Else, so the page shows an empty form. When it fails,
                        ' FatalError leads to the error form.
                        command = New SqlConnection
                        command.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                        command.Open()
                        FieldName = "id"
                        StrQuery3 = "Delete " & TableName & " where " & FieldName & "=@id"
                        Try
                            commandCnt = New SqlCommand(StrQuery3, command)
                            commandCnt.Parameters.AddWithValue("@id", If(CmtoSearch, ""))
                            commandCnt.ExecuteNonQuery()
                            commandCnt.Dispose()
                        Catch e As Exception
                            FatalError = -1
                            FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoDelete<br><br>&nbsp;Error:<i>" & e.Message.ToString() & "</i>"
                        End Try
                        command.Close()
                        If FatalError = 0 Then
                            GoTo LNK_Screen_Retrieve
                        End If

                    Case "5"
                        ' When saving a new record this way, a row is inserted that carries only a
                        ' random text in rowid: the first 15 characters of a random number written
                        ' with Str and trimmed. Its generated id is then read back through that
                        ' rowid and becomes the key that the update below writes to.
                        If NewRecord = "T" Then
                            command2 = New SqlConnection
                            command2.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                            command2.Open()
                            Dim Return_NewId As String = ""
                            Return_NewId = Left(Trim(Str(Rnd(Timer))), 15)
                            StrQuery3 = "Insert into " & TableName & " (rowid) values ('" & Return_NewId & "')"
                            Try
                                commandCnt2 = New SqlCommand(StrQuery3, command2)
                                commandCnt2.ExecuteNonQuery()
                                commandCnt2.Dispose()
                            Catch e As Exception
                                FatalError = -1
                                FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoInsert<br><br>&nbsp;Error:<i>" & e.Message.ToString() & "</i>"
                            End Try
                            StrQuery = "Select id from " & TableName & " where rowid='" & Return_NewId & "'"
                            commandCnt2 = New SqlCommand(StrQuery, command2)
                            dataReader2 = commandCnt2.ExecuteReader()
                            dataReader2.Read()
                            CmtoSearch = dataReader2("id").ToString
                            command2.Close()
                        End If
' The update first reads the target row's schema and stores each column's size, type name,
' precision, scale and provider type under "temp.<column>.". The field loop below looks these up
' to size and convert each posted value.
LNK_Screen_Update:
                        command = New SqlConnection
                        command.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                        command.Open()
                        FieldName = "id"

                        StrQuery = "Select * from " & TableName & " where " & FieldName & "=@id"
                        stmt = New SqlCommand(StrQuery, command)
                        stmt.Parameters.AddWithValue("@id", If(CmtoSearch, ""))
                        rs = stmt.ExecuteReader()
                        myDataTable = rs.GetSchemaTable()
                        For Each dtrow In myDataTable.Rows
                            AsignaValor(dtrow(myDataTable.Columns("ColumnSize")).ToString, "temp." & dtrow(myDataTable.Columns("ColumnName")).ToString & ".size")
                            AsignaValor(dtrow(myDataTable.Columns("DataTypeName")).ToString, "temp." & dtrow(myDataTable.Columns("ColumnName")).ToString & ".type")
                            AsignaValor(dtrow(myDataTable.Columns("NumericPrecision")).ToString, "temp." & dtrow(myDataTable.Columns("ColumnName")).ToString & ".numericprecision")
                            AsignaValor(dtrow(myDataTable.Columns("NumericScale")).ToString, "temp." & dtrow(myDataTable.Columns("ColumnName")).ToString & ".numericscale")
                            AsignaValor(dtrow(myDataTable.Columns("ProviderType")).ToString, "temp." & dtrow(myDataTable.Columns("ColumnName")).ToString & ".providertype")
                        Next

                        ' __Screen_Row lists the form's fields separated by "·". One is appended
                        ' so that every entry, the last included, ends in the separator, and a
                        ' leading one is dropped. Example: "Name·Age" becomes "Name·Age·" and
                        ' yields "Name", then "Age".
                        Dim DataRow As String = ValorVariable("__Screen_Row") & "·"
                        Dim sqlU_ROW As String = ""
                        Dim sqlU_ROWBK As String = ""
                        If Left(DataRow, 1) = "·" Then DataRow = Right(DataRow, Len(DataRow) - 1)
                        sqlU_ROW = "Update " & TableName & " Set "
                        ' When the row exists, its current values are read so that a second update
                        ' statement can be built that would restore them. It is published as
                        ' QueryToRestore, or as "F" when there was no row.
                        If rs.HasRows Then
                            rs.Read()
                            sqlU_ROWBK = "Update " & TableName & " Set "
                        End If
                        Dim sqlU_VAL As String = ""
                        Dim sqlBK_VAL As String = ""
                        Dim UpdateValues As New List(Of Object)

                        Do
                            TableNamePosition = InStr(DataRow, "·")
                            zv_field_name = ""
                            zv_field_name = Left(DataRow, TableNamePosition - 1)
                            DataRow = Right(DataRow, Len(DataRow) - TableNamePosition)
                            ' Entries starting with "~" are labels on the form, not columns, so
                            ' they add nothing to the update.
                            If Left(zv_field_name, 1) = "~" Then
                            Else

                                '''*** SE BUSCA SI TIENE FORMATO HTML ***''
                                TableNamePosition = InStrRev(zv_field_name, ">")
                                ' Entries may carry display commands before a ">", such as
                                ' "=:Label:>Name". The column name is the text after the last ">".
                                If TableNamePosition <> 0 Then
                                    zv_field_name = Right(zv_field_name, Len(zv_field_name) - TableNamePosition)
                                End If

                                zv_size = CInt(Val(ValorVariable("temp." & zv_field_name & ".size")))
                                ' Single quotes in the posted value become "´" before it is
                                ' stored. If the value holds the "...|..." marker, only the text
                                ' after it is kept. Example: "a...|...b" has the marker at 2, and
                                ' 9-2-6 leaves "b".
                                sqlU_VAL = Replace(ValorVariable("Cmp_" & zv_field_name), "'", "´")
                                If InStr(sqlU_VAL, "...|...") <> 0 Then sqlU_VAL = Right(sqlU_VAL, Len(sqlU_VAL) - InStr(sqlU_VAL, "...|...") - 6)
                                ' The type test looks for the schema's type name as a substring of
                                ' this list, so "INT" and "TINYINT" both match. A field missing
                                ' from the schema has an empty type name, which InStr finds at
                                ' position 1, so it also takes this numeric path.
                                If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", ValorVariable("temp." & zv_field_name & ".type"), CompareMethod.Text) <> 0 Then
                                    zv_size = CInt(Val(ValorVariable("temp." & zv_field_name & ".numericprecision")))
                                    ' A blank numeric value, or a dropdown still on its first
                                    ' option ("Select ...", or the other placeholder wordings), is
                                    ' saved as 0. The backup keeps the old value, or the text NULL
                                    ' when it was null.
                                    If Trim(sqlU_VAL) = "" Or sqlU_VAL = "Select ..." Or sqlU_VAL = "Seleccionar ..." Or sqlU_VAL = "Seleccione ..." Then sqlU_VAL = "0"
                                    If rs.HasRows Then
                                        sqlBK_VAL = If(IsDBNull(rs(zv_field_name)), "NULL", rs(zv_field_name))
                                    End If
                                Else
                                    ' The same substring test applies to dates, so a column typed
                                    ' TIME also matches, because "TIME" occurs inside "DATETIME".
                                    ' A value IsDate accepts is rewritten as yyyy-MM-dd HH:mm:ss.
                                    ' Anything else becomes empty.
                                    If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", ValorVariable("temp." & zv_field_name & ".type"), CompareMethod.Text) <> 0 Then
                                        zv_size = 30
                                        If Not (IsDate(sqlU_VAL)) Then
                                            sqlU_VAL = ""
                                        Else
                                            sqlU_VAL = CDate(sqlU_VAL).ToString("yyyy-MM-dd HH:mm:ss")
                                        End If
                                    Else
                                        ' Other text is cut to the column's reported size before
                                        ' Replace_Html_Entities runs. The backup wraps the old
                                        ' value as a Unicode literal.
                                        sqlU_VAL = Replace_Html_Entities(Left(sqlU_VAL, zv_size))
                                    End If
                                    If rs.HasRows Then
                                        sqlBK_VAL = "N'" & rs(zv_field_name) & "'"
                                    End If
                                End If

                                ' The key column is never placed in the SET list. Each other
                                ' column gets the next parameter name, numbered by how many values
                                ' were already added. Example: "Name·Age" gives "Set
                                ' Name=@p0,Age=@p1". Line breaks are stored as "··[ENTER]··",
                                ' which the render loop turns back into CRLF.
                                FieldName = "id"
                                If zv_field_name.ToLower <> FieldName Then
                                    sqlU_ROW = sqlU_ROW & zv_field_name & "=@p" & UpdateValues.Count & ","
                                    UpdateValues.Add(Replace(Replace(sqlU_VAL, vbCrLf, "··[ENTER]··"), vbCr, "··[ENTER]··"))
                                    If rs.HasRows Then
                                        sqlU_ROWBK = sqlU_ROWBK & zv_field_name & "=" & sqlBK_VAL & ","
                                    End If
                                End If
                            End If
                        Loop While DataRow <> ""

                        ' The trailing comma is removed and the row is picked by the @id
                        ' parameter. The restore statement instead embeds the key as a quoted
                        ' literal with its quotes doubled.
                        sqlU_ROW = Left(sqlU_ROW, Len(sqlU_ROW) - 1)
                        FieldName = "id"
                        sqlU_ROW = sqlU_ROW & " where " & FieldName & "=@id"
                        If rs.HasRows Then
                            sqlU_ROWBK = Left(sqlU_ROWBK, Len(sqlU_ROWBK) - 1)
                            sqlU_ROWBK = sqlU_ROWBK & " where " & FieldName & "='" & Replace(CmtoSearch, "'", "''") & "'"
                            AsignaValor(sqlU_ROWBK, "QueryToRestore")
                        Else
                            AsignaValor("F", "QueryToRestore")
                        End If
                        command.Close()

                        command = New SqlConnection
                        command.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                        command.Open()

                        Try
                            commandCnt = New SqlCommand(sqlU_ROW, command)
                            ' The parameters are added in the same order as UpdateValues, so @pN
                            ' always receives the Nth collected value. A CommandTimeout of 0 lets
                            ' the update run without a time limit.
                            For n As Integer = 0 To UpdateValues.Count - 1 : commandCnt.Parameters.AddWithValue("@p" & n, UpdateValues(n)) : Next
                            commandCnt.Parameters.AddWithValue("@id", If(CmtoSearch, ""))
                            commandCnt.CommandTimeout = 0
                            commandCnt.ExecuteNonQuery()
                            commandCnt.Dispose()
                            ' Success or failure is published as "_Marquee_Message" and kept in
                            ' ScreenError, which the marquee shows later in this same response. A
                            ' failure also puts the update text, with quotes shown as backticks,
                            ' into FatalErrorMessage.
                            ScreenError = "Record Updated Successfully !"
                            AsignaValor(ScreenError, "_Marquee_Message")
                        Catch e As Exception
                            FatalError = -1
                            FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoUpdate<br><br>Query affected is <br>" & Replace(sqlU_ROW, "'", "`") & "<br><br>&nbsp;Error:<i>" & e.Message.ToString() & "</i>"
                            ScreenError = "Update Operation Failed !"
                            AsignaValor(ScreenError, "_Marquee_Message")
                        End Try
                        command.Close()
                        If FatalError <> 0 Then
                            Exit Do
                        End If
                        ' After a good update, the loop runs again as an exact search on the saved
                        ' key, so the form shows the stored values as they were written.
                        SetiCom = "1b"
                        AsignaValor(CmtoSearch, "CSeti_TexttoSearch")
                        AsignaValor(FieldName, "CSeti_CmptoSearch")
                        Continue Do

                    Case Else
' Both the delete path and the default case arrive here. They query rows whose key equals an empty
' string, and this count decides whether the form shows any fields or only the screen description.
LNK_Screen_Retrieve:
                        StrQuery = "Select * from " & TableName & " where " & FieldName & "=''"
                        StrQuery2 = "Select count(*) as n from " & TableName & " where " & FieldName & "=''"
                End Select
                Exit Do
            Loop

            ' Any error recorded by the insert, delete or update branches replaces the form with
            ' ShowFormWithError.
            If FatalError <> 0 Then
                ShowFormWithError(NewUpdate, ScreenName, FatalErrorMessage)
            Else
                Dim nrowsQ As Long = 0
                ' The count query decides the layout. If it fails for any reason, the count is
                ' taken as 0 and the code goes on to draw the form.
                Try
                    Try
                        command = New SqlConnection
                        command.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                        command.Open()
                        commandCnt = New SqlCommand(StrQuery2, command)
                        dataReader = commandCnt.ExecuteReader()
                        dataReader.Read()
                        nrowsQ = CLng(dataReader("n"))
                        dataReader.Close()
                        commandCnt.Dispose()
                        command.Close()
                    Catch
                        nrowsQ = 0
                    End Try

                    ' More than one match is shown as a list instead of a form. A non-zero
                    ' connection number is passed as a two-digit prefix with ":" in front of the
                    ' query, the same format the table key uses. Example: connection 3 gives
                    ' "03:Select ...", and connection 12 gives "12:...".
                    If nrowsQ > 1 Then
                        If DB_Connection_Selected <> 0 Then
                            DisplayList(CInt(nrowsQ), Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & StrQuery, ScreenName)
                        Else
                            DisplayList(CInt(nrowsQ), StrQuery, ScreenName)
                        End If

                        Exit Sub
                    End If

                    If nrowsQ = 1 Then
                        ' When exactly one row matched through a stored custom query, the row to
                        ' display is re-read from the base table with the same search.
                        ' Cseti_FindQuery_Display, when set, adds a further where condition joined
                        ' with "and".
                        If ValorVariable("CSeti_FindQuery") <> "" Then
                            If SetiCom = "1" Then
                                If ValorVariable("Cseti_FindQuery_Display") = "" Then
                                    If CSeti_temp_texttosearch = "*" Then
                                        StrQuery = "Select * from " & TableName
                                    Else
                                        StrQuery = "Select * from " & TableName & " where " & SearchFieldSql & "=N'" & SearchTextSql & "'"
                                    End If
                                Else
                                    If CSeti_temp_texttosearch = "*" Then
                                        StrQuery = "Select * from " & TableName & " where " & ValorVariable("Cseti_FindQuery_Display")
                                    Else
                                        StrQuery = "Select * from " & TableName & " where " & SearchFieldSql & "=N'" & SearchTextSql & "' and " & ValorVariable("Cseti_FindQuery_Display")
                                    End If
                                End If
                            End If

                            If SetiCom = "2" Then
                                If ValorVariable("Cseti_FindQuery_Display") = "" Then
                                    If CSeti_temp_texttosearch = "*" Then
                                        StrQuery = "Select * from " & TableName
                                    Else
                                        StrQuery = "Select * from " & TableName & " where charindex(N'" & SearchTextSql & "'," & SearchFieldSql & ")<>0"
                                    End If
                                Else
                                    If CSeti_temp_texttosearch = "*" Then
                                        StrQuery = "Select * from " & TableName & " where " & ValorVariable("Cseti_FindQuery_Display")
                                    Else
                                        StrQuery = "Select * from " & TableName & " where charindex(N'" & SearchTextSql & "'," & SearchFieldSql & ")<>0 and " & ValorVariable("Cseti_FindQuery_Display")
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' The chosen query runs, and its schema is stored under the per-render name
                    ' prefix. This keeps it apart from the "temp." entries written by the update
                    ' path. The field loop reads sizes and types from these entries.
                    command = New SqlConnection
                    command.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                    command.Open()
                    stmt = New SqlCommand(StrQuery, command)
                    rs = stmt.ExecuteReader()
                    myDataTable = rs.GetSchemaTable()
                    TableNamePosition = 0
                    Dim temp_Screen_Name As String = NewUpdate
                    For Each dtrow In myDataTable.Rows
                        AsignaValor(dtrow(myDataTable.Columns("ColumnSize")).ToString, temp_Screen_Name & "." & dtrow(myDataTable.Columns("ColumnName")).ToString & ".size")
                        AsignaValor(dtrow(myDataTable.Columns("DataTypeName")).ToString, temp_Screen_Name & "." & dtrow(myDataTable.Columns("ColumnName")).ToString & ".type")
                        AsignaValor(dtrow(myDataTable.Columns("NumericPrecision")).ToString, temp_Screen_Name & "." & dtrow(myDataTable.Columns("ColumnName")).ToString & ".numericprecision")
                        AsignaValor(dtrow(myDataTable.Columns("NumericScale")).ToString, temp_Screen_Name & "." & dtrow(myDataTable.Columns("ColumnName")).ToString & ".numericscale")
                        AsignaValor(dtrow(myDataTable.Columns("ProviderType")).ToString, temp_Screen_Name & "." & dtrow(myDataTable.Columns("ColumnName")).ToString & ".providertype")
                    Next
                    ' Only the first row is shown. When there is none, HasRows is false and every
                    ' field is drawn empty.
                    rs.Read()

                    Dim RowIdValue As String = ""
                    ' Tables without a rowid column make the reader throw. That is caught, and
                    ' Cmp_RowId is then set to an empty string.
                    Try
                        RowIdValue = rs("rowid").ToString
                    Catch ex As Exception
                    End Try
                    AsignaValor(RowIdValue, "Cmp_RowId")

                    Dim ScreenVarValue As String = ""
                    ' The form posts back to the page address without its query string.
                    If InStr(ScreenName, "?") <> 0 Then
                        ScreenVarValue = Left(ScreenName, InStr(ScreenName, "?") - 1)
                    Else
                        ScreenVarValue = ScreenName
                    End If

                    ScreenName = Replace(ScreenName, "?&", "?")
                    ' The form posts as text/plain, which sends one name=value line per field
                    ' separated by CRLF. StorePairs in the request code then splits the body at
                    ' those line ends. Values marked "~~BASE64~~" by the script below are decoded
                    ' there by From_Base64.
                    ctSend(" <form name=Seti_" & temp_Screen_Name & " autocomplete='false' id='Seti_" & temp_Screen_Name & "' enctype='text/plain' method=POST action='" & ScreenVarValue & "'>")
                    ctSend("  <input type='hidden' name='SetiCom'>")
                    ctSend("  <input type='hidden' name='RowId' value='" & RowIdValue & "'>")
                    ' A placeholder form for a new record sends NewRecord and its negative id back
                    ' with the next submit. A normal form that was reached from such a post
                    ' instead echoes those values as Update_NewRecord and Update_Cmp_Id.
                    If cseti_temp_rowscount <> 0 Then
                        ctSend("  <input type='hidden' name='NewRecord' value='T'>")
                        ctSend("  <input type='hidden' name='Cmp_Id' value='" & Trim(Str(cseti_temp_rowscount)) & "'>")
                    Else
                        If NewRecord = "T" Then
                            ctSend("  <input type='hidden' name='Update_NewRecord' value='T'>")
                            ctSend("  <input type='hidden' name='Update_Cmp_Id' value='" & Cmp_id & "'>")
                        End If
                    End If

                    ctSend(" <script language='JavaScript'>")
                    ' These helpers convert text to UTF-8 bytes before btoa and reverse it after
                    ' atob. The encoded text therefore matches the server's From_Base64, which
                    ' reads the Base64 payload as UTF-8.
                    ctSend(" function b64EncodeUnicode(str) {" & vbCrLf)
                    ctSend("   // first we use encodeURIComponent to get percent-encoded UTF-8," & vbCrLf)
                    ctSend("   // then we convert the percent encodings into raw bytes which" & vbCrLf)
                    ctSend("   // can be fed into btoa." & vbCrLf)
                    ctSend("   return btoa(encodeURIComponent(str).replace(/%([0-9A-F]{2})/g," & vbCrLf)
                    ctSend("     function toSolidBytes(match, p1) {" & vbCrLf)
                    ctSend("       return String.fromCharCode('0x' + p1);" & vbCrLf)
                    ctSend("     }));" & vbCrLf)
                    ctSend(" }" & vbCrLf)
                    ctSend(" function b64DecodeUnicode(str) {" & vbCrLf)
                    ctSend("   // Going backwards: from bytestream, to percent-encoding, to original string." & vbCrLf)
                    ctSend("   return decodeURIComponent(atob(str).split('').map(function(c) {" & vbCrLf)
                    ctSend("     return '%' + ('00' + c.charCodeAt(0).toString(16)).slice(-2);" & vbCrLf)
                    ctSend("   }).join(''));" & vbCrLf)
                    ctSend(" }" & vbCrLf)
                    ' This replaceAll builds a regular expression from its first argument, so the
                    ' search text is treated as a pattern. The calls below pass single characters
                    ' built with fromCharCode.
                    ctSend(" String.prototype.replaceAll = function (find, replace) { ")
                    ctSend("     var str = this; ")
                    ctSend("     return str.replace(new RegExp(find, 'g'), replace); ")
                    ctSend(" }; ")

                    ' The submit function takes the form id and an action number. For actions 1,
                    ' 2, 4 and 5 it copies fields into a new hidden form and submits that. Other
                    ' actions put the number into SetiCom and submit the original form as it is.
                    ctSend(" function doSubmitSetiScreenShow(theForm, action)" & vbCrLf)
                    ctSend(" {" & vbCrLf)
                    ctSend("   var myForm = document.getElementById(theForm);" & vbCrLf)

                    ctSend("   if ((action==4)||(action==5)||(action==1)||(action==2)) {" & vbCrLf)
                    ctSend("     var f;" & vbCrLf)
                    ctSend("     f = document.createElement('form');" & vbCrLf)
                    ctSend("     f.setAttribute('enctype','text/plain');" & vbCrLf)
                    ctSend("     f.setAttribute('method','post');" & vbCrLf)
                    ctSend("     f.setAttribute('action','" & ScreenVarValue & "');" & vbCrLf)

                    ctSend("     for (var j = 0; j < myForm.elements.length; j++) {    " & vbCrLf)
                    ctSend("       var i = document.createElement('input');" & vbCrLf)
                    ctSend("       i.setAttribute('type','hidden');" & vbCrLf)
                    ctSend("       var fieldname;" & vbCrLf)
                    ' getAttribute returns null for elements without a name. The empty-string test
                    ' lets null through, and the null check just below then skips those elements.
                    ctSend("       try {" & vbCrLf)
                    ctSend("         fieldname=myForm.elements[j].getAttribute('name');" & vbCrLf)
                    ctSend("       }  catch(err) { fieldname=''; }" & vbCrLf)
                    ctSend("       if (fieldname!='') {" & vbCrLf)

                    ctSend("         if ((action==4)||(action==5)) {" & vbCrLf)

                    ctSend("         if (fieldname!=null) {" & vbCrLf)

                    ctSend("           console.log('fieldname='+fieldname);" & vbCrLf)
                    ctSend("           i.setAttribute('name',fieldname);" & vbCrLf)
                    ctSend("           var fieldvalue;" & vbCrLf)
                    ctSend("           try {" & vbCrLf)
                    ctSend("             fieldvalue=myForm.elements[j].value;" & vbCrLf)
                    ctSend("           }" & vbCrLf)
                    ctSend("           catch(err) {" & vbCrLf)
                    ' When reading value throws, the text of the selected option is used. If that
                    ' fails too, the value is empty.
                    ctSend("             try {" & vbCrLf)
                    ctSend("               fieldvalue=myForm.elements[j].options[myForm.elements[j].selectedIndex].text;" & vbCrLf)
                    ctSend("             } catch(err) { fieldvalue='';  }" & vbCrLf)
                    ctSend("           }" & vbCrLf)
                    ' Whatever SetiCom held, it is replaced by the clicked action, so the server
                    ' always receives the button's command.
                    ctSend("           if (fieldname=='SetiCom') { fieldvalue=action.toString(); }" & vbCrLf)

                    ctSend("           var x=false;")
                    ctSend("           try {")
                    ' A value whose parseFloat text differs from its trimmed text is sent
                    ' Base64-encoded with the "~~BASE64~~" marker. Example: "12" stays plain,
                    ' while "12a" parses as 12, differs, and is encoded.
                    ctSend("             x=String(parseFloat(fieldvalue))!=fieldvalue.trim(); ")
                    ctSend("             if ( x ) {")
                    ctSend("               fieldvalue='~~BASE64~~'+window.b64EncodeUnicode(fieldvalue);")
                    ctSend("             }")
                    ctSend("           }")
                    ctSend("           catch(err) { }")

                    ctSend("           console.log('     value='+fieldvalue);" & vbCrLf)

                    ctSend("           i.setAttribute('value',fieldvalue);" & vbCrLf)
                    ' Base64 text never contains CR, LF or "%", so these replacements only change
                    ' values left plain. CR is dropped, LF becomes "~[E]~" and "%" becomes
                    ' "~[P]~", which keeps each field on a single line of the text/plain body.
                    ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(13),'');  }catch(e){  } " & vbCrLf)
                    ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(10),'~[E]~');  }catch(e){  } " & vbCrLf)
                    ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(37),'~[P]~');  }catch(e){  } " & vbCrLf)
                    ctSend("           f.appendChild(i);" & vbCrLf)
                    ctSend("         }" & vbCrLf)

                    ctSend("         }" & vbCrLf)

                    ' The search actions copy only the search inputs, SetiCom, the key fields and
                    ' the hidden table and query descriptors. Edited field values are not sent
                    ' when searching.
                    ctSend("         if ((action==1) || (action==2)) {" & vbCrLf)
                    ctSend("         if (fieldname!=null) {" & vbCrLf)
                    ctSend("         if ((fieldname=='CSeti_CmptoSearch') || (fieldname=='CSeti_TexttoSearch') || (fieldname=='SetiCom') || " &
                            " (fieldname=='id') || " &
                            " (fieldname=='Cmp_Id') || " &
                            " (fieldname=='Cmp_Hidden_Table_Name') || " &
                            " (fieldname=='Cmp_Hidden_Table_Key') || " &
                            " (fieldname=='Cmp_Hidden_Screen_Search') || " &
                            " (fieldname=='Cmp_Hidden_Find_Query') ) {" & vbCrLf)

                    ctSend("           console.log('fieldname='+fieldname);" & vbCrLf)
                    ctSend("           i.setAttribute('name',fieldname);" & vbCrLf)
                    ctSend("           var fieldvalue;" & vbCrLf)
                    ctSend("           try {" & vbCrLf)
                    ctSend("             fieldvalue=myForm.elements[j].value;" & vbCrLf)
                    ctSend("           }" & vbCrLf)
                    ctSend("           catch(err) {" & vbCrLf)
                    ctSend("             try {" & vbCrLf)
                    ctSend("               fieldvalue=myForm.elements[j].options[myForm.elements[j].selectedIndex].text;" & vbCrLf)
                    ctSend("             } catch(err) { fieldvalue='';  }" & vbCrLf)
                    ctSend("           }" & vbCrLf)
                    ctSend("           if (fieldname=='SetiCom') { fieldvalue=action.toString(); }" & vbCrLf)
                    ctSend("           var x=false;")
                    ctSend("           try {")
                    ctSend("             x=String(parseFloat(fieldvalue))!=fieldvalue.trim(); ")
                    ctSend("             if ( x ) {")
                    ctSend("               fieldvalue='~~BASE64~~'+window.b64EncodeUnicode(fieldvalue);")
                    ctSend("             }")
                    ctSend("           }")
                    ctSend("           catch(err) { }")
                    ctSend("           console.log('     value='+fieldvalue);" & vbCrLf)
                    ctSend("           i.setAttribute('value',fieldvalue);" & vbCrLf)
                    ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(13),'');  }catch(e){  } " & vbCrLf)
                    ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(10),'~[E]~');  }catch(e){  } " & vbCrLf)
                    ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(37),'~[P]~');  }catch(e){  } " & vbCrLf)
                    ctSend("           f.appendChild(i);" & vbCrLf)
                    ctSend("         }" & vbCrLf)
                    ctSend("         }" & vbCrLf)

                    ctSend("         }" & vbCrLf)
                    ctSend("       }" & vbCrLf)
                    ctSend("     }" & vbCrLf)

                    ctSend("     document.getElementsByTagName('body')[0].appendChild(f);" & vbCrLf)
                    ctSend("     f.submit();" & vbCrLf)
                    ctSend("   } else {" & vbCrLf)
                    ' Actions such as new (3), process (6), next (7) and previous (8) submit the
                    ' visible form directly, without any Base64 encoding.
                    ctSend("           myForm.SetiCom.value = action;")
                    ctSend("           myForm.submit();")
                    ctSend("   }" & vbCrLf)
                    ctSend(" }" & vbCrLf)
                    Dim Body_Html_Commands As String = ""

                    ctSend(" </script>" & vbCrLf)

                    ctSend(" <script language='Javascript'> ")
                    ' These script versions of Len, Left, Right and InStrRev mirror the VB
                    ' functions of the same names. They are used by isNumeric to pull the field
                    ' name out of an input's name.
                    ctSend(" function Len(Expression) {")
                    ctSend("   return Expression.toString().length;")
                    ctSend(" }")

                    ctSend(" function Left(Str, Length) {")
                    ctSend("   return Str.substring(0, Length);")
                    ctSend(" }")

                    ctSend(" function Right(Str, Length) {")
                    ctSend("   return Str.substring(Len(Str) - Length, Len(Str));")
                    ctSend(" }")

                    ctSend(" function InStrRev(StringCheck, StringMatch, Start, Compare) {")
                    ctSend("   if (Start > 1) {")
                    ctSend("     return Left(StringCheck, Start).lastIndexOf(StringMatch) + 1;")
                    ctSend("     } else {")
                    ctSend("     return StringCheck.lastIndexOf(StringMatch) + 1;")
                    ctSend("   }")
                    ctSend(" }")

                    ' Only the update action (5) checks numbers. An invalid field turns yellow and
                    ' an alert names it by the text after the last "_". Example: "Cmp_Age" has its
                    ' last "_" found at 4, and 7-4 leaves "Age".
                    ctSend(" function isNumeric(val,action)")
                    ctSend("   { if (action!=5) {return(true);} var isNumber = parseFloat(val.value,10)==(val.value*1);")
                    ctSend("     if (isNumber==false)")
                    ctSend("          {")
                    ctSend("             var abc = val.name; res=Len(abc) - InStrRev(abc,'_',1);")
                    ctSend("             val.style.backgroundColor='#ffff99';")
                    ctSend("             alert( Right(abc,res) + ' must be a valid numeric value. Valid digits: 0123456789-.');")
                    ctSend("          } else {val.style.backgroundColor='#ffffff';}")
                    ctSend("    return(isNumber);")
                    ctSend("    } </script>")

                    ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse;font-size: 14px;font-family: " &
                            "Arial, Helvetica, sans-serif;' bordercolor='#111111' id='Table5' height='1' bordercolorlight='#FFFFFF' bgcolor='#FFFFFF'>")
                    ctSend("  <tr>")
                    ctSend("    <td height='27' >")
                    ctSend("      <p><font style='font-size: 14px;font-family: " &
                            "Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & ValorVariable("__Screen_Title") &
                            "</b> </font>&nbsp;</p>")
                    ctSend("    </td>")
                    ctSend("  </tr>")

                    ctSend("  <tr>")
                    ctSend("    <td height='27' bgcolor='#7B9CCE' valign='bottom'>")
                    ctSend("    <font style='font-size: 11px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;")
                    ' A comma is appended so that every command name, the last included, can be
                    ' matched with its trailing comma. The search ignores case. Find, FindSp and
                    ' New appear only when the form is not a placeholder, and a process operation
                    ' shows them as plain images without links.
                    Dim SCREEN_Commands As String = ValorVariable("__Screen_Commands") & ","
                    If InStr(1, SCREEN_Commands, "Find,", CompareMethod.Text) <> 0 And cseti_temp_rowscount = 0 Then
                        If ValorVariable("ProcessOperation") = "T" Then
                            ctSend("<IMG border=0 NAME=ENBLI SRC=" & Chr(34) & "/find.gif" & Chr(34) & " width='59' height='19'>&nbsp;")
                        Else
                            ctSend("<A href='javascript:doSubmitSetiScreenShow(" & Chr(34) & "Seti_" & temp_Screen_Name & Chr(34) & ",1)' ONMOUSEOVER=" & Chr(34) & "document.images.ENBLI.src='/find2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.ENBLI.src='/find.gif'" & Chr(34) & "><IMG border=0 NAME=ENBLI SRC=" & Chr(34) & "/find.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;")
                        End If
                    End If
                    If InStr(1, SCREEN_Commands, "FindSp,", CompareMethod.Text) <> 0 And cseti_temp_rowscount = 0 Then
                        If ValorVariable("ProcessOperation") = "T" Then
                            ctSend("<IMG border=0 NAME=UIQVZ SRC=" & Chr(34) & "/findsp.gif" & Chr(34) & " width='59' height='19'>&nbsp;")
                        Else
                            ctSend("<A href='javascript:doSubmitSetiScreenShow(" & Chr(34) & "Seti_" & temp_Screen_Name & Chr(34) & ",2)' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ.src='/findsp2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ.src='/findsp.gif'" & Chr(34) & "><IMG border=0 NAME=UIQVZ SRC=" & Chr(34) & "/findsp.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;")
                        End If
                    End If
                    If InStr(1, SCREEN_Commands, "New,", CompareMethod.Text) <> 0 And cseti_temp_rowscount = 0 Then
                        If ValorVariable("ProcessOperation") = "T" Then
                            ctSend("<IMG border=0 NAME=VAGOC SRC=" & Chr(34) & "/new.gif" & Chr(34) & " width='59' height='19'>&nbsp;")
                        Else
                            ctSend("<A href='javascript:doSubmitSetiScreenShow(" & Chr(34) & "Seti_" & temp_Screen_Name & Chr(34) & ",3)' ONMOUSEOVER=" & Chr(34) & "document.images.VAGOC.src='/new2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.VAGOC.src='/new.gif'" & Chr(34) & "><IMG border=0 NAME=VAGOC SRC=" & Chr(34) & "/new.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;")
                        End If
                    End If

                    ' The record buttons need a current key. Delete, Process, Previous and Next
                    ' are hidden on a placeholder. Update is not, so a new record can be saved,
                    ' and the placeholder gets a home link instead.
                    If CmtoSearch <> "" Then
                        If InStr(1, SCREEN_Commands, "Delete,", CompareMethod.Text) <> 0 And cseti_temp_rowscount = 0 Then
                            If ValorVariable("ProcessOperation") = "T" Then
                                ctSend("<IMG border=0 NAME=PPILA SRC=" & Chr(34) & "/delete.gif" & Chr(34) & " width='59' height='19'>&nbsp;")
                            Else
                                ctSend("<A href='javascript:doSubmitSetiScreenShow(" & Chr(34) & "Seti_" & temp_Screen_Name & Chr(34) & ",4)' ONMOUSEOVER=" & Chr(34) & "document.images.PPILA.src='/delete2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.PPILA.src='/delete.gif'" & Chr(34) & "><IMG border=0 NAME=PPILA SRC=" & Chr(34) & "/delete.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;")
                            End If
                        End If
                        If InStr(1, SCREEN_Commands, "Update,", CompareMethod.Text) <> 0 Then
                            If ValorVariable("ProcessOperation") = "T" Then
                                ctSend("<IMG border=0 NAME=LVZIW SRC=" & Chr(34) & "/update.gif" & Chr(34) & " width='59' height='19'>&nbsp;")
                            Else
                                ctSend("<A href='javascript:doSubmitSetiScreenShow(" & Chr(34) & "Seti_" & temp_Screen_Name & Chr(34) & ",5)' ONMOUSEOVER=" & Chr(34) & "document.images.LVZIW.src='/update2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.LVZIW.src='/update.gif'" & Chr(34) & "><IMG border=0 NAME=LVZIW SRC=" & Chr(34) & "/update.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;")
                            End If
                        End If
                        If InStr(1, SCREEN_Commands, "Process,", CompareMethod.Text) <> 0 And cseti_temp_rowscount = 0 Then
                            If ValorVariable("ProcessOperation") = "T" Then
                                ctSend("<IMG border=0 NAME=PPZIW SRC=" & Chr(34) & "/process.gif" & Chr(34) & " width='59' height='19'>&nbsp;")
                            Else
                                ctSend("<A href='javascript:doSubmitSetiScreenShow(" & Chr(34) & "Seti_" & temp_Screen_Name & Chr(34) & ",6)' ONMOUSEOVER=" & Chr(34) & "document.images.PPZIW.src='/process2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.PPZIW.src='/process.gif'" & Chr(34) & "><IMG border=0 NAME=PPZIW SRC=" & Chr(34) & "/process.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;")
                            End If
                        End If
                        If InStr(1, SCREEN_Commands, "Previous,", CompareMethod.Text) <> 0 And cseti_temp_rowscount = 0 Then
                            If ValorVariable("ProcessOperation") = "T" Then
                                ctSend("<IMG border=0 NAME=UIQVZb SRC=" & Chr(34) & "/previous.gif" & Chr(34) & " width='59' height='19'>&nbsp;")
                            Else
                                ' The action numbers are not in screen order: Previous sends 8 and
                                ' Next sends 7. Both reach the server as SetiCom values.
                                ctSend("<A href='javascript:doSubmitSetiScreenShow(" & Chr(34) & "Seti_" & temp_Screen_Name & Chr(34) & ",8)' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZb.src='/previous2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZb.src='/previous.gif'" & Chr(34) & "><IMG border=0 NAME=UIQVZb SRC=" & Chr(34) & "/previous.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;")
                            End If
                        End If
                        If InStr(1, SCREEN_Commands, "Next,", CompareMethod.Text) <> 0 And cseti_temp_rowscount = 0 Then
                            If ValorVariable("ProcessOperation") = "T" Then
                                ctSend("<IMG border=0 NAME=UIQVZa SRC=" & Chr(34) & "/next.gif" & Chr(34) & " width='59' height='19'>&nbsp;")
                            Else
                                ctSend("<A href='javascript:doSubmitSetiScreenShow(" & Chr(34) & "Seti_" & temp_Screen_Name & Chr(34) & ",7)' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZa.src='/next2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZa.src='/next.gif'" & Chr(34) & "><IMG border=0 NAME=UIQVZa SRC=" & Chr(34) & "/next.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;")
                            End If
                        End If

                        If cseti_temp_rowscount <> 0 Then
                            ctSend("<A href='/'")
                            ctSend("ONMOUSEOVER=" & Chr(34) & "document.images.YBHVQ.src='/home2.gif'" & Chr(34) & " ")
                            ctSend("ONMOUSEOUT=" & Chr(34) & "document.images.YBHVQ.src='/home.gif'" & Chr(34) & "")
                            ctSend("><IMG border=0 NAME=YBHVQ SRC='/home.gif' width='59' height='19'></A>")
                        End If

                    End If

                    ctSend("&nbsp;&nbsp;</font>")

                    ' The marquee shows this request's update result and is empty unless the
                    ' update branch ran in this call.
                    If ValorVariable("__Screen_Marquee") = "T" Then
                        ctSend("&nbsp;&nbsp;&nbsp;<marquee width=200 style='font-size: 12px;font-family: " &
                                    "Arial, Helvetica, sans-serif;color=#FFFFFF' loop='1' scrolldelay='0' scrollamount='10'>" & ScreenError & "</marquee>")
                    End If

                    ctSend("  </tr>")
                    Dim Hidden_Screen_Search As String = ""
                    ' The search bar is drawn only on normal forms. It offers every field from
                    ' __Screen_Search in a dropdown, and the text box starts at "*", which the
                    ' searches treat as every row.
                    If cseti_temp_rowscount = 0 Then
                        ctSend("  <tr>")
                        ctSend("    <td height='1' bgcolor='#7B9CCE' valign='bottom'>           ")
                        ctSend("       <Table width=685px style='border-collapse: collapse;font-size: 14px;font-family: " &
                                "Arial, Helvetica, sans-serif;'>")
                        Dim ScreenSearchList As String = ValorVariable("__Screen_Search")
                        Hidden_Screen_Search = ScreenSearchList
                        If ScreenSearchList <> "" Then
                            ctSend("         <tr><td valign='top' height='1'>")
                            ctSend("         <select size='1' name='CSeti_CmptoSearch' id='CSeti_CmptoSearch' style='font-family: Courier;" &
                            " font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 2; " &
                            "border-color:#DDDDDD; background-color:#FFFFFF; height: 28px'>")
                            Do
                                TableNamePosition = InStr(ScreenSearchList, ",")
                                If TableNamePosition <> 0 Then
                                    ctSend("           <option>" & Left(ScreenSearchList, TableNamePosition - 1) & "</option>")
                                    ScreenSearchList = Right(ScreenSearchList, Len(ScreenSearchList) - TableNamePosition)
                                Else
                                    ctSend("           <option>" & ScreenSearchList & "</option>")
                                    Exit Do
                                End If
                            Loop
                            ctSend("         </select>")
                            ctSend(" <input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " name='CSeti_TexttoSearch' id='CSeti_TexttoSearch' value='*' size='30' style='font-family: Courier; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 0; background-color:#7B9CCE'><br><br>")
                            ctSend("         </td>")
                            ctSend("         </tr>")
                        End If
                        ctSend("       </Table>")
                        ctSend("    </td>")
                        ctSend("  </tr>")
                    End If
                    ctSend("  </table>")
                    ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse;font-size: 14px;" &
                           "font-family: Arial, Helvetica, sans-serif;' bordercolor='#111111' id='Table5' height='1' bordercolorlight='#FFFFFF' bgcolor='#FFFFFF'>")
                    ctSend("  <tr>")
                    ctSend("    <td height='7' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF' colspan='2'>")
                    ctSend("    <span style='vertical-align: middle'>")

                    ' When __Screen_OldCmps is "TRUE", with any letter case and spaces trimmed,
                    ' each field also writes a hidden CmpOld_ copy of its loaded value. Any other
                    ' text turns this off.
                    Dim zv_CmpOldYN As Integer = 0
                    Dim zv_A As String = ValorVariable("__Screen_OldCmps").ToUpper.Trim
                    Select Case zv_A
                        Case "TRUE"
                            zv_CmpOldYN = -1
                        Case "FALSE"
                            zv_CmpOldYN = 0
                        Case Else
                            zv_CmpOldYN = 0
                    End Select

                    Dim DataRow As String = ValorVariable("__Screen_Row") & "·"
                    If Left(DataRow, 1) = "·" Then DataRow = Right(DataRow, Len(DataRow) - 1)
                    Do
                        TableNamePosition = InStr(DataRow, "·")
                        zv_field_name = ""
                        zv_field_name = Left(DataRow, TableNamePosition - 1)
                        DataRow = Right(DataRow, Len(DataRow) - TableNamePosition)
                        ' Label entries show their text from the third character on. The first
                        ' character is "~", and the second is skipped as well.
                        If Left(zv_field_name, 1) = "~" Then
                            ctSend("<span style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;'><font color=#333333>" & Right(zv_field_name, Len(zv_field_name) - 2) & "</font>&nbsp;</span>")
                        Else

                            '''*** SE BUSCA SI TIENE FORMATO HTML ***''
                            TableNamePosition = InStrRev(zv_field_name, ">")
                            Dim zv_Commands As String = ""
                            ' A command prefix has the form "type:label:rest". "::" is filled in
                            ' with the field name as its label, and a field without a prefix
                            ' becomes a plain text field labelled with its own name. Example:
                            ' "@::>Qty" becomes "@:Qty:", giving type "@", label "Qty" and empty
                            ' rest.
                            If TableNamePosition <> 0 Then
                                zv_Commands = Left(zv_field_name, TableNamePosition - 1)
                                zv_field_name = Right(zv_field_name, Len(zv_field_name) - TableNamePosition)
                                zv_Commands = Replace(zv_Commands, "::", ":" & zv_field_name & ":")
                            Else
                                zv_Commands = "=" & ":" & zv_field_name & ":"
                            End If
                            Dim tmp_string As String = "", zv_html_start As String = ""
                            TableNamePosition = InStr(zv_Commands, ":")
                            tmp_string = Left(zv_Commands, TableNamePosition - 1)
                            zv_Commands = Right(zv_Commands, Len(zv_Commands) - TableNamePosition)
                            TableNamePosition = InStr(zv_Commands, ":")
                            zv_html_start = Left(zv_Commands, TableNamePosition - 1)
                            zv_Commands = Right(zv_Commands, Len(zv_Commands) - TableNamePosition)
                            ' The id field is always drawn read-only, whatever type its entry
                            ' declares.
                            If zv_field_name.ToLower = "id" Then tmp_string = "*"

                            ' Display sizes come from the schema stored under this render's name.
                            ' Numeric types use their precision and dates a fixed 30, through the
                            ' same substring tests as the update path.
                            zv_size = CInt(Val(ValorVariable(temp_Screen_Name & "." & zv_field_name & ".size")))
                            If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", ValorVariable(temp_Screen_Name & "." & zv_field_name & ".type"), CompareMethod.Text) <> 0 Then
                                zv_size = CInt(Val(ValorVariable(temp_Screen_Name & "." & zv_field_name & ".numericprecision")))
                            End If

                            If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", ValorVariable(temp_Screen_Name & "." & zv_field_name & ".type"), CompareMethod.Text) <> 0 Then
                                zv_size = 30
                            End If

                            ' Labels are drawn for visible, non-hidden fields, and only when the
                            ' count found at least one row.
                            If (zv_field_name.ToLower <> "id" Or ValorVariable("__Screen_Id_Visible") = "T") And tmp_string.ToUpper <> "H" Then
                                If nrowsQ <> 0 Then
                                    If ValorVariable("__Screen_Fields_Bold") = "T" Then
                                        ctSend("<font color=#333333 style='font-size: 13px;font-family: Courier;'>&nbsp;<b>" & zv_html_start & "</b></font>")
                                    Else
                                        ctSend("<font color=#333333 style='font-size: 13px;font-family: Courier;'>&nbsp;" & zv_html_start & "</font>")
                                    End If
                                End If
                            End If
                            Dim StrCmpValue As String = ""
                            If Not rs.HasRows Then
                                StrCmpValue = ""
                            Else
                                ' Stored line-break markers, both raw and in HTML-entity form, are
                                ' turned back into CRLF before display. The loaded value is also
                                ' published as Cmp_<field>.
                                StrCmpValue = rs(zv_field_name).ToString
                                StrCmpValue = Replace(StrCmpValue, "··[ENTER]··", vbCrLf)
                                StrCmpValue = Replace(StrCmpValue, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)
                            End If

                            AsignaValor(StrCmpValue, "Cmp_" & zv_field_name)

                            ' Fields are drawn only when there is a key and exactly one row.
                            ' Otherwise the screen description is shown and the loop stops at the
                            ' first field entry that is not a label.
                            If CmtoSearch <> "" And nrowsQ = 1 Then
                                Dim StrSelectSp_value As String = ""
                                Dim findQuery_IdVal As Integer = 0
                                Dim findQuery_IdVal_Pos As Integer = 0
                                ' The rest of the commands may start with a pixel width followed
                                ' by "~". Example: "120~SELECT ..." gives a width of 120 and
                                ' leaves "SELECT ..." as the commands.
                                findQuery_IdVal_Pos = InStr(zv_Commands, "~")
                                If findQuery_IdVal_Pos <> 0 Then
                                    findQuery_IdVal = CInt(Val(Left(zv_Commands, findQuery_IdVal_Pos - 1)))
                                    zv_Commands = Right(zv_Commands, Len(zv_Commands) - findQuery_IdVal_Pos)
                                End If
                                Select Case tmp_string.ToUpper
                                    Case "="
                                        If zv_Commands <> "" Then
                                            ctSend("<span style='vertical-align: middle'>")
                                            ' The widget styles and scripts are written the first
                                            ' time any widget field needs them. KendoElement is
                                            ' not reset in this method, so later fields and later
                                            ' calls in the same run do not write them again.
                                            If KendoElement = 0 Then
                                                KendoElement = -1
                                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                                ctSend("<script src='/jquery.min.js'></script>")
                                                ctSend("<script src='/kendo.all.min.js'></script>")
                                            End If
                                            ' Text before "²" is a placeholder title, and the
                                            ' select is 8 pixels wide per title character.
                                            ' Example: "Choose" (6 characters) gives width:48px.
                                            ' Without a title the width is 250px.
                                            TableNamePosition = InStr(zv_Commands, "²")
                                            Dim zv_Title As String = ""
                                            If TableNamePosition <> 0 Then
                                                zv_Title = Left(zv_Commands, TableNamePosition - 1)
                                                zv_Commands = Right(zv_Commands, Len(zv_Commands) - TableNamePosition)
                                            End If
                                            Dim my_Title As String = ""
                                            If zv_Title.Length <> 0 Then
                                                my_Title = "width:" & (zv_Title.Length * 8).ToString.Trim & "px;"
                                            Else
                                                my_Title = "width:250px;"
                                            End If
                                            ctSend("<select placeholder='" & zv_Title & "' id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' style='" & my_Title & " font-family: Courier; font-size: font-size: 13px; vertical-align: top;font-size: 18px; border-style: solid; border-width: 1; background-color:#99CCFF'>")
                                            ' The first option is "Select ...", the placeholder
                                            ' text that the update path turns into 0 for numeric
                                            ' columns. Populate_ValidatedValues fills the
                                            ' remaining options from the commands, with
                                            ' "__cmp_id__" replaced by the current cmp_id, matched
                                            ' without regard to case.
                                            ctSend("<option>Select ...</option>" & vbCrLf)
                                            If DB_Connection_Selected <> 0 Then
                                                Populate_ValidatedValues(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(zv_Commands, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), StrCmpValue)
                                            Else
                                                Populate_ValidatedValues(Replace(zv_Commands, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), StrCmpValue)
                                            End If
                                            ctSend("</select>")
                                            If findQuery_IdVal <> 0 Then
                                                ctSend("<script>var num=$('#Cmp_" & zv_field_name & "').kendoComboBox().data('kendoComboBox');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                            Else
                                                ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoComboBox();</script>")
                                            End If
                                            ctSend("    </span>")
                                        Else
                                            ' The visible size is capped at 68 characters, while
                                            ' maxlength keeps the full column size.
                                            Dim Display_Size_Num As Integer = 0
                                            If zv_size >= 68 Then
                                                Display_Size_Num = 68
                                            Else
                                                Display_Size_Num = zv_size
                                            End If
                                            If findQuery_IdVal <> 0 Then
                                                ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='width: " & findQuery_IdVal & "px;height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                            Else
                                                ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                            End If
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "_"
                                        Dim Display_Size_Num As Integer = 0
                                        If zv_size >= 68 Then
                                            Display_Size_Num = 68
                                        Else
                                            Display_Size_Num = zv_size
                                        End If
                                        If zv_Commands <> "" Then
                                            ' Each validated field gets the next number. One
                                            ' hidden input names the field, and another carries
                                            ' its lookup text, with quotes turned into backticks
                                            ' and the connection prefix added before dEnc_Type2 is
                                            ' applied. The numbering starts at 1 for each call of
                                            ' this method.
                                            I = I + 1
                                            ctSend("<input type='hidden' name='Valida_SP_" & Trim(Str(I)) & "' value='Cmp_" & zv_field_name & "'>")
                                            If DB_Connection_Selected <> 0 Then
                                                ctSend("<input type='hidden' name='Valida_SP_Tabla_" & Trim(Str(I)) & "' value='" & dEnc_Type2(Replace(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(zv_Commands, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), "'", "`"), "01234567890123456789", "01234567890123456789ABC") & "'>")
                                            Else
                                                ctSend("<input type='hidden' name='Valida_SP_Tabla_" & Trim(Str(I)) & "' value='" & dEnc_Type2(Replace(Replace(zv_Commands, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), "'", "`"), "01234567890123456789", "01234567890123456789ABC") & "'>")
                                            End If
                                            If findQuery_IdVal <> 0 Then
                                                ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='width: " & findQuery_IdVal & "px;height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                            Else
                                                ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                            End If

                                        Else
                                            If findQuery_IdVal <> 0 Then
                                                ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='width: " & findQuery_IdVal & "px;height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                            Else
                                                ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                            End If
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "@"
                                        Dim Display_Size_Num As Integer = 0
                                        If zv_size >= 68 Then
                                            Display_Size_Num = 68
                                        Else
                                            Display_Size_Num = zv_size
                                        End If
                                        If KendoElement = 0 Then
                                            KendoElement = -1
                                            ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                            ctSend("<script src='/jquery.min.js'></script>")
                                            ctSend("<script src='/kendo.all.min.js'></script>")
                                        End If
                                        If zv_Commands <> "" Then
                                            I = I + 1
                                            ctSend("<input type='hidden' name='Valida_SP_" & Trim(Str(I)) & "' value='Cmp_" & zv_field_name & "'>")
                                            If DB_Connection_Selected <> 0 Then
                                                ctSend("<input type='hidden' name='Valida_SP_Tabla_" & Trim(Str(I)) & "' value='" & dEnc_Type2(Replace(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(zv_Commands, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), "'", "`"), "01234567890123456789", "01234567890123456789ABC") & "'>")
                                            Else
                                                ctSend("<input type='hidden' name='Valida_SP_Tabla_" & Trim(Str(I)) & "' value='" & dEnc_Type2(Replace(Replace(zv_Commands, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), "'", "`"), "01234567890123456789", "01234567890123456789ABC") & "'>")
                                            End If
                                        End If
                                        ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")

                                        If findQuery_IdVal <> 0 Then
                                            ' The fixed options are written with "=" and turned
                                            ' into ":" by Replace, so the script receives
                                            ' format:'########',decimals:0, a whole-number box.
                                            ctSend("<script>var num=$('#Cmp_" & zv_field_name & "').kendoNumericTextBox({ " & Replace("format='########',decimals=0", "=", ":") & "  }).data('kendoNumericTextBox');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                        Else
                                            ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoNumericTextBox({ " & Replace("format='########',decimals=0", "=", ":") & "  });</script>")
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "-"
                                        If zv_Commands <> "" Then
                                            ctSend("<span style='vertical-align: middle'>")
                                            If KendoElement = 0 Then
                                                KendoElement = -1
                                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                                ctSend("<script src='/jquery.min.js'></script>")
                                                ctSend("<script src='/kendo.all.min.js'></script>")
                                            End If
                                            TableNamePosition = InStr(zv_Commands, "²")
                                            Dim zv_Title As String = ""
                                            If TableNamePosition <> 0 Then
                                                zv_Title = Left(zv_Commands, TableNamePosition - 1)
                                                zv_Commands = Right(zv_Commands, Len(zv_Commands) - TableNamePosition)
                                            End If
                                            Dim my_Title As String = ""
                                            If zv_Title.Length <> 0 Then
                                                my_Title = "width:" & (zv_Title.Length * 8).ToString.Trim & "px;"
                                            Else
                                                my_Title = "width:250px;"
                                            End If

                                            ctSend("<select placeholder='" & zv_Title & "' id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' style='" & my_Title & " font-family: Courier; font-size: font-size: 13px; vertical-align: top;font-size: 18px; border-style: solid; border-width: 1; background-color:#99CCFF'>")
                                            ctSend("<option>Select ...</option>" & vbCrLf)
                                            If DB_Connection_Selected <> 0 Then
                                                Populate_ValidatedValues(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(zv_Commands, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), StrCmpValue)
                                            Else
                                                Populate_ValidatedValues(Replace(zv_Commands, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), StrCmpValue)
                                            End If
                                            ctSend("</select>")
                                            If findQuery_IdVal <> 0 Then
                                                ctSend("<script>var num=$('#Cmp_" & zv_field_name & "').kendoDropDownList().data('kendoDropDownList');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                            Else
                                                ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoDropDownList();</script>")
                                            End If
                                            ctSend("    </span>")
                                        Else
                                            Dim Display_Size_Num As Integer = 0
                                            If zv_size >= 68 Then
                                                Display_Size_Num = 68
                                            Else
                                                Display_Size_Num = zv_size
                                            End If
                                            If findQuery_IdVal <> 0 Then
                                                ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='width: " & findQuery_IdVal & "px;height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                            Else
                                                ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                            End If
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "^" 'Kendo Auto Complete
                                        If zv_Commands <> "" Then
                                            ctSend("<span style='vertical-align: middle'>")
                                            If KendoElement = 0 Then
                                                KendoElement = -1
                                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                                ctSend("<script src='/jquery.min.js'></script>")
                                                ctSend("<script src='/kendo.all.min.js'></script>")
                                            End If
                                            TableNamePosition = InStr(zv_Commands, "²")
                                            Dim zv_Title As String = ""
                                            If TableNamePosition <> 0 Then
                                                zv_Title = Left(zv_Commands, TableNamePosition - 1)
                                                zv_Commands = Right(zv_Commands, Len(zv_Commands) - TableNamePosition)
                                            End If
                                            Dim my_Title As String = ""
                                            If zv_Title.Length <> 0 Then
                                                my_Title = "width:" & (zv_Title.Length * 8).ToString.Trim & "px;"
                                            Else
                                                my_Title = "width:250px;"
                                            End If

                                            ctSend("<input autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " placeholder='" & zv_Title & "' id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' style='" & my_Title & " font-family: Courier; font-size: font-size: 13px; vertical-align: top;font-size: 18px; border-style: solid; border-width: 1; background-color:#99CCFF'>")
                                            ctSend("<script>")
                                            ctSend("var data_" & zv_field_name & " = [")
                                            If DB_Connection_Selected <> 0 Then
                                                Populate_ValidatedValues_Autocomplete(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(zv_Commands, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), StrCmpValue)
                                            Else
                                                Populate_ValidatedValues_Autocomplete(Replace(zv_Commands, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), StrCmpValue)
                                            End If
                                            ctSend("];")

                                            If findQuery_IdVal <> 0 Then
                                                ' With a width given, a filtering dropdown list is
                                                ' built over the same data array. Without one, an
                                                ' autocomplete box is used.
                                                ' Populate_ValidatedValues_Autocomplete writes the
                                                ' array's entries between the brackets.
                                                ctSend("var num=$('#Cmp_" & zv_field_name & "').kendoDropDownList({ dataSource: data_" & zv_field_name & ", filter: 'startswith', placeholder: '" & zv_Title & "', separator: ', ' }).data('kendoDropDownList');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                            Else
                                                ctSend("$('#Cmp_" & zv_field_name & "').kendoAutoComplete({ dataSource: data_" & zv_field_name & ", filter: 'startswith', placeholder: '" & zv_Title & "', separator: ', ' });</script>")
                                            End If
                                            ctSend("    </span>")
                                        Else
                                            Dim Display_Size_Num As Integer = 0
                                            If zv_size >= 68 Then
                                                Display_Size_Num = 68
                                            Else
                                                Display_Size_Num = zv_size
                                            End If
                                            If findQuery_IdVal <> 0 Then
                                                ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='width: " & findQuery_IdVal & "px;height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                            Else
                                                ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                            End If
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "$"
                                        Dim Display_Size_Num As Integer = 0
                                        If zv_size >= 68 Then
                                            Display_Size_Num = 68
                                        Else
                                            Display_Size_Num = zv_size
                                        End If
                                        If KendoElement = 0 Then
                                            KendoElement = -1
                                            ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                            ctSend("<script src='/jquery.min.js'></script>")
                                            ctSend("<script src='/kendo.all.min.js'></script>")
                                        End If
                                        ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")

                                        If findQuery_IdVal <> 0 Then
                                            ctSend("<script>var num=$('#Cmp_" & zv_field_name & "').kendoNumericTextBox({ format: 'c',decimals: 2 }).data('kendoNumericTextBox');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                        Else
                                            ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoNumericTextBox({ format: 'c',decimals: 2 });</script>")
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "%"
                                        Dim Display_Size_Num As Integer = 0
                                        If zv_size >= 68 Then
                                            Display_Size_Num = 68
                                        Else
                                            Display_Size_Num = zv_size
                                        End If
                                        If KendoElement = 0 Then
                                            KendoElement = -1
                                            ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                            ctSend("<script src='/jquery.min.js'></script>")
                                            ctSend("<script src='/kendo.all.min.js'></script>")
                                        End If
                                        ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                        If findQuery_IdVal <> 0 Then
                                            ctSend("<script>var num=$('#Cmp_" & zv_field_name & "').kendoNumericTextBox({ format: 'p2',min: 0, max: 1, step: 0.01,decimals: 4 }).data('kendoNumericTextBox');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                        Else
                                            ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoNumericTextBox({ format: 'p2',min: 0, max: 1, step: 0.01,decimals: 4 });</script>")
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "#"
                                        Dim Display_Size_Num As Integer = 0
                                        If zv_size >= 68 Then
                                            Display_Size_Num = 68
                                        Else
                                            Display_Size_Num = zv_size
                                        End If
                                        If KendoElement = 0 Then
                                            KendoElement = -1
                                            ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                            ctSend("<script src='/jquery.min.js'></script>")
                                            ctSend("<script src='/kendo.all.min.js'></script>")
                                        End If
                                        ' Without commands, a number with two decimals is the
                                        ' default. A second width prefix is read here, because the
                                        ' first one was already taken above, so this only applies
                                        ' when the commands contain another "~".
                                        If zv_Commands = "" Then zv_Commands = "format='######.##',decimals=2"

                                        findQuery_IdVal_Pos = InStr(zv_Commands, "~")

                                        If findQuery_IdVal_Pos <> 0 Then
                                            findQuery_IdVal = CInt(Val(Left(zv_Commands, findQuery_IdVal_Pos - 1)))
                                            zv_Commands = Right(zv_Commands, Len(zv_Commands) - findQuery_IdVal_Pos)
                                        End If

                                        ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' size='" & Display_Size_Num & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                        If findQuery_IdVal <> 0 Then
                                            ' The commands are written as "key=value" pairs, and
                                            ' turning "=" into ":" makes them the widget's option
                                            ' object.
                                            ctSend("<script>var num=$('#Cmp_" & zv_field_name & "').kendoNumericTextBox({ " & Replace(zv_Commands, "=", ":") & "  }).data('kendoNumericTextBox');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                        Else
                                            ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoNumericTextBox({ " & Replace(zv_Commands, "=", ":") & "  });</script>")
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "C"
                                        If findQuery_IdVal <> 0 Then
                                            ctSend("<input autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' type='color' style='width: " & findQuery_IdVal & "px'>")
                                        Else
                                            ctSend("<input autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' type='color'>")
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "D"
                                        If KendoElement = 0 Then
                                            KendoElement = -1
                                            ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                            ctSend("<script src='/jquery.min.js'></script>")
                                            ctSend("<script src='/kendo.all.min.js'></script>")
                                        End If
                                        ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' style='width:110px; font-family: Courier; font-size: 12px; border-style: solid; border-width: 1'>")
                                        If findQuery_IdVal <> 0 Then
                                            ctSend("<script>var num=$('#Cmp_" & zv_field_name & "').kendoDatePicker({ format: '" & zv_Commands & "' }).data('kendoDatePicker');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                        Else
                                            ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoDatePicker({ format: '" & zv_Commands & "' });</script>")
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "T"
                                        If KendoElement = 0 Then
                                            KendoElement = -1
                                            ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                            ctSend("<script src='/jquery.min.js'></script>")
                                            ctSend("<script src='/kendo.all.min.js'></script>")
                                        End If
                                        ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' style='width:100px; font-family: Courier; font-size: 12px; border-style: solid; border-width: 1'>")
                                        If findQuery_IdVal <> 0 Then
                                            ctSend("<script>var num=$('#Cmp_" & zv_field_name & "').kendoTimePicker().data('kendoTimePicker');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                        Else
                                            ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoTimePicker();</script>")
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "N"
                                        If KendoElement = 0 Then
                                            KendoElement = -1
                                            ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                            ctSend("<script src='/jquery.min.js'></script>")
                                            ctSend("<script src='/kendo.all.min.js'></script>")
                                        End If
                                        ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' style='width:190px; font-family: Courier; font-size: 12px; border-style: solid; border-width: 1'>")
                                        If findQuery_IdVal <> 0 Then
                                            ctSend("<script>var num=$('#Cmp_" & zv_field_name & "').kendoDateTimePicker().data('kendoDateTimePicker');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                        Else
                                            ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoDateTimePicker();</script>")
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "M"
                                        If KendoElement = 0 Then
                                            KendoElement = -1
                                            ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                            ctSend("<script src='/jquery.min.js'></script>")
                                            ctSend("<script src='/kendo.all.min.js'></script>")
                                        End If
                                        ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "' maxlength='" & zv_size & "' style='width:150px; font-family: Courier; font-size: 12px; border-style: solid; border-width: 1'>")
                                        If findQuery_IdVal <> 0 Then
                                            ctSend("<script>var num=$('#Cmp_" & zv_field_name & "').kendoDatePicker({ start: 'year', depth: 'year', format: 'MMMM yyyy' }).data('kendoDatePicker');num.wrapper.width('" & findQuery_IdVal & "px');</script>")
                                        Else
                                            ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoDatePicker({ start: 'year', depth: 'year', format: 'MMMM yyyy' });</script>")
                                        End If
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "."
                                        ' The visible checkbox only mirrors the value. Its click
                                        ' handler writes "T" or "F" into the hidden Cmp_ field,
                                        ' which is what gets submitted. A random suffix keeps the
                                        ' handler name and checkbox name unique when several such
                                        ' fields share one page.
                                        StrSelectSp_value = Replace(RandomCod(), "-", "")
                                        ctSend("  <SCRIPT language=JavaScript type=text/javascript>")
                                        ctSend("    function TestCKBox_Active_" & StrSelectSp_value & "()")
                                        ctSend("    {")
                                        ctSend("     document.Seti_" & temp_Screen_Name & "['Cmp_" & zv_field_name & "'].value =")
                                        ctSend("     (document.Seti_" & temp_Screen_Name & "['CheckBox_Active_" & StrSelectSp_value & "'].checked) ? 'T' : 'F';")
                                        ctSend("    }")
                                        ctSend(" </script>")
                                        If StrCmpValue = "T" Then
                                            ctSend("<input autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " type='checkbox' name='CheckBox_Active_" & StrSelectSp_value & "' onclick='TestCKBox_Active_" & StrSelectSp_value & "()' checked>")
                                        Else
                                            ctSend("<input autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " type='checkbox' name='CheckBox_Active_" & StrSelectSp_value & "' onclick='TestCKBox_Active_" & StrSelectSp_value & "()'>")
                                        End If
                                        ctSend("<input type='hidden' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "*"
                                        If zv_field_name.ToLower <> "id" Or ValorVariable("__Screen_Id_Visible") = "T" Then
                                            ' Read-only values are padded with spaces to the
                                            ' column size and then have those spaces replaced by
                                            ' &nbsp;. Example: "ab" at size 5 shows "ab" followed
                                            ' by three &nbsp;. A hidden input still submits the
                                            ' value.
                                            ctSend("<span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;'><font color=#333333>" & Replace(HtmlValue(Left(StrCmpValue & Space(zv_size), zv_size)), " ", "&nbsp;") & "</font>&nbsp;</span>")
                                            ctSend("<input type='hidden' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                            If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                        Else
                                            ctSend("<input type='hidden' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                            If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                        End If
                                    Case "H"
                                        If zv_field_name.ToLower <> "id" Or ValorVariable("__Screen_Id_Visible") = "T" Then
                                            ctSend("<input type='hidden' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                            If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                        Else
                                            ctSend("<input type='hidden' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                            If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                        End If
                                    Case "A"
                                        ctSend("<span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;color=#333333'><a href='" & HtmlValue(StrCmpValue) & "'>" & HtmlValue(StrCmpValue) & "</a></font>&nbsp;</span>")
                                        ctSend("<input type='hidden' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                    Case "~"
                                        ctSend("<span style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;'><font color=#333333>" & Right(zv_field_name, Len(zv_field_name) - 2) & "</font>&nbsp;</span>")
                                    Case "+"
                                        ' Stored line-break markers become plain line feeds inside
                                        ' the text area. The collected script lines remove CR,
                                        ' turn LF into "~[E]~" and "%" into "~[P]~" on that
                                        ' element, just as the submit function does for other
                                        ' fields.
                                        StrCmpValue = Replace(StrCmpValue, "··[ENTER]··", vbLf)
                                        If zv_Commands <> "" Then
                                            ctSend("<br>&nbsp;&nbsp;&nbsp;<textarea spellcheck=false style='font-size: 12px;color: #ffFFFF;background-color:#000000' id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' " & zv_Commands & ">" & HtmlValue(StrCmpValue) & "</textarea>")
                                        Else
                                            ctSend("<br>&nbsp;&nbsp;&nbsp;<textarea spellcheck=false style='font-size: 12px;color: #ffFFFF;background-color:#000000' rows='" & ValorVariable("__Screen_TextAreaRows") & "' id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' cols='" & ValorVariable("__Screen_TextAreaCols") & "'>" & HtmlValue(StrCmpValue) & "</textarea>")
                                        End If
                                        Body_Html_Commands = Body_Html_Commands & " try{ document.getElementById('Cmp_" & zv_field_name & "').value=document.getElementById('Cmp_" & zv_field_name & "').value.replaceAll(String.fromCharCode(13),'');  }catch(e){  } " & vbCrLf
                                        Body_Html_Commands = Body_Html_Commands & " try{ document.getElementById('Cmp_" & zv_field_name & "').value=document.getElementById('Cmp_" & zv_field_name & "').value.replaceAll(String.fromCharCode(10),'~[E]~');  }catch(e){  } " & vbCrLf
                                        Body_Html_Commands = Body_Html_Commands & " try{ document.getElementById('Cmp_" & zv_field_name & "').value=document.getElementById('Cmp_" & zv_field_name & "').value.replaceAll(String.fromCharCode(37),'~[P]~');  }catch(e){  } " & vbCrLf
                                    Case "/"
                                        StrCmpValue = Replace(StrCmpValue, "··[ENTER]··", vbLf)
                                        If KendoElement = 0 Then
                                            KendoElement = -1
                                            ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                            ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")
                                            ctSend("<script src='/jquery.min.js'></script>")
                                            ctSend("<script src='/kendo.all.min.js'></script>")
                                        End If
                                        If zv_Commands <> "" Then
                                            ctSend("<br>&nbsp;&nbsp;&nbsp;<textarea spellcheck=false style='font-size: 12px;color: #ffFFFF;background-color:#000000' id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' " & zv_Commands & ">" & HtmlValue(StrCmpValue) & "</textarea>")
                                        Else
                                            ctSend("<br>&nbsp;&nbsp;&nbsp;<textarea spellcheck=false style='font-size: 12px;color: #ffFFFF;background-color:#000000' rows='" & ValorVariable("__Screen_TextAreaRows") & "' id='Cmp_" & zv_field_name & "' name='Cmp_" & zv_field_name & "' cols='" & ValorVariable("__Screen_TextAreaCols") & "'>" & HtmlValue(StrCmpValue) & "</textarea>")
                                        End If
                                        ctSend("<script>$('#Cmp_" & zv_field_name & "').kendoEditor();</script>")

                                        Body_Html_Commands = Body_Html_Commands & " try{ document.getElementById('Cmp_" & zv_field_name & "').value=document.getElementById('Cmp_" & zv_field_name & "').value.replaceAll(String.fromCharCode(13),'');  }catch(e){  } " & vbCrLf
                                        Body_Html_Commands = Body_Html_Commands & " try{ document.getElementById('Cmp_" & zv_field_name & "').value=document.getElementById('Cmp_" & zv_field_name & "').value.replaceAll(String.fromCharCode(10),'~[E]~');  }catch(e){  } " & vbCrLf
                                        Body_Html_Commands = Body_Html_Commands & " try{ document.getElementById('Cmp_" & zv_field_name & "').value=document.getElementById('Cmp_" & zv_field_name & "').value.replaceAll(String.fromCharCode(37),'~[P]~');  }catch(e){  } " & vbCrLf
                                    Case "&"
                                        StrSelectSp_value = Replace(RandomCod(), "-", "")
                                        ctSend("  <SCRIPT language=JavaScript type=text/javascript>")
                                        ctSend("    function TestCKBox_Active_" & StrSelectSp_value & "()")
                                        ctSend("    {")
                                        ctSend("     document.Seti_" & temp_Screen_Name & "['Cmp_" & zv_field_name & "'].value =")
                                        ctSend("     (document.Seti_" & temp_Screen_Name & "['CheckBox_Active_" & StrSelectSp_value & "'].checked) ? 'T' : 'F';")
                                        ctSend("    }")
                                        ctSend(" </script>")
                                        If StrCmpValue = "T" Then
                                            ctSend("<input autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " type='checkbox' name='CheckBox_Active_" & StrSelectSp_value & "' onclick='TestCKBox_Active_" & StrSelectSp_value & "()' checked>")
                                        Else
                                            ctSend("<input autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " type='checkbox' name='CheckBox_Active_" & StrSelectSp_value & "' onclick='TestCKBox_Active_" & StrSelectSp_value & "()'>")
                                        End If
                                        ctSend("<input type='hidden' name='Cmp_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                        If zv_CmpOldYN <> 0 Then ctSend("<input type='hidden' name='CmpOld_" & zv_field_name & "' value='" & HtmlValue(StrCmpValue) & "'>")
                                        ' The field also gets a file chooser named "imagefield_"
                                        ' followed by the field name, beside the checkbox that
                                        ' holds "T" or "F".
                                        ctSend("  <font style='font-size: 13px;font-family: Courier;'><font color=#333333>&nbsp;Choose A File:&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;</font><input autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " type='file' name='imagefield_" & zv_field_name & "'></font>")
                                End Select

                            Else
                                ' With no single matching row, the screen description replaces the
                                ' fields, and the loop ends there.
                                ctSend("<br><h3><b>" & ValorVariable("__Screen_Description") & "</b><h3><br>")
                                Exit Do
                            End If
                        End If
                        If zv_field_name.ToLower <> "id" Or ValorVariable("__Screen_Id_Visible") = "T" Then
                            ctSend("    <br>")
                        End If
                    Loop While DataRow <> ""

                    ' The collected text-area scripts replace the "~.~.~REPLCHRS~.~.~" marker in
                    ' temp_HtmlResult, followed by a closing brace.
                    temp_HtmlResult = Replace(temp_HtmlResult, "~.~.~REPLCHRS~.~.~", Body_Html_Commands & " }")
                    ctSend("    ")
                    ctSend("    </span>")
                    ctSend("    </td>")
                    ctSend("  </tr>")
                    ctSend("  </table>")
                    FieldName = "id"
                    ' These hidden descriptors are among the names the search actions copy into
                    ' their submit form, so a later search still knows the table, key, search list
                    ' and stored query.
                    ctSend("<input type='hidden' name='Cmp_Hidden_Table_Name' value='" & TableName & "'>")
                    ctSend("<input type='hidden' name='Cmp_Hidden_Table_Key' value='" & FieldName & "'>")
                    ctSend("<input type='hidden' name='Cmp_Hidden_Screen_Search' value='" & Hidden_Screen_Search & "'>")
                    ctSend("<input type='hidden' name='Cmp_Hidden_Find_Query' value='" & System.Net.WebUtility.HtmlEncode(ValorVariable("CSeti_FindQuery")) & "'>")
                    ctSend("  </form>")

                    rs.Close()
                    stmt.Dispose()
                    command.Close()

                    ' The placeholder row exists only while the form is drawn and is deleted right
                    ' after. Its id travels back in the hidden Cmp_Id, and a later post carrying
                    ' NewRecord "T" re-creates the row at that id.
                    If cseti_temp_rowscount <> 0 Then
                        command = New SqlConnection
                        command.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                        command.Open()
                        StrQuery2 = "delete " & TableName & " where id=" & cseti_temp_rowscount
                        Try
                            commandCnt = New SqlCommand(StrQuery2, command)
                            commandCnt.ExecuteNonQuery()
                            commandCnt.Dispose()
                        Catch e As Exception
                            FatalError = -1
                            FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoInsert<br><br>&nbsp;Error:<i>" & e.Message.ToString() & "</i>"
                        End Try
                        command.Close()
                    End If
                Catch e As Exception
                    ' Any failure from the count onward, including a bad display query or a
                    ' missing column, shows the error form with the query text and the error
                    ' message.
                    FatalErrorMessage = "Xbuilder Runtime Error - Query to Retrieve:" & StrQuery & "<br><br><i>&nbsp;" & e.Message.ToString() & "</i>"
                    ShowFormWithError(NewUpdate, ScreenName, FatalErrorMessage)
                End Try
                ' The connection selectors are reset to 0, so code run later in the request does
                ' not inherit this screen's connection.
                MAIN_Db_Connection_Selected = 0
                DB_Connection_Selected = 0
            End If
        End If

    End Sub

End Module
