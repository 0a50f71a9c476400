Imports System.Data.Odbc
Imports System.Net
Partial Module Module1 'inicio de public_module
    ''' <summary>
    ''' Runs an ODBC query and writes the result to the response through ctSend as one HTML screen.
    ''' The screen holds a search form, a choice of search field, page links and a table of the rows
    ''' on the current page. TotalRows comes from the caller and drives all paging math. The query
    ''' is read from the start, and rows before the page's lower limit are skipped. The page number
    ''' comes from the request variable "Cp", and the other settings come from "__Screen_*"
    ''' variables read through ValorVariable.
    ''' </summary>
    Public Sub DisplayODBCList(ByVal TotalRows As Integer, ByVal QuerytoRetrieve As String, ByVal CurrentUrl As String)
        'Sub to Execute and display query result set on screen.
        'Display Formatted Table with data
        If Strings.Right(CurrentUrl, 1) <> "?" Then CurrentUrl = CurrentUrl & "?" 'Check for ending "?" in URL
        'Start Preparing Screen
        AsignaValor("F", "__Screen_Form")
        Dim DisplayListWidth As Integer = Val(ValorVariable("__Screen_DisplayListWidth"))
        Dim DisplayListMaxResults As Double
        ' An empty setting gives a page size of 10. Val turns text that is not a number into 0,
        ' and the next line raises any value under 10 to 10. For example, "5" gives 10 and "25"
        ' gives 25.
        If ValorVariable("__Screen_DisplayListMaxResults") = "" Then
            DisplayListMaxResults = 10
        Else
            DisplayListMaxResults = Val(ValorVariable("__Screen_DisplayListMaxResults"))
        End If
        If DisplayListMaxResults < 10 Then DisplayListMaxResults = 10
        ' The random code, with its dashes removed, names the form "Seti_<code>". The Find buttons
        ' below pass that same name to doSubmitSetiDisplayList, so the two must stay built from
        ' this one variable.
        Dim RNDStr As String = Replace(RandomCod(), "-", "")
        Dim TotalRowsToDisplay As Integer = 0
        Dim DbConn As New OdbcConnection
        DB_Connection_Selected = MAIN_Db_Connection_Selected
        Dim QueryPrefix As String = Left(QuerytoRetrieve, 3)
        ' A query may start with a two-character connection number and a ":" or "^" marker. For
        ' example, "03:select ..." runs "select ..." on connection 3. The check is a string range
        ' comparison, and Val reads the leading digits of the prefix.
        If (Right(QueryPrefix, 1) = ":" Or Right(QueryPrefix, 1) = "^") And (Left(QueryPrefix, 2) >= "00" And Left(QueryPrefix, 2) <= "99") Then
            DB_Connection_Selected = Val(Left(QueryPrefix, 2))
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else
            DB_Connection_Selected = MAIN_Db_Connection_Selected
            ' A ":" or "^" in the third position without a valid number still has its three
            ' characters removed, but the query runs on the main connection.
            If Right(QueryPrefix, 1) = ":" Or Right(QueryPrefix, 1) = "^" Then QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        End If
        ' DB_Connection_Server is indexed by the selected number, so that number must be a valid
        ' index into it.
        DbConn.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
        DbConn.Open()
        Dim QueryCommand As New OdbcCommand(QuerytoRetrieve, DbConn)
        Dim dr As OdbcDataReader = Nothing
        Dim QueryFailed As Integer = 0
        ' If the first execution throws, the query is retried with everything from the first
        ' "order by" (matched without regard to case) removed. For example, "select a from t order
        ' by a" becomes "select a from t ". The retry sits in Finally, so an exception from it is
        ' not caught here.
        Try
            dr = QueryCommand.ExecuteReader()
        Catch ex As Exception
            QueryFailed = -1
        Finally
            If QueryFailed = -1 Then
                Dim RetryCommand As New OdbcCommand(Left(QuerytoRetrieve, InStr(QuerytoRetrieve, "order by", vbTextCompare) - 1), DbConn)
                dr = RetryCommand.ExecuteReader()
            End If
        End Try
        ' The schema table has one row per result column, giving ColumnName, ColumnSize, DataType
        ' and NumericPrecision. Both the header loop and the per-row loop walk these rows in
        ' column order, so the Nth schema row matches reader column N.
        Dim Dl As DataTable = dr.GetSchemaTable()
        Dim i As Integer = 0
        Dim MaxCharInDisplayListColumn As Integer = 0
        Dim CurrentColumnSize As Integer
        Dim CurrentColumnDataType As String
        Dim CurrentColumnNumericPrecision As Integer
        Dim ColumnCount As Integer = 0
        ctSend("<table><tr>")
        Dim CurrentColumn As String
        ColumnCount = 0
        Dim FirstColumn As String = ""
        Dim CurrentCommand As String = ValorVariable("SetiCom")
        Dim TexttoSearch As String = ValorVariable("CSeti_TexttoSearch")
        Dim CmptoSearch As String = ValorVariable("CSeti_CmptoSearch")
        Dim CurrentUrlRoot As String = ""
        'Extract Query Parameters
        If Strings.Right(CurrentUrl, 1) = "?" Then CurrentUrlRoot = Strings.Left(CurrentUrl, Len(CurrentUrl) - 1)
        ' CurrentUrl always ends in "?" at this point. Collapsing "?&" removes an empty parameter
        ' slot that would otherwise appear when "&..." parameters are appended later.
        CurrentUrl = Replace(CurrentUrl, "?&", "?")
        ' The form posts to the URL without its trailing "?". The enctype is text/plain, so the
        ' fields reach the server as plain name=value lines.
        ctSend(" <form name=Seti_" & RNDStr & " enctype='text/plain'  autocomplete='false'  method=POST action='" & CurrentUrlRoot & "'>") 'Start Form
        ' Left empty here. doSubmitSetiDisplayList fills it with the action number (1 for Find, 2
        ' for FindSp) just before submitting.
        ctSend("  <input type='hidden' name='SetiCom'>") 'Main Command
        ctSend(" <script language='JavaScript'>")
        ctSend(" <!--")
        ' This JavaScript helper base64-encodes text as UTF-8 bytes, so characters beyond Latin-1
        ' survive btoa, which accepts only single-byte characters. b64DecodeUnicode below reverses
        ' it.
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
        ' The find argument is passed to RegExp, so it is read as a pattern, not literal text.
        ' Characters such as "." or "?" act as regex operators.
        ctSend(" String.prototype.replaceAll = function (find, replace) { ")
        ctSend("     var str = this; ")
        ctSend("     return str.replace(new RegExp(find, 'g'), replace); ")
        ctSend(" }; ")


        ' The busy-wait stops when the elapsed time passes the limit, or after 1e7 loop passes,
        ' whichever comes first.
        ctSend(" function delay(milliseconds) {" & vbCrLf)
        ctSend("   var start = new Date().getTime();" & vbCrLf)
        ctSend("   for (var i = 0; i < 1e7; i++) {" & vbCrLf)
        ctSend("     if ((new Date().getTime() - start) > milliseconds){" & vbCrLf)
        ctSend("       break;" & vbCrLf)
        ctSend("     }" & vbCrLf)
        ctSend("   }" & vbCrLf)
        ctSend(" }" & vbCrLf)
        ' The submit handler stores the action, then turns the search text white so the rewrite is
        ' not seen. After 100 ms it replaces the value with "~~BASE64~~" followed by the UTF-8
        ' base64 of the typed text, then submits. The posted value therefore always carries that
        ' marker prefix.
        ctSend(" function doSubmitSetiDisplayList(theForm, action)")
        ctSend(" {")
        ctSend("     theForm.SetiCom.value = action;")
        ctSend("     document.getElementById('CSeti_TexttoSearch').style.color = '#FFFFFF';" & vbCrLf)
        ctSend("     setTimeout(function() { " & vbCrLf)
        ctSend("       var fieldvalue='';" & vbCrLf)
        ctSend("       fieldvalue='~~BASE64~~'+window.b64EncodeUnicode(document.getElementById('CSeti_TexttoSearch').value);" & vbCrLf)
        ctSend("       document.getElementById('CSeti_TexttoSearch').value =fieldvalue;" & vbCrLf)
        ctSend("       theForm.submit();")
        ctSend("     }, 100);" & vbCrLf)
        ctSend("}")
        ctSend(" -->")
        ctSend(" </script>")
        ctSend(" <script language='Javascript'> ")
        ' These VB-style string helpers (Len, Left, Right, InStrRev) exist in the page only for
        ' isNumeric below. InStrRev returns a 1-based position, or 0 when the text is not found.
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
        ' The check applies only when action is 5; every other action returns true at once. A
        ' value fails when parseFloat differs from numeric coercion. For example, "12abc" parses
        ' to 12, but "12abc"*1 is NaN. On failure the field turns yellow and the alert names the
        ' part of the field name after its last underscore. For "CSeti_Price", InStrRev gives 6
        ' and Len gives 11, so res is 5 and "Price" is shown.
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
        ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse;font-size: 14px;font-family: Arial, Helvetica, sans-serif;border-color:#DDDDDD;' bordercolor='#111111' id='Table3' height='1' bordercolorlight='#FFFFFF' bgcolor='#FFFFFF'>")
        ctSend("  <tr>")
        ctSend("    <td height='27' >")
        ' The screen title is written into the page as it is, without HTML encoding.
        ctSend("      <p style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#ffffff'>&nbsp;&nbsp;&nbsp;<b>" & ValorVariable("__Screen_Title") & "</b> &nbsp;</p>")
        ctSend("    </td>")
        ctSend("  </tr>")
        ctSend("  <tr>")
        ctSend("    <td height='27' bgcolor='#7B9CCE' valign='bottom' style='font-size: 11px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>")
        ctSend("    &nbsp;&nbsp;")
        ' A comma is appended so the last command in the list also ends with one. "Find," then
        ' matches as a case-insensitive substring without also matching inside "FindSp,".
        Dim tempu As String = ValorVariable("__Screen_Commands") & ","
        If InStr(1, tempu, "Find,", vbTextCompare) <> 0 Then ctSend("<A href='javascript:doSubmitSetiDisplayList(Seti_" & RNDStr & ",1)' ONMOUSEOVER=" & Chr(34) & "document.images.ENBLI.src='/find2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.ENBLI.src='/find.gif'" & Chr(34) & "><IMG border=0 NAME=ENBLI SRC=" & Chr(34) & "/find.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;")
        If InStr(1, tempu, "FindSp,", vbTextCompare) <> 0 Then ctSend("<A href='javascript:doSubmitSetiDisplayList(Seti_" & RNDStr & ",2)' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ.src='/findsp2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ.src='/findsp.gif'" & Chr(34) & "><IMG border=0 NAME=UIQVZ SRC=" & Chr(34) & "/findsp.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;")
        Dim tempCurrentUrl As String = ""
        ' The Home link is the URL with its query removed. For example, "/app/list?x=1?" loses its
        ' final "?" and is then cut at the last remaining "?", giving "/app/list".
        If Strings.Right(CurrentUrl, 1) = "?" Then tempCurrentUrl = Strings.Left(CurrentUrl, CurrentUrl.Length - 1) Else tempCurrentUrl = CurrentUrl
        Dim QMLoc As Integer = InStrRev(tempCurrentUrl, "?")
        If QMLoc <> 0 Then tempCurrentUrl = Left(tempCurrentUrl, QMLoc - 1)
        ctSend("<A href='" & tempCurrentUrl & "'")
        ctSend("ONMOUSEOVER=" & Chr(34) & "document.images.YBHVQ.src='/home2.gif'" & Chr(34) & " ")
        ctSend("ONMOUSEOUT=" & Chr(34) & "document.images.YBHVQ.src='/home.gif'" & Chr(34))
        ctSend("><IMG border=0 NAME=YBHVQ SRC='/home.gif' width='59' height='19'></A>&nbsp;&nbsp;</font>")
        ctSend("  </td></tr>")
        ctSend("         <tr border=0><td width=685px valign='top' height='1'>")
        ' The drop-down lists the searchable fields. Its selected text is posted as
        ' CSeti_CmptoSearch and also carried in the page links.
        ctSend("         <br><select size='1' name='CSeti_CmptoSearch' id='CSeti_CmptoSearch' style='font-family: Courier; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 2; border-color:#DDDDDD; background-color:#FFFFFF; height: 28px'>")
        Dim tempo As String = ValorVariable("__Screen_Search")
        ' This splits the comma list into options. "Name,City" gives two options, and an empty
        ' setting gives one empty option. The loop ends only in the Else branch, once no comma is
        ' left.
        Do While 1
            i = InStr(tempo, ",")
            If i <> 0 Then
                ctSend("           <option>" & Left(tempo, i - 1) & "</option>")
                tempo = Right(tempo, Len(tempo) - i)
            Else
                ctSend("           <option>" & tempo & "</option>")
                Exit Do
            End If
        Loop
        ctSend("         </select>")
        ' The box starts readonly and becomes editable on focus, which keeps browsers from
        ' autofilling it. Its default value "*" is also the value the page links use when no
        ' search text was posted.
        ctSend("<input type='text' autocomplete='off' readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & " name='CSeti_TexttoSearch' id='CSeti_TexttoSearch' value='*' size='30' style='font-family: Courier; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 0; background-color:#FFFFFF'>")
        ctSend("         </td>")
        ctSend("         </tr>")
        ctSend("         </td>")
        ctSend("         </tr>")
        ctSend("      <tr>")
        ctSend("        <td width='93%' bgcolor='' height='24'>")
        ctSend("<table border='0' cellpadding='0' cellspacing='0' style='color: #000000;font-size: 13px;font-family: Courier;border-collapse: collapse' bordercolor='#111111' id='AutoNumber2'><tr><td height='10'></td></tr>")
        ctSend("<tr><td height='1'>")
        If ValorVariable("__Screen_Search_Title") = "T" Then ctSend(ValorVariable("__Screen_Title") & " - Search Results<br><br>")
        ' Page size is the configured maximum, or TotalRows when that is smaller. With 25 rows and
        ' a maximum of 10, each page holds 10 rows, and 25/10 = 2.5 rounds up to 3 pages. With 7
        ' rows the page size is 7 and there is 1 page.
        If TotalRows >= DisplayListMaxResults Then TotalRowsToDisplay = DisplayListMaxResults Else TotalRowsToDisplay = TotalRows
        Dim PageCount As Long = Int(TotalRows / TotalRowsToDisplay)
        If (TotalRows / TotalRowsToDisplay) - PageCount > 0 Then PageCount = PageCount + 1
        ' A missing or non-numeric Cp gives page 1. The value -2 is the "Last" link's code for the
        ' final page.
        Dim CurrentPage As Long = Val(ValorVariable("Cp"))
        If CurrentPage = 0 Then CurrentPage = 1
        If CurrentPage = -2 Then CurrentPage = PageCount
        Dim LowerLimit As Long = 0
        Dim UpperLimit As Long = 0
        ' For 25 rows of 10 per page, page 3 gives rows 21 to 30, and UpperLimit is then clamped
        ' to 25. A page past the end, such as page 5 (rows 41 to 50), moves LowerLimit back to 25
        ' - 10 + 1 = 16, so the last page-sized block is shown.
        LowerLimit = ((CurrentPage - 1) * TotalRowsToDisplay) + 1
        UpperLimit = (((CurrentPage - 1) * TotalRowsToDisplay) + 1) + TotalRowsToDisplay - 1
        If LowerLimit > TotalRows Then LowerLimit = TotalRows - TotalRowsToDisplay + 1
        If LowerLimit < 1 Then LowerLimit = 1
        If LowerLimit > TotalRows Then LowerLimit = TotalRows
        If UpperLimit > TotalRows Then UpperLimit = TotalRows
        ' The row range and navigation appear only when the rows do not fit on one page, because
        ' the page size equals TotalRows exactly when they fit.
        If TotalRowsToDisplay <> TotalRows Then
            ctSend("&nbsp;Displaying (" & LowerLimit & " - " & UpperLimit & ") rows from " & TotalRows & " found.<br><br>")
            Dim PreviousPage As Long = CurrentPage - 1
            If PreviousPage <= 0 Then PreviousPage = 1
            Dim NextPage As Long = CurrentPage + 1
            ' When this page reaches the last row, NextPage is set to -1, which hides the Next and
            ' Last buttons below.
            If UpperLimit < TotalRows = False Then NextPage = -1
            ' The search field, the search text and id are HTML-encoded before they go into the
            ' href attributes of the page links. Each link repeats them with SetiCom=2, so paging
            ' keeps the current search.
            Dim tempo2 As String = WebUtility.HtmlEncode(ValorVariable("CSeti_CmptoSearch"))
            Dim tempo3 As String = ValorVariable("CSeti_TexttoSearch")
            If tempo3 = "" Then tempo3 = "*"
            tempo3 = WebUtility.HtmlEncode(tempo3)
            Dim tempoId As String = WebUtility.HtmlEncode(ValorVariable("id"))
            ' First and Previous appear only when the page does not start at row 1.
            If LowerLimit > 1 Then
                ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=1' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22bb.src='/button_first2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22bb.src='/button_first.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22bb SRC=" & Chr(34) & "/button_first.png" & Chr(34) & " width='83' height='28'></A>")
                ctSend("&nbsp;&nbsp;")
                ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22.src='/Prev2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22.src='/Prev.gif'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22 SRC=" & Chr(34) & "/Prev.gif" & Chr(34) & " width='59' height='19'></A>")
                ctSend("&nbsp;&nbsp;")
            End If
            ' Up to five numbered-page buttons follow the current page, starting at PreviousPage +
            ' 1. How many appear depends on PageCount - PreviousPage: 6 or more gives five, 5
            ' gives four, 4 gives three, 3 gives two, 2 gives one. For example, 10 pages on page 3
            ' (PreviousPage 2) gives buttons for pages 3 to 7. On page 1, PreviousPage is also 1,
            ' so the buttons start at page 2.
            If (PageCount - PreviousPage) >= 6 Then
                ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 1 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_1.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_1.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_1 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                ctSend("&nbsp;&nbsp;")
                ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 2 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_2.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_2.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_2 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                ctSend("&nbsp;&nbsp;")
                ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 3 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_3.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_3.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_3 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                ctSend("&nbsp;&nbsp;")
                ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 4 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_4.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_4.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_4 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                ctSend("&nbsp;&nbsp;")
                ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 5 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_5.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_5.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_5 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                ctSend("&nbsp;&nbsp;")
            Else
                If (PageCount - PreviousPage) >= 5 Then
                    ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 1 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_1.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_1.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_1 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                    ctSend("&nbsp;&nbsp;")
                    ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 2 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_2.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_2.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_2 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                    ctSend("&nbsp;&nbsp;")
                    ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 3 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_3.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_3.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_3 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                    ctSend("&nbsp;&nbsp;")
                    ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 4 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_4.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_4.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_4 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                    ctSend("&nbsp;&nbsp;")
                Else
                    If (PageCount - PreviousPage) >= 4 Then
                        ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 1 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_1.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_1.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_1 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                        ctSend("&nbsp;&nbsp;")
                        ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 2 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_2.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_2.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_2 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                        ctSend("&nbsp;&nbsp;")
                        ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 3 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_3.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_3.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_3 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                        ctSend("&nbsp;&nbsp;")
                    Else
                        If (PageCount - PreviousPage) >= 3 Then
                            ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 1 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_1.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_1.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_1 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                            ctSend("&nbsp;&nbsp;")
                            ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 2 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_2.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_2.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_2 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                            ctSend("&nbsp;&nbsp;")
                        Else
                            If (PageCount - PreviousPage) >= 2 Then
                                ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & PreviousPage + 1 & "' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22_1.src='/button_other2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22_1.src='/button_other.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22_1 SRC=" & Chr(34) & "/button_other.png" & Chr(34) & " width='33' height='28'></A>")
                                ctSend("&nbsp;&nbsp;")
                            End If
                        End If
                    End If
                End If
            End If
            ' Next goes to CurrentPage + 1. Last sends Cp=-2, which the page logic above turns
            ' into PageCount.
            If NextPage <> -1 Then
                ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=" & NextPage & "' ONMOUSEOVER=" & Chr(34) & "document.images.ENBLI22.src='/Next2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.ENBLI22.src='/Next.gif'" & Chr(34) & "><IMG border=0 NAME=ENBLI22 SRC=" & Chr(34) & "/Next.gif" & Chr(34) & " width='59' height='19'></A>")
                ctSend("&nbsp;&nbsp;")
                ctSend("<A href='" & CurrentUrl & "id=" & tempoId & "&CSeti_CmptoSearch=" & tempo2 & "&CSeti_TexttoSearch=" & tempo3 & "&SetiCom=2&Cp=-2' ONMOUSEOVER=" & Chr(34) & "document.images.UIQVZ22cc.src='/button_last2.png'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.UIQVZ22cc.src='/button_last.png'" & Chr(34) & "><IMG border=0 NAME=UIQVZ22cc SRC=" & Chr(34) & "/button_last.png" & Chr(34) & " width='83' height='28'></A>")
            End If
        End If
        ctSend("</td></tr>")
        Dim RowCount As Integer = 0
        Dim LineCount As Integer = 0
        'Main RowSet Processing ============================================================================================
        ctSend("</table>")
        ctSend("<table id='report_data' border='1'>")
        ctSend("<thead>")
        ctSend("<tr>")
        ' The first column's name is kept in FirstColumn for the row click links. Columns named
        ' "id" (in any case) get no header cell, while the body below leaves out the first column
        ' by position. Header and cells therefore line up when the first column is the id column.
        For Each ro As DataRow In Dl.Rows
            CurrentColumn = ro(Dl.Columns("ColumnName")).ToString()
            If ColumnCount = 0 Then FirstColumn = CurrentColumn
            CurrentColumnSize = Val(ro(Dl.Columns("ColumnSize")).ToString())
            CurrentColumnDataType = ro(Dl.Columns("DataType")).ToString()
            CurrentColumnNumericPrecision = Val(ro(Dl.Columns("NumericPrecision")).ToString())
            MaxCharInDisplayListColumn = CurrentColumnSize
            If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", CurrentColumnDataType, vbTextCompare) <> 0 Then MaxCharInDisplayListColumn = CurrentColumnNumericPrecision
            If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", CurrentColumnDataType, vbTextCompare) <> 0 Then MaxCharInDisplayListColumn = 30
            If ColumnCount > 0 Then
                If MaxCharInDisplayListColumn < 50 = False Then MaxCharInDisplayListColumn = 50
            End If
            ColumnCount = ColumnCount + 1
            If CurrentColumn.ToLower() <> "id" Then ctSend("<th>" & WebUtility.HtmlEncode(CurrentColumn) & "</th>")
        Next
        ctSend("</tr>")
        ctSend("</thead>")
        ' The URL is reduced to its base followed by a single "?", ready for the row click links.
        ' For example, "/app/list/?x=1" becomes "/app/list?x=1" after the Replace, then
        ' "/app/list?" after the cut at the "?".
        CurrentUrl = Trim(CurrentUrl)
        CurrentUrl = Replace(CurrentUrl, "/?", "?")
        QMLoc = InStr(CurrentUrl, "/?")
        If QMLoc <> 0 Then
            CurrentUrl = Left(CurrentUrl, QMLoc + 1)
        Else
            QMLoc = InStr(CurrentUrl, "?")
            If QMLoc <> 0 Then
                CurrentUrl = Left(CurrentUrl, QMLoc - 1) & "?"
            Else
                If Strings.Right(CurrentUrl, 1) <> "/" Then 'Check for ending "?" in URL
                    CurrentUrl = CurrentUrl & "?"
                Else
                    CurrentUrl = CurrentUrl & "?"
                End If
            End If
        End If
        ctSend("<tbody>")
        Dim IsHiglightRow As Boolean = False
        Dim CurrentIdValue As String = ""
        Dim FirstColumnValueCount As String = ""
        ' The reader moves forward only, so rows are read from the first row, and LineCount counts
        ' every row read. Rows before LowerLimit are read but not written. The loop ends when
        ' LineCount reaches UpperLimit, or when any exception in the body sets RowCount to -1, for
        ' example when a column is read after the reader has run out of rows.
        Do
            LineCount = LineCount + 1
            Try
                dr.Read()
                ColumnCount = 0
                Dim CurrentColumnValue As String = ""
                If LineCount >= LowerLimit And LineCount <= UpperLimit Then
                    For Each ro As DataRow In Dl.Rows
                        CurrentColumnValue = dr(ColumnCount).ToString()
                        ' Column 0 is not shown. Its value makes the whole row a link that
                        ' searches FirstColumn for this value with SetiCom=1b. JsStringEncode
                        ' escapes the parts because they sit inside a JavaScript string within the
                        ' onclick attribute. Every other written row gets the active-row class.
                        If ColumnCount = 0 Then
                            CurrentIdValue = CurrentColumnValue
                            If IsHiglightRow = True Then ctSend("<tr class='active-row' onclick=" & Chr(34) & "location.href='" & JsStringEncode(CurrentUrl) & "CSeti_CmptoSearch=" & JsStringEncode(FirstColumn) & "&CSeti_TexttoSearch=" & JsStringEncode(CurrentIdValue) & "&SetiCom=1b'" & Chr(34) & ">") Else ctSend("<tr onclick=" & Chr(34) & "location.href='" & JsStringEncode(CurrentUrl) & "CSeti_CmptoSearch=" & JsStringEncode(FirstColumn) & "&CSeti_TexttoSearch=" & JsStringEncode(CurrentIdValue) & "&SetiCom=1b'" & Chr(34) & ">")
                        End If
                        If ColumnCount <> 0 Then
                            CurrentColumnSize = Val(ro(Dl.Columns("ColumnSize")).ToString())
                            CurrentColumnDataType = ro(Dl.Columns("DataType")).ToString()
                            CurrentColumnNumericPrecision = Val(ro(Dl.Columns("NumericPrecision")).ToString())
                            MaxCharInDisplayListColumn = CurrentColumnSize
                            If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", CurrentColumnDataType, vbTextCompare) <> 0 Then MaxCharInDisplayListColumn = CurrentColumnNumericPrecision
                            If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", CurrentColumnDataType, vbTextCompare) <> 0 Then MaxCharInDisplayListColumn = 30
                            If ColumnCount > 0 Then
                                If MaxCharInDisplayListColumn < 50 = False Then MaxCharInDisplayListColumn = 50
                            End If
                            ctSend(" <td> ")
                            ' Cell values are HTML-encoded, so text from the database is shown as
                            ' text and not read as markup.
                            ctSend(WebUtility.HtmlEncode(CurrentColumnValue))
                            ctSend(" </td>")
                        End If
                        ColumnCount = ColumnCount + 1
                        If ColumnCount = 2 Then FirstColumnValueCount = CurrentColumnValue
                    Next
                    ' The flag flips only for rows that were written, so the striping starts fresh
                    ' on each page whatever rows were skipped.
                    IsHiglightRow = Not IsHiglightRow
                    ctSend("</tr>")
                End If
            Catch ex As Exception
                RowCount = -1
            End Try
        Loop Until RowCount Or LineCount >= UpperLimit = True
        ctSend("</tbody>")
        ctSend("</table>")
        ctSend("</font></td>")
        ctSend("      </tr>")
        ctSend("")

        'Closing Screen
        ctSend("  </table>")
        ctSend("  </form>")
        ' The connection is closed only here. DB_Connection_Selected is shared state, and it is
        ' reset to 0 so later code starts from 0 and does not inherit this call's choice.
        DbConn.Close()
        DB_Connection_Selected = 0

    End Sub


End Module 'Public Module
