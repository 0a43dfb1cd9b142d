' Lays out and prints a table whose cells arrive as a queue of XML elements, drawing it on a
' printed page, on a caller's Graphics at a chosen scale, or saving it as an XML file. Callers set
' paper, margins, orientation and copies through SetPrintOptions, load cells and font names with
' Build, then print, which raises PrintPage and reaches DrawPage, or call DrawPic or Output. Each
' cell carries _x, _y, _w and _h geometry plus a class attribute packing border code, font spec
' and font index, which DrawTd decodes to draw borders, wrapped text or a ZXing barcode. The four
' pens are fields that exist only during a DrawPage or DrawPic pass, so DrawTd and GetPenByChar
' depend on being called from inside one.
#Region "使用的NAMESPACE"
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Imports System.Text
Imports System.Text.RegularExpressions

Imports System.Xml
#End Region

Public Class TablePage : Inherits Drawing.Printing.PrintDocument

#Region "变量定义"
  ''' <summary>
  ''' Cell elements copied from the queue by Build, kept in queue order; Nothing means no content,
  ''' which makes drawing return 0.
  ''' </summary>
  Private tdArray() As Object
  ''' <summary>
  ''' Font family names split out by Build; the third part of a cell's class indexes this array,
  ''' with 0 as the fallback.
  ''' </summary>
  Private fontNames() As String

  ''' <summary>
  ''' Black pens of width 1, 2, 4 and 8, created at the start of each drawing pass and disposed at
  ''' its end; border letters a, b, c and d select them.
  ''' </summary>
  Private penA As Pen
  Private penB As Pen
  Private penC As Pen
  Private penD As Pen

  Private components As System.ComponentModel.IContainer
#End Region


#Region "初始化 & Dispose"
  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call.
  End Sub

  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    components = New System.ComponentModel.Container()

  End Sub

#End Region


