' Builds HTML option lists for report dropdowns from ODBC queries, renders a report error form,
' and wraps file, folder and image operations. PopulateODBC_ValidatedValues_Report turns its table
' argument into SQL, emits options through ctSend and marks the one matching CurrentValue as
' selected. It reads and resets the shared DB_Connection_Selected index. Each file, folder and
' image routine first clears WarningError and WarningErrorMessage, both in the module variables
' and through AsignaValor. Any failure then sets both, so after a call they describe only that
' call.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Partial Module Module1

    Public Sub PopulateODBC_ValidatedValues_Report(ByVal TableName As String, ByVal CurrentValue As String)


        Dim Dbx As System.Data.Odbc.OdbcConnection
        Dbx = New System.Data.Odbc.OdbcConnection
        Dim Value1 As String
        Dim Value2 As String
        Value1 = ""
        Value2 = ""
        ' The selector is reset to the main connection before the prefix check, so a call without
        ' a prefix never reuses an index from an earlier call.
        DB_Connection_Selected = MAIN_Db_Connection_Selected
        ' CHECK FOR CONNECTION VARIATION
        Dim Temp_Connection_Selector As String
        ' A prefix of two characters plus ":" or "^" picks the connection. For example
        ' "02:Customers" selects connection 2 and leaves "Customers". A third character of ":" or
        ' "^" without a numeric pair still strips the three characters but keeps the main
        ' connection.
        Temp_Connection_Selector = Left(TableName, 3)
        If (Right(Temp_Connection_Selector, 1) = ":" Or Right(Temp_Connection_Selector, 1) = "^") And (Left(Temp_Connection_Selector, 2) >= "00" And Left(Temp_Connection_Selector, 2) <= "99") Then
            DB_Connection_Selected = Val(Left(Temp_Connection_Selector, 2))
            TableName = Right(TableName, Len(TableName) - 3)
        Else
            DB_Connection_Selected = MAIN_Db_Connection_Selected
            If Right(Temp_Connection_Selector, 1) = ":" Or Right(Temp_Connection_Selector, 1) = "^" Then
                TableName = Right(TableName, Len(TableName) - 3)
            End If
        End If

        '[a][b][c] --> select 'a' as n union all select 'b' as n union all select 'c' as n order by n
        Value1 = TableName
        Value1 = Replace(Value1, vbCr, "")
        Value1 = Replace(Value1, vbLf, "")
        Value1 = Trim(Value1)
        If Left(Value1, 1) = "[" And Right(Value1, 1) = "]" Then
            Do
                Value1 = Replace(Value1, " [", "[")
                Value1 = Replace(Value1, "] ", "]")
            Loop Until InStr(Value1, " [") = 0 And InStr(Value1, "] ") = 0
            ' The order matters. Quotes are doubled first, then each "][" joint is replaced before
            ' the lone brackets, so "[a][b]" becomes "select 'a' as n union all select 'b' as n
            ' order by n".
            Value1 = Replace(Value1, "'", "''")
            Value1 = Replace(Value1, "][", "' as n union all select '")
            Value1 = Replace(Value1, "]", "' as n order by n")
            Value1 = Replace(Value1, "[", "select '")
            TableName = Value1
        End If

        Dbx.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
        Dbx.Open()

        Dim EndProgram As Integer
        EndProgram = 0
        Dim Field_First_Column_to_Display As String
        Field_First_Column_to_Display = ""
        Dim objReader, objReader2 As System.Data.Odbc.OdbcDataReader
        Dim SQLUpdate As String
        SQLUpdate = ""
        Dim HasID As Integer
        HasID = 0
        Dim RemoveID As Integer
        RemoveID = 0
        ' A trailing "-" asks for the table without the extra id column. The flag is an Integer
        ' -1, used as True in the later If tests.
        If Right(TableName, 1) = "-" Then
            RemoveID = -1
            TableName = Left(TableName, Len(TableName) - 1)
        End If

        Try
            ' A bare table name is wrapped in a select that puts id first, and HasID marks the
            ' statement as rewritable. Text that already starts with SELECT runs unchanged.
            If Left(TableName, 6).ToUpper <> "SELECT" Then
                If RemoveID Then
                    SQLUpdate = "Select * from " & TableName
                Else
                    SQLUpdate = "Select id,* from " & TableName
                End If
                HasID = -1
            Else
                SQLUpdate = TableName
            End If




            Dim objDBCommand As New System.Data.Odbc.OdbcCommand(SQLUpdate, Dbx)

            objReader = objDBCommand.ExecuteReader()

            Dim objTable As DataTable = objReader.GetSchemaTable

            Dim objRow As DataRow
            Dim ColumCount As Integer
            ColumCount = 0


            ' The loop walks the result schema and stops at the fourth column (the third when
            ' RemoveID is set). Field_First_Column_to_Display is left holding that column's name.
            For Each objRow In objTable.Rows
                ColumCount = ColumCount + 1
                Field_First_Column_to_Display = objRow(objTable.Columns("ColumnName")).ToString
                If RemoveID Then
                    If ColumCount = 3 Then Exit For
                Else
                    If ColumCount = 4 Then Exit For
                End If
            Next
            ' When there are too few columns to reach that position, the name is cleared, which
            ' later sends the query down the single-column branch.
            If RemoveID Then
                If ColumCount <= 2 Then Field_First_Column_to_Display = ""
            Else
                If ColumCount <= 3 Then Field_First_Column_to_Display = ""
            End If

            objDBCommand.Dispose()
        Catch
            Field_First_Column_to_Display = ""
        End Try


        ' Closing the connection also closes the schema reader still open on it, so the next
        ' command starts on a fresh open.
        Dbx.Close()
        Dbx.Open()

        ' The column list is narrowed to id plus the found column and ordered by it. For example,
        ' with Name as the fourth schema column, "Select id,* from Colors" becomes "Select id,Name
        ' from Colors order by Name".
        If HasID And Field_First_Column_to_Display <> "" Then
            SQLUpdate = Replace(SQLUpdate, "*", Field_First_Column_to_Display) & " order by " & Field_First_Column_to_Display
        End If

        ' RemoveID always forces the single-column branch, whatever column was found.
        If RemoveID Then
            Field_First_Column_to_Display = ""
            SQLUpdate = Replace(SQLUpdate, "Select id,", "Select ")
        End If

        ' Two-column mode. Column 0 becomes the option value and column 1 the visible text.
        If Field_First_Column_to_Display <> "" Then
            EndProgram = 0
            Dim objDBCommand2 As New System.Data.Odbc.OdbcCommand(SQLUpdate, Dbx)
            objReader = objDBCommand2.ExecuteReader()
            Do
                Try
                    ' Read returns False after the last row, and the column access that follows
                    ' then throws. The Catch turns that exception into the stop signal, so this
                    ' loop, like the ones below, ends on the first exception.
                    objReader.Read()
                    Value1 = objReader(0).ToString
                    Value2 = objReader(1).ToString


                    ' The line-break marker is restored to CRLF in both its plain form and its
                    ' HTML-entity form before the values are HTML-encoded.
                    Value1 = Replace(Value1, "··[ENTER]··", vbCrLf)
                    Value1 = Replace(Value1, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)
                    Value2 = Replace(Value2, "··[ENTER]··", vbCrLf)
                    Value2 = Replace(Value2, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)

                    ' The selected comparison uses the decoded value and is an exact,
                    ' case-sensitive string match against CurrentValue.
                    If CurrentValue = Value1 Then
                        ctSend("<option value=""" & System.Net.WebUtility.HtmlEncode(Value1) & """ selected>" & System.Net.WebUtility.HtmlEncode(Value2) & "</option>")
                    Else
                        ctSend("<option value=""" & System.Net.WebUtility.HtmlEncode(Value1) & """>" & System.Net.WebUtility.HtmlEncode(Value2) & "</option>")

                    End If
                Catch ex As Exception
                    EndProgram = -1
                End Try


            Loop Until EndProgram = -1
            objReader.Close()
            objDBCommand2.Dispose()
        Else

            ' Single-column mode. The query is first probed to see whether it yields exactly one
            ' row.
            EndProgram = 0
            Dim RecordCountCheck As Integer
            RecordCountCheck = 0
            Dim objDBCommand3 As New System.Data.Odbc.OdbcCommand(SQLUpdate, Dbx)
            objReader2 = objDBCommand3.ExecuteReader()
            Value1 = ""
            Do
                Try
                    objReader2.Read()
                    ' The counter is raised on every attempt and lowered again when the attempt
                    ' throws, so it ends equal to the rows actually read. The loop stops once a
                    ' second row is seen.
                    RecordCountCheck = RecordCountCheck + 1
                    Value1 = objReader2(0).ToString


                Catch exb As Exception
                    RecordCountCheck = RecordCountCheck - 1
                    EndProgram = -1
                End Try


                If RecordCountCheck >= 2 Then Exit Do
            Loop Until EndProgram = -1
            objReader2.Close()
            objDBCommand3.Dispose()

            ' A single non-empty first value is treated as a new query or a bracket list. For
            ' example, a row holding "[Red][Blue]" becomes a union select of Red and Blue. Any
            ' other text is run as SQL as it stands.
            If Value1 <> "" And RecordCountCheck = 1 Then
                Value1 = Replace(Value1, vbCr, "")
                Value1 = Replace(Value1, vbLf, "")
                Value1 = Trim(Value1)
                If Left(Value1, 1) = "[" And Right(Value1, 1) = "]" Then
                    Do
                        Value1 = Replace(Value1, " [", "[")
                        Value1 = Replace(Value1, "] ", "]")
                    Loop Until InStr(Value1, " [") = 0 And InStr(Value1, "] ") = 0
                    Value1 = Replace(Value1, "'", "''")
                    Value1 = Replace(Value1, "][", "' as n union all select '")
                    Value1 = Replace(Value1, "]", "' as n order by n")
                    Value1 = Replace(Value1, "[", "select '")
                End If
                SQLUpdate = Value1
            End If

            ' The query runs again from the start, and every row's first column becomes an option,
            ' with the displayed text and the submitted text both equal to the value.
            EndProgram = 0
            Dim objDBCommand As New System.Data.Odbc.OdbcCommand(SQLUpdate, Dbx)
            objReader = objDBCommand.ExecuteReader()
            Do
                Try
                    objReader.Read()
                    Value1 = objReader(0).ToString
                    Value1 = Replace(Value1, "··[ENTER]··", vbCrLf)
                    Value1 = Replace(Value1, "&#183;&#183;[ENTER]&#183;&#183;", vbCrLf)

                    ' For values holding the seven-character "...|..." separator, only the part
                    ' after it is compared. In "Red...|...R", InStr gives 4 and the length is 11,
                    ' so Right takes 11-4-6=1 character, "R".
                    If InStr(Value1, "...|...") Then


                        If CurrentValue = Right(Value1, Len(Value1) - InStr(Value1, "...|...") - 6) Then
                            ctSend("<option selected>" & System.Net.WebUtility.HtmlEncode(Value1) & "</option>")
                        Else
                            ctSend("<option>" & System.Net.WebUtility.HtmlEncode(Value1) & "</option>")
                        End If
                    Else
                        If CurrentValue = Value1 Then
                            ctSend("<option selected>" & System.Net.WebUtility.HtmlEncode(Value1) & "</option>")
                        Else
                            ctSend("<option>" & System.Net.WebUtility.HtmlEncode(Value1) & "</option>")
                        End If

                    End If
                Catch ex As Exception
                    EndProgram = -1
                End Try


            Loop Until EndProgram = -1
            objReader.Close()
            objDBCommand.Dispose()


        End If
        Dbx.Close()
        ' The index is cleared after use, so callers that rely on the selector see 0 rather than
        ' this call's choice.
        DB_Connection_Selected = 0
    End Sub

    ''' <summary>
    ''' Writes a report page that shows only a message. The URL is HTML-encoded into the form action
    ''' and the message is encoded into a Courier block. The report title comes from
    ''' ValorVariable("__Report_Title").
    ''' </summary>
    Public Sub ShowFormWithError_Report(ByVal ScreenId As String, ByVal CurrentUrl As String, ByVal FatalErrorMessage As String)

        ctSend(" <form name=Seti_" & ScreenId & " enctype='text/plain'  autocomplete='false'  method=POST action='" & System.Net.WebUtility.HtmlEncode(CurrentUrl) & "'>")
        ' The hidden SetiCom field carries the action code that doSubmitSetiScreen sets before
        ' submitting the form.
        ctSend("  <input type='hidden' name='SetiCom'>")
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

        ' Client-side copies of Len, Left, Right and InStrRev let the validation script below use
        ' VB-style string handling.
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
        ' Validation applies only when action is 5 and otherwise reports the value as valid. A
        ' failing field turns yellow, and the alert names the part of the field name after the
        ' last underscore. For example, "Field_Age" gives res=9-6=3 and the alert says "Age".
        ctSend("   { if (action!=5) {return(true);} var isNumber = parseFloat(val.value,10)==(val.value*1);")
        ctSend("     if (isNumber==false)")
        ctSend("          {")
        ctSend("             var abc = val.name; res=Len(abc) - InStrRev(abc,'_',1);")
        ctSend("             val.style.backgroundColor='#ffff99';")
        ctSend("             alert( Right(abc,res) + ' must be a valid numeric value. Valid digits: 0123456789-.');")
        ctSend("          } else {val.style.backgroundColor='#ffffff';}")
        ctSend("    return(isNumber);")
        ctSend("    } </script>")

        ctSend("<table border='0' cellpadding='0' cellspacing='0' style='border-collapse: collapse;font-size: 14px;font-family: Arial, Helvetica, sans-serif;' bordercolor='#111111' width='750' id='Table1' height='1' bordercolorlight='#FFFFFF' bgcolor='#FFFFFF'>")
        ctSend("  <tr>")
        ctSend("    <td width='750' height='27' >")
        ctSend("      <p><font style='font-size: 14px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;&nbsp;<b>" & ValorVariable("__Report_Title") & "</b> </font>&nbsp;</p>")
        ctSend("    </td>")
        ctSend("  </tr>")
        ctSend("  <tr>")
        ctSend("    <td height='27' bgcolor='#7B9CCE' valign='bottom'>")
        ctSend("    <font style='font-size: 11px;font-family: Arial, Helvetica, sans-serif;color=#FFFFFF'>&nbsp;&nbsp;")
        ctSend("<A href='/'")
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
        ctSend("    <td width='750' height='7' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF' colspan='2'>")
        ctSend("    <font style='font-size: 13px;font-family: Courier;color=#333333'>&nbsp; <br>&nbsp;" & System.Net.WebUtility.HtmlEncode(FatalErrorMessage) & "<br></font>")
        ctSend("    <span style='vertical-align: middle'>")
        ctSend("    <br>")
        ctSend("    </td>")
        ctSend("  </tr>")
        ctSend("  </table>")
        ctSend("  </form>")

    End Sub
    ''' <summary>
    ''' Overwrites FileName with Content through a StreamWriter, which uses its default UTF-8
    ''' encoding.
    ''' </summary>
    Public Sub SavetoDisk(ByVal FileName As String, ByVal Content As String)
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        ' Deleting first ignores every error, so a missing file is not reported. Only a failed
        ' write sets the warning.
        Try
            Kill(FileName)
        Catch ex As Exception

        End Try
        Try
            Dim file As System.IO.StreamWriter
            file = New System.IO.StreamWriter(FileName.ToString)
            file.Write(Content)
            file.Close()
        Catch PDFerror As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - SaveToDisk('" & FileName & "','.....') Error=" & PDFerror.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the file length in bytes. When the length cannot be read, for example because the
    ''' file does not exist, it returns 0 and sets the warning instead of throwing.
    ''' </summary>
    Public Function FileSize(ByVal Filename As String) As Long
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        Dim Resultado As New FileInfo(Filename.ToString)
        Dim DefaultValue As Long = 0
        Try
            DefaultValue = Resultado.Length
        Catch PDFerror As Exception
            WarningError = True
            WarningErrorMessage = "Xbuilder Runtime Error - FileSize('" & Filename & "') Error=" & PDFerror.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try
        Resultado = Nothing
        Return DefaultValue
    End Function
    ''' <summary>
    ''' The parameter is untyped, so any value is passed to Kill, which also accepts wildcard
    ''' patterns.
    ''' </summary>
    Public Sub DeleteFile(ByVal Filename)
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        Try
            Kill(Filename)
        Catch PDFerror As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - DeleteFile('" & Filename & "') Error=" & PDFerror.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try
    End Sub
    ''' <summary>
    ''' Creates one folder through MkDir. Any exception it throws is reported through the warning
    ''' flags.
    ''' </summary>
    Public Sub MakeDir(ByVal FolderName As String)
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        Try
            MkDir(FolderName)
        Catch PDFerror As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - MakeDir('" & FolderName & "') Error=" & PDFerror.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try
    End Sub
    ''' <summary>
    ''' RmDir raises an error for a folder that still contains files, and that error is reported
    ''' through the warning flags.
    ''' </summary>
    Public Sub RemoveDir(ByVal FolderName As String)
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        Try
            RmDir(FolderName)
        Catch PDFerror As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - RemoveDir('" & FolderName & "') Error=" & PDFerror.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try
    End Sub
    ''' <summary>
    ''' Shrinks an image to fit within maxWidth by maxHeight while keeping its aspect ratio, and
    ''' saves it as JPG, GIF or PNG. Images already inside the limits keep their size.
    ''' </summary>
    Public Sub MaxSizeImage(ByVal FileName As String, ByVal maxWidth As Integer, ByVal maxHeight As Integer, ByVal NewFormat As String, ByVal TargetFileName_FullPath As String)
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        Try
            Dim bmp As New Bitmap(FileName)

            Dim newWidth As Integer = bmp.Width
            Dim newHeight As Integer = bmp.Height
            ' The width-to-height ratio is computed once and reused by both fitting steps below.
            Dim proportion As Double = Double.Parse(bmp.Width) / Double.Parse(bmp.Height)

            ' Width is fitted first and height second, so a result that is still too tall is cut
            ' down again. For example, 1000x500 with a 400x300 limit and ratio 2 gives 400x200.
            ' 300x600 with a 400x400 limit and ratio 0.5 gives 200x400. The Double results are
            ' rounded when stored in the Integers.
            If bmp.Width > maxWidth Then
                newWidth = maxWidth
                newHeight = newWidth / proportion
            End If

            If newHeight > maxHeight Then
                newHeight = maxHeight
                newWidth = newHeight * proportion
            End If


            Dim img As New Bitmap(bmp, newWidth, newHeight)
            ' The final size is published as newWidth and newHeight. Str puts a leading space
            ' before positive numbers.
            AsignaValor(Str(newWidth), "newWidth")
            AsignaValor(Str(newHeight), "newHeight")

            Select Case NewFormat.ToUpper
                Case "JPG"
                    img.Save(TargetFileName_FullPath, ImageFormat.Jpeg)
                Case "GIF"
                    img.Save(TargetFileName_FullPath, ImageFormat.Gif)
                Case "PNG"
                    img.Save(TargetFileName_FullPath, ImageFormat.Png)
                ' An unknown format saves nothing and sets the warning, but the resized bitmap is
                ' still built and disposed.
                Case Else
                    WarningError = True
                    WarningErrorMessage = "LU-C Runtime - MaxSizeImage(...,'" + NewFormat + "') - Target Format Invalid"
                    AsignaValor("T", "WarningError")
                    AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End Select

            img.Dispose()
            bmp.Dispose()
        Catch PDFerror As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime - MaxSizeImage(...,'" + NewFormat + "') - Error=" & PDFerror.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try
    End Sub
    ''' <summary>
    ''' Resizes to exactly FixedWidth by FixedHeight with no aspect correction, so the image can be
    ''' stretched. It saves in the same three formats, and an unknown format only sets the warning.
    ''' </summary>
    Public Sub FixedSizeImage(ByVal FileName As String, ByVal FixedWidth As Integer, ByVal FixedHeight As Integer, ByVal NewFormat As String, ByVal TargetFileName_FullPath As String)
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        Try
            Dim bmp As New Bitmap(FileName)

            Dim img As New Bitmap(bmp, FixedWidth, FixedHeight)
            AsignaValor(Str(FixedWidth), "newWidth")
            AsignaValor(Str(FixedHeight), "newHeight")
            Select Case NewFormat.ToUpper
                Case "JPG"
                    img.Save(TargetFileName_FullPath, ImageFormat.Jpeg)
                Case "GIF"
                    img.Save(TargetFileName_FullPath, ImageFormat.Gif)
                Case "PNG"
                    img.Save(TargetFileName_FullPath, ImageFormat.Png)
                Case Else
                    WarningError = True
                    WarningErrorMessage = "LU-C Runtime - FixedSizeImage(...,'" + NewFormat + "') - Target Format Invalid"
                    AsignaValor("T", "WarningError")
                    AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End Select
            img.Dispose()
            bmp.Dispose()
        Catch PDFerror As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime - FixedSizeImage(...,'" + NewFormat + "') - Error=" & PDFerror.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the original dimensions and only re-encodes the image into the requested format at the
    ''' target path.
    ''' </summary>
    Public Sub FormatImage(ByVal FileName As String, ByVal NewFormat As String, ByVal TargetFileName_FullPath As String)
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        Try
            Dim bmp As New Bitmap(FileName)

            Dim newWidth As Integer = bmp.Width
            Dim newHeight As Integer = bmp.Height



            ' The copy made at the same size lets the source bitmap be disposed independently of
            ' the saved image. The unchanged size is still published as newWidth and newHeight.
            Dim img As New Bitmap(bmp, newWidth, newHeight)
            AsignaValor(Str(newWidth), "newWidth")
            AsignaValor(Str(newHeight), "newHeight")

            Select Case NewFormat.ToUpper
                Case "JPG"
                    img.Save(TargetFileName_FullPath, ImageFormat.Jpeg)
                Case "GIF"
                    img.Save(TargetFileName_FullPath, ImageFormat.Gif)
                Case "PNG"
                    img.Save(TargetFileName_FullPath, ImageFormat.Png)
                Case Else
                    WarningError = True
                    WarningErrorMessage = "LU-C Runtime - FormatImage(...,'" + NewFormat + "') - Target Format Invalid"
                    AsignaValor("T", "WarningError")
                    AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End Select

            img.Dispose()
            bmp.Dispose()
        Catch PDFerror As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime - FormatImage(...,'" + NewFormat + "') - Error=" & PDFerror.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try
    End Sub

End Module
