' Renders the result of a SQL query as an HTML report table and streams it out piece by piece
' through ctSend. DisplayList_Report reads its paging, title and link settings through
' ValorVariable. It picks a connection from an optional two-digit prefix on the query and hands
' DSN connections to DisplayODBCList_Report. Otherwise it opens a SqlConnection and writes a
' header row from the reader's schema, then one row per record, up to a row limit. UrlPart and
' JsAttr encode the values placed into each row's onclick navigation. Unless
' "__Report_OnlyResults" is "T", the table is wrapped in a form, helper scripts and a title bar.
Imports System.Data.SqlClient
Imports System.Net

Partial Module Module1

    ''' <summary>
    ''' Returns "" for Nothing; any other value is percent-encoded as a single URI component, so
    ''' "&amp;", "=" and "?" in data cannot split the query string.
    ''' </summary>
    Private Function UrlPart(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return Uri.EscapeDataString(value)
    End Function

    ''' <summary>
    ''' Backslashes are doubled before quotes are escaped, so the backslash added in front of each
    ''' quote is not itself doubled. The result is then HTML-encoded because it sits inside a
    ''' double-quoted onclick attribute that holds a single-quoted JavaScript string.
    ''' </summary>
    Private Function JsAttr(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return WebUtility.HtmlEncode(value.Replace("\", "\\").Replace("'", "\'"))
    End Function

    ''' <summary>
    ''' TotalRows is the caller's count of matching records; it sizes the row window and the
    ''' "Displaying" message and is not recounted here.
    ''' </summary>
    Public Sub DisplayList_Report(ByVal TotalRows As Int32, ByVal QuerytoRetrieve As String, CurrentUrl As String)
        Dim Total_Records As Int32
        Dim QueryToRun As String
        Dim TheCurrentUrl As String
        ' These copies keep the unmodified query and URL, because the ODBC branch must receive
        ' them before the prefix is stripped and "?" is appended.
        Total_Records = TotalRows
        QueryToRun = QuerytoRetrieve
        TheCurrentUrl = CurrentUrl

        ' After this, CurrentUrl always ends in "?", which the FORM_Action and home-link steps
        ' rely on.
        If Right(CurrentUrl, 1) <> "?" Then CurrentUrl = CurrentUrl & "?"

        Dim ScreenForm As String
        ScreenForm = "F"
        AsignaValor(ScreenForm, "__Screen_Form")

        Dim Hsize As Int32
        Dim Max_Results As Double
        Dim FORM_Random_Code As String
        Dim Counter As Int32
        Hsize = Val(ValorVariable("__Report_DisplayListWidth"))
        Max_Results = 0
        ' Dashes are removed from the random code so it can serve in the unquoted form name below.
        FORM_Random_Code = Replace(RandomCod(), "-", "")
        Counter = 0

        ' An empty setting means 10 rows. Any value is raised to at least 10, so "5" gives 10 and
        ' "25" gives 25.
        If ValorVariable("__Report_DisplayListMaxResults") = "" Then
            Max_Results = 10 ' Default to 10 for the number of records to display
        Else
            Max_Results = Val(ValorVariable("__Report_DisplayListMaxResults"))
        End If
        If Max_Results < 10 Then Max_Results = 10

        ' Results-only mode lifts the row limit to 99999, so the loop effectively runs until the
        ' reader is exhausted.
        If ValorVariable("__Report_OnlyResults") = "T" Then
            Max_Results = 99999 ' Return all records
        End If

        DB_Connection_Selected = MAIN_Db_Connection_Selected
        Dim Server_Prefix As String
        ' A query such as "02:SELECT ..." or "02^SELECT ..." selects connection 2 and is run as
        ' "SELECT ...". The bounds checks are string comparisons on the first two characters.
        Server_Prefix = Left(QuerytoRetrieve, 3)
        If (Right(Server_Prefix, 1) = ":" Or Right(Server_Prefix, 1) = "^") And (Left(Server_Prefix, 2) >= "00" And Left(Server_Prefix, 2) <= "99") Then
            DB_Connection_Selected = Val(Left(Server_Prefix, 2))
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else
            DB_Connection_Selected = MAIN_Db_Connection_Selected
            ' A ":" or "^" prefix without two leading digits is still removed, and the main
            ' connection is kept.
            If (Right(Server_Prefix, 1) = ":" Or Right(Server_Prefix, 1) = "^") Then QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        End If
        ' Connection strings beginning with "DSN=" (any case) go to the ODBC renderer with the
        ' original arguments. The jump to The_End skips all SqlClient work, including the cleanup
        ' below.
        If UCase(Left(DB_Connection_Server(DB_Connection_Selected), 4)) = "DSN=" Then
            DisplayODBCList_Report(Total_Records, QueryToRun, TheCurrentUrl)
            GoTo The_End
        End If

        Dim DB_Connection As SqlConnection
        DB_Connection = New SqlConnection()
        DB_Connection.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
        DB_Connection.Open()


        Dim Table_Command As SqlCommand
        Dim Table_DataReader As SqlDataReader
        Dim dtSchemaTable As DataTable

        Table_Command = New SqlCommand(QuerytoRetrieve, DB_Connection)
        Table_DataReader = Table_Command.ExecuteReader()
        ' The schema table supplies one row per result column, giving its name, size, type name
        ' and precision, in the same order as the reader's fields.
        dtSchemaTable = Table_DataReader.GetSchemaTable()
        Dim error_no As Int32
        error_no = 0

        Dim FORM_Action As String

        FORM_Action = ""
        Dim screen_colSpan As Int32

        Dim Col_Size As Int32

        Dim schemaRow As DataRow
        Dim dataTypeName As String
        Dim numericPrecision As Int32

        Dim GenericForm_Display_Com As String
        Dim GenericForm_Display_Value As String
        Dim GenericForm_Field1_Value As String


        Dim GenericForm_Field1_val As String
        Dim Target_Url As String
        Dim Record_id As String
        Dim Highlight_row As Boolean
        Dim Fields_to_Display As Int32

        ' -1 matches no column index, so nothing is skipped until a hyperlink column is found in
        ' the header loop.
        Fields_to_Display = -1


        GenericForm_Field1_val = ""

        GenericForm_Display_Com = ValorVariable("SetiCom")
        GenericForm_Display_Value = ValorVariable("CSeti_TexttoSearch")
        GenericForm_Field1_Value = ValorVariable("CSeti_CmptoSearch")

        FORM_Action = ""
        ' FORM_Action is the page URL without its trailing "?". It is the form's post target and
        ' the fallback link target for rows.
        If Right(CurrentUrl, 1) = "?" Then FORM_Action = Left(CurrentUrl, Len(CurrentUrl) - 1)

        ' In results-only mode only the title paragraph is written. The form, scripts and
        ' surrounding tables are omitted here and again when closing.
        If ValorVariable("__Report_OnlyResults") = "T" Then
            ctSend("      <p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & WebUtility.HtmlEncode(ValorVariable("__Report_Title")) & "</b> </font>&nbsp;</p>")
        Else
            ctSend("<table>")
            ctSend("<tr><td>")
            ' This form stays open until Close_Report and is closed only when the same
            ' results-only condition is false.
            ctSend(" <form name=Seti_" & FORM_Random_Code & " enctype='text/plain'  autocomplete='false'  method=POST action='" & WebUtility.HtmlEncode(FORM_Action) & "'>")
            ctSend("  <input type='hidden' name='SetiCom'>")

            ctSend(" <script language='JavaScript'>")
            ctSend(" <!--")
            ' The posted SetiCom field carries the command chosen by the caller of
            ' doSubmitSetiScreen.
            ctSend(" function doSubmitSetiScreen(theForm, action)")
            ctSend(" {")
            ctSend("  theForm.SetiCom.value = action;")
            ctSend("")
            ctSend("theForm.submit();")
            ctSend("}")
            ctSend(" -->")
            ctSend(" </script>")
            ctSend(" <script language='Javascript'> ")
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
            ' Only action 5 is validated. For a non-numeric value it tints the field and names it
            ' by the text after the last "_" in its name.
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

            ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse;font-size: 14px;font-family: Arial, Helvetica, sans-serif;' bordercolor='#111111' width='750' id='AutoNumber1' height='1' bordercolorlight='#FFFFFF' bgcolor='#FFFFFF'>")
            ctSend("  <tr>")
            ctSend("    <td width='750' height='27' >")
            ctSend("      <p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & WebUtility.HtmlEncode(ValorVariable("__Report_Title")) & "</b> </font>&nbsp;</p>")

            ctSend("    </td>")
            ctSend("  </tr>")
            ctSend("  <tr>")
            ctSend("    <td height='27' bgcolor='#7B9CCE' valign='bottom'>")
            ctSend("    <font style='font-size: 11px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;")
            ' The home link points at the page URL without the "?" appended earlier.
            If Right(CurrentUrl, 1) = "?" Then CurrentUrl = Left(CurrentUrl, CurrentUrl.Length - 1)
            ctSend("<A href='" & WebUtility.HtmlEncode(CurrentUrl) & "'")
            ctSend("ONMOUSEOVER=""document.images.YBHVQ.src='/home2.gif'"" ")
            ctSend("ONMOUSEOUT=""document.images.YBHVQ.src='/home.gif'""")
            ctSend("><IMG border=0 NAME=YBHVQ SRC='/home.gif' width='59' height='19'></A>&nbsp;&nbsp;</font>")
            ctSend("  </td></tr>")

            ctSend("      <tr>")
            ctSend("        <td width='93%' bgcolor='' height='24'><font color=#333333 style='font-size: 13px;font-family: Courier;'>")
            ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse' bordercolor='#111111' id='AutoNumber2'><tr><td height='10'></td></tr>")
            ctSend("<tr bgcolor=" & Chr(34) & Chr(34) & "><td height='1'>")
            If ValorVariable("__Report_Search_Title") = "T" Then
                ctSend("<font color=#333333 style='font-size: 13px;font-family: Courier;'>" & "&nbsp;" & WebUtility.HtmlEncode(ValorVariable("__Report_Title")) & " - Search Results</font><br><br>")
            End If
        End If
        Dim Window_Displayed_Rows As Int32
        Dim Field1_Width As String
        Dim Current_Column_Name As String
        Dim CurRow As Int32
        Dim Row_Cell_Value As String

        ' The window is the smaller of the record count and the limit. For example, 250 records
        ' with a limit of 25 gives 25 rows and the message "Displaying 25 rows from 250 found."
        If Total_Records >= Max_Results Then
            Window_Displayed_Rows = Max_Results
        Else
            Window_Displayed_Rows = Total_Records
        End If

        ' Results-only output skips the count message and the closing of the title table, which
        ' was never opened in that mode.
        If ValorVariable("__Report_OnlyResults") = "T" Then GoTo Report_Only_Result

        If Window_Displayed_Rows <> Total_Records Then ctSend("<font color=#333333 style='font-size: 13px;font-family: Courier;'>" & "&nbsp;" & "Displaying " & Window_Displayed_Rows & " rows from " & Total_Records & " found.</font>")


        ctSend("</td></tr>")
        ctSend("</table>")


Report_Only_Result:
        Field1_Width = ""
        CurRow = 0
        Row_Cell_Value = ""

        ctSend("<table id='report_data' border='1'>")
        ctSend("<thead>")
        ctSend("<tr>")
        CurRow = 0
        ' Header pass: each column gets a th cell, except a column named XBUILDER_HYPERLINK in any
        ' case. That column's index is stored in Fields_to_Display so the body pass omits its
        ' cells too.
        For Each schemaRow In dtSchemaTable.Rows
            Current_Column_Name = schemaRow.Item(dtSchemaTable.Columns("ColumnName")).ToString()
            If CurRow = Fields_to_Display Then GoTo Next_Row1
            ' Field1_Width holds the name of the first column, which row links send as
            ' CSeti_CmptoSearch.
            If CurRow = 0 Then Field1_Width = Current_Column_Name
            screen_colSpan = Val(schemaRow.Item(dtSchemaTable.Columns("ColumnSize")).ToString())
            dataTypeName = schemaRow.Item(dtSchemaTable.Columns("DataTypeName")).ToString()
            numericPrecision = Val(schemaRow.Item(dtSchemaTable.Columns("NumericPrecision")).ToString())
            Col_Size = screen_colSpan
            If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", dataTypeName, CompareMethod.Text) <> 0 Then Col_Size = numericPrecision
            If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", dataTypeName, CompareMethod.Text) <> 0 Then Col_Size = 30

            If CurRow > 0 Then
                If Col_Size >= 50 Then Col_Size = 50
            End If

            If UCase(Current_Column_Name) <> "XBUILDER_HYPERLINK" Then
                ctSend("<th>" & WebUtility.HtmlEncode(Current_Column_Name) & "</th>")
            Else
                Fields_to_Display = CurRow
            End If
Next_Row1:
            CurRow = CurRow + 1
        Next
        ctSend("</tr>")
        ctSend("</thead>")
        ctSend("<tbody>")
        Target_Url = ValorVariable("__Report_TargetURL")
        ' A non-empty target lacking a leading slash is made root-relative, so "reports/view"
        ' becomes "/reports/view".
        If Left(Target_Url, 1) <> "/" And Target_Url <> "" Then Target_Url = "/" & Target_Url
        ' The same id value is placed in the link of every row.
        Record_id = ValorVariable("id")
        Highlight_row = False

Get_Record:
        ' Counter counts attempts, including the final one that finds no row.
        Counter = Counter + 1
        Try
            ' Read's result is not tested. When no row remains, the Item access below throws, the
            ' outer Catch sets error_no, and the loop stops.
            Table_DataReader.Read()
            Row_Cell_Value = ""
            Try
                ' A result with no Xbuilder_Hyperlink column throws here, which leaves the value
                ' empty so rows get no link. The link value only decides whether a link is made;
                ' its text is not used in the URL.
                Row_Cell_Value = Table_DataReader.Item("Xbuilder_Hyperlink").ToString()
            Catch
                Row_Cell_Value = ""
            End Try
            CurRow = 0
            Dim myCol As String
            myCol = ""
            For Each schemaRow In dtSchemaTable.Rows
                myCol = Table_DataReader.Item(CurRow).ToString()
                Current_Column_Name = schemaRow.Item(dtSchemaTable.Columns("ColumnName")).ToString()
                ' The row tag is written while handling column 0, so the first column's value can
                ' go into the link. For example, column OrderNo with value "A&1" yields
                ' "...&CSeti_CmptoSearch=OrderNo&CSeti_TexttoSearch=A%261&SetiCom=1b".
                If CurRow = 0 Then
                    GenericForm_Field1_val = myCol
                    If Row_Cell_Value <> "" Then
                        ' Rows link to the report target URL when one is set, and otherwise to the
                        ' current page.
                        If Target_Url <> "" Then
                            If Highlight_row = True Then
                                ctSend("<tr class='active-row' onclick=" & Chr(34) & "location.href='" & JsAttr(Target_Url & "?id=" & UrlPart(Record_id) & "&CSeti_CmptoSearch=" & UrlPart(Field1_Width) & "&CSeti_TexttoSearch=" & UrlPart(GenericForm_Field1_val) & "&SetiCom=1b") & "'" & Chr(34) & ">")
                            Else
                                ctSend("<tr onclick=" & Chr(34) & "location.href='" & JsAttr(Target_Url & "?id=" & UrlPart(Record_id) & "&CSeti_CmptoSearch=" & UrlPart(Field1_Width) & "&CSeti_TexttoSearch=" & UrlPart(GenericForm_Field1_val) & "&SetiCom=1b") & "'" & Chr(34) & ">")
                            End If
                        Else
                            If Highlight_row = True Then
                                ctSend("<tr class='active-row' onclick=" & Chr(34) & "location.href='" & JsAttr(FORM_Action & "?id=" & UrlPart(Record_id) & "&CSeti_CmptoSearch=" & UrlPart(Field1_Width) & "&CSeti_TexttoSearch=" & UrlPart(GenericForm_Field1_val) & "&SetiCom=1b") & "'" & Chr(34) & ">")
                            Else
                                ctSend("<tr onclick=" & Chr(34) & "location.href='" & JsAttr(FORM_Action & "?id=" & UrlPart(Record_id) & "&CSeti_CmptoSearch=" & UrlPart(Field1_Width) & "&CSeti_TexttoSearch=" & UrlPart(GenericForm_Field1_val) & "&SetiCom=1b") & "'" & Chr(34) & ">")
                            End If
                        End If
                    Else
                        If Highlight_row = True Then
                            ctSend("<tr class='active-row'>")
                        Else
                            ctSend("<tr>")
                        End If
                    End If
                End If
                If CurRow = Fields_to_Display Then GoTo Next_Row

                screen_colSpan = Val(schemaRow.Item(dtSchemaTable.Columns("ColumnSize")).ToString())
                dataTypeName = schemaRow.Item(dtSchemaTable.Columns("DataTypeName")).ToString()
                numericPrecision = Val(schemaRow.Item(dtSchemaTable.Columns("NumericPrecision")).ToString())
                Col_Size = screen_colSpan
                If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", dataTypeName, CompareMethod.Text) <> 0 Then Col_Size = numericPrecision
                If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", dataTypeName, CompareMethod.Text) <> 0 Then Col_Size = 30

                If CurRow > 0 Then
                    If Col_Size >= 50 Then Col_Size = 50
                End If

                ' Cell text is HTML-encoded in both branches. Linked rows just emit the cell
                ' across three writes.
                If Row_Cell_Value = "" Then
                    ctSend("<td>" & WebUtility.HtmlEncode(myCol) & "</td>")
                Else
                    ctSend(" <td>")
                    ctSend(WebUtility.HtmlEncode(myCol))
                    ctSend(" </td>")
                End If

Next_Row:
                CurRow = CurRow + 1
            Next

            ' The flag alternates per emitted row, so the first row is plain, the second carries
            ' 'active-row', and so on.
            Highlight_row = Not Highlight_row
            ctSend("</tr>")
        Catch
            error_no = -1
        End Try

        ' The loop ends after the window's number of attempts or on the first failure. For
        ' example, 3 records and a limit of 10 gives a window of 3, so three rows are written.
        If Counter >= Window_Displayed_Rows Then GoTo Close_Report
        If error_no <> 0 Then GoTo Close_Report
        GoTo Get_Record


Close_Report:
        ctSend("</tbody>")
        ctSend("</table>")

        ' This closes the cell, row, table and form opened in the non-results-only branch, keeping
        ' the markup balanced.
        If ValorVariable("__Report_OnlyResults") <> "T" Then
            ctSend("</font></td>")
            ctSend("      </tr>")
            ctSend("")
            ctSend("  </table>")
            ctSend("  </form>")
        End If

        DB_Connection.Close()
        ' The selected connection index is reset to 0 after use.
        DB_Connection_Selected = 0

' The ODBC branch resumes here, past the SqlConnection close.
The_End:
    End Sub

End Module
