Imports ConsoleApplication2

' The encrypted commands of the page builder: the test plays the builder client, encrypting the
' command and its arguments with the engine's own Encrypt and the example site's keys.
Public Class PageStoreCommandTests
    ''' <summary>
    ''' Sets Module1's Enc_Key and ivHex from the site's settings.ini and then encrypts with
    ''' Module1.Encrypt. The file is read again on every call, and the patterns take word characters
    ''' only.
    ''' </summary>
    Private Shared Function E(plain As String) As String
        Dim settings As String = File.ReadAllText(Path.Combine(SiteFolder, "settings.ini"))
        Module1.Enc_Key = Text.RegularExpressions.Regex.Match(settings, "key=""Enc_Key"" value=""(\w+)""").Groups(1).Value
        Module1.ivHex = Text.RegularExpressions.Regex.Match(settings, "key=""ivHex"" value=""(\w+)""").Groups(1).Value
        Return Module1.Encrypt(plain)
    End Function

    <Fact>
    Public Sub HomeAnswersRecordStructureAndClearsTmp()
        PutPage("home_t", "x")
        ' A stale file placed in tmp must be gone after HOME runs.
        Directory.CreateDirectory(Path.Combine(SiteFolder, "tmp"))
        File.WriteAllText(Path.Combine(SiteFolder, "tmp", "old.tmp"), "x")
        ' The command and the SQL are encrypted, but the Q_R_VAR name P goes plain and prefixes
        ' the record structure in the answer.
        Dim output = Request(E("HOME") & "&Q_R=" & E("select pagename from website where pagename='home_t'") & "&Q_R_VAR=P")
        Assert.Contains("P_DB_REC = {", output)
        Assert.Contains("P_DB_REC.PAGENAME[1]=""home_t""", output)
        Assert.False(File.Exists(Path.Combine(SiteFolder, "tmp", "old.tmp")))
    End Sub

    <Fact>
    Public Sub HomeExecutesAndRetrievesSimple()
        Sql("WEBSITEDB", "delete from website where pagename='home_qe'")
        ' Q_E runs the insert, and Q_RS then reads the row back through the simple retrieve.
        Request(E("HOME") & "&Q_E=" & E("insert into website (PageName, Code, Authorized_IPs, Hash) values ('home_qe', 'made', '*', '')") & "&Q_R_VAR=P")
        Assert.Equal("made", Scalar("WEBSITEDB", "select code from website where pagename='home_qe'"))
        Dim output = Request(E("HOME") & "&Q_RS=" & E("select code from website where pagename='home_qe'") & "&Q_R_VAR=P")
        Assert.Contains("made", output)
    End Sub

    <Fact>
    Public Sub HomeWithBadSqlAnswersWarningError()
        ' Bad SQL is answered with a warning flag under the P prefix, together with the database's
        ' message, which names the table.
        Dim output = Request(E("HOME") & "&Q_R=" & E("select nothing from no_such_table") & "&Q_R_VAR=P")
        Assert.Contains("P_DB_WARNINGERROR=true", output)
        Assert.Contains("no_such_table", output)
    End Sub

    <Fact>
    Public Sub CreatePageSavesTheCodeFile()
        Dim target = Path.Combine(SiteFolder, "created_t.txt")
        File.Delete(target)
        ' FileName is encrypted while FileCode travels plain. The code is saved under the name
        ' plus ".txt", and Len(FileCode)=6 counts "abc123".
        Dim output = Request(E("CREATEPAGE") & "&FileName=" & E("created_t") & "&FileCode=abc123")
        Assert.Contains("OK_CREATEPAGE 2=[", output)
        Assert.Contains("Len(FileCode)=6", output)
        Assert.Equal("abc123", File.ReadAllText(target))
    End Sub

    <Fact>
    Public Sub CreatePageConcatenateStoresEncryptedPageThatRuns()
        Directory.CreateDirectory(Path.Combine(SiteFolder, "tmp"))
        ' The upload sits in tmp as up1.tmp and is named by Tmp_FileName without the extension.
        ' Its lines are split by a lone CR, and the apostrophe must come through storage intact.
        File.WriteAllText(Path.Combine(SiteFolder, "tmp", "up1.tmp"), "<b>Uploaded @@WHO@@</b>" & vbCr & "__WRITE ""it's ""..""done""")
        Dim output = Request(E("CREATEPAGE_CONCATENATE") & "&Tmp_FileName=up1&FileName=" & E("Uploaded_T") & "&pageHash=h1&AuthorizedIP=" & E("*"))
        Assert.Contains("OK_CREATEPAGE_CONCATENATE=[", output)
        ' The stored code begins with the fixed prefix checked here, not with the page text.
        Assert.StartsWith("~~~~~~~~~~|~~~~~~~~~~", CStr(Scalar("WEBSITEDB", "select code from website where pagename='Uploaded_T'")))
        Dim page = Request("Uploaded_T&who=me")
        Assert.Contains("<b>Uploaded me</b>", page)
        Assert.Contains("it's done", page)
        ' Sent again, the page is updated in place.
        File.WriteAllText(Path.Combine(SiteFolder, "tmp", "up1.tmp"), "second version")
        ' Sending the same page name with hash h2 updates the one row: exactly one row carries h2,
        ' and the new text is what runs.
        Request(E("CREATEPAGE_CONCATENATE") & "&Tmp_FileName=up1&FileName=" & E("Uploaded_T") & "&pageHash=h2&AuthorizedIP=" & E("*"))
        Assert.Contains("second version", Request("Uploaded_T"))
        Assert.Equal(1, CInt(Scalar("WEBSITEDB", "select count(*) from website where pagename='Uploaded_T' and hash='h2'")))
    End Sub

    <Fact>
    Public Sub CreatePageConcatenateWithoutTmpFileAnswersError()
        ' With no tmp file, the answer is the error text checked below.
        Dim output = Request(E("CREATEPAGE_CONCATENATE") & "&Tmp_FileName=missing&FileName=" & E("Never_T") & "&pageHash=h&AuthorizedIP=" & E("*"))
        Assert.Contains("XX_CREATEPAGE_CONCATENATE:Dencryption Error !", output)
    End Sub

    <Fact>
    Public Sub CreateFileSavesUnderFlattenedName()
        Dim target = Path.Combine(SiteFolder, "images_logo.txt.txt")
        File.Delete(target)
        ' The slash in "images/logo.txt" becomes "_" and ".txt" is appended, giving
        ' images_logo.txt.txt.
        Dim output = Request(E("CREATEFILE") & "&FileName=" & E("images/logo.txt") & "&FileCode=filedata")
        Assert.Contains("OK_CREATEFILE 2=[", output)
        Assert.Equal("filedata", File.ReadAllText(target))
    End Sub

    <Fact>
    Public Sub CreateFileConcatenateCopiesIntoFoldersAndRecordsImage()
        Directory.CreateDirectory(Path.Combine(SiteFolder, "tmp"))
        Dim bytes As Byte() = {137, 80, 78, 71, 0, 255, 10, 13}
        File.WriteAllBytes(Path.Combine(SiteFolder, "tmp", "up2.tmp"), bytes)
        Sql("WEBSITEDB", "delete from images where imagename='pics_sub_logo.png'")
        ' Unlike CREATEFILE, this command keeps the folders on disk, creating pics/sub, while the
        ' images row takes the flattened name and the given hash.
        Dim output = Request(E("CREATEFILE_CONCATENATE") & "&Tmp_FileName=up2&FileName=" & E("pics/sub/logo.png") & "&pageHash=ph")
        Assert.Contains("OK_CREATEFILE_CONCATENATE=[", output)
        Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(SiteFolder, "pics", "sub", "logo.png")))
        Assert.Equal("ph", Scalar("WEBSITEDB", "select hash from images where imagename='pics_sub_logo.png'"))
    End Sub

    <Fact>
    Public Sub DeleteFilesRemovesListedImagesOnly()
        Dim paths As New List(Of String)
        Dim ids As New List(Of Integer)
        ' Each insert's id is read as max(id) right after the insert, which holds only while no
        ' other row is added in between.
        For i = 1 To 3
            Dim f = Path.Combine(SiteFolder, "del_" & i & ".bin")
            File.WriteAllText(f, "x")
            Sql("WEBSITEDB", "insert into images (ImageName, Hash, FullPathImage) values (?, '', ?)", "del_" & i, SiteRoot & "\demo\del_" & i & ".bin")
            ids.Add(CInt(Scalar("WEBSITEDB", "select max(id) from images")))
            paths.Add(f)
        Next
        ' Only the first and third ids are listed, so the second file must stay.
        Request(E("DELETEFILES") & "&FileList=" & E(ids(0) & "," & ids(2)))
        Assert.False(File.Exists(paths(0)))
        Assert.True(File.Exists(paths(1)))
        Assert.False(File.Exists(paths(2)))
    End Sub
End Class
