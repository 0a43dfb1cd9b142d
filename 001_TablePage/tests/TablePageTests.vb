''' <summary>
''' Tests TablePage through its public calls only. Cells become a Queue of &lt;td&gt; elements,
''' NewPage sets margins and calls Build with a two-face font list, and Render draws the page into a
''' white bitmap. Most checks compare two renderings pixel by pixel or test whether one pixel is
''' dark, so they fix the class's behaviour against its own drawing rather than against stored
''' images. The printer tests need a default printer that offers A4, and the print test expects each
''' job to appear as a new file in the user's PDF folder.
''' </summary>
Public Class TablePageTests
    ''' <summary>
    ''' The fragments are wrapped in one &lt;table&gt; root so that LoadXml accepts several
    ''' siblings. They must be joined with no text between them, because Cast(Of XmlElement) throws
    ''' on any text node among the children.
    ''' </summary>
    Private Shared Function Cells(ParamArray tds As String()) As Queue
        Dim doc As New XmlDocument()
        doc.LoadXml("<table>" & String.Join("", tds) & "</table>")
        Return New Queue(doc.DocumentElement.ChildNodes.Cast(Of XmlElement)().ToArray())
    End Function

    ''' <summary>
    ''' The left margin is 20 and the others are 10. DrawPicScalesTheMarginWithTheCell depends on
    ''' the left value, and no paper option is passed.
    ''' </summary>
    Private Shared Function NewPage(ParamArray tds As String()) As TablePage
        Dim page As New TablePage()
        page.SetPrintOptions(New Hashtable From {{"margin-left", 20}, {"margin-top", 10}, {"margin-right", 10}, {"margin-bottom", 10}})
        page.Build(Cells(tds), "DejaVu Sans;DejaVu Serif")
        Return page
    End Function

    ' The page drawn by DrawPic into a white bitmap.
    Private Shared Function Render(scale As Integer, ParamArray tds As String()) As Bitmap
        ' At scale 1, 300 by 150 holds a 200 by 60 cell placed at the margin offset (20, 10). At
        ' scale 2, 600 by 300 holds the doubled cell at (40, 20).
        Dim bmp As New Bitmap(300 * scale, 150 * scale)
        Using g = Graphics.FromImage(bmp), page = NewPage(tds)
            g.Clear(Color.White)
            ' Even Render(1) with no cells expects 1, so the count follows from Build having run,
            ' not from how many cells there are.
            Assert.Equal(1, page.DrawPic(g, scale))
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Every cell sits at _x 0, _y 0 and measures 200 by 60. cls is the class string that Build
    ''' parses: border letters, then _size with style letters, then _face.
    ''' </summary>
    Private Shared Function Td(cls As String, text As String, Optional more As String = "") As String
        Return String.Format("<td class=""{0}"" _x=""0"" _y=""0"" _w=""200"" _h=""60"" {2}>{1}</td>", cls, text, more)
    End Function

    ''' <summary>
    ''' Compares over a's size, and both bitmaps always come from Render at the same scale.
    ''' </summary>
    Private Shared Function Same(a As Bitmap, b As Bitmap) As Boolean
        For x = 0 To a.Width - 1
            For y = 0 To a.Height - 1
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Only the red channel is read; on black-on-white drawing, red below 128 counts as ink.
    ''' </summary>
    Private Shared Function Dark(bmp As Bitmap, x As Integer, y As Integer) As Boolean
        Return bmp.GetPixel(x, y).R < 128
    End Function

    <Fact>
    Public Sub ConvertsBetweenMillimetresAndPrintUnits()
        ' These values fit hundredths of an inch, the System.Drawing.Printing unit: 210 / 25.4 ×
        ' 100 = 826.77, which rounds to 827, and 827 × 0.254 = 210.06, which rounds back to 210.
        Assert.Equal(827, TablePage.MM2PX(210))
        Assert.Equal(210, TablePage.PX2MM(827))
    End Sub

    <Fact>
    Public Sub FindsTheDefaultPrinterAndItsPaperSizes()
        Using page As New TablePage()
            ' An unknown paper name gives Nothing rather than throwing.
            Assert.True(page.PrinterIsValid())
            Assert.Equal("A4", page.GetPaperSize("A4").PaperName)
            Assert.Null(page.GetPaperSize("no such paper"))
        End Using
    End Sub

    <Fact>
    Public Sub SetPrintOptionsSetsPaperMarginsAndOrientation()
        Using page As New TablePage()
            ' Keys match regardless of case, and values may be strings or numbers. A width and
            ' height with no paper name give a paper called Custom, and margins left unnamed
            ' become 0.
            page.SetPrintOptions(New Hashtable From {{"Paper-Width", "500"}, {"paper-height", 300}, {"margin-top", 5}, {"landscape", True}})
            ' The asserts after the second SetPrintOptions read this same object, so
            ' SetPrintOptions must change DefaultPageSettings in place rather than replace it.
            Dim settings = page.DefaultPageSettings
            Assert.Equal("Custom", settings.PaperSize.PaperName)
            Assert.Equal(500, settings.PaperSize.Width)
            Assert.Equal(New Printing.Margins(0, 0, 5, 0), settings.Margins)
            Assert.True(settings.Landscape)
            ' A paper name wins over a custom size; all-zero margins keep the ones set before;
            ' leaving landscape out switches back to portrait.
            page.SetPrintOptions(New Hashtable From {{"paper-name", "A5"}, {"paper-width", 500}, {"paper-height", 300}, {"margin-top", 0}})
            Assert.Equal("A5", settings.PaperSize.PaperName)
            Assert.Equal(New Printing.Margins(0, 0, 5, 0), settings.Margins)
            Assert.False(settings.Landscape)
        End Using
    End Sub

    <Fact>
    Public Sub OutputSavesTheBuiltCellsAsOneTable()
        Dim file = IO.Path.GetTempFileName()
        Using page = NewPage(Td("aaaa_12", "one"), Td("xxxx", "two"))
            ' GetTempFileName leaves an empty file, which Output overwrites with one table element
            ' holding the cells' text in queue order.
            Assert.True(page.Output(file))
            Dim saved As New XmlDocument()
            saved.Load(file)
            Assert.Equal("table", saved.DocumentElement.Name)
            Assert.Equal({"one", "two"}, saved.DocumentElement.ChildNodes.Cast(Of XmlElement)().Select(Function(e) e.InnerText))
            ' With nothing built there is nothing to save or draw.
            page.Reset()
            Assert.False(page.Output(file))
            ' A 10 by 10 bitmap is enough because nothing gets drawn.
            Using g = Graphics.FromImage(New Bitmap(10, 10))
                Assert.Equal(0, page.DrawPic(g, 1))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DrawPicScalesTheMarginWithTheCell()
        ' Left margin 20: a cell at _x 0 is drawn at x 20 at scale 1 and at x 40 at scale 2.
        Assert.True(Dark(Render(1, Td("aaaa", "")), 20, 30))
        Dim twice = Render(2, Td("aaaa", ""))
        ' (40, 60) is the left border at scale 2; (80, 60) lies inside the blank cell and stays
        ' light.
        Assert.True(Dark(twice, 40, 60))
        Assert.False(Dark(twice, 80, 60))
    End Sub

    <Fact>
    Public Sub PrintsThePageToTheDefaultPrinter()
        Dim pdfDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim before = If(IO.Directory.Exists(pdfDir), IO.Directory.GetFiles(pdfDir).Length, 0)
        Using page = NewPage(Td("aaaa_14b", "Printed"))
            page.Print()
        End Using
        Dim waited = 0
        ' The loop stops once the folder exists and holds more files than before, or after 30000
        ' ms in 500 ms steps; the assert then fails if no file arrived.
        While (Not IO.Directory.Exists(pdfDir) OrElse IO.Directory.GetFiles(pdfDir).Length = before) And waited < 30000
            Threading.Thread.Sleep(500)
            waited += 500
        End While
        Assert.Equal(before + 1, IO.Directory.GetFiles(pdfDir).Length)
    End Sub

    <Fact>
    Public Sub DrawsBarcodesWithTheirTextInTheCellsFont()
        Dim pure = Render(1, Td("barcode-code-128", "ABC-42"))
        ' Adding _12_0 draws the content as text in face 0 at 12 points, and face 1 must change
        ' that text.
        Dim withText = Render(1, Td("barcode-code-128_12_0", "ABC-42"))
        Assert.False(Same(pure, Render(1)))
        Assert.False(Same(pure, withText))
        Assert.False(Same(withText, Render(1, Td("barcode-code-128_12_1", "ABC-42"))))
        ' 12345670 is eight digits and carries a valid EAN-8 check digit: 3×(1+3+5+7) + (2+4+6) =
        ' 60, giving check 0. Its even length also suits ITF.
        For Each kind In {"upc-a", "ean-8", "ean-13", "code-39", "itf", "codabar", "qr-code"}
            Assert.False(Same(pure, Render(1, Td("barcode-" & kind, "12345670"))), kind)
        Next
        ' Short UPC-A and EAN-13 content is padded with zeros on the left.
        Assert.True(Same(Render(1, Td("barcode-upc-a", "123")), Render(1, Td("barcode-upc-a", "00000000123"))))
        Assert.True(Same(Render(1, Td("barcode-ean-13", "5901234")), Render(1, Td("barcode-ean-13", "000005901234"))))
    End Sub

    <Fact>
    Public Sub ClassGivesBorderSizeAndFace()
        ' Border letters per side, left-top-right-bottom: "xbxb" draws only top and bottom.
        Dim topBottom = Render(1, Td("xbxb", "x"))
        ' (100, 10) and (100, 70) fall on the top and bottom edges of the cell drawn at (20, 10);
        ' (20, 40) is the undrawn left edge.
        Assert.True(Dark(topBottom, 100, 10))
        Assert.True(Dark(topBottom, 100, 70))
        Assert.False(Dark(topBottom, 20, 40))
        ' A face index past the font list falls back to 0.
        Dim face0 = Render(1, Td("xxxx_12_0", "Face"))
        ' Build got two faces, so index 5 is out of range and renders like 0.
        Assert.True(Same(face0, Render(1, Td("xxxx_12_5", "Face"))))
        Assert.False(Same(face0, Render(1, Td("xxxx_12_1", "Face"))))
        ' Size letters b, i, u, s add styles; digits after a letter are not a size.
        Dim bold = Render(1, Td("xxxx_12b", "Style"))
        Assert.False(Same(bold, Render(1, Td("xxxx_12", "Style"))))
        ' In b30 the letter comes first, so 30 is dropped. The default size must then render like
        ' 12.
        Assert.True(Same(bold, Render(1, Td("xxxx_b30", "Style"))))
        Assert.False(Same(Render(1, Td("xxxx_12i", "Style")), Render(1, Td("xxxx_12u", "Style"))))
        Assert.False(Same(Render(1, Td("xxxx_12s", "Style")), Render(1, Td("xxxx_12u", "Style"))))
    End Sub

    <Fact>
    Public Sub TextShrinksToSixPointsAndLargePaddingIsDropped()
        Dim longText = String.Join(" ", Enumerable.Repeat("overflowing words", 12))
        Dim cell = "<td class=""xxxx_{0}"" _x=""0"" _y=""0"" _w=""80"" _h=""30"" align=""left"" cellpadding=""{1}"">" & longText & "</td>"
        ' Twelve repeats overflow an 80 by 30 cell at any size, so both 12 and 6 points end at the
        ' 6-point floor.
        Assert.True(Same(Render(1, String.Format(cell, 12, 0)), Render(1, String.Format(cell, 6, 0))))
        ' Text that fits keeps its size; padding over half the cell's height is dropped.
        cell = cell.Replace(longText, "pad")
        Assert.False(Same(Render(1, String.Format(cell, 12, 0)), Render(1, String.Format(cell, 6, 0))))
        Dim noPadding = Render(1, String.Format(cell, 12, 0))
        ' The cell height is 30, so padding 16 exceeds half (15) and is dropped, while 4 is kept
        ' and moves the text.
        Assert.True(Same(noPadding, Render(1, String.Format(cell, 12, 16))))
        Assert.False(Same(noPadding, Render(1, String.Format(cell, 12, 4))))
    End Sub
End Class
