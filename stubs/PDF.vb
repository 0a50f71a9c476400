' Stand-in for the outside COM library PDFlib_com.PDF (not to be had here).
' Only the members the engine calls; the drawing is handed to PDFsharp. Fonts come from Debian's font
' packages (Carlito for Calibri, DejaVu Sans otherwise). With "topdown" in the page options y grows
' downward from the top, as the callers pass it. No licence key is ever taken: set_parameter changes nothing.
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace PDFlib_com
    Public Class PDF
        Private _fileName As String
        Private _document As PdfDocument
        Private _page As PdfPage
        Private _gfx As XGraphics
        Private _topDown As Boolean = True
        Private ReadOnly _fontNames As New List(Of String)
        Private _font As XFont
        Private _lineX As Double, _textX As Double, _textY As Double
        Private _color As XColor = XColors.Black
        Private _lineWidth As Double = 1
        Private _path As New XGraphicsPath()
        Private _pathX As Double, _pathY As Double
        Private ReadOnly _images As New List(Of XImage)
        Private ReadOnly _flows As New List(Of String())

        Shared Sub New()
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New DebianFontResolver()
        End Sub

        Public Sub set_parameter(key As String, value As String)
        End Sub

        ' -1 when the file cannot be written.
        Public Function begin_document(fileName As String, optlist As String) As Integer
            Try
                System.IO.File.WriteAllBytes(fileName, New Byte() {})
            Catch ex As Exception
                Return -1
            End Try
            _fileName = fileName
            _document = New PdfDocument()
            Return 1
        End Function

        Public Sub set_info(key As String, value As String)
            Select Case key
                Case "Creator" : _document.Info.Creator = value
                Case "Author" : _document.Info.Author = value
                Case "Title" : _document.Info.Title = value
            End Select
        End Sub

        Public Sub begin_page_ext(width As Double, height As Double, optlist As String)
            _page = _document.AddPage()
            _page.Width = XUnit.FromPoint(width)
            _page.Height = XUnit.FromPoint(height)
            ' Any mention of topdown turns it on, so "topdown=false" also makes y grow downward
            ' here, while PDFlib reads the option's value.
            _topDown = If(optlist, "").ToLowerInvariant().Contains("topdown")
            _gfx = XGraphics.FromPdfPage(_page)
            _path = New XGraphicsPath()
        End Sub

        Public Sub end_page_ext(optlist As String)
            If _gfx IsNot Nothing Then _gfx.Dispose()
            _gfx = Nothing
        End Sub

        Public Sub end_document(optlist As String)
            end_page_ext("")
            _document.Save(_fileName)
        End Sub

        Private Function Y(value As Double) As Double
            Return If(_topDown, value, _page.Height.Point - value)
        End Function

        ''' <summary>
        ''' The font is only named here and first read when setfont builds an XFont, and the
        ''' encoding and options are ignored, while PDFlib loads the font with them at this call.
        ''' </summary>
        Public Function load_font(fontName As String, encoding As String, optlist As String) As Integer
            _fontNames.Add(fontName)
            Return _fontNames.Count - 1
        End Function

        Public Sub setfont(font As Integer, fontSize As Double)
            _font = New XFont(_fontNames(font), fontSize)
        End Sub

        Public Sub set_text_pos(x As Double, yPos As Double)
            _lineX = x : _textX = x : _textY = yPos
        End Sub

        ' Text on the baseline at the text position, which then moves to the end of the text.
        Public Sub show(text As String)
            _gfx.DrawString(text, _font, New XSolidBrush(_color), _textX, Y(_textY), XStringFormats.BaseLineLeft)
            _textX += _gfx.MeasureString(text, _font).Width
        End Sub

        ' The next line: back to the line's start, one font size further down the page, then the text.
        Public Sub continue_text(text As String)
            _textX = _lineX
            _textY += If(_topDown, _font.Size, -_font.Size)
            If text <> "" Then show(text)
        End Sub

        ' Options read: fontname=… fontsize=…; other options are kept by the caller only.
        Public Function create_textflow(text As String, optlist As String) As Integer
            _flows.Add(New String() {text, If(optlist, "")})
            Return _flows.Count - 1
        End Function

        Public Function fit_textflow(textflow As Integer, llx As Double, lly As Double, urx As Double, ury As Double, optlist As String) As String
            Dim font As XFont = _font
            Dim options As String = _flows(textflow)(1)
            Dim name As String = OptionValue(options, "fontname")
            Dim size As String = OptionValue(options, "fontsize")
            If name <> "" OrElse size <> "" Then font = New XFont(If(name <> "", name, _font.FontFamily.Name), If(size <> "", Val(size), _font.Size))
            Dim top As Double = Math.Min(Y(lly), Y(ury)), bottom As Double = Math.Max(Y(lly), Y(ury))
            Dim rect As New XRect(Math.Min(llx, urx), top, Math.Abs(urx - llx), bottom - top)
            Dim formatter As New XTextFormatter(_gfx)
            formatter.DrawString(_flows(textflow)(0), font, New XSolidBrush(_color), rect, XStringFormats.TopLeft)
            ' Always "_stop", even when the text does not fit the box, where PDFlib answers
            ' "_boxfull"; the fit options are ignored.
            Return "_stop"
        End Function

        Private Shared Function OptionValue(optlist As String, name As String) As String
            Dim m = System.Text.RegularExpressions.Regex.Match(optlist, "\b" & name & "\s*=\s*\{?([^\s}]+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value, "")
        End Function

        Public Sub setlinewidth(width As Double)
            _lineWidth = width
        End Sub

        Public Sub rotate(degrees As Double)
            _gfx.RotateTransform(degrees)
        End Sub

        Public Sub scale(sx As Double, sy As Double)
            _gfx.ScaleTransform(sx, sy)
        End Sub

        Public Sub moveto(x As Double, yPos As Double)
            _path.StartFigure()
            _pathX = x : _pathY = Y(yPos)
        End Sub

        Public Sub lineto(x As Double, yPos As Double)
            _path.AddLine(_pathX, _pathY, x, Y(yPos))
            _pathX = x : _pathY = Y(yPos)
        End Sub

        Public Sub pcircle(x As Double, yPos As Double, r As Double)
            _path.StartFigure()
            _path.AddEllipse(x - r, Y(yPos) - r, 2 * r, 2 * r)
        End Sub

        Public Sub stroke()
            _gfx.DrawPath(New XPen(_color, _lineWidth), _path)
            _path = New XGraphicsPath()
        End Sub

        Public Sub fill()
            _gfx.DrawPath(New XSolidBrush(_color), _path)
            _path = New XGraphicsPath()
        End Sub

        ' Colour components from 0 to 1, for both filling and stroking.
        Public Sub setcolor(fstype As String, colorspace As String, c1 As Double, c2 As Double, c3 As Double, c4 As Double)
            ' The fstype and colorspace are ignored and c4 is unused, so c1 to c3 are always taken
            ' as RGB, while PDFlib reads gray from c1 alone and CMYK from all four.
            _color = XColor.FromArgb(CInt(c1 * 255), CInt(c2 * 255), CInt(c3 * 255))
        End Sub

        ' -1 when the image cannot be read.
        Public Function load_image(imagetype As String, fileName As String, optlist As String) As Integer
            Try
                _images.Add(XImage.FromFile(fileName))
                Return _images.Count - 1
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ' The image's lower left corner at (x, y); the option "scale n" (or "scale=n") sizes it.
        Public Sub fit_image(image As Integer, x As Double, yPos As Double, optlist As String)
            Dim img As XImage = _images(image)
            ' Only the scale option is read, and PDFlib's other fitting options, such as boxsize
            ' or fitmethod, change nothing here.
            Dim factor As String = System.Text.RegularExpressions.Regex.Match(If(optlist, ""), "\bscale\s*=?\s*\{?\s*([0-9.]+)").Groups(1).Value
            Dim s As Double = If(factor <> "", Val(factor), 1)
            Dim w As Double = img.PointWidth * s, h As Double = img.PointHeight * s
            _gfx.DrawImage(img, x, Y(yPos) - h, w, h)
        End Sub

        Public Sub close_image(image As Integer)
            _images(image).Dispose()
        End Sub
    End Class

    ' Calibri is served by Carlito (metric-compatible), every other family by DejaVu Sans.
    Friend Class DebianFontResolver
        Implements IFontResolver

        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim family As String = familyName.ToLowerInvariant()
            Return New FontResolverInfo(If(family = "calibri" OrElse family = "carlito", "Carlito", "DejaVuSans"))
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            If faceName = "Carlito" Then Return System.IO.File.ReadAllBytes("/usr/share/fonts/truetype/crosextra/Carlito-Regular.ttf")
            Return System.IO.File.ReadAllBytes("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf")
        End Function
    End Class
End Namespace
