' Builds a two-part production report as a list of page markup strings, then previews or prints
' it. PrintDocument first runs correction SQL, then loads the detail rows into the shared view and
' paginates them, then loads the daily summary rows into the same view and paginates them. Each
' Init_ call must therefore come before its matching Print call, and the detail pass must come
' before the summary pass. Page text comes from cached format parameters, looked up by code, whose
' placeholders are filled with HTML-encoded values. The page builder, line counter, current height
' and page list are instance fields shared by both passes; once every page exists, the page-number
' placeholders are filled in.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports Print_Preview
Imports LANTAVIA_DX_TreeList
Imports System.Text.RegularExpressions
Imports System.Drawing.Printing
Imports LANTAVIA_DX_Controls
Imports System.Text
Imports System.Web
Imports System.Data
Imports LANTAVIA

Public Class clsProductionPrint
    ''' <summary>
    ''' Accumulator for one report pass. It holds three parallel sets of sums: the overall totals,
    ''' the totals for the selected customer group and the totals for the other customers. Overhead,
    ''' profit and the NSL figures are only filled by the daily summary pass. A fresh instance is
    ''' created for each pass, so every field starts at zero.
    ''' </summary>
    Private Class cls_RepTotalData
        Public dSellingValue As Decimal = 0
        Public dRawMaterialValue As Decimal = 0
        Public dPackingValue As Decimal = 0
        Public dFreightValue As Decimal = 0
        Public dStdLabourHours As Decimal = 0
        Public dActualLabourHours As Decimal = 0
        Public dStdLabourValue As Decimal = 0
        Public dActualLabourValue As Decimal = 0
        ''' <summary>
        ''' Sum of the TotalContribution column. The detail and summary totals both show it.
        ''' </summary>
        Public dProductContribution As Decimal = 0
        ''' <summary>
        ''' Overhead and profit are not read from the data. GetDailyLines computes them for each row
        ''' and adds them here as the lines are written.
        ''' </summary>
        Public dOverhead As Decimal = 0
        Public dProfit As Decimal = 0
        ''' <summary>
        ''' Filled only by GetDailyGrandTotals. GetDailyTotal adds it to the actual labour figures
        ''' to produce the combined labour totals.
        ''' </summary>
        Public dNSLPayHours As Decimal = 0
        Public dNSLPayValue As Decimal = 0
        ''' <summary>
        ''' The CustGroup_ fields come from the CustGroup* columns of the detail rows. Only
        ''' GetDailyDetailTotal prints them.
        ''' </summary>
        Public dCustGroup_SellingValue As Decimal = 0
        Public dCustGroup_RawMaterialValue As Decimal = 0
        Public dCustGroup_PackingValue As Decimal = 0
        Public dCustGroup_FreightValue As Decimal = 0
        Public dCustGroup_StdLabourHours As Decimal = 0
        Public dCustGroup_ActualLabourHours As Decimal = 0
        Public dCustGroup_StdLabourValue As Decimal = 0
        Public dCustGroup_ActualLabourValue As Decimal = 0
        Public dCustGroup_ProductContribution As Decimal = 0
        ''' <summary>
        ''' The OtherGroup_ fields mirror the CustGroup_ fields but read the OtherGroup* columns.
        ''' Both summary and detail totals use the other-group contribution.
        ''' </summary>
        Public dOtherGroup_SellingValue As Decimal = 0
        Public dOtherGroup_RawMaterialValue As Decimal = 0
        Public dOtherGroup_PackingValue As Decimal = 0
        Public dOtherGroup_FreightValue As Decimal = 0
        Public dOtherGroup_StdLabourHours As Decimal = 0
        Public dOtherGroup_ActualLabourHours As Decimal = 0
        Public dOtherGroup_StdLabourValue As Decimal = 0
        Public dOtherGroup_ActualLabourValue As Decimal = 0
        Public dOtherGroup_ProductContribution As Decimal = 0

    End Class

    ''' <summary>
    ''' 297 - 87 gives 210 units of usable height per page. Every pagination step measures header,
    ''' lines, totals and footer against this value.
    ''' </summary>
    Private Const _kdPageHeight As Double = 297 - 87 'Height of A4 in MM less top and bottom margins
    ''' <summary>
    ''' The start and end of the reporting range. They are substituted into both SQL templates and
    ''' formatted by BuildDateDescription for the page headers.
    ''' </summary>
    Private _dtStartDate As DateTime
    Private _dtEndDate As DateTime
    ''' <summary>
    ''' Extra filter text. When it is not empty, it is inserted as " WHERE " plus this text at the
    ''' %ExtraWhere% placeholder of both SQL templates.
    ''' </summary>
    Private _sExtraWhere As String
    Private _bUsingCustomerGroup As Boolean
    ''' <summary>
    ''' Holds the text box ID when that ID is above zero, otherwise -1. It goes into %CustGroupID%
    ''' and decides which detail totals format is used.
    ''' </summary>
    Private _lCustomerGroupID As Long
    ''' <summary>
    ''' Either the code and description of the chosen group, or "All customers". It is HTML-encoded
    ''' into the %CustomerGroup% footer placeholder.
    ''' </summary>
    Private _sCustomerGroupText As String
    Private _sCustomerGroupClause As String
    ''' <summary>
    ''' Holds the rows of whichever pass is running. The detail query fills it first and the summary
    ''' query then replaces it.
    ''' </summary>
    Private _dtvView As DataView
    ''' <summary>
    ''' Markup of the page being built. Finished pages are copied into _sPages, and the builder is
    ''' replaced with a new one.
    ''' </summary>
    Private _stbCurrentPage As New System.Text.StringBuilder
    ''' <summary>
    ''' Every finished page, in order. ReDim _sPages(-1) empties it. Each ReDim Preserve
    ''' _sPages(_sPages.Length) adds one slot; for example, Length 2 grows to 3 and the new page
    ''' goes in index 2.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Counts headers written across both passes. Any value above zero means a page is already open
    ''' and must be stored before a new header starts. That is why the summary report always begins
    ''' on a fresh page after the detail report.
    ''' </summary>
    Private _iManPageNumber As Integer
    ''' <summary>
    ''' Index of the next row of _dtvView to print. It carries across pages within a pass, and
    ''' Init_ListDayReport resets it because the detail pass leaves it past the last detail row.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Set to True by a line method when a row does not fit. This sends the pagination loop round
    ''' for another page.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height used so far on the current page. The line and total methods read it as the Y position
    ''' where their content starts.
    ''' </summary>
    Private _dCurrPageHeight As Double
    ''' <summary>
    ''' Passed to the image helper along with the last page, then handed to the preview and printer
    ''' calls.
    ''' </summary>
    Private _hstImages As Hashtable
    Private _typCompanyInfo As New cls_CompanyInfo
    ''' <summary>
    ''' Format cache shared by all instances. It maps each parameter row's Code to its cls_Param,
    ''' and GetReportXML reads it.
    ''' </summary>
    Private Shared _hstFormats As Hashtable
    ''' <summary>
    ''' Compared in the constructor with the current language. When they differ, the format cache is
    ''' reloaded.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' The newest LastUpdated value among the loaded formats. The constructor checks it to see
    ''' whether the format parameters have changed since they were cached.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    Private _sdDateTotals As SortedDictionary(Of Date, cls_RepTotalData)
    ''' <summary>
    ''' GL calendar periods loaded at the start of the summary pass. Each row's reporting date is
    ''' matched against them to find the overhead parameter.
    ''' </summary>
    Private _glGLPeriods As List(Of cls_FMS_GL_Calendar)

    ''' <summary>
    ''' Creates an instance of the clsProductionPrint class.
    ''' </summary>
    ''' <param name="dtStart"></param>
    ''' <param name="dtEnd"></param>
    ''' <param name="sExtraWhere"></param>
    ''' <param name="txtCustGroup"></param>
    ''' <param name="typConnection"></param>
    Public Sub New(ByVal dtStart As DateTime, ByVal dtEnd As DateTime, ByVal sExtraWhere As String, ByVal txtCustGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced, ByVal typConnection As IConnectionVars)

        Try

            ' Set the local variables
            _dtStartDate = dtStart
            _dtEndDate = dtEnd
            _sExtraWhere = sExtraWhere

            ' Only the company name from this is used, in the page headers.
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            ' An ID of zero or less means no customer group was chosen. The report then covers all
            ' customers and uses -1 as the group ID in the SQL.
            If txtCustGroup.ID > 0 Then
                _lCustomerGroupID = txtCustGroup.ID
                _sCustomerGroupText = txtCustGroup.Code & " : " & txtCustGroup.Description
            Else
                _lCustomerGroupID = -1
                _sCustomerGroupText = "All customers"
            End If

            ' The cache is rebuilt when it has never been loaded or the language has changed.
            ' Otherwise it is reloaded only if the PRODUCTION_PRINT_FORMAT parameters have been
            ' updated since _dteLastUpdated.
            If _hstFormats Is Nothing Or (_lLastLanguageID <> sysInfo.CurrentLanguageID) Then
                LoadFormats(typConnection)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PRODUCTION_PRINT_FORMAT", typConnection) Then
                ' One or more formats have been updated
                LoadFormats(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Loads formating variables from parameters
    ''' </summary>
    ''' <param name="typConnection"></param>
    Private Sub LoadFormats(ByVal typConnection As IConnectionVars)

        Dim dsData As DataSet
        Dim lngLoop As Integer
        Dim typNewParam As cls_Param
        Dim typLastUpdateOrder As DataView

        ' When the dataset is in error or empty, the method exits before _hstFormats is replaced,
        ' so any formats already cached stay in use.
        Try

            ' Open the dataset
            dsData = typConnection.prmParameters.GetParamDataset("PRODUCTION_PRINT_FORMAT", True, False)

            ' DatasetIsEmpty returns a three-way result. Error reports the connector's exception,
            ' False means there are rows, and any other result means there is nothing to load.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub

                Case TrueFalseErrorType.False
                    ' There are formats to load

                Case Else
                    ' Nothing to load
                    Exit Sub
            End Select

            ' Start a new collection
            _hstFormats = New Hashtable

            ' Populate the array and the collection
            For lngLoop = 0 To dsData.Tables(0).Rows.Count - 1

                ' Create the param
                typNewParam = typConnection.prmParameters.PopulateParam(dsData, lngLoop)

                ' Rows are keyed by their Code column. If two rows share a code, the later row
                ' overwrites the earlier one.
                _hstFormats(dsData.Tables(0).Rows(lngLoop)("Code")) = typNewParam

            Next

            ' Get the latest update date
            typLastUpdateOrder = New DataView(dsData.Tables(0))
            ' Sorting a view by LastUpdated descending puts the most recent row first. For
            ' example, with rows updated on the 3rd and the 9th, row 0 is the 9th.
            typLastUpdateOrder.Sort = "LastUpdated DESC"
            ' This stored value is the cut-off the constructor passes to IsUpdatedSince on later
            ' instances.
            _dteLastUpdated = typLastUpdateOrder(0).Item("LastUpdated")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the day summary data
    ''' </summary>
    ''' <param name="typConnection"></param>
    Private Sub Init_ListDayReport(ByVal typConnection As IConnectionVars)

        Dim sql As cls_SQLStatements
        Dim sSQLQuery As String

        Try
            sql = New cls_SQLStatements

            'Build the query
            sSQLQuery = ""
            ' The statement text is read from the grid SQL store under the name
            ' prnProductionDailyReport, and the start date placeholder is replaced at once in the
            ' database's date syntax.
            sSQLQuery = clsGridInfo.GetSQLStatement("WHERE [NAME] = 'prnProductionDailyReport'", typConnection).SQL_Statement.Replace("%StartDate%", typConnection.dbcConnector.Date2SQL(_dtStartDate))

            If sSQLQuery = "" Then
                Throw (New Exception("It seems the 'prnProductionDailyReport' SQL Statement does not exist in current database."))
            End If

            ' The remaining placeholders are replaced in turn. The language ID and customer group
            ' ID are inserted as plain numbers, and %UseOverheadPerc% is always set to 1.
            sSQLQuery = sSQLQuery.Replace("%EndDate%", typConnection.dbcConnector.Date2SQL(_dtEndDate))
            sSQLQuery = sSQLQuery.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)
            sSQLQuery = sSQLQuery.Replace("%CustGroupID%", _lCustomerGroupID)
            sSQLQuery = sSQLQuery.Replace("%UseOverheadPerc%", "1")

            ' The extra filter brings its own WHERE keyword. An empty filter removes the
            ' placeholder entirely, so the template must not contain a WHERE of its own at that
            ' spot.
            If _sExtraWhere <> "" Then
                sSQLQuery = sSQLQuery.Replace("%ExtraWhere%", " WHERE " & _sExtraWhere)
            Else
                sSQLQuery = sSQLQuery.Replace("%ExtraWhere%", "")
            End If

            ' The summary lines come out in shift start order, because the ORDER BY is appended to
            ' whatever the template ends with.
            sSQLQuery &= " ORDER BY ShiftStartDateTime "
            _dtvView = typConnection.dbcConnector.GetDataView(sSQLQuery)
            ' The detail pass has already moved the counter past its last row. Without this reset,
            ' GetDailyLines would find no rows to print for the summary.
            _iLineCounter = 0

            ' GetDataView reports failure through the connector instead of throwing. Clearing the
            ' error afterwards stops a later check from reporting the same failure again.
            If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Loads the per-product detail rows into _dtvView from the prnProductionDailyDetailReport
    ''' statement. It fills the same placeholders as the summary query, plus %ProductID% set to -1,
    ''' and sorts by the statement's own Order_By.
    ''' </summary>
    Private Sub Init_DetailForDayReport(ByVal typConnection As IConnectionVars)
        Try

            Dim sql As New cls_SQLStatements
            Dim sSQLQuery As String = ""
            Dim lProductID As Long = -1

            ' Set Dataset for special gridpart
            sql = clsGridInfo.GetSQLStatement("WHERE [NAME] = 'prnProductionDailyDetailReport'", typConnection)

            'Build the query
            sSQLQuery = sql.SQL_Statement.Replace("%StartDate%", typConnection.dbcConnector.Date2SQL(_dtStartDate))

            sSQLQuery = sSQLQuery.Replace("%EndDate%", typConnection.dbcConnector.Date2SQL(_dtEndDate))
            sSQLQuery = sSQLQuery.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)
            sSQLQuery = sSQLQuery.Replace("%CustGroupID%", _lCustomerGroupID)
            sSQLQuery = sSQLQuery.Replace("%UseOverheadPerc%", "1")

            If sSQLQuery = "" Then
                Throw (New Exception("It seems the 'prnProductionDailyDetailReport' SQL Statement does not exist in current database."))
            End If

            If _sExtraWhere <> "" Then
                sSQLQuery = sSQLQuery.Replace("%ExtraWhere%", " WHERE " & _sExtraWhere)
            Else
                sSQLQuery = sSQLQuery.Replace("%ExtraWhere%", "")
            End If

            ' lProductID never changes here, so %ProductID% is always replaced by -1.
            sSQLQuery = sSQLQuery.Replace("%ProductID%", lProductID)
            ' Unlike the summary query, the sort order here comes from the stored statement's
            ' Order_By field.
            sSQLQuery &= " ORDER BY " & sql.Order_By
            _dtvView = typConnection.dbcConnector.GetDataView(sSQLQuery)

            If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Paginates the detail rows held in _dtvView into _stbCurrentPage and _sPages. Heights of the
    ''' final footer, the every-page footer and the totals are measured first, so each page can
    ''' reserve room for them. Grand totals are summed before any line is written, because the
    ''' totals block is printed after the last line.
    ''' </summary>
    Private Sub PrintDailyDetailDocument(ByVal typConnection As IConnectionVars)

        Dim dHeaderHeight As Double
        Dim dFinalFooterHeight As Double
        Dim dTotalHeight As Double
        Dim dEveryFooterHeight As Double
        Dim sFooter As String
        Dim sTotals As String
        Dim dAvailable As Double
        Dim clsTotalData As cls_RepTotalData
        Dim sMyString As String
        Dim bFinalPage As Boolean
        Dim dPreferredY As Double

        Try

            sFooter = ""
            sTotals = ""
            sMyString = ""

            ' A new accumulator per pass keeps the detail sums apart from the summary sums.
            clsTotalData = New cls_RepTotalData

            bFinalPage = False

            ' Calculate the final footer height
            sFooter = GetDailyDetailFinalPageFooter(0, clsTotalData, dFinalFooterHeight, typConnection)

            ' Calculate the every page footer height
            sFooter = GetDailyDetailEveryPageFooter(0, clsTotalData, dEveryFooterHeight, typConnection)

            ' Calculate the totals height
            sTotals = GetDailyDetailTotal(clsTotalData, dTotalHeight, typConnection)

            ' Sums every detail row before pagination starts. The totals block written after the
            ' last line therefore covers all rows, not only the rows on its page.
            GetDailyDetailGrandTotals(clsTotalData, typConnection)

            ' Something to kick things off
            _bMoreToCome = True

            ' Each pass of this loop writes one page: header, lines, then either totals and the
            ' final footer or the every-page footer.
            While _bMoreToCome

                ' Find out how big in case it needs bumping to a new page
                sMyString = GetDailyDetailHeader(dHeaderHeight, typConnection)

                ' Default to all fitting here
                _bMoreToCome = False
                ' bFinalPage ends up True only when rows remain after the second fill below. In
                ' that case the every-page footer is written and the totals are held back.
                bFinalPage = False

                ' Make sure that there is enough space for a line
                If _iManPageNumber > 0 Then

                    ' New page needed
                    ReDim Preserve _sPages(_sPages.Length)
                    ' The page started by the previous pass is stored before the builder is
                    ' cleared. The first header of the whole document skips this, because
                    ' _iManPageNumber is still zero.
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _dCurrPageHeight = 0

                End If

                ' Add the header
                _iManPageNumber += 1
                ' Page numbers are filled later from %PageNo% and %NumPages% in PrintDocument, not
                ' from _iManPageNumber.
                _stbCurrentPage.Append(sMyString)
                _dCurrPageHeight += dHeaderHeight

                ' Print as many lines as will fit
                dAvailable = 0

                ' Try and fit the line into this page, reserving room for the page footer
                _stbCurrentPage.Append(GetDailyDetailLines(_kdPageHeight - _dCurrPageHeight - dFinalFooterHeight - dTotalHeight, dAvailable, clsTotalData, typConnection))
                ' dAvailable came back holding the height of the lines just written. For example,
                ' 13 lines of 10 units give 130, which moves the page height from 30 to 160.
                _dCurrPageHeight += dAvailable

                ' When rows are left over, the space reserved for totals is given back to lines,
                ' and only the every-page footer is kept in reserve.
                If _bMoreToCome = True Then

                    ' This is not the last page so put the shorter footer
                    dAvailable = 0

                    ' Worked example: page 210, header 30, every-page footer 20, 130 units of
                    ' lines already written. That leaves 210 - 160 - 20 = 30 units for up to three
                    ' more 10-unit lines.
                    _stbCurrentPage.Append(GetDailyDetailLines(_kdPageHeight - _dCurrPageHeight - dEveryFooterHeight, dAvailable, clsTotalData, typConnection))
                    _dCurrPageHeight += dAvailable
                    ' From here the page takes the every-page footer. The loop repeats because
                    ' _bMoreToCome is still True; the second call never clears it.
                    bFinalPage = True

                End If

                ' A pass ends with totals and the final footer only when the first fill consumed
                ' every remaining row without running out of room.
                dAvailable = 0

                ' The totals markup is regenerated rather than reused, so its %LineY% markers are
                ' offset from the current page height and it shows the full grand totals.
                If bFinalPage = False Then
                    ' We get here when we have reached the end of the lines
                    sTotals = GetDailyDetailTotal(clsTotalData, dTotalHeight, typConnection)
                    _stbCurrentPage.Append(sTotals)

                    ' Both branches place the final footer at the page height minus the final
                    ' footer's height.
                    If _dCurrPageHeight <= (_kdPageHeight - dFinalFooterHeight) Then
                        dPreferredY = _kdPageHeight - dFinalFooterHeight
                    Else
                        dPreferredY = _kdPageHeight - dFinalFooterHeight
                    End If

                    ' dPreferredY is passed in, but GetDailyDetailFinalPageFooter does not use it
                    ' to move the footer.
                    sFooter = GetDailyDetailFinalPageFooter(dPreferredY, clsTotalData, dFinalFooterHeight, typConnection)
                    _stbCurrentPage.Append(sFooter)

                Else

                    ' The every-page footer is taken from its format unchanged.
                    sFooter = GetDailyDetailEveryPageFooter(dPreferredY, clsTotalData, dEveryFooterHeight, typConnection)
                    _stbCurrentPage.Append(sFooter)

                End If

            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Runs the SQL built by clsBatchCard and clsMasterBatch as one batch, before either report
    ''' query reads data, so both passes see the result.
    ''' </summary>
    Private Sub PrepareDataForReport(ByVal typConnection As IConnectionVars)
        Try

            Dim sSql As String = ""

            ' The two statements are joined into one string and sent in a single ExecSQL call, so
            ' the second one runs only as part of that batch.
            sSql = clsBatchCard.GetSQL_CorrectOrphanedBatchCard(typConnection)
            sSql &= clsMasterBatch.GetSQL_CorrectOrphanedMasterBatch(typConnection)

            typConnection.dbcConnector.ExecSQL(sSql)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Main calling sub that calls all things required
    ''' </summary>
    ''' <param name="typConnection"></param>
    Public Sub PrintDocument(ByVal typConnection As IConnectionVars, Optional bSendToPrinterOnly As Boolean = False, Optional pstSettings As PrinterSettings = Nothing)

        ' The whole document is rebuilt on each call. Pages are collected first, then numbered,
        ' then sent to preview or printer.
        Dim prvPreview As PrintPreview
        Dim iPage As Integer

        ' Any failure in a step is reported through Err_Handler, and later steps in the Try are
        ' skipped.
        Try

            ' Reset the page number
            ReDim _sPages(-1)

            ' Runs before any data is read, so both report queries work on the corrected records.
            PrepareDataForReport(typConnection)

            'load detail data
            Init_DetailForDayReport(typConnection)
            ' The detail pages come first in the document. The summary pass that follows begins
            ' with a page break, because _iManPageNumber is already above zero.
            PrintDailyDetailDocument(typConnection)

            'load summary data
            Init_ListDayReport(typConnection)
            ' This overwrites _dtvView and resets _iLineCounter. Only after that does the summary
            ' pagination start.
            PrintDailyDocument(typConnection)

            ' Add the final page to the collection
            ReDim Preserve _sPages(_sPages.Length)
            ' Neither pass stores the page it is still building, so the last open page is added
            ' here.
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Prepare the images
            clsPrinting.GetPrintingImages(_sPages(_sPages.Length - 1), _hstImages, typConnection)

            ' Number the pages
            For iPage = 0 To _sPages.Length - 1

                ' Add the printing values
                _stbCurrentPage = New StringBuilder(_sPages(iPage))
                ' Numbering waits until every page exists, so %NumPages% can be known. For
                ' example, with 3 pages, index 1 gets "2" for %PageNo% and "3" for %NumPages%.
                _stbCurrentPage.Replace("%PageNo%", iPage + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                ' The numbered text replaces the stored page. _stbCurrentPage is reused only as a
                ' scratch builder here.
                _sPages(iPage) = _stbCurrentPage.ToString

            Next

            ' New instance of the print_preview class
            prvPreview = New PrintPreview(False)

            ' Check if we have super privileges
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then

                ' Turn on editing mode
                prvPreview.EditingMode = True

            End If

            ' Printing directly uses the given printer settings when they are supplied, and the
            ' default route otherwise. If bSendToPrinterOnly is off, the preview window opens
            ' instead.
            If bSendToPrinterOnly Then

                If pstSettings IsNot Nothing Then
                    ' Send the document directly to the printer with a selected printer number
                    prvPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)
                Else
                    ' Send the document directly to the printer
                    prvPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, False)
                End If

            Else
                ' Preview the document
                prvPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Paginates the daily summary rows the same way the detail pass does, but with a single footer
    ''' format. It loads the GL periods first, because GetDailyLines needs them to work out overhead
    ''' for each row. The first GetDailyTotal call only measures the totals height; its text is
    ''' discarded.
    ''' </summary>
    Private Sub PrintDailyDocument(ByVal typConnection As IConnectionVars)

        Dim dHeaderHeight As Double
        Dim dFooterHeight As Double
        Dim dTotalHeight As Double
        Dim sFooter As String
        Dim sTotals As String
        Dim dAvailable As Double
        Dim clsTotalData As cls_RepTotalData
        Dim sMyString As String
        Dim bFinalPage As Boolean
        Dim dPreferredY As Double

        Try

            sFooter = ""
            sTotals = ""
            sMyString = ""

            ' Overhead and profit in this instance build up while lines are written, so the totals
            ' block printed at the end reflects every row that was written.
            clsTotalData = New cls_RepTotalData

            bFinalPage = False

            ' Get all GL periods
            _glGLPeriods = clsGL_Calendar.GetFMS_GL_Calendars("", typConnection, -1)

            ' Calculate the footer height
            sFooter = GetDailyFooter(0, clsTotalData, dFooterHeight, typConnection)

            ' Calculate the totals height
            sTotals = GetDailyTotal(clsTotalData, dTotalHeight, typConnection)

            ' Resets the value, labour, contribution and NSL sums, and fills them from every
            ' summary row. It also resets overhead and profit to zero before the lines start
            ' adding to them.
            GetDailyGrandTotals(clsTotalData, typConnection)

            ' Something to kick things off
            _bMoreToCome = True

            ' One pass per page. Room for the footer and totals is reserved first. When rows
            ' remain, the totals space is handed back to lines on a second fill.
            While _bMoreToCome

                ' Find out how big in case it needs bumping to a new page
                sMyString = GetDailyHeader(dHeaderHeight, typConnection)

                ' Default to all fitting here
                _bMoreToCome = False
                ' As in the detail pass, bFinalPage becomes True only when rows are left after the
                ' second fill, and that suppresses the totals on this page.
                bFinalPage = False

                ' Make sure that there is enough space for a line
                If _iManPageNumber > 0 Then

                    ' New page needed
                    ReDim Preserve _sPages(_sPages.Length)
                    ' The last detail page, or the previous summary page, is stored here before
                    ' the summary header is written.
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _dCurrPageHeight = 0

                End If

                ' Add the header
                _iManPageNumber += 1
                ' The header height comes back through dHeaderHeight from the DailyHeader format's
                ' NumField1.
                _stbCurrentPage.Append(sMyString)
                _dCurrPageHeight += dHeaderHeight

                ' Print as many lines as will fit
                dAvailable = 0

                ' Try and fit the line into this page, reserving room for the page footer
                _stbCurrentPage.Append(GetDailyLines(_kdPageHeight - _dCurrPageHeight - dFooterHeight - dTotalHeight, dAvailable, clsTotalData, typConnection))
                ' Worked example: page 210, header 30, footer 20, totals 25. The first fill gets
                ' 210 - 30 - 20 - 25 = 135 units, so 13 lines of 10 units fit and the 14th sets
                ' _bMoreToCome.
                _dCurrPageHeight += dAvailable

                ' With rows left, the lines continue into the space that had been kept for totals.
                ' With the same numbers, 210 - 160 - 20 = 30 units fit three more lines.
                If _bMoreToCome = True Then

                    ' This is not the last page so put the shorter footer
                    dAvailable = 0

                    ' _bMoreToCome is not cleared by this call, so the loop always runs again
                    ' after a second fill. On that pass the first fill may find no rows left, and
                    ' the totals are written then.
                    _stbCurrentPage.Append(GetDailyLines(_kdPageHeight - _dCurrPageHeight - dFooterHeight, dAvailable, clsTotalData, typConnection))
                    _dCurrPageHeight += dAvailable
                    bFinalPage = True

                End If

                ' Totals go only on the page where the rows ran out during the first fill.
                If bFinalPage = False Then
                    ' We get here when we have reached the end of the lines
                    sTotals = GetDailyTotal(clsTotalData, dTotalHeight, typConnection)
                    _stbCurrentPage.Append(sTotals)
                End If

                ' dPreferredY is never assigned in this method, so it stays zero and each %FP..%
                ' marker in the footer becomes just its own number.
                sFooter = GetDailyFooter(dPreferredY, clsTotalData, dFooterHeight, typConnection)
                _stbCurrentPage.Append(sFooter)

            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    'private sub-routine to get and sum the grand totals to be printed on the final summary page of the daily report
    Private Sub GetDailyGrandTotals(ByRef clsTotalData As cls_RepTotalData, ByVal typConnection As IConnectionVars)

        ' Totals come from every row in _dtvView, whether or not it has a reporting date. Each
        ' column goes through GetValue with 2 before being added.
        Dim lngLoop As Long
        Dim item As DataRowView

        Try

            ' The value and labour sums restart at zero. The customer-group and other-group
            ' contribution fields rely on the accumulator being new, because they are not reset
            ' here.
            clsTotalData.dSellingValue = 0
            clsTotalData.dRawMaterialValue = 0
            clsTotalData.dPackingValue = 0
            clsTotalData.dFreightValue = 0
            clsTotalData.dStdLabourHours = 0
            clsTotalData.dActualLabourHours = 0
            clsTotalData.dStdLabourValue = 0
            clsTotalData.dActualLabourValue = 0
            clsTotalData.dProductContribution = 0

            'Reset Overhead And Profit
            clsTotalData.dOverhead = 0
            ' Cleared here because GetDailyLines adds to them later. Stale values would otherwise
            ' be counted twice.
            clsTotalData.dProfit = 0

            clsTotalData.dNSLPayHours = 0
            clsTotalData.dNSLPayValue = 0

            ' The row index is held as a Long and narrowed with CInt for the DataView indexer.
            For lngLoop = 0 To _dtvView.Count - 1

                item = _dtvView.Item(CInt(lngLoop))

                clsTotalData.dSellingValue = clsTotalData.dSellingValue + gcmlFunction.GetValue(item("TotalSalesOrderValue").ToString, 2)
                clsTotalData.dRawMaterialValue = clsTotalData.dRawMaterialValue + gcmlFunction.GetValue(item("TotalMaterialValue").ToString, 2)
                clsTotalData.dPackingValue = clsTotalData.dPackingValue + gcmlFunction.GetValue(item("TotalPackagingValue").ToString, 2)
                clsTotalData.dFreightValue = clsTotalData.dFreightValue + gcmlFunction.GetValue(item("TotalFreightValue").ToString, 2)
                clsTotalData.dStdLabourHours = clsTotalData.dStdLabourHours + gcmlFunction.GetValue(item("TotalStdLabourHours").ToString, 2)
                clsTotalData.dActualLabourHours = clsTotalData.dActualLabourHours + gcmlFunction.GetValue(item("TotalActualLabourHours").ToString, 2)
                clsTotalData.dStdLabourValue = clsTotalData.dStdLabourValue + gcmlFunction.GetValue(item("TotalStdLabourValue").ToString, 2)
                clsTotalData.dActualLabourValue = clsTotalData.dActualLabourValue + gcmlFunction.GetValue(item("TotalActualLabourValue").ToString, 2)

                ' Only the contributions are split by group for the summary report. The other
                ' group columns are not read in this pass.
                clsTotalData.dOtherGroup_ProductContribution = clsTotalData.dOtherGroup_ProductContribution + gcmlFunction.GetValue(item("OtherGroupContribution").ToString, 2)
                clsTotalData.dCustGroup_ProductContribution = clsTotalData.dCustGroup_ProductContribution + gcmlFunction.GetValue(item("CustGroupContribution").ToString, 2)
                clsTotalData.dProductContribution = clsTotalData.dProductContribution + gcmlFunction.GetValue(item("TotalContribution").ToString, 2)
                ' The NSL hours and labour cost feed the NSL and combined labour figures in
                ' GetDailyTotal.
                clsTotalData.dNSLPayHours = clsTotalData.dNSLPayHours + gcmlFunction.GetValue(item("NSLTotalPayHours").ToString, 2)
                clsTotalData.dNSLPayValue = clsTotalData.dNSLPayValue + gcmlFunction.GetValue(item("NSLActualLabourCost").ToString, 2)

            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Builds the date range text for the header placeholders. Only the start date's time of day
    ''' decides between the day-and-time format and the medium date format, and the result is an
    ''' empty string if formatting throws.
    ''' </summary>
    Private Function BuildDateDescription(ByVal typConnection As IConnectionVars) As String

        BuildDateDescription = ""

        Try
            ' An equal start and end give a single date. For example, 5 March 00:00 to 5 March
            ' 00:00 gives one medium date, not a range.
            If _dtStartDate = _dtEndDate Then
                ' Any non-zero time of day, even one second past midnight, selects the format that
                ' includes the time.
                If _dtStartDate.TimeOfDay.Ticks > 0 Then
                    BuildDateDescription = typConnection.mlpProcessor.FormatDate(_dtStartDate, "DATE_DayandTime")
                Else
                    BuildDateDescription = typConnection.mlpProcessor.FormatDate(_dtStartDate, "DATE_Medium")
                End If
            Else
                ' For a range, both ends use the format chosen by the start date. A midnight start
                ' with an afternoon end is therefore shown as two medium dates.
                If _dtStartDate.TimeOfDay.Ticks > 0 Then
                    BuildDateDescription = typConnection.mlpProcessor.FormatDate(_dtStartDate, "DATE_DayandTime") & " to " & typConnection.mlpProcessor.FormatDate(_dtEndDate, "DATE_DayandTime")
                Else
                    BuildDateDescription = typConnection.mlpProcessor.FormatDate(_dtStartDate, "DATE_Medium") & " to " & typConnection.mlpProcessor.FormatDate(_dtEndDate, "DATE_Medium")
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the page header for a daily report
    ''' </summary>
    ''' <param name="dSectionHeight"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Function GetDailyHeader(ByRef dSectionHeight As Double, ByVal typConnection As IConnectionVars) As String

        ' Fills the DailyHeader format's placeholders. dSectionHeight is passed straight through
        ' to GetReportXML, so the caller receives the format's NumField1 as the header height.
        Dim stbHeader As StringBuilder
        Dim sHeader As String

        GetDailyHeader = ""

        Try

            ' Initiate the string builder
            stbHeader = New StringBuilder

            ' Returns an empty string, and leaves dSectionHeight as it was, when no DailyHeader
            ' format is cached.
            sHeader = GetReportXML("DailyHeader", dSectionHeight, typConnection)

            stbHeader.Append(sHeader)

            ' The print time is taken from Now when the header is built. Because the header is
            ' built once per page, pages can show slightly different times.
            stbHeader.Replace("%PrintWhen%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")))


            ' Every inserted value is HTML-encoded because the format text is markup. An ampersand
            ' in a user or company name would otherwise break it.
            stbHeader.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))

            ' The date description is rebuilt for each header, and an empty description leaves the
            ' placeholder replaced with nothing.
            stbHeader.Replace("%DateRangeDesc%", HttpUtility.HtmlEncode(BuildDateDescription(typConnection)))

            ' Grab the xml
            GetDailyHeader = stbHeader.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Gets the page footer for the daily report
    ''' </summary>
    ''' <param name="dPreferredStartHeight"></param>
    ''' <param name="clsFootData"></param>
    ''' <param name="dSectionHeight"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Function GetDailyFooter(ByVal dPreferredStartHeight As Double, ByVal clsFootData As cls_RepTotalData, ByRef dSectionHeight As Double, ByVal typConnection As IConnectionVars) As String

        ' Shifts every %FP<number>% marker in the DailyFooter format by dPreferredStartHeight and
        ' fills the customer group text. dSectionHeight returns the format's height, which the
        ' pagination loop reserves on each page.
        Dim stbFooter As New StringBuilder
        ' The offset added to each %FP..% marker. For example, %FP12.5% with an offset of 100
        ' becomes 112.5.
        Dim dPreferredY As Double = dPreferredStartHeight
        Dim rgxExtractor As Regex
        Dim mchFooterMatch As MatchCollection
        Dim mchCurrentMatch As Match
        Dim lOldPosition As Integer
        Dim lOldLength As Integer
        Dim dNewYPosition As Double
        Dim sNewYPosition As String
        Dim iFootLineCount As Integer

        Try

            ' Prepare the extractor
            rgxExtractor = New Regex("%FP((\d)+(\.(\d)+)?)%")

            ' Grab the footer
            stbFooter.Append(GetReportXML("DailyFooter", dSectionHeight, typConnection))

            ' Extract all the top margin markers
            mchFooterMatch = rgxExtractor.Matches(stbFooter.ToString)

            ' Need to adjust for change in length of string
            iFootLineCount = 0

            ' Cycle through all of them settingthe y position
            For Each mchCurrentMatch In mchFooterMatch

                ' Grab the values
                lOldPosition = mchCurrentMatch.Groups(0).Index
                ' Match positions refer to the original string. The running difference in
                ' iFootLineCount moves each later position to where that marker now sits in the
                ' edited builder.
                lOldLength = mchCurrentMatch.Groups(0).Length

                ' Update the y position if required
                dNewYPosition = Double.Parse(mchCurrentMatch.Groups(1).Value) + dPreferredY
                ' The replacement text uses the default Double formatting, so 100 prints as "100"
                ' and 112.5 as "112.5".
                sNewYPosition = dNewYPosition.ToString

                ' Worked example: %FP5% is 5 characters and becomes "105", 3 characters. Every
                ' later marker therefore starts 2 characters earlier, so iFootLineCount drops by
                ' 2.
                stbFooter.Remove(lOldPosition + iFootLineCount, lOldLength)
                stbFooter.Insert(lOldPosition + iFootLineCount, dNewYPosition.ToString)

                ' Keep track of the line length difference
                iFootLineCount += sNewYPosition.Length - lOldLength

            Next

            ' The customer group text is filled after the markers, so digits in a group name can
            ' never be read as a marker.
            stbFooter.Replace("%CustomerGroup%", HttpUtility.HtmlEncode(_sCustomerGroupText))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The return sits outside the Try, so after an error the caller still gets whatever had
        ' been built by then.
        Return stbFooter.ToString

    End Function

    ''' <summary>
    ''' Returns as many lines as will fit into the available space
    ''' </summary>
    ''' <param name="dAvailable"></param>
    ''' <param name="dSectionHeight"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Function GetDailyLines(ByVal dAvailable As Double, ByRef dSectionHeight As Double, ByRef clsTotalData As cls_RepTotalData, ByVal typConnection As IConnectionVars) As String

        ' Writes summary rows from _iLineCounter onward until the next row would not fit in
        ' dAvailable. It positions each row at the running Y, adds each row's overhead and profit
        ' to clsTotalData, and returns the height used through dSectionHeight. It sets
        ' _bMoreToCome when it stops early.
        Dim stbReport As StringBuilder
        Dim sReturnString As String = ""
        Dim sLine As String = ""

        Dim dLineHeight As Double

        Dim dLineY As Double

        ' Shifts keyed by ID, looked up for each row to read its DailyOverheadPerc. A ShiftID
        ' missing from this dictionary makes the lookup throw; the handler then reports it and the
        ' method returns an empty string.
        Dim allShifts As SortedDictionary(Of Long, cls_Shift)

        GetDailyLines = ""

        Try

            ' open string builder
            stbReport = New StringBuilder

            Dim iFirstLineOfPage As Double

            ' The shift table is fetched on every call, which means once or twice per page.
            allShifts = clsShift.GetAllShifts(typConnection)

            ' Profit of the current line
            Dim profit As Decimal = 0

            ' Store the starting height
            iFirstLineOfPage = _dCurrPageHeight

            ' Get the line xml
            sLine = GetReportXML("DailyLine", dLineHeight, typConnection)

            ' dLineY keeps the format's base line height. dLineHeight is reset to it before each
            ' printed row.
            dLineY = dLineHeight

            ' With no rows left, an empty string returns at once and _bMoreToCome stays as the
            ' caller set it. This is how the pass after a second fill ends up with room for the
            ' totals.
            If _iLineCounter > _dtvView.Count - 1 Then

                sReturnString = stbReport.ToString
                GetDailyLines = sReturnString

                Exit Function

            End If

            ' The loop variable is the shared field itself, so the position where it stops is
            ' where the next page resumes. On normal completion it ends at Count.
            For _iLineCounter = _iLineCounter To _dtvView.Count - 1

                ' Check if there is room to print
                If dAvailable < dLineHeight Then
                    'no more room. Set trigger to go to end of page processing
                    _bMoreToCome = True
                    Exit For
                End If

                ' Rows without a reporting date are passed over. They use no height, write nothing
                ' and add nothing to overhead or profit.
                If Not IsDBNull(_dtvView.Item(_iLineCounter).Item("ShiftReportingDate")) Then

                    dLineHeight = dLineY

                    ' Add the line
                    stbReport.Append(sLine)

                    ' Only the newly appended line still holds placeholders, because earlier lines
                    ' were filled when they were added. That is why each Replace on the whole
                    ' builder affects just the current row.
                    stbReport.Replace("%LineY1%", iFirstLineOfPage)
                    stbReport.Replace("%LineY2%", iFirstLineOfPage + 1)
                    clsCommonFunctions.SetXMLPosition(stbReport, "LineYUnder", iFirstLineOfPage, typConnection)

                    ' The row is read once and reused for every placeholder below.
                    Dim item = _dtvView(_iLineCounter)

                    ' The ShiftID column is converted to Long to match the dictionary key type.
                    Dim currentShift As cls_Shift = allShifts.Item(CType(item("ShiftID"), Long))

                    ' The reporting date is formatted with the medium date format. The detail
                    ' report instead uses a fixed day/month pattern.
                    stbReport.Replace("%Date%", HttpUtility.HtmlEncode( _
                                               typConnection.mlpProcessor.FormatDate(CDate(item("ShiftReportingDate")), "DATE_Medium")))
                    ' Values are passed through GetValue with 2 before formatting. Money uses
                    ' SignedCurrency and hours use Currency.
                    stbReport.Replace("%Shift%", HttpUtility.HtmlEncode(item("ShiftCode").ToString))
                    stbReport.Replace("%SellingValue%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalSalesOrderValue").ToString, 2), "SignedCurrency")))
                    stbReport.Replace("%RawMaterialValue%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalMaterialValue").ToString, 2), "SignedCurrency")))
                    stbReport.Replace("%PackingValue%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalPackagingValue").ToString, 2), "SignedCurrency")))
                    stbReport.Replace("%Freight%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalFreightValue").ToString, 2), "SignedCurrency")))
                    ' The hours columns use the Currency number format rather than SignedCurrency.
                    stbReport.Replace("%StdLabourHours%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalStdLabourHours").ToString, 2), "Currency")))
                    stbReport.Replace("%ActualLabourHours%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalActualLabourHours").ToString, 2), "Currency")))
                    stbReport.Replace("%StdLabourValue%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalStdLabourValue").ToString, 2), "SignedCurrency")))
                    stbReport.Replace("%ActualLabourValue%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalActualLabourValue").ToString, 2), "SignedCurrency")))
                    ' The group split comes from the row's CustGroupContribution and
                    ' OtherGroupContribution columns. TotalContribution is the figure used for
                    ' profit.
                    stbReport.Replace("%CustomerGroupContribution%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("CustGroupContribution").ToString, 2), "SignedCurrency")))
                    stbReport.Replace("%OtherContribution%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("OtherGroupContribution").ToString, 2), "SignedCurrency")))
                    stbReport.Replace("%TotalContribution%", HttpUtility.HtmlEncode( _
                                                        typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalContribution").ToString, 2), "SignedCurrency")))

                    ' Get all the days in this month that labour works
                    Dim allDaysWithLabour = clsUnavailableDates.GetAllAvailableDays(year:=Year(item("ShiftReportingDate")),
                                                                                    month:=Month(item("ShiftReportingDate")),
                                                                                    connector:=typConnection)


                    ' Overheads != Daily Sheet Overhead - Overheads = Monthly Overhead spread out.
                    Dim periodID As Long = (From glPeriod In _glGLPeriods
                                            Where item("ShiftReportingDate") >= glPeriod.PeriodStartDate And
                                                item("ShiftReportingDate") <= glPeriod.PeriodEndDate
                                            Select glPeriod.ID).FirstOrDefault

                    ' Worked example: a monthly overhead of 2100 over 21 working days gives 100 a
                    ' day. A shift with a DailyOverheadPerc of 50 takes 50, and a contribution of
                    ' 300 leaves a profit of 250.
                    Dim overhead As Decimal
                    ' The overhead parameter is looked up by the GL period that contains the
                    ' reporting date. When no period contains it, FirstOrDefault gives 0. GetValue
                    ' returns 0 for text that is no number, which gives zero
                    ' overhead.
                    Dim monthlyOverhead As Decimal = gcmlFunction.GetValue(clsParamVar.GetValue(typConnection, "OVERHEAD_BY_PERIOD", ReturnTypes.ID, periodID, ReturnTypes.NumField1, _iLineCounter = 0, False).ToString, -1)

                    'Found the monthly overhead - now need actual working days
                    If allDaysWithLabour.Count > 0 Then
                        ' Dividing by the count of labour days for the row's month spreads the
                        ' monthly figure evenly across those days.
                        overhead = monthlyOverhead / allDaysWithLabour.Count
                    Else
                        ' A month with no labour days keeps the whole monthly figure, so the
                        ' method never divides by zero.
                        overhead = monthlyOverhead
                    End If

                    ' Apply the shift's share of the daily overhead
                    overhead = CDec(CDbl(overhead) * (CDbl(currentShift.DailyOverheadPerc) / 100))

                    ' Profit is the row's contribution minus the overhead share worked out above,
                    ' so it can go negative.
                    profit = CDec(gcmlFunction.GetValue(item("TotalContribution").ToString, 2) - overhead)
                    stbReport.Replace("%Overhead%", HttpUtility.HtmlEncode( _
                                        typConnection.mlpProcessor.FormatNumber(overhead, "SignedCurrency")))
                    stbReport.Replace("%Profit%", HttpUtility.HtmlEncode( _
                                        typConnection.mlpProcessor.FormatNumber(profit, "SignedCurrency")))


                    'Add the overheads and profits
                    clsTotalData.dOverhead += overhead
                    ' These running sums are what GetDailyTotal prints for overhead and profit
                    ' once all lines are written.
                    clsTotalData.dProfit += profit

                    ' The next row starts directly below this one, at its Y plus the base line
                    ' height.
                    iFirstLineOfPage += dLineHeight

                    ' Update the section height
                    dSectionHeight += dLineHeight

                    ' Reduce the available height by the calculated line height
                    dAvailable -= dLineHeight

                End If

            Next

            ' Convert the string builder into the return string
            sReturnString = stbReport.ToString

            GetDailyLines = sReturnString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns all the totals for the report
    ''' </summary>
    ''' <param name="clsTotalData">An instance of the totals class holding the summed data</param>
    ''' <param name="dSectionHeight"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Function GetDailyTotal(ByRef clsTotalData As cls_RepTotalData, ByRef dSectionHeight As Double, ByVal typConnection As IConnectionVars) As String

        ' Fills the DailyReportTotal format with the summed figures from clsTotalData. It first
        ' shifts each %LineY<number>% marker by the page height at the moment of the call, and
        ' returns the format's height through dSectionHeight.
        Dim stbTotal As New StringBuilder
        Dim rgxExtractor As Regex
        Dim mchMatches As MatchCollection
        Dim mchCurrentMatch As Match
        Dim lOldPosition As Integer
        Dim lOldLength As Integer
        Dim dNewYPosition As Double
        Dim sNewYPosition As String
        Dim iTotalLineCount As Integer


        ' Store the starting height
        Dim dFirstLineOfPage As Double = _dCurrPageHeight

        ' The starting height is read before the Try, so it reflects the page as it stood when the
        ' totals were requested.
        Try

            ' Matches markers such as %LineY3% or %LineY3.5%, with the number captured in group 1.
            rgxExtractor = New Regex("%LineY((\d)+(\.(\d)+)?)%")

            ' The first call from PrintDailyDocument happens before any page exists, just to learn
            ' the height; its text is discarded.
            stbTotal.Append(GetReportXML("DailyReportTotal", dSectionHeight, typConnection))

            ' Extract all the top margin markers
            mchMatches = rgxExtractor.Matches(stbTotal.ToString)

            ' Need to adjust for change in length of string
            iTotalLineCount = 0

            ' Cycle through all of them settingthe y position
            For Each mchCurrentMatch In mchMatches

                ' Grab the values
                lOldPosition = mchCurrentMatch.Groups(0).Index
                ' Offsets are corrected by the running length change, as in GetDailyFooter. For
                ' example, %LineY2% on a page at 150 becomes "152", which shortens the text by 5
                ' characters.
                lOldLength = mchCurrentMatch.Groups(0).Length

                ' Update the y position if required
                dNewYPosition = Double.Parse(mchCurrentMatch.Groups(1).Value) + dFirstLineOfPage
                sNewYPosition = dNewYPosition.ToString

                stbTotal.Remove(lOldPosition + iTotalLineCount, lOldLength)
                stbTotal.Insert(lOldPosition + iTotalLineCount, dNewYPosition.ToString)

                ' Later match indices refer to the unedited string, so this running difference
                ' keeps them aligned.
                iTotalLineCount += sNewYPosition.Length - lOldLength

            Next

            ' All figures are HTML-encoded after formatting, because the number formats may add
            ' currency signs or separators.
            stbTotal.Replace("%SellingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dSellingValue, "SignedCurrency")))
            stbTotal.Replace("%RawMaterialValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dRawMaterialValue, "SignedCurrency")))
            stbTotal.Replace("%PackingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dPackingValue, "SignedCurrency")))
            stbTotal.Replace("%Freight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dFreightValue, "SignedCurrency")))
            stbTotal.Replace("%StdLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dStdLabourHours, "Currency")))
            stbTotal.Replace("%ActualLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dActualLabourHours, "Currency")))
            ' The NSL figures appear only in this summary total.
            stbTotal.Replace("%NSLLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dNSLPayHours, "Currency")))
            ' Combined hours are actual plus NSL hours. For example, 40 actual and 6 NSL give 46.
            stbTotal.Replace("%TotalLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dActualLabourHours + clsTotalData.dNSLPayHours, "Currency")))
            stbTotal.Replace("%StdLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dStdLabourValue, "SignedCurrency")))
            stbTotal.Replace("%ActualLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dActualLabourValue, "SignedCurrency")))
            stbTotal.Replace("%NSLLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dNSLPayValue, "SignedCurrency")))
            ' The combined labour value adds the NSL cost to the actual labour value in the same
            ' way.
            stbTotal.Replace("%TotalLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dNSLPayValue + clsTotalData.dActualLabourValue, "SignedCurrency")))
            stbTotal.Replace("%CustomerGroupContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_ProductContribution, "SignedCurrency")))
            stbTotal.Replace("%OtherContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_ProductContribution, "SignedCurrency")))
            stbTotal.Replace("%TotalContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dProductContribution, "SignedCurrency")))
            ' The overhead and profit shown here are only as complete as the rows GetDailyLines
            ' has already written. Here, that is every row.
            stbTotal.Replace("%Overhead%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOverhead, "SignedCurrency")))
            stbTotal.Replace("%Profit%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dProfit, "SignedCurrency")))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return the total
        Return stbTotal.ToString

    End Function

    ''' <summary>
    ''' Sums the overall, customer-group and other-group figures from every detail row. NSL,
    ''' overhead and profit are not read here, so they stay at zero in the detail totals.
    ''' </summary>
    Private Sub GetDailyDetailGrandTotals(ByRef clsTotalData As cls_RepTotalData, ByVal typConnection As IConnectionVars)

        Dim lngLoop As Long
        Dim item As DataRowView

        Try

            ' Only the overall sums are reset. The group sums start at zero because
            ' PrintDailyDetailDocument creates a new accumulator.
            clsTotalData.dSellingValue = 0
            clsTotalData.dRawMaterialValue = 0
            clsTotalData.dPackingValue = 0
            clsTotalData.dFreightValue = 0
            clsTotalData.dStdLabourHours = 0
            clsTotalData.dActualLabourHours = 0
            clsTotalData.dStdLabourValue = 0
            clsTotalData.dActualLabourValue = 0
            clsTotalData.dProductContribution = 0

            'Reset Overhead And Profit
            clsTotalData.dOverhead = 0
            clsTotalData.dProfit = 0

            ' The same rows GetDailyDetailLines will print are summed here, before any page is
            ' built.
            For lngLoop = 0 To _dtvView.Count - 1

                item = _dtvView.Item(CInt(lngLoop))

                clsTotalData.dSellingValue = clsTotalData.dSellingValue + gcmlFunction.GetValue(item("TotalSalesOrderValue").ToString, 2)
                clsTotalData.dRawMaterialValue = clsTotalData.dRawMaterialValue + gcmlFunction.GetValue(item("TotalMaterialValue").ToString, 2)
                clsTotalData.dPackingValue = clsTotalData.dPackingValue + gcmlFunction.GetValue(item("TotalPackagingValue").ToString, 2)
                clsTotalData.dFreightValue = clsTotalData.dFreightValue + gcmlFunction.GetValue(item("TotalFreightValue").ToString, 2)
                clsTotalData.dStdLabourHours = clsTotalData.dStdLabourHours + gcmlFunction.GetValue(item("TotalStdLabourHours").ToString, 2)
                clsTotalData.dActualLabourHours = clsTotalData.dActualLabourHours + gcmlFunction.GetValue(item("TotalActualLabourHours").ToString, 2)
                clsTotalData.dStdLabourValue = clsTotalData.dStdLabourValue + gcmlFunction.GetValue(item("TotalStdLabourValue").ToString, 2)
                clsTotalData.dActualLabourValue = clsTotalData.dActualLabourValue + gcmlFunction.GetValue(item("TotalActualLabourValue").ToString, 2)
                clsTotalData.dProductContribution = clsTotalData.dProductContribution + gcmlFunction.GetValue(item("TotalContribution").ToString, 2)

                ' The customer-group figures come from the CustGroup* columns of each row.
                clsTotalData.dCustGroup_SellingValue = clsTotalData.dCustGroup_SellingValue + gcmlFunction.GetValue(item("CustGroupSellingValue").ToString, 2)
                clsTotalData.dCustGroup_RawMaterialValue = clsTotalData.dCustGroup_RawMaterialValue + gcmlFunction.GetValue(item("CustGroupMaterialValue").ToString, 2)
                clsTotalData.dCustGroup_PackingValue = clsTotalData.dCustGroup_PackingValue + gcmlFunction.GetValue(item("CustGroupPackagingValue").ToString, 2)
                clsTotalData.dCustGroup_FreightValue = clsTotalData.dCustGroup_FreightValue + gcmlFunction.GetValue(item("CustGroupFreightValue").ToString, 2)
                clsTotalData.dCustGroup_StdLabourHours = clsTotalData.dCustGroup_StdLabourHours + gcmlFunction.GetValue(item("CustGroupStdLabourHours").ToString, 2)
                clsTotalData.dCustGroup_ActualLabourHours = clsTotalData.dCustGroup_ActualLabourHours + gcmlFunction.GetValue(item("CustGroupActualLabourHours").ToString, 2)
                clsTotalData.dCustGroup_StdLabourValue = clsTotalData.dCustGroup_StdLabourValue + gcmlFunction.GetValue(item("CustGroupStdLabourValue").ToString, 2)
                clsTotalData.dCustGroup_ActualLabourValue = clsTotalData.dCustGroup_ActualLabourValue + gcmlFunction.GetValue(item("CustGroupActualLabourValue").ToString, 2)
                clsTotalData.dCustGroup_ProductContribution = clsTotalData.dCustGroup_ProductContribution + gcmlFunction.GetValue(item("CustGroupContribution").ToString, 2)

                ' The other-group figures mirror the customer-group ones, using the OtherGroup*
                ' columns.
                clsTotalData.dOtherGroup_SellingValue = clsTotalData.dOtherGroup_SellingValue + gcmlFunction.GetValue(item("OtherGroupSellingValue").ToString, 2)
                clsTotalData.dOtherGroup_RawMaterialValue = clsTotalData.dOtherGroup_RawMaterialValue + gcmlFunction.GetValue(item("OtherGroupMaterialValue").ToString, 2)
                clsTotalData.dOtherGroup_PackingValue = clsTotalData.dOtherGroup_PackingValue + gcmlFunction.GetValue(item("OtherGroupPackagingValue").ToString, 2)
                clsTotalData.dOtherGroup_FreightValue = clsTotalData.dOtherGroup_FreightValue + gcmlFunction.GetValue(item("OtherGroupFreightValue").ToString, 2)
                clsTotalData.dOtherGroup_StdLabourHours = clsTotalData.dOtherGroup_StdLabourHours + gcmlFunction.GetValue(item("OtherGroupStdLabourHours").ToString, 2)
                clsTotalData.dOtherGroup_ActualLabourHours = clsTotalData.dOtherGroup_ActualLabourHours + gcmlFunction.GetValue(item("OtherGroupActualLabourHours").ToString, 2)
                clsTotalData.dOtherGroup_StdLabourValue = clsTotalData.dOtherGroup_StdLabourValue + gcmlFunction.GetValue(item("OtherGroupStdLabourValue").ToString, 2)
                clsTotalData.dOtherGroup_ActualLabourValue = clsTotalData.dOtherGroup_ActualLabourValue + gcmlFunction.GetValue(item("OtherGroupActualLabourValue").ToString, 2)
                clsTotalData.dOtherGroup_ProductContribution = clsTotalData.dOtherGroup_ProductContribution + gcmlFunction.GetValue(item("OtherGroupContribution").ToString, 2)

            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the page header for a daily detail report
    ''' </summary>
    ''' <param name="dSectionHeight"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Function GetDailyDetailHeader(ByRef dSectionHeight As Double, ByVal typConnection As IConnectionVars) As String

        ' Same placeholders and encoding as GetDailyHeader, but read from the DailyDetailHeader
        ' format, whose NumField1 becomes the detail header height.
        Dim stbHeader As StringBuilder
        Dim sHeader As String

        GetDailyDetailHeader = ""

        Try

            ' Initiate the string builder
            stbHeader = New StringBuilder

            ' A missing format gives an empty header and leaves dSectionHeight unchanged.
            sHeader = GetReportXML("DailyDetailHeader", dSectionHeight, typConnection)

            stbHeader.Append(sHeader)

            stbHeader.Replace("%PrintWhen%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")))


            stbHeader.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            ' The date range text is the same one the summary header shows.
            stbHeader.Replace("%DateRangeDesc%", HttpUtility.HtmlEncode(BuildDateDescription(typConnection)))


            ' Grab the xml
            GetDailyDetailHeader = stbHeader.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Gets the final page footer for the daily detail report
    ''' </summary>
    ''' <param name="dPreferredStartHeight"></param>
    ''' <param name="clsFootData"></param>
    ''' <param name="dSectionHeight"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Function GetDailyDetailFinalPageFooter(ByVal dPreferredStartHeight As Double, ByVal clsFootData As cls_RepTotalData, ByRef dSectionHeight As Double, ByVal typConnection As IConnectionVars) As String

        ' Returns the DailyDetailFinalFooter format with the customer group filled in.
        ' dSectionHeight comes back as the format's height; dPreferredStartHeight and clsFootData
        ' do not affect the output.
        Dim stbFooter As New StringBuilder
        Dim rgxExtractor As Regex

        ' The footer is used exactly as stored, apart from the customer group text.
        Try

            ' Prepare the extractor
            rgxExtractor = New Regex("%FP((\d)+(\.(\d)+)?)%")

            ' Grab the footer
            stbFooter.Append(GetReportXML("DailyDetailFinalFooter", dSectionHeight, typConnection))

            ' This is the only placeholder the final detail footer fills.
            stbFooter.Replace("%CustomerGroup%", HttpUtility.HtmlEncode(_sCustomerGroupText))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return the footer
        Return stbFooter.ToString

    End Function

    ''' <summary>
    ''' Returns the DailyDetailFooter format unchanged and reports its height through
    ''' dSectionHeight. The pagination loop uses that height to reserve room on pages that continue.
    ''' </summary>
    Private Function GetDailyDetailEveryPageFooter(ByVal dPreferredStartHeight As Double, ByVal clsFootData As cls_RepTotalData, ByRef dSectionHeight As Double, ByVal typConnection As IConnectionVars) As String

        ' No placeholder is filled, so any text in this format prints as stored.
        Dim stbFooter As New StringBuilder
        Dim rgxExtractor As Regex

        Try

            ' Prepare the extractor
            rgxExtractor = New Regex("%FP((\d)+(\.(\d)+)?)%")

            ' Grab the footer
            stbFooter.Append(GetReportXML("DailyDetailFooter", dSectionHeight, typConnection))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return the footer
        Return stbFooter.ToString

    End Function

    ''' <summary>
    ''' Fills the detail totals format with the overall, customer-group and other-group sums, after
    ''' shifting its %LineY..% markers by the current page height. The format name depends on
    ''' whether a customer group was chosen.
    ''' </summary>
    Private Function GetDailyDetailTotal(ByRef clsTotalData As cls_RepTotalData, ByRef dSectionHeight As Double, ByVal typConnection As IConnectionVars) As String

        Dim stbTotal As New StringBuilder
        Dim rgxExtractor As Regex
        Dim mchMatches As MatchCollection
        Dim mchCurrentMatch As Match
        Dim lOldPosition As Integer
        Dim lOldLength As Integer
        Dim dNewYPosition As Double
        Dim sNewYPosition As String
        Dim iTotalLineCount As Integer


        ' Store the starting height
        Dim dFirstLineOfPage As Double = _dCurrPageHeight

        ' The page height is read before the Try, so markers are placed relative to where the
        ' totals start.
        Try

            rgxExtractor = New Regex("%LineY((\d)+(\.(\d)+)?)%")

            ' A chosen group selects the WithFocus format. Placeholders one format lacks are
            ' simply not found by Replace, and the text stays unchanged.
            If _lCustomerGroupID > 0 Then
                stbTotal.Append(GetReportXML("DailyDetailReportTotalWithFocus", dSectionHeight, typConnection))
            Else
                stbTotal.Append(GetReportXML("DailyDetailReportTotal", dSectionHeight, typConnection))
            End If


            ' Extract all the top margin markers
            mchMatches = rgxExtractor.Matches(stbTotal.ToString)

            ' Need to adjust for change in length of string
            iTotalLineCount = 0

            ' Cycle through all of them settingthe y position
            For Each mchCurrentMatch In mchMatches

                ' Grab the values
                lOldPosition = mchCurrentMatch.Groups(0).Index
                ' Same position adjustment as GetDailyTotal. A marker replaced by shorter or
                ' longer text moves every later match by the difference.
                lOldLength = mchCurrentMatch.Groups(0).Length

                ' Update the y position if required
                dNewYPosition = Double.Parse(mchCurrentMatch.Groups(1).Value) + dFirstLineOfPage
                sNewYPosition = dNewYPosition.ToString

                stbTotal.Remove(lOldPosition + iTotalLineCount, lOldLength)
                stbTotal.Insert(lOldPosition + iTotalLineCount, dNewYPosition.ToString)

                ' Keeps later indices pointing at the edited builder rather than the original
                ' string.
                iTotalLineCount += sNewYPosition.Length - lOldLength

            Next

            ' The overall figures come first. The product contribution uses the
            ' %ProductContribution% placeholder here rather than %TotalContribution%.
            stbTotal.Replace("%SellingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dSellingValue, "SignedCurrency")))
            stbTotal.Replace("%RawMaterialValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dRawMaterialValue, "SignedCurrency")))
            stbTotal.Replace("%PackingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dPackingValue, "SignedCurrency")))
            stbTotal.Replace("%Freight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dFreightValue, "SignedCurrency")))
            stbTotal.Replace("%StdLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dStdLabourHours, "Currency")))
            stbTotal.Replace("%ActualLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dActualLabourHours, "Currency")))
            stbTotal.Replace("%StdLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dStdLabourValue, "SignedCurrency")))
            stbTotal.Replace("%ActualLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dActualLabourValue, "SignedCurrency")))
            stbTotal.Replace("%ProductContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dProductContribution, "SignedCurrency")))
            ' The customer-group placeholders are filled even without a focus group. Their sums
            ' then come from whatever the query returns for group -1.
            stbTotal.Replace("%CustGroupSellingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_SellingValue, "SignedCurrency")))
            stbTotal.Replace("%CustGroupRawMaterialValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_RawMaterialValue, "SignedCurrency")))
            stbTotal.Replace("%CustGroupPackingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_PackingValue, "SignedCurrency")))
            stbTotal.Replace("%CustGroupFreight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_FreightValue, "SignedCurrency")))
            stbTotal.Replace("%CustGroupStdLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_StdLabourHours, "Currency")))
            stbTotal.Replace("%CustGroupActualLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_ActualLabourHours, "Currency")))
            stbTotal.Replace("%CustGroupStdLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_StdLabourValue, "SignedCurrency")))
            stbTotal.Replace("%CustGroupActualLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_ActualLabourValue, "SignedCurrency")))
            stbTotal.Replace("%CustGroupProductContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_ProductContribution, "SignedCurrency")))
            ' The other-group placeholders repeat the customer-group set, using the OtherGroup
            ' sums.
            stbTotal.Replace("%OtherGroupSellingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_SellingValue, "SignedCurrency")))
            stbTotal.Replace("%OtherGroupRawMaterialValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_RawMaterialValue, "SignedCurrency")))
            stbTotal.Replace("%OtherGroupPackingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_PackingValue, "SignedCurrency")))
            stbTotal.Replace("%OtherGroupFreight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_FreightValue, "SignedCurrency")))
            stbTotal.Replace("%OtherGroupStdLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_StdLabourHours, "Currency")))
            stbTotal.Replace("%OtherGroupActualLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_ActualLabourHours, "Currency")))
            stbTotal.Replace("%OtherGroupStdLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_StdLabourValue, "SignedCurrency")))
            stbTotal.Replace("%OtherGroupActualLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_ActualLabourValue, "SignedCurrency")))
            stbTotal.Replace("%OtherGroupProductContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_ProductContribution, "SignedCurrency")))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return the total
        Return stbTotal.ToString

    End Function

    ''' <summary>
    ''' Writes detail rows from _iLineCounter onward, sizing each row to its tallest wrapped field.
    ''' It stops with _bMoreToCome set when a row does not fit in dAvailable, and returns the height
    ''' used through dSectionHeight.
    ''' </summary>
    Private Function GetDailyDetailLines(ByVal dAvailable As Double, ByRef dSectionHeight As Double, ByRef clsTotalData As cls_RepTotalData, ByVal typConnection As IConnectionVars) As String

        Dim stbReport As StringBuilder
        Dim sReturnString As String = ""
        Dim sLine As String = ""
        Dim dLineHeight As Double
        ' Wrap widths come from the DailyDetailLine format's NumField2 and NumField3. A zero width
        ' turns off wrap measurement for that field.
        Dim dQtyWrapWidth As Double
        Dim dDescWrapWidth As Double

        ' The format's base line height, which acts as the minimum height of every row.
        Dim dLineY As Double
        Dim dQtyWrappedTextHeight As Double
        Dim dDescWrappedTextHeight As Double

        GetDailyDetailLines = ""

        Try

            ' open string builder
            stbReport = New StringBuilder

            ' Running Y of the next row, starting at the page height when the call begins.
            Dim iFirstLineOfPage As Double
            Dim sShiftReportingDate As String = ""

            ' Store the starting height
            iFirstLineOfPage = _dCurrPageHeight

            ' Get the line xml
            sLine = GetReportXML("DailyDetailLine", dLineHeight, typConnection, dQtyWrapWidth, dDescWrapWidth)

            ' Kept separately because dLineHeight is recalculated for each row from the wrapped
            ' text.
            dLineY = dLineHeight

            ' With no rows left, an empty string comes back and _bMoreToCome keeps the caller's
            ' value.
            If _iLineCounter > _dtvView.Count - 1 Then

                sReturnString = stbReport.ToString
                GetDailyDetailLines = sReturnString

                Exit Function

            End If

            ' Stopping early leaves _iLineCounter on the row that did not fit. The next page
            ' starts with that row.
            For _iLineCounter = _iLineCounter To _dtvView.Count - 1

                ' Work out the height of the wrapped fields
                If dQtyWrapWidth <> 0 Then
                    ' ProductCode is measured at the first wrap width. The base line height and
                    ' the Calibri 8 regular font are passed to the measuring helper.
                    dQtyWrappedTextHeight = clsCommonFunctions.GetWrappedTextHeight(_dtvView.Item(_iLineCounter).Item("ProductCode").ToString,
                                                                                    dQtyWrapWidth, typConnection, dLineY, "Calibri", 8, FontStyle.Regular)
                Else
                    dQtyWrappedTextHeight = 0
                End If

                ' ProductDesc is measured at the second wrap width in the same font.
                If dDescWrapWidth <> 0 Then
                    dDescWrappedTextHeight = clsCommonFunctions.GetWrappedTextHeight(_dtvView.Item(_iLineCounter).Item("ProductDesc").ToString,
                                                                                    dDescWrapWidth, typConnection, dLineY, "Calibri", 8, FontStyle.Regular)
                Else
                    dDescWrappedTextHeight = 0
                End If

                ' A row is as tall as its tallest wrapped field, and never shorter than the
                ' format's line height. For example, a base of 5 with code text needing 8 and
                ' description text needing 4 gives 8. The room check below uses this
                ' height.
                dLineHeight = Math.Max(dLineY, Math.Max(dQtyWrappedTextHeight, dDescWrappedTextHeight))

                ' Check if there is room to print
                If dAvailable < dLineHeight Then
                    'no more room. Set trigger to go to end of page processing
                    _bMoreToCome = True
                    ' The row that did not fit is neither written nor added to the height, so it
                    ' reappears in full on the next page.
                    Exit For
                End If

                ' Add the line
                stbReport.Append(sLine)

                ' Only the just-appended line still has placeholders. Each row therefore gets its
                ' own Y and Y + 1, plus the LineYUnder position.
                stbReport.Replace("%LineY1%", iFirstLineOfPage)
                stbReport.Replace("%LineY2%", iFirstLineOfPage + 1)
                clsCommonFunctions.SetXMLPosition(stbReport, "LineYUnder", iFirstLineOfPage, typConnection)

                Dim item As DataRowView = _dtvView(_iLineCounter)

                stbReport.Replace("%ProductCode%", HttpUtility.HtmlEncode(item("ProductCode").ToString))
                stbReport.Replace("%ProductDesc%", HttpUtility.HtmlEncode(item("ProductDesc").ToString))

                ' Columns.Item returns Nothing for a missing column, so the date and shift are
                ' filled only when the query returns ShiftReportingDate.
                If _dtvView.Table.Columns.Item("ShiftReportingDate") IsNot Nothing Then

                    ' A fixed day/month pattern. 7 March becomes "07/03", whatever the language
                    ' format.
                    sShiftReportingDate = Format(item("ShiftReportingDate"), "dd/MM")

                    stbReport.Replace("%Date%", HttpUtility.HtmlEncode(sShiftReportingDate))
                    stbReport.Replace("%Shift%", HttpUtility.HtmlEncode(item("ShiftCode").ToString))

                End If

                ' The quantity uses the Thousand_2 format and is followed by its unit code from
                ' UOMCode.
                stbReport.Replace("%Qty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("Quantity").ToString, 2), "Thousand_2")))
                stbReport.Replace("%UOM%", HttpUtility.HtmlEncode(item("UOMCode").ToString))

                stbReport.Replace("%SellingValue%", HttpUtility.HtmlEncode( _
                                                    typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalSalesOrderValue").ToString, 2), "SignedCurrency")))
                stbReport.Replace("%RawMaterialValue%", HttpUtility.HtmlEncode( _
                                                    typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalMaterialValue").ToString, 2), "SignedCurrency")))
                stbReport.Replace("%PackingValue%", HttpUtility.HtmlEncode( _
                                                    typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalPackagingValue").ToString, 2), "SignedCurrency")))
                stbReport.Replace("%Freight%", HttpUtility.HtmlEncode( _
                                                    typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalFreightValue").ToString, 2), "SignedCurrency")))
                stbReport.Replace("%StdLabourHours%", HttpUtility.HtmlEncode( _
                                                    typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalStdLabourHours").ToString, 2), "Currency")))
                stbReport.Replace("%ActualLabourHours%", HttpUtility.HtmlEncode( _
                                                    typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalActualLabourHours").ToString, 2), "Currency")))
                stbReport.Replace("%StdLabourValue%", HttpUtility.HtmlEncode( _
                                                    typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalStdLabourValue").ToString, 2), "SignedCurrency")))
                stbReport.Replace("%ActualLabourValue%", HttpUtility.HtmlEncode( _
                                                    typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalActualLabourValue").ToString, 2), "SignedCurrency")))
                stbReport.Replace("%ProductContribution%", HttpUtility.HtmlEncode( _
                                                    typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("TotalContribution").ToString, 2), "SignedCurrency")))
                ' The efficiency figure is formatted with Thousand_2, then a literal "%" is added.
                ' For example, 95.5 shows as the formatted number followed by %.
                stbReport.Replace("%LabourEfficiency%", HttpUtility.HtmlEncode( _
                                                    typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(item("LabourEfficiency").ToString, 2), "Thousand_2") & "%"))

                ' The next row starts below this one by this row's own height, so a row that wraps
                ' to 8 units pushes the next one down by 8.
                iFirstLineOfPage += dLineHeight

                ' Update the section height
                dSectionHeight += dLineHeight

                ' Reduce the available height by the calculated line height
                dAvailable -= dLineHeight

            Next

            ' Convert the string builder into the return string
            sReturnString = stbReport.ToString

            GetDailyDetailLines = sReturnString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the unique section of xml specific to this report for the selected report type
    ''' </summary>
    ''' <param name="sReportName">The report name to be returned, e.g. delco header</param>
    ''' <param name="dSectionHeight">Suggested height, retrusn replaced height, e.g. top margin for the heading</param>
    ''' <param name="dWordWrapWidth1">Suggested word wrap width for the longest wordwrap field, returns replaced width</param>
    ''' <param name="dWordWrapWidth2">As dWordWrap1 but for the second field (if applicable), returns replaced width</param>
    ''' <returns></returns>
    Private Function GetReportXML(ByVal sReportName As String, ByRef dSectionHeight As Double, ByVal typConnection As IConnectionVars,
                                  Optional ByRef dWordWrapWidth1 As Double = 0, Optional ByRef dWordWrapWidth2 As Double = 0) As String


        ' return to null if nothing found
        GetReportXML = ""

        ' A missing cache or any other failure is reported, and the method returns an empty string
        ' with the ByRef values unchanged.
        Try

            Dim typFormat As cls_Param

            ' Grab the correct format
            typFormat = _hstFormats.Item(sReportName)

            ' Hashtable returns Nothing for an unknown key. A missing format therefore yields an
            ' empty string, and the caller's height and width values stay as passed in.
            If typFormat IsNot Nothing Then

                ' Set the report string as the format
                GetReportXML = typFormat.TextField4
                ' NumField1 is the section height, and NumField2 and NumField3 are the two wrap
                ' widths. For example, DailyDetailLine's NumField2 is what GetDailyDetailLines
                ' uses to wrap ProductCode.
                dSectionHeight = typFormat.NumField1
                dWordWrapWidth1 = typFormat.NumField2
                dWordWrapWidth2 = typFormat.NumField3

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
