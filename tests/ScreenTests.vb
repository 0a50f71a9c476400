' Screens over ODBC: a page with a screen over customers in the application database (connection
' 01), driven as the browser drives it (GET links, text/plain POSTs).
Public Class ScreenTests
    Private Const Page As String = "customers_t"
    ''' <summary>
    ''' The lookup test expects City to draw its choices from cities as a drop-down list, Category
    ''' to be a fixed select, and Branch a select filled by its query. Referrer should be a combo
    ''' box and Partner an autocomplete over customer names, while Birth date and Notes use the D
    ''' and + prefixes seen in the report.
    ''' </summary>
    Private Const Row As String = "__SCREEN_ROW ""id||=:Name:>name||-:City:cities->city||-:Category:[Gold][Silver][Bronze][Owner's pick]>category||-:Branch:select name from cities order by name>branch""" & vbCrLf &
                                  "__SCREEN_ROW ""=:Referrer:select name from customers order by name>referrer||^:Partner:select name from customers order by name>partner||D:Birth date:>birthdate||+:Notes:>notes"""

    ''' <summary>
    ''' Friend, so the report tests can reuse this page as their link target. After __SHOWSCREEN the
    ''' page script itself answers SetiCom 6 by writing "processing" and the id. New records default
    ''' their category to Bronze.
    ''' </summary>
    Friend Shared Function Code(Optional table As String = "customers") As String
        Return String.Join(vbCrLf, {"<html><body>", "__LET _PERMISOS = ""CRUD""", "__SCREEN_INIT", "__SCREEN_TITLE ""Customers""",
            "__SCREEN_COMMANDS ""Find,FindSp,New,Delete,Update,Process""", "__SCREEN_TABLENAME_KEY ""01:" & table & ",id""",
            "__SCREEN_SEARCH ""name,city,id""", Row, "__SCREEN_NEWDEFAULTS ""category=N'Bronze'""", "__SCREEN_DISPLAYLISTMAXRESULTS ""10""",
            "__SHOWSCREEN", "__IF SETICOM == ""6"" __THEN", "__WRITE ""processing "" .. CMP_ID", "__END_IF", "</body></html>"})
    End Function

    ''' <summary>
    ''' Each test gets ids 1 to 3, two of them in Lima. The update test checks id 2's birth date of
    ''' 1985-11-23.
    ''' </summary>
    Public Sub New()
        Sql("APPDB", "delete from customers")
        Sql("APPDB", "insert into customers (id, name, city, category, branch, birthdate, notes) values " &
            "(1, 'Ann Lee', 'Lima', 'Gold', 'Quito', '1990-05-01', 'First'), (2, 'Bob Stone', 'Quito', 'Silver', 'Lima', '1985-11-23', ''), (3, 'Carla Ruiz', 'Lima', 'Bronze', 'Lima', '1979-02-14', '')")
        PutPage(Page, Code())
    End Sub

    Private Shared Function Post(ParamArray lines() As String) As String
        ' Each field goes on its own line, and the trailing CRLF ends the last field like the
        ' others.
        Return Request(Page, String.Join(vbCrLf, lines) & vbCrLf)
    End Function

    Private Shared Function Field(html As String, name As String) As String
        ' Values are single-quoted in the HTML. The escaping test shows a stored quote comes out
        ' as &#39;, so [^']* captures the whole value.
        Dim m = Text.RegularExpressions.Regex.Match(html, "name='Cmp_" & name & "' value='([^']*)'")
        ' Returns Nothing, not "", when the input is absent, so Assert.Equal("", ...) passes only
        ' when the form shows an empty field.
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function

    <Fact>
    Public Sub OpenShowsFormWithTitleSearchAndButtons()
        Dim html = Request(Page)
        Assert.Contains("<b>Customers</b>", html)
        Assert.Contains("<select size='1' name='CSeti_CmptoSearch'", html)
        Assert.Contains("<option>city</option>", html)
        Assert.Contains("doSubmitSetiScreenShow(""Seti_", html)
        Assert.Contains("/button_find.png", html)
        Assert.Contains("/button_new.png", html)
    End Sub

    <Fact>
    Public Sub FindOpensOneListsSeveralOrShowsEmptyForm()
        ' A search with exactly one match opens that record's form directly.
        Assert.Equal("Ann Lee", Field(Post("SetiCom=1", "CSeti_CmptoSearch=name", "CSeti_TexttoSearch=Ann Lee"), "name"))
        Dim several = Post("SetiCom=1", "CSeti_CmptoSearch=city", "CSeti_TexttoSearch=Lima")
        ' Two matches give a list of SetiCom=1b row links, one per id. Id 2 lives in Quito and is
        ' left out.
        Assert.Contains("CSeti_TexttoSearch=1&SetiCom=1b", several)
        Assert.Contains("CSeti_TexttoSearch=3&SetiCom=1b", several)
        Assert.DoesNotContain("CSeti_TexttoSearch=2&SetiCom=1b", several)
        Dim none = Post("SetiCom=1", "CSeti_CmptoSearch=name", "CSeti_TexttoSearch=Nobody")
        Assert.Equal("", Field(none, "name"))
    End Sub

    <Fact>
    Public Sub FindSpListsMatchesAndPages()
        ' Twelve names start with Pat and no seed name does, so the search finds 12. Page one
        ' shows rows 1 to 10 with a link carrying Cp=2, and page two shows rows 11 to 12.
        For i = 10 To 21
            Sql("APPDB", "insert into customers (id, name, city) values (?, ?, 'Lima')", i, "Pat " & i)
        Next
        Dim first = Post("SetiCom=2", "CSeti_CmptoSearch=name", "CSeti_TexttoSearch=Pat")
        Assert.Contains("Displaying (1 - 10) rows from 12 found.", first)
        Assert.Contains("&CSeti_CmptoSearch=name&CSeti_TexttoSearch=Pat&SetiCom=2&Cp=2'", first)
        Assert.DoesNotContain("Ann Lee", first)
        Dim second = Request(Page & "&CSeti_CmptoSearch=name&CSeti_TexttoSearch=Pat&SetiCom=2&Cp=2")
        Assert.Contains("Displaying (11 - 12) rows from 12 found.", second)
        ' Id 10 must be on page two and id 21 must not, so the listing puts Pat 21 ahead of Pat
        ' 10.
        Assert.Contains("CSeti_TexttoSearch=10&SetiCom=1b", second)
        Assert.DoesNotContain("CSeti_TexttoSearch=21&SetiCom=1b", second)
    End Sub

    <Fact>
    Public Sub RowLinkOpensTheRecord()
        ' This is the same address a row link carries: SetiCom=1b with the id as search text opens
        ' id 3.
        Dim html = Request(Page & "&id=&CSeti_CmptoSearch=id&CSeti_TexttoSearch=3&SetiCom=1b")
        Assert.Equal("Carla Ruiz", Field(html, "name"))
    End Sub

    <Fact>
    Public Sub NewThenSaveInsertsOneRow()
        Dim form = Post("SetiCom=3")
        ' The new form carries a negative temporary id and NewRecord=T. The count below shows that
        ' opening it writes no row.
        Dim temp = Text.RegularExpressions.Regex.Match(form, "name='Cmp_Id' value='(-\d+)'").Groups(1).Value
        Assert.Contains("name='NewRecord' value='T'", form)
        Assert.Equal(0, CInt(Scalar("APPDB", "select count(*) from customers where id < 0")))
        ' Save sends the temporary id under both Cmp_Id and Cmp_id. Afterwards 3 + 1 = 4 rows
        ' exist, and the new one has a positive id.
        Post("SetiCom=5", "NewRecord=T", "Cmp_Id=" & temp, "Cmp_id=" & temp, "Cmp_name=Nina New", "Cmp_city=Bogota", "Cmp_category=Gold",
             "Cmp_branch=Quito", "Cmp_referrer=Ann Lee", "Cmp_partner=", "Cmp_birthdate=2001-02-03", "Cmp_notes=new one")
        Assert.Equal(4, CInt(Scalar("APPDB", "select count(*) from customers")))
        Assert.Equal("Bogota", Scalar("APPDB", "select city from customers where name='Nina New' and id > 0"))
    End Sub

    <Fact>
    Public Sub UpdateSavesChangesAndKeepsUntouchedDate()
        ' The birth date is posted back exactly as the form showed it, so the last check passes
        ' only if that format reads back as 1985-11-23. The name and notes check that accented
        ' letters and backslashes are stored unchanged.
        Dim shown = Field(Post("SetiCom=1", "CSeti_CmptoSearch=id", "CSeti_TexttoSearch=2"), "birthdate")
        Dim html = Post("SetiCom=5", "Cmp_id=2", "Cmp_name=José Ñúñez", "Cmp_city=Quito", "Cmp_category=Gold", "Cmp_branch=Lima", "Cmp_referrer=",
                        "Cmp_partner=", "Cmp_birthdate=" & shown, "Cmp_notes=changed C:\new\")
        Assert.Contains(">Record Updated Successfully !", html)
        Assert.Equal("José Ñúñez", Scalar("APPDB", "select name from customers where id=2"))
        Assert.Equal("Gold", Scalar("APPDB", "select category from customers where id=2"))
        Assert.Equal("changed C:\new\", Scalar("APPDB", "select notes from customers where id=2"))
        Assert.Equal(New Date(1985, 11, 23), CDate(Scalar("APPDB", "select birthdate from customers where id=2")))
    End Sub

    <Fact>
    Public Sub EmptyDateSavesAndOpensEmpty()
        Sql("APPDB", "update customers set birthdate=null where id=2")
        ' Going round twice checks that a null date shows as empty, saves as empty, and still
        ' shows empty after the first save.
        For Each name In {"Bob Empty", "Bob Again"}
            Dim shown = Field(Post("SetiCom=1", "CSeti_CmptoSearch=id", "CSeti_TexttoSearch=2"), "birthdate")
            Assert.Equal("", shown)
            Assert.Contains(">Record Updated Successfully !", Post("SetiCom=5", "Cmp_id=2", "Cmp_name=" & name, "Cmp_city=Quito", "Cmp_category=Gold", "Cmp_branch=Lima",
                                                                   "Cmp_referrer=", "Cmp_partner=", "Cmp_birthdate=" & shown, "Cmp_notes="))
            Assert.Equal(name, Scalar("APPDB", "select name from customers where id=2"))
        Next
        Dim temp = Text.RegularExpressions.Regex.Match(Post("SetiCom=3"), "name='Cmp_Id' value='(-\d+)'").Groups(1).Value
        ' A new record saved with an empty date must also reopen with an empty date field.
        Post("SetiCom=5", "NewRecord=T", "Cmp_Id=" & temp, "Cmp_id=" & temp, "Cmp_name=Dateless", "Cmp_city=Lima", "Cmp_category=Gold",
             "Cmp_branch=Lima", "Cmp_referrer=", "Cmp_partner=", "Cmp_birthdate=", "Cmp_notes=")
        Dim id = Scalar("APPDB", "select id from customers where name='Dateless' and id > 0")
        Assert.Equal("", Field(Post("SetiCom=1", "CSeti_CmptoSearch=id", "CSeti_TexttoSearch=" & id), "birthdate"))
    End Sub

    <Fact>
    Public Sub StoredValuesAndTheFindQueryShowAsText()
        ' '' is SQL for one quote, so the stored name holds both markup and an apostrophe.
        Sql("APPDB", "update customers set name='Ann <b>O''Lee</b>' where id=1")
        ' Sets a find query before the screen is shown. Both it and the stored name must come back
        ' HTML-encoded inside value attributes.
        PutPage(Page, Code().Replace("__SHOWSCREEN", "__LET CSeti_FindQuery = ""select * from customers where category='Gold'""" & vbCrLf & "__SHOWSCREEN"))
        Dim html = Post("SetiCom=1", "CSeti_CmptoSearch=id", "CSeti_TexttoSearch=1")
        Assert.Contains("name='Cmp_name' value='Ann &lt;b&gt;O&#39;Lee&lt;/b&gt;'", html)
        Assert.Contains("name='Cmp_Hidden_Find_Query' value='select * from customers where category=&#39;Gold&#39;'", html)
    End Sub

    <Fact>
    Public Sub DeleteAsksThenRemovesTheRow()
        Dim ask = Post("SetiCom=4", "Cmp_id=3")
        ' SetiCom=4 only asks. Its YES link carries SetiCom=4b, and the row is gone only after
        ' that link is followed.
        Dim yes = Text.RegularExpressions.Regex.Match(ask, "<a href='/" & Page & "\?([^']*SetiCom=4b)'>YES").Groups(1).Value
        Assert.NotEqual("", yes)
        Assert.Equal(1, CInt(Scalar("APPDB", "select count(*) from customers where id=3")))
        Request(Page & "&" & yes)
        Assert.Equal(0, CInt(Scalar("APPDB", "select count(*) from customers where id=3")))
    End Sub

    <Fact>
    Public Sub LookupsListTheirChoicesWithCurrentValueSelected()
        Dim html = Post("SetiCom=1", "CSeti_CmptoSearch=id", "CSeti_TexttoSearch=1")
        Assert.Matches("id='Cmp_city'[\s\S]*<option selected>Lima</option>[\s\S]*kendoDropDownList", html)
        Assert.Matches("id='Cmp_category'[\s\S]*<option>Bronze</option>[\s\S]*<option selected>Gold</option>[\s\S]*<option>Owner&#39;s pick</option>", html)
        Assert.Matches("id='Cmp_branch'[\s\S]*<option selected>Quito</option>", html)
        Assert.Matches("id='Cmp_referrer'[\s\S]*<option>Carla Ruiz</option>[\s\S]*kendoComboBox", html)
        ' The three names appear as a quoted, comma-separated list in name order.
        Assert.Contains("""Ann Lee"",""Bob Stone"",""Carla Ruiz""", html)
        Assert.Contains("$('#Cmp_partner').kendoAutoComplete(", html)
    End Sub

    <Fact>
    Public Sub ProcessLeavesThePageScriptToAct()
        Dim html = Post("SetiCom=6", "Cmp_id=1")
        Assert.Contains("processing 1", html)
        ' The answer holds the script's line but none of the search controls.
        Assert.DoesNotContain("CSeti_CmptoSearch", html)
    End Sub

    <Fact>
    Public Sub SqlErrorShowsErrorForm()
        PutPage(Page, Code("no_such_table"))
        Dim html = Request(Page)
        ' Unlike the report's error, the database message here is HTML-encoded. The backreference
        ' requires the form's name and id to share one Seti_ suffix.
        Assert.Contains("Query to Retrieve:Select * from no_such_table", html)
        Assert.Contains("no_such_table&#39; doesn&#39;t exist", html)
        Assert.Matches("<form name=Seti_(\w+) id='Seti_\1'", html)
    End Sub
End Class
