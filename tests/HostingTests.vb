' The build and hosting jobs: the exe answers one CGI request; pages come from the page store.
Public Class HostingTests
    <Fact>
    Public Sub VersionBannerAnswersWithItsOwnStatusLine()
        ' "x/-" asks for the version banner, and the expected text puts the engine's own status
        ' line and Content-Type header ahead of the banner.
        Dim output = Request("x/-")
        Assert.StartsWith("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "Web Engine - Server Edition<br>Version 2.1.7", output)
    End Sub

    <Fact>
    Public Sub MissingSettingsIniIsReported()
        ' pathTranslated names a folder that has no settings.ini, and the report shows that folder
        ' joined to "\settings.ini".
        Dim output = RequestBytes("x/-", Nothing, pathTranslated:="/tmp\no-such-site")
        Assert.Contains("The settings.ini has not been found at [/tmp\no-such-site\settings.ini]", output)
    End Sub

    <Fact>
    Public Sub StoredPageRunsWithQueryVariables()
        PutPage("hello_t", "<p>Hello @@NAME@@!</p>" & vbCrLf & "__LET X = ""from code""" & vbCrLf & "__WRITE X")
        ' The query key is the lower-case "name", yet it fills the upper-case @@NAME@@
        ' placeholder, and the __LET and __WRITE lines run in the same page.
        Dim output = Request("hello_t&name=Ann")
        Assert.Contains("<p>Hello Ann!</p>", output)
        Assert.Contains("from code", output)
    End Sub

    <Fact>
    Public Sub AuthorizedIPsAllowMatchingAddressesOnly()
        PutPage("ip_ok", "inside", "127.0.0.*")
        PutPage("ip_no", "inside", "10.1.2.3")
        Assert.Contains("inside", Request("ip_ok"))
        Dim refused = Request("ip_no")
        Assert.Contains("Unauthorized Access to this page.", refused)
        Assert.DoesNotContain("inside", refused)
    End Sub

    <Fact>
    Public Sub MissingPageRunsErrorPageOrSaysItDoesNotExist()
        ' Pages are matched by upper(pagename), so deleting 'ERROR' first forces the fixed
        ' message; the Finally deletes it again so later requests for a missing page still get
        ' that message.
        Sql("WEBSITEDB", "delete from website where upper(pagename)='ERROR'")
        Assert.Contains("The Page doesn't exist or the Request has not been properly encrypted !", Request("no_such_page"))
        PutPage("Error", "Our error page")
        Try
            Assert.Contains("Our error page", Request("no_such_page"))
        Finally
            Sql("WEBSITEDB", "delete from website where upper(pagename)='ERROR'")
        End Try
    End Sub

    <Fact>
    Public Sub ScFlagShowsSourceInsteadOfRunning()
        ' The "SC" after the comma in the address field makes the engine send the page source, so
        ' the command text itself shows up.
        PutPage("src_page", "__WRITE ""ran""" & vbCrLf & "plain html", "*,SC")
        Dim output = Request("src_page")
        Assert.Contains("__WRITE", output)
    End Sub

    <Fact>
    Public Sub RunCommandRunsAnotherStoredPage()
        PutPage("other_t", "from the other page")
        Dim output = RunPage("caller_t", "before" & vbCrLf & "__RUN ""other_t""" & vbCrLf & "after")
        Assert.Contains("from the other page", output)
    End Sub

    <Fact>
    Public Sub PageReadsValuesPostedToItself()
        ' The form posts as text/plain, so the body holds one name=value per CRLF line, and its
        ' lower-case keys fill the upper-case placeholders.
        Dim output = RunPage("form_t", "<form method='post' enctype='text/plain' action='/form_t'>" & vbCrLf & "Got @@FIRST@@ and @@SECOND@@", body:="first=one" & vbCrLf & "second=two" & vbCrLf)
        Assert.Contains("Got one and two", output)
    End Sub
End Class
