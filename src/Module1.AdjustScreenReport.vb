' Rewrites a generated screen or report page through a long, strictly ordered chain of exact
' find-and-replace pairs passed to __ReplaceResult, and appends extra style and script blocks
' through ctSend. Many pairs only match text that an earlier pair produced. For example, a font
' size is raised from 13px to 16px and then matched again, and a line height is inserted and then
' shrunk, so reordering or deleting a call can silently stop later calls from matching. Values
' read through ValorVariable supply the record id, the backup id, an error message and the
' permission letters that decide which toolbar buttons stay visible.
Imports System.Net

Partial Module Module1

    Public Sub Adjust_Screen_Report()
        ' Any runtime error in a step is skipped and execution continues with the next statement,
        ' so a failing replacement or lookup leaves the page partly adjusted instead of aborting
        ' the whole pass.
        On Error Resume Next

        '----------------------------------------------FORM-----------------------------------------------------------------------------------

        __ReplaceResult("#ffFFFF;background-color:#000000", "#000000;background-color:#ffFFFF")

        ' Adds a hidden id field right after the SetiCom marker so the form posts back the current
        ' record id; HtmlEncode stops quotes or angle brackets in the value from ending the value
        ' attribute.
        __ReplaceResult("<input type='hidden' name='SetiCom'>", "<input type='hidden' name='SetiCom'>" & "<input type='hidden' name='id' value='" & WebUtility.HtmlEncode(ValorVariable("id")) & "'>")
        ' Prepends id to search query strings, with UrlEncode because the value lands in a URL
        ' rather than an attribute; the next call covers the variant that already starts with
        ' "?&", which this pattern does not contain.
        __ReplaceResult("?CSeti_CmptoSearch=", "?id=" & WebUtility.UrlEncode(ValorVariable("id")) & "&CSeti_CmptoSearch=")
        __ReplaceResult("?&CSeti_CmptoSearch=", "?id=" & WebUtility.UrlEncode(ValorVariable("id")) & "&CSeti_CmptoSearch=")

        ' Places the id field before the file-type hidden input, a form layout reached separately
        ' from the SetiCom marker.
        __ReplaceResult("<input type='hidden' name='Cmp_Accepted_File_Types'", "<input type='hidden' name='id' value='" & WebUtility.HtmlEncode(ValorVariable("id")) & "'>" & "<input type='hidden' name='Cmp_Accepted_File_Types'")

        ' Matches links whose href is exactly the requested page path and appends ?id= plus a line
        ' break; the search uses the raw PageReq value while the replacement writes its encoded
        ' form.
        __ReplaceResult("href='" & "/" & ValorVariable("PageReq") & "'", "href='" & "/" & WebUtility.HtmlEncode(ValorVariable("PageReq")) & "?id=" & WebUtility.UrlEncode(ValorVariable("id")) & "'" & vbCrLf)

        ' Drops the &nbsp; and the br before the TestCKBox_Active script; it matches only when the
        ' line breaks and indentation are exactly as written.
        __ReplaceResult("</font>&nbsp;</span>" & vbCrLf & "    <br>" & vbCrLf & vbCrLf & "  <SCRIPT language=JavaScript type=text/javascript>" & vbCrLf & "    function TestCKBox_Active", "</font></span>" & "  <SCRIPT language=JavaScript type=text/javascript>" & vbCrLf & "    function TestCKBox_Active")

        __ReplaceResult("<script src='/jquery.min.js'></script>", "")

        __ReplaceResult("</marquee>", "</marquee><br>")

        Dim str_Replace As String

        ' This fragment and the next one close a row and open another cell with the old blue
        ' background; deleting them merges those cells into the preceding one. They must run
        ' before the call that strips that bgcolor attribute, because their search text contains
        ' it.
        str_Replace = "    </td>" & vbCrLf & "  </tr>" & vbCrLf & "  <tr>" & vbCrLf & "    <td height='27' bgcolor='#7B9CCE' valign='bottom'>"


        __ReplaceResult(str_Replace, "")

        str_Replace = "  </tr>" & vbCrLf & "  <tr>" & vbCrLf & "    <td height='1' bgcolor='#7B9CCE' valign='bottom'>"


        __ReplaceResult(str_Replace, "")


        ' Adds a second br before the Token label; a later call removes both breaks once the
        ' general 12px-to-16px change has also turned this label's style into 16px.
        str_Replace = "<br><font style='font-size: 12px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;Token"

        __ReplaceResult(str_Replace, "<br>" & str_Replace)


        ' Puts a br between a closing font tag and the text input after it, pushing the input onto
        ' its own line.
        str_Replace = "</font>" & vbCrLf & "<input type='text'"

        __ReplaceResult(str_Replace, "</font><br>" & vbCrLf & "<input type='text'")


        ' Inserts an 8px break before each 14px bold heading paragraph; later calls double these
        ' headings at 20px, and the 8px break followed by the doubled markup is what the TopPage
        ' anchor insertion searches for.
        str_Replace = "<p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>"

        __ReplaceResult(str_Replace, "<br style='line-height:8px;'>" & str_Replace)


        ' Replaces the leading &nbsp; of Courier 13px cells with a 5px break; it must stay ahead
        ' of the next two calls, which rename Courier to Helvetica everywhere and raise 13px to
        ' 16px.
        __ReplaceResult("style='font-size: 13px;font-family: Courier;'>&nbsp;", "style='font-size: 13px;font-family: Courier;'>" & "<br style='line-height:5px;'>")


        ' Some tags renamed here are switched back to Courier further down by matching the
        ' Helvetica 16px text that this call and the following one produce.
        str_Replace = "font-family: Courier;"

        __ReplaceResult(str_Replace, "font-family: Helvetica;")


        __ReplaceResult("font-size: 13px", "font-size: 16px")


        ' Adds a 20px break between a closing font tag and the grey highlighted span.
        str_Replace = "</font>" & vbCrLf & "<span style='background-color: #999999'>"

        __ReplaceResult(str_Replace, "</font>" & vbCrLf & "<br style='line-height:20px;'>" & "<span style='background-color: #999999'>")


        ' Raises 14px to 20px only for headings directly preceded by a plain br.
        str_Replace = "<br><p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>"

        __ReplaceResult(str_Replace, "<br><p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>")


        ' Example: a grey tag that began as Courier at 13px reads Helvetica at 16px after the two
        ' calls above, and this pattern returns it to courier.
        str_Replace = "<tr bgcolor=" & Chr(34) & "><td height='1'>" & vbCrLf & "<font style='font-size: 16px;font-family: Helvetica;color=#333333'>"

        __ReplaceResult(str_Replace, "<tr bgcolor=" & Chr(34) & "><td height='1'>" & vbCrLf & "<font style='font-size: 16px;font-family: courier;color=#333333'>")


        ' Gives grey link text inside undecorated anchors an explicit 16px Courier style.
        str_Replace = "style='text-decoration:none'>" & vbCrLf & "    <font color='#333333'>"

        __ReplaceResult(str_Replace, "style='text-decoration:none'>" & vbCrLf & "    <font color='#333333' style='font-size: 16px;font-family: Courier;'>")

        ' Same reversal for any remaining 16px Helvetica grey font tag, so data text shows in a
        ' fixed-width font.
        str_Replace = "<font style='font-size: 16px;font-family: Helvetica;color=#333333'>"

        __ReplaceResult(str_Replace, "<font style='font-size: 16px;font-family: Courier;color=#333333'>")


        ' Appends two breaks after the borderless white-background input style.
        str_Replace = "border-style: solid; border-width: 0; background-color:#FFFFFF'>"

        __ReplaceResult(str_Replace, "border-style: solid; border-width: 0; background-color:#FFFFFF'>" & "<br><br>")


        ' Raises this white paragraph to 20px with a 41px break above it; a separate call later
        ' lowers that break to 27px.
        str_Replace = "<p style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#ffffff'>"

        __ReplaceResult(str_Replace, "<br style='line-height:41px;'>" & "<p style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#ffffff'>")

        __ReplaceResult("bgcolor='#7B9CCE'", "")

        ' Wraps this Helvetica 16px table in shadow1 and content divs. The next call appends two
        ' closing divs after every closing row that is followed on the next line by </table>. The
        ' content div is later removed by name.
        str_Replace = "<table border='0' cellpadding='0' cellspacing='0' style='color: #000000;font-size: 16px;font-family: Helvetica;border-collapse: collapse'"

        __ReplaceResult(str_Replace, "<div class='shadow1'><div class='content'>" & str_Replace)


        str_Replace = "</td></tr>" & vbCrLf & "</table>"

        __ReplaceResult(str_Replace, str_Replace & "</div></div>")


        ' Puts a 24px break before the select in vertically centred cells; all line-height:24px
        ' values are later cut to 1px.
        str_Replace = "style='vertical-align: middle'>" & vbCrLf & "<select placeholder"

        __ReplaceResult(str_Replace, "style='vertical-align: middle'>" & vbCrLf & "<br style='line-height:24px;'>" & "<select placeholder")


        ' Enlarges the select from 24px to 30px high and from 12px to 18px text. Selects not
        ' matched here are reached by a later call that searches the same style at 16px, after the
        ' general font-size change.
        str_Replace = "style='height: 24px;font-family: Helvetica; font-size: 12px;"

        __ReplaceResult(str_Replace, "style='height: 30px;font-family: Helvetica; font-size: 18px;")


        ' Replaces the old blue input background with light grey; the error-message insertion
        ' further down searches for this new colour.
        __ReplaceResult("background-color:#7B9CCE'", "background-color:#d8ddde'")

        ' Adds 8px between a table and the text input after it; the next call widens 100px inputs
        ' to 140px with a larger font.
        __ReplaceResult("</table>" & vbCrLf & "<input type='text'", "</table><br style='line-height:8px;'>" & vbCrLf & "<input type='text'")
        __ReplaceResult("style='width:100px; font-family: Helvetica; font-size: 12px;", "style='width:140px; font-family: Helvetica; font-size: 16px;")
        ' Replaces the br and indent before each textarea with two small breaks totalling 30px of
        ' line height.
        __ReplaceResult("<br>&nbsp;&nbsp;&nbsp;<textarea spellcheck=false", "<br style='line-height:20px;'>" & "<br style='line-height:10px;'>" & "<textarea spellcheck=false")


        ' The replacement writes the 20px opening tags twice, so each matched heading gets a
        ' doubled paragraph and font; later calls turn the version preceded by the 8px break into
        ' a TopPage anchor and collapse the rest to one tag with a leading b.
        str_Replace = "<p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>"

        __ReplaceResult(str_Replace, "<p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & "<p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>")

        str_Replace = ">&nbsp; <br></font>"

        __ReplaceResult(str_Replace, "></font>")

        '----------------------------------------------FORM-----------------------------------------------------------------------------------

        '********************************************TABLA-*****************************************************************************************


        __ReplaceResult("~~CORTE~~", "</td><td width=25px>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;</td><td>")

        ' The plain column marker on the previous line starts a new cell after a 25px spacer in
        ' the same row, while this marker closes the table and opens a fresh one-cell table. Their
        ' new td tags get valign=top from a later call, so marker expansion must come first.
        __ReplaceResult("~~FULL_CORTE~~", ("</td></tr></table><table><tr><td>"))

        Dim str_value As String
        Dim int_value As Integer

        ' For n from 1 to 25, ~~CORTE_SPn~~ and ~~FULL_CORTE_SPn~~ act like the plain markers
        ' followed by an n px break, so ~~CORTE_SP12~~ ends with a 12px break. The closing ~~
        ' keeps SP1 from matching inside SP12. A 24px marker's break is later reduced to 1px by
        ' the global line-height:24px call.
        For int_value = 1 To 25

            str_value = "~~CORTE_SP" & int_value.ToString.Trim & "~~"

            __ReplaceResult(str_value, "</td><td width=25px>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;</td><td>" & "<br style='line-height:" & int_value.ToString.Trim & "px;'>")

            str_value = "~~FULL_CORTE_SP" & int_value.ToString.Trim & "~~"

            __ReplaceResult(str_value, "</td></tr></table><table><tr><td>" & "<br style='line-height:" & int_value.ToString.Trim & "px;'>")

        Next

        ' Top-aligns every plain td, including those produced by the markers; the next call does
        ' the same for cells that open with a height attribute.
        __ReplaceResult("<td>", "<td valign=top>")
        __ReplaceResult("<td height=", "<td valign=top height=")

        ' Raises every remaining 12px font to 16px, which several later 16px search patterns
        ' depend on.
        __ReplaceResult("font-size: 12px;", "font-size: 16px;")

        __ReplaceResult("width:110px", "width:140px")
        ' Tags the report table with styled-table, whose rules are emitted through ctSend below.
        __ReplaceResult("id='report_data'", "id='report_data' class='styled-table'")

        '********************************************TABLA-*****************************************************************************************

        __ReplaceResult("<script src='/kendo.all.min.js'></script>", "<br style='line-height:24px;'>" & "<script src='/kendo.all.min.js'></script>")

        ' Emits closing tags for a row, a table and two divs through ctSend, separately from the
        ' replacement chain.
        ctSend("</td></tr></table>")
        ctSend("</div>")
        ctSend("</div>")


        '************************************SCRIPT****************************************************************************************


        If ValorVariable("_Screen_Error") <> "" Then

            ' When a screen error is set, the success text is replaced with the error in red, so
            ' the marquee script emitted below no longer finds its exact text and shows no success
            ' popup.
            __ReplaceResult("Record Updated Successfully !", "<Font color=Red>" & ValorVariable("_Screen_Error") & "</font>")

            ' Also writes the error after the grey input block followed by two breaks, if that
            ' exact fragment is present.
            __ReplaceResult("text-top; border-style: solid; border-width: 0; background-color:#d8ddde'>" & "<br><br>", "text-top; border-style: solid; border-width: 0; background-color:#d8ddde'>" & "<br><br>" & "<Font color=Red>" & ValorVariable("_Screen_Error") & "</font>")

        End If


        ' Rules for the styled-table class: collapsed borders, a dark header row, padded cells, a
        ' bold highlighted active-row and a hover colour on body rows.
        ctSend("<style>")
        ctSend(".styled-table {")
        ctSend("    border-collapse: collapse;")
        ctSend("    margin: 25px 0;")
        ctSend("    font-size: 0.9em;")
        ctSend("    font-family: sans-serif;")
        ctSend("    min-width: 400px;")
        ctSend("    box-shadow: 0 0 40px rgba(0, 0, 0, 0.15);")
        ctSend("}")
        ctSend("")
        ctSend(".styled-table thead tr {")
        ctSend("    background-color: #010101;")
        ctSend("    color: #ffffff;")
        ctSend("    text-align: left;")
        ctSend("}")
        ctSend("")
        ctSend(".styled-table th,")
        ctSend(".styled-table td {")
        ctSend("    padding: 12px 15px;")
        ctSend("}")
        ctSend("")
        ctSend(".styled-table tbody tr.active-row {")
        ctSend("    font-weight: bold;")
        ctSend("    color: #009879;")
        ctSend("    background: #CCC;")
        ctSend("}")
        ctSend("")
        ctSend(".styled-table tbody tr:hover {")
        ctSend("          background-color: #afafbd;")
        ctSend("        }")
        ctSend("")
        ctSend("    </style> ")

        ' Wraps each shadow1 div in an outer xyz div; the AutoNumber2 call on the next line adds
        ' the same wrapper before that table.
        __ReplaceResult("<div class='shadow1'>", "<div id='xyz'>" & "<div class='shadow1'>")
        __ReplaceResult("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse' bordercolor='#111111' id='AutoNumber2'", "<div id='xyz'>" & "<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse' bordercolor='#111111' id='AutoNumber2'")

        ' Removes the two closing divs appended earlier when a table is followed directly by the
        ' report_data table, so both stay inside the same wrappers.
        __ReplaceResult("</table></div></div>" & vbCrLf & "<table id='report_data'", "</table>" & vbCrLf & "<table id='report_data'")
        ' Each replacement keeps its search text, so repeating it stacks output: this call, the
        ' next one and the later identical search together leave five closing divs after </form>.
        ' Likewise, the two AutoNumber2 calls each add one xyz div.
        __ReplaceResult("</table>" & vbCrLf & "  </form>", "</table>" & vbCrLf & "  </form></div>")
        __ReplaceResult("</table>" & vbCrLf & "  </form>", "</table>" & vbCrLf & "  </form></div></div>")

        Dim inStr_Value As Long
        ' InStr returns a 1-based position, or 0 when the text is absent, so the print button is
        ' added only on search-result pages.
        inStr_Value = InStr(temp_HtmlResult, "- Search Results<br>")
        If inStr_Value <> 0 Then
            ' Puts a print image link before the display-list link, using gif names and a 59 by 19
            ' size so the renaming and resizing calls below convert it like the other buttons.
            __ReplaceResult(("&nbsp;&nbsp;" & vbCrLf & "<A href='javascript:doSubmitSetiDisplayList("), ("&nbsp;&nbsp;" & vbCrLf & "<A href='javascript:doSubmitSetiScreen(Seti_UNUGDT,1)' onclick=" & Chr(34) & "printInvoice();" & Chr(34) & " ONMOUSEOVER=" & Chr(34) & "document.images.ENBLIPRINT.src='/print2.gif'" & Chr(34) & " ONMOUSEOUT=" & Chr(34) & "document.images.ENBLIPRINT.src='/print.gif'" & Chr(34) & "><IMG border=0 NAME=ENBLIPRINT SRC=" & Chr(34) & "/print.gif" & Chr(34) & " width='59' height='19'></A>&nbsp;&nbsp;<A href='javascript:doSubmitSetiDisplayList("))
        End If

        __ReplaceResult("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse' bordercolor='#111111' id='AutoNumber2'", "<div id='xyz'>" & "<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse' bordercolor='#111111' id='AutoNumber2'")

        __ReplaceResult("</table></div></div>" & vbCrLf & "<table id='report_data'", "</table>" & vbCrLf & "<table id='report_data'")
        __ReplaceResult("</table>" & vbCrLf & "  </form>", "</table>" & vbCrLf & "  </form></div></div>")
        ' Drops the five br tags that follow a script block.
        __ReplaceResult("</script>    " & vbCrLf & "    <br><br><br><br><br>", "</script>    " & vbCrLf & "    ")

        ' _Permisos must contain C to keep the new button; binary comparison means a lowercase
        ' letter does not count. A denied image is sized 0 by 0 rather than removed. These checks
        ' must run before the renaming and resizing calls, which change the gif names and the 59
        ' by 19 size they search for.
        If InStr(ValorVariable("_Permisos"), "C", vbBinaryCompare) = 0 Then
            __ReplaceResult("new.gif" & Chr(34) & " width='59' height='19'", "new.gif" & Chr(34) & " width='0' height='0'")
        End If

        ' R guards the find, special find, previous and next buttons; U and D below guard update
        ' and delete.
        If InStr(ValorVariable("_Permisos"), "R", vbBinaryCompare) = 0 Then
            __ReplaceResult("find.gif" & Chr(34) & " width='59' height='19'>", "find.gif" & Chr(34) & " width='0' height='0'>")
            __ReplaceResult("findsp.gif" & Chr(34) & " width='59' height='19'>", "findsp.gif" & Chr(34) & " width='0' height='0'>")
            __ReplaceResult("previous.gif" & Chr(34) & " width='59' height='19'>", "previous.gif" & Chr(34) & " width='0' height='0'>")
            __ReplaceResult("next.gif" & Chr(34) & " width='59' height='19'>", "next.gif" & Chr(34) & " width='0' height='0'>")
        End If

        If InStr(ValorVariable("_Permisos"), "U", vbBinaryCompare) = 0 Then
            __ReplaceResult("update.gif" & Chr(34) & " width='59' height='19'>", "update.gif" & Chr(34) & " width='0' height='0'>")
        End If

        If InStr(ValorVariable("_Permisos"), "D", vbBinaryCompare) = 0 Then
            __ReplaceResult("delete.gif" & Chr(34) & " width='59' height='19'>", "delete.gif" & Chr(34) & " width='0' height='0'>")
        End If

        ' Converts gif button images to png. Order within each pair does not matter, because for
        ' example report2.gif does not contain report.gif.
        __ReplaceResult("report.gif", "button_report.png")
        __ReplaceResult("report2.gif", "button_report2.png")

        __ReplaceResult("find.gif", "button_find.png")
        __ReplaceResult("find2.gif", "button_find2.png")

        __ReplaceResult("findsp.gif", "button_find-sp.png")
        __ReplaceResult("findsp2.gif", "button_find-sp2.png")

        __ReplaceResult("new.gif", "button_new.png")
        __ReplaceResult("new2.gif", "button_new2.png")

        __ReplaceResult("update.gif", "button_update.png")
        __ReplaceResult("update2.gif", "button_update2.png")

        __ReplaceResult("delete.gif", "button_delete.png")
        __ReplaceResult("delete2.gif", "button_delete2.png")

        ' Both prev.gif and previous.gif map to the same previous-button image.
        __ReplaceResult("prev.gif", "button_previous.png")
        __ReplaceResult("prev2.gif", "button_previous2.png")

        __ReplaceResult("next.gif", "button_next.png")
        __ReplaceResult("next2.gif", "button_next2.png")

        __ReplaceResult("previous.gif", "button_previous.png")
        __ReplaceResult("previous2.gif", "button_previous2.png")

        __ReplaceResult("export.gif", "button_export.png")
        __ReplaceResult("export2.gif", "button_export2.png")

        __ReplaceResult("print.gif", "button_print.png")
        __ReplaceResult("print2.gif", "button_print2.png")

        __ReplaceResult("process.gif", "button_process.png")
        __ReplaceResult("process2.gif", "button_process2.png")

        __ReplaceResult("home.gif", "button_home.png")
        __ReplaceResult("home2.gif", "button_home2.png")

        ' Enlarges visible buttons from 59x19 to 83x28, and a later call takes tags closed right
        ' after that size to 104x34; zeroed buttons keep 0x0.
        __ReplaceResult("width='59' height='19'", "width='83' height='28'")

        ' Removes the br and 5px break where a span closes just before this grey font, keeping the
        ' earlier font change.
        __ReplaceResult("&nbsp;</span>" & vbCrLf & "    <br>" & vbCrLf & "<font color=#333333 style='font-size: 16px;font-family: Helvetica;'>" & "<br style='line-height:5px;'>", "</span>" & vbCrLf & "    " & vbCrLf & "<font color=#333333 style='font-size: 16px;font-family: Helvetica;'>")

        ' Removes both breaks left before the Token label once it reads 16px.
        __ReplaceResult("<br><br><font style='font-size: 16px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;Token", "<font style='font-size: 16px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>" & "&nbsp;&nbsp;&nbsp;Token")

        ' Widens 800px tables to full width without wrapping, and puts a br before them and before
        ' the 685px tables.
        __ReplaceResult("<Table width=800px ", "<br>" & "<Table width=100% style='white-space:nowrap;' ")
        __ReplaceResult("<Table width=685px style='border-collapse:", "<br>" & "<Table width=685px style='border-collapse:")
        __ReplaceResult("<td width=800px valign='top' height='1'>", "<td width=100% valign='top' height='1'>" & "<br><br>")
        ' Restyles the search-field selector with a thicker border, a white background and 28px
        ' height. The next call covers the variant with a border colour, and the one after shrinks
        ' the text box from 75 to 50 characters.
        __ReplaceResult("<select size='1' name='CSeti_CmptoSearch' style='font-family: Helvetica; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 1; background-color:#99CCFF'>", "<select size='1' name='CSeti_CmptoSearch' style='font-family: Helvetica; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 2; background-color:#FFFFFF; height: 28px'>")
        __ReplaceResult("<select size='1' name='CSeti_CmptoSearch' style='font-family: Helvetica; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 1; border-color:#DDDDDD; background-color:#99CCFF'>", "<select size='1' name='CSeti_CmptoSearch' style='font-family: Helvetica; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 2; border-color:#DDDDDD; background-color:#FFFFFF; height: 28px'>")
        __ReplaceResult("size='75' style='font-family: Helvetica; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 0;", "size='50' style='font-family: Helvetica; font-size: 15px; vertical-align: text-top; border-style: solid; border-width: 2;height: 28px;")

        ' Where the doubled heading follows the 750-wide title cell, the 8px break and the first
        ' copy are replaced by a lone b tag.
        __ReplaceResult("    <td width='750' height='27' >" & vbCrLf & "      <br style='line-height:8px;'>" & "<p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & "<p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>", "    <td width='750' height='27' >" & vbCrLf & "      <b>" & "<p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>")


        ' Gives selects whose 12px font became 16px through the general change the same 30px
        ' height and 18px font.
        str_Replace = "height: 24px;font-family: Helvetica; font-size: 16px;"


        __ReplaceResult(str_Replace, "height: 30px;font-family: Helvetica; font-size: 18px;")

        __ReplaceResult("style='border-collapse: collapse;", "style='border-collapse: collapse;white-space:nowrap;")

        ' Removes the h-scroll class attribute and, next, the readonly-until-focus attribute on
        ' inputs.
        __ReplaceResult("class=" & Chr(34) & "h-scroll" & Chr(34) & "", "")

        __ReplaceResult(" readonly onfocus=" & Chr(34) & "this.removeAttribute('readonly');" & Chr(34) & "", "")

        Dim str_Replace_to As String

        ' Adds a br before the Search label in the 685px row.
        str_Replace = "</td></tr>" & vbCrLf & "         <tr border=0><td width=685px valign='top' height='1'><font style='font-size: 16px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;Search"
        str_Replace_to = "</td></tr>" & vbCrLf & "         <tr border=0><td width=685px valign='top' height='1'><font style='font-size: 16px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>" & "<br>" & "&nbsp;&nbsp;&nbsp;Search"


        __ReplaceResult(str_Replace, str_Replace_to)

        ' Adds a 1px break before each Valida_SP_ hidden input.
        __ReplaceResult("<input type='hidden' name='Valida_SP_", " <br style='line-height:1px;'>" & "<input type='hidden' name='Valida_SP_")


        ' ~~TopLink~~ markers become links to #TopPage, an anchor that only the next replacement
        ' creates, and only when the 8px break and the doubled heading are present.
        str_Replace = "~~TopLink~~"

        str_Replace_to = "&nbsp;&nbsp;&nbsp;&nbsp;<font size=2><a href='#TopPage'>Top</a></font>"

        __ReplaceResult(str_Replace, str_Replace_to)


        str_Replace = "<br style='line-height:8px;'><p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b><p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;"
        str_Replace_to = "<p id='TopPage'></p><br style='line-height:20px;'>" & "<p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b><p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;"

        __ReplaceResult(str_Replace, str_Replace_to)


        ' Collapses any remaining doubled heading to one font tag with a leading b.
        str_Replace = "<p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b><p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;"
        str_Replace_to = "<b><p><font style='font-size: 20px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;"

        __ReplaceResult(str_Replace, str_Replace_to)


        Dim INTa As Integer

        ' Hidden id fields whose value is exactly 1 through 9 get the encoded backup_id instead; a
        ' value such as 10 does not match, because the pattern ends with the closing quote and
        ' bracket.
        For INTa = 1 To 9

            __ReplaceResult("<input type='hidden' name='id' value='" & INTa.ToString.Trim & "'>", "<input type='hidden' name='id' value='" & WebUtility.HtmlEncode(ValorVariable("backup_id")) & "'>")

        Next

        __ReplaceResult("padding: 0.6em 1.45em 0.7em;", "")

        ' Every 24px break becomes 1px, including those from the select rows, the kendo script and
        ' any ~~CORTE_SP24~~ marker.
        __ReplaceResult("line-height:24px;", "line-height:1px;")


        ' The small-br class makes a block span with a 4px top margin, inserted before each
        ' middle-aligned span by the next call.
        ctSend("<style>")
        ctSend("  .small-br {")
        ctSend("    display: block;")
        ctSend("    margin-top: 4px; /* Adjust this value to control the height of the jump */")
        ctSend("  }")
        ctSend("    </style>")

        __ReplaceResult("<span style='vertical-align: middle'>", "<span class='small-br'></span>" & "<span style='vertical-align: middle'>")

        ' Removes the inner content div added earlier, keeping shadow1.
        __ReplaceResult("<div class='shadow1'><div class='content'>", "<div class='shadow1'>")

        ' Lowers the 41px break above the white paragraph to 27px.
        __ReplaceResult("<br style='line-height:41px;'>", "<br style='line-height:27px;'>")

        ' Removes the placeholder and wildcard options only when they sit together with an empty
        ' line between them.
        __ReplaceResult("<option>Select ...</option>" & vbCrLf & vbCrLf & "<option>*</option>", "")

        ' Shows the Search label in bold white with a br after it.
        __ReplaceResult("&nbsp;&nbsp;&nbsp;Search&nbsp;&nbsp;</font>", "&nbsp;&nbsp;&nbsp;<b><font size=5px Color=White>Search</font></b>&nbsp;&nbsp;</font>" & "<br>")


        ' Shows the Token label as Type in bold white; a final call nests a black font tag inside
        ' it, so the word itself renders black.
        __ReplaceResult("&nbsp;&nbsp;&nbsp;Token&nbsp;&nbsp;&nbsp;&nbsp;</font>", "&nbsp;&nbsp;&nbsp;<b><font color=White>Type</font></b>&nbsp;&nbsp;&nbsp;&nbsp;</font>")

        __ReplaceResult("width='83' height='28'>", "width='104' height='34'>")

        ' alert2 shows a centred fixed box holding the given HTML, sets its opacity to 0 at 4000
        ' ms so the 1 s transition fades it, and removes it at 5000 ms, just as the fade ends.
        ctSend("<style>")
        ctSend("        /* Style for the floating window */")
        ctSend("        .floatingWindow {")
        ctSend("            display: none;")
        ctSend("            position: fixed;")
        ctSend("            top: 50%;")
        ctSend("            left: 50%;")
        ctSend("            transform: translate(-50%, -50%);")
        ctSend("            padding: 30px;")
        ctSend("            background-color: #3a659a;")
        ctSend("            color: white;")
        ctSend("            font-size: 24px;")
        ctSend("            border-radius: 10px;")
        ctSend("            text-align: center;")
        ctSend("            z-index: 1000;")
        ctSend("            opacity: 1;")
        ctSend("            transition: opacity 1s;")
        ctSend("            box-shadow: 0px 0px 15px rgba(0, 0, 0, 0.3);")
        ctSend("        }")
        ctSend("    </style>")
        ctSend("    <script>")
        ctSend("        function alert2(message) {")
        ctSend("            // Create the floating window element")
        ctSend("            var floatingWindow = document.createElement('div');")
        ctSend("            floatingWindow.className = 'floatingWindow';")
        ctSend("            floatingWindow.innerHTML = message;")
        ctSend("")
        ctSend("            // Append the floating window to the body")
        ctSend("            document.body.appendChild(floatingWindow);")
        ctSend("")
        ctSend("            // Display the floating window")
        ctSend("            floatingWindow.style.display = 'block';")
        ctSend("")
        ctSend("            // Fade out after 2 seconds")
        ctSend("            setTimeout(function() {")
        ctSend("                floatingWindow.style.opacity = '0';")
        ctSend("            }, 4000);")
        ctSend("")
        ctSend("            // Remove the element after the fade out transition")
        ctSend("            setTimeout(function() {")
        ctSend("                floatingWindow.parentNode.removeChild(floatingWindow);")
        ctSend("            }, 5000);")
        ctSend("        }")
        ctSend("    </script>")
        ctSend("    ")
        ' On load, the first marquee is removed and replaced by the alert2 popup only if its
        ' trimmed text is exactly the success message; otherwise it is left as is.
        ctSend("    <script>")
        ctSend("        document.addEventListener('DOMContentLoaded', function() {")
        ctSend("            // Find the marquee on the page")
        ctSend("            var marquee = document.querySelector('marquee');")
        ctSend("")
        ctSend("            if (marquee && marquee.textContent.trim() === 'Record Updated Successfully !') {")
        ctSend("                // Log to the console that the marquee was found")
        ctSend("                // console.log('Marquee found with the specified text:', marquee);")
        ctSend("")
        ctSend("                // Remove the marquee element")
        ctSend("                marquee.parentNode.removeChild(marquee);")
        ctSend("")
        ctSend("                // Show a popup that says ''")
        ctSend("                alert2('You have successfully submitted your information');")
        ctSend("            } else {")
        ctSend("                // Log to the console that the marquee was not found or does not contain the specified text")
        ctSend("                if (!marquee) {")
        ctSend("                    // console.error('Marquee not found on the page.');")
        ctSend("                } else {")
        ctSend("                    // console.error('Marquee found but does Not contain the specified text.');")
        ctSend("                }")
        ctSend("            }")
        ctSend("        });")
        ctSend("    </script> ")

        ' Matches the Type label produced above and nests a black font tag inside the white one.
        __ReplaceResult(">Type</font>", "><font color=Black>Type</font></font>")

        ' Removes an empty grey font wrapper and the &nbsp; after it.
        __ReplaceResult("<font color=#333333> <br></font>&nbsp;", "")

    End Sub

End Module
