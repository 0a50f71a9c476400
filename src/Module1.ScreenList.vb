Imports System.Data.SqlClient
Imports System.Net

Partial Module Module1

    ''' <summary>
    ''' Renders a searchable, paged list of query results as an HTML form. It picks a connection
    ''' from an optional query prefix and hands DSN connections to DisplayODBCList. Otherwise it
    ''' runs the query with SqlClient, writes the client scripts, command buttons, search controls
    ''' and paging links, then streams only the rows of the requested page into a table. The page
    ''' comes from Cp, and the search fields from CSeti_CmptoSearch and CSeti_TexttoSearch, all read
    ''' through ValorVariable.
    ''' </summary>
    Public Sub DisplayList(TotalRows As Integer, QuerytoRetrieve As String, CurrentUrl As String)
        ' Copies of the arguments are kept because QuerytoRetrieve and CurrentUrl are rewritten
        ' below. The DSN branch receives these untouched values, with any connection prefix still
        ' in the query.
        Dim TotalRows2 As Integer = TotalRows
        Dim QuerytoRetrieve2 As String = QuerytoRetrieve
        Dim CurrentUrl2 As String = CurrentUrl

        ' A trailing "?" lets the paging links append "id=..." directly: "/app/list" becomes
        ' "/app/list?", and "/app/list?" is left as it is.
        If Microsoft.VisualBasic.Right(CurrentUrl, 1) <> "?" Then CurrentUrl = CurrentUrl + "?"
        AsignaValor("F", "__Screen_Form")
        Dim cwidth As Integer = Val(ValorVariable("__Screen_DisplayListWidth"))
        Dim cMaxResults As Double
        If ValorVariable("__Screen_DisplayListMaxResults") = "" Then
            cMaxResults = 10 'Default size

        Else
            cMaxResults = Val(ValorVariable("__Screen_DisplayListMaxResults"))
        End If
        If cMaxResults < 10 Then cMaxResults = 10 'minimum size
        ' ScreenInstance names the form Seti_<instance>. Hyphens are removed because the Find
        ' links below write that name as a bare JavaScript identifier, where a hyphen would read
        ' as subtraction.
        Dim ScreenInstance As String = Replace(RandomCod(), "-", "")

        Dim RecordCount As Integer = 0


        DB_Connection_Selected = MAIN_Db_Connection_Selected
        ' A three-character prefix such as "02:" or "02^" picks connection index 2 through Val,
        ' and the prefix is then stripped. So "02:SELECT a FROM t" runs "SELECT a FROM t" on
        ' DB_Connection_Server(2).
        Dim ColumOthrEnquiry = Left(QuerytoRetrieve, 3)

        If (Microsoft.VisualBasic.Right(ColumOthrEnquiry, 1) = ":" Or Microsoft.VisualBasic.Right(ColumOthrEnquiry, 1) = "^") And Left(ColumOthrEnquiry, 2) >= "00" And Left(ColumOthrEnquiry, 2) <= "99" Then
            DB_Connection_Selected = Val(Left(ColumOthrEnquiry, 2))
            QuerytoRetrieve = Microsoft.VisualBasic.Right(QuerytoRetrieve, Microsoft.VisualBasic.Len(QuerytoRetrieve) - 3)
        Else
            ' Without a two-digit prefix the main connection is used, but a ':' or '^' in the
            ' third position still causes the first three characters to be dropped.
            DB_Connection_Selected = MAIN_Db_Connection_Selected
            If Microsoft.VisualBasic.Right(ColumOthrEnquiry, 1) = ":" Or Microsoft.VisualBasic.Right(ColumOthrEnquiry, 1) = "^" Then
                QuerytoRetrieve = Microsoft.VisualBasic.Right(QuerytoRetrieve, Microsoft.VisualBasic.Len(QuerytoRetrieve) - 3)
            End If
        End If

        ' Connection strings starting with "DSN=", in any case, are rendered by DisplayODBCList
        ' with the original arguments. In that branch DB_Connection_Selected keeps the index
        ' chosen above.
        If Left(DB_Connection_Server(DB_Connection_Selected), 4).ToUpper = "DSN=" Then
            DisplayODBCList(TotalRows2, QuerytoRetrieve2, CurrentUrl2)

        Else

            ' The connection stays open for the whole rendering because rows are streamed from the
            ' reader while the HTML is written. It is closed at the end of this branch.
            Dim objConnection As New SqlConnection()

            objConnection.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
            objConnection.Open()
            Dim objCmdSelect As New SqlCommand(QuerytoRetrieve, objConnection)

            Dim objDrSource As SqlDataReader
            Dim numeroerrorleer As Integer = 0
            Dim TableInfo As DataTable
            ' If the query fails, it is retried with everything from the first "order by" (any
            ' case) removed. For "SELECT a FROM t ORDER BY b", InStr returns 17 and Left keeps the
            ' first 16 characters, "SELECT a FROM t ". A failure of the retry is not caught here.
            Try
                objDrSource = objCmdSelect.ExecuteReader
            Catch
                numeroerrorleer = -1
            Finally
                If numeroerrorleer = -1 Then
                    Dim objCmdSelect2 As New SqlCommand(Left(QuerytoRetrieve, InStr(QuerytoRetrieve, "order by", CompareMethod.Text) - 1), objConnection)
                    objDrSource = objCmdSelect2.ExecuteReader()
                End If
            End Try
            ' The schema table has one row per result column, in result order. Its ColumnName,
            ' ColumnSize, DataTypeName and NumericPrecision fields drive the header loop and the
            ' cell loop below.
            TableInfo = objDrSource.GetSchemaTable()

            Dim ct As Integer = 0
            Dim coltitle As String
            Dim colwidth As Integer
            Dim coltype2 As String

            Dim colprecission As Integer
            ctSend("<table><tr>")

            Dim abc As String
            Dim ContN As Integer
            Dim ColumnSearch As String = ""
            Dim cendread As Long
            Dim cstartrecord As Long
            Dim cpaso As Long
            Dim linea As String
            Dim cStartPage As Long


            Dim kw As Integer
            Dim ContN2 As Integer


            Dim SetiComValue As String
            Dim CSeti_TexttoSearchValue As String
            Dim CSeti_CmptoSearchValue As String
            Dim CurLocation As String = ""


            SetiComValue = ValorVariable("SetiCom")
            CSeti_TexttoSearchValue = ValorVariable("CSeti_TexttoSearch")
            CSeti_CmptoSearchValue = ValorVariable("CSeti_CmptoSearch")

            CurLocation = ""
            If Microsoft.VisualBasic.Right(CurrentUrl, 1) = "?" Then CurLocation = Left(CurrentUrl, Len(CurrentUrl) - 1)
            ' Collapses "?&" to "?", so an address whose query began with "&" yields links like
            ' "page?x=1" rather than "page?&x=1".
            CurrentUrl = Replace(CurrentUrl, "?&", "?")

            ctSend(" <form name=Seti_" & ScreenInstance & "  autocomplete='false'  enctype='text/plain' method=POST action='" & CurLocation & "'>")
            ' doSubmitSetiDisplayList fills SetiCom with 1 for Find or 2 for FindSp just before
            ' the form is posted.
            ctSend("  <input type='hidden' name='SetiCom'>")

            ctSend(" <script language='JavaScript'>")
            ctSend(" <!--")

            ' These base64 helpers go through UTF-8 percent-encoding so that text outside Latin-1
            ' survives btoa and atob. doSubmitSetiDisplayList uses the encoder.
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



            ctSend(" String.prototype.replaceAll = function (find, replace) { ")
            ctSend("     var str = this; ")
            ctSend("     return str.replace(new RegExp(find, 'g'), replace); ")
            ctSend(" }; ")

            ' Busy-waits on the page thread until more than the given milliseconds have passed or
            ' ten million iterations have run, whichever comes first.
            ctSend(" function delay(milliseconds) {" & vbCrLf)
            ctSend("   var start = new Date().getTime();" & vbCrLf)
            ctSend("   for (var i = 0; i < 1e7; i++) {" & vbCrLf)
            ctSend("     if ((new Date().getTime() - start) > milliseconds){" & vbCrLf)
            ctSend("       break;" & vbCrLf)
            ctSend("     }" & vbCrLf)
            ctSend("   }" & vbCrLf)
            ctSend(" }" & vbCrLf)

            ' Sets the action and turns the search text white. Then, in a 100 ms timer, it
            ' replaces the search text with '~~BASE64~~' plus its base64 form and posts the form,
            ' so "abc" is sent as "~~BASE64~~YWJj". Unlike the screen form's submit, the value is
            ' encoded even when it is numeric.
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

            ctSend("      <p style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#ffffff'>&nbsp;&nbsp;&nbsp;<b>" & ValorVariable("__Screen_Title") & "</b> &nbsp;</p>")
            ctSend("    </td>")
            ctSend("  </tr>")
            ctSend("  <tr>")
            ctSend("    <td height='27' bgcolor='#7B9CCE' valign='bottom' style='font-size: 11px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>")
            ctSend("    &nbsp;&nbsp;")


            ' A comma is appended so every entry of the comma-separated command list, the last one
            ' included, can be matched as "Name,". So "Find,FindSp" becomes "Find,FindSp,", which
            ' shows both buttons. The match ignores case.
            linea = ValorVariable("__Screen_Commands") & ","

            ' Find posts action 1 and FindSp posts action 2 through doSubmitSetiDisplayList on
            ' this page's form.
            If InStr(1, linea, "Find,", CompareMethod.Text) <> 0 Then ctSend("<A href='javascript:doSubmitSetiDisplayList(Seti_" & ScreenInstance & ",1)' ONMOUSEOVER=""document.images.ENBLI.src='/find2.gif'"" ONMOUSEOUT=""document.images.ENBLI.src='/find.gif'""><IMG border=0 NAME=ENBLI SRC=""/find.gif"" width='59' height='19'></A>&nbsp;")
            If InStr(1, linea, "FindSp,", CompareMethod.Text) <> 0 Then ctSend("<A href='javascript:doSubmitSetiDisplayList(Seti_" & ScreenInstance & ",2)' ONMOUSEOVER=""document.images.UIQVZ.src='/findsp2.gif'"" ONMOUSEOUT=""document.images.UIQVZ.src='/findsp.gif'""><IMG border=0 NAME=UIQVZ SRC=""/findsp.gif"" width='59' height='19'></A>&nbsp;")

            Dim CurrentUrl4 As String
            Dim QMLoc As Integer


            ' The Home link points at the page itself. The trailing "?" is removed, then
            ' everything from the last remaining "?" is cut, so "/app/list?x=1?" becomes
            ' "/app/list".
            CurrentUrl4 = ""
            If Microsoft.VisualBasic.Right(CurrentUrl, 1) = "?" Then
                CurrentUrl4 = Left(CurrentUrl, CurrentUrl.Length - 1)
            Else
                CurrentUrl4 = CurrentUrl
            End If
            QMLoc = InStrRev(CurrentUrl4, "?")
            If QMLoc <> 0 Then CurrentUrl4 = Left(CurrentUrl4, QMLoc - 1)


            ctSend("<A href='" & CurrentUrl4 & "'")
            ctSend("ONMOUSEOVER=""document.images.YBHVQ.src='/home2.gif'"" ")
            ctSend("ONMOUSEOUT=""document.images.YBHVQ.src='/home.gif'""")
            ctSend("><IMG border=0 NAME=YBHVQ SRC='/home.gif' width='59' height='19'></A>&nbsp;&nbsp;</font>")
            ctSend("  </td></tr>")

            ctSend("         <tr border=0><td width=685px valign='top' height='1'>")
            ctSend("         <br><select size='1' name='CSeti_CmptoSearch' id='CSeti_CmptoSearch' style='font-family: Courier; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 2; border-color:#DDDDDD; background-color:#FFFFFF; height: 28px'>")
            ' Each comma-separated entry of __Screen_Search becomes one option, including the text
            ' after the last comma. "Name,City" gives two options, while an empty setting or a
            ' trailing comma gives an empty option.
            Dim linea2 As String = ValorVariable("__Screen_Search")
            Dim num_columnas2 As Integer
            Do
                num_columnas2 = InStr(linea2, ",")

                If num_columnas2 <> 0 Then
                    ctSend("           <option>" & Left(linea2, num_columnas2 - 1) & "</option>")

                    linea2 = Right(linea2, Microsoft.VisualBasic.Len(linea2) - num_columnas2)
                Else
                    ctSend("           <option>" & linea2 & "</option>")

                    Exit Do
                End If
            Loop While True
            ctSend("         </select>")

            ' The search box starts read-only and drops that attribute when focused. Its '*'
            ' default is what a search sends when the box is left unchanged, and on submit its
            ' value is replaced by the base64 form.
            ctSend("<input type='text' autocomplete='off' readonly onfocus=""this.removeAttribute('readonly');"" name='CSeti_TexttoSearch' id='CSeti_TexttoSearch' value='*' size='30' style='font-family: Courier; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 0; background-color:#FFFFFF'>")

            ctSend("         </td>")
            ctSend("         </tr>")


            ctSend("         </td>")
            ctSend("         </tr>")

            ctSend("      <tr>")
            ctSend("        <td width='93%' bgcolor='' height='24'>")

            ctSend("<table border='0' cellpadding='0' cellspacing='0' style='color: #000000;font-size: 13px;font-family: Courier;border-collapse: collapse' bordercolor='#111111' id='AutoNumber2'><tr><td height='10'></td></tr>")
            ctSend("<tr><td height='1'>")

            ' Only the exact value "T" adds the "Search Results" heading above the rows.
            If ValorVariable("__Screen_Search_Title") = "T" Then ctSend(ValorVariable("__Screen_Title") & " - Search Results" & "<br><br>")

            ' RecordCount is the page size, capped at TotalRows, and cStartPage is the page count
            ' rounded up. For 23 rows at 10 per page, 23 / 10 = 2.3, Int gives 2, and the 0.3
            ' remainder adds one, giving 3 pages.
            If TotalRows >= cMaxResults Then
                RecordCount = cMaxResults
            Else
                RecordCount = TotalRows


            End If
            cStartPage = Int(TotalRows / RecordCount)
            If TotalRows / RecordCount - cStartPage > 0 Then cStartPage = cStartPage + 1

            ' Cp selects the page. A missing value or 0 means page 1, and -2, sent by the Last
            ' link, means the final page.
            cpaso = Val(ValorVariable("Cp"))
            If cpaso = 0 Then cpaso = 1
            If cpaso = -2 Then cpaso = cStartPage


            cstartrecord = 0

            cendread = 0
            ' Page 3 of 23 rows at 10 per page gives rows 21 to 30, clamped to 21 to 23. A page
            ' past the end, such as 5, gives start 41, which is moved back to 23 - 10 + 1 = 14, so
            ' the last full page of rows 14 to 23 is shown.
            cstartrecord = (cpaso - 1) * RecordCount + 1
            cendread = ((cpaso - 1) * RecordCount + 1) + (RecordCount - 1)
            If cstartrecord > TotalRows Then cstartrecord = (TotalRows - RecordCount) + 1
            If cstartrecord < 1 Then cstartrecord = 1
            If cstartrecord > TotalRows Then cstartrecord = TotalRows
            If cendread > TotalRows Then cendread = TotalRows


            ' Navigation appears only when the rows do not all fit on one page.
            If RecordCount <> TotalRows Then


                ' With the numbers above this reads "Displaying (21 - 23) rows from 23 found."
                ctSend("&nbsp;Displaying (" & cstartrecord & " - " & cendread & ") rows from " & TotalRows & " found.<br><br>")


                Dim pp As Long

                ' pp is the previous page and never drops below 1. pn is the next page, or -1 once
                ' this page reaches the last row, which hides Next and Last.
                pp = cpaso - 1
                If pp <= 0 Then pp = 1
                Dim pn As Long
                pn = cpaso + 1
                If cendread >= TotalRows Then pn = Val(-1)

                ' Every link repeats the current id, search column and search text so the next
                ' page runs the same search. An empty search text is sent as "*". The values are
                ' HTML-encoded because they sit inside an href attribute.
                Dim my_CSeti_CmptoSearch = WebUtility.HtmlEncode(ValorVariable("CSeti_CmptoSearch"))
                Dim my_CSeti_TexttoSearch As String = ValorVariable("CSeti_TexttoSearch")
                If my_CSeti_TexttoSearch = "" Then my_CSeti_TexttoSearch = "*"
                my_CSeti_TexttoSearch = WebUtility.HtmlEncode(my_CSeti_TexttoSearch)
                Dim my_id As String = WebUtility.HtmlEncode(ValorVariable("id"))

                ' First and Previous appear only when the shown rows do not start at row 1.
                If cstartrecord > 1 Then
                    ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=1' ONMOUSEOVER=""document.images.UIQVZ22bb.src='/button_first2.png'"" ONMOUSEOUT=""document.images.UIQVZ22bb.src='/button_first.png'""><IMG border=0 NAME=UIQVZ22bb SRC=""/button_first.png"" width='83' height='28'></A>")
                    ctSend("&nbsp;&nbsp;")

                    ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp & "' ONMOUSEOVER=""document.images.UIQVZ22.src='/Prev2.gif'"" ONMOUSEOUT=""document.images.UIQVZ22.src='/Prev.gif'""><IMG border=0 NAME=UIQVZ22 SRC=""/Prev.gif"" width='59' height='19'></A>")
                    ctSend("&nbsp;&nbsp;")
                End If

                ' Between Previous and Next, k links to pages pp+1 through pp+k are written, where
                ' k is cStartPage - pp minus 1, at most 5. With 10 pages and Cp 3, pp is 2 and the
                ' gap is 8, so pages 3 to 7 are linked. On page 9, pp is 8 and only page 9 is
                ' linked.
                If (cStartPage - pp) >= 6 Then
                    ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 1 & "' ONMOUSEOVER=""document.images.UIQVZ22_1.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_1.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_1 SRC=""/button_other.png"" width='33' height='28'></A>")
                    ctSend("&nbsp;&nbsp;")
                    ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 2 & "' ONMOUSEOVER=""document.images.UIQVZ22_2.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_2.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_2 SRC=""/button_other.png"" width='33' height='28'></A>")
                    ctSend("&nbsp;&nbsp;")
                    ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 3 & "' ONMOUSEOVER=""document.images.UIQVZ22_3.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_3.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_3 SRC=""/button_other.png"" width='33' height='28'></A>")
                    ctSend("&nbsp;&nbsp;")
                    ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 4 & "' ONMOUSEOVER=""document.images.UIQVZ22_4.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_4.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_4 SRC=""/button_other.png"" width='33' height='28'></A>")
                    ctSend("&nbsp;&nbsp;")
                    ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 5 & "' ONMOUSEOVER=""document.images.UIQVZ22_5.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_5.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_5 SRC=""/button_other.png"" width='33' height='28'></A>")
                    ctSend("&nbsp;&nbsp;")
                Else
                    If (cStartPage - pp) >= 5 Then
                        ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 1 & "' ONMOUSEOVER=""document.images.UIQVZ22_1.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_1.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_1 SRC=""/button_other.png"" width='33' height='28'></A>")
                        ctSend("&nbsp;&nbsp;")
                        ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 2 & "' ONMOUSEOVER=""document.images.UIQVZ22_2.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_2.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_2 SRC=""/button_other.png"" width='33' height='28'></A>")
                        ctSend("&nbsp;&nbsp;")
                        ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 3 & "' ONMOUSEOVER=""document.images.UIQVZ22_3.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_3.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_3 SRC=""/button_other.png"" width='33' height='28'></A>")
                        ctSend("&nbsp;&nbsp;")
                        ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 4 & "' ONMOUSEOVER=""document.images.UIQVZ22_4.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_4.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_4 SRC=""/button_other.png"" width='33' height='28'></A>")
                        ctSend("&nbsp;&nbsp;")
                    Else
                        If (cStartPage - pp) >= 4 Then
                            ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 1 & "' ONMOUSEOVER=""document.images.UIQVZ22_1.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_1.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_1 SRC=""/button_other.png"" width='33' height='28'></A>")
                            ctSend("&nbsp;&nbsp;")
                            ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 2 & "' ONMOUSEOVER=""document.images.UIQVZ22_2.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_2.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_2 SRC=""/button_other.png"" width='33' height='28'></A>")
                            ctSend("&nbsp;&nbsp;")
                            ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 3 & "' ONMOUSEOVER=""document.images.UIQVZ22_3.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_3.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_3 SRC=""/button_other.png"" width='33' height='28'></A>")
                            ctSend("&nbsp;&nbsp;")
                        Else
                            If (cStartPage - pp) >= 3 Then
                                ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 1 & "' ONMOUSEOVER=""document.images.UIQVZ22_1.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_1.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_1 SRC=""/button_other.png"" width='33' height='28'></A>")
                                ctSend("&nbsp;&nbsp;")
                                ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 2 & "' ONMOUSEOVER=""document.images.UIQVZ22_2.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_2.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_2 SRC=""/button_other.png"" width='33' height='28'></A>")
                                ctSend("&nbsp;&nbsp;")
                            Else
                                If (cStartPage - pp) >= 2 Then
                                    ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pp + 1 & "' ONMOUSEOVER=""document.images.UIQVZ22_1.src='/button_other2.png'"" ONMOUSEOUT=""document.images.UIQVZ22_1.src='/button_other.png'""><IMG border=0 NAME=UIQVZ22_1 SRC=""/button_other.png"" width='33' height='28'></A>")
                                    ctSend("&nbsp;&nbsp;")
                                End If
                            End If
                        End If
                    End If
                End If


                If pn <> -1 Then
                    ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=" & pn & "' ONMOUSEOVER=""document.images.ENBLI22.src='/Next2.gif'"" ONMOUSEOUT=""document.images.ENBLI22.src='/Next.gif'""><IMG border=0 NAME=ENBLI22 SRC=""/Next.gif"" width='59' height='19'></A>")
                    ctSend("&nbsp;&nbsp;")
                    ctSend("<A href='" & CurrentUrl & "id=" & my_id & "&CSeti_CmptoSearch=" & my_CSeti_CmptoSearch & "&CSeti_TexttoSearch=" & my_CSeti_TexttoSearch & "&SetiCom=2&Cp=-2' ONMOUSEOVER=""document.images.UIQVZ22cc.src='/button_last2.png'"" ONMOUSEOUT=""document.images.UIQVZ22cc.src='/button_last.png'""><IMG border=0 NAME=UIQVZ22cc SRC=""/button_last.png"" width='83' height='28'></A>")
                End If

            End If
            ctSend("</td></tr>") '##########To avoid problems with ie


            Dim tvalue As Integer = 0
            Dim nwidth As Integer

            Dim cvalue As String = ""



            ctSend("</table>")

            ctSend("<table id='report_data' border='1'>")
            ctSend("<thead>")
            ctSend("<tr>")


            ' The first column's name is kept in ColumnSearch for the row-click links. nwidth
            ' takes NumericPrecision for numeric types, 30 for date types and ColumnSize
            ' otherwise, capped at 50 from the second column on. The type name is looked up as a
            ' substring of the lists, so "varchar" falls through to ColumnSize.
            For Each rowTableInfo As DataRow In TableInfo.Rows

                coltitle = rowTableInfo(TableInfo.Columns("ColumnName")).ToString
                If ct = 0 Then
                    ColumnSearch = coltitle
                End If
                colwidth = Val(rowTableInfo(TableInfo.Columns("ColumnSize")).ToString)
                coltype2 = rowTableInfo(TableInfo.Columns("DataTypeName")).ToString
                colprecission = Val(rowTableInfo(TableInfo.Columns("NumericPrecision")).ToString)


                nwidth = colwidth

                If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", coltype2, CompareMethod.Text) <> 0 Then
                    nwidth = colprecission
                End If
                If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", coltype2, CompareMethod.Text) <> 0 Then
                    nwidth = 30
                End If


                If ct > 0 Then
                    If nwidth >= 50 Then nwidth = 50
                End If
                ct = ct + 1


                ' A column named "id", in any case, gets no header cell.
                If coltitle.ToLower <> "id" Then ctSend("<th>" & WebUtility.HtmlEncode(coltitle) & "</th>")

            Next
            ctSend("</tr>")
            ctSend("</thead>")


            ' Rebuilds CurrentUrl as the bare page plus "?" for the row links. "/app/list/?x=1"
            ' becomes "/app/list?x=1" and then "/app/list?", and an address without "?" just gets
            ' "?" appended.
            CurrentUrl = Trim(CurrentUrl)
            CurrentUrl = Replace(CurrentUrl, "/?", "?")


            kw = InStr(CurrentUrl, "/?")

            If kw <> 0 Then
                CurrentUrl = Left(CurrentUrl, kw + 1)
            Else
                kw = InStr(CurrentUrl, "?")
                If kw <> 0 Then
                    CurrentUrl = Left(CurrentUrl, kw - 1) & "?"
                Else
                    If Microsoft.VisualBasic.Right(CurrentUrl, 1) <> "/" Then
                        CurrentUrl = CurrentUrl & "?"
                    Else
                        CurrentUrl = CurrentUrl & "?"
                    End If
                End If
            End If


            ctSend("<tbody>")

            Dim ColumnR As Boolean = False
            Dim Postext As String = ""


            ' Rows are read from the start of the result, and ContN numbers them from 1. Only rows
            ' from cstartrecord to cendread are written, so rows of earlier pages are read and
            ' skipped. The loop stops when ContN reaches cendread or when an exception sets tvalue
            ' to -1, which VB treats as True.
            Do
                ContN = ContN + 1


                Try
                    objDrSource.Read()

                    abc = ""
                    ContN2 = 0
                    Dim HValue As String = ""
                    ' The first column is not shown as a cell: its value goes with ColumnSearch
                    ' into the row's click address with SetiCom=1b. Every other column becomes an
                    ' HTML-encoded cell.
                    If ContN >= cstartrecord And ContN <= cendread Then
                        For Each rowt2 As DataRow In TableInfo.Rows
                            HValue = objDrSource(ContN2).ToString()

                            If ContN2 = 0 Then
                                cvalue = HValue
                                ' ColumnR flips after each written row, so the second, fourth and
                                ' later even rows get the active-row class.
                                If ColumnR = True Then
                                    ctSend("<tr class='active-row' onclick=""location.href='" & CurrentUrl & "CSeti_CmptoSearch=" & JsStringEscape(ColumnSearch) & "&CSeti_TexttoSearch=" & JsStringEscape(cvalue) & "&SetiCom=1b'"">")
                                Else
                                    ctSend("<tr onclick=""location.href='" & CurrentUrl & "CSeti_CmptoSearch=" & JsStringEscape(ColumnSearch) & "&CSeti_TexttoSearch=" & JsStringEscape(cvalue) & "&SetiCom=1b'"">")
                                End If
                            End If

                            If ContN2 <> 0 Then
                                colwidth = Val(rowt2(TableInfo.Columns("ColumnSize")).ToString)
                                coltype2 = rowt2(TableInfo.Columns("DataTypeName")).ToString
                                colprecission = Val(rowt2(TableInfo.Columns("NumericPrecision")).ToString)


                                nwidth = colwidth

                                If InStr(1, "BIGINT INT SMALLINT TINYINT BIT DECIMAL NUMERIC MONEY SMALLMONEY FLOAT REAL BYTE CURRENCY DECIMAL DOUBLE INT16 INT32 INT64 SBYTE SINGLE UINT16 UINT32 UINT64 VARNUMERIC", coltype2, CompareMethod.Text) <> 0 Then
                                    nwidth = colprecission
                                End If
                                If InStr(1, "DATETIME SMALLDATETIME DATE DATETIME2 DATETIMEOFFSET", coltype2, CompareMethod.Text) <> 0 Then
                                    nwidth = 30
                                End If


                                If ContN2 > 0 Then
                                    If nwidth >= 50 Then nwidth = 50
                                End If

                                ctSend(" <td> ")
                                ctSend(WebUtility.HtmlEncode(HValue))
                                ctSend(" </td>")
                            End If
                            ContN2 = ContN2 + 1

                            ' After the second column is handled ContN2 is 2, so Postext holds
                            ' that column's value for the row just written.
                            If ContN2 = 2 Then Postext = HValue
                        Next
                        ColumnR = Not ColumnR
                        ctSend("</tr>")

                    End If

                Catch
                    ' Reading a column when the reader has no current row throws, so running past
                    ' the last row lands here and ends the loop.
                    tvalue = -1

                End Try


            Loop Until tvalue Or ContN >= cendread

            ctSend("</tbody>")
            ctSend("</table>")


            ctSend("</font></td>")


            ctSend("      </tr>")
            ctSend("")
            ctSend("  </table>")
            ctSend("  </form>")

            ' Only this branch resets DB_Connection_Selected to 0 after closing the connection.
            objConnection.Close()
            DB_Connection_Selected = 0
        End If
    End Sub

    Private Function JsStringEscape(value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In If(value, "")
            If Char.IsLetterOrDigit(ch) OrElse ch = " "c OrElse ch = "-"c OrElse ch = "_"c OrElse ch = "."c OrElse ch = "*"c Then
                sb.Append(ch)
            Else
                sb.Append("\u" & AscW(ch).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

End Module
