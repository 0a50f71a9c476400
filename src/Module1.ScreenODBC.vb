Imports System.Data.Odbc

Partial Module Module1

    ''' <summary>
    ''' Shows a data-entry screen for one database table over ODBC and carries out the command
    ''' posted with it. SetiCom selects the command: "1" is an exact search, "2" a substring search,
    ''' "3" a new record, "4" the delete prompt and "4b" the confirmed delete, "5" an update, and
    ''' anything else a blank form. Insert and update finish by re-entering the loop as an exact
    ''' search on the row id, so the code that shows a found record also shows the saved one. A
    ''' count above one hands the query to DisplayODBCList. Otherwise one HTML form is written
    ''' through ctSend, with one widget for each entry of __Screen_Row.
    ''' </summary>
    Sub ScreenODBCShow()
        Dim j As Integer = -1
        Dim _Marquee_Message As String = ""

        ' The random code loses its hyphens because it becomes part of the form name Seti_<code>.
        ' The emitted JavaScript reads that name as document.Seti_<code>, where a hyphen would
        ' parse as a minus. The same code prefixes the per-column schema variables stored for the
        ' form, which keeps them apart from the temp.* names that the update path writes.
        Dim SDest As String = Replace(RandomCod(), "-", "")
        ' SetiCom is rewritten as the method runs: "4b" becomes "4" and "1b" becomes "1", and
        ' insert and update set it to "1b" before looping again. Later tests, such as the ones
        ' made after the count, therefore see the final value rather than the posted one.
        Dim SetiCom As String = ValorVariable("SetiCom")

        ' NewRecord and Cmp_Id come back from the hidden inputs the form writes for a placeholder
        ' row. In that case NewRecord is "T" and Cmp_Id holds the placeholder's negative id.
        Dim NewRecord As String = ValorVariable("NewRecord")
        Dim Cmp_Id As String = ValorVariable("Cmp_Id")

        ' The search column and the sort order go into the SQL text as names, so they keep only name
        ' characters; a find query is taken from the page code, not from the request.
        If ValorVariable("Cseti_FindQuery_Order") Like "*[!A-Za-z0-9_ ,.]*" Then AsignaValor("", "Cseti_FindQuery_Order")
        If FromRequest("CSeti_FindQuery") Then AsignaValor("", "CSeti_FindQuery")

        ' ValidaCount numbers the validated fields of this form from 1. Each "_" or "@" field that
        ' has a definition query takes the next number.
        Dim ValidaCount As Integer = 0

        ' This is set before any early exit, so the delete prompt, the list hand-off and the error
        ' form all leave __Screen_Form as "T".
        AsignaValor("T", "__Screen_Form")

        ' prev is reused throughout as the position returned by the most recent InStr or InStrRev.
        Dim prev As Integer = 0

        Dim TargetPage As String
        ' TargetPage is the requested page, lower-cased, plus the original query string. Example:
        ' PageReq "/Orders" with query "a=1" gives "//orders?a=1", and the Replace below turns it
        ' into "/orders?a=1".
        If ValorVariable("CGI_QUERY_STRING") = "" Then
            TargetPage = "/" & LCase(ValorVariable("PageReq"))
        Else
            TargetPage = "/" & LCase(ValorVariable("PageReq")) & "?" & ValorVariable("CGI_QUERY_STRING")
        End If
        TargetPage = Replace(TargetPage, "//", "/")

        ' This drops the search pair the screen appends to its own links, so following a YES or
        ' Return link does not stack new pairs onto old ones. Example:
        ' "/orders?a=1&CSeti_CmptoSearch=Id&CSeti_TexttoSearch=7" becomes "/orders?a=1", and
        ' "/orders?&CSeti_CmptoSearch=Id&..." becomes "/orders?". The match ignores case.
        prev = InStr(1, TargetPage, "&CSeti_CmptoSearch=", CompareMethod.Text)
        If prev <> 0 Then TargetPage = Left(TargetPage, prev - 1)

        ' *** v1.1.7a
        Dim ScreenTable As String = ""

        ' *** v2.0.1 - Added optional db_connection support
        ScreenTable = ValorVariable("__Screen_TableName_Key")
        ' Both selectors are shared with the rest of the module. They are reset to 0 at the end of
        ' the method, but the early returns (process command, delete prompt, fatal error, list
        ' hand-off) leave them as set here.
        MAIN_Db_Connection_Selected = 0
        DB_Connection_Selected = 0
        Dim tempTN As String = Left(ScreenTable, 3)
        ' The prefix is two characters followed by ':' or '^'. For example, "02:orders" selects
        ' connection 2 and leaves the table "orders". The range test compares strings, so any pair
        ' that sorts between "00" and "99" passes, and Val reads only its leading digits: "1x:"
        ' selects connection 1 and "0a:" selects connection 0.
        If (Right(tempTN, 1) = ":" Or Right(tempTN, 1) = "^") And (Left(tempTN, 2) >= "00" And Left(tempTN, 2) <= "99") Then
            DB_Connection_Selected = Val(Left(tempTN, 2))
            ScreenTable = Right(ScreenTable, Len(ScreenTable) - 3)
        Else
            DB_Connection_Selected = 0
            ' A ':' or '^' in third position is cut off even when the two characters before it
            ' fail the test. Such a prefix falls back to connection 0.
            If Right(tempTN, 1) = ":" Or Right(tempTN, 1) = "^" Then
                ScreenTable = Right(ScreenTable, Len(ScreenTable) - 3)
            End If
        End If
        ' The final delete of a placeholder row opens its connection from this copy, not from
        ' DB_Connection_Selected.
        MAIN_Db_Connection_Selected = DB_Connection_Selected

        ' Text after the first comma is split off as a key name, so "orders,code" leaves the table
        ' "orders". The assignment that follows then sets the key to "Id" in every case, and the
        ' insert, delete and update statements below name the column id directly.
        prev = InStr(ScreenTable, ",", CompareMethod.Binary)
        Dim DefaultFldKey As String = ""
        If prev <> 0 Then
            DefaultFldKey = Right(ScreenTable, Len(ScreenTable) - prev)
            ScreenTable = Left(ScreenTable, prev - 1)
        End If
        DefaultFldKey = "Id"


        Dim IUpdate_Cmp_Id As String = ""
        Dim QueryToCount As String = ""

        ' With the key "Id", this is the posted Cmp_Id value, which is the id of the record the
        ' form was showing. An empty value means no record was on screen.
        IUpdate_Cmp_Id = ValorVariable("Cmp_" & DefaultFldKey)

        ' With a record on screen, the Process command ("6") returns here, before any query runs
        ' or any output is written.
        If IUpdate_Cmp_Id <> "" And SetiCom = "6" Then Exit Sub

        ' Delete takes two requests. The first ("4") only writes this prompt. Its YES link carries
        ' SetiCom=4b with the key and the id, and its Return link carries SetiCom=1 to show the
        ' record again. The page name and id are HTML-encoded because they sit inside
        ' single-quoted href attributes.
        If SetiCom = "4" Then
            ctSend("<br><br><br><br><br><img src='/Question_Mark.png'><br><br><font style='font-size: 20px;font-family: Courier;color=#AAAAAA'>Are you sure you want to delete this record from '" & System.Net.WebUtility.HtmlEncode(ValorVariable("PageReq")) & "' ?<br><br><a href='/" & System.Net.WebUtility.HtmlEncode(ValorVariable("PageReq")) & "?&CSeti_CmptoSearch=" & DefaultFldKey & "&CSeti_TexttoSearch=" & System.Net.WebUtility.HtmlEncode(UrlPart(IUpdate_Cmp_Id)) & "&SetiCom=4b'>YES</a>&nbsp;&nbsp;&nbsp;<a href='/" & System.Net.WebUtility.HtmlEncode(ValorVariable("PageReq")) & "?&CSeti_CmptoSearch=" & DefaultFldKey & "&CSeti_TexttoSearch=" & System.Net.WebUtility.HtmlEncode(UrlPart(IUpdate_Cmp_Id)) & "&SetiCom=1'>Return</a><br><br></font>")
            Exit Sub
        End If


        Dim QueryToRetrieve As String = ""
        Dim Cmp_CSeti_TexttoSearch_Pattern As String = ""
        Dim Cmp_CSeti_CmptoSearch_Pattern As String = ""

        ' bclass stays 0 except after a new-record insert, where it holds the placeholder id. A
        ' nonzero value selects the new-record form and the placeholder delete at the end.
        Dim bclass As Integer = 0

        ' The confirmed delete takes its key and id from the YES link's query. Quotes are doubled
        ' here, as for search text, and the delete undoes the doubling because it binds the id as
        ' a parameter rather than pasting it into SQL.
        If SetiCom = "4b" Then
            SetiCom = "4"
            Cmp_CSeti_TexttoSearch_Pattern = Replace(ValorVariable("CSeti_TexttoSearch"), "'", "''")
            Cmp_CSeti_CmptoSearch_Pattern = ValorVariable("CSeti_CmptoSearch")
            DefaultFldKey = Cmp_CSeti_CmptoSearch_Pattern
            IUpdate_Cmp_Id = Cmp_CSeti_TexttoSearch_Pattern
        End If

        ' The Do loop works as a restartable block. Exit Do at its foot ends a normal pass, and
        ' the insert and update cases use Continue Do to run once more as an exact search on the
        ' new or updated id. The second pass arrives as "1b", which always reaches Exit Do, so at
        ' most two passes happen.
        Do
            ' # SearchQuery calculation...this query is used by combo boxes
            ' # on the declarative section of the screen.

            ' v1.1.4
            If ValorVariable("ProcessOperation") = "T" Or ValorVariable("ProcessAgain") <> "" Then
                ' While a process operation runs or ProcessAgain is set, any command, including
                ' the "1b" re-entry after a save, is replaced by the blank form. The id is set to
                ' "*" so it is non-empty and the record-button block further down is still
                ' written.
                AsignaValor("", "CSeti_TexttoSearch")
                Cmp_CSeti_TexttoSearch_Pattern = ""
                SetiCom = ""
                IUpdate_Cmp_Id = "*"
            End If

            ' "1b" marks the internal re-entry after an insert or update. Clearing the find query
            ' makes the saved row be looked up in the table itself by id, so a find query that
            ' excludes the row cannot drop the count to 0.
            If SetiCom = "1b" Then
                SetiCom = "1"
                AsignaValor("", "CSeti_FindQuery")
            End If

            ' tt is the first name in the __Screen_Search list, trimmed; "name, city" gives
            ' "name". It stands in whenever the posted search column is empty or is not a plain
            ' name.
            Dim tt As String = Trim(ValorVariable("__Screen_Search"))

            prev = InStr(tt, ",", CompareMethod.Binary)
            If prev <> 0 Then tt = Trim(Left(tt, prev - 1))

            Select Case SetiCom
                Case "1"
                    ' Exact search. Single quotes in the search text are doubled because the text
                    ' goes inside N'...'. The search column is kept only if it consists of
                    ' letters, digits and underscores; otherwise tt is used. Example: column
                    ' "city" and text "it's" give "where city=N'it''s' order by city desc". The
                    ' text "*" means no filter.
                    Cmp_CSeti_TexttoSearch_Pattern = Replace(ValorVariable("CSeti_TexttoSearch"), "'", "''")
                    Cmp_CSeti_CmptoSearch_Pattern = ValorVariable("CSeti_CmptoSearch") 'Se debe obtener el primero del Screen_Search

                    If Cmp_CSeti_CmptoSearch_Pattern = "" Then Cmp_CSeti_CmptoSearch_Pattern = tt 'Mod v0.8s
                    If Cmp_CSeti_CmptoSearch_Pattern Like "*[!A-Za-z0-9_]*" Then Cmp_CSeti_CmptoSearch_Pattern = tt

                    ' The key and id now follow the search, so the later steps (the record-button
                    ' test and the one-row re-read) work on the searched column and text.
                    DefaultFldKey = Cmp_CSeti_CmptoSearch_Pattern
                    IUpdate_Cmp_Id = Cmp_CSeti_TexttoSearch_Pattern
                    ' Without a find query, the table is searched directly. If
                    ' Cseti_FindQuery_Order is set (already limited to name characters, spaces,
                    ' commas and dots), it becomes the sort. Otherwise rows are sorted by the
                    ' search column, descending. The count query never sorts.
                    If ValorVariable("CSeti_FindQuery") = "" Then
                        If Cmp_CSeti_TexttoSearch_Pattern = "*" Then
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                ' v2.0.7 - añadido soporte para order by al añadir export en kendo
                                QueryToRetrieve = "Select * from " & ScreenTable & " order by " & ValorVariable("Cseti_FindQuery_Order")
                                QueryToCount = "Select count(*) as n from " & ScreenTable
                            Else
                                QueryToRetrieve = "Select * from " & ScreenTable & " order by " & Cmp_CSeti_CmptoSearch_Pattern & " desc"
                                QueryToCount = "Select count(*) as n from " & ScreenTable
                            End If
                        Else
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                ' v2.0.7 - añadido soporte para order by al añadir export en kendo
                                QueryToRetrieve = "Select * from " & ScreenTable & " where " & Cmp_CSeti_CmptoSearch_Pattern & "=N'" & Cmp_CSeti_TexttoSearch_Pattern & "' order by " & ValorVariable("Cseti_FindQuery_Order")
                                QueryToCount = "Select count(*) as n from " & ScreenTable & " where " & Cmp_CSeti_CmptoSearch_Pattern & "=N'" & Cmp_CSeti_TexttoSearch_Pattern & "'"
                            Else
                                QueryToRetrieve = "Select * from " & ScreenTable & " where " & Cmp_CSeti_CmptoSearch_Pattern & "=N'" & Cmp_CSeti_TexttoSearch_Pattern & "' order by " & Cmp_CSeti_CmptoSearch_Pattern & " desc"
                                QueryToCount = "Select count(*) as n from " & ScreenTable & " where " & Cmp_CSeti_CmptoSearch_Pattern & "=N'" & Cmp_CSeti_TexttoSearch_Pattern & "'"
                            End If
                        End If
                    Else
                        ' Primary FindQuery existent
                        If Cmp_CSeti_TexttoSearch_Pattern = "*" Then
                            ' With a find query, the query is wrapped as a derived table named
                            ' cseti_x, and the filter and default sort refer to its columns
                            ' through that alias. The search column must therefore be one the find
                            ' query returns.
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                ' v2.0.7 - añadido soporte para order by al añadir export en kendo
                                QueryToRetrieve = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by " & ValorVariable("Cseti_FindQuery_Order")
                                QueryToCount = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                            Else
                                QueryToRetrieve = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & " desc"
                                QueryToCount = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                            End If
                        Else
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                ' v2.0.7 - añadido soporte para order by al añadir export en kendo
                                QueryToRetrieve = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & "=N'" & Cmp_CSeti_TexttoSearch_Pattern & "' order by " & ValorVariable("Cseti_FindQuery_Order")
                                QueryToCount = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & "=N'" & Cmp_CSeti_TexttoSearch_Pattern & "'"
                            Else
                                QueryToRetrieve = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & "=N'" & Cmp_CSeti_TexttoSearch_Pattern & "' order by cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & " desc"
                                QueryToCount = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & "=N'" & Cmp_CSeti_TexttoSearch_Pattern & "'"
                            End If
                        End If
                    End If
                ' Substring search, otherwise built the same way as "1". locate(text, column)
                ' gives the 1-based position of the text in the column, or 0 when it is absent, so
                ' "<>0" keeps rows that contain it anywhere. Example: text "ar" is found in
                ' "Maria" at position 2.
                Case "2"
                    Cmp_CSeti_TexttoSearch_Pattern = Replace(ValorVariable("CSeti_TexttoSearch"), "'", "''")
                    Cmp_CSeti_CmptoSearch_Pattern = ValorVariable("CSeti_CmptoSearch") 'Se debe obtener el primero del Screen_Search

                    If Cmp_CSeti_CmptoSearch_Pattern = "" Then Cmp_CSeti_CmptoSearch_Pattern = tt 'Mod v0.8s
                    If Cmp_CSeti_CmptoSearch_Pattern Like "*[!A-Za-z0-9_]*" Then Cmp_CSeti_CmptoSearch_Pattern = tt

                    DefaultFldKey = Cmp_CSeti_CmptoSearch_Pattern
                    IUpdate_Cmp_Id = Cmp_CSeti_TexttoSearch_Pattern
                    If ValorVariable("CSeti_FindQuery") = "" Then
                        If Cmp_CSeti_TexttoSearch_Pattern = "*" Then
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                ' v2.0.7 - añadido soporte para order by al añadir export en kendo
                                QueryToRetrieve = "Select * from " & ScreenTable & " order by " & ValorVariable("Cseti_FindQuery_Order")
                                QueryToCount = "Select count(*) as n from " & ScreenTable
                            Else
                                QueryToRetrieve = "Select * from " & ScreenTable & " order by " & Cmp_CSeti_CmptoSearch_Pattern & " desc"
                                QueryToCount = "Select count(*) as n from " & ScreenTable
                            End If
                        Else
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                ' v2.0.7 - añadido soporte para order by al añadir export en kendo
                                QueryToRetrieve = "Select * from " & ScreenTable & " where locate(N'" & Cmp_CSeti_TexttoSearch_Pattern & "'," & Cmp_CSeti_CmptoSearch_Pattern & ")<>0 order by " & ValorVariable("Cseti_FindQuery_Order")
                                QueryToCount = "Select count(*) as n from " & ScreenTable & " where locate(N'" & Cmp_CSeti_TexttoSearch_Pattern & "'," & Cmp_CSeti_CmptoSearch_Pattern & ")<>0"
                            Else
                                QueryToRetrieve = "Select * from " & ScreenTable & " where locate(N'" & Cmp_CSeti_TexttoSearch_Pattern & "'," & Cmp_CSeti_CmptoSearch_Pattern & ")<>0 order by " & Cmp_CSeti_CmptoSearch_Pattern & " desc"
                                QueryToCount = "Select count(*) as n from " & ScreenTable & " where locate(N'" & Cmp_CSeti_TexttoSearch_Pattern & "'," & Cmp_CSeti_CmptoSearch_Pattern & ")<>0"
                            End If
                        End If
                    Else
                        If Cmp_CSeti_TexttoSearch_Pattern = "*" Then
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                ' v2.0.7 - añadido soporte para order by al añadir export en kendo
                                QueryToRetrieve = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by " & ValorVariable("Cseti_FindQuery_Order")
                                QueryToCount = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                            Else
                                QueryToRetrieve = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & " desc"
                                QueryToCount = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                            End If
                        Else
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                ' v2.0.7 - añadido soporte para order by al añadir export en kendo
                                QueryToRetrieve = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where locate(N'" & Cmp_CSeti_TexttoSearch_Pattern & "',cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & ")<>0 order by " & ValorVariable("Cseti_FindQuery_Order")
                                QueryToCount = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where locate(N'" & Cmp_CSeti_TexttoSearch_Pattern & "',cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & ")<>0"
                            Else
                                QueryToRetrieve = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where locate(N'" & Cmp_CSeti_TexttoSearch_Pattern & "',cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & ")<>0 order by cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & " desc"
                                QueryToCount = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where locate(N'" & Cmp_CSeti_TexttoSearch_Pattern & "',cseti_x." & Cmp_CSeti_CmptoSearch_Pattern & ")<>0"
                            End If
                        End If
                    End If


                Case "3"

                    ' Inserts a placeholder row. Its id is chosen here, the __Screen_NewDefaults
                    ' pairs fill the other columns, and the row is then looked up and shown as
                    ' though a search had found it.
                    Dim tcno As OdbcConnection
                    Dim tcm As OdbcCommand
                    tcno = New OdbcConnection
                    tcno.ConnectionString = DB_Connection_Server(DB_Connection_Selected)

                    tcno.Open()

                    ' __Screen_NewDefaults is a comma list of field=value pairs whose values are
                    ' SQL literals, for example "status='N',qty=0". A comma is appended so the
                    ' loop can cut every piece at a comma, which means values cannot contain
                    ' commas. Every piece needs an '=', or Left is called with length -1 and
                    ' throws; an empty list leaves one empty piece and fails the same way.
                    Dim InsertFields As String = ValorVariable("__Screen_NewDefaults") & ","
                    Dim InsertFieldsA As String = ""
                    Dim InsertFieldsB As String = ""
                    Dim bsFields As String = ""
                    Dim bsValues As String = ""
                    Dim choicefield As String = ""
                    Dim choicevalue As String = ""

                    ' bclass is the id the row is inserted with. After a posted new-record form,
                    ' it is the Cmp_Id sent back. Otherwise it is a random number from
                    ' -110,999,998 to -100,000,000, because the two Int terms reach at most
                    ' 9,999,999 and 999,999. Rnd with a positive argument simply returns the next
                    ' number in its sequence.
                    If NewRecord = "T" Then
                        bclass = Val(Cmp_Id)
                    Else
                        bclass = (-100000000 - Int(Rnd(Timer) * 10000000) - Int(Rnd(Timer) * 1000000))
                    End If

                    ' Example: "status='N',qty=0," gives bsFields "status='N' and qty=0 and ",
                    ' InsertFieldsA "status,qty," and InsertFieldsB "'N',0,". The trailing " and "
                    ' (five characters) and the trailing commas are cut after the loop.
                    Do
                        prev = InStr(InsertFields, ",", CompareMethod.Binary)
                        If prev <> 0 Then
                            bsFields = bsFields & Left(InsertFields, prev - 1) & " and "
                            bsValues = Left(InsertFields, prev - 1)
                            InsertFields = Right(InsertFields, Len(InsertFields) - prev)
                            prev = InStr(bsValues, "=", CompareMethod.Binary)
                            choicefield = Left(bsValues, prev - 1)
                            choicevalue = Right(bsValues, Len(bsValues) - prev)

                            InsertFieldsA = InsertFieldsA & choicefield & ","

                            InsertFieldsB = InsertFieldsB & choicevalue & ","
                        End If
                    Loop While InsertFields <> ""

                    bsFields = Left(bsFields, Len(bsFields) - 5)

                    InsertFieldsA = Left(InsertFieldsA, Len(InsertFieldsA) - 1)

                    InsertFieldsB = Left(InsertFieldsB, Len(InsertFieldsB) - 1)


                    ' Example: Insert into orders (id,status,qty) values (-104523311,'N',0). The
                    ' id column is always listed first, so a defaults list that also names id
                    ' would list it twice.
                    QueryToRetrieve = "Insert into " & ScreenTable & " (id," & InsertFieldsA & ") values (" & bclass & "," & InsertFieldsB & ")"

                    ' With Display_Fatal_Errors on, each statement is echoed into the page before
                    ' it runs, and each error message after it fails.
                    If Display_Fatal_Errors Then ctSend("QueryToInsert=" & QueryToRetrieve & "<br>")
                    Try
                        tcm = New OdbcCommand(QueryToRetrieve, tcno)
                        tcm.ExecuteNonQuery()
                        tcm.Dispose()
                    Catch ex As Exception
                        ' FatalError -1 is VB True, and the later "If FatalError" tests treat any
                        ' nonzero value as an error. When NewRecord is not "T", an insert failure
                        ' skips the lookup below and ends the loop, so ShowFormWithError shows
                        ' this message.
                        FatalError = -1
                        FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoInsert<br><br>&nbsp;Error:<i>" & ex.Message.ToString() & "</i>"
                        If Display_Fatal_Errors Then ctSend("FatalErrorMessage=" & FatalErrorMessage & "<br>")
                    End Try

                    tcno.Close()

                    ' For a posted new-record form, the row just inserted with the sent id is
                    ' filled at once from the posted fields. bclass goes back to 0 so the form
                    ' shown afterwards is an ordinary one, and control jumps into the update code
                    ' shared with "5".
                    If NewRecord = "T" Then
                        bclass = 0
                        GoTo post_Newsinsert
                    End If

                    Dim TCn As OdbcConnection
                    Dim TCmd As OdbcCommand
                    Dim TDr As OdbcDataReader

                    If FatalError = 0 Then
                        Try
                            ' The placeholder is found again by the same field=value conditions
                            ' used as its defaults, so those defaults must single it out. Read
                            ' takes the first row the server returns, with no ordering. Its id is
                            ' then stored as an exact search on "id", and Continue Do shows the
                            ' row.
                            DefaultFldKey = "id"

                            QueryToRetrieve = "Select * from " & ScreenTable & " where " & bsFields


                            If Display_Fatal_Errors Then ctSend("QuerytoFindNew=" & QueryToRetrieve & "<br>")

                            TCn = New OdbcConnection
                            TCn.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                            TCn.Open()

                            TCmd = New OdbcCommand(QueryToRetrieve, TCn)

                            TDr = TCmd.ExecuteReader()

                            ' If no row matches, Read returns false and Item throws. The catch
                            ' turns that into a fatal error.
                            TDr.Read()
                            IUpdate_Cmp_Id = TDr.Item(DefaultFldKey)
                            TDr.Close()
                            TCmd.Dispose()
                            TCn.Close()

                            SetiCom = "1b"

                            AsignaValor(IUpdate_Cmp_Id, "CSeti_TexttoSearch")
                            AsignaValor(DefaultFldKey, "CSeti_CmptoSearch")

                            Continue Do
                        Catch ex As Exception
                            FatalError = -1
                            FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoLocateNew<br><br>&nbsp;Error:<i>" & ex.Message.ToString() & "</i>"
                            If Display_Fatal_Errors Then ctSend("FatalErrorMessage=" & FatalErrorMessage & "<br>")
                        End Try
                    End If

                ' Confirmed delete by id. "?" is a positional ODBC parameter, so the empty
                ' parameter name plays no part. The "''" to "'" replace undoes the doubling done
                ' for "4b". On success the blank form is shown; on failure the loop ends and the
                ' error form is shown.
                Case "4"

                    ' *** v2.0.1 *** Considerate optional db_connection
                    Dim dTCn As OdbcConnection
                    Dim dTcm As OdbcCommand
                    dTCn = New OdbcConnection
                    dTCn.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                    dTCn.Open()

                    DefaultFldKey = "id"
                    Dim dQueryToRetrieve As String = "Delete from " & ScreenTable & " where " & DefaultFldKey & "=?"

                    If Display_Fatal_Errors Then ctSend("QueryToDelete=" & dQueryToRetrieve & "<br>")
                    Try

                        dTcm = New OdbcCommand(dQueryToRetrieve, dTCn)
                        dTcm.Parameters.AddWithValue("", Replace(IUpdate_Cmp_Id, "''", "'"))
                        dTcm.ExecuteNonQuery()
                        dTcm.Dispose()
                    Catch ex As Exception
                        FatalError = -1
                        FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoDelete<br><br>&nbsp;Error:<i>" & ex.Message.ToString() & "</i>"
                        If Display_Fatal_Errors Then ctSend("FatalErrorMessage=" & FatalErrorMessage & "<br>")
                    End Try

                    dTCn.Close()


                    If FatalError = 0 Then GoTo process_post

                Case "5"
                    ' Update. For a record that already exists, control goes straight to the
                    ' shared update code with the id from Cmp_Id. For a posted new-record form, a
                    ' real row is created first, because the placeholder was deleted after its
                    ' form was drawn.
                    If NewRecord <> "T" Then
                        GoTo post_Newsinsert
                    End If

                    Dim TDrqr As OdbcDataReader

                    ' *** v2.0.1 *** Considerate optional db_connection
                    Dim crCTpqr As OdbcConnection
                    Dim crcmdtmp As OdbcCommand
                    Dim crTCn As OdbcConnection

                    ' v0.9.1
                    crCTpqr = New OdbcConnection
                    crCTpqr.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                    crCTpqr.Open()

                    ' The new row is tagged with a random marker in its rowid column, such as
                    ' "0.7055475", and is then found by that marker to learn the id the database
                    ' assigned. Str puts a leading space before positive numbers, hence the Trim,
                    ' and at most 15 characters are kept. The table therefore needs a rowid column
                    ' that accepts this text and an id that the insert leaves to the database.
                    Dim ins_date As String = ""
                    ins_date = Left(Trim(Str(Rnd(Timer))), 15)

                    QueryToRetrieve = "Insert into " & ScreenTable & " (rowid) " & "values ('" & ins_date & "')"

                    If Display_Fatal_Errors Then ctSend("QueryToInsert=" & QueryToRetrieve & "<br>")
                    Try
                        crcmdtmp = New OdbcCommand(QueryToRetrieve, crCTpqr)
                        crcmdtmp.ExecuteNonQuery()
                        crcmdtmp.Dispose()
                    Catch ex As Exception
                        FatalError = -1
                        FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoInsert<br><br>&nbsp;Error:<i>" & ex.Message.ToString() & "</i>"
                        If Display_Fatal_Errors Then ctSend("FatalErrorMessage=" & FatalErrorMessage & "<br>")
                    End Try

                    ' *** v2.0.1 ( Modi??) 2.0.2 - add type name to avoid input conversion error from inserted strings
                    QueryToRetrieve = "Select id from " & ScreenTable & " where rowid='" & ins_date & "'"

                    crcmdtmp = New OdbcCommand(QueryToRetrieve, crCTpqr)


                    TDrqr = crcmdtmp.ExecuteReader()

                    TDrqr.Read()

                    ' If the marker row is not found, Read returns false and Item throws. No Try
                    ' covers this statement, so the exception leaves the method.
                    IUpdate_Cmp_Id = TDrqr.Item("id").ToString()


                    crCTpqr.Close()

' Shared update code, reached from "5" and from a new-record insert. It reads the current row and
' its column schema, builds a parameterised UPDATE from the posted Cmp_<field> values of every
' __Screen_Row entry, and stores a statement that would put back the old values as QueryToRestore.
' It then runs the update and re-enters the loop to show the row.
post_Newsinsert:

                    'here updating is not actually done.
                    ' No se actualizan aqui, sino en la seccion del processpost que se utiliza para el caso de
                    ' que esta seccion no pueda hacerse, en el caso de nvarchars mayores a 8000 por ej.
                    ' y pntext


                    crTCn = New OdbcConnection
                    crTCn.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                    crTCn.Open()

                    DefaultFldKey = "id"

                    ' The reader stays open while the update is built. Its schema gives each
                    ' column's size and type, and its one row, when present, gives the old values
                    ' for QueryToRestore.
                    QueryToRetrieve = "Select * from " & ScreenTable & " where " & DefaultFldKey & "=?"
                    Dim crcm As OdbcCommand = New OdbcCommand(QueryToRetrieve, crTCn)
                    crcm.Parameters.AddWithValue("", IUpdate_Cmp_Id)
                    Dim RowReader As OdbcDataReader = crcm.ExecuteReader()
                    Dim dTb As DataTable
                    dTb = RowReader.GetSchemaTable()

                    ' Column facts are stored under temp.<column>.size, .type, .numericprecision,
                    ' .numericscale and .providertype. The type is the short .NET type name, such
                    ' as Int32, Decimal, String or DateTime, and the type lists below search for
                    ' that name.
                    For Each oRow As DataRow In dTb.Rows
                        ' Display the values in each column.
                        AsignaValor(oRow.Item(dTb.Columns("ColumnSize")).ToString(), "temp." & oRow.Item(dTb.Columns("ColumnName")).ToString() & ".size")
                        AsignaValor(oRow.Item(dTb.Columns("DataType")).Name, "temp." & oRow.Item(dTb.Columns("ColumnName")).ToString() & ".type")
                        AsignaValor(oRow.Item(dTb.Columns("NumericPrecision")).ToString(), "temp." & oRow.Item(dTb.Columns("ColumnName")).ToString() & ".numericprecision")
                        AsignaValor(oRow.Item(dTb.Columns("NumericScale")).ToString(), "temp." & oRow.Item(dTb.Columns("ColumnName")).ToString() & ".numericscale")
                        AsignaValor(oRow.Item(dTb.Columns("ProviderType")).ToString(), "temp." & oRow.Item(dTb.Columns("ColumnName")).ToString() & ".providertype")
                    Next

                    ' __Screen_Row is a "·"-separated list of field entries. A "·" is appended so
                    ' every entry, including the last, ends with one, and a leading "·" is dropped
                    ' so the first entry is not empty. The list must hold at least one entry: an
                    ' empty list leaves an empty string, and the first cut then calls Left with
                    ' length -1.
                    Dim tthis As String = ValorVariable("__Screen_Row") & "·"
                    Dim query As String = ""

                    Dim query_reversed As String = ""

                    ' processing screenrow fields to prepare query string to update fields on table
                    If Left(tthis, 1) = "·" Then tthis = Right(tthis, Len(tthis) - 1)

                    query = "Update " & ScreenTable & " Set "

                    ' Read moves onto the row so its old values can be read. query_reversed is
                    ' started only when the row exists, and each later use of it repeats the
                    ' HasRows test.
                    If RowReader.HasRows = True Then
                        RowReader.Read()
                        query_reversed = "Update " & ScreenTable & " Set "
                    End If

                    Dim writetofield As String = ""
                    Dim writetofield_reversed As String = ""
                    ' UpdateValues holds the parameter values in the same order as the "?" markers
                    ' added to query, with the id appended last for the WHERE clause. ODBC matches
                    ' parameters by position only.
                    Dim UpdateValues As New List(Of Object)

                    Do
                        prev = InStr(tthis, "·", CompareMethod.Binary)

                        Dim cmpfield As String = ""
                        cmpfield = Left(tthis, prev - 1)
                        tthis = Right(tthis, Len(tthis) - prev)

                        ' Entries that start with "~" are comment lines on the form and have no
                        ' column. For the other entries, the column name is whatever follows the
                        ' last ">", so a ">" earlier in the widget definition does no harm.
                        If Left(cmpfield, 1) = "~" Then GoTo NxtCmp
                        'write fields update query string

                        prev = InStrRev(cmpfield, ">", -1, CompareMethod.Binary)
                        If prev <> 0 Then cmpfield = Right(cmpfield, Len(cmpfield) - prev)

                        Dim fldsize As Integer = Val(ValorVariable("temp." & cmpfield & ".size"))

                        ' Single quotes in the posted value are turned into the acute accent "´"
                        ' before saving, so saved text never contains a "'".
                        writetofield = Replace(ValorVariable("Cmp_" & cmpfield), "'", "´")

                        ' Only the part after the first "...|..." marker is saved. Example:
                        ' "12...|...Madrid" has the marker at position 3, so Right takes 15-3-6 =
                        ' 6 characters, which is "Madrid".
                        If InStr(writetofield, "...|...") <> 0 Then writetofield = Right(writetofield, Len(writetofield) - InStr(writetofield, "...|...") - 6)

                        ' Numeric columns are recognised by searching for the type name as a
                        ' substring of this list, ignoring case, so Int32, Decimal and Double all
                        ' match. An empty value, a blank one or a "Select ..." style value (the
                        ' first option of the dropdowns) is saved as 0. An empty stored type name
                        ' also counts as numeric, because InStr returns its start position for an
                        ' empty search string.
                        If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", ValorVariable("temp." & cmpfield & ".type"), CompareMethod.Text) Then
                            fldsize = Val(ValorVariable("temp." & cmpfield & ".numericprecision"))
                            If Trim(writetofield) = "" Or writetofield = "Select ..." Or writetofield = "Seleccionar ..." Or writetofield = "Seleccione ..." Then writetofield = "0"
                            ' The old value goes into QueryToRestore unquoted, or as NULL when the
                            ' column holds DBNull.
                            If RowReader.HasRows = True Then writetofield_reversed = If(IsDBNull(RowReader.Item(cmpfield)), "NULL", RowReader.Item(cmpfield))
                        Else

                            ' Values that IsDate accepts are rewritten as "yyyy-MM-dd HH:mm:ss";
                            ' anything else, including an empty field, is saved as an empty
                            ' string. Other columns are cut to the column size from the schema
                            ' before Replace_Html_Entities runs, and a size of 0 cuts the value to
                            ' nothing.
                            If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DateTimeOffset", ValorVariable("temp." & cmpfield & ".type"), CompareMethod.Text) Then
                                fldsize = 30
                                If IsDate(writetofield) = False Then
                                    writetofield = ""
                                Else
                                    writetofield = CDate(writetofield).ToString("yyyy-MM-dd HH:mm:ss")
                                End If
                            Else
                                writetofield = Replace_Html_Entities(Left(writetofield, fldsize))
                            End If
                            ' Non-numeric old values go into QueryToRestore wrapped as N'...',
                            ' exactly as they were read.
                            If RowReader.HasRows = True Then writetofield_reversed = "N'" & RowReader.Item(cmpfield) & "'"
                        End If

                        DefaultFldKey = "id"
                        ' The id column never appears in the SET list; it is used only in the
                        ' WHERE clause.
                        If cmpfield.ToLower = DefaultFldKey Then GoTo NxtCmp

                        query = query & cmpfield & "=?,"
                        ' Line breaks are stored as the marker "··[ENTER]··". CRLF is replaced
                        ' first and then a lone CR, so each CRLF becomes a single marker; a lone
                        ' LF is kept. The form code turns the marker back into CRLF when it reads
                        ' the row.
                        UpdateValues.Add(Replace(Replace(writetofield, vbCrLf, "··[ENTER]··"), vbCr, "··[ENTER]··"))
                        If RowReader.HasRows = True Then query_reversed = query_reversed & cmpfield & "=" & writetofield_reversed & ","
NxtCmp:
                    Loop While tthis <> ""
                    ' This drops the trailing comma. If every entry is a comment or the id,
                    ' nothing was added, so only the space after "Set" is removed and the
                    ' statement has no assignments. The screen therefore needs at least one field
                    ' besides id.
                    query = Left(query, Len(query) - 1)

                    DefaultFldKey = "id"
                    query = query & " where " & DefaultFldKey & "=?"
                    UpdateValues.Add(IUpdate_Cmp_Id)

                    If RowReader.HasRows = True Then
                        query_reversed = Left(query_reversed, Len(query_reversed) - 1)
                        ' The restore statement embeds the id with its single quotes doubled.
                        ' Without a stored row, QueryToRestore is "F".
                        query_reversed = query_reversed & " where " & DefaultFldKey & "='" & Replace(IUpdate_Cmp_Id, "'", "''") & "'"
                        AsignaValor(query_reversed, "QueryToRestore") ' originally reversed used modif to avoid confusion
                    Else
                        AsignaValor("F", "QueryToRestore")
                    End If
                    crTCn.Close()

                    ' v2.0.7 - agregado el optional db_connection support y eliminado codigo comentado.

                    ' v1.0.3 s
                    crCTpqr = New OdbcConnection
                    ' The update runs on a second connection, opened after the reading connection
                    ' has been closed. CommandTimeout 0 lets it run with no time limit.
                    crCTpqr.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                    crCTpqr.Open()

                    If Display_Fatal_Errors Then ctSend("QueryToUpdate=" & query & "<br>")
                    Try

                        Dim crcmdtmp2 As OdbcCommand = New OdbcCommand(query, crCTpqr)
                        For Each UpdateValue In UpdateValues : crcmdtmp2.Parameters.AddWithValue("", UpdateValue) : Next
                        crcmdtmp2.CommandTimeout = 0
                        crcmdtmp2.ExecuteNonQuery()
                        crcmdtmp2.Dispose()

                        ' The marquee text goes both to the local _Marquee_Message, used for this
                        ' request's header, and to the stored variable of the same name.
                        _Marquee_Message = "Record Updated Successfully !"
                        AsignaValor(_Marquee_Message, "_Marquee_Message")

                    Catch ex As Exception
                        FatalError = -1
                        ' The failing statement is shown with its single quotes turned into
                        ' backticks.
                        FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoUpdate<br><br>Query affected is <br>" & Replace(query, "'", "`") & "<br><br>&nbsp;Error:<i>" & ex.Message.ToString() & "</i>"
                        _Marquee_Message = "Update Operation Failed !"
                        AsignaValor(_Marquee_Message, "_Marquee_Message")
                        If Display_Fatal_Errors Then ctSend("FatalErrorMessage=" & FatalErrorMessage & "<br>")
                    End Try

                    crCTpqr.Close()

                    ' On failure the loop ends, and the error form is shown instead of the row.
                    If FatalError Then Exit Do

                    ' Shows the saved row through an exact search on "id". For a new record,
                    ' IUpdate_Cmp_Id now holds the id the database assigned.
                    SetiCom = "1b"
                    AsignaValor(IUpdate_Cmp_Id, "CSeti_TexttoSearch")
                    AsignaValor(DefaultFldKey, "CSeti_CmptoSearch")
                    Continue Do

                Case Else

' Blank form, also reached after a successful delete. The query is run for its column list, and
' with no matching row every field is drawn empty.
process_post:
                    QueryToRetrieve = "Select * from " & ScreenTable & " where " & DefaultFldKey & "=''"
                    QueryToCount = "Select count(*) as n from " & ScreenTable & " where " & DefaultFldKey & "=''"
                    If Display_Fatal_Errors Then ctSend("LoadInitialForm QuerytoRetrieve=" & QueryToRetrieve & "<br>QuerytoCount=" & QueryToCount & "<br>")

            End Select
            ' Ends the pass; only the Continue Do statements above start another.
            Exit Do
        Loop


        ' Any error from the loop replaces the form with ShowFormWithError and returns.
        If FatalError Then
            ShowFormWithError(SDest, TargetPage, FatalErrorMessage)
            Exit Sub
        End If

        ' total decides the layout. Above 1, the list is shown. Exactly 1 with a search text or
        ' id, editable widgets are drawn. Otherwise the empty descriptive form is drawn. A failing
        ' count query is treated as 0.
        Dim total As Long = 0

        Try
            ' v2.0.1
            Dim bTcn As OdbcConnection
            Dim bTcm As OdbcCommand
            Dim bTDr As OdbcDataReader
            Try
                bTcn = New OdbcConnection
                bTcn.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                bTcn.Open()

                bTcm = New OdbcCommand(QueryToCount, bTcn)
                bTDr = bTcm.ExecuteReader()

                bTDr.Read()
                ' The count is read from the column aliased n in every count query.
                total = bTDr.Item("n")

                bTDr.Close()
                bTcm.Dispose()
                bTcn.Close()
            Catch ex As Exception

                total = 0
            End Try

            ' The list receives the retrieve query with a connection prefix in the "NN:" form
            ' parsed at the top. Connection 3 gives "03:", and connection 12 gives "12:" because
            ' Right keeps the last two characters of "012".
            If total > 1 Then
                If DB_Connection_Selected Then
                    DisplayODBCList(total, Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & QueryToRetrieve, TargetPage)
                Else
                    DisplayODBCList(total, QueryToRetrieve, TargetPage)
                End If
                Exit Sub
            End If


            ' For one match found through a find query, the row is read again from the table
            ' itself, so the form gets every table column rather than only the find query's.
            ' Cseti_FindQuery_Display, when set, is added as an extra WHERE condition. With the
            ' text "*" and no condition, the whole table is selected and the first row returned is
            ' shown.
            If total = 1 Then
                If ValorVariable("CSeti_FindQuery") <> "" Then
                    If SetiCom = "1" Then
                        If ValorVariable("Cseti_FindQuery_Display") = "" Then
                            If Cmp_CSeti_TexttoSearch_Pattern = "*" Then
                                QueryToRetrieve = "Select * from " & ScreenTable
                            Else
                                QueryToRetrieve = "Select * from " & ScreenTable & " where " & Cmp_CSeti_CmptoSearch_Pattern & "=N'" & Cmp_CSeti_TexttoSearch_Pattern & "'"
                            End If
                        Else
                            If Cmp_CSeti_TexttoSearch_Pattern = "*" Then
                                QueryToRetrieve = "Select * from " & ScreenTable & " where " & ValorVariable("Cseti_FindQuery_Display")
                            Else
                                QueryToRetrieve = "Select * from " & ScreenTable & " where " & Cmp_CSeti_CmptoSearch_Pattern & "=N'" & Cmp_CSeti_TexttoSearch_Pattern & "' and " & ValorVariable("Cseti_FindQuery_Display")
                            End If
                        End If
                    End If

                    If SetiCom = "2" Then
                        If ValorVariable("Cseti_FindQuery_Display") = "" Then
                            If Cmp_CSeti_TexttoSearch_Pattern = "*" Then
                                QueryToRetrieve = "Select * from " & ScreenTable
                            Else
                                QueryToRetrieve = "Select * from " & ScreenTable & " where locate(N'" & Cmp_CSeti_TexttoSearch_Pattern & "'," & Cmp_CSeti_CmptoSearch_Pattern & ")<>0"
                            End If
                        Else
                            If Cmp_CSeti_TexttoSearch_Pattern = "*" Then
                                QueryToRetrieve = "Select * from " & ScreenTable & " where " & ValorVariable("Cseti_FindQuery_Display")
                            Else
                                QueryToRetrieve = "Select * from " & ScreenTable & " where locate(N'" & Cmp_CSeti_TexttoSearch_Pattern & "'," & Cmp_CSeti_CmptoSearch_Pattern & ")<>0 and " & ValorVariable("Cseti_FindQuery_Display")
                            End If
                        End If
                    End If
                End If
            End If

            Dim cmDtl As OdbcCommand
            Dim tbDtl As DataTable
            Dim driver As OdbcDataReader

            ' v2.0.1
            Dim cnptr As OdbcConnection

            ' The retrieve query runs once more, this time for the form. Its column schema is
            ' stored under <SDest>.<column>.*, apart from the temp.* names of the update path.
            cnptr = New OdbcConnection
            cnptr.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
            cnptr.Open()

            cmDtl = New OdbcCommand(QueryToRetrieve, cnptr)
            driver = cmDtl.ExecuteReader()
            tbDtl = driver.GetSchemaTable()

            prev = 0

            For Each oRow As DataRow In tbDtl.Rows
                ' Display the values in each column.

                AsignaValor(oRow.Item(tbDtl.Columns("ColumnSize")).ToString(), SDest & "." & oRow.Item(tbDtl.Columns("ColumnName")).ToString() & ".size")
                AsignaValor(oRow.Item(tbDtl.Columns("DataType")).Name, SDest & "." & oRow.Item(tbDtl.Columns("ColumnName")).ToString() & ".type")
                AsignaValor(oRow.Item(tbDtl.Columns("NumericPrecision")).ToString(), SDest & "." & oRow.Item(tbDtl.Columns("ColumnName")).ToString() & ".numericprecision")
                AsignaValor(oRow.Item(tbDtl.Columns("NumericScale")).ToString(), SDest & "." & oRow.Item(tbDtl.Columns("ColumnName")).ToString() & ".numericscale")
                AsignaValor(oRow.Item(tbDtl.Columns("ProviderType")).ToString(), SDest & "." & oRow.Item(tbDtl.Columns("ColumnName")).ToString() & ".providertype")
            Next

            ' Only the first row is used. With no row, Read returns false and every field below is
            ' drawn empty.
            driver.Read()

            ' rowid is optional. When the column is absent or no row was read, Item throws and the
            ' empty string is kept.
            Dim CurrentCmp_RowId As String = ""
            Try
                CurrentCmp_RowId = driver.Item("rowid").ToString()
            Catch ex As Exception
                ' IGNORAR ESTA LINEA SI NO EXISTE RROWID EN EL OBJETO CONSULTADO
            End Try
            AsignaValor(CurrentCmp_RowId, "Cmp_RowId")

            Dim finalquerystring As String = ""

            ' The form posts to the page path without the query string, so "/orders?a=1" posts to
            ' "/orders".
            If InStr(TargetPage, "?", CompareMethod.Binary) <> 0 Then
                finalquerystring = Left(TargetPage, InStr(TargetPage, "?", CompareMethod.Binary) - 1)
            Else
                finalquerystring = TargetPage
            End If

            ' After this point, only the error form in the catch below still uses TargetPage.
            TargetPage = Replace(TargetPage, "?&", "?")


            ' The form name and id both use SDest. The buttons' script finds the form with
            ' getElementById, and the checkbox scripts find it through document.Seti_<SDest>.
            ctSend(" <form name=Seti_" & SDest & " autocomplete='false' id='Seti_" & SDest & "' enctype='text/plain' method=POST action='" & finalquerystring & "'>")
            ' The hidden SetiCom starts empty; the button script fills in the action number before
            ' posting.
            ctSend("  <input type='hidden' name='SetiCom'>")
            ctSend("  <input type='hidden' name='RowId' value='" & CurrentCmp_RowId & "'>")


            ' A placeholder row sends NewRecord=T with its id, so the next Update takes the
            ' insert-then-update path. A form shown right after a new record was saved sends
            ' Update_NewRecord and Update_Cmp_Id instead, and does not send NewRecord.
            If bclass <> 0 Then
                ctSend("  <input type='hidden' name='NewRecord' value='T'>")
                ctSend("  <input type='hidden' name='Cmp_Id' value='" & Trim(Str(bclass)) & "'>")
            Else
                If NewRecord = "T" Then
                    ctSend("  <input type='hidden' name='Update_NewRecord' value='T'>")
                    ctSend("  <input type='hidden' name='Update_Cmp_Id' value='" & Cmp_Id & "'>")
                End If
            End If

            ctSend(" <script language='JavaScript'>")

            ' b64EncodeUnicode turns the string into percent-encoded UTF-8 and each %XX back into
            ' one character with that byte value, which btoa accepts. b64DecodeUnicode runs the
            ' steps in reverse.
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


            ' replaceAll builds a global RegExp from its first argument, so that argument is a
            ' pattern, not plain text. The callers pass carriage return, line feed and "%" (codes
            ' 13, 10 and 37), none of which is special in a pattern.
            ctSend(" String.prototype.replaceAll = function (find, replace) { ")
            ctSend("     var str = this; ")
            ctSend("     return str.replace(new RegExp(find, 'g'), replace); ")
            ctSend(" }; ")

            ' Update (5) and the two searches (1, 2) copy fields into a new hidden form, set
            ' SetiCom to the action number and post that form. Every other action sets SetiCom on
            ' the page form and posts the page form itself. Update copies every named field. The
            ' searches copy only the search inputs and the hidden table, key and query fields, so
            ' edited values are not sent with a search.
            ctSend(" function doSubmitSetiScreenShow(theForm, action)" & vbCrLf)
            ctSend(" {" & vbCrLf)
            ctSend("   var myForm = document.getElementById(theForm);" & vbCrLf)
            ctSend("   if ((action==5)||(action==1)||(action==2)) {" & vbCrLf)

            ctSend("     var f;" & vbCrLf)
            ctSend("     f = document.createElement('form');" & vbCrLf)
            ctSend("     f.setAttribute('enctype','text/plain');" & vbCrLf)
            ctSend("     f.setAttribute('method','post');" & vbCrLf)
            ctSend("     f.setAttribute('action','" & finalquerystring & "');" & vbCrLf)

            ctSend("     for (var j = 0; j < myForm.elements.length; j++) {    " & vbCrLf)
            ctSend("       var i = document.createElement('input');" & vbCrLf)
            ctSend("       i.setAttribute('type','hidden');" & vbCrLf)
            ctSend("       var fieldname;" & vbCrLf)
            ctSend("       try {" & vbCrLf)
            ctSend("         fieldname=myForm.elements[j].getAttribute('name');" & vbCrLf)
            ctSend("       }  catch(err) { fieldname=''; }" & vbCrLf)
            ' Elements without a name give null from getAttribute, and the null tests below skip
            ' them.
            ctSend("       if (fieldname!='') {" & vbCrLf)
            ctSend("         if (action==5) {" & vbCrLf)
            ctSend("         if (fieldname!=null) {" & vbCrLf)
            ctSend("           console.log('fieldname='+fieldname);" & vbCrLf)
            ctSend("           i.setAttribute('name',fieldname);" & vbCrLf)
            ctSend("           var fieldvalue;" & vbCrLf)
            ctSend("           try {" & vbCrLf)
            ctSend("             fieldvalue=myForm.elements[j].value;" & vbCrLf)
            ctSend("           }" & vbCrLf)
            ctSend("           catch(err) {" & vbCrLf)
            ' If reading .value throws, the text of the selected option is used instead; if that
            ' also fails, an empty value is sent.
            ctSend("             try {" & vbCrLf)
            ctSend("               fieldvalue=myForm.elements[j].options[myForm.elements[j].selectedIndex].text;" & vbCrLf)
            ctSend("             } catch(err) { fieldvalue='';  }" & vbCrLf)
            ctSend("           }" & vbCrLf)
            ' The copied SetiCom gets the action number, whatever the page form held.
            ctSend("           if (fieldname=='SetiCom') { fieldvalue=action.toString(); }" & vbCrLf)
            ctSend("           var x=false;")
            ctSend("           try {")
            ' A value is sent as it is only if it reads back unchanged as a number; anything else
            ' is sent as "~~BASE64~~" followed by its base64 text. "42" stays "42". "4.50" reads
            ' back as "4.5", which differs, so it is encoded. "Madrid" gives NaN and is encoded.
            ctSend("             x=String(parseFloat(fieldvalue))!=fieldvalue.trim();")
            ctSend("             if ( x ) {")
            ctSend("               fieldvalue='~~BASE64~~'+window.b64EncodeUnicode(fieldvalue);")
            ctSend("             }")
            ctSend("           }")
            ctSend("           catch(err) { }")
            ctSend("           console.log('     value='+fieldvalue);" & vbCrLf)
            ctSend("           i.setAttribute('value',fieldvalue);" & vbCrLf)
            ' After that, CR is removed, LF becomes "~[E]~" and "%" becomes "~[P]~". Base64 text
            ' contains none of these characters, so the replacements only affect values that were
            ' not encoded.
            ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(13),'');  }catch(e){  } " & vbCrLf)
            ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(10),'~[E]~');  }catch(e){  } " & vbCrLf)
            ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(37),'~[P]~');  }catch(e){  } " & vbCrLf)
            ctSend("           f.appendChild(i);" & vbCrLf)
            ctSend("         }" & vbCrLf)
            ctSend("         }" & vbCrLf)
            ctSend("         if ((action==1) || (action==2)) {" & vbCrLf)
            ctSend("         if (fieldname!=null) {" & vbCrLf)
            ctSend("         if ((fieldname=='CSeti_CmptoSearch') || (fieldname=='CSeti_TexttoSearch') ||  (fieldname=='SetiCom') ||  (fieldname=='id') ||  (fieldname=='Cmp_Id') ||  (fieldname=='Cmp_Hidden_Table_Name') ||  (fieldname=='Cmp_Hidden_Table_Key') ||  (fieldname=='Cmp_Hidden_Screen_Search') ||  (fieldname=='Cmp_Hidden_Find_Query') ) {" & vbCrLf)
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
            ctSend("             x=String(parseFloat(fieldvalue))!=fieldvalue.trim();")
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
            ' The built form is attached to the body before submit, since browsers submit only
            ' forms that are part of the document.
            ctSend("     document.getElementsByTagName('body')[0].appendChild(f);" & vbCrLf)
            ctSend("     f.submit();" & vbCrLf)
            ctSend("   } else {" & vbCrLf)
            ' For the other actions, the page form itself is posted with its fields as typed.
            ctSend("           myForm.SetiCom.value = action;")
            ctSend("           myForm.submit();")
            ctSend("   }" & vbCrLf)
            ctSend(" }" & vbCrLf)

            ' replace_chars_in_updated_fields collects, for each textarea and editor field,
            ' statements that apply the same CR, LF and "%" replacements to that field. They are
            ' placed into the output after the field loop.
            Dim replace_chars_in_updated_fields As String = ""

            ctSend(" </script>" & vbCrLf)

            ctSend(" <script language='Javascript'> ")

            ' funciones para validar campos numericos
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

            ctSend(" function isNumeric(val,action)")
            ' isNumeric checks only for action 5 and accepts anything for the other actions. On
            ' failure, the field turns yellow and the message names it by the part of its name
            ' after the last "_". For "Cmp_qty", the length is 7 and the last "_" is at 4, so the
            ' last 3 characters, "qty", are shown.
            ctSend("   { if (action!=5) {return(true);} var isNumber = parseFloat(val.value,10)==(val.value*1);")
            ctSend("     if (isNumber==false)")
            ctSend("          {")
            ctSend("             var abc = val.name; res=Len(abc) - InStrRev(abc,'_',1);")
            ctSend("             val.style.backgroundColor='#ffff99';")
            ctSend("             alert( Right(abc,res) + ' must be a valid numeric value. Valid digits: 0123456789-.');")
            ctSend("          } else {val.style.backgroundColor='#ffffff';}")
            ctSend("    return(isNumber);")
            ctSend("    } </script>")


            ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse;font-size: 14px;font-family: Arial, Helvetica, sans-serif;' bordercolor='#111111' id='Table5' height='1' bordercolorlight='#FFFFFF' bgcolor='#FFFFFF'>")
            ctSend("  <tr>")
            ctSend("    <td height='27' >")
            ' The title is written into the page as stored.
            ctSend("      <p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & ValorVariable("__Screen_Title") & "</b> </font>&nbsp;</p>")
            ctSend("    </td>")
            ctSend("  </tr>")
            ctSend("  <tr>")
            ctSend("    <td height='27' bgcolor='#7B9CCE' valign='bottom'>")
            ctSend("    <font style='font-size: 11px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;")

            ' A comma is appended so each command, including the last, can be matched as "Name,":
            ' "Find,New,Update" becomes "Find,New,Update,". The match ignores case, and "Find,"
            ' does not match inside "FindSp,".
            Dim ScnCmnds As String = ValorVariable("__Screen_Commands") & ","

            ' Each button posts the form through doSubmitSetiScreenShow with its action number:
            ' Find 1, FindSp 2, New 3, Delete 4, Update 5, Process 6, Next 7, Previous 8. During a
            ' process operation, each button is drawn as a plain image with no link. Each image's
            ' NAME is the key the hover handlers use in document.images. Find, FindSp and New are
            ' left out while a placeholder row is shown.
            If (InStr(1, ScnCmnds, "Find,", CompareMethod.Text) <> 0) And (bclass = 0) Then
                If (ValorVariable("ProcessOperation") = "T") Then
                    ctSend("<IMG border=0 NAME=ENBLI SRC=""/find.gif"" width='59' height='19'>&nbsp;")
                Else
                    ctSend("<A href='javascript:doSubmitSetiScreenShow(""Seti_" & SDest & """,1)' ONMOUSEOVER=""document.images.ENBLI.src='/find2.gif'"" ONMOUSEOUT=""document.images.ENBLI.src='/find.gif'""><IMG border=0 NAME=ENBLI SRC=""/find.gif"" width='59' height='19'></A>&nbsp;")
                End If
            End If

            If (InStr(1, ScnCmnds, "FindSp,", CompareMethod.Text) <> 0) And (bclass = 0) Then
                If (ValorVariable("ProcessOperation") = "T") Then
                    ctSend("<IMG border=0 NAME=UIQVZ SRC=""/findsp.gif"" width='59' height='19'>&nbsp;")
                Else
                    ctSend("<A href='javascript:doSubmitSetiScreenShow(""Seti_" & SDest & """,2)' ONMOUSEOVER=""document.images.UIQVZ.src='/findsp2.gif'"" ONMOUSEOUT=""document.images.UIQVZ.src='/findsp.gif'""><IMG border=0 NAME=UIQVZ SRC=""/findsp.gif"" width='59' height='19'></A>&nbsp;")
                End If
            End If

            If (InStr(1, ScnCmnds, "New,", CompareMethod.Text) <> 0) And (bclass = 0) Then

                If (ValorVariable("ProcessOperation") = "T") Then
                    ctSend("<IMG border=0 NAME=VAGOC SRC=""/new.gif"" width='59' height='19'>&nbsp;")
                Else
                    ctSend("<A href='javascript:doSubmitSetiScreenShow(""Seti_" & SDest & """,3)' ONMOUSEOVER=""document.images.VAGOC.src='/new2.gif'"" ONMOUSEOUT=""document.images.VAGOC.src='/new.gif'""><IMG border=0 NAME=VAGOC SRC=""/new.gif"" width='59' height='19'></A>&nbsp;")
                End If
            End If

            ' These buttons appear only when a search text or id is set. While a placeholder row
            ' is shown, Update is the only one of them, together with a link to "/".
            If IUpdate_Cmp_Id <> "" Then
                If (InStr(1, ScnCmnds, "Delete,", CompareMethod.Text) <> 0) And (bclass = 0) Then

                    If (ValorVariable("ProcessOperation") = "T") Then
                        ctSend("<IMG border=0 NAME=PPILA SRC=""/delete.gif"" width='59' height='19'>&nbsp;")
                    Else
                        ctSend("<A href='javascript:doSubmitSetiScreenShow(""Seti_" & SDest & """,4)' ONMOUSEOVER=""document.images.PPILA.src='/delete2.gif'"" ONMOUSEOUT=""document.images.PPILA.src='/delete.gif'""><IMG border=0 NAME=PPILA SRC=""/delete.gif"" width='59' height='19'></A>&nbsp;")
                    End If
                End If

                If (InStr(1, ScnCmnds, "Update,", CompareMethod.Text) <> 0) Then

                    If (ValorVariable("ProcessOperation") = "T") Then
                        ctSend("<IMG border=0 NAME=LVZIW SRC=""/update.gif"" width='59' height='19'>&nbsp;")
                    Else
                        ctSend("<A href='javascript:doSubmitSetiScreenShow(""Seti_" & SDest & """,5)' ONMOUSEOVER=""document.images.LVZIW.src='/update2.gif'"" ONMOUSEOUT=""document.images.LVZIW.src='/update.gif'""><IMG border=0 NAME=LVZIW SRC=""/update.gif"" width='59' height='19'></A>&nbsp;")
                    End If
                End If


                If (InStr(1, ScnCmnds, "Process,", CompareMethod.Text) <> 0) And (bclass = 0) Then

                    If (ValorVariable("ProcessOperation") = "T") Then
                        ctSend("<IMG border=0 NAME=PPZIW SRC=""/process.gif"" width='59' height='19'>&nbsp;")
                    Else
                        ctSend("<A href='javascript:doSubmitSetiScreenShow(""Seti_" & SDest & """,6)' ONMOUSEOVER=""document.images.PPZIW.src='/process2.gif'"" ONMOUSEOUT=""document.images.PPZIW.src='/process.gif'""><IMG border=0 NAME=PPZIW SRC=""/process.gif"" width='59' height='19'></A>&nbsp;")
                    End If
                End If

                If (InStr(1, ScnCmnds, "Previous,", CompareMethod.Text) <> 0) And (bclass = 0) Then

                    If (ValorVariable("ProcessOperation") = "T") Then
                        ctSend("<IMG border=0 NAME=UIQVZb SRC=""/previous.gif"" width='59' height='19'>&nbsp;")
                    Else
                        ctSend("<A href='javascript:doSubmitSetiScreenShow(""Seti_" & SDest & """,8)' ONMOUSEOVER=""document.images.UIQVZb.src='/previous2.gif'"" ONMOUSEOUT=""document.images.UIQVZb.src='/previous.gif'""><IMG border=0 NAME=UIQVZb SRC=""/previous.gif"" width='59' height='19'></A>&nbsp;")
                    End If
                End If

                If (InStr(1, ScnCmnds, "Next,", CompareMethod.Text) <> 0) And (bclass = 0) Then

                    If (ValorVariable("ProcessOperation") = "T") Then
                        ctSend("<IMG border=0 NAME=UIQVZa SRC=""/next.gif"" width='59' height='19'>&nbsp;")
                    Else
                        ctSend("<A href='javascript:doSubmitSetiScreenShow(""Seti_" & SDest & """,7)' ONMOUSEOVER=""document.images.UIQVZa.src='/next2.gif'"" ONMOUSEOUT=""document.images.UIQVZa.src='/next.gif'""><IMG border=0 NAME=UIQVZa SRC=""/next.gif"" width='59' height='19'></A>&nbsp;")
                    End If
                End If

                If (bclass <> 0) Then
                    ctSend("<A href='/'")
                    ctSend("ONMOUSEOVER=""document.images.YBHVQ.src='/home2.gif'"" ")
                    ctSend("ONMOUSEOUT=""document.images.YBHVQ.src='/home.gif'""")
                    ctSend("><IMG border=0 NAME=YBHVQ SRC='/home.gif' width='59' height='19'></A>")
                End If
            End If
            ctSend("&nbsp;&nbsp;</font>")

            ' v2.0.7
            If ValorVariable("__Screen_Marquee") = "T" Then
                ' In this method, _Marquee_Message is set only by the update, so on other requests
                ' the marquee is empty.
                ctSend("&nbsp;&nbsp;&nbsp;<marquee width=200 style='font-size: 12px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF' loop='1' scrolldelay='0' scrollamount='10'>" & _Marquee_Message & "</marquee>")
            End If
            ctSend("  </tr>")

            Dim ctsearchval As String = ""
            ' The search bar appears only on ordinary forms. Its dropdown lists the names from
            ' __Screen_Search, and its text box starts at "*", which searches everything.
            If bclass = 0 Then

                ctSend("  <tr>")
                ctSend("    <td height='1' bgcolor='#7B9CCE' valign='bottom'>           ")
                ctSend("       <Table width=685px style='border-collapse: collapse;font-size: 14px;font-family: Arial, Helvetica, sans-serif;'>")


                Dim pattern As String = ValorVariable("__Screen_Search") 'nombre de campo
                ctsearchval = pattern
                If pattern <> "" Then
                    ctSend("         <tr><td valign='top' height='1'>")
                    ctSend("         <select size='1' name='CSeti_CmptoSearch' id='CSeti_CmptoSearch' style='font-family: Courier; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 2; border-color:#DDDDDD; background-color:#FFFFFF; height: 28px'>")

Next_Cmp:
                    ' The label loop emits one option for each comma-separated name. Names are not
                    ' trimmed here, unlike tt.
                    prev = InStr(pattern, ",", CompareMethod.Binary)
                    If prev <> 0 Then
                        ctSend("           <option>" & Left(pattern, prev - 1) & "</option>")
                        pattern = Right(pattern, Len(pattern) - prev)
                        GoTo Next_Cmp
                    End If
                    ctSend("           <option>" & pattern & "</option>")
                    ctSend("         </select>")

                    ' The text box starts readonly and becomes editable on its first focus.
                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" name='CSeti_TexttoSearch' id='CSeti_TexttoSearch' value='*' size='30' style='font-family: Courier; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 0; background-color:#7B9CCE'><br><br>")
                    ctSend("         </td>")
                    ctSend("         </tr>")
                End If
                ctSend("       </Table>")
                ctSend("    </td>")
                ctSend("  </tr>")
            End If

            ctSend("  </table>")

            ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse;font-size: 14px;font-family: Arial, Helvetica, sans-serif;' bordercolor='#111111' id='Table5' height='1' bordercolorlight='#FFFFFF' bgcolor='#FFFFFF'>")

            ctSend("  <tr>")
            ctSend("    <td height='7' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF' colspan='2'>")
            ctSend("    <span style='vertical-align: middle'>")

            ' *** v2.0.1 *** To avoid void forms after inserting ***
            Dim oldcmps As Integer = 0
            ' "TRUE" stores True, which is -1 as an Integer; any other setting gives 0. When the
            ' value is nonzero, each field also gets a hidden CmpOld_<field> holding the value as
            ' it was loaded.
            Select Case ValorVariable("__Screen_OldCmps").ToUpper().Trim()
                Case "TRUE" : oldcmps = True
                Case "FALSE" : oldcmps = False
                Case Else : oldcmps = 0
            End Select

            ' This is the same "·" list as in the update path and has the same needs: at least one
            ' entry, and comment entries at least two characters long.
            Dim ocmp As String = ValorVariable("__Screen_Row") & "·"

            If Left(ocmp, 1) = "·" Then ocmp = Right(ocmp, Len(ocmp) - 1)

            Do
                prev = InStr(ocmp, "·", CompareMethod.Binary)

                Dim cmpfield As String = ""

                cmpfield = Left(ocmp, prev - 1)

                ocmp = Right(ocmp, Len(ocmp) - prev)

                Dim ipattern As String
                Dim id_choice_string As String
                Dim tcmptoassign As String
                Dim ipatterntype As String
                Dim current_field_size As Integer
                Dim choice_option_searching As String
                Dim checkbox_code As String

                If Left(cmpfield, 1) = "~" Then GoTo Add_comment
                'write fields

                prev = InStrRev(cmpfield, ">", -1, CompareMethod.Binary)
                ' An entry has the form "pattern:label:definition>field". Without a ">", it is
                ' just the field name and becomes "=:field:", a text input labelled with its own
                ' name. A "::" in the prefix is filled with the field name, so "=::>name" gives
                ' pattern "=" and label "name". Example: "-:City:select id,name from
                ' cities>city_id" gives pattern "-", label "City", definition "select id,name from
                ' cities" and field "city_id". Only the first two colons split the entry, so the
                ' definition may contain more.
                id_choice_string = ""
                If prev <> 0 Then
                    id_choice_string = Left(cmpfield, prev - 1)
                    cmpfield = Right(cmpfield, Len(cmpfield) - prev)
                    id_choice_string = Replace(id_choice_string, "::", ":" & cmpfield & ":")
                Else
                    id_choice_string = "=:" & cmpfield & ":"
                End If

                ipattern = ""

                tcmptoassign = ""
                ipatterntype = ""


                'esta rutina asigna los pattern a buscar a nivel de la row
                prev = InStr(id_choice_string, ":", CompareMethod.Binary)
                ipattern = Left(id_choice_string, prev - 1)
                id_choice_string = Right(id_choice_string, Len(id_choice_string) - prev)

                prev = InStr(id_choice_string, ":", CompareMethod.Binary)
                tcmptoassign = Left(id_choice_string, prev - 1)
                id_choice_string = Right(id_choice_string, Len(id_choice_string) - prev)

                ipatterntype = id_choice_string

                ' The id column is always display-only, whatever its entry says.
                If cmpfield.ToLower = "id" Then
                    ipattern = "*"
                End If

                ' The input width is the schema column size, the numeric precision for numeric
                ' types, and 30 for date types. As before, the types are found by substring match
                ' on the type name.
                current_field_size = Val(ValorVariable(SDest & "." & cmpfield & ".size"))

                If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", ValorVariable(SDest & "." & cmpfield & ".type"), CompareMethod.Text) Then
                    current_field_size = Val(ValorVariable(SDest & "." & cmpfield & ".numericprecision"))
                End If

                If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", ValorVariable(SDest & "." & cmpfield & ".type"), CompareMethod.Text) Then
                    current_field_size = 30
                End If


                ' The label is shown for every field except id, which shows one only when
                ' __Screen_Id_Visible is "T".
                If cmpfield.ToLower <> "id" Or ValorVariable("__Screen_Id_Visible") = "T" Then
                    ctSend("<font color=#333333 style='font-size: 13px;font-family: Courier;'>&nbsp;" & tcmptoassign & "</font>")
                End If


                choice_option_searching = ""
                ' The loaded value has its "··[ENTER]··" markers, stored raw or as HTML entities,
                ' turned back into CRLF. It is also stored as Cmp_<field>.
                If driver.HasRows = False Then
                    choice_option_searching = ""
                Else
                    choice_option_searching = driver.Item(cmpfield).ToString()

                    choice_option_searching = Replace(choice_option_searching, "··[ENTER]··", vbCrLf)
                    choice_option_searching = Replace(choice_option_searching, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)
                End If

                AsignaValor(choice_option_searching, "Cmp_" & cmpfield)


                ' Editable widgets are drawn only when a search text or id is set and exactly one
                ' row was counted. Otherwise each field is shown as an empty grey area under the
                ' screen description.
                If IUpdate_Cmp_Id <> "" And total = 1 Then

                    checkbox_code = ""

                    Dim search_relation As Integer = 0
                    Dim search_relationpos As Integer = 0
                    ' A definition may start with a pixel width and "~". "200~select id,name from
                    ' cities" sets search_relation to 200, and the widgets size themselves from it
                    ' through their Kendo wrapper or a width style.
                    search_relationpos = InStr(ipatterntype, "~", CompareMethod.Binary)
                    If search_relationpos <> 0 Then
                        search_relation = Val(Left(ipatterntype, search_relationpos - 1))
                        ipatterntype = Right(ipatterntype, Len(ipatterntype) - search_relationpos)
                    End If

                    ' Patterns are compared upper-cased, so "d" and "D" both give a date picker.
                    Select Case ipattern.ToUpper

                        Case "="
                            If ipatterntype <> "" Then
                                ctSend("<span style='vertical-align: middle'>")
                                ' The Kendo style sheets and scripts, with jQuery, are written
                                ' only while KendoElement is 0. The first widget that needs them
                                ' writes them and sets the flag, and later widgets skip them.
                                If KendoElement = 0 Then
                                    KendoElement = True
                                    ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                    ctSend("<script src='/jquery.min.js'></script>")
                                    ctSend("<script src='/kendo.all.min.js'></script>")
                                End If
                                ' A placeholder may come before the query, separated by "²".
                                ' "Choose a city²select id,name from cities" gives placeholder
                                ' "Choose a city" and a width of 13 × 8 = 104 pixels. With no
                                ' placeholder, the box is 250 pixels wide.
                                prev = InStr(ipatterntype, "²", CompareMethod.Binary)
                                Dim choice_placeholder_value As String = ""
                                If prev <> 0 Then
                                    choice_placeholder_value = Left(ipatterntype, prev - 1)
                                    ipatterntype = Right(ipatterntype, Len(ipatterntype) - prev)
                                End If
                                Dim choice_style_width_value As String = ""
                                If choice_placeholder_value.Length <> 0 Then
                                    choice_style_width_value = "width:" & (choice_placeholder_value.Length * 8).ToString().Trim() & "px;"
                                Else
                                    choice_style_width_value = "width:250px;"
                                End If

                                ctSend("<select placeholder='" & choice_placeholder_value & "' id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' style='" & choice_style_width_value & " font-family: Courier; font-size: font-size: 13px; vertical-align: top;font-size: 18px; border-style: solid; border-width: 1; background-color:#99CCFF'>")
                                ' "Select ..." is the first option; saving it unchanged writes 0
                                ' to a numeric column.
                                ctSend("<option>Select ...</option>" & vbCrLf)

                                If DB_Connection_Selected Then
                                    ' Every "__cmp_id__" in the query is replaced, ignoring case,
                                    ' by the current cmp_id value, and the query gets the same
                                    ' "NN:" connection prefix as the list.
                                    ' Populate_ValidatedValues receives the loaded value along
                                    ' with the query.
                                    Populate_ValidatedValues(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(ipatterntype, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), choice_option_searching)
                                Else
                                    Populate_ValidatedValues(Replace(ipatterntype, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), choice_option_searching)
                                End If
                                ctSend("</select>")
                                If search_relation Then
                                    ctSend("<script>var num=$('#Cmp_" & cmpfield & "').kendoComboBox().data('kendoComboBox');num.wrapper.width('" & search_relation & "px');</script>")
                                Else
                                    ctSend("<script>$('#Cmp_" & cmpfield & "').kendoComboBox();</script>")
                                End If
                                ctSend("    </span>")
                            Else

                                Dim real_size3 As Integer = 0
                                ' Without a query, the field is a text box at most 68 characters
                                ' wide, with maxlength set to the full column size.
                                If current_field_size >= 68 Then
                                    real_size3 = 68
                                Else
                                    real_size3 = current_field_size
                                End If

                                If search_relation Then
                                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & real_size3 & "' style='width: " & search_relation & "px;height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                Else
                                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & real_size3 & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                End If

                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "_"
                            Dim qLimit3 As Integer = 0
                            If current_field_size >= 68 Then
                                qLimit3 = 68
                            Else
                                qLimit3 = current_field_size
                            End If

                            If ipatterntype <> "" Then
                                ' A validated field gets a numbered pair of hidden inputs,
                                ' numbered from 1 in row order. Valida_SP_n names the field and
                                ' Valida_SP_Tabla_n holds its query. Single quotes become
                                ' backticks because the value attribute is itself single-quoted.
                                ValidaCount = ValidaCount + 1
                                ctSend("<input type='hidden' name='Valida_SP_" & Trim(Str(ValidaCount)) & "' value='Cmp_" & cmpfield & "'>")
                                If DB_Connection_Selected Then
                                    ctSend("<input type='hidden' name='Valida_SP_Tabla_" & Trim(Str(ValidaCount)) & "' value='" & Replace(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(ipatterntype, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), "'", "`") & "'>")
                                Else
                                    ctSend("<input type='hidden' name='Valida_SP_Tabla_" & Trim(Str(ValidaCount)) & "' value='" & Replace(Replace(ipatterntype, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), "'", "`") & "'>")
                                End If

                                If search_relation Then
                                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & qLimit3 & "' style='width: " & search_relation & "px;height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                Else
                                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & qLimit3 & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                End If
                            Else
                                If search_relation Then
                                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & qLimit3 & "' style='width: " & search_relation & "px;height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                Else
                                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & qLimit3 & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                End If

                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "@" 'numeric data
                            Dim qLimit4 As Integer = 0
                            If current_field_size >= 68 Then
                                qLimit4 = 68
                            Else
                                qLimit4 = current_field_size
                            End If
                            If KendoElement = 0 Then
                                KendoElement = True
                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                ctSend("<script src='/jquery.min.js'></script>")
                                ctSend("<script src='/kendo.all.min.js'></script>")
                            End If


                            If ipatterntype <> "" Then
                                ValidaCount = ValidaCount + 1
                                ctSend("<input type='hidden' name='Valida_SP_" & Trim(Str(ValidaCount)) & "' value='Cmp_" & cmpfield & "'>")
                                If DB_Connection_Selected Then
                                    ' The validation query passes through dEnc_Type2, with the two
                                    ' fixed strings, before it is written.
                                    ctSend("<input type='hidden' name='Valida_SP_Tabla_" & Trim(Str(ValidaCount)) & "' value='" & dEnc_Type2(Replace(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(ipatterntype, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), "'", "`"), "01234567890123456789", "01234567890123456789" & "ABC") & "'>")
                                Else
                                    ctSend("<input type='hidden' name='Valida_SP_Tabla_" & Trim(Str(ValidaCount)) & "' value='" & dEnc_Type2(Replace(Replace(ipatterntype, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), "'", "`"), "01234567890123456789", "01234567890123456789" & "ABC") & "'>")
                                End If
                            End If

                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & qLimit4 & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                            If search_relation Then
                                ' Replacing "=" with ":" turns "format='########',decimals=0" into
                                ' the options object format:'########',decimals:0, which allows
                                ' whole numbers only.
                                ctSend("<script>var num=$('#Cmp_" & cmpfield & "').kendoNumericTextBox({ " & Replace("format='########',decimals=0", "=", ":") & "  }).data('kendoNumericTextBox');num.wrapper.width('" & search_relation & "px');</script>")
                            Else
                                ctSend("<script>$('#Cmp_" & cmpfield & "').kendoNumericTextBox({ " & Replace("format='########',decimals=0", "=", ":") & "  });</script>")
                            End If

                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "-" 'select a value from a table in the database

                            If ipatterntype <> "" Then
                                ctSend("<span style='vertical-align: middle'>")
                                If KendoElement = 0 Then
                                    KendoElement = True
                                    ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                    ctSend("<script src='/jquery.min.js'></script>")
                                    ctSend("<script src='/kendo.all.min.js'></script>")
                                End If

                                prev = InStr(ipatterntype, "²", CompareMethod.Binary)
                                Dim choice_placeholder_value As String = ""
                                If prev <> 0 Then
                                    choice_placeholder_value = Left(ipatterntype, prev - 1)
                                    ipatterntype = Right(ipatterntype, Len(ipatterntype) - prev)
                                End If
                                Dim choice_style_width_value As String = ""
                                If choice_placeholder_value.Length <> 0 Then
                                    choice_style_width_value = "width:" & (choice_placeholder_value.Length * 8).ToString().Trim() & "px;"
                                Else
                                    choice_style_width_value = "width:250px;"
                                End If

                                ctSend("<select placeholder='" & choice_placeholder_value & "' id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' style='" & choice_style_width_value & " font-family: Courier; font-size: font-size: 13px; vertical-align: top;font-size: 18px; border-style: solid; border-width: 1; background-color:#99CCFF'>")
                                ctSend("<option>Select ...</option>" & vbCrLf)

                                If DB_Connection_Selected Then
                                    Populate_ValidatedValues(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(ipatterntype, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), choice_option_searching)
                                Else
                                    Populate_ValidatedValues(Replace(ipatterntype, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), choice_option_searching)
                                End If
                                ctSend("</select>")

                                If search_relation Then
                                    ctSend("<script>var num=$('#Cmp_" & cmpfield & "').kendoDropDownList().data('kendoDropDownList');num.wrapper.width('" & search_relation & "px');</script>")
                                Else
                                    ctSend("<script>$('#Cmp_" & cmpfield & "').kendoDropDownList();</script>")
                                End If
                                ctSend("    </span>")
                            Else
                                Dim real_size3 As Integer = 0
                                If current_field_size >= 68 Then
                                    real_size3 = 68
                                Else
                                    real_size3 = current_field_size
                                End If


                                If search_relation Then
                                    ' Without a query, this text box has no id attribute, so only
                                    ' its form name refers to it.
                                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & real_size3 & "' style='width: " & search_relation & "px;height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                Else
                                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & real_size3 & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                End If
                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "^" 'select a value from a table in the database using autocomplete

                            If ipatterntype <> "" Then
                                ctSend("<span style='vertical-align: middle'>")

                                If KendoElement = 0 Then
                                    KendoElement = True
                                    ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                    ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                    ctSend("<script src='/jquery.min.js'></script>")
                                    ctSend("<script src='/kendo.all.min.js'></script>")
                                End If

                                prev = InStr(ipatterntype, "²", CompareMethod.Binary)
                                Dim choice_placeholder_value As String = ""
                                If prev <> 0 Then
                                    choice_placeholder_value = Left(ipatterntype, prev - 1)
                                    ipatterntype = Right(ipatterntype, Len(ipatterntype) - prev)
                                End If
                                Dim choice_style_width_value As String = ""
                                If choice_placeholder_value.Length <> 0 Then
                                    choice_style_width_value = "width:" & (choice_placeholder_value.Length * 8).ToString().Trim() & "px;"
                                Else
                                    choice_style_width_value = "width:250px;"
                                End If

                                ' The values list is written as the JavaScript array data_<field>
                                ' by Populate_ValidatedValues_Autocomplete. With a width, the
                                ' field becomes a filtered dropdown list; without one, it becomes
                                ' an autocomplete box that matches from the start of each entry.
                                ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" placeholder='" & choice_placeholder_value & "' id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' style='" & choice_style_width_value & " font-family: Courier; font-size: font-size: 13px; vertical-align: top;font-size: 18px; border-style: solid; border-width: 1; background-color:#99CCFF'>")
                                ctSend("<script>")
                                ctSend("var data_" & cmpfield & " = [")
                                If DB_Connection_Selected Then
                                    Populate_ValidatedValues_Autocomplete(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(ipatterntype, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), choice_option_searching)
                                Else
                                    Populate_ValidatedValues_Autocomplete(Replace(ipatterntype, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), choice_option_searching)
                                End If
                                ctSend("];")

                                If search_relation Then
                                    ctSend("var num=$('#Cmp_" & cmpfield & "').kendoDropDownList({ dataSource: data_" & cmpfield & ", filter: 'startswith', placeholder: '" & choice_placeholder_value & "', separator: ', ' }).data('kendoDropDownList');num.wrapper.width('" & search_relation & "px');</script>")
                                Else
                                    ctSend("$('#Cmp_" & cmpfield & "').kendoAutoComplete({ dataSource: data_" & cmpfield & ", filter: 'startswith', placeholder: '" & choice_placeholder_value & "', separator: ', ' });</script>")
                                End If
                                ctSend("    </span>")
                            Else
                                Dim real_size3 As Integer = 0
                                If current_field_size >= 68 Then
                                    real_size3 = 68
                                Else
                                    real_size3 = current_field_size
                                End If


                                If search_relation Then
                                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & real_size3 & "' style='width: " & search_relation & "px;height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                Else
                                    ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & real_size3 & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                                End If
                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "$" 'currency
                            Dim qLimit5 As Integer = 0
                            If current_field_size >= 68 Then
                                qLimit5 = 68
                            Else
                                qLimit5 = current_field_size
                            End If
                            If KendoElement = 0 Then
                                KendoElement = True
                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                ctSend("<script src='/jquery.min.js'></script>")
                                ctSend("<script src='/kendo.all.min.js'></script>")
                            End If
                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & qLimit5 & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                            If search_relation Then
                                ' Currency uses Kendo format "c" with two decimals.
                                ctSend("<script>var num=$('#Cmp_" & cmpfield & "').kendoNumericTextBox({ format: 'c',decimals: 2 }).data('kendoNumericTextBox');num.wrapper.width('" & search_relation & "px');</script>")
                            Else
                                ctSend("<script>$('#Cmp_" & cmpfield & "').kendoNumericTextBox({ format: 'c',decimals: 2 });</script>")
                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "%" 'percentage
                            Dim qLimit6 As Integer = 0
                            If current_field_size >= 68 Then
                                qLimit6 = 68
                            Else
                                qLimit6 = current_field_size
                            End If
                            If KendoElement = 0 Then
                                KendoElement = True
                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                ctSend("<script src='/jquery.min.js'></script>")
                                ctSend("<script src='/kendo.all.min.js'></script>")
                            End If
                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & qLimit6 & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                            If search_relation Then
                                ' Percentages are stored as fractions from 0 to 1. With format
                                ' "p2", a stored 0.15 shows as 15.00 %, and the arrows step by one
                                ' point.
                                ctSend("<script>var num=$('#Cmp_" & cmpfield & "').kendoNumericTextBox({ format: 'p2',min: 0, max: 1, step: 0.01,decimals: 4 }).data('kendoNumericTextBox');num.wrapper.width('" & search_relation & "px');</script>")
                            Else
                                ctSend("<script>$('#Cmp_" & cmpfield & "').kendoNumericTextBox({ format: 'p2',min: 0, max: 1, step: 0.01,decimals: 4 });</script>")
                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "#" 'numeric data with custom format
                            Dim qLimit7 As Integer = 0
                            If current_field_size >= 68 Then
                                qLimit7 = 68
                            Else
                                qLimit7 = current_field_size
                            End If
                            If KendoElement = 0 Then
                                KendoElement = True
                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                ctSend("<script src='/jquery.min.js'></script>")
                                ctSend("<script src='/kendo.all.min.js'></script>")
                            End If
                            ' The definition is the options list, "format='######.##',decimals=2"
                            ' by default. It may carry its own width prefix, which replaces any
                            ' width read above. Every "=" becomes ":", so "format='n3',decimals=3"
                            ' turns into format:'n3',decimals:3.
                            If ipatterntype = "" Then ipatterntype = "format='######.##',decimals=2"
                            search_relationpos = InStr(ipatterntype, "~", CompareMethod.Binary)
                            If search_relationpos <> 0 Then
                                search_relation = Val(Left(ipatterntype, search_relationpos - 1))
                                ipatterntype = Right(ipatterntype, Len(ipatterntype) - search_relationpos)
                            End If
                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' size='" & qLimit7 & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                            If search_relation Then
                                ctSend("<script>var num=$('#Cmp_" & cmpfield & "').kendoNumericTextBox({ " & Replace(ipatterntype, "=", ":") & "  }).data('kendoNumericTextBox');num.wrapper.width('" & search_relation & "px');</script>")
                            Else
                                ctSend("<script>$('#Cmp_" & cmpfield & "').kendoNumericTextBox({ " & Replace(ipatterntype, "=", ":") & "  });</script>")
                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "C" 'color
                            If search_relation Then
                                ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' type='color' style='width: " & search_relation & "px'>")
                            Else
                                ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' type='color'>")
                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "D" 'date
                            If KendoElement = 0 Then
                                KendoElement = True
                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                ctSend("<script src='/jquery.min.js'></script>")
                                ctSend("<script src='/kendo.all.min.js'></script>")
                            End If
                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' style='width:110px; font-family: Courier; font-size: 12px; border-style: solid; border-width: 1'>")
                            If search_relation Then
                                ' The definition text is used as the date format as given.
                                ctSend("<script>var num=$('#Cmp_" & cmpfield & "').kendoDatePicker({ format: '" & ipatterntype & "' }).data('kendoDatePicker');num.wrapper.width('" & search_relation & "px');</script>")
                            Else
                                ctSend("<script>$('#Cmp_" & cmpfield & "').kendoDatePicker({ format: '" & ipatterntype & "' });</script>")
                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "T" 'time
                            If KendoElement = 0 Then
                                KendoElement = True
                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                ctSend("<script src='/jquery.min.js'></script>")
                                ctSend("<script src='/kendo.all.min.js'></script>")
                            End If
                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' style='width:100px; font-family: Courier; font-size: 12px; border-style: solid; border-width: 1'>")
                            If search_relation Then
                                ctSend("<script>var num=$('#Cmp_" & cmpfield & "').kendoTimePicker().data('kendoTimePicker');num.wrapper.width('" & search_relation & "px');</script>")
                            Else
                                ctSend("<script>$('#Cmp_" & cmpfield & "').kendoTimePicker();</script>")
                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "N" 'date and time
                            If KendoElement = 0 Then
                                KendoElement = True
                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                ctSend("<script src='/jquery.min.js'></script>")
                                ctSend("<script src='/kendo.all.min.js'></script>")
                            End If
                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' style='width:190px; font-family: Courier; font-size: 12px; border-style: solid; border-width: 1'>")
                            If search_relation Then
                                ctSend("<script>var num=$('#Cmp_" & cmpfield & "').kendoDateTimePicker().data('kendoDateTimePicker');num.wrapper.width('" & search_relation & "px');</script>")
                            Else
                                ctSend("<script>$('#Cmp_" & cmpfield & "').kendoDateTimePicker();</script>")
                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "M" 'month and year
                            If KendoElement = 0 Then
                                KendoElement = True
                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                ctSend("<script src='/jquery.min.js'></script>")
                                ctSend("<script src='/kendo.all.min.js'></script>")
                            End If
                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "' maxlength='" & current_field_size & "' style='width:150px; font-family: Courier; font-size: 12px; border-style: solid; border-width: 1'>")
                            If search_relation Then
                                ' The month picker's calendar starts and stays at year level, so
                                ' only a month and year can be chosen.
                                ctSend("<script>var num=$('#Cmp_" & cmpfield & "').kendoDatePicker({ start: 'year', depth: 'year', format: 'MMMM yyyy' }).data('kendoDatePicker');num.wrapper.width('" & search_relation & "px');</script>")
                            Else
                                ctSend("<script>$('#Cmp_" & cmpfield & "').kendoDatePicker({ start: 'year', depth: 'year', format: 'MMMM yyyy' });</script>")
                            End If
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "." 'used for normal checkbox fields
                            ' Active checkbox and hidden field will manage the value of the component

                            checkbox_code = Replace(RandomCod(), "-", "")

                            ' The hidden Cmp_<field> carries the value. The visible box, named
                            ' with a fresh random code, copies its state into the hidden field as
                            ' "T" or "F" on each click. The box starts checked only for a stored
                            ' "T", and until it is clicked the hidden value stays as loaded.
                            ctSend("  <SCRIPT language=JavaScript type=text/javascript>")
                            ctSend("    function TestCKBox_Active_" & checkbox_code & "()")
                            ctSend("    {")
                            ctSend("     document.Seti_" & SDest & "['Cmp_" & cmpfield & "'].value =")
                            ctSend("     (document.Seti_" & SDest & "['CheckBox_Active_" & checkbox_code & "'].checked) ? 'T' : 'F';")
                            ctSend("    }")
                            ctSend(" </script>")

                            If choice_option_searching = "T" Then
                                ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" type='checkbox' name='CheckBox_Active_" & checkbox_code & "' onclick='TestCKBox_Active_" & checkbox_code & "()' checked>")
                            Else
                                ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" type='checkbox' name='CheckBox_Active_" & checkbox_code & "' onclick='TestCKBox_Active_" & checkbox_code & "()'>")
                            End If
                            ctSend("<input type='hidden' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        Case "*" 'display only
                            If cmpfield.ToLower <> "id" Or ValorVariable("__Screen_Id_Visible") = "T" Then
                                ' The value is padded with spaces to the column size, or cut to
                                ' it, and the spaces become &nbsp; so the grey area keeps its
                                ' width; with size 5, "ab" is followed by three &nbsp;. The hidden
                                ' input sends the value back unchanged, so an update writes it as
                                ' it was.
                                ctSend("<span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;'><font color=#333333>" & Replace(HtmlValue(Left(choice_option_searching & Space(current_field_size), current_field_size)), " ", "&nbsp;") & "</font>&nbsp;</span>")

                                ctSend("<input type='hidden' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                                If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                            Else
                                ctSend("<input type='hidden' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                                If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                            End If
                        Case "A" 'used for normal url fields
                            ' A URL field shows the value as a link, used both as the target and
                            ' as the link text.
                            ctSend("<span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;color=#333333'><a href='" & HtmlValue(choice_option_searching) & "'>" & HtmlValue(choice_option_searching) & "</a></font>&nbsp;</span>")
                            ctSend("<input type='hidden' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        ' A "~" pattern is drawn as a comment line.
                        Case "~"
                            GoTo Add_comment
                        Case "+" 'used for normal multiline text input fields

                            ' In multi-line text, markers become LF inside the textarea. A
                            ' definition is written into the tag as raw attributes; without one,
                            ' rows and cols come from __Screen_TextAreaRows and
                            ' __Screen_TextAreaCols.
                            choice_option_searching = Replace(choice_option_searching, "··[ENTER]··", vbLf)


                            If ipatterntype <> "" Then
                                ctSend("<br>&nbsp;&nbsp;&nbsp;<textarea spellcheck=false style='font-size: 12px;color: #ffFFFF;background-color:#000000' id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' " & ipatterntype & ">" & HtmlValue(choice_option_searching) & "</textarea>")
                            Else
                                ctSend("<br>&nbsp;&nbsp;&nbsp;<textarea spellcheck=false style='font-size: 12px;color: #ffFFFF;background-color:#000000' rows='" & ValorVariable("__Screen_TextAreaRows") & "' id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' cols='" & ValorVariable("__Screen_TextAreaCols") & "'>" & HtmlValue(choice_option_searching) & "</textarea>")
                            End If


                            ' These statements are collected for the field and placed into the
                            ' page later. They make the same CR, LF and "%" replacements as the
                            ' submit script.
                            replace_chars_in_updated_fields = replace_chars_in_updated_fields & " try{ document.getElementById('Cmp_" & cmpfield & "').value=document.getElementById('Cmp_" & cmpfield & "').value.replaceAll(String.fromCharCode(13),'');  }catch(e){  } " & vbCrLf
                            replace_chars_in_updated_fields = replace_chars_in_updated_fields & " try{ document.getElementById('Cmp_" & cmpfield & "').value=document.getElementById('Cmp_" & cmpfield & "').value.replaceAll(String.fromCharCode(10),'~[E]~');  }catch(e){  } " & vbCrLf
                            replace_chars_in_updated_fields = replace_chars_in_updated_fields & " try{ document.getElementById('Cmp_" & cmpfield & "').value=document.getElementById('Cmp_" & cmpfield & "').value.replaceAll(String.fromCharCode(37),'~[P]~');  }catch(e){  } " & vbCrLf
                        Case "/" 'used for html editor fields

                            choice_option_searching = Replace(choice_option_searching, "··[ENTER]··", vbLf)

                            If KendoElement = 0 Then
                                KendoElement = True
                                ctSend("<link href='/kendo.common.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.dataviz.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.default.min.css' rel='stylesheet' />")
                                ctSend("<link href='/kendo.rtl.min.css' rel='stylesheet' />")

                                ctSend("<script src='/jquery.min.js'></script>")
                                ctSend("<script src='/kendo.all.min.js'></script>")
                            End If

                            If ipatterntype <> "" Then
                                ctSend("<br>&nbsp;&nbsp;&nbsp;<textarea spellcheck=false style='font-size: 12px;color: #ffFFFF;background-color:#000000' id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' " & ipatterntype & ">" & HtmlValue(choice_option_searching) & "</textarea>")
                            Else
                                ctSend("<br>&nbsp;&nbsp;&nbsp;<textarea spellcheck=false style='font-size: 12px;color: #ffFFFF;background-color:#000000' rows='" & ValorVariable("__Screen_TextAreaRows") & "' id='Cmp_" & cmpfield & "' name='Cmp_" & cmpfield & "' cols='" & ValorVariable("__Screen_TextAreaCols") & "'>" & HtmlValue(choice_option_searching) & "</textarea>")
                            End If

                            ' The HTML editor is the same textarea turned into a Kendo editor,
                            ' with the same collected replacements.
                            ctSend("<script>$('#Cmp_" & cmpfield & "').kendoEditor();</script>")
                            replace_chars_in_updated_fields = replace_chars_in_updated_fields & " try{ document.getElementById('Cmp_" & cmpfield & "').value=document.getElementById('Cmp_" & cmpfield & "').value.replaceAll(String.fromCharCode(13),'');  }catch(e){  } " & vbCrLf
                            replace_chars_in_updated_fields = replace_chars_in_updated_fields & " try{ document.getElementById('Cmp_" & cmpfield & "').value=document.getElementById('Cmp_" & cmpfield & "').value.replaceAll(String.fromCharCode(10),'~[E]~');  }catch(e){  } " & vbCrLf
                            replace_chars_in_updated_fields = replace_chars_in_updated_fields & " try{ document.getElementById('Cmp_" & cmpfield & "').value=document.getElementById('Cmp_" & cmpfield & "').value.replaceAll(String.fromCharCode(37),'~[P]~');  }catch(e){  } " & vbCrLf
                        Case "&" 'checkbox with file upload

                            checkbox_code = Replace(RandomCod(), "-", "")

                            ctSend("  <SCRIPT language=JavaScript type=text/javascript>")
                            ctSend("    function TestCKBox_Active_" & checkbox_code & "()")
                            ctSend("    {")
                            ctSend("     document.Seti_" & SDest & "['Cmp_" & cmpfield & "'].value =")
                            ctSend("     (document.Seti_" & SDest & "['CheckBox_Active_" & checkbox_code & "'].checked) ? 'T' : 'F';")
                            ctSend("    }")
                            ctSend(" </script>")

                            If choice_option_searching = "T" Then
                                ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" type='checkbox' name='CheckBox_Active_" & checkbox_code & "' onclick='TestCKBox_Active_" & checkbox_code & "()' checked>")
                            Else
                                ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" type='checkbox' name='CheckBox_Active_" & checkbox_code & "' onclick='TestCKBox_Active_" & checkbox_code & "()'>")
                            End If
                            ctSend("<input type='hidden' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")

                            If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                            ' Next to the checkbox, a file input named imagefield_<field> is also
                            ' offered.
                            ctSend("  <font style='font-size: 13px;font-family: Courier;'><font color=#333333>&nbsp;Choose A File:&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;</font><input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" type='file' name='imagefield_" & cmpfield & "'></font>")
                    End Select

                Else

                    ' This branch runs once per field, so the description heading is written
                    ' before each field.
                    ctSend("<br><h3><b>" & ValorVariable("__Screen_Description") & "</b><h3><br>")

                    choice_option_searching = ""
                    If ipattern = "+" Then
                        ' *** override 20 chars para strings largos ***
                        current_field_size = 175
                        ' A "+" field is shown as seven empty grey lines of 175 spaces each and
                        ' posts an empty value.
                        ctSend("<br><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif'>" & Replace(Space(5), " ", "&nbsp;") & "</font><span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;color=#333333'>" & Replace(HtmlValue(Left(choice_option_searching & Space(current_field_size), current_field_size)), " ", "&nbsp;") & "</font>&nbsp;</span>")
                        ctSend("<br><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif'>" & Replace(Space(5), " ", "&nbsp;") & "</font><span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;color=#333333'>" & Replace(HtmlValue(Left(choice_option_searching & Space(current_field_size), current_field_size)), " ", "&nbsp;") & "</font>&nbsp;</span>")
                        ctSend("<br><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif'>" & Replace(Space(5), " ", "&nbsp;") & "</font><span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;color=#333333'>" & Replace(HtmlValue(Left(choice_option_searching & Space(current_field_size), current_field_size)), " ", "&nbsp;") & "</font>&nbsp;</span>")
                        ctSend("<br><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif'>" & Replace(Space(5), " ", "&nbsp;") & "</font><span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;color=#333333'>" & Replace(HtmlValue(Left(choice_option_searching & Space(current_field_size), current_field_size)), " ", "&nbsp;") & "</font>&nbsp;</span>")
                        ctSend("<br><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif'>" & Replace(Space(5), " ", "&nbsp;") & "</font><span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;color=#333333'>" & Replace(HtmlValue(Left(choice_option_searching & Space(current_field_size), current_field_size)), " ", "&nbsp;") & "</font>&nbsp;</span>")
                        ctSend("<br><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif'>" & Replace(Space(5), " ", "&nbsp;") & "</font><span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;color=#333333'>" & Replace(HtmlValue(Left(choice_option_searching & Space(current_field_size), current_field_size)), " ", "&nbsp;") & "</font>&nbsp;</span>")
                        ctSend("<br><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif'>" & Replace(Space(5), " ", "&nbsp;") & "</font><span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;color=#333333'>" & Replace(HtmlValue(Left(choice_option_searching & Space(current_field_size), current_field_size)), " ", "&nbsp;") & "</font>&nbsp;</span><br>")

                        ctSend("<input type='hidden' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                    Else

                        ' Other fields show an empty grey area up to 68 characters wide.
                        If current_field_size >= 68 Then current_field_size = 68

                        If cmpfield.ToLower <> "id" Or ValorVariable("__Screen_Id_Visible") = "T" Then
                            ctSend("<span style='background-color: #999999'><font style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;'><font color=#333333>" & Replace(HtmlValue(Left(choice_option_searching & Space(current_field_size), current_field_size)), " ", "&nbsp;") & "</font>&nbsp;</span>")
                        End If

                        ctSend("<input type='hidden' name='Cmp_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        If oldcmps Then ctSend("<input type='hidden' name='CmpOld_" & cmpfield & "' value='" & HtmlValue(choice_option_searching) & "'>")
                        AsignaValor(choice_option_searching, "cmp_id") ' *** Se registra el valor encontrado de cmp_id para usarlo luego en los select de tablas ***
                    End If
                End If

                GoTo add_spaces

Add_comment:
                ' A comment entry is shown without its first two characters, so "~:Shipping" shows
                ' "Shipping".
                ctSend("<span style='font-size: 13px;font-family: Arial, Helvetica, sans-serif;'><font color=#333333>" & Right(cmpfield, Len(cmpfield) - 2) & "</font>&nbsp;</span>")

add_spaces:
                ' Each field ends with a line break, except a hidden id.
                If cmpfield.ToLower <> "id" Or ValorVariable("__Screen_Id_Visible") = "T" Then
                    ctSend("    <br>")
                End If

            Loop While ocmp <> ""

            ' The collected field statements, followed by a closing brace, replace the marker
            ' "~.~.~REPLCHRS~.~.~" in temp_HtmlResult. If the output holds no marker, nothing is
            ' inserted.
            temp_HtmlResult = Replace(temp_HtmlResult, "~.~.~REPLCHRS~.~.~", replace_chars_in_updated_fields & " }")

            ctSend("    <br>")
            ctSend("    </span>")
            ctSend("    </td>")
            ctSend("  </tr>")
            ctSend("  </table>")

            DefaultFldKey = "id"
            ' The searches copy these hidden fields into their form: the table name, the key
            ' (always "id"), the search field list and the HTML-encoded find query.
            ctSend("<input type='hidden' name='Cmp_Hidden_Table_Name' value='" & ScreenTable & "'>")
            ctSend("<input type='hidden' name='Cmp_Hidden_Table_Key' value='" & DefaultFldKey & "'>")
            ctSend("<input type='hidden' name='Cmp_Hidden_Screen_Search' value='" & ctsearchval & "'>")
            ctSend("<input type='hidden' name='Cmp_Hidden_Find_Query' value='" & System.Net.WebUtility.HtmlEncode(ValorVariable("CSeti_FindQuery")) & "'>")
            ctSend("  </form>")

            driver.Close()
            cmDtl.Dispose()
            cnptr.Close()

            ' Clean insert record after displaying if not changed yet (for example, going from new record to other page without saving)
            If bclass <> 0 Then

                ' The placeholder row is needed only to draw the form, so it is deleted once the
                ' form is written; the Update from that form inserts the real row. The delete uses
                ' MAIN_Db_Connection_Selected. An error here only sets FatalError and its message,
                ' and nothing is shown.
                Dim lTcn2 As OdbcConnection
                Dim lTcm2 As OdbcCommand
                lTcn2 = New OdbcConnection
                lTcn2.ConnectionString = DB_Connection_Server(MAIN_Db_Connection_Selected)
                lTcn2.Open()

                Dim query2 As String = "delete from " & ScreenTable & " where id=" & bclass

                Try

                    lTcm2 = New OdbcCommand(query2, lTcn2)
                    lTcm2.ExecuteNonQuery()
                    lTcm2.Dispose()

                Catch ex As Exception
                    FatalError = -1
                    FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoInsert<br><br>&nbsp;Error:<i>" & ex.Message.ToString() & "</i>"
                End Try

                lTcn2.Close()

            End If


        Catch ex As Exception
            ' Any error while counting or drawing shows the error form with the query that was
            ' running. This includes a failing retrieve query, or a row entry naming a column the
            ' query does not return.
            FatalErrorMessage = "Xbuilder Runtime Error - Query to Retrieve:" & QueryToRetrieve & "<br><br><i>&nbsp;" & ex.Message.ToString() & "</i>"
            ShowFormWithError(SDest, TargetPage, FatalErrorMessage)
        End Try

        ' Resets the shared connection selectors for the next screen.
        MAIN_Db_Connection_Selected = 0
        DB_Connection_Selected = 0

    End Sub


    ''' <summary>
    ''' A stored value as HTML text, shown as the browser showed it before: the entities that a save
    ''' stores (&amp;euro;) are read back, and markup shows as text.
    ''' </summary>
    Private Function HtmlValue(ByVal value As String) As String
        ' Decoding first keeps stored entities from being encoded twice: "A&amp;B" decodes to
        ' "A&B" and encodes back to "A&amp;B". Single quotes come out as &#39;, which matters
        ' because the values are written into single-quoted attributes.
        Return System.Net.WebUtility.HtmlEncode(System.Net.WebUtility.HtmlDecode(value))
    End Function

    ' True when the request itself carried this variable and the page code left its value as sent.
    Private Function FromRequest(ByVal name As String) As Boolean
        ' With no request pairs, nothing came from the request.
        If tPair Is Nothing Then Return False
        For Each pair As FormPair In tPair
            ' Names are compared case-insensitively. The value must also match what ValorVariable
            ' returns now, so a value the page code replaced no longer counts as coming from the
            ' request. And evaluates both sides, so ValorVariable is called for every pair.
            If UCase(pair.Name) = UCase(name) And pair.Value = ValorVariable(name) Then Return True
        Next
        Return False
    End Function

End Module
