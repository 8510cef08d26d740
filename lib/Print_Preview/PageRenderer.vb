Imports System.Drawing.Drawing2D
Imports System.Xml

''' <summary>
''' Draws one page of a printout. A page is XML: each element is drawn in the order it comes,
''' measured in millimetres from the top-left corner of the page within PrintingMargin.
''' LINE (X1, Y1, X2, Y2), BOX / RECT / RECTANGLE (X, Y, WIDTH, HEIGHT, FILL) and PICTURE (its
''' text names an image of the printout) are shapes; any other element is a text (X, Y and, to
''' wrap, WIDTH and HEIGHT; FONT-NAME, FONT-SIZE, BOLD, ITALIC, UNDERLINE, ALIGN, COLOR), with BR
''' elements as line breaks. Elements holding other elements only group them.
''' </summary>
Friend Class PageRenderer

    ' Device pixels a millimetre. Everything is drawn in pixels: text placed on a millimetre page
    ' unit lands in the wrong place under Mono's GDI+.
    Private Shared _sngX As Single
    Private Shared _sngY As Single

    Friend Shared Sub DrawPage(ByVal g As Graphics, ByVal sPage As String, ByVal dicImages As IDictionary, ByVal sWatermark As String)
        g.PageUnit = GraphicsUnit.Pixel
        g.SmoothingMode = SmoothingMode.AntiAlias
        _sngX = CSng(g.DpiX / 25.4)
        _sngY = CSng(g.DpiY / 25.4)
        Dim stgState As GraphicsState = g.Save()
        g.TranslateTransform(CSng(PrintingMargin.Left) * _sngX, CSng(PrintingMargin.Top) * _sngY)
        Dim xmlPage As XmlDocument = LoadPage(sPage)
        If xmlPage IsNot Nothing AndAlso xmlPage.DocumentElement IsNot Nothing Then DrawChildren(g, xmlPage.DocumentElement, dicImages)
        g.Restore(stgState)
        If If(sWatermark, "") <> "" Then DrawWatermark(g, sWatermark)
    End Sub

    ''' <summary>A horizontal length or position attribute (millimetres) in pixels.</summary>
    Private Shared Function PX(ByVal xmlNode As XmlNode, ByVal sngDefault As Single, ByVal ParamArray sNames() As String) As Single
        Return Num(xmlNode, sngDefault, sNames) * _sngX
    End Function

    ''' <summary>A vertical length or position attribute (millimetres) in pixels.</summary>
    Private Shared Function PY(ByVal xmlNode As XmlNode, ByVal sngDefault As Single, ByVal ParamArray sNames() As String) As Single
        Return Num(xmlNode, sngDefault, sNames) * _sngY
    End Function

    Friend Shared Function LoadPage(ByVal sPage As String) As XmlDocument
        Dim xmlPage As New XmlDocument With {.XmlResolver = Nothing}
        Try
            xmlPage.LoadXml(sPage)
        Catch exXml As XmlException
            ' A page is usually a run of sibling elements
            xmlPage.LoadXml("<PAGE>" & sPage & "</PAGE>")
        End Try
        Return xmlPage
    End Function

    Private Shared Sub DrawChildren(ByVal g As Graphics, ByVal xmlParent As XmlNode, ByVal dicImages As IDictionary)
        For Each xmlNode As XmlNode In xmlParent.ChildNodes
            If xmlNode.NodeType <> XmlNodeType.Element Then Continue For
            Select Case xmlNode.Name.ToUpperInvariant
                Case "LINE" : DrawLine(g, xmlNode)
                Case "BOX", "RECT", "RECTANGLE" : DrawBox(g, xmlNode)
                Case "PICTURE" : DrawPicture(g, xmlNode, dicImages)
                Case "BR"
                Case Else
                    If IsText(xmlNode) Then
                        DrawText(g, xmlNode)
                    Else
                        DrawChildren(g, xmlNode, dicImages)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>True when the element holds only text and BR elements.</summary>
    Private Shared Function IsText(ByVal xmlNode As XmlNode) As Boolean
        For Each xmlChild As XmlNode In xmlNode.ChildNodes
            If xmlChild.NodeType = XmlNodeType.Element AndAlso xmlChild.Name.ToUpperInvariant <> "BR" Then Return False
        Next
        Return True
    End Function

    Private Shared Function TextOf(ByVal xmlNode As XmlNode) As String
        Dim stbText As New Text.StringBuilder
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
        For Each sName As String In sNames
            For Each xmlAttribute As XmlAttribute In xmlNode.Attributes
                If String.Equals(xmlAttribute.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return xmlAttribute.Value
            Next
        Next
        Return Nothing
    End Function

    Private Shared Function Num(ByVal xmlNode As XmlNode, ByVal dDefault As Single, ByVal ParamArray sNames() As String) As Single
        Dim sValue As String = Attr(xmlNode, sNames)
        If sValue Is Nothing OrElse sValue.Trim = "" Then Return dDefault
        Return CSng(Val(sValue))
    End Function

    Private Shared Function IsSet(ByVal sValue As String) As Boolean
        If sValue Is Nothing Then Return False
        Select Case sValue.Trim.ToUpperInvariant
            Case "1", "TRUE", "YES", "Y", "BOLD", "ITALIC", "UNDERLINE" : Return True
        End Select
        Return False
    End Function

    Private Shared Function ColourOf(ByVal sValue As String, ByVal clrDefault As Color) As Color
        If If(sValue, "").Trim = "" Then Return clrDefault
        Try
            Return ColorTranslator.FromHtml(sValue.Trim)
        Catch
            Return clrDefault
        End Try
    End Function

    Friend Shared Function FontOf(ByVal xmlNode As XmlNode) As Font
        Dim eStyle As FontStyle = FontStyle.Regular
        If IsSet(Attr(xmlNode, "BOLD")) OrElse String.Equals(Attr(xmlNode, "FONT-WEIGHT"), "BOLD", StringComparison.OrdinalIgnoreCase) Then eStyle = eStyle Or FontStyle.Bold
        Dim sFontStyle As String = If(Attr(xmlNode, "FONT-STYLE"), "").ToUpperInvariant
        If IsSet(Attr(xmlNode, "ITALIC")) OrElse sFontStyle.Contains("ITALIC") Then eStyle = eStyle Or FontStyle.Italic
        If IsSet(Attr(xmlNode, "UNDERLINE")) OrElse sFontStyle.Contains("UNDERLINE") Then eStyle = eStyle Or FontStyle.Underline
        If sFontStyle.Contains("BOLD") Then eStyle = eStyle Or FontStyle.Bold
        Dim sFontName As String = If(Attr(xmlNode, "FONT-NAME", "FONT-FAMILY", "FONT"), "Arial")
        Return New Font(sFontName, Math.Max(1, Num(xmlNode, 9, "FONT-SIZE")), eStyle, GraphicsUnit.Point)
    End Function

    Private Shared Sub DrawText(ByVal g As Graphics, ByVal xmlNode As XmlNode)
        Dim sText As String = TextOf(xmlNode)
        If sText = "" Then Exit Sub
        Using fntText As Font = FontOf(xmlNode), brsText As New SolidBrush(ColourOf(Attr(xmlNode, "COLOR", "COLOUR"), Color.Black)), sfmText As New StringFormat
            Select Case If(Attr(xmlNode, "ALIGN", "TEXT-ALIGN"), "").Trim.ToUpperInvariant
                Case "CENTER", "CENTRE" : sfmText.Alignment = StringAlignment.Center
                Case "RIGHT" : sfmText.Alignment = StringAlignment.Far
            End Select
            Dim sngX As Single = PX(xmlNode, 0, "X", "LEFT", "X1")
            Dim sngY As Single = PY(xmlNode, 0, "Y", "TOP", "Y1")
            Dim sngWidth As Single = PX(xmlNode, 0, "WIDTH")
            Dim sngHeight As Single = PY(xmlNode, 0, "HEIGHT")
            If sngWidth > 0 Then
                If sngHeight <= 0 Then sngHeight = 100000
                g.DrawString(sText, fntText, brsText, New RectangleF(sngX, sngY, sngWidth, sngHeight), sfmText)
            Else
                g.DrawString(sText, fntText, brsText, sngX, sngY, sfmText)
            End If
        End Using
    End Sub

    Private Shared Sub DrawLine(ByVal g As Graphics, ByVal xmlNode As XmlNode)
        Dim sngX1 As Single = Num(xmlNode, 0, "X1", "X")
        Dim sngY1 As Single = Num(xmlNode, 0, "Y1", "Y")
        Dim sngX2 As Single = Num(xmlNode, sngX1 + Num(xmlNode, 0, "WIDTH"), "X2")
        Dim sngY2 As Single = Num(xmlNode, sngY1 + Num(xmlNode, 0, "HEIGHT"), "Y2")
        sngX1 *= _sngX : sngX2 *= _sngX : sngY1 *= _sngY : sngY2 *= _sngY
        Using penLine As New Pen(ColourOf(Attr(xmlNode, "COLOR", "COLOUR"), Color.Black), PX(xmlNode, 0.2, "THICKNESS", "PEN-WIDTH"))
            g.DrawLine(penLine, sngX1, sngY1, sngX2, sngY2)
        End Using
    End Sub

    Private Shared Sub DrawBox(ByVal g As Graphics, ByVal xmlNode As XmlNode)
        Dim rctBox As New RectangleF(PX(xmlNode, 0, "X", "LEFT", "X1"), PY(xmlNode, 0, "Y", "TOP", "Y1"), PX(xmlNode, 0, "WIDTH"), PY(xmlNode, 0, "HEIGHT"))
        Dim sFill As String = Attr(xmlNode, "FILL", "BACKCOLOR", "BACKCOLOUR")
        If If(sFill, "") <> "" Then
            Using brsFill As New SolidBrush(ColourOf(sFill, Color.White))
                g.FillRectangle(brsFill, rctBox)
            End Using
        End If
        If Attr(xmlNode, "BORDER") <> "0" Then
            Using penBox As New Pen(ColourOf(Attr(xmlNode, "COLOR", "COLOUR"), Color.Black), PX(xmlNode, 0.2, "THICKNESS", "PEN-WIDTH"))
                g.DrawRectangle(penBox, rctBox.X, rctBox.Y, rctBox.Width, rctBox.Height)
            End Using
        End If
    End Sub

    Private Shared Sub DrawPicture(ByVal g As Graphics, ByVal xmlNode As XmlNode, ByVal dicImages As IDictionary)
        If dicImages Is Nothing Then Exit Sub
        Dim sName As String = xmlNode.InnerText.Trim
        Dim imgPicture As Image = TryCast(If(dicImages(sName), dicImages(sName.ToUpperInvariant)), Image)
        If imgPicture Is Nothing Then Exit Sub
        Dim sngWidth As Single = Num(xmlNode, CSng(imgPicture.Width * 25.4 / Math.Max(1, imgPicture.HorizontalResolution)), "WIDTH")
        Dim sngHeight As Single = Num(xmlNode, CSng(imgPicture.Height * 25.4 / Math.Max(1, imgPicture.VerticalResolution)), "HEIGHT")
        g.DrawImage(imgPicture, PX(xmlNode, 0, "X", "LEFT", "X1"), PY(xmlNode, 0, "Y", "TOP", "Y1"), sngWidth * _sngX, sngHeight * _sngY)
    End Sub

    Private Shared Sub DrawWatermark(ByVal g As Graphics, ByVal sWatermark As String)
        Dim rctPage As RectangleF = g.VisibleClipBounds
        Dim stgState As GraphicsState = g.Save()
        g.TranslateTransform(rctPage.X + rctPage.Width / 2, rctPage.Y + rctPage.Height / 2)
        g.RotateTransform(-45)
        Using fntMark As New Font("Arial", 60, FontStyle.Bold, GraphicsUnit.Point), brsMark As New SolidBrush(Color.FromArgb(60, Color.Gray)), sfmMark As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            g.DrawString(sWatermark, fntMark, brsMark, 0, 0, sfmMark)
        End Using
        g.Restore(stgState)
    End Sub

End Class
