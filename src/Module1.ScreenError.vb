' Writes a complete error page through ctSend: a POST form holding a hidden SetiCom field, two
' inline scripts, a header table with the screen title and a home link, and the HTML-encoded error
' message. The form's action attribute gets CurrentUrl through HtmlEncode, while the script copy
' of the same URL goes through JsStringEncode, because it lands inside a single-quoted JavaScript
' string. In the emitted page, doSubmitSetiScreen locates the form by its Seti_ id and submits it
' with an action code. isNumeric validates a field only when that code is 5.
Partial Module Module1

    Sub ShowFormWithError(ScreenId As String, CurrentUrl As String, FatalErrorMessage As String)

        ' The form opens here and closes at the end of the method, so the scripts and the table
        ' are emitted inside it; its id is what doSubmitSetiScreen receives as theForm.
        ctSend(" <form name=Seti_" & ScreenId & " id='Seti_" & ScreenId & "' enctype='text/plain'  autocomplete='false'  method=POST action='" & System.Net.WebUtility.HtmlEncode(CurrentUrl) & "'>")
        ' Carries the action code; both submit paths set it just before submitting, and the copy
        ' loop relies on this field existing.
        ctSend("  <input type='hidden' name='SetiCom'>")
        ctSend(" <script language='JavaScript'>")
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
        ' The find argument is compiled as a regular expression, which is acceptable here only
        ' because the callers pass CR, LF and '%', none of which are pattern metacharacters.
        ctSend(" String.prototype.replaceAll = function (find, replace) { ")
        ctSend("     var str = this; ")
        ctSend("     return str.replace(new RegExp(find, 'g'), replace); ")
        ctSend(" }; ")
        ctSend(" function doSubmitSetiScreen(theForm, action)" & vbCrLf)
        ctSend(" {" & vbCrLf)
        ctSend("   var myForm = document.getElementById(theForm);" & vbCrLf)
        ' Actions 5, 1 and 2 build a fresh form from copies of the named fields with encoded
        ' values; any other action submits the original form with only SetiCom changed.
        ctSend("   if ((action==5)||(action==1)||(action==2)) {" & vbCrLf)
        ctSend("     var f;" & vbCrLf)
        ctSend("     f = document.createElement('form');" & vbCrLf)
        ctSend("     f.setAttribute('enctype','text/plain');" & vbCrLf)
        ctSend("     f.setAttribute('method','post');" & vbCrLf)
        ctSend("     f.setAttribute('action','" & JsStringEncode(CurrentUrl) & "');" & vbCrLf)
        ctSend("     for (var j = 0; j < myForm.elements.length; j++) {    " & vbCrLf)
        ctSend("       var i = document.createElement('input');" & vbCrLf)
        ctSend("       i.setAttribute('type','hidden');" & vbCrLf)
        ctSend("       var fieldname;" & vbCrLf)
        ctSend("       try {" & vbCrLf)
        ctSend("         fieldname=myForm.elements[j].getAttribute('name');" & vbCrLf)
        ctSend("       }  catch(err) { fieldname=''; }" & vbCrLf)
        ' Elements whose name is empty, missing or unreadable are not copied.
        ctSend("       if (fieldname!='') {" & vbCrLf)
        ctSend("         if (fieldname!=null) {" & vbCrLf)
        ctSend("           console.log('fieldname='+fieldname);" & vbCrLf)
        ctSend("           i.setAttribute('name',fieldname);" & vbCrLf)
        ctSend("           var fieldvalue;" & vbCrLf)
        ctSend("           try {" & vbCrLf)
        ctSend("             fieldvalue=myForm.elements[j].value;" & vbCrLf)
        ctSend("           }" & vbCrLf)
        ctSend("           catch(err) {" & vbCrLf)
        ctSend("             try {" & vbCrLf)
        ' Runs only if reading value threw; it falls back to the selected option's text, or to an
        ' empty string.
        ctSend("               fieldvalue=myForm.elements[j].options[myForm.elements[j].selectedIndex].text;" & vbCrLf)
        ctSend("             } catch(err) { fieldvalue='';  }" & vbCrLf)
        ctSend("           }" & vbCrLf)
        ctSend("           if (fieldname=='SetiCom') { fieldvalue='5'; }" & vbCrLf)
        ctSend("           var x=false;")
        ctSend("           try {")
        ' A value is left plain only if it round-trips through parseFloat: "12.5" stays, while
        ' "abc" (NaN), "007" (becomes "7") and "" (NaN) are base64-encoded with the ~~BASE64~~
        ' prefix. If fieldvalue is not a string, trim throws and the value is kept as is.
        ctSend("             x=String(parseFloat(fieldvalue))!=fieldvalue.trim();")
        ctSend("             if ( x ) {")
        ctSend("               fieldvalue='~~BASE64~~'+window.b64EncodeUnicode(fieldvalue);")
        ctSend("             }")
        ctSend("           }")
        ctSend("           catch(err) { }")
        ctSend("           console.log('     value='+fieldvalue);" & vbCrLf)
        ctSend("           i.setAttribute('value',fieldvalue);" & vbCrLf)
        ' Base64 output contains none of these characters, so the rewrites affect only values left
        ' plain; for example "12\n" passes the numeric test after trim and is sent as "12~[E]~".
        ' CR is removed before LF is mapped, so CRLF yields a single marker.
        ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(13),'');  }catch(e){  } " & vbCrLf)
        ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(10),'~[E]~');  }catch(e){  } " & vbCrLf)
        ctSend("           try { i.value=i.value.replaceAll(String.fromCharCode(37),'~[P]~');  }catch(e){  } " & vbCrLf)
        ctSend("           f.appendChild(i);" & vbCrLf)
        ctSend("         }" & vbCrLf)
        ctSend("       }" & vbCrLf)
        ctSend("     }" & vbCrLf)
        ctSend("     f.SetiCom.value = action;" & vbCrLf)
        ' The built form is attached to the body before submit is called.
        ctSend("     document.getElementsByTagName('body')[0].appendChild(f);" & vbCrLf)
        ctSend("     f.submit();" & vbCrLf)
        ctSend("   } else {" & vbCrLf)
        ctSend("           myForm.SetiCom.value = action;")
        ctSend("           myForm.submit();")
        ctSend("   }" & vbCrLf)
        ctSend(" }" & vbCrLf)
        ctSend(" </script>")

        ctSend(" <script language='Javascript'> ")
        ' These helpers mimic string functions and serve isNumeric in extracting the part of a
        ' field name after its last underscore.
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
        ' The result is 1-based, and 0 when the text is not found; Start above 1 limits the search
        ' to the first Start characters, and isNumeric passes 1, so it searches the whole name.
        ctSend("     return Left(StringCheck, Start).lastIndexOf(StringMatch) + 1;")
        ctSend("     } else {")
        ctSend("     return StringCheck.lastIndexOf(StringMatch) + 1;")
        ctSend("   }")
        ctSend(" }")
        ctSend(" function isNumeric(val,action)")
        ' Any action other than 5 passes unchecked. The test compares parseFloat with numeric
        ' coercion: "3.5" gives 3.5 == 3.5, true; "3a" gives 3 against NaN, false; "" gives NaN
        ' against 0, false.
        ctSend("   { if (action!=5) {return(true);} var isNumber = parseFloat(val.value,10)==(val.value*1);")
        ctSend("     if (isNumber==false)")
        ctSend("          {")
        ' For the name "Seti_Amount", Len is 11 and InStrRev gives 5, so res is 6 and the alert
        ' shows "Amount"; a name without an underscore gives InStrRev 0 and shows the whole name.
        ctSend("             var abc = val.name; res=Len(abc) - InStrRev(abc,'_',1);")
        ctSend("             val.style.backgroundColor='#ffff99';")
        ctSend("             alert( Right(abc,res) + ' must be a valid numeric value. Valid digits: 0123456789-.');")
        ctSend("          } else {val.style.backgroundColor='#ffffff';}")
        ctSend("    return(isNumber);")
        ctSend("    }  </script>")

        ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse;font-size: 14px;font-family: Arial, Helvetica, sans-serif;' bordercolor='#111111' width='730' id='Table4' height='1' bordercolorlight='#FFFFFF' bgcolor='#FFFFFF'>")
        ctSend("  <tr>")
        ctSend("    <td width='730' height='27' >")
        ctSend("      <p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & ValorVariable("__Screen_Title") & "</b> </font>&nbsp;</p>")
        ctSend("    </td>")
        ctSend("  </tr>")
        ctSend("  <tr>")
        ctSend("    <td height='27' bgcolor='#7B9CCE' valign='bottom'>")
        ctSend("    <font style='font-size: 11px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;")
        ctSend("<A href='/'")
        ' Swaps the home image on hover, using the image's NAME as a document.images key.
        ctSend("ONMOUSEOVER=""document.images.YBHVQ.src='/home2.gif'"" ")
        ctSend("ONMOUSEOUT=""document.images.YBHVQ.src='/home.gif'""")
        ctSend("><IMG border=0 NAME=YBHVQ SRC='/home.gif' width='59' height='19'></A>&nbsp;&nbsp;</font>")
        ctSend("  </tr>")
        ctSend("  <tr>")
        ctSend("    <td height='1' bgcolor='#7B9CCE' valign='bottom'>           ")
        ctSend("       <Table width=685 style='border-collapse: collapse;font-size: 14px;font-family: Arial, Helvetica, sans-serif;'>")
        ctSend("         <tr><td width=685 valign='top' height='1'>")
        ctSend("         </td>")
        ctSend("         </tr>")
        ctSend("       </Table>")
        ctSend("    </td>")
        ctSend("  </tr>")
        ctSend("  <tr>")
        ctSend("    <td width='730' height='7' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF' colspan='2'>")
        ' HtmlEncode makes markup characters in the message display literally rather than being
        ' parsed.
        ctSend("    <font style='font-size: 13px;font-family: Courier;color=#333333'>&nbsp; <br>&nbsp;" & System.Net.WebUtility.HtmlEncode(FatalErrorMessage) & "<br></font>")
        ctSend("    <span style='vertical-align: middle'>")
        ctSend("    <br>")
        ctSend("    </td>")
        ctSend("  </tr>")
        ctSend("  </table>")
        ctSend("  </form>")

    End Sub

    Private Function JsStringEncode(value As String) As String
        If value Is Nothing Then Return String.Empty
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse "/:.?=-_~,;+%#@!$*()[]".IndexOf(c) >= 0 Then
                sb.Append(c)
            Else
                ' A Char is at most 0xFFFF, so "x4" always gives exactly four lowercase hex
                ' digits; a surrogate pair becomes two escapes.
                sb.Append("\u").Append(AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

End Module
