' The page language: each job as a page run by the exe.
Public Class LanguageTests
    <Fact>
    Public Sub OutputCommands()
        ' The HTML line keeps its CRLF, __WRITE adds no line end, __WRITE_LF adds LF and
        ' __WRITE_CRLF adds CRLF, which gives the run "ab", LF, "c", CRLF. __REPLACERESULT changes
        ' the "<p>" but leaves "</p>", since "</p>" does not contain "<p>".
        Dim output = RunPage("lang_out", "<p>@@WHO@@</p>" & vbCrLf & "__WRITE ""a""" & vbCrLf & "__WRITE_LF ""b""" & vbCrLf & "__WRITE_CRLF ""c""" & vbCrLf &
                             "__REPLACERESULT ""<p>"", ""<div>""" & vbCrLf & "__METAREFRESH ""/next""", "who=Ann")
        Assert.Contains("<div>Ann</p>" & vbCrLf & "ab" & vbLf & "c" & vbCrLf, output)
        Assert.Contains("<META HTTP-EQUIV=Refresh CONTENT=""0; URL=/next"">", output)
        ' Text written before __CLEARRESULT is gone from the result, while text after it stays.
        output = RunPage("lang_clear", "dropped" & vbCrLf & "__CLEARRESULT" & vbCrLf & "kept")
        Assert.DoesNotContain("dropped", output)
        Assert.Contains("kept", output)
        ' The expected ending puts {raw} straight after a blank line, so the raw write follows the
        ' header block with no buffered page text between them.
        output = RunPage("lang_raw", "dropped" & vbCrLf & "__ENABLE_WRITE_OUTPUT" & vbCrLf & "__WRITE ""{raw}""")
        Assert.EndsWith(vbCrLf & vbCrLf & "{raw}", output)
    End Sub

    <Fact>
    Public Sub PostedBodyIsReadWholeWhenItArrivesInParts()
        PutPage("lang_post", "__WRITE ""["" .. A .. ""|"" .. B .. ""]""")
        ' firstPart is 3, which covers no more than "a=1", so the output [1|2] needs the value of
        ' B to be read from the rest of the body.
        Dim output = RequestBytes("lang_post", Text.Encoding.UTF8.GetBytes("a=1" & vbCrLf & "b=2" & vbCrLf), firstPart:=3)
        Assert.Contains("[1|2]", output)
    End Sub

    <Fact>
    Public Sub VariablesAndExpressions()
        ' Traced: B = 5*2+1 = 11 and C = 10 > 11 = False. (10-3-2) gives 5 and (12/3/2) gives 2
        ' only when operators group left to right; otherwise they would give 9 and 8. __LCASE
        ' makes "b", __REPLACE gives "xby", and __INSTR finds "b" at 2, counting from 1. The first
        ' __IF is true and writes "both"; the second is false on both sides and takes __ELSE.
        Dim output = RunPage("lang_vars", "__LET A = 5" & vbCrLf & "__LET B = A * 2 + 1" & vbCrLf & "__ S = ""ab"" .. ""cd""" & vbCrLf &
                             "__LET ARR[2] = ""second""" & vbCrLf & "__LET I = 2" & vbCrLf & "__WRITE B .. ""|"" .. S .. ""|"" .. ARR[I] .. ""|""" & vbCrLf &
                             "__IF (A > 3) && (B == 11) __THEN" & vbCrLf & "__WRITE ""both""" & vbCrLf & "__END_IF" & vbCrLf &
                             "__IF (A < 3) || (B != 11) __THEN" & vbCrLf & "__WRITE ""or""" & vbCrLf & "__ELSE" & vbCrLf & "__WRITE ""else""" & vbCrLf & "__END_IF" & vbCrLf &
                             "__LET C = A * 2 > 11" & vbCrLf & "__WRITE C .. ""|"" .. (10 - 3 - 2) .. ""|"" .. (12 / 3 / 2) .. ""|"" .. __INSTR(__REPLACE(""xay"", ""a"", __LCASE(""B"")), ""b"") .. ""|""")
        Assert.Contains("11|abcd|second|", output)
        Assert.Contains("False|5|2|2|", output)
        Assert.Contains("both", output)
        Assert.Contains("else", output)
    End Sub

    <Fact>
    Public Sub ControlFlow()
        ' Traced: the label loop stops when N reaches 3, the __WHILE body runs 4 times, and
        ' __REPEAT adds 2 until R is 6. __FOR with __STEP 3 visits 1, 4, 7 and 10, joined as
        ' "14710". __SELECT 7 falls to __CASE_ELSE and __SELECT 2 picks its second case.
        Dim output = RunPage("lang_flow", String.Join(vbCrLf, {
            "__LET N = 0", "__LINE_LABEL TOP", "__LET N = N + 1", "__IF N < 3 __THEN_GOTO TOP __ELSE_GOTO DONE", "__LINE_LABEL DONE", "__WRITE ""n="" .. N",
            "__LET W = 0", "__WHILE W < 4 __DO", "__LET W = W + 1", "__END_WHILE", "__WRITE "" w="" .. W",
            "__LET R = 0", "__REPEAT", "__LET R = R + 2", "__UNTIL R >= 6", "__WRITE "" r="" .. R",
            "__LET T = """"", "__FOR K = 1 TO 10 __STEP 3", "__LET T = T .. K", "__NEXT", "__WRITE "" t="" .. T",
            "__SELECT 7", "__CASE 1", "__WRITE "" one""", "__CASE_ELSE", "__WRITE "" other""", "__END_SELECT",
            "__SELECT 2", "__CASE 1", "__WRITE "" b1""", "__CASE 2", "__WRITE "" b2""", "__END_SELECT"}))
        Assert.Contains("n=3", output)
        Assert.Contains(" w=4", output)
        Assert.Contains(" r=6", output)
        Assert.Contains(" t=14710", output)
        Assert.Contains(" other", output)
        Assert.Contains(" b2", output)
        Assert.DoesNotContain("Without", output)
    End Sub

    <Fact>
    Public Sub BreakEndsThePageAndFullBreakEndsTheRun()
        PutPage("lang_brk", "__WRITE ""in""" & vbCrLf & "__BREAK" & vbCrLf & "__WRITE ""never""")
        PutPage("lang_fbrk", "__WRITE ""in""" & vbCrLf & "__FULL_BREAK" & vbCrLf & "__WRITE ""never""")
        ' __BREAK ends only the called page, so the caller goes on and writes "back" right after
        ' "in". __FULL_BREAK ends the caller as well, so "back" never appears.
        Dim output = RunPage("lang_brk_caller", "__RUN ""lang_brk""" & vbCrLf & "__WRITE ""back""")
        Assert.Contains("inback", output)
        Assert.DoesNotContain("never", output)
        output = RunPage("lang_fbrk_caller", "__RUN ""lang_fbrk""" & vbCrLf & "__WRITE ""back""")
        Assert.Contains("in", output)
        Assert.DoesNotContain("back", output)
    End Sub

    <Fact>
    Public Sub RuntimeErrorsForMissingLabelAndUnknownCommand()
        Assert.Contains("__Goto -without- valid target", RunPage("lang_goto", "__GOTO NOWHERE"))
        Assert.Contains("Unknown Command", RunPage("lang_unknown", "__NO_SUCH_COMMAND 1"))
        ' The ")" sits inside a quoted string, and the page must finish before its 2000 ms
        ' __TIMEOUT fires.
        Assert.DoesNotContain("App Timeout", RunPage("lang_unpaired", "__TIMEOUT 2000" & vbCrLf & "__LET Y = __INSTR(""abc"", "")"))
    End Sub

    <Fact>
    Public Sub TimeoutEndsALoopingPage()
        ' The __GOTO back to its own label never ends, so only __TIMEOUT stops the page, and its
        ' message carries the value that was set.
        Dim output = RunPage("lang_timeout", "__TIMEOUT 1000" & vbCrLf & "__LINE_LABEL L" & vbCrLf & "__GOTO L")
        Assert.Contains("App Timeout. It was set 1000 ms", output)
    End Sub

    <Fact>
    Public Sub FileCommands()
        Dim dir = Path.Combine(SiteFolder, "ft")
        ' Removing any leftover folder first lets __MAKEDIR start from nothing and makes the final
        ' Directory.Exists check meaningful.
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        ' "hello file" is 10 characters, so __FILESIZE of the copy is 10. The "*.txt" __KILL
        ' removes both text files, and c.bin is removed on its own so __REMOVEDIR finds the folder
        ' empty. Loading the missing none.txt sets WARNINGERROR to T.
        Dim output = RunPage("lang_files", String.Join(vbCrLf, {
            "__MAKEDIR """ & dir & """", "__SAVETEXT ""hello file"", """ & dir & "/a.txt""", "__LOADTEXT T, """ & dir & "/a.txt""", "__WRITE ""["" .. T .. ""]""",
            "__SAVEBINARY ""AB"", """ & dir & "/c.bin""",
            "__FILECOPY """ & dir & "/a.txt"", """ & dir & "/b.txt""", "__WRITE ""e="" .. __FILEEXIST(""" & dir & "/b.txt"") .. "" s="" .. __FILESIZE(""" & dir & "/b.txt"")",
            "__KILL """ & dir & "/*.txt""", "__WRITE "" after="" .. __FILEEXIST(""" & dir & "/b.txt"")", "__KILL """ & dir & "/c.bin""", "__REMOVEDIR """ & dir & """",
            "__LOADTEXT T, """ & dir & "/none.txt""", "__WRITE "" w="" .. WARNINGERROR .. "" m="" .. WARNINGERRORMESSAGE"}))
        ' Only the opening bracket and the text are matched, not whatever follows the loaded text.
        Assert.Contains("[hello file", output)
        Assert.Contains("e=True s=10 after=False", output)
        Assert.Contains(" w=T m=", output)
        ' A literal fragment of the message for the failed load is matched as it stands.
        Assert.Contains("ReadFromDisk .. "" .. string.char(40) .. """, output)
        Assert.False(Directory.Exists(dir))
    End Sub

    <Fact>
    Public Sub ImageCommands()
        Dim source = Path.Combine(SiteFolder, "img_src.png")
        ' A blank 200x100 bitmap gives a 2:1 source whose scaled sizes are easy to predict.
        Using bmp As New Drawing.Bitmap(200, 100)
            bmp.Save(source, Drawing.Imaging.ImageFormat.Png)
        End Using
        ' Fitting 200x100 inside 100x100 halves both sides to 100x50 and keeps the ratio, while
        ' __FIXEDSIZEIMAGE forces 30x40 whatever the ratio. The last call asks for BMP into an
        ' .xyz name.
        Dim output = RunPage("lang_img", String.Join(vbCrLf, {
            "__MAXSIZEIMAGE """ & source & """, 100, 100, """ & SiteFolder & "/img_max.jpg"", ""JPG""", "__WRITE ""max="" .. NEWWIDTH .. ""x"" .. NEWHEIGHT",
            "__FIXEDSIZEIMAGE """ & source & """, 30, 40, """ & SiteFolder & "/img_fixed.gif"", ""GIF""",
            "__FORMATIMAGE """ & source & """, """ & SiteFolder & "/img_fmt.jpg"", ""JPG""",
            "__FORMATIMAGE """ & source & """, """ & SiteFolder & "/img_bad.xyz"", ""BMP""", "__WRITE "" bad="" .. WARNINGERRORMESSAGE"}))
        ' The expected text has a space before each number.
        Assert.Contains("max= 100x 50", output)
        Using img = Drawing.Image.FromFile(Path.Combine(SiteFolder, "img_max.jpg"))
            Assert.Equal(New Drawing.Size(100, 50), img.Size)
            Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg, img.RawFormat)
        End Using
        Using img = Drawing.Image.FromFile(Path.Combine(SiteFolder, "img_fixed.gif"))
            Assert.Equal(New Drawing.Size(30, 40), img.Size)
            Assert.Equal(Drawing.Imaging.ImageFormat.Gif, img.RawFormat)
        End Using
        Using img = Drawing.Image.FromFile(Path.Combine(SiteFolder, "img_fmt.jpg"))
            Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg, img.RawFormat)
        End Using
        ' The mismatched target name and format give "Target Format Invalid", and no file is
        ' written.
        Assert.Contains("Target Format Invalid", output)
        Assert.False(File.Exists(Path.Combine(SiteFolder, "img_bad.xyz")))
    End Sub

    <Fact>
    Public Sub DatabaseCommandsOnBothConnections()
        ' Fixed rows 1 and 2 make the counts and indexes below predictable.
        Sql("APPDB", "delete from customers")
        Sql("APPDB", "insert into customers (id, name, city) values (1, 'Ann Lee', 'Lima'), (2, 'Bob Stone', 'Quito')")
        Dim export = Path.Combine(SiteFolder, "exp.csv")
        ' Queries starting "01:" read the customers table and unprefixed ones read website, until
        ' __DB_CONNECTION_STRING points unprefixed queries at DSN=APPDB; _CLEAR sends them back.
        ' Traced: ids 1 and 101 give RECORDCOUNT 2, NAME[2] is Zed (counting from 1) and
        ' FIELDCOUNT is 2; ids below 3 put Bob Stone second. A decimal(65,0) holding 1e40 has 41
        ' digits, and both its retrieve and its export set WARNINGERROR.
        Dim output = RunPage("lang_db", String.Join(vbCrLf, {
            "__EXECUTESQL ""01:delete from customers where id > 100""", "__EXECUTESQL ""01:insert into customers (id, name, city) values (101, 'Zed', 'Bogot~~a~~')""",
            "__LET Q = ""01:select id, name from customers where id in (1, 101) order by id""", "__RETRIEVESQL Q, ""R""",
            "__WRITE ""c="" .. R.RECORDCOUNT .. "" n2="" .. R.NAME[2] .. "" f="" .. R.FIELDCOUNT",
            "__RETRIEVESQL_SIMPLE ""select pagename from website where pagename='lang_db'"", ""S""", "__WRITE "" s="" .. S.PAGENAME[1]",
            "__DB_LIST ""01:select name from customers where id < 3 order by id"", ""L""", "__WRITE "" l="" .. L.NAME[2]",
            "__EXPORTSQL Q, """ & export & """, ""true""",
            "__DB_CONNECTION_STRING ""DSN=APPDB""", "__RETRIEVESQL_SIMPLE ""select name from customers where id=101"", ""S2""", "__WRITE "" ext="" .. S2.NAME[1]",
            "__DB_CONNECTION_STRING_CLEAR", "__RETRIEVESQL_SIMPLE ""select pagename from website where pagename='lang_db'"", ""S3""", "__WRITE "" back="" .. S3.PAGENAME[1]",
            "__RETRIEVESQL ""01:select nothing from nowhere"", ""X""", "__WRITE "" w="" .. WARNINGERROR .. "" "" .. WARNINGERRORMESSAGE",
            "__LET QB = ""01:select id, cast(1e40 as decimal(65,0)) as big from customers""", "__RETRIEVESQL QB, ""B""", "__WRITE "" wb="" .. WARNINGERROR",
            "__EXPORTSQL QB, """ & export & "2"", ""true""", "__WRITE "" we="" .. WARNINGERROR"}))
        ' The w=T comes from the query against the missing table, and the database message for it
        ' names "nowhere".
        Assert.Contains("c=2 n2=Zed f=2 s=lang_db l=Bob Stone ext=Zed back=lang_db w=T", output)
        Assert.Contains("nowhere", output)
        Assert.Contains(" wb=T we=T", output)
        Assert.Equal("Zed", Scalar("APPDB", "select name from customers where id=101"))
        ' The escaped city name written by the page must be stored with the accented letter.
        Assert.Equal("Bogotá", Scalar("APPDB", "select city from customers where id=101"))
        Dim lines = File.ReadAllLines(export)
        Assert.Equal("""id"",""name""", lines(0))
        Assert.Equal("101" & vbTab & "Zed", lines(2))
    End Sub

    <Fact>
    Public Sub TextAndNumberFunctions()
        ' Traced: __MID counts from 1, so ("abcdef", 2, 3) is "bcd", and __INSTR finds the first
        ' "l" of "hello" at 3. __EXPLODE returns the count 3 and puts "b" in E[2], and __INT(3.7)
        ' drops the fraction to give 3. __TIMER and __RND are multiplied by 0 so they give a fixed
        ' 0, and 5 converts to "101".
        Dim output = RunPage("lang_fn_text", String.Join(vbCrLf, {
            "__WRITE __LEN(""abcd"") .. ""|"" .. __MID(""abcdef"", 2, 3) .. ""|"" .. __REPLACE(""a-b-c"", ""-"", ""+"") .. ""|"" .. __INSTR(""hello"", ""l"") .. ""|""",
            "__LET N = __EXPLODE(""a;b;c"", "";"", ""E"")", "__WRITE E[2] .. ""/"" .. N .. ""|"" .. __ABS(-3) .. ""|"" .. __INT(3.7) .. ""|"" .. __SQR(16) .. ""|"" .. __TIMER()*0 .. ""|"" .. __RND()*0 .. ""|"" .. __CONVERT_TO_ANY_BASE(5, 1)"}))
        Assert.Contains("4|bcd|a+b+c|3|b/3|3|3|4|0|0|101", output)
    End Sub

    <Fact>
    Public Sub DateFunctions()
        ' 2024 is a leap year, so January 1 to March 1 is 31 + 29 = 60 days, and adding 1 day to
        ' January 31 rolls over to February 1.
        Dim output = RunPage("lang_fn_date", "__WRITE __DATEDIFF(""d"", ""2024-01-01"", ""2024-03-01"") .. ""|"" .. __FORMATDATE(__DATEADD(""d"", 1, ""2024-01-31""), ""yyyy/MM/dd"")")
        Assert.Contains("60|2024/02/01", output)
    End Sub

    <Fact>
    Public Sub NumbersInWords()
        ' The English forms start with a space, and -2.5 comes out with no sign word. In Spanish,
        ' 99.6 becomes "Noventa y Nueve", so the fraction is dropped rather than rounded up to
        ' 100, and -21 gets "Menos".
        Dim output = RunPage("lang_fn_words", "__WRITE __NUMTOSTRING(1234567) .. ""|"" .. __NUMTOSTRING(234) .. ""|"" .. __DOLLARTOSTRING(0.29) .. ""|"" .. __DOLLARTOSTRING(-2.5) .. ""|"" .. __NUMTOSTRING_SP(21) .. ""|"" .. __NUMTOSTRING_SP(-21) .. ""|"" .. __NUMTOSTRING_SP(99.6) .. ""|"" .. __DATETOSTRING(""2024-02-05"")")
        Assert.Contains(" one million two hundred thirty-four thousand five hundred sixty-seven| two hundred thirty-four| zero dollars and twenty-nine cents|", output)
        Assert.Contains(" two dollars and fifty cents|VeintiUn|Menos VeintiUn|Noventa y Nueve|February the fifth, two thousand twenty-four", output)
    End Sub

    <Fact>
    Public Sub EncodingsAndHashes()
        ' "año" becomes an HTML character entity for ñ rather than a percent escape, and "%2541"
        ' is decoded only once. The SHA-256 and SHA-512 hex strings are the standard digests of
        ' "abc". __DENC_TYPE2 and __DDEN_TYPE2 with the same two keys must round-trip back to
        ' "secret".
        Dim output = RunPage("lang_fn_enc", String.Join(vbCrLf, {
            "__WRITE __ENC_BASE64(""hi"") .. ""|"" .. __DEC_BASE64(""aGk="") .. ""|"" .. __SHA256(""abc"") .. ""|"" .. __URL_ENCODE(""año"") .. ""|"" .. __URL_DECODE(""a%20b"") .. __URL_DECODE(""%2541"") .. ""|""",
            "__LET K = __DENC_TYPE2(""secret"", ""01234567890123456789"", ""012345678901234567890"")", "__WRITE __DDEN_TYPE2(K, ""01234567890123456789"", ""012345678901234567890"") .. ""|"" .. __SHA512(""abc"")"}))
        Assert.Contains("aGk=|hi|ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad|a&#241;o|a b%41|secret|ddaf35a193617abacc417349ae20413112e6fa4e89a97ea20a9eeee64b55d39a2192992a274fc1a836ba3c23a3feebbd454d4423643ce80e2a9ac94fa54ca49f", output)
    End Sub

    <Fact>
    Public Sub FunctionCallsAfterAnOperator()
        ' Each function call here comes right after an operator ("..", "-" or "+"). E = T0 minus a
        ' later __TIMER() must lie between -1 and 0, and R = 1 + __RND() must differ from 1, which
        ' would not hold if the call after "+" were not evaluated.
        Dim output = RunPage("lang_fn_after", String.Join(vbCrLf, {
            "__LET PX = ""p:""", "__LET V = 1234.5", "__LET T0 = __TIMER()", "__LET E = T0 - __TIMER()", "__LET R = 1 + __RND()",
            "__WRITE PX .. __SHA256(""abc"") .. ""|""", "__WRITE PX .. __ENC_BASE64(""hi"") .. ""|""", "__WRITE PX .. __DATE() .. ""|""",
            "__WRITE __FORMAT(V, ""#,##0.00"") .. ""!|""", "__WRITE ""e="" .. E .. ""|r="" .. R .. ""|"""}))
        ' The page's __DATE() must match today's date in the short-date format, and "#,##0.00"
        ' turns 1234.5 into "1,234.50".
        Assert.Contains("p:ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad|p:aGk=|p:" & Format(Date.Today, "short date") & "|1,234.50!|", output)
        Dim e = Val(Text.RegularExpressions.Regex.Match(output, "e=([^|]*)\|").Groups(1).Value), r = Val(Text.RegularExpressions.Regex.Match(output, "r=([^|]*)\|").Groups(1).Value)
        Assert.InRange(e, -1, 0)
        Assert.InRange(r, 1, 2)
        Assert.NotEqual(1, r)
    End Sub

    <Fact>
    Public Sub ChecksResultSearchAndShell()
        Dim output = RunPage("lang_fn_chk", String.Join(vbCrLf, {"marker",
            "__WRITE __ISBADEMAILFORMAT(""x@y.com"") .. ""|"" .. __ISBADEMAILFORMAT(""bad"") .. ""|"" .. __CHECK_INVALID_HTML(""<script>"") .. ""|"" .. __CLEANVALUE(""<b>ok"") .. __CLEANVALUE(""< script >"") .. __CLEANVALUE(""<SCRIPT>x"") .. ""|"" .. __CLEANQUERY(""a--b/*c*/"") .. __CLEANQUERY(""-/**/-d"") .. ""|""",
            "__WRITE __INSTRRESULT(""marker"") .. ""|""", "__WRITE __SHELL(""echo"", ""hi there"")", "__WRITE ""{"" .. __HTMLRESULT() .. ""}"""}))
        Assert.Contains("F|T|-1|<b>ok|abcd|1|", output)
        Assert.Contains("hi there", output)
        Assert.Contains("{marker" & vbCrLf, output)
    End Sub

    <Fact>
    Public Sub UploadedFileIsSavedByteForByte()
        Dim target = Path.Combine(SiteFolder, "uploaded.bin")
        File.Delete(target)
        ' The page saves the uploaded DOC field with __SAVEBINARY and gets "all.bin" split into
        ' DOC_FILENAME and DOC_FILEEXTENSION, while the plain field "note" arrives as NOTE.
        PutPage("lang_upload", "__SAVEBINARY DOC, """ & target & """" & vbCrLf & "__WRITE ""note="" .. NOTE .. "" name="" .. DOC_FILENAME .. ""."" .. DOC_FILEEXTENSION")
        ' All 256 byte values are sent, so any text decoding or line-end change in the upload path
        ' would alter the saved file.
        Dim data = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()
        ' Code page 28591 (ISO-8859-1) maps each byte 0 to 255 to one character and back, so the
        ' multipart headers and boundaries go out as plain bytes beside the raw data.
        Dim latin = Text.Encoding.GetEncoding(28591)
        Dim body As New List(Of Byte)
        body.AddRange(latin.GetBytes("--XyZ" & vbCrLf & "Content-Disposition: form-data; name=""note""" & vbCrLf & vbCrLf & "hello" & vbCrLf &
                                     "--XyZ" & vbCrLf & "Content-Disposition: form-data; name=""doc""; filename=""all.bin""" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf))
        body.AddRange(data)
        ' The CRLF before the closing boundary belongs to the boundary, so the saved bytes must
        ' stop at the end of the data.
        body.AddRange(latin.GetBytes(vbCrLf & "--XyZ--" & vbCrLf))
        Dim output = RequestBytes("lang_upload", body.ToArray(), contentType:="multipart/form-data; boundary=XyZ")
        Assert.Contains("note=hello name=all.bin", output)
        Assert.Equal(data, File.ReadAllBytes(target))
    End Sub
End Class
