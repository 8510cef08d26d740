' Renders a page description held as an XML string by walking its elements in document order and
' sending each to a drawing routine for lines, boxes, pictures or text. Each DrawPage entry point
' builds a renderer bound to either a GDI+ Graphics or a PDFsharp XGraphics with a per-axis
' millimetre scale, shifts the origin by the printing margin, draws the content, then restores the
' transform and lays an optional watermark over the whole page. Every drawing routine branches on
' which surface is set, so the two paths must be kept in step. Attr finds a value under any of
' several names, Num reads it as millimetres, and PX/PY scale it to drawing units.
Imports System.Drawing.Drawing2D
Imports System.Xml
Imports PdfSharp.Drawing

''' <summary>
''' Draws one page of a printout on a screen, printer or bitmap (a Graphics) or on a PDF page (an
''' XGraphics, on which its texts stay texts). A page is XML: each element is drawn in the order it
''' comes, measured in millimetres from the top-left corner of the page within PrintingMargin.
''' LINE (X1, Y1, X2, Y2), BOX / RECT / RECTANGLE (X, Y, WIDTH, HEIGHT, FILL) and PICTURE (its
''' text names an image of the printout) are shapes; any other element is a text (X, Y and, to
''' wrap, WIDTH and HEIGHT; FONT-NAME, FONT-SIZE, BOLD, ITALIC, UNDERLINE, ALIGN, COLOR), with BR
''' elements as line breaks. Elements holding other elements only group them.
''' </summary>
Friend Class PageRenderer

    ' One of the two is set
    Private ReadOnly _g As Graphics
    Private ReadOnly _xgr As XGraphics
    ' Units a millimetre: device pixels (or a printer's points) on a Graphics, where text placed on a
    ' millimetre page unit lands in the wrong place under Mono's GDI+; points on a PDF page.
    Private ReadOnly _sngX As Single
    Private ReadOnly _sngY As Single

    Shared Sub New()
        ' A font the machine lacks (no Arial outside Windows) is written in PDFsharp's own embedded
        ' font rather than failing the PDF
        PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver
    End Sub

    ''' <summary>
    ''' Private: only the DrawPage methods build a renderer, one per page drawn.
    ''' </summary>
    Private Sub New(ByVal g As Graphics, ByVal xgr As XGraphics, ByVal sngX As Single, ByVal sngY As Single)
        _g = g
        _xgr = xgr
        _sngX = sngX
        _sngY = sngY
    End Sub

    ''' <summary>
    ''' Draws in pixels on a bitmap or screen; a printer's page is drawn in points (eUnit), the one unit
    ''' in which Mono's printing places texts where the shapes go.
    ''' </summary>
    Friend Shared Sub DrawPage(ByVal g As Graphics, ByVal sPage As String, ByVal dicImages As IDictionary, ByVal sWatermark As String, Optional ByVal eUnit As GraphicsUnit = GraphicsUnit.Pixel)
        g.PageUnit = eUnit
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' Scale in units per millimetre: with points it is 72/25.4, about 2.835; with pixels on a
        ' 96 dpi screen it is 96/25.4, about 3.78, so X="10" lands about 37.8 pixels from the
        ' margin.
        Dim pgrPage As New PageRenderer(g, Nothing, CSng(If(eUnit = GraphicsUnit.Point, 72, g.DpiX) / 25.4), CSng(If(eUnit = GraphicsUnit.Point, 72, g.DpiY) / 25.4))
        ' The saved state is restored before the watermark, so the watermark is centred on the
        ' whole visible page rather than shifted by the margin.
        Dim stgState As GraphicsState = g.Save()
        g.TranslateTransform(CSng(PrintingMargin.Left) * pgrPage._sngX, CSng(PrintingMargin.Top) * pgrPage._sngY)
        pgrPage.DrawContent(sPage, dicImages)
        g.Restore(stgState)
        ' Drawn last so it lies over the page content.
        If If(sWatermark, "") <> "" Then pgrPage.DrawWatermark(sWatermark)
    End Sub

    Friend Shared Sub DrawPage(ByVal xgr As XGraphics, ByVal sPage As String, ByVal dicImages As IDictionary, ByVal sWatermark As String)
        ' XGraphics works in points, so one millimetre is 72/25.4 units on both axes.
        Dim pgrPage As New PageRenderer(Nothing, xgr, CSng(72 / 25.4), CSng(72 / 25.4))
        Dim xgsState As XGraphicsState = xgr.Save()
        xgr.TranslateTransform(PrintingMargin.Left * pgrPage._sngX, PrintingMargin.Top * pgrPage._sngY)
        pgrPage.DrawContent(sPage, dicImages)
        xgr.Restore(xgsState)
        If If(sWatermark, "") <> "" Then pgrPage.DrawWatermark(sWatermark)
    End Sub

    Private Sub DrawContent(ByVal sPage As String, ByVal dicImages As IDictionary)
        Dim xmlPage As XmlDocument = LoadPage(sPage)
        If xmlPage IsNot Nothing AndAlso xmlPage.DocumentElement IsNot Nothing Then DrawChildren(xmlPage.DocumentElement, dicImages)
    End Sub

    ''' <summary>A horizontal length or position attribute (millimetres) in drawing units.</summary>
    Private Function PX(ByVal xmlNode As XmlNode, ByVal sngDefault As Single, ByVal ParamArray sNames() As String) As Single
        Return Num(xmlNode, sngDefault, sNames) * _sngX
    End Function

    ''' <summary>A vertical length or position attribute (millimetres) in drawing units.</summary>
    Private Function PY(ByVal xmlNode As XmlNode, ByVal sngDefault As Single, ByVal ParamArray sNames() As String) As Single
        Return Num(xmlNode, sngDefault, sNames) * _sngY
    End Function

    Friend Shared Function LoadPage(ByVal sPage As String) As XmlDocument
        ' With no resolver, no external DTDs or entities are fetched while parsing the page.
        Dim xmlPage As New XmlDocument With {.XmlResolver = Nothing}
        Try
            ' A page with several top-level elements is not a well-formed document; wrapping it in
            ' one PAGE root lets it parse, and a page that still fails throws from the second
            ' LoadXml.
            xmlPage.LoadXml(sPage)
        Catch exXml As XmlException
            ' A page is usually a run of sibling elements
            xmlPage.LoadXml("<PAGE>" & sPage & "</PAGE>")
        End Try
        Return xmlPage
    End Function

    Private Sub DrawChildren(ByVal xmlParent As XmlNode, ByVal dicImages As IDictionary)
        ' Text and comment nodes directly under a group are skipped; only elements draw anything.
        For Each xmlNode As XmlNode In xmlParent.ChildNodes
            If xmlNode.NodeType <> XmlNodeType.Element Then Continue For
            Select Case xmlNode.Name.ToUpperInvariant
                Case "LINE" : DrawLine(xmlNode)
                Case "BOX", "RECT", "RECTANGLE" : DrawBox(xmlNode)
                Case "PICTURE" : DrawPicture(xmlNode, dicImages)
                ' A BR outside a text element draws nothing.
                Case "BR"
                Case Else
                    ' An element holding only text and BR elements is drawn as one text; any other
                    ' element is treated as a group and its children are drawn in turn.
                    If IsText(xmlNode) Then
                        DrawText(xmlNode)
                    Else
                        DrawChildren(xmlNode, dicImages)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>True when the element holds only text and BR elements.</summary>
    Private Shared Function IsText(ByVal xmlNode As XmlNode) As Boolean
        ' An element with no children also counts as text; DrawText then exits because its text is
        ' empty.
        For Each xmlChild As XmlNode In xmlNode.ChildNodes
            If xmlChild.NodeType = XmlNodeType.Element AndAlso xmlChild.Name.ToUpperInvariant <> "BR" Then Return False
        Next
        Return True
    End Function

    Private Shared Function TextOf(ByVal xmlNode As XmlNode) As String
        Dim stbText As New Text.StringBuilder
        ' Each BR child becomes a CRLF, so "<T>A<BR/>B</T>" gives "A", CRLF, "B"; the PDF path
        ' splits on these, while GDI+ breaks lines on them itself.
        For Each xmlChild As XmlNode In xmlNode.ChildNodes
            If xmlChild.NodeType = XmlNodeType.Element Then
                stbText.Append(vbCrLf)
            Else
                stbText.Append(xmlChild.Value)
            End If
        Next
        Return stbText.ToString
    End Function

    Private Shared Function Attr(ByVal xmlNode As XmlNode, ByVal ParamArray sNames() As String) As String
        ' Names are tried in the order given and matched without regard to case, so when both LEFT
        ' and X1 are present, Attr(node, "X", "LEFT", "X1") returns LEFT.
        For Each sName As String In sNames
            For Each xmlAttribute As XmlAttribute In xmlNode.Attributes
                If String.Equals(xmlAttribute.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return xmlAttribute.Value
            Next
        Next
        Return Nothing
    End Function

    Private Shared Function Num(ByVal xmlNode As XmlNode, ByVal sngDefault As Single, ByVal ParamArray sNames() As String) As Single
        Dim sValue As String = Attr(xmlNode, sNames)
        If sValue Is Nothing OrElse sValue.Trim = "" Then Return sngDefault
        ' Val reads only the leading number and ignores what follows, so "12.5mm" gives 12.5 and
        ' "abc" gives 0 rather than the default.
        Return CSng(Val(sValue))
    End Function

    Private Shared Function IsSet(ByVal sValue As String) As Boolean
        If sValue Is Nothing Then Return False
        Select Case sValue.Trim.ToUpperInvariant
            ' The style words are accepted so that BOLD="bold" or ITALIC="italic" work as well as
            ' "1" or "true".
            Case "1", "TRUE", "YES", "Y", "BOLD", "ITALIC", "UNDERLINE" : Return True
        End Select
        Return False
    End Function

    Private Shared Function ColourOf(ByVal sValue As String, ByVal clrDefault As Color) As Color
        If If(sValue, "").Trim = "" Then Return clrDefault
        Try
            ' FromHtml accepts forms such as "#FF0000" or a colour name; anything it rejects falls
            ' back to the default.
            Return ColorTranslator.FromHtml(sValue.Trim)
        Catch
            Return clrDefault
        End Try
    End Function

    Private Shared Function XColourOf(ByVal clrColour As Color) As XColor
        ' ToArgb carries the alpha channel, so translucent colours stay translucent in the PDF.
        Return XColor.FromArgb(clrColour.ToArgb)
    End Function

    ''' <summary>The element's font; sFontName gets the name asked for (the Font may stand in another for it).</summary>
    Friend Shared Function FontOf(ByVal xmlNode As XmlNode, ByRef sFontName As String) As Font
        Dim eStyle As FontStyle = FontStyle.Regular
        ' Bold comes from a BOLD flag, FONT-WEIGHT equal to "bold", or a FONT-STYLE containing
        ' BOLD (line below), so FONT-STYLE="bold italic" sets both styles.
        If IsSet(Attr(xmlNode, "BOLD")) OrElse String.Equals(Attr(xmlNode, "FONT-WEIGHT"), "BOLD", StringComparison.OrdinalIgnoreCase) Then eStyle = eStyle Or FontStyle.Bold
        Dim sFontStyle As String = If(Attr(xmlNode, "FONT-STYLE"), "").ToUpperInvariant
        If IsSet(Attr(xmlNode, "ITALIC")) OrElse sFontStyle.Contains("ITALIC") Then eStyle = eStyle Or FontStyle.Italic
        If IsSet(Attr(xmlNode, "UNDERLINE")) OrElse sFontStyle.Contains("UNDERLINE") Then eStyle = eStyle Or FontStyle.Underline
        If sFontStyle.Contains("BOLD") Then eStyle = eStyle Or FontStyle.Bold
        ' The requested name is handed back so the PDF path builds its XFont from it rather than
        ' from whatever family GDI+ substituted.
        sFontName = If(Attr(xmlNode, "FONT-NAME", "FONT-FAMILY", "FONT"), "Arial")
        ' Size defaults to 9 and is at least 1; it is in points, so it does not change with the
        ' Graphics page unit.
        Return New Font(sFontName, Math.Max(1, Num(xmlNode, 9, "FONT-SIZE")), eStyle, GraphicsUnit.Point)
    End Function

    Private Sub DrawText(ByVal xmlNode As XmlNode)
        Dim sText As String = TextOf(xmlNode)
        If sText = "" Then Exit Sub
        Dim sFontName As String = ""
        Using fntText As Font = FontOf(xmlNode, sFontName), sfmText As New StringFormat
            Dim clrText As Color = ColourOf(Attr(xmlNode, "COLOR", "COLOUR"), Color.Black)
            Select Case If(Attr(xmlNode, "ALIGN", "TEXT-ALIGN"), "").Trim.ToUpperInvariant
                Case "CENTER", "CENTRE" : sfmText.Alignment = StringAlignment.Center
                Case "RIGHT" : sfmText.Alignment = StringAlignment.Far
            End Select
            Dim sngX As Single = PX(xmlNode, 0, "X", "LEFT", "X1")
            Dim sngY As Single = PY(xmlNode, 0, "Y", "TOP", "Y1")
            Dim sngWidth As Single = PX(xmlNode, 0, "WIDTH")
            Dim sngHeight As Single = PY(xmlNode, 0, "HEIGHT")
            ' A width with no height gets an effectively unbounded height, so the text wraps
            ' within the width without being clipped at the bottom.
            If sngWidth > 0 AndAlso sngHeight <= 0 Then sngHeight = 100000
            If _xgr IsNot Nothing Then
                Dim xfnText As New XFont(sFontName, fntText.SizeInPoints, CType(fntText.Style, XFontStyleEx))
                Dim xbrText As New XSolidBrush(XColourOf(clrText))
                If sngWidth > 0 Then
                    Dim xtfText As New Layout.XTextFormatter(_xgr)
                    ' Indexed by StringAlignment, whose Near, Center and Far are 0, 1 and 2,
                    ' matching the left, centre and right entries.
                    xtfText.Alignment = {Layout.XParagraphAlignment.Left, Layout.XParagraphAlignment.Center, Layout.XParagraphAlignment.Right}(sfmText.Alignment)
                    xtfText.DrawString(sText, xfnText, xbrText, New XRect(sngX, sngY, sngWidth, sngHeight))
                Else
                    Dim xsfLine As XStringFormat = {XStringFormats.TopLeft, XStringFormats.TopCenter, XStringFormats.TopRight}(sfmText.Alignment)
                    ' XGraphics.DrawString does not break lines, so each CRLF-separated line is
                    ' drawn separately, stepping down one font height each time.
                    For Each sLine As String In Split(sText, vbCrLf)
                        _xgr.DrawString(sLine, xfnText, xbrText, New XRect(sngX, sngY, 0, 0), xsfLine)
                        sngY += CSng(xfnText.GetHeight)
                    Next
                End If
            Else
                Using brsText As New SolidBrush(clrText)
                    If sngWidth > 0 Then
                        _g.DrawString(sText, fntText, brsText, New RectangleF(sngX, sngY, sngWidth, sngHeight), sfmText)
                    Else
                        ' With no width the alignment is taken about X: centred text is centred on
                        ' it and right-aligned text ends at it, as the zero-width PDF rectangle
                        ' does.
                        _g.DrawString(sText, fntText, brsText, sngX, sngY, sfmText)
                    End If
                End Using
            End If
        End Using
    End Sub

    Private Sub DrawLine(ByVal xmlNode As XmlNode)
        Dim sngX1 As Single = Num(xmlNode, 0, "X1", "X")
        Dim sngY1 As Single = Num(xmlNode, 0, "Y1", "Y")
        ' X2 and Y2 default to the start plus WIDTH and HEIGHT, so a rule can be written as X, Y,
        ' WIDTH; all four stay in millimetres until the next line scales them.
        Dim sngX2 As Single = Num(xmlNode, sngX1 + Num(xmlNode, 0, "WIDTH"), "X2")
        Dim sngY2 As Single = Num(xmlNode, sngY1 + Num(xmlNode, 0, "HEIGHT"), "Y2")
        sngX1 *= _sngX : sngX2 *= _sngX : sngY1 *= _sngY : sngY2 *= _sngY
        Dim clrLine As Color = ColourOf(Attr(xmlNode, "COLOR", "COLOUR"), Color.Black)
        If _xgr IsNot Nothing Then
            ' Pen width defaults to 0.2 mm and is scaled by the horizontal factor on both axes.
            _xgr.DrawLine(New XPen(XColourOf(clrLine), PX(xmlNode, 0.2, "THICKNESS", "PEN-WIDTH")), sngX1, sngY1, sngX2, sngY2)
        Else
            Using penLine As New Pen(clrLine, PX(xmlNode, 0.2, "THICKNESS", "PEN-WIDTH"))
                _g.DrawLine(penLine, sngX1, sngY1, sngX2, sngY2)
            End Using
        End If
    End Sub

    Private Sub DrawBox(ByVal xmlNode As XmlNode)
        Dim rctBox As New RectangleF(PX(xmlNode, 0, "X", "LEFT", "X1"), PY(xmlNode, 0, "Y", "TOP", "Y1"), PX(xmlNode, 0, "WIDTH"), PY(xmlNode, 0, "HEIGHT"))
        Dim sFill As String = Attr(xmlNode, "FILL", "BACKCOLOR", "BACKCOLOUR")
        ' The fill is drawn before the border so the border stays visible on top; an unreadable
        ' fill colour becomes white.
        If If(sFill, "") <> "" Then
            If _xgr IsNot Nothing Then
                _xgr.DrawRectangle(New XSolidBrush(XColourOf(ColourOf(sFill, Color.White))), rctBox.X, rctBox.Y, rctBox.Width, rctBox.Height)
            Else
                Using brsFill As New SolidBrush(ColourOf(sFill, Color.White))
                    _g.FillRectangle(brsFill, rctBox)
                End Using
            End If
        End If
        ' An absent BORDER attribute is Nothing, not "0", so a box has a border unless BORDER="0".
        If Attr(xmlNode, "BORDER") <> "0" Then
            Dim clrBorder As Color = ColourOf(Attr(xmlNode, "COLOR", "COLOUR"), Color.Black)
            If _xgr IsNot Nothing Then
                _xgr.DrawRectangle(New XPen(XColourOf(clrBorder), PX(xmlNode, 0.2, "THICKNESS", "PEN-WIDTH")), rctBox.X, rctBox.Y, rctBox.Width, rctBox.Height)
            Else
                Using penBox As New Pen(clrBorder, PX(xmlNode, 0.2, "THICKNESS", "PEN-WIDTH"))
                    _g.DrawRectangle(penBox, rctBox.X, rctBox.Y, rctBox.Width, rctBox.Height)
                End Using
            End If
        End If
    End Sub

    Private Sub DrawPicture(ByVal xmlNode As XmlNode, ByVal dicImages As IDictionary)
        If dicImages Is Nothing Then Exit Sub
        Dim sName As String = xmlNode.InnerText.Trim
        ' The name is tried as written and then in upper case; a missing key yields Nothing from
        ' the IDictionary indexer.
        Dim imgPicture As Image = TryCast(If(dicImages(sName), dicImages(sName.ToUpperInvariant)), Image)
        If imgPicture Is Nothing Then Exit Sub
        ' Without WIDTH or HEIGHT the image keeps its natural size: 300 pixels at 96 dpi is 300 ×
        ' 25.4 / 96 = 79.375 mm. A missing resolution counts as 1, and giving only one of the two
        ' does not keep the aspect ratio.
        Dim sngWidth As Single = Num(xmlNode, CSng(imgPicture.Width * 25.4 / Math.Max(1, imgPicture.HorizontalResolution)), "WIDTH")
        Dim sngHeight As Single = Num(xmlNode, CSng(imgPicture.Height * 25.4 / Math.Max(1, imgPicture.VerticalResolution)), "HEIGHT")
        If _xgr IsNot Nothing Then
            Using mstImage As New IO.MemoryStream
                ' The image is re-encoded as PNG in memory because XImage is built here from a
                ' stream.
                imgPicture.Save(mstImage, Imaging.ImageFormat.Png)
                mstImage.Position = 0
                Using ximPicture As XImage = XImage.FromStream(mstImage)
                    _xgr.DrawImage(ximPicture, PX(xmlNode, 0, "X", "LEFT", "X1"), PY(xmlNode, 0, "Y", "TOP", "Y1"), sngWidth * _sngX, sngHeight * _sngY)
                End Using
            End Using
        Else
            _g.DrawImage(imgPicture, PX(xmlNode, 0, "X", "LEFT", "X1"), PY(xmlNode, 0, "Y", "TOP", "Y1"), sngWidth * _sngX, sngHeight * _sngY)
        End If
    End Sub

    Private Sub DrawWatermark(ByVal sWatermark As String)
        ' Alpha 60 of 255 keeps the mark faint enough to read the page through it.
        Dim clrMark As Color = Color.FromArgb(60, Color.Gray)
        If _xgr IsNot Nothing Then
            Dim xgsState As XGraphicsState = _xgr.Save()
            ' Centred on the page size in points; the -45 degree turn makes the text rise from
            ' lower left to upper right.
            _xgr.TranslateTransform(_xgr.PageSize.Width / 2, _xgr.PageSize.Height / 2)
            _xgr.RotateTransform(-45)
            _xgr.DrawString(sWatermark, New XFont("Arial", 60, XFontStyleEx.Bold), New XSolidBrush(XColourOf(clrMark)), 0, 0, XStringFormats.Center)
            _xgr.Restore(xgsState)
            Exit Sub
        End If
        ' The visible clip bounds, in the current page unit, stand for the page on a Graphics.
        Dim rctPage As RectangleF = _g.VisibleClipBounds
        Dim stgState As GraphicsState = _g.Save()
        _g.TranslateTransform(rctPage.X + rctPage.Width / 2, rctPage.Y + rctPage.Height / 2)
        _g.RotateTransform(-45)
        Using fntMark As New Font("Arial", 60, FontStyle.Bold, GraphicsUnit.Point), brsMark As New SolidBrush(clrMark), sfmMark As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            _g.DrawString(sWatermark, fntMark, brsMark, 0, 0, sfmMark)
        End Using
        _g.Restore(stgState)
    End Sub

End Class