#Region "计量单元转换"


  ''' <summary>
  ''' Converts millimetres to hundredths of an inch, the unit of Margins and PaperSize; e.g. 210 mm
  ''' gives 210 / 25.4 * 100 = 826.77, rounded by CInt to 827.
  ''' </summary>
  Public Shared Function MM2PX(ByVal mm As Integer) As Integer
    Return CInt(mm / 25.4 * 100)
  End Function

  ''' <summary>
  ''' Inverse of MM2PX, rounding again, so 827 gives 827 / 100 * 25.4 = 210.058, which becomes 210.
  ''' </summary>
  Public Shared Function PX2MM(ByVal px As Integer) As Integer
    Return CInt(px / 100 * 25.4)
  End Function

#End Region

#Region "获取纸张、设置打印选项（上层调用）"

  Public Function PrinterIsValid() As Boolean
    Return PrinterSettings.IsValid
  End Function

  ''' <summary>
  ''' Exact, case-sensitive match on the printer's paper names; returns Nothing when no size
  ''' matches.
  ''' </summary>
  Public Function GetPaperSize(ByVal paperName As String) As PaperSize
    Dim tmpPaperSize As PaperSize
    For i As Integer = 0 To PrinterSettings.PaperSizes.Count - 1
      tmpPaperSize = PrinterSettings.PaperSizes.Item(i)
      If (tmpPaperSize.PaperName = paperName) Then
        Return tmpPaperSize
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Keys are matched case-insensitively and unknown keys are ignored; numeric values pass through
  ''' Val, so non-numeric text becomes 0 and counts as not given.
  ''' </summary>
  Public Sub SetPrintOptions(ByRef hsOptions As Hashtable)
    Dim key As Object
    Dim value As Object
    Dim paperName As String = ""
    Dim paperWidth As Integer
    Dim paperHeight As Integer
    Dim marginTop As Integer
    Dim marginLeft As Integer
    Dim marginRight As Integer
    Dim marginBottom As Integer
    Dim landscape As Boolean
    Dim copies As Integer

    For Each key In hsOptions.Keys

      value = hsOptions.Item(CStr(key))

      Select Case LCase(key)

        Case "landscape"
          landscape = value
        Case "copies"
          copies = Val(value)

        Case "paper-name"
          paperName = value
        Case "paper-width"
          paperWidth = Val(value)
        Case "paper-height"
          paperHeight = Val(value)

        Case "margin-top"
          marginTop = Val(value)
        Case "margin-left"
          marginLeft = Val(value)
        Case "margin-right"
          marginRight = Val(value)
        Case "margin-bottom"
          marginBottom = Val(value)

      End Select
    Next

    '设置
    Dim pageSettings As PageSettings = Me.DefaultPageSettings

    ' Margins are replaced only when at least one is non-zero; all zeros keep the current margins.
    ' Values are in hundredths of an inch.
    If (marginTop <> 0 Or marginLeft <> 0 Or marginRight <> 0 Or marginBottom <> 0) Then
      pageSettings.Margins = New Margins(marginLeft, marginRight, marginTop, marginBottom)
    End If

    ' Always assigned, so a call without a landscape key switches back to portrait.
    pageSettings.Landscape = landscape

    '如果指定了纸型
    If paperName <> "" Then
      If (paperWidth = 0 Or paperHeight = 0) Then
        paperWidth = 0
        paperHeight = 0
      End If
      ' A named paper takes precedence over width and height; if the printer has no paper of that
      ' name, the paper size is left unchanged.
      Dim paperSizeRegistert As PaperSize = GetPaperSize(paperName)
      If Not paperSizeRegistert Is Nothing Then
        DefaultPageSettings.PaperSize = paperSizeRegistert
      End If
    Else
      '未指定纸型
      If (paperWidth > 0 And paperHeight > 0) Then
        ' A custom size is built only when both dimensions are positive, in hundredths of an inch,
        ' e.g. 827 by 1169.
        Dim customPaperSize As PaperSize
        customPaperSize = New PaperSize("Custom", paperWidth, paperHeight)
        DefaultPageSettings.PaperSize = customPaperSize
      End If
    End If

    ' A copy count below 1 or above MaximumCopies is ignored.
    If (copies > 0 And copies <= PrinterSettings.MaximumCopies) Then
      PrinterSettings.Copies = copies
      DefaultPageSettings.PrinterSettings.Copies = copies
    End If

  End Sub

#End Region

#Region "设置待打印内容、调用打印"

  ''' <summary>
  ''' Clears the cells and fonts so drawing returns 0 and Output returns False until Build is called
  ''' again.
  ''' </summary>
  Public Sub Reset()
    Me.tdArray = Nothing
    Me.fontNames = Nothing
  End Sub

  ''' <summary>
  ''' The queue is only read, not emptied. An empty or missing font list falls back to "sans-serif";
  ''' names are split on ';' or ',' without trimming spaces.
  ''' </summary>
  Public Sub Build(ByRef quePI As Queue, ByVal strFontNames As String)
    tdArray = quePI.ToArray
    If strFontNames = Nothing Then
      strFontNames = "sans-serif"
    End If
    fontNames = Regex.Split(strFontNames, "[;,]")
  End Sub


  ''' <summary>
  ''' Concatenates each cell's OuterXml under a &lt;table&gt; root and reparses it, so malformed
  ''' cell XML yields False instead of a saved file. With no cells it also returns False; save
  ''' errors are not caught.
  ''' </summary>
  Public Function Output(ByVal filename As String) As Boolean

    Dim xdoc As New XmlDocument()

    Dim sb As New StringBuilder()

    If Me.tdArray Is Nothing Then

    Else
      Dim node As XmlElement
      For index As Integer = 0 To UBound(tdArray)
        node = DirectCast(tdArray(index), XmlElement)
        sb.Append(node.OuterXml)
      Next

      Dim xmlText As String = "<table>" + sb.ToString + "</table>"

      Try
        xdoc.LoadXml(xmlText)
      Catch ex As Exception
        Return False
      End Try

      xdoc.Save(filename)

      Return True

    End If

  End Function

  ''' <summary>
  ''' Print-path drawing at scale 1, with the page margins as the origin offset; returns 0 when
  ''' there are no cells, otherwise 1.
  ''' </summary>
  Private Function DrawPage(ByRef g As Graphics) As Integer

    If Me.tdArray Is Nothing Then
      Return 0
    End If

    ' Created here because DrawTd reaches the pens through the fields rather than as parameters.
    penA = New Pen(Color.Black)
    penB = New Pen(Color.Black, 2)
    penC = New Pen(Color.Black, 4)
    penD = New Pen(Color.Black, 8)

    '绘制单元格
    Dim pageMargins As Margins = Me.DefaultPageSettings.Margins
    Dim offsetX As Integer = pageMargins.Left
    Dim offsetY As Integer = pageMargins.Top

    Dim Node As XmlElement

    For index As Integer = 0 To UBound(tdArray)
      Node = DirectCast(tdArray(index), XmlElement)
      DrawTd(Node, g, offsetX, offsetY, 1)
    Next

    penA.Dispose() : penB.Dispose() : penC.Dispose() : penD.Dispose()
    penA = Nothing
    penB = Nothing
    penC = Nothing
    penD = Nothing

    Return 1

  End Function


  ''' <summary>
  ''' Same as DrawPage except that the scale multiplies the margin offset as well as the cell
  ''' geometry, e.g. margin 100, _x 50, scale 2 puts the cell at (50 + 100) * 2 = 300.
  ''' </summary>
  Public Function DrawPic(ByRef g As Graphics, ByVal scale As Integer) As Integer

    If Me.tdArray Is Nothing Then
      Return 0
    End If

    penA = New Pen(Color.Black)
    penB = New Pen(Color.Black, 2)
    penC = New Pen(Color.Black, 4)
    penD = New Pen(Color.Black, 8)

    '绘制单元格
    Dim pageMargins As Margins = Me.DefaultPageSettings.Margins
    Dim offsetX As Integer = pageMargins.Left
    Dim offsetY As Integer = pageMargins.Top

    Dim Node As XmlElement

    For index As Integer = 0 To UBound(tdArray)
      Node = DirectCast(tdArray(index), XmlElement)
      DrawTd(Node, g, offsetX, offsetY, scale)
    Next

    penA.Dispose() : penB.Dispose() : penC.Dispose() : penD.Dispose()
    penA = Nothing
    penB = Nothing
    penC = Nothing
    penD = Nothing

    Return 1

  End Function

  Private Function DrawTd(ByRef tdNode As XmlElement _
                          , ByRef g As Graphics _
                          , ByVal offset_x As Integer _
                          , ByVal offset_y As Integer _
                          , Optional ByVal scale As Integer = 1 _
                          ) As Integer

    Dim content As String = Nothing
    Dim classProperty As String
    Dim align As String
    Dim valign As String
    Dim cellpadding As String

    ' Class takes the form border_fontspec_faceindex, e.g. "aaaa_12b_1". A missing attribute reads
    ' as an empty string, which equals Nothing in VB, so it becomes "xxxx", meaning no border.
    classProperty = LCase(tdNode.GetAttribute("class"))
    If classProperty = Nothing Then classProperty = "xxxx"

    '取样式属性
    Dim borderPenCode As String = "xxxx"
    Dim fontSize As String = Nothing
    Dim fontFaceCode As Integer = 0
    Dim arrClass() As String = classProperty.Split(New Char() {"_"})
    If UBound(arrClass) >= 2 Then
      borderPenCode = arrClass(0)
      fontSize = arrClass(1)
      ' A non-numeric index, or one past the end of fontNames, falls back to the first font.
      If IsNumeric(arrClass(2)) Then
        fontFaceCode = arrClass(2)
        If fontFaceCode > UBound(fontNames) Then
          fontFaceCode = 0
        End If
      Else
        fontFaceCode = 0
      End If
    ElseIf UBound(arrClass) = 1 Then
      borderPenCode = arrClass(0)
      fontSize = arrClass(1)
    Else
      borderPenCode = arrClass(0)
    End If

    align = tdNode.GetAttribute("align")
    valign = tdNode.GetAttribute("valign")
    cellpadding = tdNode.GetAttribute("cellpadding")

    ' Text is taken only from a leading text child. A cell with no children and no border is
    ' skipped before its geometry is parsed.
    If tdNode.HasChildNodes Then
      If tdNode.FirstChild.NodeType = XmlNodeType.Text Then
        content = tdNode.FirstChild.Value
      End If
    Else
      If borderPenCode = "xxxx" Then
        Return 1
      End If
    End If

    ' The geometry attributes must be present and numeric for CInt; the offset is added before
    ' scaling.
    Dim cell_x As Integer = (CInt(tdNode.GetAttribute("_x")) + offset_x) * scale
    Dim cell_y As Integer = (CInt(tdNode.GetAttribute("_y")) + offset_y) * scale
    Dim cell_w As Integer = CInt(tdNode.GetAttribute("_w")) * scale
    Dim cell_h As Integer = CInt(tdNode.GetAttribute("_h")) * scale

    ' A cell with zero or negative size draws nothing and returns 0.
    If ((cell_w <= 0) Or (cell_h <= 0)) Then
      Return 0
    End If


    Dim i As Integer

    '计算padding
    Dim padding As Integer
    ' Padding is dropped when the scaled value exceeds half the cell's width or height, e.g. width
    ' 40 with padding 25 gives 25 > 20, so padding becomes 0.
    If cellpadding <> Nothing Then
      If IsNumeric(cellpadding) Then
        padding = CInt(cellpadding)
        If padding * scale > cell_w / 2 Or padding * scale > cell_h / 2 Then
          padding = 0
        End If
      Else
        padding = 0
      End If
    Else
      padding = 0
    End If

    padding *= scale


    ' The full rectangle receives the borders; the inset rectangle is the text layout box.
    Dim rect As Rectangle = New Rectangle(cell_x, cell_y, cell_w, cell_h)
    Dim rectf As RectangleF = New RectangleF( _
                        cell_x + padding _
                      , cell_y + padding _
                      , cell_w - padding - padding _
                      , cell_h - padding - padding _
                      )


    Dim fm As StringFormat = New StringFormat()

    '对齐方式
    If (align = "left") Then
      ' Comparison is case-sensitive; any value other than "left" or "right", including none,
      ' centres the text, and valign behaves the same way.
      fm.Alignment = StringAlignment.Near
    ElseIf (align = "right") Then
      fm.Alignment = StringAlignment.Far
    Else
      fm.Alignment = StringAlignment.Center
    End If
    If (valign = "top") Then
      fm.LineAlignment = StringAlignment.Near
    ElseIf (valign = "bottom") Then
      fm.LineAlignment = StringAlignment.Far
    Else
      fm.LineAlignment = StringAlignment.Center
    End If
    ' Counts trailing spaces in layout so padded text keeps its width.
    fm.FormatFlags = fm.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces

    '字体设置
    '取字体大小
    Dim i_size As Single

    Dim fm_char As String
    Dim sizeText As String = Nothing
    Dim fontStyles As FontStyle
    Dim flag As Boolean = False
    Dim cellFont As Font

    ' Leading digits form the size; the first non-digit sets flag, so later digits are ignored.
    ' The letters b, i, u and s add styles and other letters are skipped, e.g. "12bu" is size 12
    ' bold underline, while "b12" has no size.
    If Not (fontSize Is Nothing) Then

      For i = 1 To Len(fontSize)

        fm_char = Mid(fontSize, i, 1)

        If IsNumeric(fm_char) Then
          If Not flag Then
            '该设定在“B字符”后，说明ASC不是用来设置大小的
            sizeText &= fm_char
          End If
        Else
          flag = True
          If fm_char = "b" Then
            fontStyles = fontStyles Or FontStyle.Bold
          ElseIf fm_char = "i" Then
            fontStyles = fontStyles Or FontStyle.Italic
          ElseIf fm_char = "u" Then
            fontStyles = fontStyles Or FontStyle.Underline
          ElseIf fm_char = "s" Then
            fontStyles = fontStyles Or FontStyle.Strikeout
          End If
        End If

      Next

    End If

    ' Barcode cells draw no border and no plain text; the rest of the class still supplies padding
    ' and font.
    If borderPenCode.StartsWith("barcode-") Then

      '绘制条码图像
      If Not content Is Nothing AndAlso Not content.Length = 0 Then
        Dim bx As Integer = 0
        Dim by As Integer = 0
        Dim bmp As System.Drawing.Bitmap

        Dim bw, bh As Integer
        ' The barcode is requested at the padded inner size in both branches.
        If borderPenCode = "barcode-qr-code" Then
          bw = cell_w - padding - padding
          bh = cell_h - padding - padding
        Else
          bw = cell_w - padding - padding
          bh = cell_h - padding - padding
        End If

        ' Without a size the barcode is rendered without human-readable text. With one, the font
        ' size is increased by the scale instead of multiplied, e.g. size 10 at scale 3 gives 13.
        If sizeText = Nothing Then
          i_size = 0
          bmp = CreateBarcode(borderPenCode, content, bw, bh, Nothing)
        Else
          i_size = CSng(sizeText) + IIf(scale > 1, scale, 0)
          cellFont = New Font(fontNames(fontFaceCode), i_size, fontStyles)
          bmp = CreateBarcode(borderPenCode, content, bw, bh, cellFont)
          cellFont.Dispose()
        End If

        ' Drawn at the bitmap's own size from the padded corner; a null bitmap, from an unknown
        ' type or an encode failure, leaves the cell blank.
        If Not bmp Is Nothing Then
          g.DrawImage(bmp, cell_x + padding, cell_y + padding, bmp.Width, bmp.Height)
          bmp.Dispose()
        End If
        content = Nothing
      End If
      fm.Dispose()
      Return 1
    Else


      ' The default text size is 12 points, multiplied by the scale.
      If sizeText = Nothing Then
        i_size = 12 * scale
      Else
        i_size = CSng(sizeText) * scale
      End If

      cellFont = New Font(fontNames(fontFaceCode), i_size, fontStyles)

      '绘制边框
      If borderPenCode = "xxxx" Then
      ElseIf borderPenCode = "aaaa" Then
        ' "xxxx" draws nothing and "aaaa" through "dddd" draw full rectangles. Any other code is
        ' read as four characters for the left, top, right and bottom sides, where x skips a side
        ' and GetPenByChar picks the pen.
        g.DrawRectangle(penA, rect)
      ElseIf borderPenCode = "bbbb" Then
        g.DrawRectangle(penB, rect)
      ElseIf borderPenCode = "cccc" Then
        g.DrawRectangle(penC, rect)
      ElseIf borderPenCode = "dddd" Then
        g.DrawRectangle(penD, rect)
      Else
        Dim tmp As String
        '左边框
        tmp = borderPenCode.Substring(0, 1)
        If tmp <> "x" Then g.DrawLine(GetPenByChar(tmp), cell_x, cell_y, cell_x, cell_y + cell_h)

        '上边框
        tmp = borderPenCode.Substring(1, 1)
        If tmp <> "x" Then g.DrawLine(GetPenByChar(tmp), cell_x, cell_y, cell_x + cell_w, cell_y)

        '右边框
        tmp = borderPenCode.Substring(2, 1)
        If tmp <> "x" Then g.DrawLine(GetPenByChar(tmp), cell_x + cell_w, cell_y, cell_x + cell_w, cell_y + cell_h)

        '下边框
        tmp = borderPenCode.Substring(3, 1)
        If tmp <> "x" Then g.DrawLine(GetPenByChar(tmp), cell_x, cell_y + cell_h, cell_x + cell_w, cell_y + cell_h)

      End If

      ' Text is measured wrapped at the full cell width. While it is taller than the cell and the
      ' size is still at least 7, the size drops by 2, e.g. 12, 10, 8, then 6, where the loop
      ' stops. Each temporary font is disposed and cellFont is kept.
      If content <> Nothing Then
        Dim f As Font = cellFont
        Dim s As SizeF
        s = g.MeasureString(content, f, cell_w)
        While (s.Height > cell_h And i_size >= 7)
          i_size -= 2
          If f IsNot cellFont Then f.Dispose()
          f = New Font(cellFont.Name, i_size, cellFont.Style)
          s = g.MeasureString(content, f, cell_w)
        End While

        g.DrawString(content, f, Brushes.Black, rectf, fm)
        If f IsNot cellFont Then f.Dispose()

      End If

      cellFont.Dispose()
      fm.Dispose()
      Return 1

    End If

  End Function

  ''' <summary>
  ''' Any character other than b, c or d, including a, returns the thinnest pen.
  ''' </summary>
  Private Function GetPenByChar(ByVal c As String) As Pen
    Select Case c
      Case "b" : Return penB
      Case "c" : Return penC
      Case "d" : Return penD
      Case Else : Return penA
    End Select
  End Function

  ''' <summary>
  ''' The type name loses its "barcode-" prefix and is uppercased. UPC-A content is left-padded with
  ''' zeros to 11 characters and EAN-13 to 12, e.g. "123" becomes "00000000123". Because content is
  ''' ByRef, the caller's variable receives the padded value.
  ''' </summary>
  Private Function CreateBarcode(ByVal tdtype As String, ByRef content As String, ByVal w As Integer, ByVal h As Integer, ByRef fn As Font) As Image
      Dim _tdtype As String = UCase(Trim(Replace(tdtype, "barcode-", "")))
      Dim codeFormat As ZXing.BarcodeFormat
      Select Case _tdtype
          Case "UPC-A"
              codeFormat = ZXing.BarcodeFormat.UPC_A
              Dim placeholderLength As Integer = 11 - content.Length
              If placeholderLength > 0 Then
                  Dim tmpCode$ = "00000000000"
                  Mid(tmpCode, placeholderLength + 1) = content
                  content = tmpCode
              End If
          Case "EAN-8"
              codeFormat = ZXing.BarcodeFormat.EAN_8
          Case "EAN-13"
              codeFormat = ZXing.BarcodeFormat.EAN_13
              Dim placeholderLength As Integer = 12 - content.Length
              If placeholderLength > 0 Then

                  Dim tmpCode$ = "000000000000"
                  Mid(tmpCode, placeholderLength + 1) = content
                  content = tmpCode
              End If
          Case "CODE-39"
              codeFormat = ZXing.BarcodeFormat.CODE_39
          Case "CODE-128"
              codeFormat = ZXing.BarcodeFormat.CODE_128
          Case "ITF"
              codeFormat = ZXing.BarcodeFormat.ITF
          Case "CODABAR"
              codeFormat = ZXing.BarcodeFormat.CODABAR
          Case "QR-CODE"
              codeFormat = ZXing.BarcodeFormat.QR_CODE
          Case Else
              Return Nothing
      End Select

      Dim img
      Try
          Dim writer = New ZXing.BarcodeWriter()
          Dim encOption = New ZXing.Common.EncodingOptions()
          ' With a font the renderer prints human-readable text in that font; without one the
          ' barcode is pure bars.
          encOption.PureBarcode = False
          encOption.Width = w
          encOption.Height = h
          If Not fn Is Nothing Then
              DirectCast(writer.Renderer, ZXing.Rendering.BitmapRenderer).TextFont = fn
          Else
              encOption.PureBarcode = True
          End If
          ' The UTF-8 character set hint governs how text is encoded for formats that accept it,
          ' such as QR codes.
          encOption.Hints.Add(ZXing.EncodeHintType.CHARACTER_SET, "UTF-8")
          writer.Format = codeFormat
          writer.Options = encOption
          img = writer.Write(content)
      Catch ex As Exception
          Return Nothing
      End Try
      If img Is Nothing Then
          Return Nothing
      Else
          Return DirectCast(img, Bitmap)
      End If

    End Function

#End Region

#Region "其他"


  ''' <summary>
  ''' Draws every cell on a single page; HasMorePages is never set, so printing always ends after
  ''' this page.
  ''' </summary>
  Private Sub TablePage_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles Me.PrintPage

    Dim g As Graphics = e.Graphics

    DrawPage(g)

  End Sub

  Private Sub TablePage_QueryPageSettings(ByVal sender As Object, ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs) Handles Me.QueryPageSettings

  End Sub

#End Region

End Class
