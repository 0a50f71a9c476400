' The PDF commands, through the PDFlib stand-in: the file is read back with poppler's tools.
Public Class PdfTests
    ''' <summary>
    ''' Runs an external program with its standard output redirected and returns all it printed. The
    ''' output is read to its end before WaitForExit, so a program that fills the pipe cannot stall
    ''' the wait. Standard error is not captured.
    ''' </summary>
    Private Shared Function Tool(name As String, args As String) As String
        Dim info As New ProcessStartInfo(name, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Builds a two-page script with a title font, placed and flowing text, a stroked line and
    ''' circle, and the image at scale=2. The last line writes "closed" only if every command before
    ''' it ran, and both tests rely on that.
    ''' </summary>
    Private Shared Function PageCode(image As String, target As String, Optional pageOptions As String = "topdown") As String
        Return String.Join(vbCrLf, {
            "__PDF_CREATE """ & target & """, ""Engine"", ""Tester"", ""Report"", 595, 842, """ & pageOptions & """",
            "__PDF_FONT ""Calibri"", 14", "__PDF_POS 50, 60", "__PDF_TEXT ""Quarterly Report""", "__PDF_TEXT ""Under the title""", "__PDF_FONTDEFAULT",
            "__PDF_POS 50, 100", "__PDF_TEXT ""First line""", "__PDF_POS 300, 120", "__PDF_TEXT ""Second line""",
            "__PDF_POS 50, 150", "__PDF_TEXT_FLOW ""This long paragraph has to wrap over more than one line because it is much wider than the space that the page leaves for it.""",
            "__PDF_COLOR 1, 0, 0, 0", "__PDF_SETLINEWIDTH 3", "__PDF_MOVETO 50, 300", "__PDF_LINETO 500, 300", "__PDF_STROKE",
            "__PDF_CIRCLE 300, 400, 50", "__PDF_STROKE", "__PDF_IMAGE """ & image & """, 50, 500, ""scale=2""",
            "__PDF_PAGEBREAK 50, 80", "__PDF_TEXT ""Page two text""", "__PDF_CLOSE", "__WRITE ""closed"""})
    End Function

    <Theory>
    <InlineData("topdown")>
    <InlineData("rotate=0")>
    Public Sub PageWritesTwoPagePdfWithTextAndDrawing(pageOptions As String)
        ' The page option is part of the file name, so each theory case writes its own file, e.g.
        ' "reportrotate=0.pdf".
        Dim target = Path.Combine(SiteFolder, "report" & pageOptions & ".pdf")
        Dim image = Path.Combine(SiteFolder, "pdf_logo.png")
        Using bmp As New Drawing.Bitmap(40, 20), g = Drawing.Graphics.FromImage(bmp)
            g.Clear(Drawing.Color.Blue)
            ' At 72 ppi the 40x20 bitmap measures 40x20 points, and the pdfimages check below
            ' depends on that size.
            bmp.SetResolution(72, 72)
            bmp.Save(image, Drawing.Imaging.ImageFormat.Png)
        End Using
        ' Without this, a report left by an earlier run could pass every check even if the page
        ' wrote nothing.
        File.Delete(target)
        Assert.Contains("closed", RunPage("pdf_report", PageCode(image, target, pageOptions)))
        Assert.Matches("Pages:\s+2\n", Tool("pdfinfo", """" & target & """"))
        Dim text = Tool("pdftotext", """" & target & """ -")
        Assert.Contains("Quarterly Report", text)
        Assert.Contains("First line", text)
        Assert.Contains("Second line", text)
        Assert.Contains("more than one line", text)
        ' pdftotext puts a form feed between pages, so only text after the first one counts as
        ' page two. With no form feed, IndexOf gives -1 and Substring throws.
        Assert.Contains("Page two text", text.Substring(text.IndexOf(ChrW(12))))
        ' Calibri is requested, but the check expects pdffonts to list a font named Carlito.
        Assert.Contains("Carlito", Tool("pdffonts", """" & target & """"))
        ' The next text line lies below the first whichever way y grows on the page.
        Dim words = Tool("pdftotext", "-bbox -f 1 -l 1 """ & target & """ -")
        ' Reads the yMin attribute of the box that pdftotext -bbox gives the word on page one.
        Dim top = Function(word As String) Val(System.Text.RegularExpressions.Regex.Match(words, "yMin=""([0-9.]+)""[^>]*>" & word & "<").Groups(1).Value)
        Assert.True(top("Under") > top("Quarterly"), "second line below the first")
        ' scale=2: the 40x20 image at 72 ppi drawn at twice its size, so at 36 ppi.
        Assert.Matches("\s40\s+20\s.*\s36\s+36\s", Tool("pdfimages", "-list """ & target & """"))
        Dim png = Path.Combine(SiteFolder, "report_page")
        ' Renders page one at 36 dpi. -singlefile writes report_page.png without a page-number
        ' suffix.
        Tool("pdftoppm", "-r 36 -png -f 1 -l 1 -singlefile """ & target & """ """ & png & """")
        Dim red = 0, blue = 0
        Using page As New Drawing.Bitmap(png & ".png")
            For x = 0 To page.Width - 1
                For y = 0 To page.Height - 1
                    Dim c = page.GetPixel(x, y)
                    If c.R > 200 AndAlso c.G < 90 AndAlso c.B < 90 Then red += 1
                    If c.B > 200 AndAlso c.R < 90 AndAlso c.G < 90 Then blue += 1
                Next
            Next
        End Using
        Assert.True(red > 100, "red line and circle drawn")
        Assert.True(blue > 100, "image drawn")
    End Sub

    <Fact>
    Public Sub MissingImageStopsThePageWithError()
        ' The image path does not exist, so the script must stop with an error naming __PDF_IMAGE
        ' before __PDF_CLOSE and the final write.
        Dim output = RunPage("pdf_noimg", PageCode(Path.Combine(SiteFolder, "no_such.png"), Path.Combine(SiteFolder, "noimg.pdf")))
        Assert.Contains("Runtime Error - __PDF_IMAGE", output)
        Assert.DoesNotContain("closed", output)
    End Sub
End Class
