' Builds and outputs a multi-page pick slip for one bulk slip that groups several sales orders.
' The shared entry point loads the bulk slip and creates an instance. The constructor loads or
' refreshes the shared section layouts, then queries the picked bin rows, the dangerous-goods
' rows, the manifest fleet and rego text, and the shipped total. PrintDocument then fills pages:
' the header, as many bin and order lines as fit, the summary on the last page, and the footer. It
' then stamps page numbers and sends the pages to preview or to a printer. The paging counters
' live in instance fields, so each GetLines call resumes where the previous page stopped.
Imports Print_Preview
Imports System.Text
Imports System.Drawing.Printing
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports AdvancedTextBox

''' <summary>
''' Each instance holds one bulk slip's data and paging state. It is meant for a single
''' PrintDocument pass followed by Dispose, as PrintBulkPickSlip does.
''' </summary>
Public Class clsBulkSalesPickSipPrint : Implements IDisposable
#Region "Private Member & Declarations"
    ''' <summary>
    ''' The page budget: header, footer, lines and summary heights are all subtracted from this
    ''' value to decide what fits on a page.
    ''' </summary>
    Private Const dPageHeight As Double = 297 'A4 Portrait Page Height ( In MM )
    Private Const dLandscapePageHeight As Double = 210.0 'A4 Lanscape Page Height ( In MM )
    ''' <summary>
    ''' Section layouts keyed by the parameter row's Code, for example "DocumentHeader" or "Bin
    ''' Line". The table is shared by every instance, so it is loaded once and reused until the
    ''' language or the parameter data changes.
    ''' </summary>
    Private Shared _hstPickSlipFormats As Hashtable
    ''' <summary>
    ''' Newest LastUpdated value among the loaded layout rows. The constructor compares it against
    ''' the database to detect edited layouts.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' Language the shared layouts were loaded for. Switching language forces a reload, because the
    ''' layout text comes from the language-aware parameter set.
    ''' </summary>
    Private Shared _lLastLanguageID As Long

    ''' <summary>
    ''' Sales orders on this slip. Used to build the IN list for the dangerous-goods query and as
    ''' the order count in the summary.
    ''' </summary>
    Private _lstSalesOrderIDs As List(Of Long)
    ''' <summary>
    ''' Page currently being built. PrintDocument moves it into _sPages when a new page starts.
    ''' </summary>
    Private _stbCurrentPage As New StringBuilder
    ''' <summary>
    ''' Finished pages as markup strings, in print order. It grows by one element per page.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Counts pages started. A value above zero tells PrintDocument that a previous page must be
    ''' stored before the next begins.
    ''' </summary>
    Private _iPageNumber As Integer
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Row index into _dtvBinDetails. GetLines uses it as its loop variable, so after an early exit
    ''' it still points at the row that did not fit, and the next page resumes there.
    ''' </summary>
    Private _iBinLineCounter As Integer
    ''' <summary>
    ''' True when a bin-batch group was split across a page break. The next page then reprints the
    ''' bin line with the "(Cont.)" text instead of the total, and skips the DG block.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set by GetLines, GetLineDGDetail or GetSummary when something did not fit. PrintDocument
    ''' keeps starting new pages while it is True.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page, measured from the top. Reset to zero whenever a new
    ''' page is started.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Picked rows for the slip, sorted into pick order. Consecutive rows sharing a
    ''' ProdWHBatchBinID are printed under one bin line.
    ''' </summary>
    Private _dtvBinDetails As DataView
    ''' <summary>
    ''' Dangerous-goods details per product. Its RowFilter is reset on every GetLineDGDetail call.
    ''' </summary>
    Private _dtvDGData As DataView

    ''' <summary>
    ''' ProdWHBatchBinID of the last row that printed an order line. A different value on the next
    ''' row means a new bin line is needed.
    ''' </summary>
    Private _lLastProdWHBatchBinID As Long
    ''' <summary>
    ''' Image table handed to GetPrintingImages for each page and then passed to the preview or
    ''' print call.
    ''' </summary>
    Private _hstImages As Hashtable
    Private _typBulkPickSlip As cls_SalesOrderBulkSlip
    Private _bIsReprint As Boolean
    Private _sReprinted As String
    Private _sFleetNumbers As String
    Private _typManifest As cls_TMS_Manifest
    Private _sRegos As String
    ''' <summary>
    ''' Sum of QtyShipped across the whole slip, shown as %NumItems% in the summary. It stays 0 when
    ''' the sum query returns NULL.
    ''' </summary>
    Private _decTotalItems As Decimal
    Private _typWarehouse As New cls_WMS_Warehouse
    Private _typCustomer As New cls_Debtor
    Private _typCompanyInfo As cls_CompanyInfo
    ''' <summary>
    ''' Translated "(Cont.)" text, printed in the quantity column of a bin line that continues from
    ''' the previous page.
    ''' </summary>
    Private _sContinued As String
#End Region

    'Call This Function to Print The Pick Slip for a Group of Sales Orders for a Specific Bulk Slip
    Public Shared Sub PrintBulkPickSlip(lstSalesOrderIDs As List(Of Long), lBulkSlipID As Long, bIsReprint As Boolean, typConnection As IConnectionVars, Optional pstPrinterSettings As PrinterSettings = Nothing)
        ' When printer settings are supplied, the slip goes straight to that printer. Otherwise it
        ' opens in preview. Any exception is routed to the connection's error handler rather than
        ' thrown to the caller.
        Try
            Dim clsPickSlip As clsBulkSalesPickSipPrint
            ' The bulk slip record supplies the warehouse, customer, manifest and slip ID that the
            ' constructor and the queries rely on.
            Dim typBulkPickSlip As cls_SalesOrderBulkSlip = clsSalesOrderBulkSlip.GetSalesOrderBulkSlip(lBulkSlipID, typConnection, False)

            clsPickSlip = New clsBulkSalesPickSipPrint(lstSalesOrderIDs, typBulkPickSlip, bIsReprint, typConnection)
            If pstPrinterSettings IsNot Nothing Then
                clsPickSlip.PrintDocument(False, typConnection, pstPrinterSettings)
            Else
                clsPickSlip.PrintDocument(True, typConnection)
            End If
            ' Releases the datasets behind the two data views once printing is done.
            clsPickSlip.Dispose()
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region "Initialise Class Functions"
    ''' <summary>
    ''' Rebuilds the shared layout table from the SALES_BULK_PICK_SLIP parameter set. If the set
    ''' comes back empty, the error is reported and the previous table, possibly Nothing, is left in
    ''' place.
    ''' </summary>
    Private Sub LoadFormats(typConnection As IConnectionVars)
        Try
            Dim I As Integer
            Dim dstNewFormat As DataSet = typConnection.prmParameters.GetParamDataset("SALES_BULK_PICK_SLIP", True, False)
            Dim typFormat As cls_Param
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstNewFormat)
                Case Is = True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Is = False
                    ' The language is recorded before the table is replaced, so the constructor's
                    ' language check matches what was just loaded.
                    _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                    _hstPickSlipFormats = New Hashtable
                    For I = 0 To dstNewFormat.Tables(0).Rows.Count - 1
                        typFormat = typConnection.prmParameters.PopulateParam(dstNewFormat, I)
                        ' Later rows with the same Code overwrite earlier ones, so each section
                        ' name maps to exactly one layout.
                        _hstPickSlipFormats(dstNewFormat.Tables(0).Rows(I)("Code")) = typFormat
                    Next
                    ' Sorting the rows newest first and taking row 0 gives the latest edit time
                    ' across all layouts. For example, rows edited at 09:00 and 11:30 store 11:30.
                    _dteLastUpdated = New DataView(dstNewFormat.Tables(0)) With {.Sort = "LastUpdated DESC"}.Item(0).Item("LastUpdated")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' The order of steps matters. The slip and order IDs are stored first because the queries
    ''' embed them. Layouts must be present before any GetReportXML call. Lookups that fail are
    ''' reported through Err_Handler and leave their fields at defaults.
    ''' </summary>
    Public Sub New(lstSalesOrderIDs As List(Of Long), typBulkPickSlip As cls_SalesOrderBulkSlip, bIsReprint As Boolean, typConnection As IConnectionVars)
        Try
            Dim clsManifest As New clsTMS_Manifest
            Dim sSQL As String = ""

            _lstSalesOrderIDs = lstSalesOrderIDs
            _typBulkPickSlip = typBulkPickSlip

            ' The layouts are reloaded when none are cached or the user's language differs from
            ' the cached one. Otherwise they are reloaded only if the parameter set changed after
            ' _dteLastUpdated.
            If _hstPickSlipFormats Is Nothing Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats(typConnection)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "SALES_BULK_PICK_SLIP", typConnection) Then
                LoadFormats(typConnection)
            End If
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            GetBinDetails(typConnection)
            GetDGDetails(typConnection)
            ' Looked up once here so every continued bin line on every page uses the same
            ' translated text.
            _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Exact, "(Cont.)", SearchParam_SortByTypes.Code)

            Dim dstCompanyDetails As DataSet
            Dim clsWarehouse As New clsWarehouse
            Dim clsCustomer As New clsPrincipal
            ' The ID is set before GetDetails fills Code and Description. GetHeader uses ID > 0 to
            ' decide whether to print the warehouse at all.
            _typWarehouse.ID = typBulkPickSlip.WarehouseID
            clsWarehouse.GetDetails(typBulkPickSlip.WarehouseID, _typWarehouse.Code, _typWarehouse.Description, "", "", eSearchField.IDField, typConnection.chlHandler)

            ' The same pattern as the warehouse: a CustomerID of 0 leaves the customer slot blank
            ' on the header.
            _typCustomer.ID = typBulkPickSlip.CustomerID
            clsCustomer.GetDetails(typBulkPickSlip.CustomerID, _typCustomer.DebtorNo, _typCustomer.DebtorName, "", "", eSearchField.IDField, typConnection.chlHandler)

            _bIsReprint = bIsReprint
            _sReprinted = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Exact, "Reprint", SearchParam_SortByTypes.Code)


            _typManifest = clsTMS_Manifest.GetTMS_Manifest(_typBulkPickSlip.ManifestID, typConnection, True)
            ' Two database functions return the manifest's fleet numbers and registrations, each
            ' as one concatenated string, for the header.
            sSQL = " SELECT dbo.ConcatManifestFleet(" & _typBulkPickSlip.ManifestID & ") AS FleetNo, dbo.ConcatManifestRego(" & _typBulkPickSlip.ManifestID & ") AS Rego"
            dstCompanyDetails = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstCompanyDetails)
                Case Is = True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Is = False
                    Dim dtrDetails As DataRow = dstCompanyDetails.Tables(0).Rows(0)
                    ' Both values are stored with ToString, so a NULL result prints as empty text.
                    _sFleetNumbers = dstCompanyDetails.Tables(0).Rows(0)("FleetNo").ToString
                    _sRegos = dstCompanyDetails.Tables(0).Rows(0)("Rego").ToString
            End Select

            'Get Total Items
            GetTotalQtyShipped(typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Print Functions"
    ''' <summary>
    ''' Pages are assembled as text first, and page numbers are filled in only after the total count
    ''' is known. The print version is incremented after both preview and direct printing, as long
    ''' as no exception occurs earlier.
    ''' </summary>
    Friend Sub PrintDocument(bPreview As Boolean, typConnection As IConnectionVars, Optional pstPrinterSettings As PrinterSettings = Nothing)
        Try
            Dim sHeader As String = ""
            Dim iFooterHeight As Integer
            Dim iHeaderHeight As Integer
            Dim iGetLinesHeight As Integer
            Dim iPage As Integer

            ' Starts with a zero-length array, so the ReDim Preserve calls below can append one
            ' page at a time.
            ReDim _sPages(-1)

            ' With no bin rows loaded, nothing is printed and the print version is not
            ' incremented.
            If _dtvBinDetails Is Nothing OrElse _dtvBinDetails.Table Is Nothing Then
                Exit Sub
            End If

            ' The header is built once and pasted onto every page. Only the footer is regenerated
            ' per page, so its print time is current.
            sHeader = GetHeader(iHeaderHeight, typConnection)
            ' This call is made only for its height output, because the footer height must be
            ' reserved from the first page onward.
            GetFooter(iFooterHeight, typConnection)

            ' Each pass of this loop produces one page. The loop ends when neither the lines nor
            ' the summary asked for more room.
            _bMoreToCome = True
            While _bMoreToCome
                _bMoreToCome = False
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight
                iGetLinesHeight = 0
                ' The space left for lines is the page height minus what is used minus the footer.
                ' For example, with a 40 header and a 20 footer, 297 - 40 - 20 = 237.
                _stbCurrentPage.Append(GetLines(dPageHeight - _iCurrPageHeight - iFooterHeight, iGetLinesHeight, typConnection))
                _iCurrPageHeight += iGetLinesHeight
                iGetLinesHeight = 0
                ' The summary is attempted only once all lines have been placed. If it does not
                ' fit, GetSummary sets _bMoreToCome and the next page carries just the header, the
                ' summary and the footer.
                If _bMoreToCome = False Then
                    _stbCurrentPage.Append(GetSummary(dPageHeight - _iCurrPageHeight - iFooterHeight, iGetLinesHeight, typConnection))
                    _iCurrPageHeight += iGetLinesHeight
                    iGetLinesHeight = 0
                End If
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))

            End While
            ' The last page is still in the builder when the loop ends, so it is stored here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            For iPage = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iPage))
                ' The total is known only now, so "%PageNo%" becomes, for example, "2 / 3" on the
                ' second of three pages.
                _stbCurrentPage.Replace("%PageNo%", (iPage + 1) & " / " & _sPages.Length)
                _sPages(iPage) = _stbCurrentPage.ToString
                clsPrinting.GetPrintingImages(_sPages(iPage), _hstImages, typConnection)
            Next
            Dim objPrinting As New PrintPreview(False)
            PrintPreview.SuppressErrors = True
            If bPreview Then
                ' Only super users get the editable preview.
                If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    objPrinting.EditingMode = True
                End If
                objPrinting.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            Else
                ' Errors during direct printing are suppressed by PrintPreview and surface through
                ' its shared ErrorException. They are logged and then cleared so a later print
                ' does not see them again.
                objPrinting.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
                If PrintPreview.ErrorException IsNot Nothing Then
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException.ToString)
                    PrintPreview.ErrorException = Nothing
                End If
            End If

            objPrinting = Nothing
            clsSalesOrderBulkSlip.IncrementPrintVersion(_typBulkPickSlip.ID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the header layout with company, warehouse, customer, delivery run, slip and manifest
    ''' values. Text values are HTML-encoded because they are inserted into markup. The section
    ''' height comes back through iSectionHeight.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim strbHeader As New StringBuilder
            Dim sCompanyDetails As String = ""
            Dim typAddress As cls_Address

            'Get XML
            strbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection))

            typAddress = _typCompanyInfo.PostalAddress
            ' The postal address becomes two lines: the street address, then suburb, state and
            ' postcode separated by spaces.
            sCompanyDetails = typAddress.Address & vbNewLine &
                              typAddress.Suburb & " " & typAddress._StateCode & " " & typAddress.Postcode
            typAddress = Nothing

            strbHeader.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            strbHeader.Replace("%CompanyDetails%", System.Web.HttpUtility.HtmlEncode(sCompanyDetails))
            If _typWarehouse.ID > 0 Then
                strbHeader.Replace("%WarehouseDetails%", System.Web.HttpUtility.HtmlEncode(_typWarehouse.Code & " - " & _typWarehouse.Description))
            Else
                strbHeader.Replace("%WarehouseDetails%", "")
            End If
            strbHeader.Replace("%DeliveryRunDetails%", System.Web.HttpUtility.HtmlEncode(_typBulkPickSlip._DeliveryRunCodes))
            If _typCustomer.ID > 0 Then
                strbHeader.Replace("%CustomerDetails%", System.Web.HttpUtility.HtmlEncode(_typCustomer.DebtorNo & " - " & _typCustomer.DebtorName))
            Else
                strbHeader.Replace("%CustomerDetails%", "")
            End If
            strbHeader.Replace("%SlipNumber%", System.Web.HttpUtility.HtmlEncode(_typBulkPickSlip.SlipNumber))

            strbHeader.Replace("%DateWanted%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typBulkPickSlip.DateCreated, "DATE_Medium")))

            If _bIsReprint Then
                strbHeader.Replace("%Reprint%", System.Web.HttpUtility.HtmlEncode(_sReprinted))
            Else
                strbHeader.Replace("%Reprint%", "")
            End If

            ' The stored print count plus one is shown, since this print has not yet been counted.
            ' A stored 2 prints as 3, and the count is incremented after output.
            strbHeader.Replace("%PrintNumber%", System.Web.HttpUtility.HtmlEncode(_typBulkPickSlip.PrintNumber + 1))

            strbHeader.Replace("%FleetNo%", System.Web.HttpUtility.HtmlEncode(_sFleetNumbers))
            strbHeader.Replace("%Rego%", System.Web.HttpUtility.HtmlEncode(_sRegos))
            strbHeader.Replace("%ManifestNumber%", System.Web.HttpUtility.HtmlEncode(_typManifest.ManifestNumber))
            strbHeader.Replace("%ManifestNotes%", System.Web.HttpUtility.HtmlEncode(_typManifest.Note))
            strbHeader.Replace("%ManifestCounter%", System.Web.HttpUtility.HtmlEncode(_typBulkPickSlip.ManifestCounter))

            sReturn = strbHeader.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' The print time and user name are filled in on each call. PrintDocument calls this once for
    ''' the height and then once per page.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim stbFooter As New StringBuilder
            stbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection))
            stbFooter.Replace("%PrintWhen%", typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime"))
            stbFooter.Replace("%PrintedBy%", System.Web.HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            sReturn = stbFooter.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function


    ''' <summary>
    ''' Lays out bin lines and order lines from _iBinLineCounter onward until the rows run out or
    ''' space does not allow. iAvailable is the room left on the page, and iSectionHeight returns
    ''' the height used. A bin line needs room for itself, one order line and 5 spacing. For
    ''' example, with a bin line of 10 and an order line of 6, at least 21 is needed. Otherwise
    ''' _bMoreToCome is set and the loop stops at the current row.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim strbLines As StringBuilder
        Dim sBinLine As String
        Dim sOrderLine As String
        Dim iBinLineHeight As Integer
        Dim iCurrentHeight As Integer
        Dim iOrderLineHeight As Integer

        Try
            strbLines = New StringBuilder
            sBinLine = ""
            sOrderLine = ""
            ' Tracks the absolute Y position on the page, starting below whatever is already
            ' there, so the %LineY1% placeholders get page coordinates.
            iCurrentHeight = _iCurrPageHeight
            'Get XML
            sBinLine = GetReportXML("Bin Line", iBinLineHeight, typConnection)
            sOrderLine = GetReportXML("Order Line", iOrderLineHeight, typConnection)

            With _dtvBinDetails
                For _iBinLineCounter = _iBinLineCounter To .Count - 1
                    With .Item(_iBinLineCounter)
                        ' A bin line is printed whenever the row starts a new bin-batch group, or
                        ' when a split group resumes at the top of a new page.
                        If _lLastProdWHBatchBinID <> Val(.Item("ProdWHBatchBinID").ToString()) Or _bLineContinued Then
                            If iAvailable < iBinLineHeight + iOrderLineHeight + 5 Then
                                _bMoreToCome = True
                                ' For a new group, the loop just stops, and the whole group starts
                                ' on the next page. For a group already under way, _bLineContinued
                                ' marks that its bin line must be repeated there.
                                If _lLastProdWHBatchBinID <> Val(.Item("ProdWHBatchBinID").ToString()) Then
                                    Exit For
                                Else
                                    _bLineContinued = True
                                    Exit For
                                End If
                            Else
                                ' The builder length and section height are remembered so the bin
                                ' line can be taken back if its DG block will not fit.
                                Dim iBinLineStart As Integer = strbLines.Length
                                Dim iSectionStart As Integer = iSectionHeight
                                ' A 5 gap separates bin groups, but not at the very top of the
                                ' lines section on this page.
                                If iCurrentHeight <> _iCurrPageHeight And iOrderLineHeight > 0 Then
                                    iCurrentHeight += 5
                                    iSectionHeight += 5
                                    iAvailable -= 5
                                End If
                                strbLines.Append(sBinLine)
                                ' The placeholder is replaced across the whole builder, but
                                ' earlier blocks already had theirs replaced, so only the block
                                ' just appended is affected.
                                strbLines.Replace("%LineY1%", iCurrentHeight)
                                clsCommonFunctions.SetXMLPosition(strbLines, "LineYPlus", iCurrentHeight, typConnection)
                                strbLines.Replace("%BinLocationCode%", System.Web.HttpUtility.HtmlEncode(.Item("BinCode").ToString()))
                                strbLines.Replace("%Product%", System.Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString()))
                                strbLines.Replace("%Description%", System.Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString()))
                                strbLines.Replace("%Batch%", System.Web.HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))
                                If IsDBNull(.Item("UseByDate")) Then
                                    strbLines.Replace("%UseBy%", "")
                                Else
                                    strbLines.Replace("%UseBy%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("UseByDate")), "DATE_Short")))
                                End If
                                If IsDBNull(.Item("MfgDate")) Then
                                    strbLines.Replace("%MfgDate%", "")
                                Else
                                    strbLines.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("MfgDate")), "DATE_Short")))
                                End If
                                strbLines.Replace("%Grade%", System.Web.HttpUtility.HtmlEncode(.Item("GradeCode").ToString()))
                                If _bLineContinued Then
                                    strbLines.Replace("%TotalQty%", System.Web.HttpUtility.HtmlEncode(_sContinued))
                                Else
                                    ' The bin total is the sum of QtyShipped over every row with
                                    ' this ProdWHBatchBinID, not just the current row. Rows of 4
                                    ' and 6 print 10.
                                    strbLines.Replace("%TotalQty%", typConnection.mlpProcessor.FormatNumber(GetTotalQty(Val(.Item("ProdWHBatchBinID").ToString()), typConnection), "Decimal"))
                                End If
                                iAvailable = iAvailable - iBinLineHeight
                                iCurrentHeight = iCurrentHeight + iBinLineHeight
                                iSectionHeight = iSectionHeight + iBinLineHeight

                                ' The DG block is printed only with the first bin line of a group,
                                ' never with a continued one.
                                If _bLineContinued = False Then
                                    Dim iLineDGDetailHeight As Integer = 0
                                    strbLines.Append(GetLineDGDetail(iAvailable, iCurrentHeight, iLineDGDetailHeight, typConnection))
                                    ' When the DG block does not fit, the bin line is taken back so
                                    ' the whole group starts on the next page.
                                    If _bMoreToCome Then
                                        strbLines.Length = iBinLineStart
                                        iSectionHeight = iSectionStart
                                        _bLineContinued = False
                                        Exit For
                                    End If
                                    iSectionHeight += iLineDGDetailHeight
                                    iCurrentHeight = iCurrentHeight + iLineDGDetailHeight
                                    iAvailable -= iLineDGDetailHeight
                                End If

                                ' The continuation is used up once the bin line has been printed.
                                _bLineContinued = False
                            End If
                        End If
                        ' Every row, including the first of its group, needs room for its own
                        ' order line. If it does not fit, the group is marked as continued so the
                        ' next page repeats the bin line.
                        If iAvailable < iOrderLineHeight Then
                            _bMoreToCome = True
                            _bLineContinued = True
                            Exit For
                        Else
                            strbLines.Append(sOrderLine)
                            strbLines.Replace("%LineY1%", iCurrentHeight)
                            strbLines.Replace("%OrderNo%", System.Web.HttpUtility.HtmlEncode(.Item("OrderNo").ToString))
                            strbLines.Replace("%LineNo%", System.Web.HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                            strbLines.Replace("%QtyShipped%", typConnection.mlpProcessor.FormatNumber(Val(.Item("QtyShipped").ToString), "Decimal"))
                            strbLines.Replace("%DelArea%", System.Web.HttpUtility.HtmlEncode(.Item("DelArea").ToString))
                            If IsDBNull(.Item("DeliveryDate")) Then
                                strbLines.Replace("%DelDate%", "")
                            Else
                                strbLines.Replace("%DelDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("DeliveryDate")), "DATE_Short")))
                            End If
                            ' Recorded only after the order line is printed. The comparison above
                            ' therefore looks at the last row actually on paper.
                            _lLastProdWHBatchBinID = Val(.Item("ProdWHBatchBinID").ToString())

                            iSectionHeight = iSectionHeight + iOrderLineHeight
                            iCurrentHeight = iCurrentHeight + iOrderLineHeight
                            iAvailable = iAvailable - iOrderLineHeight
                        End If
                    End With
                Next
            End With
            Return strbLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ""
    End Function


    ''' <summary>
    ''' Adds the dangerous-goods block for the current row's product. It returns empty when the
    ''' product has no DG data. It also returns empty when the block does not fit, in which case
    ''' _bMoreToCome and _bLineContinued are set so GetLines rolls back the bin line.
    ''' </summary>
    Private Function GetLineDGDetail(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim iDGHeight As Integer
        Try
            Dim sbLineDGDetail As New StringBuilder
            Dim sDGDetail As String = ""

            'Get XML
            sDGDetail = GetReportXML("Line DG Detail", iDGHeight, typConnection)

            ' Filters the shared DG view to the current row's product and reads it through
            ' _iBinLineCounter. This method therefore depends on being called from inside
            ' GetLines's loop.
            _dtvDGData.RowFilter = "ProductID=" & _dtvBinDetails.Item(_iBinLineCounter).Item("ProductID")
            If _dtvDGData.Count = 0 Then
                Return ""
            ElseIf iAvailable < iDGHeight Then
                _bMoreToCome = True
                _bLineContinued = True
                Return ""
            Else
                Dim decTotalWeight As Decimal

                ' Only the first matching DG row is used.
                With _dtvDGData.Item(0)
                    sbLineDGDetail.Append(sDGDetail)
                    sbLineDGDetail.Replace("%LineY1%", iHeight)
                    sbLineDGDetail.Replace("%Class%", System.Web.HttpUtility.HtmlEncode(.Item("DGClassCode").ToString()))
                    sbLineDGDetail.Replace("%UNNum%", System.Web.HttpUtility.HtmlEncode(.Item("DGUNIDNumber").ToString()))
                    sbLineDGDetail.Replace("%PckGrp%", System.Web.HttpUtility.HtmlEncode(.Item("DGPackGroupCode").ToString()))
                    ' The total weight is the bin-batch total quantity, converted to stock-on-hand
                    ' units, times the stock-on-hand unit weight. For example, if conversion turns
                    ' 12 into 24 and the unit weight is 2.5, the weight is 60.
                    decTotalWeight = GetTotalQty(Val(_dtvBinDetails.Item(_iBinLineCounter).Item("ProdWHBatchBinID").ToString()), typConnection)
                    decTotalWeight = clsUnitOfMeasure.GetStockOnHandUOMQty(CLng(.Item("ProductUOMID")), decTotalWeight, typConnection)
                    decTotalWeight = decTotalWeight * clsUnitOfMeasure.GetStockOnHandWeight(CLng(.Item("ProductID")), typConnection)
                    sbLineDGDetail.Replace("%TotWeight%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decTotalWeight, "Decimal")))

                    iSectionHeight += iDGHeight
                    iHeight = iHeight + iDGHeight
                    iAvailable -= iDGHeight
                End With

                Return sbLineDGDetail.ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Adds the totals section at the current page height if it fits. Otherwise it returns empty
    ''' text and sets _bMoreToCome, which pushes the summary to a new page.
    ''' </summary>
    Private Function GetSummary(dAvail As Double, ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String
        Dim strbSummary As New StringBuilder
        Try
            Dim sSummary As String = ""
            Dim iSummaryHeight As Integer

            'Get XML
            sSummary = GetReportXML("SummaryLine", iSummaryHeight, typConnection)
            If dAvail < iSummaryHeight Then
                _bMoreToCome = True
            Else
                strbSummary.Append(sSummary)
                clsCommonFunctions.SetXMLPosition(strbSummary, "LineYPlus", _iCurrPageHeight, typConnection)
                strbSummary.Replace("%NumItems%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_decTotalItems, "Decimal")))
                ' The order count is the number of sales order IDs passed in, not a count of the
                ' distinct orders found among the bin rows.
                strbSummary.Replace("%NumOrders%", System.Web.HttpUtility.HtmlEncode(_lstSalesOrderIDs.Count))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strbSummary.ToString
    End Function

    ''' <summary>
    ''' Builds a separate view over the same table, so filtering does not disturb _dtvBinDetails or
    ''' its position. It sums QtyShipped for one ProdWHBatchBinID and returns 0 when no row matches.
    ''' </summary>
    Private Function GetTotalQty(lProdWHBatchBinID As Long, typConnection As IConnectionVars) As Decimal
        Try
            Dim dtvTemp As New DataView(_dtvBinDetails.Table)
            dtvTemp.RowFilter = "ProdWHBatchBinID = " & lProdWHBatchBinID

            For I As Integer = 0 To dtvTemp.Count - 1
                GetTotalQty += dtvTemp.Item(I).Item("QtyShipped")
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get Details Functions"
    ''' <summary>
    ''' Loads every picked row of this bulk slip with a non-zero shipped quantity. It excludes lines
    ''' that carry a promotion price ID. The results are sorted by pick sequence, bin, product,
    ''' batch, grade and line number, the walking order the printout follows. It returns False and
    ''' leaves _dtvBinDetails as Nothing when no rows come back, so PrintDocument prints nothing.
    ''' </summary>
    Private Function GetBinDetails(typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "     SELECT * FROM "
            sSQL &= " ( SELECT "
            sSQL &= "     [SalesOrderBatchDetail].[ID] "
            sSQL &= "     , SalesOrderLine.[LineNumber] "
            sSQL &= "     , SalesOrderLine.[ProductID] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProductDesc")
            sSQL &= "     , SalesOrderBatchDetail.[SerialBatchID] "
            sSQL &= "     , SalesOrderBatchDetail.[SerialBatch] "
            sSQL &= "     , SalesOrderBatchDetail.[QtyOrdered]  "
            sSQL &= "     , SalesOrderBatchDetail.[QtyShipped] "
            sSQL &= "     , SalesOrderBatchDetail.[UseByDate] "
            sSQL &= "     , SalesOrderBatchDetail.[GradeID] "
            sSQL &= "     , SalesOrderBatchDetail.[MfgDate] "
            sSQL &= "     , SalesOrderBatchDetail.[SalesOrderLineID]   "
            sSQL &= "     , SalesOrderBatchDetail.[SalesOrderID]  "
            sSQL &= "     , SalesOrderBatchDetail.[ProdWHBatchBinID] "
            sSQL &= "     , WMS_ProdWHBatchBin.[BinLocationID] "
            sSQL &= "     , SalesOrderBatchDetail.[SOHQtyShipped] "
            ' Order and back-order numbers are joined with a dash. For example, "1001" and "2"
            ' give "1001-2".
            sSQL &= "     , SalesOrder.OrderNo + '-' + SalesOrder.BackOrderNo AS OrderNo "
            sSQL &= "     , [PickUpDeliveryArea].[Code] AS DelArea "
            sSQL &= "     , [SalesOrder].[DeliveryDate] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "GradeCode")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinCode")
            sSQL &= ", [WMS_BinLocation].PickSequenceNo " & vbNewLine
            sSQL &= " FROM SalesOrderBatchDetail "
            sSQL &= " LEFT JOIN [SalesOrderLine] ON SalesOrderLine.ID = SalesOrderBatchDetail.SalesOrderLineID "
            sSQL &= " INNER JOIN SalesOrder ON SalesOrder.ID = SalesOrderBatchDetail.SalesOrderID "
            sSQL &= " LEFT JOIN Param AS [GradeParam] ON [GradeParam].[ID] = [SalesOrderBatchDetail].[GradeID] "
            sSQL &= " LEFT JOIN Param_ML AS [GradeParam_ML] ON [GradeParam_ML].[ParamID] = [GradeParam].[ID] "
            sSQL &= " AND [GradeParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL &= " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = SalesOrderBatchDetail.ProdWHBatchBinID "
            sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID "
            sSQL &= " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID AND WMS_BinLocation_ML.LanguageID = " & sysInfo.CurrentLanguageID & ") "
            sSQL &= " LEFT JOIN PickUpDeliveryArea ON PickUpDeliveryArea.ID = SalesOrder.DestinationAreaID "
            sSQL &= " LEFT JOIN PickUpDeliveryArea_ML ON (PickUpDeliveryArea_ML.PickUpDeliveryAreaID = PickUpDeliveryArea.ID AND PickUpDeliveryArea_ML.LanguageID = " & sysInfo.CurrentLanguageID & ") "
            sSQL &= " LEFT JOIN Product ON Product.ID = SalesOrderLine.ProductID "
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID & ") "
            ' Rows are selected by the bulk slip ID, not by _lstSalesOrderIDs. The printed lines
            ' therefore reflect every order linked to the slip in the database.
            sSQL &= " WHERE SalesOrder.BulkPickSlipID = " & _typBulkPickSlip.ID
            sSQL &= " AND SalesOrderBatchDetail.QtyShipped <> 0 "
            sSQL &= " AND SalesOrderLine.PromotionPriceID = 0 "
            sSQL &= " ) AS BinDetails "
            sSQL &= " ORDER BY PickSequenceNo, BinCode, ProductCode, SerialBatch, GradeCode, LineNumber"


            Dim dstBinNos As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBinNos)
                Case Is = True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case Else
                    _dtvBinDetails = New DataView(dstBinNos.Tables(0))
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads dangerous-goods details for each product that appears on the given sales orders. Order
    ''' lines are first grouped by product and line unit, with their shipped quantities summed. Only
    ''' products with a DG class above 0 are kept, so products without DG data find no row later.
    ''' </summary>
    Private Sub GetDGDetails(typConnection As IConnectionVars)
        Try
            Dim sSQL As String = ""
            sSQL = "  SELECT "
            sSQL &= "  DGClassID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGClass", "P_DGClass_ML", "DGClassCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGClass", "P_DGClass_ML", "DGClassDesc")

            sSQL &= ", DGSubClassID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassDesc")

            sSQL &= ", DGPackGroupID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupDesc")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DGShippingDesc", "Product", "Product_ML", "DGShippingDesc")

            sSQL &= ", DGUNIDNumber "
            sSQL &= ", DGEPGNumber "

            sSQL &= ", DGUOM.ID AS DGPackTypeUOMID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackTypeUOM", "P_DGPackTypeUOM_ML", "DGPackTypeUOMDesc")

            sSQL &= ", Product.ID as ProductID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            'We Use ShortDesc here like ShippingLabel.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ProductDesc")

            sSQL &= ", ProdAltUOM.Weight AS NetWeight "
            sSQL &= ", SalesOrderProducts.QtyShipped "
            sSQL &= ", LineUOM.ConversionQty * SalesOrderProducts.QTYShipped AS SOHQuantity "

            sSQL &= ", SalesOrderProducts.ProductUOMID "
            sSQL &= ", LineUOM.ConversionQty * SalesOrderProducts.QTYShipped * "
            sSQL &= "  ProdAltUOM.Weight as TotalWeight "
            sSQL &= "  FROM  "

            'Get Total Weight/Total Class
            sSQL &= "  ( SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID "
            sSQL &= "  , SUM(QTYShipped) AS QTYShipped , SalesOrderLine.ProductUOMID"
            sSQL &= "  FROM SalesOrderLine WHERE SalesOrderID IN ("
            ' Builds a comma-separated ID list. For example, IDs 5, 8 and 9 give "5, 8, 9".
            For iSO As Integer = 0 To _lstSalesOrderIDs.Count - 1
                If iSO > 0 Then
                    sSQL &= ", "
                End If
                sSQL &= _lstSalesOrderIDs(iSO)
            Next
            'Need to add all SalesOrderIDs
            sSQL &= " ) "
            sSQL &= "    GROUP BY ProductID, SalesOrderLine.ProductUOMID) AS SalesOrderProducts "

            sSQL &= "  INNER JOIN Product ON Product.ID = SalesOrderProducts.ProductID "
            sSQL &= "  LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL &= "  LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            sSQL &= "  LEFT JOIN Param_ML AS P_DGClass_ML ON P_DGClass_ML.ParamID = "
            sSQL &= "  P_DGClass.ID AND P_DGClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL &= "  LEFT JOIN Param AS P_DGSubClass ON P_DGSubClass.ID = Product.DGSubClassID "
            sSQL &= "  LEFT JOIN Param_ML AS P_DGSubClass_ML ON P_DGSubClass_ML.ParamID = "
            sSQL &= "  P_DGSubClass.ID AND P_DGSubClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL &= "  LEFT JOIN Param AS P_DGPackGroup ON P_DGPackGroup.ID = Product.DGPackGroupID "
            sSQL &= "  LEFT JOIN Param_ML AS P_DGPackGroup_ML ON P_DGPackGroup_ML.ParamID = "
            sSQL &= "  P_DGPackGroup.ID AND P_DGPackGroup_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL &= "  LEFT JOIN Param AS P_DGPackTypeUOM ON P_DGPackTypeUOM.ID = Product.DGPackTypeUOMID "
            sSQL &= "  LEFT JOIN Param_ML AS P_DGPackTypeUOM_ML ON P_DGPackTypeUOM_ML.ParamID = "
            sSQL &= "  P_DGPackTypeUOM.ID AND P_DGPackTypeUOM_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL &= "  LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
            sSQL &= "  AND ProdAltUOM.UOMID = Product.SOH_UOMID "
            sSQL &= "  LEFT JOIN ProdAltUOM AS DGUOM ON DGUOM.ProductID = Product.ID "
            sSQL &= "  AND DGUOM.UOMID = Product.DGPackTypeUOMID "
            sSQL &= "  LEFT JOIN ProdAltUOM AS LineUOM ON LineUOM.ID = SalesOrderProducts.ProductUOMID "
            sSQL &= "  WHERE Product.DGClassID > 0 "

            _dtvDGData = typConnection.dbcConnector.GetDataView(sSQL)

            ' A failed query is reported here. The view is still kept, so GetLineDGDetail relies
            ' on it not being Nothing.
            If _dtvDGData.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sums the shipped quantity using the same slip, non-zero and promotion filters as
    ''' GetBinDetails. The summary total therefore matches the rows printed.
    ''' </summary>
    Private Sub GetTotalQtyShipped(typConnection As IConnectionVars)
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT SUM(SalesOrderBatchDetail.[QtyShipped]) AS QtyShipped "
            sSQL &= " FROM SalesOrderBatchDetail "
            sSQL &= " LEFT JOIN [SalesOrderLine] ON SalesOrderLine.ID = SalesOrderBatchDetail.SalesOrderLineID "
            sSQL &= " INNER JOIN SalesOrder ON SalesOrder.ID = SalesOrderBatchDetail.SalesOrderID "
            sSQL &= " WHERE SalesOrder.BulkPickSlipID = " & _typBulkPickSlip.ID
            sSQL &= " AND SalesOrderBatchDetail.QtyShipped <> 0 "
            sSQL &= " AND SalesOrderLine.PromotionPriceID = 0 "
            Dim dstBinNos As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBinNos)
                Case Is = True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Is = False
                    ' The SUM is NULL when no rows match. In that case _decTotalItems keeps its
                    ' default of 0.
                    If IsDBNull(dstBinNos.Tables(0).Rows(0)("QtyShipped")) = False Then
                        _decTotalItems = dstBinNos.Tables(0).Rows(0)("QtyShipped")
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the layout text for a section and sets its height. An unknown section name returns
    ''' an empty string and leaves the caller's height variable unchanged.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim sXML As String = ""
        Try
            Dim typFormat As cls_Param

            typFormat = _hstPickSlipFormats.Item(sReportName)
            If typFormat IsNot Nothing Then
                sXML = typFormat.TextField4
                iSectionHeight = typFormat.NumField1
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sXML
    End Function
#End Region

#Region "IDisposable"
    Private disposedValue As Boolean

    ''' <summary>
    ''' Disposes each data view and the DataSet behind it, then drops the reference. Calls after the
    ''' first do nothing because of disposedValue.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _dtvBinDetails IsNot Nothing Then
                    _dtvBinDetails.Table.DataSet.Dispose()
                    _dtvBinDetails.Dispose()
                    _dtvBinDetails = Nothing
                End If

                If _dtvDGData IsNot Nothing Then
                    _dtvDGData.Table.DataSet.Dispose()
                    _dtvDGData.Dispose()
                    _dtvDGData = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
