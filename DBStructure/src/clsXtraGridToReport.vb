' Turns the main view of a DevExpress grid into an XtraReport and shows it in a modal preview. The
' constructor reads font names, styles and sizes from the connection's default-value and parameter
' stores. PrintXtraGrid then checks the grid and title, fixes the usable paper width, and rebuilds
' the three fonts and the column width ratio. It adds a page header band and a detail band, and
' CreateRow lays one label per visible column in each: captions in the header, field bindings in
' the detail. Fonts and report stay in fields until the next print or Dispose frees them.
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Drawing.Printing

''' <summary>
''' Callers set XtraGrid, and GridTitle when PrintTitle is on, before calling PrintXtraGrid; every
''' other layout property has a usable default.
''' </summary>
Public Class clsXtraGridToReport

    Implements IDisposable


    ''' <summary>
    ''' Divisor applied to grid column widths only when FitToPageWidth is off, before the paper
    ''' ratio computed in CreateRow scales them.
    ''' </summary>
    Private Const _dPixelInMillimetre As Double = 3.93708

    ''' <summary>
    ''' Report from the last print; it outlives the preview dialog and is replaced by the next print
    ''' or freed by Dispose.
    ''' </summary>
    Private _typReport As XtraReport
    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Usable width that all horizontal positions are measured against; set on each print from
    ''' Landscape, before any band or ratio is computed.
    ''' </summary>
    Private _lPaperAvailableWidth As Integer
    ''' <summary>
    ''' Scale from grid pixel widths to report width in fit-to-page mode; stays 1 until
    ''' CalculateColumnRatio runs.
    ''' </summary>
    Private _decColumnWidthRatio As Decimal = 1
    ''' <summary>
    ''' These three fonts are shared by every label of the current report, so they must stay alive
    ''' as long as that report does.
    ''' </summary>
    Private _typGridTitleFont As Font
    Private _typTableHeaderFont As Font
    Private _typContentFont As Font
    Private _typTableHeader As XRTable
    Private _typTableDetail As XRTable
    Private _lRealTableWidth As Long

