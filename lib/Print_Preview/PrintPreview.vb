Imports System.Drawing.Printing
Imports System.IO

''' <summary>
''' Shows, prints and exports printouts. A printout is an array of pages (see PageRenderer) or a
''' report: its XML with %Column% markers filled from the rows of the report's first table (see
''' ReportPages). Errors are kept in ErrorException for the caller; unless SuppressErrors is set
''' they are also shown.
''' </summary>
Public Class PrintPreview

    Public Shared Property ErrorException As Exception
    Public Shared Property SuppressErrors As Boolean

    ''' <summary>The superuser may edit each page's XML before the preview shows it.</summary>
    Public Property EditingMode As Boolean
    ''' <summary>Drawn across every page when set.</summary>
    Public Property WatermarkText As String = ""
    ''' <summary>The copies and collation chosen in ShowPrintDialogLANTAVIAForms.</summary>
    Public Property LANTAVIAFormsNumberOfCopiesToPrint As Long = 1
    Public Property LANTAVIAFormsCollateCopies As Boolean

    Private ReadOnly _bSilent As Boolean

    ''' <summary>bSilent: no window or message is shown (unattended printing).</summary>
    Public Sub New(ByVal bSilent As Boolean)
        _bSilent = bSilent
    End Sub

#Region "Preview"

    ''' <summary>
    ''' Shows the pages in frmPrintPreview, whose buttons print them (the printer picked in the print
    ''' dialog) or export them to PDF (see ExportPDF).
    ''' </summary>
    Public Sub PrintPreview(ByVal sPages() As String, ByVal oParent As Object, ByVal dicImages As IDictionary, Optional ByVal typOptions As PrintingOptions = Nothing)
        Try
            If _bSilent OrElse sPages Is Nothing OrElse sPages.Length = 0 Then Exit Sub
            If EditingMode Then sPages = EditPages(sPages, TryCast(oParent, IWin32Window))
            Using frmPreview As New frmPrintPreview(Me, sPages, dicImages, typOptions)
                Dim wndOwner As IWin32Window = TryCast(oParent, IWin32Window)
                If wndOwner IsNot Nothing Then
                    frmPreview.ShowDialog(wndOwner)
                Else
                    frmPreview.ShowDialog()
                End If
            End Using
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Public Sub PrintPreview(ByVal sReportXML As String, ByVal dtsReport As DataSet, ByVal oParent As Object, ByVal dicImages As IDictionary, ByVal typOptions As PrintingOptions)
        PrintPreview(ReportPages(sReportXML, dtsReport), oParent, dicImages, typOptions)
    End Sub

    Public Sub PrintPreview(ByVal typPrintInfo As LANTAVIA.Entities.cls_PrintingInfo_Multiple)
        Dim dicImages As Hashtable = Nothing
        PrintPreview(MultiplePages(typPrintInfo, dicImages), typPrintInfo.ParentObject_Optional, dicImages, Nothing)
    End Sub

#End Region

#Region "Printer"

    Public Sub PrintToPrinter(ByVal sPages() As String, ByVal oParent As Object, ByVal pstSettings As PrinterSettings, ByVal dicImages As IDictionary)
        Try
            If sPages Is Nothing OrElse sPages.Length = 0 Then Exit Sub
            Using pdcDocument As PrintDocument = CreateDocument(sPages, dicImages, pstSettings)
                pdcDocument.Print()
            End Using
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>Prints the pages; with bShowDialog the user picks the printer first.</summary>
    Public Sub PrintToPrinter(ByVal sPages() As String, ByVal oParent As Object, ByVal dicImages As IDictionary, ByVal bShowDialog As Boolean)
        Dim pstSettings As New PrinterSettings
        If bShowDialog AndAlso ShowPrintDialog(pstSettings) <> DialogResult.OK Then Exit Sub
        PrintToPrinter(sPages, oParent, pstSettings, dicImages)
    End Sub

    Public Sub PrintToPrinter(ByVal sReportXML As String, ByVal dtsReport As DataSet, ByVal dicImages As IDictionary, ByVal pstSettings As PrinterSettings)
        PrintToPrinter(ReportPages(sReportXML, dtsReport), Nothing, pstSettings, dicImages)
    End Sub

    Public Sub PrintToPrinter(ByVal typPrintInfo As LANTAVIA.Entities.cls_PrintingInfo_Multiple, ByVal pstSettings As PrinterSettings)
        Dim dicImages As Hashtable = Nothing
        PrintToPrinter(MultiplePages(typPrintInfo, dicImages), typPrintInfo.ParentObject_Optional, pstSettings, dicImages)
    End Sub

    Public Function ShowPrintDialog(ByVal pstSettings As PrinterSettings) As DialogResult
        Try
            If _bSilent Then Return DialogResult.Cancel
            Using dlgPrint As New PrintDialog
                dlgPrint.PrinterSettings = pstSettings
                dlgPrint.UseEXDialog = True
                Return dlgPrint.ShowDialog()
            End Using
        Catch ex As Exception
            ReportError(ex)
            Return DialogResult.Cancel
        End Try
    End Function

    ''' <summary>As ShowPrintDialog, keeping the copies and collation chosen for the LANTAVIA forms.</summary>
    Public Function ShowPrintDialogLANTAVIAForms(ByVal pstSettings As PrinterSettings) As DialogResult
        Dim dlgResult As DialogResult = ShowPrintDialog(pstSettings)
        If dlgResult = DialogResult.OK Then
            LANTAVIAFormsNumberOfCopiesToPrint = pstSettings.Copies
            LANTAVIAFormsCollateCopies = pstSettings.Collate
        End If
        Return dlgResult
    End Function

#End Region

#Region "Files"

    Public Sub PrintToPDF(ByVal sPathAndFile As String, ByVal sPages() As String, ByVal oParent As Object, ByVal dicImages As IDictionary, Optional ByVal typOptions As PrintingOptions = Nothing)
        Try
            Using fstPDF As New FileStream(sPathAndFile, FileMode.Create, FileAccess.Write)
                WritePDF(sPages, dicImages, fstPDF)
            End Using
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Public Sub PrintToPDF(ByVal sReportXML As String, ByVal dtsReport As DataSet, ByVal oParent As Object, ByVal dicImages As IDictionary, ByVal sPathAndFile As String)
        PrintToPDF(sPathAndFile, ReportPages(sReportXML, dtsReport), oParent, dicImages)
    End Sub

    ''' <summary>
    ''' The preview's export: writes the pages as a PDF named by typOptions.ExportOptions (Filename in
    ''' FilePath; the preview's title and the time in the user's documents when they are not given),
    ''' asking first with a Save As dialog when ShowSaveAsDialogBeforeExport is set. Returns the file
    ''' written, "" when the user cancelled or it failed.
    ''' </summary>
    Friend Function ExportPDF(ByVal sPages() As String, ByVal dicImages As IDictionary, ByVal typOptions As PrintingOptions, ByVal sTitle As String, ByVal wndOwner As IWin32Window) As String
        Dim typExport As PrintingOptions.ExportSettings = If(typOptions, New PrintingOptions).ExportOptions
        Dim sFolder As String = If(typExport.FilePath, "")
        If sFolder = "" Then sFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim sFile As String = If(typExport.Filename, "")
        If sFile = "" Then sFile = sTitle & " " & Now.ToString("yyyyMMdd HHmmss")
        If Not sFile.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then sFile &= ".pdf"
        Dim sPathAndFile As String = Path.Combine(sFolder, sFile)
        If typExport.ShowSaveAsDialogBeforeExport Then
            Using dlgSave As New SaveFileDialog With {.InitialDirectory = sFolder, .FileName = sFile, .Filter = "PDF (*.pdf)|*.pdf"}
                If dlgSave.ShowDialog(wndOwner) <> DialogResult.OK Then Return ""
                sPathAndFile = dlgSave.FileName
            End Using
        End If
        ErrorException = Nothing
        PrintToPDF(sPathAndFile, sPages, wndOwner, dicImages, typOptions)
        Return If(ErrorException Is Nothing, sPathAndFile, "")
    End Function

    Public Function PrintToStream(ByVal eType As EnumExportType, ByVal sPages() As String, ByVal oParent As Object, ByVal dicImages As IDictionary, ByVal typOptions As PrintingOptions) As MemoryStream
        Dim mstResult As New MemoryStream
        PrintTo(eType, sPages, oParent, dicImages, "", mstResult, typOptions)
        Return mstResult
    End Function

    ''' <summary>Writes the pages as eType to sPathAndFile, or to mstStream when no file is named.</summary>
    Public Sub PrintTo(ByVal eType As EnumExportType, ByVal sPages() As String, ByVal oParent As Object, ByVal dicImages As IDictionary, ByVal sPathAndFile As String, ByRef mstStream As MemoryStream, ByVal typOptions As PrintingOptions)
        Try
            If mstStream Is Nothing Then mstStream = New MemoryStream
            Dim stmTarget As Stream = mstStream
            If If(sPathAndFile, "") <> "" Then stmTarget = New FileStream(sPathAndFile, FileMode.Create, FileAccess.Write)
            Try
                If eType = EnumExportType.PNG Then
                    Using bmpPage As Bitmap = RenderPage(sPages(0), dicImages)
                        bmpPage.Save(stmTarget, Imaging.ImageFormat.Png)
                    End Using
                Else
                    WritePDF(sPages, dicImages, stmTarget)
                End If
            Finally
                If stmTarget IsNot mstStream Then stmTarget.Dispose()
            End Try
            mstStream.Position = 0
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Public Sub PrintTo(ByVal eType As EnumExportType, ByVal sReportXML As String, ByVal dtsReport As DataSet, ByVal oParent As Object, ByVal dicImages As IDictionary, ByVal sPathAndFile As String, ByRef mstStream As MemoryStream, ByVal typOptions As PrintingOptions)
        PrintTo(eType, ReportPages(sReportXML, dtsReport), oParent, dicImages, sPathAndFile, mstStream, typOptions)
    End Sub

    ''' <summary>Writes all the reports of typPrintInfo into one PDF file.</summary>
    Public Sub ExportTo(ByVal typPrintInfo As LANTAVIA.Entities.cls_PrintingInfo_Multiple, ByVal sPathAndFile As String)
        Dim dicImages As Hashtable = Nothing
        PrintToPDF(sPathAndFile, MultiplePages(typPrintInfo, dicImages), typPrintInfo.ParentObject_Optional, dicImages)
    End Sub

#End Region

#Region "Rendering"

    ''' <summary>Shows each page's XML in an editor; the edited pages are returned (the given ones when cancelled).</summary>
    Private Shared Function EditPages(ByVal sPages() As String, ByVal wndOwner As IWin32Window) As String()
        Using frmEdit As New Form, tabPages As New TabControl, btnOK As New Button, pnlButtons As New Panel
            frmEdit.Text = "Page Layout"
            frmEdit.Size = New Size(800, 600)
            frmEdit.StartPosition = FormStartPosition.CenterParent
            tabPages.Dock = DockStyle.Fill
            For i As Integer = 0 To sPages.Length - 1
                Dim tpgPage As New TabPage("Page " & (i + 1))
                tpgPage.Controls.Add(New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill, .Text = sPages(i)})
                tabPages.TabPages.Add(tpgPage)
            Next
            btnOK.Text = "OK"
            btnOK.DialogResult = DialogResult.OK
            btnOK.Dock = DockStyle.Right
            pnlButtons.Height = 30
            pnlButtons.Dock = DockStyle.Bottom
            pnlButtons.Controls.Add(btnOK)
            frmEdit.Controls.Add(tabPages)
            frmEdit.Controls.Add(pnlButtons)
            frmEdit.AcceptButton = btnOK
            If frmEdit.ShowDialog(wndOwner) <> DialogResult.OK Then Return sPages
            Dim sEdited(sPages.Length - 1) As String
            For i As Integer = 0 To sPages.Length - 1
                sEdited(i) = tabPages.TabPages(i).Controls(0).Text
            Next
            Return sEdited
        End Using
    End Function

    Private Function CreateDocument(ByVal sPages() As String, ByVal dicImages As IDictionary, ByVal pstSettings As PrinterSettings) As PrintDocument
        Dim pdcDocument As New PrintDocument
        If pstSettings IsNot Nothing Then pdcDocument.PrinterSettings = pstSettings
        Dim iNextPage As Integer = 0
        AddHandler pdcDocument.BeginPrint, Sub(sender As Object, e As PrintEventArgs) iNextPage = 0
        AddHandler pdcDocument.PrintPage, Sub(sender As Object, e As PrintPageEventArgs)
                                              PageRenderer.DrawPage(e.Graphics, sPages(iNextPage), dicImages, WatermarkText, GraphicsUnit.Point)
                                              iNextPage += 1
                                              e.HasMorePages = iNextPage < sPages.Length
                                          End Sub
        Return pdcDocument
    End Function

    ''' <summary>An A4 page drawn at iDPI dots an inch (150 unless given).</summary>
    Friend Function RenderPage(ByVal sPage As String, ByVal dicImages As IDictionary, Optional ByVal iDPI As Integer = 150) As Bitmap
        Dim bmpPage As New Bitmap(CInt(210 / 25.4 * iDPI), CInt(297 / 25.4 * iDPI))
        bmpPage.SetResolution(iDPI, iDPI)
        Using g As Graphics = Graphics.FromImage(bmpPage)
            g.Clear(Color.White)
            PageRenderer.DrawPage(g, sPage, dicImages, WatermarkText)
        End Using
        Return bmpPage
    End Function

    ''' <summary>A4 pages with their texts written as texts.</summary>
    Private Sub WritePDF(ByVal sPages() As String, ByVal dicImages As IDictionary, ByVal stmTarget As Stream)
        Using pdfDocument As New PdfSharp.Pdf.PdfDocument
            For Each sPage As String In sPages
                Dim pdfPage As PdfSharp.Pdf.PdfPage = pdfDocument.AddPage()
                pdfPage.Width = PdfSharp.Drawing.XUnit.FromMillimeter(210)
                pdfPage.Height = PdfSharp.Drawing.XUnit.FromMillimeter(297)
                Using xgrPage As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(pdfPage)
                    PageRenderer.DrawPage(xgrPage, sPage, dicImages, WatermarkText)
                End Using
            Next
            pdfDocument.Save(stmTarget, False)
        End Using
    End Sub

    ''' <summary>
    ''' The pages of a report, its %Column% markers filled from the rows of its first table. A report
    ''' whose root holds a BODY is a list: each page holds the rest of the report (its HEADER and FOOTER,
    ''' filled from the page's first row) and the BODY once a row, each row lower by the BODY's HEIGHT
    ''' (5 mm when it has none), as many rows as fit above the FOOTER; with no rows it is one page, its
    ''' markers blank. Any other report is one page a row.
    ''' </summary>
    Private Shared Function ReportPages(ByVal sReportXML As String, ByVal dtsReport As DataSet) As String()
        Dim lstPages As New List(Of String)
        If dtsReport Is Nothing OrElse dtsReport.Tables.Count = 0 Then Return {sReportXML}
        Dim drwRows() As DataRow = dtsReport.Tables(0).Select()
        Dim xmlReport As Xml.XmlDocument = PageRenderer.LoadPage(sReportXML)
        Dim xmlBody As Xml.XmlElement = xmlReport.DocumentElement("BODY")
        If xmlBody Is Nothing Then
            If drwRows.Length = 0 Then Return {sReportXML}
            For Each drwRow As DataRow In drwRows
                lstPages.Add(FillMarkers(sReportXML, drwRow))
            Next
            Return lstPages.ToArray
        End If
        If drwRows.Length = 0 Then
            xmlBody.RemoveAll()
            Return {FillMarkers(xmlReport.OuterXml, dtsReport.Tables(0).NewRow)}
        End If
        Dim sngRowHeight As Single = If(xmlBody.GetAttribute("HEIGHT") <> "", CSng(Val(xmlBody.GetAttribute("HEIGHT"))), 5)
        Dim sngFooterTop As Single = If(xmlReport.DocumentElement("FOOTER") Is Nothing, CSng(297 - PrintingMargin.Top - PrintingMargin.Bottom), TopOf(xmlReport.DocumentElement("FOOTER"), 297))
        Dim iRowsPerPage As Integer = Math.Max(1, CInt(Math.Floor((sngFooterTop - TopOf(xmlBody, 0)) / sngRowHeight)))
        Dim sBody As String = xmlBody.InnerXml
        For iFirst As Integer = 0 To drwRows.Length - 1 Step iRowsPerPage
            xmlBody.RemoveAll()
            For iRow As Integer = iFirst To Math.Min(iFirst + iRowsPerPage, drwRows.Length) - 1
                Dim xmlRow As Xml.XmlElement = xmlReport.CreateElement("ROW")
                xmlRow.InnerXml = FillMarkers(sBody, drwRows(iRow))
                For Each xmlAttribute As Xml.XmlAttribute In xmlRow.SelectNodes("descendant::*/@*")
                    If Array.IndexOf({"Y", "Y1", "Y2", "TOP"}, xmlAttribute.Name.ToUpperInvariant) >= 0 Then
                        xmlAttribute.Value = (Val(xmlAttribute.Value) + (iRow - iFirst) * sngRowHeight).ToString(Globalization.CultureInfo.InvariantCulture)
                    End If
                Next
                xmlBody.AppendChild(xmlRow)
            Next
            lstPages.Add(FillMarkers(xmlReport.OuterXml, drwRows(iFirst)))
        Next
        Return lstPages.ToArray
    End Function

    Private Shared Function FillMarkers(ByVal sXML As String, ByVal drwRow As DataRow) As String
        For Each dclColumn As DataColumn In drwRow.Table.Columns
            sXML = Replace(sXML, "%" & dclColumn.ColumnName & "%", Security.SecurityElement.Escape(drwRow(dclColumn).ToString), , , CompareMethod.Text)
        Next
        Return sXML
    End Function

    ''' <summary>The least Y of the elements the section holds, sngDefault when none has one (millimetres).</summary>
    Private Shared Function TopOf(ByVal xmlSection As Xml.XmlElement, ByVal sngDefault As Single) As Single
        Dim lstTops As List(Of Single) = xmlSection.SelectNodes("descendant::*/@Y").Cast(Of Xml.XmlAttribute).Select(Function(xmlY) CSng(Val(xmlY.Value))).ToList
        Return If(lstTops.Count > 0, lstTops.Min, sngDefault)
    End Function

    Private Shared Function MultiplePages(ByVal typPrintInfo As LANTAVIA.Entities.cls_PrintingInfo_Multiple, ByRef dicImages As Hashtable) As String()
        Dim lstPages As New List(Of String)
        dicImages = New Hashtable
        For Each typReport As LANTAVIA.Entities.cls_PrintingInfo_Multiple.cls_ReportInfo In typPrintInfo.ReportInfo
            lstPages.AddRange(ReportPages(typReport._ReportXML, typReport.ReportDataset))
            If typReport.ReportImages IsNot Nothing Then
                For Each dnyImage As DictionaryEntry In typReport.ReportImages
                    dicImages(dnyImage.Key) = dnyImage.Value
                Next
            End If
        Next
        Return lstPages.ToArray
    End Function

    Private Sub ReportError(ByVal ex As Exception)
        ErrorException = ex
        If Not SuppressErrors AndAlso Not _bSilent AndAlso Environment.UserInteractive Then
            MessageBox.Show(ex.Message, "Printing", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

#End Region

End Class

''' <summary>Text measuring shared by the print classes.</summary>
Public Class PrintPreview_CommonFunction

    ''' <summary>
    ''' Measures how much of sText fits in a box dWidth wide and dHeight high with fntFont, in the
    ''' units of grGraphics (a Graphics, or a printing graphics with a PageUnit). iChars gets the
    ''' number of characters that fit (0 when none do), sizMeasured the size they take, and the
    ''' fitting text is returned.
    ''' </summary>
    Public Shared Function GetWrapText(ByRef sizMeasured As SizeF, ByVal sText As String, ByVal dWidth As Double, ByVal dHeight As Double, ByVal grGraphics As Object, ByVal fntFont As Font, ByRef iChars As Integer) As String
        iChars = 0
        If String.IsNullOrEmpty(sText) OrElse dWidth <= 0 OrElse dHeight <= 0 Then Return ""
        Dim gGiven As Graphics = TryCast(grGraphics, Graphics)
        Dim eUnit As GraphicsUnit = If(gGiven IsNot Nothing, gGiven.PageUnit, UnitOf(grGraphics))
        ' Measured in pixels on a scratch surface, then converted to the caller's unit
        Using bmpScratch As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmpScratch)
            g.PageUnit = GraphicsUnit.Pixel
            Dim dPerUnit As Double = PixelsPerUnit(eUnit, g.DpiY)
            Dim iWidthPx As Integer = CInt(Math.Floor(dWidth * dPerUnit))
            Dim dHeightPx As Double = dHeight * dPerUnit
            ' The longest run of whole words (or, for one long word, of characters) whose wrapped
            ' height stays within dHeight
            Dim iLow As Integer = 0
            Dim iHigh As Integer = sText.Length
            Do While iLow < iHigh
                Dim iMid As Integer = (iLow + iHigh + 1) \ 2
                If g.MeasureString(sText.Substring(0, iMid), fntFont, iWidthPx).Height <= dHeightPx + 0.5 Then
                    iLow = iMid
                Else
                    iHigh = iMid - 1
                End If
            Loop
            iChars = iLow
            If iChars < sText.Length AndAlso iChars > 0 Then
                Dim iBreak As Integer = sText.LastIndexOf(" "c, iChars)
                If iBreak > 0 Then iChars = iBreak + 1
            End If
            Dim sizPixels As SizeF = g.MeasureString(sText.Substring(0, iChars), fntFont, iWidthPx)
            sizMeasured = New SizeF(CSng(sizPixels.Width / dPerUnit), CSng(sizPixels.Height / dPerUnit))
        End Using
        Return sText.Substring(0, iChars)
    End Function

    Private Shared Function PixelsPerUnit(ByVal eUnit As GraphicsUnit, ByVal sngDpi As Single) As Double
        Select Case eUnit
            Case GraphicsUnit.Millimeter : Return sngDpi / 25.4
            Case GraphicsUnit.Inch : Return sngDpi
            Case GraphicsUnit.Point : Return sngDpi / 72
            Case GraphicsUnit.Document : Return sngDpi / 300
            Case GraphicsUnit.Display : Return sngDpi / 100
            Case Else : Return 1
        End Select
    End Function

    ''' <summary>The GraphicsUnit named by the PageUnit of a printing graphics (millimetres when it has none).</summary>
    Private Shared Function UnitOf(ByVal grGraphics As Object) As GraphicsUnit
        Try
            Dim sUnit As String = grGraphics.PageUnit.ToString
            Return CType([Enum].Parse(GetType(GraphicsUnit), sUnit, True), GraphicsUnit)
        Catch
            Return GraphicsUnit.Millimeter
        End Try
    End Function

End Class
