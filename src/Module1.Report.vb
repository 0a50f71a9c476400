Imports System.Net

Partial Module Module1

    ''' <summary>
    ''' Builds the report page for the current request. It works out the form action and the
    ''' database connection, then counts the query's rows. With rows and SetiCom "9" it hands over
    ''' to DisplayList_Report. Otherwise it writes the parameter form described by __Report_Row, or,
    ''' in results-only mode with no rows, a "No Data To Display" table.
    ''' </summary>
    Public Sub ReportShow()

        Dim source As String = RandomCod()
        ' The hyphen-free code becomes part of the form name Seti_<code>. That name is later used
        ' as a bare JavaScript identifier in the Report link, where a hyphen would be read as
        ' subtraction.
        Dim SourceForm As String = Replace(source, "-", "")
        ' SetiCom is the hidden field posted by the form below; the Report button sets it to 9
        ' before submitting.
        Dim ProcessOperation As String = ValorVariable("SetiCom")

        ' DisplayList_Report sets this same variable to "F" when it draws the list.
        AsignaValor("T", "__Screen_Form")
        Dim ajust As Integer = 0
        Dim action As String
        ' The action is the lowercased requested page plus any query string, for example PageReq
        ' "Sales" with query "a=1" gives "/sales?a=1".
        If ValorVariable("CGI_QUERY_STRING") = "" Then
            action = "/" & LCase(ValorVariable("PageReq"))
        Else
            action = "/" & LCase(ValorVariable("PageReq")) & "?" & ValorVariable("CGI_QUERY_STRING")
        End If
        ' Collapses a doubled slash such as the one produced when PageReq already starts with "/":
        ' "//sales" becomes "/sales".
        action = Replace(action, "//", "/")
        ' Everything from "&CSeti_CmptoSearch=" onward is cut, matching case-insensitively, so
        ' search parameters added by the row links in DisplayList_Report do not carry into the
        ' form action. Example: "/sales?id=5&CSeti_CmptoSearch=Name" becomes "/sales?id=5". InStr
        ' gives 0 when absent, which counts as False.
        ajust = InStr(1, action, "&CSeti_CmptoSearch=", CompareMethod.Text)
        If ajust Then
            action = Left(action, ajust - 1)
        End If


        Dim sql As String = ""
        Dim sql0 As String

        sql = ValorVariable("__Report_Query")
        ' Backticks in the stored query are turned into single quotes, so `x` in the setting
        ' reaches the server as 'x'.
        sql = Replace(sql, "`", "'")
        Dim newsql As String = ""
        MAIN_Db_Connection_Selected = 0
        DB_Connection_Selected = 0

        ' An optional prefix of two digits plus ":" or "^" selects the connection. Example:
        ' "02:SELECT a FROM t" runs "SELECT a FROM t" on connection 2. The digit check is a text
        ' comparison.
        Dim subsql As String = Left(sql, 3)
        If (Right(subsql, 1) = ":" Or Right(subsql, 1) = "^") And (Left(subsql, 2) >= "00" And Left(subsql, 2) <= "99") Then
            DB_Connection_Selected = Val(Left(subsql, 2))
            sql = Right(sql, Len(sql) - 3)
        Else
            DB_Connection_Selected = 0
            ' A ":" or "^" in third place without a valid index is still stripped, and the main
            ' connection (0) is used.
            If Right(subsql, 1) = ":" Or Right(subsql, 1) = "^" Then
                sql = Right(sql, Len(sql) - 3)
            End If
        End If
        ' DisplayList_Report starts from MAIN_Db_Connection_Selected, so this copy must be set
        ' before that call.
        MAIN_Db_Connection_Selected = DB_Connection_Selected


        ' ODBC connections are handled entirely by ReportODBCShow. Returning here also skips the
        ' connection-index reset at the end of this method.
        If Left(DB_Connection_Server(DB_Connection_Selected), 4).ToUpper = "DSN=" Then
            ReportODBCShow()
            Exit Sub
        End If


        newsql = sql
        'removing an order by clause
        Dim sqlorder As String = ""
        ' The count wraps the query as a derived table, and SQL Server rejects ORDER BY there
        ' without TOP, so the text is cut at the first "order by" (any case). Example: "SELECT a
        ' FROM t ORDER BY a" becomes "select count(*) as n from (SELECT a FROM t ) a".
        ajust = InStr(1, newsql, "order by", CompareMethod.Text)
        If ajust Then
            sqlorder = "select count(*) as n from (" & Left(newsql, ajust - 1) & ") a"
        Else
            sqlorder = "select count(*) as n from (" & newsql & ") a"
        End If

        Dim n As Long = 0

        'conectarse con la base de datos
        AsignaValor("", "ReportShow_Error")
        ' Any exception while writing the form falls to the outer Catch, which shows the error
        ' form instead.
        Try
            ' Count failures are caught separately: the message is kept in ReportShow_Error and n
            ' becomes 0, so the page still renders as if no rows were found.
            Try
                Dim con1 = New SqlClient.SqlConnection()
                con1.ConnectionString = (DB_Connection_Server(DB_Connection_Selected))
                con1.Open()

                Dim cmd1 As New SqlClient.SqlCommand(sqlorder, con1)
                Dim rdr1 As System.Data.SqlClient.SqlDataReader
                rdr1 = cmd1.ExecuteReader()
                ' The count query returns exactly one row with the column n.
                rdr1.Read()
                n = rdr1("n")
                rdr1.Close()
                cmd1.Dispose()
                con1.Close()
            Catch ex As Exception
                AsignaValor(ex.Message.ToString, "ReportShow_Error")
                n = 0
            End Try

            If n <> 0 Then
                ' Rows exist and the Report button was pressed. When rows exist but SetiCom is
                ' anything else, the code falls through to draw the parameter form.
                If ProcessOperation = "9" Then
                    If DB_Connection_Selected <> 0 Then
                        ' DisplayList_Report parses the prefix again, so the index is rebuilt as
                        ' two digits. Example: 3 gives Str " 3", trimmed "3", then "03", so the
                        ' query becomes "03:SELECT ...". Index 12 gives "012", and Right keeps
                        ' "12".
                        DisplayList_Report(n, Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & sql, action)
                    Else
                        DisplayList_Report(n, sql, action)
                    End If
                    Exit Sub
                End If
            Else
                ' A count failure has already stored its message, so this text only appears for a
                ' real empty result.
                If ValorVariable("ReportShow_Error") = "" Then AsignaValor("(0) Rows Returned. Query O.K.", "ReportShow_Error")
                ' In results-only mode with no rows, only the title and an empty table are
                ' written. Exit Try leaves the outer Try and goes straight to the connection
                ' reset.
                If ValorVariable("__Report_OnlyResults") = "T" Then
                    ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse;font-size: 14px;font-family: Arial, Helvetica, sans-serif;' bordercolor='#111111' width='750' id='AutoNumber1' height='1' bordercolorlight='#FFFFFF' bgcolor='#FFFFFF'>")
                    ctSend("  <tr>")
                    ctSend("    <td width='750' height='27' >")
                    ctSend("      <p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & ValorVariable("__Report_Title") & "</b> </font>&nbsp;</p>")
                    ctSend("    </td>")
                    ctSend("  </tr>")
                    ctSend("</table>")
                    ctSend("<table id='report_data' class='styled-table' border='1'><tbody><tr> <td valign='top'>   No Data To Display </td></tr></tbody></table>")
                    Exit Try
                End If
            End If

            ' The form posts back to the cleaned action. doSubmitSetiReportShow fills SetiCom and
            ' submits, so clicking Report brings the next request into the list branch above.
            ctSend(" <form name=Seti_" & SourceForm & " enctype='text/plain'  autocomplete='false'  method=POST action='" & WebUtility.HtmlEncode(action) & "'>")
            ctSend("  <input type='hidden' name='SetiCom'>")
            ctSend(" <script language='JavaScript'>")
            ctSend(" <!--")
            ctSend(" function doSubmitSetiReportShow(theForm, action)")
            ctSend(" {")
            ctSend("  theForm.SetiCom.value = action;")
            ctSend("")
            ctSend("theForm.submit();")
            ctSend("}")
            ctSend(" -->")
            ctSend(" </script>")
            ' Client-side copies of the VB string helpers, used by isNumeric.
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

            ' isNumeric only checks when action is 5. The alert names the field by the text after
            ' its last underscore, for example "Cmp_Amount": length 10, last "_" at position 4, so
            ' Right gives "Amount".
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
            ' A comma is appended so a final "Report" entry also matches, for example
            ' "Print,Report" becomes "Print,Report,"; the match ignores case.
            sql = ValorVariable("__Report_Commands") & ","
            If InStr(1, sql, "Report,", CompareMethod.Text) Then
                ' This reads the variable named ProcessOperation, not the local ProcessOperation
                ' that holds SetiCom; when it is "T" the button image has no link.
                If ValorVariable("ProcessOperation") = "T" Then
                    ctSend("<IMG border=0 NAME=ENBLI SRC=""/report.gif"" width='59' height='19'>&nbsp;")
                Else
                    ctSend("<A href='javascript:doSubmitSetiReportShow(Seti_" & SourceForm & ",9)' ONMOUSEOVER=""document.images.ENBLI.src='/report2.gif'"" ONMOUSEOUT=""document.images.ENBLI.src='/report.gif'""><IMG border=0 NAME=ENBLI SRC=""/report.gif"" width='59' height='19'></A>&nbsp;")
                End If
            End If
            ctSend("&nbsp;&nbsp;</font>")
            ctSend("  </tr>")
            ctSend("  <tr>")
            ctSend("    <td width='750' height='7' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF' colspan='2'>")
            ctSend("    <span style='vertical-align: middle'>")
            ctSend("  <table><tr>")

            ' __Report_Row holds field specs separated by "·". A separator is appended so every
            ' item ends with one, and a leading separator is dropped so the first item is not
            ' empty.
            sql0 = ValorVariable("__Report_Row") & "·"
            If Left(sql0, 1) = "·" Then sql0 = Right(sql0, Len(sql0) - 1)


            ' Each pass cuts off one item; the loop ends when the list is used up.
            Do While sql0 <> ""
                ajust = InStr(sql0, "·")
                Dim tmpField As String = ""
                tmpField = Left(sql0, ajust - 1)
                sql0 = Right(sql0, Len(sql0) - ajust)
                ' With ">", the part before it is the spec, and any "::" in the spec becomes
                ' ":field:". Example: "-::SELECT id,name FROM r>Region" gives "-:Region:SELECT
                ' id,name FROM r". Without ">", the item is a plain text field: "Name" gives
                ' "=:Name:".
                ajust = InStr(tmpField, ">")
                Dim Line As String = ""
                If ajust Then
                    Line = Left(tmpField, ajust - 1)
                    tmpField = Right(tmpField, Len(tmpField) - ajust)
                    Line = Replace(Line, "::", ":" & tmpField & ":")
                Else
                    Line = "=:" & tmpField & ":"
                End If
                Dim auxL As String = ""
                Dim auxT As String = ""
                Dim auxComments As String = ""
                Dim auxLong As Integer = 0
                ' The spec is split at its first two colons into type code, label and options
                ' (auxComments). Example: "-:Region:SELECT ..." gives "-", "Region" and "SELECT
                ' ...". With fewer than two colons, Left receives -1 and throws, which leads to
                ' the error form.
                ajust = InStr(Line, ":")
                auxL = Left(Line, ajust - 1)
                Line = Right(Line, Len(Line) - ajust)
                ajust = InStr(Line, ":")
                auxT = Left(Line, ajust - 1)
                Line = Right(Line, Len(Line) - ajust)
                auxComments = Line
                ' Every field uses a fixed length of 50 for maxlength, and the same value for size
                ' after the cap of 68 below.
                auxLong = 50
                ctSend("<font color=#333333 style='font-size: 13px;font-family: Courier;'>&nbsp;" & auxT & "</font>") 'v2.1.3

                Dim ValorActual As String = ""
                ' The current value is whatever was posted as Cmp_<field>, so values entered
                ' earlier are refilled.
                Dim aux = ValorVariable("Cmp_" & tmpField)
                ValorActual = aux
                ' Type codes: "=" gives a text box or combo box, "-" a text box or dropdown, "+" a
                ' textarea, "." a checkbox, and "D" a date picker. Any other code writes only the
                ' label.
                Select Case auxL
                    Case "="
                        If auxComments <> "" Then
                            ctSend("<span style='vertical-align: middle'>")

                            ' KendoElement is set to -1 after the first widget, so the stylesheets
                            ' and scripts are written once, no matter how many widgets follow.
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

                            ' Text before "²" in the options becomes the placeholder and sets the
                            ' width at 8 px per character. Example: "Choose a region²SELECT ..."
                            ' is 15 characters, so 120px. Without "²" the width is 250px.
                            ajust = InStr(auxComments, "²")
                            Dim setWidth As String = ""
                            If ajust <> 0 Then
                                setWidth = Left(auxComments, ajust - 1)
                                auxComments = Right(auxComments, Len(auxComments) - ajust)
                            End If
                            Dim set3 As String = ""
                            If setWidth.Length <> 0 Then
                                set3 = "width:" & (setWidth.Length * 8).ToString.Trim & "px;"
                            Else
                                set3 = "width:250px;"
                            End If
                            ctSend("<select placeholder='" & setWidth & "' id='Cmp_" & tmpField & "' name='Cmp_" & tmpField & "' style='" & set3 & " font-family: Courier; font-size: font-size: 13px; vertical-align: top;font-size: 18px; border-style: solid; border-width: 1; background-color:#99CCFF'>")
                            ctSend("<option value='0'>Select ...</option>" & vbCrLf)
                            ' "__cmp_id__" in the options query is replaced, ignoring case, with
                            ' the cmp_id variable. For a non-main connection the same two-digit
                            ' prefix is added, so the populate routine uses the report's
                            ' connection.
                            If DB_Connection_Selected <> 0 Then
                                Populate_ValidatedValues_Report(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(auxComments, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), ValorActual)
                            Else
                                Populate_ValidatedValues_Report(Replace(auxComments, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), ValorActual)
                            End If

                            ctSend("</select>")
                            ' The combo box ("=") allows typed values; the "-" branch below uses
                            ' kendoDropDownList instead.
                            ctSend("<script>$('#Cmp_" & tmpField & "').kendoComboBox();</script>")
                            ctSend("    </span>")

                        Else
                            Dim msize As Integer = 0
                            If auxLong >= 68 Then
                                msize = 68
                            Else
                                msize = auxLong
                            End If
                            ' The field starts readonly and becomes editable only when it gets
                            ' focus. The value is HTML-encoded because it comes from posted input.
                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" name='Cmp_" & tmpField & "' value='" & WebUtility.HtmlEncode(ValorActual) & "' maxlength='" & auxLong & "' size='" & msize & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                        End If
                    Case "-" 'Listbox
                        If auxComments <> "" Then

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

                            ajust = InStr(auxComments, "²")
                            Dim setWidth As String = ""
                            If ajust <> 0 Then
                                setWidth = Left(auxComments, ajust - 1)
                                auxComments = Right(auxComments, Len(auxComments) - ajust)
                            End If
                            Dim set3 As String = ""
                            If setWidth.Length <> 0 Then
                                set3 = "width:" & (setWidth.Length * 8).ToString.Trim & "px;"
                            Else
                                set3 = "width:250px;"
                            End If
                            ctSend("<select placeholder='" & setWidth & "' id='Cmp_" & tmpField & "' name='Cmp_" & tmpField & "' style='" & set3 & " font-family: Courier; font-size: font-size: 13px; vertical-align: top;font-size: 18px; border-style: solid; border-width: 1; background-color:#99CCFF'>")
                            ctSend("<option value='0'>Select ...</option>" & vbCrLf)
                            If DB_Connection_Selected <> 0 Then
                                Populate_ValidatedValues(Right("0" & Trim(Str(DB_Connection_Selected)), 2) & ":" & Replace(auxComments, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), ValorActual)
                            Else
                                Populate_ValidatedValues(Replace(auxComments, "__cmp_id__", ValorVariable("cmp_id"), , , CompareMethod.Text), ValorActual)
                            End If

                            ctSend("</select>")
                            ctSend("<script>$('#Cmp_" & tmpField & "').kendoDropDownList();</script>")
                            ctSend("    </span>")

                        Else
                            Dim msize As Integer = 0
                            If auxLong >= 68 Then
                                msize = 68
                            Else
                                msize = auxLong
                            End If
                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" name='Cmp_" & tmpField & "' value='" & WebUtility.HtmlEncode(ValorActual) & "' maxlength='" & auxLong & "' size='" & msize & "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                        End If
                    Case "+" 'Comment
                        ctSend("<br>&nbsp;&nbsp;&nbsp;<textarea rows='10' name='Cmp_" & tmpField & "' cols='85'>" & WebUtility.HtmlEncode(ValorActual) & "</textarea>")

                    Case "."
                        ' A fresh random suffix per checkbox gives each one its own script
                        ' function and checkbox name, so several checkboxes can coexist in one
                        ' form.
                        Dim RndText As String = Replace(RandomCod(), "-", "")
                        ctSend("  <SCRIPT language=JavaScript type=text/javascript>")
                        ctSend("    function TestCKBox_Active_" & RndText & "()")
                        ctSend("    {")
                        ctSend("     document.Seti_" & SourceForm & "['Cmp_" & tmpField & "'].value =")
                        ' Only the hidden Cmp_<field> input is named like a field. The checkbox's
                        ' click handler copies its state into it as 'T' or 'F', and that is what
                        ' gets posted.
                        ctSend("     (document.Seti_" & SourceForm & "['CheckBox_Active_" & RndText & "'].checked) ? 'T' : 'F';")
                        ctSend("    }")
                        ctSend(" </script>")
                        'v 1.2.2
                        If ValorActual = "T" Then
                            ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" type='checkbox' name='CheckBox_Active_" & RndText & "' onclick='TestCKBox_Active_" & RndText & "()' checked>")
                        Else
                            ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" type='checkbox' name='CheckBox_Active_" & RndText & "' onclick='TestCKBox_Active_" & RndText & "()'>")
                        End If
                        ctSend("<input type='hidden' name='Cmp_" & tmpField & "' value='" & WebUtility.HtmlEncode(ValorActual) & "'>")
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
                        ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" & tmpField & "' name='Cmp_" & tmpField & "' value='" & WebUtility.HtmlEncode(ValorActual) & "' maxlength='" & auxLong & "' style='width:110px; font-family: Courier; font-size: 12px; border-style: solid; border-width: 1'>")
                        ' For "D" fields the options text is passed straight through as the date
                        ' format.
                        ctSend("<script>$('#Cmp_" & tmpField & "').kendoDatePicker({ format: '" & auxComments & "' });</script>")
                End Select
                ctSend("<br>")
            Loop
            ctSend("  </tr></table>")
            ctSend("    <br>")
            ctSend("    </span>")
            ctSend("    </td>")
            ctSend("  </tr>")

            ctSend("  </table>")
            ctSend("  </form>")

        Catch ex As Exception
            ' The message shows the query after the prefix was removed, before the ORDER BY cut.
            FatalErrorMessage = "Xbuilder Runtime Error - Query to Retrieve:" & newsql & "<br><br><i>&nbsp;" & ex.Message.ToString & "</i>"
            ShowFormWithError_Report(SourceForm, action, FatalErrorMessage)
        End Try
        ' Both indexes return to the main connection. The list branch returns earlier and leaves
        ' this to DisplayList_Report, whose SqlClient path zeroes only DB_Connection_Selected.
        MAIN_Db_Connection_Selected = 0
        DB_Connection_Selected = 0
    End Sub

End Module
