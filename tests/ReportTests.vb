' Reports over ODBC on the application database (connection 01), run as the browser runs them.
Public Class ReportTests
    Private Const Page As String = "custreport_t"

    ''' <summary>
    ''' fromTable and lookup let a test swap in a missing table or lookup query, and extra goes
    ''' right after __REPORT_INIT. The query splices CMP_CITY in with .., and locate(...)&lt;&gt;0
    ''' keeps rows whose city contains the typed text. The filter-form test expects this row spec to
    ''' give City a text box, Category a select of the bracketed choices, Branch a select filled by
    ''' lookup, Notes a textarea, Active a checkbox and Since a date picker.
    ''' </summary>
    Private Shared Function Code(Optional fromTable As String = "customers", Optional extra As String = "", Optional lookup As String = "select name from cities order by name") As String
        Return String.Join(vbCrLf, {"<html><body>", "__PRINTSTART", "__REPORT_INIT", extra, "__REPORT_TITLE ""Customer report""", "__REPORT_COMMANDS ""Report""",
            "__LET Q = ""01:select id, name, city, category, id as Xbuilder_Hyperlink from " & fromTable & " where locate(`"" .. CMP_CITY .. ""`, city)<>0 order by name""",
            "__REPORT_QUERY Q", "__REPORT_ROW ""=:City:>city||-:Category:[Gold][Silver][Bronze][Owner's pick]>category||=:Branch:" & lookup & ">branch||+:Notes:>notes||.:Active:>active||D:Since:>since""",
            "__REPORT_DISPLAYLISTMAXRESULTS ""10""", "__LET __Report_TargetURL = ""customers_t""", "__SHOWREPORT", "__PRINTEND", "__SHOWPRINTBUTTON",
            "__WRITE ""err="" .. REPORTSHOW_ERROR", "</body></html>"})
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from these three customers,
    ''' two in Lima, and the default page.
    ''' </summary>
    Public Sub New()
        Sql("APPDB", "delete from customers")
        Sql("APPDB", "insert into customers (id, name, city, category) values (1, 'Ann Lee', 'Lima', 'Gold'), (2, 'Bob Stone', 'Quito', 'Silver'), (3, 'Carla Ruiz', 'Lima', 'Bronze')")
        PutPage(Page, Code())
    End Sub

    Private Shared Function Run(city As String) As String
        ' Sends SetiCom=9 and the city filter, one per line, each ending in CRLF.
        Return Request(Page, "SetiCom=9" & vbCrLf & "Cmp_city=" & city & vbCrLf)
    End Function

    <Fact>
    Public Sub FilterFormHasTitleButtonAndOneControlPerField()
        Dim html = Request(Page)
        Assert.Contains("<b>Customer report</b>", html)
        Assert.Contains("doSubmitSetiReportShow(Seti_", html)
        Assert.Contains("<input type='text' autocomplete='off' name='Cmp_city'", html)
        Assert.Matches("id='Cmp_category'[\s\S]*<option>Bronze</option>[\s\S]*<option>Gold</option>[\s\S]*<option>Owner&#39;s pick</option>", html)
        Assert.Matches("id='Cmp_branch'[\s\S]*<option>Bogota</option>", html)
        Assert.Contains("<textarea rows='10' name='Cmp_notes'", html)
        Assert.Contains("type='checkbox' name='CheckBox_Active_", html)
        Assert.Contains("$('#Cmp_since').kendoDatePicker(", html)
    End Sub

    <Fact>
    Public Sub RunShowsMatchingRowsAndCapsTheList()
        Dim html = Run("Lima")
        Assert.Contains("<th>id</th>" & vbCrLf & "<th>name</th>" & vbCrLf & "<th>city</th>" & vbCrLf & "<th>category</th>", html)
        Assert.Contains("Ann Lee", html)
        Assert.Contains("Carla Ruiz", html)
        Assert.DoesNotContain("Bob Stone", html)
        ' Twelve more Lima rows make 2 + 12 = 14 matches, so the cap of 10 set by
        ' __REPORT_DISPLAYLISTMAXRESULTS applies.
        For i = 10 To 21
            Sql("APPDB", "insert into customers (id, name, city) values (?, ?, 'Lima')", i, "Pat " & i)
        Next
        Assert.Contains("Displaying 10 rows from 14 found.", Run("Lima"))
    End Sub

    <Fact>
    Public Sub ResultsOnlyShowsTableWithoutFormOrNoData()
        PutPage(Page, Code(extra:="__LET __Report_OnlyResults = ""T"""))
        ' Here the parameters travel in the address. Only one seed customer lives in Quito, and
        ' Nowhere matches no row.
        Dim html = Request(Page & "&SetiCom=9&Cmp_city=Quito")
        Assert.Contains("Bob Stone", html)
        Assert.DoesNotContain("name='Cmp_city'", html)
        Assert.Contains("No Data To Display", Request(Page & "&SetiCom=9&Cmp_city=Nowhere"))
    End Sub

    <Fact>
    Public Sub RowLinkOpensTargetScreenOnTheRecord()
        PutPage("customers_t", ScreenTests.Code())
        ' Captures the query string of the row link for id 3. The Xbuilder_Hyperlink column is the
        ' id, and __Report_TargetURL points at the screen page stored just above.
        Dim link = Text.RegularExpressions.Regex.Match(Run("Lima"), "<tr[^>]*onclick=""location.href='/customers_t\?([^']*CSeti_TexttoSearch=3[^']*)'").Groups(1).Value
        Assert.Contains("SetiCom=1b", link)
        Assert.Contains("name='Cmp_name' value='Carla Ruiz'", Request("customers_t&" & link))
    End Sub

    <Fact>
    Public Sub FailingQueryShowsItsErrorAndErrorFormShowsReportTitle()
        PutPage(Page, Code(fromTable:="no_such_table"))
        Dim html = Request(Page)
        ' The err= line comes from REPORTSHOW_ERROR, which the page writes after the print button.
        Assert.Contains("err=ERROR", html)
        Assert.Contains("no_such_table' doesn't exist", html)
        Assert.DoesNotContain("Query O.K.", html)
        PutPage(Page, Code(lookup:="select name from no_such_lookup"))
        html = Request(Page)
        ' The error form is taken as the last form on the page. With none, LastIndexOf gives -1
        ' and Substring throws.
        Dim errorForm = html.Substring(html.LastIndexOf("<form "))
        Assert.Contains("<b>Customer report</b>", errorForm)
        Assert.Contains("Query to Retrieve:", errorForm)
    End Sub

    <Fact>
    Public Sub PrintWrapsTheReport()
        Dim html = Request(Page)
        Assert.Contains("<script src=""/libs/jquery.PrintArea.js""></script>", html)
        Dim area = html.IndexOf("<div class=""printableArea"">")
        ' area > 0 also rules out -1, so the printable div must exist and open before the title.
        Assert.True(area > 0 AndAlso area < html.IndexOf("<b>Customer report</b>"))
        Assert.Contains("</div>" & vbCrLf & "<button id=""printButton"">Print Report</button>", html)
        Assert.Contains("$(""div.printableArea"").printArea( options );", html)
    End Sub
End Class
