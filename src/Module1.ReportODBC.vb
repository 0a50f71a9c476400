Imports System.Data.Odbc

Partial Module Module1
    Public Sub ReportODBCShow()

        ' Form names and checkbox function names are built from a random code with its dashes
        ' removed, so each `Seti_<code>` is a valid JavaScript identifier for
        ' `document.Seti_<code>` and `TestCKBox_Active_<code>()`.
        Dim TheRandomForm As String
        TheRandomForm = Replace(RandomCod(), "-", "")


        ' Action code posted by the form's hidden SetiCom field; "9" comes from the Report button
        ' emitted below and selects the results listing instead of the filter form.
        Dim SetiCom As String = ValorVariable("SetiCom")

        AsignaValor("T", "__Screen_Form")


        Dim lposreturnto As Integer = 0

        ' The form posts back to the page it came from; the URL is rebuilt from PageReq in lower
        ' case plus the raw query string, if there is one.
        Dim thisPageReq As String

        If ValorVariable("CGI_QUERY_STRING") = "" Then
            thisPageReq = "/" + LCase(ValorVariable("PageReq"))
        Else
            thisPageReq = "/" + LCase(ValorVariable("PageReq")) + "?" + ValorVariable("CGI_QUERY_STRING")
        End If

        ' A PageReq that already starts with a slash would give "//rep"; collapsing double slashes
        ' turns it into "/rep".
        thisPageReq = Replace(thisPageReq, "//", "/")

        ' Everything from the first "&CSeti_CmptoSearch=" onward is cut off, case-insensitively
        ' (compare mode 1), so "/rep?a=1&CSeti_CmptoSearch=x&b=2" becomes "/rep?a=1" and the
        ' search parameter is not carried into the post-back URL.
        lposreturnto = InStr(1, thisPageReq, "&CSeti_CmptoSearch=", 1)

        If lposreturnto = 0 Then
        Else
            thisPageReq = Left(thisPageReq, lposreturnto - 1)
        End If

        Dim MyQ As String = ""

        MyQ = ValorVariable("__Report_Query")
        ' The stored report query uses backticks where SQL needs single quotes.
        MyQ = Replace(MyQ, "`", "'")

        Dim MyQ_Row As String = ""

        ' Both connection selectors are module-level values shared with the list and lookup
        ' routines; they are zeroed first so a value left by an earlier request cannot leak into
        ' this one.
        MAIN_Db_Connection_Selected = 0
        DB_Connection_Selected = 0

        ' A query may start with a three-character connection prefix: two characters ending in ":"
        ' or "^". For "03:select * from t", d00 is "03:", the connection becomes 3 and MyQ becomes
        ' "select * from t". For "xy:select ...", the prefix is still stripped but connection 0 is
        ' used.
        Dim d00 As String = Left(MyQ, 3)

        If (Right(d00, 1) = ":" Or Right(d00, 1) = "^") And ((Left(d00, 2) >= "00" And Left(d00, 2) <= "99")) Then
            DB_Connection_Selected = Val(Left(d00, 2))
            MyQ = Right(MyQ, Len(MyQ) - 3)
        Else
            DB_Connection_Selected = 0
            If Right(d00, 1) = ":" Or Right(d00, 1) = "^" Then
                MyQ = Right(MyQ, Len(MyQ) - 3)
            End If
        End If

        ' MAIN_Db_Connection_Selected keeps the chosen connection alongside DB_Connection_Selected
        ' for the routines called below.
        MAIN_Db_Connection_Selected = DB_Connection_Selected

        ' MyQ_Row is the query without its prefix; it is used for the count, passed to the listing
        ' and shown in the error text.
        MyQ_Row = MyQ

        Dim MyQ_RowCount As String = ""

        ' The row count wraps the query in a derived table, and a trailing ORDER BY is dropped
        ' first, found case-insensitively. For example, "select a from t order by a" becomes
        ' "select count(*) as n from (select a from t ) a". Only the first "order by" is looked
        ' for, and everything after it is discarded.
        lposreturnto = InStr(1, MyQ_Row, "order by", 1)

        If lposreturnto = 0 Then
            MyQ_RowCount = "select count(*) as n from (" + MyQ_Row + ") a"
        Else
            MyQ_RowCount = "select count(*) as n from (" + Left(MyQ_Row, lposreturnto - 1) + ") a"
        End If

        Dim MyRowCount As Long = 0

        ' The error slot is cleared before the count runs, so the empty test after the count
        ' reflects only this request.
        AsignaValor("", "ReportShow_Error")

        ' The outer Try covers rendering, descriptor parsing and the lookup population. Its Catch
        ' replaces the output with the error form built from FatalErrorMessage.
        Try

            ' The inner Try isolates the count query. If it fails, the database message is stored
            ' in ReportShow_Error and the count is treated as zero, so the page still renders
            ' instead of jumping to the fatal handler.
            Try

                Dim MyODBCConnection As New OdbcConnection

                ' The connection string is picked by the connection number parsed from the prefix,
                ' with 0 when there was no numeric prefix.
                MyODBCConnection.ConnectionString = DB_Connection_Server(DB_Connection_Selected)

                MyODBCConnection.Open()

                Dim CommandX As New OdbcCommand(MyQ_RowCount, MyODBCConnection)

                Dim MyDataReader As OdbcDataReader
                MyDataReader = CommandX.ExecuteReader()

                MyDataReader.Read()

                ' count(*) over a derived table yields exactly one row, so the single Read is
                ' followed directly by reading column n.
                MyRowCount = MyDataReader("n")

                MyDataReader.Close()
                CommandX.Dispose()

                MyODBCConnection.Close()

            Catch Ex As Exception

                AsignaValor(Ex.Message.ToString, "ReportShow_Error")

                MyRowCount = 0

            End Try

            ' When the count is zero, a failed query and an empty result are told apart by whether
            ' ReportShow_Error was already set. The "(0) Rows Returned" text marks the
            ' empty-but-valid case.
            If MyRowCount = 0 Then
                If ValorVariable("ReportShow_Error") = "" Then AsignaValor("(0) Rows Returned. Query O.K.", "ReportShow_Error")
                ' In results-only mode with no rows, just the title and a "No Data To Display"
                ' table are sent. Exit Try then skips the filter form and goes straight to the
                ' connection reset at the end.
                If ValorVariable("__Report_OnlyResults") = "T" Then
                    ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse;font-size: 14px;font-family: Arial, Helvetica, sans-serif;' bordercolor='#111111' width='750' id='AutoNumber1' height='1' bordercolorlight='#FFFFFF' bgcolor='#FFFFFF'>")
                    ctSend("  <tr>")
                    ctSend("    <td width='750' height='27' >")
                    ctSend("      <p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" + ValorVariable("__Report_Title") + "</b> </font>&nbsp;</p>")
                    ctSend("    </td>")
                    ctSend("  </tr>")
                    ctSend("</table>")
                    ctSend("<table id='report_data' class='styled-table' border='1'><tbody><tr> <td valign='top'>   No Data To Display </td></tr></tbody></table>")
                    Exit Try
                End If
            Else
                ' With rows and action "9", the listing is shown instead of the form. The
                ' two-digit prefix is re-added so the listing runs on the same connection: Str(3)
                ' is " 3", Trim gives "3", and Right("03", 2) gives "03:". For 12, "012" becomes
                ' "12:".
                If SetiCom = "9" Then
                    If DB_Connection_Selected <> 0 Then
                        DisplayODBCList_Report(CInt(MyRowCount), Right("0" + Trim(Str(DB_Connection_Selected)), 2) + ":" + MyQ_Row, thisPageReq)
                    Else
                        DisplayODBCList_Report(CInt(MyRowCount), MyQ_Row, thisPageReq)
                    End If
                    ' Exit Sub returns before the reset at the end of the method, so both
                    ' connection selectors still hold the chosen connection after the listing is
                    ' shown.
                    Exit Sub
                End If
            End If

            ' All filter inputs below post back to thisPageReq inside this uniquely named form.
            ' The doSubmitSetiReportShow function sets the hidden SetiCom to the requested action
            ' before submitting.
            ctSend(" <form name=Seti_" + TheRandomForm + " enctype='text/plain'  autocomplete='false'  method=POST action='" + System.Net.WebUtility.HtmlEncode(thisPageReq) + "'>")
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
            ' Client-side counterparts of the VB Len, Left, Right and InStrRev functions, used by
            ' isNumeric.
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
            ' isNumeric only validates when action is 5; every other action passes. On failure it
            ' highlights the field and names it by the text after its last underscore: for
            ' "Cmp_amount", InStrRev gives 4 and res = 10 - 4 = 6, so the alert says "amount".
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
            ctSend("      <p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" + ValorVariable("__Report_Title") + "</b> </font>&nbsp;</p>")
            ctSend("    </td>")
            ctSend("  </tr>")

            ctSend("  <tr>")
            ctSend("    <td height='27' bgcolor='#7B9CCE' valign='bottom'>")
            ctSend("    <font style='font-size: 11px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;")

            ' A comma is appended so that "Report," also matches when Report is the last item:
            ' "Excel,Report" becomes "Excel,Report,". The match ignores case.
            Dim ReportCommands As String = ValorVariable("__Report_Commands") + ","

            If InStr(1, ReportCommands, "Report,", 1) = 0 Then
            Else
                ' While ProcessOperation is "T", the report image is shown without its link, so
                ' action 9 cannot be submitted.
                If ValorVariable("ProcessOperation") = "T" Then
                    ctSend("<IMG border=0 NAME=ENBLI SRC=""/report.gif"" width='59' height='19'>&nbsp;")
                Else
                    ctSend("<A href='javascript:doSubmitSetiReportShow(Seti_" + TheRandomForm + ",9)' ONMOUSEOVER=""document.images.ENBLI.src='/report2.gif'"" ONMOUSEOUT=""document.images.ENBLI.src='/report.gif'""><IMG border=0 NAME=ENBLI SRC=""/report.gif"" width='59' height='19'></A>&nbsp;")
                End If
            End If

            ctSend("&nbsp;&nbsp;</font>")
            ctSend("  </tr>")
            ctSend("  <tr>")
            ctSend("    <td width='750' height='7' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF' colspan='2'>")
            ctSend("    <span style='vertical-align: middle'>")
            ctSend("  <table><tr>")

            ' __Report_Row holds field descriptors separated by "·". Appending a final "·"
            ' guarantees every descriptor, including the last, is followed by a separator, so
            ' InStr in the loop never returns 0. A leading separator is removed first so the loop
            ' does not start with an empty entry.
            Dim MyQ_RowFields As String = ValorVariable("__Report_Row") + "·"

            If Left(MyQ_RowFields, 1) = "·" Then
                MyQ_RowFields = Right(MyQ_RowFields, Len(MyQ_RowFields) - 1)
            End If

            ' Each iteration consumes one descriptor from the front of MyQ_RowFields until it is
            ' empty.
            If MyQ_RowFields <> "" Then
                Do
                    lposreturnto = InStr(MyQ_RowFields, "·")

                    Dim MyQ_RowData As String = ""
                    MyQ_RowData = Left(MyQ_RowFields, lposreturnto - 1)
                    MyQ_RowFields = Right(MyQ_RowFields, Len(MyQ_RowFields) - lposreturnto)

                    ' A descriptor is "operator:label:format>key", where key names the posted
                    ' field Cmp_<key>. The first ">" ends the descriptor part, so that part cannot
                    ' contain ">". An empty label written as "=::>cust" becomes "=:cust:" through
                    ' the "::" replacement, so the key doubles as the label.
                    lposreturnto = InStr(MyQ_RowData, ">")

                    Dim MyQ_RowDataCampo As String = ""

                    If lposreturnto <> 0 Then
                        MyQ_RowDataCampo = Left(MyQ_RowData, lposreturnto - 1)
                        MyQ_RowData = Right(MyQ_RowData, Len(MyQ_RowData) - lposreturnto)
                        MyQ_RowDataCampo = Replace(MyQ_RowDataCampo, "::", ":" + MyQ_RowData + ":")
                    Else
                        MyQ_RowDataCampo = "=:" + MyQ_RowData + ":"
                    End If

                    Dim MyQ_CmpOperator As String = ""
                    Dim MyQ_CmpName As String = ""
                    Dim MyQ_CmpValFormat As String = ""
                    Dim MyQ_FieldWidth As Integer = 0

                    ' The descriptor part must contain at least two colons. With fewer, Left
                    ' receives a negative length and raises an exception, which sends the page to
                    ' the outer error form. Everything after the second colon stays as the format,
                    ' so a format may itself contain colons, such as a time mask.
                    lposreturnto = InStr(MyQ_RowDataCampo, ":")
                    MyQ_CmpOperator = Left(MyQ_RowDataCampo, lposreturnto - 1)
                    MyQ_RowDataCampo = Right(MyQ_RowDataCampo, Len(MyQ_RowDataCampo) - lposreturnto)

                    lposreturnto = InStr(MyQ_RowDataCampo, ":")
                    MyQ_CmpName = Left(MyQ_RowDataCampo, lposreturnto - 1)
                    MyQ_RowDataCampo = Right(MyQ_RowDataCampo, Len(MyQ_RowDataCampo) - lposreturnto)

                    MyQ_CmpValFormat = MyQ_RowDataCampo

                    ' The width is fixed at 50, so the text inputs below get maxlength 50, and
                    ' size 50 because the value is under the 68 cap.
                    MyQ_FieldWidth = 50

                    ctSend("<font color=#333333 style='font-size: 13px;font-family: Courier;'>&nbsp;" + MyQ_CmpName + "</font>")

                    Dim MyQ_Valor As String
                    ' The initial value comes from the stored variable Cmp_<key>, so values posted
                    ' earlier are shown again.
                    MyQ_Valor = ValorVariable("Cmp_" + MyQ_RowData) 'Valor por default
                    ' Operators: "=" gives a combo box filled by Populate_ValidatedValues_Report,
                    ' or a text box when there is no format. "-" gives a drop-down list filled by
                    ' Populate_ValidatedValues, or a text box. "+" gives a textarea, "." a
                    ' checkbox, and "D" a date picker. Any other operator emits only the label.
                    Select Case MyQ_CmpOperator
                        Case "="
                            If MyQ_CmpValFormat <> "" Then
                                ctSend("<span style='vertical-align: middle'>")
                                ' KendoElement is shared module state. The stylesheets and scripts
                                ' are emitted for the first widget only and set it to -1, so later
                                ' widgets emit them again only if it is set back to 0.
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
                                ' Text before "²" is the placeholder and the rest is the lookup
                                ' query. For "Choose client²select id, name from c", the
                                ' placeholder is "Choose client" (13 characters) and the width is
                                ' 13 * 8 = 104px. Without "²", the placeholder is empty and the
                                ' width is 250px.
                                lposreturnto = InStr(MyQ_CmpValFormat, "²")
                                Dim MyQ_Placeholder As String = ""
                                If lposreturnto <> 0 Then
                                    MyQ_Placeholder = Left(MyQ_CmpValFormat, lposreturnto - 1)
                                    MyQ_CmpValFormat = Right(MyQ_CmpValFormat, Len(MyQ_CmpValFormat) - lposreturnto)
                                End If
                                Dim MyQ_SelectWidth As String = ""
                                If MyQ_Placeholder.Length <> 0 Then
                                    MyQ_SelectWidth = "width:" + (MyQ_Placeholder.Length * 8).ToString().Trim() + "px;"
                                Else
                                    MyQ_SelectWidth = "width:250px;"
                                End If
                                ctSend("<select placeholder='" + MyQ_Placeholder + "' id='Cmp_" + MyQ_RowData + "' name='Cmp_" + MyQ_RowData + "' style='" + MyQ_SelectWidth + " font-family: Courier; font-size: font-size: 13px; vertical-align: top;font-size: 18px; border-style: solid; border-width: 1; background-color:#99CCFF'>")
                                ' The first option, valued 0, acts as the "nothing chosen" entry
                                ' before the looked-up options are added.
                                ctSend("<option value='0'>Select ...</option>" + vbCrLf)
                                If DB_Connection_Selected <> 0 Then
                                    ' Every "__cmp_id__" in the lookup query is replaced,
                                    ' case-insensitively, by the cmp_id value. The query is
                                    ' prefixed like the listing call so the lookup uses the same
                                    ' connection.
                                    Populate_ValidatedValues_Report(Right("0" + Trim(Str(DB_Connection_Selected)), 2) + ":" + Replace(MyQ_CmpValFormat, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), MyQ_Valor)
                                Else
                                    Populate_ValidatedValues_Report(Replace(MyQ_CmpValFormat, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), MyQ_Valor)
                                End If
                                ctSend("</select>")
                                ctSend("<script>$('#Cmp_" + MyQ_RowData + "').kendoComboBox();</script>")
                                ctSend("    </span>")
                            Else
                                Dim actual As Integer = 0
                                If MyQ_FieldWidth >= 68 Then
                                    actual = 68
                                Else
                                    actual = MyQ_FieldWidth
                                End If
                                ' The field starts readonly and only becomes editable on its first
                                ' focus; the value is HTML-encoded into the attribute.
                                ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" name='Cmp_" + MyQ_RowData + "' value='" + System.Net.WebUtility.HtmlEncode(MyQ_Valor) + "' maxlength='" + CStr(MyQ_FieldWidth) + "' size='" + CStr(actual) + "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                            End If
                        Case "-"
                            If MyQ_CmpValFormat <> "" Then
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
                                lposreturnto = InStr(MyQ_CmpValFormat, "²")
                                Dim MyQ_Placeholder As String = ""
                                If lposreturnto <> 0 Then
                                    MyQ_Placeholder = Left(MyQ_CmpValFormat, lposreturnto - 1)
                                    MyQ_CmpValFormat = Right(MyQ_CmpValFormat, Len(MyQ_CmpValFormat) - lposreturnto)
                                End If
                                Dim MyQ_SelectWidth As String = ""
                                If MyQ_Placeholder.Length <> 0 Then
                                    MyQ_SelectWidth = "width:" + (MyQ_Placeholder.Length * 8).ToString().Trim() + "px;"
                                Else
                                    MyQ_SelectWidth = "width:250px;"
                                End If
                                ctSend("<select placeholder='" + MyQ_Placeholder + "' id='Cmp_" + MyQ_RowData + "' name='Cmp_" + MyQ_RowData + "' style='" + MyQ_SelectWidth + " font-family: Courier; font-size: font-size: 13px; vertical-align: top;font-size: 18px; border-style: solid; border-width: 1; background-color:#99CCFF'>")
                                ctSend("<option value='0'>Select ...</option>" + vbCrLf)
                                If DB_Connection_Selected <> 0 Then
                                    Populate_ValidatedValues(Right("0" + Trim(Str(DB_Connection_Selected)), 2) + ":" + Replace(MyQ_CmpValFormat, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), MyQ_Valor)
                                Else
                                    Populate_ValidatedValues(Replace(MyQ_CmpValFormat, "__cmp_id__", ValorVariable("cmp_id"), 1, -1, CompareMethod.Text), MyQ_Valor)
                                End If
                                ctSend("</select>")
                                ctSend("<script>$('#Cmp_" + MyQ_RowData + "').kendoDropDownList();</script>")
                                ctSend("    </span>")
                            Else
                                Dim actual As Integer = 0
                                If MyQ_FieldWidth >= 68 Then
                                    actual = 68
                                Else
                                    actual = MyQ_FieldWidth
                                End If
                                ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" name='Cmp_" + MyQ_RowData + "' value='" + System.Net.WebUtility.HtmlEncode(MyQ_Valor) + "' maxlength='" + CStr(MyQ_FieldWidth) + "' size='" + CStr(actual) + "' style='height: 24px;font-family: Courier; font-size: 12px; border-style: solid; border-width: 1;border-color:#888888'>")
                            End If
                        Case "+"
                            ctSend("<br>&nbsp;&nbsp;&nbsp;<textarea rows='10' name='Cmp_" + MyQ_RowData + "' cols='85'>" + System.Net.WebUtility.HtmlEncode(MyQ_Valor) + "</textarea>")
                        Case "."
                            ' A browser does not post an unchecked checkbox, so the visible box
                            ' gets a random name. Its onclick copies 'T' or 'F' into the hidden
                            ' Cmp_<key> field, which is what is posted. The box starts checked
                            ' only when the stored value is exactly "T".
                            Dim randomid_checkbox As String = ""
                            randomid_checkbox = Replace(RandomCod(), "-", "")
                            ctSend("  <SCRIPT language=JavaScript type=text/javascript>")
                            ctSend("    function TestCKBox_Active_" + randomid_checkbox + "()")
                            ctSend("    {")
                            ctSend("     document.Seti_" + TheRandomForm + "['Cmp_" + MyQ_RowData + "'].value =")
                            ctSend("     (document.Seti_" + TheRandomForm + "['CheckBox_Active_" + randomid_checkbox + "'].checked) ? 'T' : 'F';")
                            ctSend("    }")
                            ctSend(" </script>")
                            If MyQ_Valor = "T" Then
                                ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" type='checkbox' name='CheckBox_Active_" + randomid_checkbox + "' onclick='TestCKBox_Active_" + randomid_checkbox + "()' checked>")
                            Else
                                ctSend("<input autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" type='checkbox' name='CheckBox_Active_" + randomid_checkbox + "' onclick='TestCKBox_Active_" + randomid_checkbox + "()'>")
                            End If
                            ctSend("<input type='hidden' name='Cmp_" + MyQ_RowData + "' value='" + System.Net.WebUtility.HtmlEncode(MyQ_Valor) + "'>")
                        Case "D"
                            ' Date fields load the same shared Kendo assets, guarded by
                            ' KendoElement, because the date picker needs them even when no select
                            ' appeared earlier.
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
                            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" id='Cmp_" + MyQ_RowData + "' name='Cmp_" + MyQ_RowData + "' value='" + System.Net.WebUtility.HtmlEncode(MyQ_Valor) + "' maxlength='" + CStr(MyQ_FieldWidth) + "' style='width:110px; font-family: Courier; font-size: 12px; border-style: solid; border-width: 1'>")
                            ' The format part of the descriptor is the date picker's display
                            ' format: "D:Date:dd/MM/yyyy>dt" gives format 'dd/MM/yyyy' on Cmp_dt.
                            ctSend("<script>$('#Cmp_" + MyQ_RowData + "').kendoDatePicker({ format: '" + MyQ_CmpValFormat + "' });</script>")
                    End Select
                    ctSend("<br>")
                Loop While MyQ_RowFields <> ""
            End If

            ctSend("  </tr></table>")
            ctSend("    <br>")
            ctSend("    </span>")
            ctSend("    </td>")
            ctSend("  </tr>")
            ctSend("  </table>")
            ctSend("  </form>")

        Catch Ex As Exception
            ' The fatal message includes the query without its prefix and the exception text;
            ' ShowFormWithError_Report renders it in a form that posts back to the same page.
            FatalErrorMessage = "Xbuilder Runtime Error - Query to Retrieve:" + MyQ_Row + "<br><br><i>&nbsp;" + Ex.Message.ToString + "</i>"
            ShowFormWithError_Report(TheRandomForm, thisPageReq, FatalErrorMessage)
        End Try

        ' Both selectors are returned to 0 after the form, the empty-result table or the error
        ' form is sent. Only the early listing exit skips this reset.
        MAIN_Db_Connection_Selected = 0
        DB_Connection_Selected = 0

    End Sub
End Module