#Region "Properties"

    ''' <summary> XtraGrid </summary>
    Public Property XtraGrid As DevExpress.XtraGrid.GridControl
    ''' <summary> Company Name </summary>
    Public Property CompanyName As String
    ''' <summary> Title </summary>
    Public Property Title As String
    ''' <summary> Print Title </summary>
    Public Property PrintTitle As Boolean = True
    ''' <summary> Paper Size </summary>
    Public ReadOnly Property PaperSize As PaperSize = New PaperSize("A4", 297 * 10, 210 * 10)
    ''' <summary> Page Margins </summary>
    Public Property PageMargins As Margins = New Margins(70, 70, 70, 70)
    ''' <summary> Landscape </summary>
    Public Property Landscape As Boolean = True
    ''' <summary> Page Header Height </summary>
    Public Property PageHeaderHeight As Long = 80
    ''' <summary> Grid Title </summary>
    Public Property GridTitle As String
    ''' <summary> Grid Title's Font Name </summary>
    Public Property GridTitleFontName As String
    ''' <summary> Grid Title's Font Size </summary>
    Public Property GridTitleFontSize As Long
    ''' <summary> Grid Title's Font Style </summary>
    Public Property GridTitleFontStyle As String
    ''' <summary> Grid TItle's Top </summary>
    Public Property GridTitleTop As Long = 10
    ''' <summary> Grid Title's Width </summary>
    Public Property GridTitleWidth As Long = 350
    ''' <summary> Grid Title's Height </summary>
    Public Property GridTitleHeight As Long = 30

    ''' <summary> Content's Font Name </summary>
    Public Property ContentFontName As String
    ''' <summary> Content's Font Size </summary>
    Public Property ContentFontSize As Long
    ''' <summary> Content's Font Style </summary>
    Public Property ContentFontStyle As String
    ''' <summary> Table Header's Font Name </summary>
    Public Property TableHeaderFontName As String
    ''' <summary> Table Header's Font Size </summary>
    Public Property TableHeaderFontSize As Long
    ''' <summary> Table Header's Font Style </summary>
    Public Property TableHeaderFontStyle As String
    ''' <summary> Table Header's Margins </summary>
    Public Property TableHeaderMargins As Margins = New Margins(0, 0, 60, 2)
    ''' <summary> Table Header's Height </summary>
    Public Property TableHeaderHeight As Long = 12
    ''' <summary> Table Detail's Height </summary>
    Public Property TableRowHeight As Long = 12
    ''' <summary> Table Cell's Margins </summary>
    Public Property TableCellMargins As Margins = New Margins(2, 2, 2, 2)
    ''' <summary> Label's Width </summary>
    Public Property LabelWidth As Long = 200
    ''' <summary> Label's Height </summary>
    Public Property LabelHeight As Long = 10
    ''' <summary> First Row's Top </summary>
    Public Property FirstRowLabelTop As Long = 15
    ''' <summary> Second Row's Top </summary>
    Public Property SecondRowLabelTop As Long = 28
    ''' <summary> Label's Margins </summary>
    Public Property LabelMargins As Margins = New Margins(10, 10, 2, 2)
    ''' <summary> Fit To Page Width </summary>
    Public Property FitToPageWidth As Boolean = True

#End Region


#Region "Methods"

    ''' <summary>
    ''' Loads printing defaults for the connection: font names and styles are stored as IDs and
    ''' converted to codes, while sizes are read as stored.
    ''' </summary>
    Public Sub New(ByVal typConnection As IConnectionVars)

        _typConnection = typConnection

        ' All defaults come from the group keyed XTRAGRID_PRINTING_OPTION.
        Dim clsDefaultValueVar As New clsDefaultValueVar(typConnection, "XTRAGRID_PRINTING_OPTION")

        ' Converts the stored font ID into its code through the FONT parameter list; styles go the
        ' same way through FONT_STYLE.
        GridTitleFontName = clsParamVar.GetValue(typConnection, "FONT", LANTAVIA.Enums.ReturnTypes.ID, clsDefaultValueVar.GetValue_DefaultValue("GRID_TITLE_FONTNAME"), LANTAVIA.Enums.ReturnTypes.Code, False, False)
        GridTitleFontSize = clsDefaultValueVar.GetValue_DefaultValue("GRID_TITLE_FONTSIZE")
        GridTitleFontStyle = clsParamVar.GetValue(typConnection, "FONT_STYLE", LANTAVIA.Enums.ReturnTypes.ID, clsDefaultValueVar.GetValue_DefaultValue("GRID_TITLE_FONTSTYLE"), LANTAVIA.Enums.ReturnTypes.Code, False, False)

        TableHeaderFontName = clsParamVar.GetValue(typConnection, "FONT", LANTAVIA.Enums.ReturnTypes.ID, clsDefaultValueVar.GetValue_DefaultValue("TABLE_HEADER_FONTNAME"), LANTAVIA.Enums.ReturnTypes.Code, False, False)
        TableHeaderFontSize = clsDefaultValueVar.GetValue_DefaultValue("TABLE_HEADER_FONTSIZE")
        TableHeaderFontStyle = clsParamVar.GetValue(typConnection, "FONT_STYLE", LANTAVIA.Enums.ReturnTypes.ID, clsDefaultValueVar.GetValue_DefaultValue("TABLE_HEADER_FONTSTYLE"), LANTAVIA.Enums.ReturnTypes.Code, False, False)

        ContentFontName = clsParamVar.GetValue(typConnection, "FONT", LANTAVIA.Enums.ReturnTypes.ID, clsDefaultValueVar.GetValue_DefaultValue("CONTENT_FONTNAME"), LANTAVIA.Enums.ReturnTypes.Code, False, False)
        ContentFontSize = clsDefaultValueVar.GetValue_DefaultValue("CONTENT_FONTSIZE")
        ContentFontStyle = clsParamVar.GetValue(typConnection, "FONT_STYLE", LANTAVIA.Enums.ReturnTypes.ID, clsDefaultValueVar.GetValue_DefaultValue("CONTENT_FONTSTYLE"), LANTAVIA.Enums.ReturnTypes.Code, False, False)

        ' A size of zero, as when no default is stored, falls back to 14 for the title and 7 for
        ' header and content, so a missing default does not reach BuildFont as zero.
        If GridTitleFontSize = 0 Then GridTitleFontSize = 14
        If TableHeaderFontSize = 0 Then TableHeaderFontSize = 7
        If ContentFontSize = 0 Then ContentFontSize = 7

    End Sub

    ''' <summary> Show Report </summary>
    Public Sub PrintXtraGrid(Optional ByVal bSilentMode As Boolean = True)

        ' Declared outside Try so Finally can dispose it even when setup fails part way.
        Dim typReportPrintTool As ReportPrintTool = Nothing

        Try

            ' In silent mode, the default, a missing grid or title just ends the call; otherwise a
            ' multilingual warning is shown first.
            If XtraGrid Is Nothing Then
                If Not bSilentMode Then _typConnection.chlHandler.MLMsg_Handler("clsXtraGridToReport_1", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' A title is required only when it will be printed.
            If (PrintTitle AndAlso GridTitle = "") Then
                If Not bSilentMode Then _typConnection.chlHandler.MLMsg_Handler("clsXtraGridToReport_2", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' Depends only on orientation, not on PaperSize or PageMargins: landscape gives 1044
            ' and portrait 794.
            _lPaperAvailableWidth = IIf(Landscape, 1044, 794)

            ' Old fonts and report are released only here, just before rebuilding, because the
            ' previous report's labels used them until now.
            If _typGridTitleFont IsNot Nothing Then _typGridTitleFont.Dispose()
            If _typTableHeaderFont IsNot Nothing Then _typTableHeaderFont.Dispose()
            If _typContentFont IsNot Nothing Then _typContentFont.Dispose()
            If _typReport IsNot Nothing Then _typReport.Dispose()

            ' Fonts must exist before CreateHeader and CreateDetail run, since the labels take
            ' these font objects directly.
            _typGridTitleFont = BuildFont(GridTitleFontName, GridTitleFontSize, GridTitleFontStyle)
            _typContentFont = BuildFont(ContentFontName, ContentFontSize, ContentFontStyle)
            _typTableHeaderFont = BuildFont(TableHeaderFontName, TableHeaderFontSize, TableHeaderFontStyle)

            ' Must follow the width assignment above, because the ratio divides
            ' _lPaperAvailableWidth by the total visible column width.
            CalculateColumnRatio(XtraGrid.MainView)

            ' Sizes are in tenths of a millimetre, so the A4 PaperSize of 2970 by 2100 gives 297
            ' by 210 mm. The grid's DataSource must be a DataView; any other type makes CType
            ' throw and the handler below takes over.
            _typReport = New XtraReport With {
                .ReportUnit = ReportUnit.TenthsOfAMillimeter,
                .Landscape = Landscape,
                .Margins = PageMargins,
                .WidthF = PaperSize.Width,
                .HeightF = PaperSize.Height,
                .DataSource = CType(XtraGrid.DataSource, DataView)
            }

            ' The watermark text is a multilingual message fetched through the connection's
            ' handler.
            Dim sWatermarkText As String = _typConnection.chlHandler.GetMLMessage("WatermarkText")

            With _typReport

                ' Header first, then detail; each call also lays out the column labels through
                ' CreateRow.
                .Bands.Add(CreateHeader)
                .Bands.Add(CreateDetail)

                ' Export goes through a save dialog, with no options step and nothing done after
                ' saving.
                With .ExportOptions.PrintPreview
                    .SaveMode = SaveMode.UsingSaveFileDialog
                    .DefaultExportFormat = PrintingSystemCommand.None
                    ' The suggested name is the grid title, a space and today's date as
                    ' dd-MM-yyyy, passed through GetValidFilename.
                    .DefaultFileName = clsCommonFunctions.GetValidFilename(GridTitle & " " & Now.ToString("dd-MM-yyyy"), _typConnection)
                    .DefaultDirectory = System.IO.Path.GetTempPath()
                    .ShowOptionsBeforeExport = False
                    .ActionAfterExport = DevExpress.XtraPrinting.ActionAfterExport.DoNothing
                End With

                .Watermark.Text = sWatermarkText
                .Watermark.ForeColor = Color.Gray
                .Watermark.ShowBehind = True
                .Watermark.TextTransparency = 140
                .Watermark.Font = New Drawing.Font("Arial", 36, FontStyle.Bold)

            End With

            typReportPrintTool = New ReportPrintTool(_typReport, False)

            With typReportPrintTool

                With .PrintingSystem
                    ' Printing and opening files are hidden, leaving the preview for viewing and
                    ' exporting.
                    .SetCommandVisibility(PrintingSystemCommand.Print, DevExpress.XtraPrinting.CommandVisibility.None)
                    .SetCommandVisibility(PrintingSystemCommand.PrintDirect, DevExpress.XtraPrinting.CommandVisibility.None)
                    .SetCommandVisibility(PrintingSystemCommand.Open, DevExpress.XtraPrinting.CommandVisibility.None)
                End With

                .PreviewForm.PrintBarManager.MainMenu.Visible = False
                .PreviewForm.PrintBarManager.LargeIcons = True

                ' Modal, so control returns only after the preview closes, and the tool can then
                ' be disposed in Finally.
                .ShowPreviewDialog()

            End With

        Catch ex As Exception
            ' Any failure, including a data source that is not a DataView, is reported through the
            ' connection's handler instead of being rethrown.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Only the tool is disposed here; the report stays in _typReport with its fonts.
            If typReportPrintTool IsNot Nothing Then typReportPrintTool.Dispose()
        End Try

    End Sub

    ''' <summary> Create Report Header </summary>
    Private Function CreateHeader() As Band

        ' Builds the page header band, which repeats on every page: column captions, the optional
        ' title block above them, and a rule line along the bottom edge.
        Try

            Dim typBand As New PageHeaderBand
            typBand.HeightF = PageHeaderHeight

            ' Caption labels sit at TableHeaderMargins.Top, 60 by default, below the title rows at
            ' 15 and 28 and inside the 80-high band.
            _typTableHeader = CreateRow(typBand, True)

            ' The title is centred on the usable width: in landscape with the default width 350, x
            ' = (1044 - 350) / 2 = 347.
            If PrintTitle Then
                'Grid Title
                Dim typLabelTitle As XRLabel = CreateLabel(_typGridTitleFont, GridTitle, New SizeF(GridTitleWidth, GridTitleHeight), New PointF(CSng((_lPaperAvailableWidth - GridTitleWidth) / 2), CSng(GridTitleTop)), TextAlignment.MiddleCenter)
                'Company name
                Dim typLabelAddress As XRLabel = CreateLabel(_typContentFont, CompanyName, New SizeF(LabelWidth, LabelHeight), New PointF(LabelMargins.Left, FirstRowLabelTop), TextAlignment.MiddleLeft)
                'Report title
                Dim typLabelName As XRLabel = CreateLabel(_typContentFont, Title, New SizeF(LabelWidth, LabelHeight), New PointF(LabelMargins.Left, SecondRowLabelTop), TextAlignment.MiddleLeft)
                'User and date-time printing
                Dim sDateTime As String = Date.Now.ToString("yyyy-MM-dd hh:mm:ss tt") & " by " & _typConnection.chlHandler.UserName
                ' Right-hand labels end LabelMargins.Right short of the usable width: 1044 - 10 -
                ' 200 = 834 in landscape. The hh and tt format gives a 12-hour clock.
                Dim typLabelDateTime As XRLabel = CreateLabel(_typContentFont, sDateTime, New SizeF(LabelWidth, LabelHeight), New PointF(_lPaperAvailableWidth - LabelMargins.Right - LabelWidth, FirstRowLabelTop), TextAlignment.MiddleRight)
                'Page number
                Dim typPageInfo As XRPageInfo = New XRPageInfo With {
                    .SizeF = New SizeF(LabelWidth, LabelHeight),
                    .LocationF = New PointF(_lPaperAvailableWidth - LabelMargins.Right - LabelWidth, SecondRowLabelTop),
                    .Font = _typContentFont,
                    .PageInfo = PageInfo.NumberOfTotal,
                    .TextFormatString = "Page No.: {0}/{1}",
                    .TextAlignment = TextAlignment.MiddleRight
                }

                With typBand
                    .Controls.Add(typLabelTitle)
                    .Controls.Add(typLabelAddress)
                    .Controls.Add(typLabelName)
                    .Controls.Add(typLabelDateTime)
                    .Controls.Add(typPageInfo)
                End With
            End If
            'Line below the titles
            Dim typLine As XRLine = New XRLine With {
                .SizeF = New SizeF(_lPaperAvailableWidth, 2),
                .LocationF = New PointF(0, PageHeaderHeight - 2)
            }
            ' At PageHeaderHeight - 2 with height 2, the line sits on the band's bottom edge
            ' across the whole usable width.
            typBand.Controls.Add(typLine)

            Return typBand


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary> Create Report Details </summary>
    Private Function CreateDetail() As Band

        Try

            ' The detail band repeats for each row of the data source; its height adds the cell
            ' margins to the row height, 12 + 2 + 2 = 16 by default.
            Dim typBand As New DetailBand
            typBand.HeightF = TableRowHeight + TableCellMargins.Top + TableCellMargins.Bottom
            typBand.KeepTogetherWithDetailReports = True

            ' Detail labels get field bindings instead of fixed text.
            _typTableDetail = CreateRow(typBand, False)

            Return typBand

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary> Create Label </summary>
    Private Function CreateLabel(ByVal typFont As Font, ByVal sText As String, ByVal typSize As SizeF, ByVal typLoc As PointF, Optional ByVal eTextAlign As TextAlignment = TextAlignment.MiddleCenter) As XRLabel
        ' Alignment defaults to centred when the caller gives none.
        Dim typLabel As New XRLabel With {
            .Font = typFont,
            .Text = sText,
            .SizeF = typSize,
            .LocationF = typLoc,
            .TextAlignment = eTextAlign
        }

        Return typLabel

    End Function

    ''' <summary> Build Table Header/Row </summary>
    ''' <param name="bIsTableHeader"> True if Table's Header False if Table's Body </param>
    Private Function CreateRow(ByVal typBand As Band, ByVal bIsTableHeader As Boolean)

        ' Both bands run the same column loop, so header and detail labels get the same left edges
        ' and widths for the same settings.
        Try

            ' Paper ratio for the non-fit mode: in landscape 10 * 1044 / 2830 ≈ 3.689, in portrait
            ' 10 * 794 / 2830 ≈ 2.806.
            Dim decColumnWidthRatio As Decimal = CDec((10 * _lPaperAvailableWidth) / 2830)

            Dim typView As GridView = XtraGrid.MainView
            Dim typRow As New XRTableRow
            typRow.WidthF = typView.VisibleColumns.Sum(Function(x) x.Width)

            ' decCurrentXPosition is the space left in the current block of usable width;
            ' decCurrentXWidth is the running left edge of the next label.
            Dim decCurrentXPosition As Decimal = _lPaperAvailableWidth
            Dim decCurrentXWidth As Decimal = 0

            ' Columns are placed left to right in the grid's visible order.
            For Each typColumn As DevExpress.XtraGrid.Columns.GridColumn In typView.VisibleColumns.OrderBy(Function(x) x.VisibleIndex)

                Dim typLabel As New XRLabel

                With typLabel
                    .Borders = BorderSide.None
                    .LeftF = decCurrentXWidth
                    .HeightF = TableRowHeight
                    ' Header labels sit at TableHeaderMargins.Top, detail labels at
                    ' TableCellMargins.Top.
                    .TopF = IIf(bIsTableHeader, TableHeaderMargins.Top, TableCellMargins.Top)

                    If bIsTableHeader Then
                        ' A leading column named Select is captioned CHK in the header.
                        If (typColumn.VisibleIndex = 0) And (typColumn.FieldName = "Select") Then
                            .Text = "CHK"
                        Else
                            .Text = typColumn.Caption
                        End If
                    Else
                        ' Each row's text comes from an expression evaluated on BeforePrint; the
                        ' expression is the column's field name.
                        .ExpressionBindings.Add(New DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", typColumn.FieldName))
                    End If

                    If FitToPageWidth Then
                        ' Fit mode makes all visible columns together fill the usable width:
                        ' columns of 100, 200 and 300 in landscape get ratio 1044 / 600 = 1.74 and
                        ' widths 174, 348 and 522.
                        .WidthF = typColumn.Width * _decColumnWidthRatio
                    Else
                        ' Non-fit mode: a 300-wide column in landscape becomes 300 / 3.93708 *
                        ' 3.689 ≈ 281.1.
                        .WidthF = typColumn.Width / _dPixelInMillimetre * decColumnWidthRatio

                        ' When the column is wider than the space left, the left edge skips past
                        ' that space and a fresh block of full usable width begins. With 100 left
                        ' and a width of 281, the left edge moves on by 100, the space resets to
                        ' 1044 and drops to 763 after this column.
                        If decCurrentXPosition < .WidthF Then
                            decCurrentXWidth = decCurrentXWidth + decCurrentXPosition
                            .LeftF = decCurrentXWidth
                            decCurrentXPosition = _lPaperAvailableWidth
                        End If
                    End If

                    ' An overshoot under 2 units, such as from rounded scaled widths, is trimmed
                    ' so the label ends exactly at the usable width: left 700 and width 345.5
                    ' overshoot by 1.5, so the width becomes 344.
                    If (.LeftF + .WidthF - _lPaperAvailableWidth > 0) And (.LeftF + .WidthF - _lPaperAvailableWidth < 2) Then
                        .WidthF = _lPaperAvailableWidth - .LeftF
                    End If

                    ' Advances the running left edge and shrinks the remaining space for the next
                    ' column.
                    decCurrentXWidth = decCurrentXWidth + .WidthF
                    decCurrentXPosition = decCurrentXPosition - .WidthF

                    ' Set again because header and detail heights can differ; the earlier
                    ' assignment used TableRowHeight for both.
                    .HeightF = IIf(bIsTableHeader, TableHeaderHeight, TableRowHeight)
                    .Font = If(bIsTableHeader, _typTableHeaderFont, _typContentFont)

                    ' Only these type names get the grid's display format and right alignment.
                    ' Every other type is centred.
                    Select Case typColumn.ColumnType.Name.ToLower
                        Case "integer", "long", "decimal", "int32", "int64"
                            .TextFormatString = "{0:" & typColumn.DisplayFormat.FormatString & "}"
                            .TextAlignment = TextAlignment.MiddleRight
                        Case Else
                            .TextAlignment = TextAlignment.MiddleCenter
                    End Select

                    .WordWrap = False

                    ' When the grid cell's own alignment is Near, Center or Far it overrides the
                    ' type-based choice above; any other value keeps that choice.
                    Select Case typColumn.AppearanceCell.HAlignment
                        Case DevExpress.Utils.HorzAlignment.Near
                            .TextAlignment = TextAlignment.MiddleLeft
                        Case DevExpress.Utils.HorzAlignment.Center
                            .TextAlignment = TextAlignment.MiddleCenter
                        Case DevExpress.Utils.HorzAlignment.Far
                            .TextAlignment = TextAlignment.MiddleRight
                    End Select

                    .Padding = New PaddingInfo(3, 3, 0, 0)

                End With

                ' Labels go straight onto the band, each positioned by its own left edge.
                typBand.Controls.Add(typLabel)

            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary> Calculate Column Ratio </summary>
    Private Sub CalculateColumnRatio(ByVal gdvGridView As GridView)

        ' Reads _lPaperAvailableWidth, so it must run after PrintXtraGrid sets that width.
        Dim lTotalWidth As Long = 0

        For Each typGridColumn As DevExpress.XtraGrid.Columns.GridColumn In gdvGridView.VisibleColumns
            lTotalWidth = lTotalWidth + typGridColumn.Width
        Next

        ' A zero total, from no visible columns or all widths zero, makes the conversion to
        ' Decimal throw, and PrintXtraGrid's handler reports it.
        _decColumnWidthRatio = _lPaperAvailableWidth / lTotalWidth

    End Sub

    ''' <summary> Check if Specified Font is Actually Available Font </summary>
    ''' <param name="sFontName"> Font Name </param>
    Private Function IsFontNameValid(ByVal sFontName As String) As Boolean
        ' Exact, case-sensitive match against installed family names; the collection is disposed
        ' once the check returns.
        Using typFonts As New Drawing.Text.InstalledFontCollection
            Return typFonts.Families.Select(Function(x) x.Name).Count(Function(x) x = sFontName) > 0
        End Using
    End Function

    ''' <summary> Build Font to Be Used in Report </summary>
    ''' <param name="sFontName"> Font Name </param>
    ''' <param name="decFontSize"> Font Size </param>
    ''' <param name="sFontStyle"> Font Style </param>
    Private Function BuildFont(ByVal sFontName As String, ByVal decFontSize As Decimal, ByVal sFontStyle As String) As Font

        ' Unknown or empty names fall back to Microsoft Sans Serif, so the Font constructor below
        ' gets an installed family.
        If IsFontNameValid(sFontName) = False Then sFontName = "Microsoft Sans Serif"

        Dim typManageParameters As New ManageParameters.clsManageParameters With {.CentralHandler = _typConnection.chlHandler}

        Dim bIsBold, bIsItalic, bIsUnderline, bIsStrikeout As Boolean

        Dim clsFontStyle As cls_Param = typManageParameters.GetParamClass("FONT_STYLE", LANTAVIA.Enums.SearchParam_SortByTypes.ParamValue, sFontStyle)
        Dim clsBoldFontStyle As cls_Param = typManageParameters.GetParamClass("FONT_STYLE", LANTAVIA.Enums.SearchParam_SortByTypes.ParamValue, "B")
        Dim clsUnderlineFontStyle As cls_Param = typManageParameters.GetParamClass("FONT_STYLE", LANTAVIA.Enums.SearchParam_SortByTypes.ParamValue, "U")
        Dim clsItalicFontStyle As cls_Param = typManageParameters.GetParamClass("FONT_STYLE", LANTAVIA.Enums.SearchParam_SortByTypes.ParamValue, "I")
        Dim clsStrikeoutFontStyle As cls_Param = typManageParameters.GetParamClass("FONT_STYLE", LANTAVIA.Enums.SearchParam_SortByTypes.ParamValue, "S")

        ' An unknown style code leaves all four flags False, giving a regular font.
        If clsFontStyle IsNot Nothing Then
            Dim lFontStyleSum As Long = clsFontStyle.NumField1

            bIsBold = CBool(lFontStyleSum And CLng(clsBoldFontStyle.NumField1))
            bIsItalic = CBool(lFontStyleSum And CLng(clsItalicFontStyle.NumField1))
            bIsUnderline = CBool(lFontStyleSum And CLng(clsUnderlineFontStyle.NumField1))
            bIsStrikeout = CBool(lFontStyleSum And CLng(clsStrikeoutFontStyle.NumField1))
        End If

        ' The flags are combined into one FontStyle value, starting from none.
        Dim typFontStyle As FontStyle = 0

        If bIsBold Then typFontStyle = typFontStyle Or FontStyle.Bold
        If bIsItalic Then typFontStyle = typFontStyle Or FontStyle.Italic
        If bIsUnderline Then typFontStyle = typFontStyle Or FontStyle.Underline
        If bIsStrikeout Then typFontStyle = typFontStyle Or FontStyle.Strikeout

        ' The Decimal size is narrowed to Single for the Font constructor; the new font belongs to
        ' the caller, which keeps it in a field.
        Return New Font(sFontName, decFontSize, typFontStyle)

    End Function

#Region "IDisposable Support"

    ''' <summary>
    ''' Set by the first Dispose(Boolean) call and never cleared.
    ''' </summary>
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        If Not disposedValue Then

        End If
        disposedValue = True

    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sets the flag first; the fonts and report are then freed below.
        Dispose(True)
        GC.SuppressFinalize(Me)

        ' The fonts and the report are owned by this class and are freed here or when the next
        ' print rebuilds them, because the report's labels keep using these fonts until then.
        If _typGridTitleFont IsNot Nothing Then _typGridTitleFont.Dispose()
        If _typTableHeaderFont IsNot Nothing Then _typTableHeaderFont.Dispose()
        If _typContentFont IsNot Nothing Then _typContentFont.Dispose()

        If _typReport IsNot Nothing Then _typReport.Dispose()
    End Sub

#End Region

#End Region

End Class
