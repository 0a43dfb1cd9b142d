' Builds a TablePage from the <td> cells of a cells file, in the form Output writes, and prints
' it to the default printer; with a .png path as the second argument it draws the preview there.
Module Program
    Sub Main(args As String())
        Dim doc As New XmlDocument()
        doc.Load(args(0))
        Dim cells As New Queue()
        For Each td As XmlElement In doc.GetElementsByTagName("td")
            cells.Enqueue(td)
        Next

        Dim page As New TablePage.TablePage()
        page.SetPrintOptions(New Hashtable From {
            {"paper-name", "A4"},
            {"margin-top", 40}, {"margin-left", 40}, {"margin-right", 40}, {"margin-bottom", 40}
        })
        page.Build(cells, "DejaVu Sans;DejaVu Serif")

        If args.Length > 1 Then
            Const scale As Integer = 2
            Dim paper = page.DefaultPageSettings.PaperSize
            Using bmp As New Bitmap(paper.Width * scale, paper.Height * scale), g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                page.DrawPic(g, scale)
                bmp.Save(args(1), Imaging.ImageFormat.Png)
            End Using
        Else
            page.Print()
        End If
    End Sub
End Module
