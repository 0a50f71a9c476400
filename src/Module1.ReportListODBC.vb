' Renders query results as HTML through ctSend. DisplayODBCList_Report streams an ODBC result set
' as a paged report table, which can be wrapped in a POST form with helper scripts and clickable
' rows. Populate_ValidatedValues_Report streams <option> elements for a drop-down from SQL Server,
' and hands off to PopulateODBC_ValidatedValues_Report when the chosen connection string starts
' with "DSN=". Both methods accept an optional "NN:" or "NN^" prefix on their query text, which
' picks an entry of DB_Connection_Server through the shared DB_Connection_Selected; both set that
' value back to 0 on their normal exit. Settings are read through ValorVariable names, and
' JsAttributeString and UrlQueryValue encode the parts of each row's onclick URL.
Imports System.Data.SqlClient
Imports System.Data.Odbc

Partial Module Module1

    ''' <summary>
    ''' Writes at most PageSize rows of QuerytoRetrieve as an HTML table. TotalRows is not counted
    ''' from the reader; it is only compared with the configured cap to size the page and to decide
    ''' on the "Displaying N rows from M found" note. Headers come from the reader's schema, and
    ''' data cells are read by ordinal in that same schema order, so the header loop and the data
    ''' loop must skip the same hyperlink column index.
    ''' </summary>
    Public Sub DisplayODBCList_Report(ByVal TotalRows As Integer, ByVal QuerytoRetrieve As String, ByVal CurrentUrl As String)
        ' Forcing a trailing "?" means the later strips for SecondLevelSelf and the home link
        ' always remove exactly that character, e.g. "/rep" and "/rep?" both end as "/rep".
        If Right$(CurrentUrl, 1) <> "?" Then CurrentUrl = CurrentUrl & "?"
        AsignaValor("F", "__Screen_Form")
        Dim ListWidth As Integer
        Dim rowcount As Double
        Dim formname As String
        Dim PageSize As Integer
        ListWidth = Val(ValorVariable("__Report_DisplayListWidth"))
        rowcount = 0
        ' Unique form name suffix: a random code with its hyphens removed, appended to "Seti_" in
        ' the unquoted name attribute.
        formname = Replace(RandomCod(), "-", "")

        PageSize = 0
        Dim myConnection As New OdbcConnection
        '****   VERIFY LIST SIZE AND SCREEN SIZE ****
        If ValorVariable("__Report_DisplayListMaxResults") = "" Then
            rowcount = 10
        Else
            rowcount = Val(ValorVariable("__Report_DisplayListMaxResults"))
        End If

        ' Row cap per page: an empty setting gives 10, and anything below 10 is raised to 10 (e.g.
        ' "4" gives 10, while "40" stays 40). Results-only mode overrides the cap to 99999.
        If rowcount < 10 Then rowcount = 10
        If ValorVariable("__Report_OnlyResults") = "T" Then
            rowcount = 99999
        End If

        Dim Prefix As String
        DB_Connection_Selected = MAIN_Db_Connection_Selected
        Prefix = Left$(QuerytoRetrieve, 3)

        ' A connection prefix is three characters whose third is ":" or "^" and whose first two
        ' compare as text between "00" and "99". For example, "03:select a from t" selects
        ' connection 3 and runs "select a from t". With ":" or "^" but no such digits, the three
        ' characters are still removed and the main connection is used; any other text runs
        ' unchanged.
        If (Right$(Prefix, 1) = ":" Or Right$(Prefix, 1) = "^") And (Left$(Prefix, 2) >= "00" And Left$(Prefix, 2) <= "99") Then
            DB_Connection_Selected = Val(Left$(Prefix, 2))
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else
            DB_Connection_Selected = MAIN_Db_Connection_Selected
            If Right$(Prefix, 1) = ":" Or Right$(Prefix, 1) = "^" Then
                QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
            End If
        End If
        myConnection.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
        myConnection.Open()

        Dim cmd As OdbcCommand = New OdbcCommand(QuerytoRetrieve, myConnection)
        ' The schema table has one row per result column, in result order; both loops below index
        ' the reader by their running position in that list.
        Dim dtr As System.Data.Odbc.OdbcDataReader = cmd.ExecuteReader()
        Dim dtrSchema As DataTable
        Dim ColumnsinResult As Integer
        dtrSchema = dtr.GetSchemaTable()
        ColumnsinResult = 0
        Dim fieldName As String
        Dim fieldNamelen As Integer
        Dim FieldDataType As String
        Dim FieldDisplayNumericlen As Integer
        Dim FieldDisplaylen As Integer

        Dim CurrentValue As String

        Dim LastIdValue As String
        LastIdValue = ""
        Dim SetiCom As String
        SetiCom = ValorVariable("SetiCom")

        Dim CSeti_TexttoSearch As String
        CSeti_TexttoSearch = ValorVariable("CSeti_TexttoSearch")

        Dim CSeti_CmptoSearch As String
        CSeti_CmptoSearch = ValorVariable("CSeti_CmptoSearch")

        Dim SecondLevelSelf As String

        SecondLevelSelf = ""

        ' Base URL without its "?". The form posts to it, and rows without a target URL link to
        ' it.
        If Right$(CurrentUrl, 1) = "?" Then
            SecondLevelSelf = Left(CurrentUrl, Len(CurrentUrl) - 1)
        End If

        ' Results-only mode writes just the title and jumps past the form, scripts, home link and
        ' outer tables. The matching closing tags are skipped later under the same test.
        If ValorVariable("__Report_OnlyResults") = "T" Then
            ctSend("      <p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & ValorVariable("__Report_Title") & "</b> </font>&nbsp;</p>")
            GoTo Reportheader
        End If
        ctSend("<table>")
        ctSend("<tr><td>")
        ctSend(" <form name=Seti_" & formname & " enctype='text/plain'  autocomplete='false'  method=POST action='" & System.Net.WebUtility.HtmlEncode(SecondLevelSelf) & "'>")
        ctSend("  <input type='hidden' name='SetiCom'>")
        ' The emitted doSubmitSetiScreen stores an action code in the hidden SetiCom field and
        ' then posts the form.
        ctSend(" <script language='JavaScript'>")
        ctSend(" <!--")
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
        ' The emitted isNumeric only checks when action is 5. A failing field is painted yellow,
        ' and the alert names it by the text after its last underscore: "f_Amount" has length 8
        ' and its underscore at position 2, so Right takes 6 characters, "Amount".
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
        ctSend("      <p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & ValorVariable("__Report_Title") & "</b> </font>&nbsp;</p>")
        ctSend("    </td>")
        ctSend("  </tr>")
        ctSend("  <tr>")
        ctSend("    <td height='27' bgcolor='#7B9CCE' valign='bottom'>")
        ctSend("    <font style='font-size: 11px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;")

        ' The home link also uses the URL without its "?".
        If Right$(CurrentUrl, 1) = "?" Then
            CurrentUrl = Left(CurrentUrl, CurrentUrl.Length - 1)
        End If

        ctSend("<A href='" & System.Net.WebUtility.HtmlEncode(CurrentUrl) & "'")
        ctSend("ONMOUSEOVER=" & Chr(34) & "document.images.YBHVQ.src='/home2.gif'" & Chr(34) & " ")
        ctSend("ONMOUSEOUT=" & Chr(34) & "document.images.YBHVQ.src='/home.gif'" & Chr(34))
        ctSend("><IMG border=0 NAME=YBHVQ SRC='/home.gif' width='59' height='19'></A>&nbsp;&nbsp;</font>")

        '******* query result

        ctSend("  </td></tr>")

        ctSend("      <tr>")
        ctSend("        <td width='93%' bgcolor='' height='24'><font color=#333333 style='font-size: 13px;font-family: Courier;'>")
        ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse' bordercolor='#111111' id='AutoNumber2'><tr><td height='10'></td></tr>")

        ctSend("<tr bgcolor=" & Chr(34) & Chr(34) & "><td height='1'>")
        If ValorVariable("__Report_Search_Title") = "T" Then
            ctSend("<font color=#333333 style='font-size: 13px;font-family: Courier;'>&nbsp;" & ValorVariable("__Report_Title") & " - Search Results</font><br><br>")
        End If

Reportheader:


        ' PageSize is the smaller of TotalRows and the cap. With 250 found and a cap of 25 it is
        ' 25, and the note reads "Displaying 25 rows from 250 found."; with 7 found it is 7 and no
        ' note is written.
        If TotalRows >= rowcount Then
            PageSize = rowcount
        Else
            PageSize = TotalRows
        End If

        ' Empty Then branch: in results-only mode the title table was never opened, so neither the
        ' note nor its closing tags are written.
        If ValorVariable("__Report_OnlyResults") = "T" Then
        Else
            If PageSize <> TotalRows Then
                ctSend("<font color=#333333 style='font-size: 13px;font-family: Courier;'>&nbsp;Displaying " & PageSize & " rows from " & TotalRows & " found.</font>")
            End If

            ctSend("</td></tr>")
            ctSend("</table>")
        End If

        Dim dc As Integer
        Dim rowc As Integer

        dc = 0
        rowc = 0
        ctSend("<table id='report_data' border='1'>")
        ctSend("<thead>")
        ctSend("<tr>")
        Dim ColumnaEspecial As Integer
        ColumnaEspecial = -1


        Dim FirstColumn As String
        FirstColumn = ""

        For Each column As DataRow In dtrSchema.Rows

            fieldName = column(dtrSchema.Columns("ColumnName")).ToString

            If ColumnsinResult = ColumnaEspecial Then GoTo NextColumn
            ' The first column's name is kept as the search field sent with each row link.
            If ColumnsinResult = 0 Then FirstColumn = fieldName
            fieldNamelen = Val(column(dtrSchema.Columns("ColumnSize")).ToString)
            FieldDataType = column(dtrSchema.Columns("DataType")).ToString
            FieldDisplayNumericlen = Val(column(dtrSchema.Columns("NumericPrecision")).ToString)
            FieldDisplaylen = fieldNamelen
            ' Display width is the column size by default. It becomes the numeric precision when
            ' the schema DataType text occurs inside this list (a case-insensitive substring
            ' test), and 30 for the date types. After the first column it is capped at 50, e.g. a
            ' size of 200 gives 50.
            If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", FieldDataType, vbTextCompare) Then
                FieldDisplaylen = FieldDisplayNumericlen
            End If

            If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", FieldDataType, vbTextCompare) Then
                FieldDisplaylen = 30
            End If

            If ColumnsinResult > 0 Then
                If FieldDisplaylen >= 50 Then FieldDisplaylen = 50
            End If
            ' A column named Xbuilder_Hyperlink, in any letter case, gets no header. Its index is
            ' stored so that the data loop leaves out its cells too.
            If UCase(fieldName) <> "XBUILDER_HYPERLINK" Then
                ctSend("<th>" & System.Net.WebUtility.HtmlEncode(fieldName) & "</th>")
            Else
                ColumnaEspecial = ColumnsinResult
            End If
NextColumn:
            ColumnsinResult = ColumnsinResult + 1
        Next
        ctSend("</tr>")
        ctSend("</thead>")

        ctSend("<tbody>")


        Dim activa As Boolean
        activa = False

        Dim tabla As String
        tabla = ValorVariable("__Report_TargetURL")
        ' The target page for row links is made root-relative: "orders.aspx" becomes
        ' "/orders.aspx". When it is empty, links go back to SecondLevelSelf.
        If Left(tabla, 1) <> "/" And tabla <> "" Then tabla = "/" & tabla
        Dim registro As String
        registro = ValorVariable("id")


        ' Each pass writes one row. The loop ends when dc reaches PageSize, or when reading past
        ' the last row throws and sets rowc to -1.
        Do
            dc = dc + 1
            Dim hyperlink As String
            Try
                ' The Boolean from Read is not tested. After the last row, reading column 0
                ' throws, and the outer Catch ends the loop before any tag for that row is
                ' written.
                dtr.Read()
                hyperlink = ""

                Try
                    ' Optional column: when the query has no Xbuilder_Hyperlink column, the lookup
                    ' throws and the row gets no link. Below, only whether this value is empty
                    ' matters; the value itself is not placed in the URL.
                    hyperlink = dtr("Xbuilder_Hyperlink").ToString
                Catch
                    hyperlink = ""
                End Try

                ColumnsinResult = 0
                CurrentValue = ""

                For Each column As DataRow In dtrSchema.Rows

                    CurrentValue = dtr(ColumnsinResult).ToString

                    fieldName = column(dtrSchema.Columns("ColumnName")).ToString


                    If ColumnsinResult = ColumnaEspecial Then GoTo NextColumn4
                    ' The row tag is opened while handling column 0, whose value also becomes the
                    ' search text in the link.
                    If ColumnsinResult = 0 Then
                        LastIdValue = CurrentValue
                        ' Clickable row: it navigates to the target (or SecondLevelSelf) with id,
                        ' CSeti_CmptoSearch set to the first column's name, CSeti_TexttoSearch set
                        ' to its value, and SetiCom=1b. For example, column "Code" with value "A
                        ' 1" gives "&CSeti_CmptoSearch=Code&CSeti_TexttoSearch=A%201&SetiCom=1b".
                        If hyperlink <> "" Then
                            If tabla <> "" Then
                                If activa Then
                                    ctSend("<tr class='active-row' onclick=" & Chr(34) & "location.href='" & JsAttributeString(tabla) & "?id=" & UrlQueryValue(registro) & "&CSeti_CmptoSearch=" & UrlQueryValue(FirstColumn) & "&CSeti_TexttoSearch=" & UrlQueryValue(LastIdValue) & "&SetiCom=1b'" & Chr(34) & ">")
                                Else
                                    ctSend("<tr onclick=" & Chr(34) & "location.href='" & JsAttributeString(tabla) & "?id=" & UrlQueryValue(registro) & "&CSeti_CmptoSearch=" & UrlQueryValue(FirstColumn) & "&CSeti_TexttoSearch=" & UrlQueryValue(LastIdValue) & "&SetiCom=1b'" & Chr(34) & ">")
                                End If
                            Else
                                If activa Then
                                    ctSend("<tr class='active-row' onclick=" & Chr(34) & "location.href='" & JsAttributeString(SecondLevelSelf) & "?id=" & UrlQueryValue(registro) & "&CSeti_CmptoSearch=" & UrlQueryValue(FirstColumn) & "&CSeti_TexttoSearch=" & UrlQueryValue(LastIdValue) & "&SetiCom=1b'" & Chr(34) & ">")
                                Else
                                    ctSend("<tr onclick=" & Chr(34) & "location.href='" & JsAttributeString(SecondLevelSelf) & "?id=" & UrlQueryValue(registro) & "&CSeti_CmptoSearch=" & UrlQueryValue(FirstColumn) & "&CSeti_TexttoSearch=" & UrlQueryValue(LastIdValue) & "&SetiCom=1b'" & Chr(34) & ">")
                                End If

                            End If
                        Else
                            If activa Then
                                ctSend("<tr class='active-row'>")
                            Else
                                ctSend("<tr>")
                            End If
                        End If
                    End If
                    ' Same width rule as the header loop, recomputed for each cell.
                    fieldNamelen = Val(column(dtrSchema.Columns("ColumnSize")).ToString)
                    FieldDataType = column(dtrSchema.Columns("DataType")).ToString
                    FieldDisplayNumericlen = Val(column(dtrSchema.Columns("NumericPrecision")).ToString)

                    FieldDisplaylen = fieldNamelen
                    If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", FieldDataType, vbTextCompare) Then
                        FieldDisplaylen = FieldDisplayNumericlen
                    End If

                    If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", FieldDataType, vbTextCompare) Then
                        FieldDisplaylen = 30
                    End If

                    If ColumnsinResult > 0 Then
                        If FieldDisplaylen >= 50 Then FieldDisplaylen = 50
                    End If


                    ' Cell values are HTML-encoded on both paths; linked rows only split the cell
                    ' across three writes.
                    If hyperlink = "" Then
                        ctSend("<td>" & System.Net.WebUtility.HtmlEncode(CurrentValue) & "</td>")
                    Else
                        ctSend(" <td>")
                        ctSend(System.Net.WebUtility.HtmlEncode(CurrentValue))
                        ctSend(" </td>")
                    End If
NextColumn4:
                    ColumnsinResult = ColumnsinResult + 1
                Next

                ' activa flips after every written row, so the first row is plain and every second
                ' row gets class active-row.
                activa = Not activa
                ctSend("</tr>")

            Catch

                rowc = -1
            End Try

            ' Checked after the Try, so the cap also stops the loop on a pass whose read failed.
            If dc >= PageSize Then Exit Do
        Loop Until rowc <> 0

        ctSend("</tbody>")
        ctSend("</table>")

        ' Closes the cell, table and form that were opened only outside results-only mode.
        If ValorVariable("__Report_OnlyResults") = "T" Then
        Else
            ctSend("</font></td>")
            ctSend("      </tr>")
            ctSend("")
            ctSend("  </table>")
            ctSend("  </form>")
        End If
        myConnection.Close()

        ' Resets the shared connection selector for the next caller.
        DB_Connection_Selected = 0
        Exit Sub

    End Sub

    Private Function JsAttributeString(ByVal value As String) As String
        ' Backslashes are doubled before quotes are escaped, because the other order would double
        ' the backslash just added. HtmlEncode goes last because the browser decodes the attribute
        ' before running the script: O'Brien becomes O\'Brien, then O\&#39;Brien. Nothing gives
        ' "".
        Return System.Net.WebUtility.HtmlEncode(If(value, "").Replace("\", "\\").Replace("'", "\'"))
    End Function

    ''' <summary>
    ''' Percent-encodes a query value with Uri.EscapeDataString, e.g. "a b&amp;c" becomes
    ''' "a%20b%26c"; Nothing gives an empty string.
    ''' </summary>
    Private Function UrlQueryValue(ByVal value As String) As String
        Return Uri.EscapeDataString(If(value, ""))
    End Function

    ''' <summary>
    ''' Writes &lt;option&gt; elements for a drop-down and marks as selected the entry that equals
    ''' CurrentValue. TableName may be a table name, a SELECT, a bracket list, or any of these with
    ''' a connection prefix. The untouched arguments are kept in SourceTable and DesiredValue for
    ''' the ODBC hand-off.
    ''' </summary>
    Public Sub Populate_ValidatedValues_Report(ByVal TableName As String, ByVal CurrentValue As String)
        Dim SourceTable As String
        SourceTable = TableName
        Dim DesiredValue As String
        DesiredValue = CurrentValue

        Dim x As String
        Dim y As String

        x = ""
        y = ""

        x = TableName

        ' A bracket list becomes a literal query. "[Red] [Blue]" loses the spaces around its
        ' brackets, has any quotes doubled, and ends as "select 'Red' as n union all select 'Blue'
        ' as n order by n". The loop repeats because runs of several spaces need more than one
        ' pass.
        x = Replace(x, vbCr, "")
        x = Replace(x, vbLf, "")
        x = Trim(x)
        If Left(x, 1) = "[" And Right(x, 1) = "]" Then
            Do
                x = Replace(x, " [", "[")
                x = Replace(x, "] ", "]")
            Loop Until InStr(x, " [", vbBinaryCompare) = 0 And InStr(x, "] ", vbBinaryCompare) = 0
            x = Replace(x, "'", "''")
            x = Replace(x, "][", "' as n union all select '")
            x = Replace(x, "]", "' as n order by n")
            x = Replace(x, "[", "select '")
            TableName = x
        End If

        Dim Prefix As String
        DB_Connection_Selected = MAIN_Db_Connection_Selected
        Prefix = Left$(TableName, 3)

        If (Right$(Prefix, 1) = ":" Or Right$(Prefix, 1) = "^") And (Left$(Prefix, 2) >= "00" And Left$(Prefix, 2) <= "99") Then
            DB_Connection_Selected = Val(Left$(Prefix, 2))
            TableName = Right(TableName, Len(TableName) - 3)
        Else
            DB_Connection_Selected = MAIN_Db_Connection_Selected
            If Right$(Prefix, 1) = ":" Or Right$(Prefix, 1) = "^" Then
                TableName = Right(TableName, Len(TableName) - 3)
            End If
        End If

        ' ODBC data source names go to the ODBC variant with the original arguments, because
        ' TableName has already been rewritten here.
        If Left(DB_Connection_Server(DB_Connection_Selected), 4).ToUpper = "DSN=" Then
            PopulateODBC_ValidatedValues_Report(SourceTable, DesiredValue)
            Exit Sub
        End If

        Dim myConnection As SqlConnection
        myConnection = New SqlConnection()
        myConnection.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
        myConnection.Open()

        Dim rowc As Integer
        Dim FirstColumn As String
        Dim query As String
        Dim addidS As Integer
        Dim ChangeStarTo As Integer
        Dim ofquery As SqlCommand
        Dim cmd As SqlCommand
        Dim dtr As SqlDataReader
        Dim dtrOF As SqlDataReader
        Dim dc As Integer
        Dim dtrSchema As DataTable
        rowc = 0
        FirstColumn = ""
        query = ""
        addidS = 0
        ChangeStarTo = 0


        ' A trailing "-" drops the id column: "Colors-" is queried as "Select * from Colors" and
        ' ends up as a single-column list.
        If Right$(TableName, 1) = "-" Then
            ChangeStarTo = -1
            TableName = Left(TableName, Len(TableName) - 1)
        End If

        Try
            ' A bare table name becomes "Select id,* from T", and addidS marks it for rewriting;
            ' text starting with SELECT is used as given.
            If Left(TableName, 6).ToUpper <> "SELECT" Then
                If ChangeStarTo Then
                    query = "Select * from " & TableName
                Else
                    query = "Select id,* from " & TableName
                End If
                addidS = -1
            Else
                query = TableName
            End If
            ofquery = New SqlCommand(query, myConnection)
            dtrOF = ofquery.ExecuteReader()
            dtrSchema = dtrOF.GetSchemaTable()
            dc = 0
            ' Probe run: records the name of the 4th result column (the 3rd with "-"). With fewer
            ' columns, or if the query throws, FirstColumn stays empty. For "Select id,* from T"
            ' over columns id, Code and Name, the 4th result column is Name.
            For Each column As DataRow In dtrSchema.Rows
                dc = dc + 1
                FirstColumn = column(dtrSchema.Columns("ColumnName")).ToString
                If ChangeStarTo Then
                    If dc = 3 Then Exit For
                Else
                    If dc = 4 Then Exit For
                End If
            Next
            If ChangeStarTo Then
                If dc <= 2 Then
                    FirstColumn = ""
                End If
            Else
                If dc <= 3 Then
                    FirstColumn = ""
                End If
            End If
            ofquery.Dispose()
        Catch
            FirstColumn = ""
        End Try

        ' A SqlConnection without MARS allows one open reader, and dtrOF is not closed here, so
        ' the connection is cycled before the next command.
        myConnection.Close()
        myConnection.Open()

        ' For a bare table name, the star is replaced by that column and the query is sorted on
        ' it. "Select id,* from T" becomes "Select id,Name from T order by Name", so id is the
        ' option value and Name its label.
        If addidS And (FirstColumn <> "") Then
            query = Replace(query, "*", FirstColumn) & " order by " & FirstColumn
        End If

        ' With "-" the two-column path is abandoned: the query, already rewritten to "Select Name
        ' from T order by Name", is listed as plain text below.
        If ChangeStarTo Then
            FirstColumn = ""
            query = Replace(query, "Select id,", "Select ")
        End If

        ' Two-column list: column 0 is the option value and column 1 its label. The loop ends when
        ' a read past the end throws.
        If FirstColumn <> "" Then

            rowc = 0

            cmd = New SqlCommand(query, myConnection)
            dtr = cmd.ExecuteReader()

            Do
                Try
                    dtr.Read()
                    x = dtr(0).ToString
                    y = dtr(1).ToString
                    ' The "··[ENTER]··" marker, raw or written as HTML entities, is turned into CR
                    ' LF before encoding.
                    x = Replace(x, "··[ENTER]··", vbCrLf)
                    x = Replace(x, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)
                    y = Replace(y, "··[ENTER]··", vbCrLf)
                    y = Replace(y, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)
                    ' Selection compares CurrentValue with the value column, not with the label.
                    If CurrentValue = x Then
                        ctSend("<option value=" & Chr(34) & System.Net.WebUtility.HtmlEncode(x) & Chr(34) & " selected>" & System.Net.WebUtility.HtmlEncode(y) & "</option>")
                    Else
                        ctSend("<option value=" & Chr(34) & System.Net.WebUtility.HtmlEncode(x) & Chr(34) & ">" & System.Net.WebUtility.HtmlEncode(y) & "</option>")
                    End If
                Catch ex As Exception
                    rowc = -1
                End Try

            Loop Until rowc = -1

            dtr.Close()
            cmd.Dispose()

        Else

            ' Single-column list. A first pass counts rows, stopping at two, to find out whether
            ' the source returns exactly one value.
            rowc = 0
            dc = 0

            cmd = New SqlCommand(query, myConnection)
            dtr = cmd.ExecuteReader()

            x = ""
            Do
                Try
                    dtr.Read()
                    dc = dc + 1
                    x = dtr(0).ToString
                Catch ex As Exception
                    ' A failed read takes back its increment, so dc is the number of rows actually
                    ' read, at most 2.
                    dc = dc - 1
                    rowc = -1
                End Try
                If dc >= 2 Then Exit Do
            Loop Until rowc = -1

            dtr.Close()
            cmd.Dispose()

            ' Exactly one non-empty value is used as the list source itself: a bracket list is
            ' converted as above, and any other text runs as the query. With two or more rows, the
            ' original query is listed directly.
            If x <> "" And dc = 1 Then
                x = Replace(x, vbCr, "")
                x = Replace(x, vbLf, "")
                x = Trim(x)

                If Left(x, 1) = "[" And Right(x, 1) = "]" Then
                    Do
                        x = Replace(x, " [", "[")
                        x = Replace(x, "] ", "]")
                    Loop Until InStr(x, " [", vbBinaryCompare) = 0 And InStr(x, "] ", vbBinaryCompare) = 0
                    x = Replace(x, "'", "''")
                    x = Replace(x, "][", "' as n union all select '")
                    x = Replace(x, "]", "' as n order by n")
                    x = Replace(x, "[", "select '")
                End If
                query = x
            End If

            rowc = 0

            cmd = New SqlCommand(query, myConnection)
            dtr = cmd.ExecuteReader()

            Do
                Try
                    dtr.Read()
                    x = dtr(0).ToString
                    x = Replace(x, "··[ENTER]··", vbCrLf)
                    x = Replace(x, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)
                    ' An entry of the form "label...|...key" is selected by the text after the
                    ' 7-character marker. For "Red...|...R", InStr gives 4, so Right takes 11 - 4
                    ' - 6 = 1 character, "R". The option has no value attribute, so the browser
                    ' submits the whole text.
                    If InStr(x, "...|...", vbBinaryCompare) Then
                        If CurrentValue = Right(x, Len(x) - InStr(x, "...|...", vbBinaryCompare) - 6) Then
                            ctSend("<option selected>" & System.Net.WebUtility.HtmlEncode(x) & "</option>")
                        Else
                            ctSend("<option>" & System.Net.WebUtility.HtmlEncode(x) & "</option>")
                        End If
                    Else
                        If CurrentValue = x Then
                            ctSend("<option selected>" & System.Net.WebUtility.HtmlEncode(x) & "</option>")
                        Else
                            ctSend("<option>" & System.Net.WebUtility.HtmlEncode(x) & "</option>")
                        End If
                    End If
                Catch ex As Exception
                    rowc = -1
                End Try
            Loop Until rowc = -1

            dtr.Close()

            cmd.Dispose()

        End If

        ' Resets the shared connection selector; the DSN hand-off exits before reaching this line.
        myConnection.Close()
        DB_Connection_Selected = 0

    End Sub

End Module
