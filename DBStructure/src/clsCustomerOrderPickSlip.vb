' Builds customer order picking slips and despatch dockets as page-markup strings from templates
' stored in parameters, then previews them, prints them or writes them to PDF. The shared entry
' points load the order, construct an instance and call PrintDocument; the constructor caches
' templates per language, reads option flags and loads the line, bin, batch and dangerous-goods
' rows. PrintDocument fills pages in a loop. Each builder spends a height budget and, when it runs
' short, sets _bMoreToCome and keeps its position in a counter field so the next page resumes
' there. Templates, alternative-format lookups and the reprint flag are Shared across instances,
' and IsDespatch must be set after construction.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Web
Imports CommonLibrary
Imports CentralHandlerLibrary

Public Class clsCustomerOrderPickSlip

    Implements IDisposable

    ''' <summary>
    ''' Vertical budget for the main pages, in the same units as the section heights that
    ''' GetReportXML reads from each template's NumField1. PrintDocument subtracts the header,
    ''' footer and used height from it to get the space it hands to the line builders.
    ''' </summary>
    Private Const dPageHeight As Double = 297
    ''' <summary>
    ''' Smaller vertical budget, used only when laying out the dangerous-goods pages that are
    ''' appended after the main pages.
    ''' </summary>
    Private Const dLandscapePageHeight As Double = 210
    ''' <summary>
    ''' Template table that GetReportXML reads; it points at either _hstStandardFormats or
    ''' _hstAlternativeFormats. Because it is Shared, the most recent constructor decides which
    ''' templates every later lookup uses. An instance must therefore build its pages before another
    ''' instance is constructed, which is the order the shared print routines follow.
    ''' </summary>
    Private Shared _hstCustOrderFormats As Hashtable
    ''' <summary>
    ''' Cache of the CUSTOMER_PICK_SLIP templates keyed by template Code. The constructor reloads it
    ''' when it is empty, when the current language differs from _lLastLanguageID, or when
    ''' IsUpdatedSince reports a change after _dteLastUpdated.
    ''' </summary>
    Private Shared _hstStandardFormats As Hashtable
    ''' <summary>
    ''' Newest LastUpdated value among the loaded standard templates, written by LoadFormats and
    ''' compared by IsUpdatedSince on each construction.
    ''' </summary>
    Private Shared _dteLastUpdated As DateTime
    ''' <summary>
    ''' Language the standard cache was loaded for. LoadFormats writes it only when rows were found,
    ''' so an empty load keeps the old value and the next construction tries the load again.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' Cache for the alternative template set named by _sFormatName. It has its own update time and
    ''' language in the two fields below, so switching between the standard and alternative sets
    ''' leaves the other cache intact.
    ''' </summary>
    Private Shared _hstAlternativeFormats As Hashtable
    Private Shared _dteAltLastUpdated As DateTime
    Private Shared _lAltLastLanguageID As Long
    ''' <summary>
    ''' Field-name parameter chosen by the ALT_CO_PRINT_FIELD option. GetAlternatePrintFormat
    ''' fetches it on the first call only and reuses it afterwards.
    ''' </summary>
    Private Shared _typPrintField As cls_Param
    ''' <summary>
    ''' Last alternative-format link parameter. It is re-read only when the customer group held in
    ''' _lAltFieldID changes.
    ''' </summary>
    Private Shared _typAltFormatLink As cls_Param
    ''' <summary>
    ''' Last alternative-format parameter. It is re-read only when the link's NumField2 differs from
    ''' _lAltFormatID, and its TextField1 names the template set.
    ''' </summary>
    Private Shared _typAltFormat As cls_Param
    ''' <summary>
    ''' Keys of the last lookup chain that was resolved: the customer group ID and the format
    ''' parameter ID.
    ''' </summary>
    Private Shared _lAltFieldID, _lAltFormatID As Long
    ''' <summary>
    ''' Parameter name of the alternative template set last loaded into _hstAlternativeFormats.
    ''' </summary>
    Private Shared _sFormatName As String
    ''' <summary>
    ''' Markup of the page being assembled. PrintDocument moves it into _sPages at each page break
    ''' and reuses the same field when it renumbers pages and stamps copies.
    ''' </summary>
    Private _stbCurrentPage As New Text.StringBuilder
    ''' <summary>
    ''' Finished pages in print order. The array starts empty, grows by one per page, and is what
    ''' PrintDocument returns.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' _iPageNumber only tells the page loop whether a previous page must be stored. _iLineCounter
    ''' and _iBatchLineCounter are resume points into the order rows and into the current line's bin
    ''' rows. They keep their values across pages because the builders use them directly as loop
    ''' variables.
    ''' </summary>
    Private _iPageNumber As Integer, _lCurrentID As Long, _iLineCounter, _iBatchLineCounter As Integer
    ''' <summary>
    ''' _bMoreToCome is set by any builder that runs out of height, and it keeps the page loop
    ''' going. _bLineContinued marks a line that was cut. The next page then repeats that line's
    ''' detail with the continued text, and the line's totals are not counted twice.
    ''' </summary>
    Private _bLineContinued, _bMoreToCome As Boolean
    ''' <summary>
    ''' Shared reprint flag. GetCustOrderHeader sets it from the order's print counts and
    ''' GetDGHeader reads it later, so the page header must be built before the dangerous-goods
    ''' header.
    ''' </summary>
    Private Shared _bReprinted As Boolean
    ''' <summary>
    ''' Height already used on the current page; it is also the Y position where the next section
    ''' starts.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _typCustomerOrder As cls_CustomerOrder
    ''' <summary>
    ''' Running totals, added line by line as lines are placed, so a footer built for an earlier
    ''' page shows the totals reached so far. _decCurTotal grows by the order total every time a
    ''' footer is built.
    ''' </summary>
    Private _decCurTotal, _decGSTTotal, _decProductVolumeTotal, _decProductWeightTotal As Decimal
    Private _decProductMinFillWeightTotal As Decimal = 0
    Private _decQtyTotal As Decimal
    Private _lLastLineID As Long
    ''' <summary>
    ''' Images referenced by the pages, keyed by name. It is filled as pages are finished and
    ''' exposed through Images, so batch printing can merge the tables of several orders.
    ''' </summary>
    Private _hstImages As New Hashtable
    Public ReadOnly Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
    End Property
    Private _typCompanyInfo As cls_CompanyInfo
    ''' <summary>
    ''' Order lines loaded by GetBinDetails, ordered by line ID or by product code. The row indexes
    ''' kept in _iLineCounter refer to this table.
    ''' </summary>
    Private _dtsOrderLines As DataSet
    ''' <summary>
    ''' Bin and batch rows for the whole order. GetBatchBinLines narrows the view to one order line
    ''' with RowFilter and Sort, and GetLinesInBinOrder sorts it by pick sequence, so its current
    ''' filter depends on the last builder that ran.
    ''' </summary>
    Private _dtvBinDetails As DataView
    ''' <summary>
    ''' Dangerous-goods rows per product and line unit. Builders set RowFilter to one ProductID and
    ''' read Item(0), and PrintDocument clears the filter before it lays out the dangerous-goods
    ''' pages.
    ''' </summary>
    Private _dtvDGData As DataView
    ''' <summary>
    ''' Dangerous-goods rows grouped by shipping and class attributes. This view is loaded only when
    ''' PRINT_GROUPED_DG_INFO_LINES is on, and GetDGLines reads it only under that same option.
    ''' </summary>
    Private _dtvDGDataGroupByPrintOut As DataView
    Private _bDespatchDocket As Boolean
    ''' <summary>
    ''' Must be set after New. The constructor runs while _bDespatchDocket is still False, so it
    ''' always reads the pick-slip options, and only a True value here clears them again. Setting
    ''' False restores nothing.
    ''' </summary>
    WriteOnly Property IsDespatch() As Boolean
        Set(ByVal Value As Boolean)
            _bDespatchDocket = Value
            ' Pick-slip options read by the constructor do not apply to despatch dockets.
            If Value Then
                _bCombineProductBatch = False
                _bShowPalletBreakdown = False
                _bShowCartonQty = False
                _lCartonUOMID = 0
                _sCartonUOMCode = ""
                _bShowInnerOuter = False
            End If
        End Set
    End Property
    Private _bCombineProductBatch As Boolean = False
    Private _bShowPalletBreakdown As Boolean = False
    Private _bShowCartonQty As Boolean = False
    Private _lCartonUOMID As Long = 0
    Private _sCartonUOMCode As String = ""
    Private _bShowInnerOuter As Boolean = False
    Private _typCustOrderDefaultValueVar As clsDefaultValueVar
    ''' <summary>
    ''' Document batch rows for the order, filtered to one order line at a time by DocumentLineID. A
    ''' despatch docket prints these instead of bin rows when a line has any.
    ''' </summary>
    Private _dtvProductBatches As DataView
    ''' <summary>
    ''' Totals of the remainder and the whole-carton counts computed in ReplaceBatchBinVariables.
    ''' The footer prints them only on the last page.
    ''' </summary>
    Private _decInnerQty, _decOuterQty As Decimal
    ''' <summary>
    ''' Bytes of the first non-null product ImageContent met while lines are laid out. Every later
    ''' image must match it, and a despatch docket uses it as the debtor logo.
    ''' </summary>
    Private _bytProductImage() As Byte = Nothing
    ''' <summary>
    ''' _sContinued holds the translated continued marker shown in the quantity cells of a repeated
    ''' line. _sDespatchCopy holds the copy label most recently used when stamping despatch copies.
    ''' </summary>
    Private _sContinued, _sDespatchCopy As String
    ''' <summary>
    ''' Holds one entry per bin or batch row filled while the pallet option is on. After each page's
    ''' lines, GetPalletBreakdown prints the entries from _iPalletLineCounter onward.
    ''' </summary>
    Private _lstPalletBreakdown As New List(Of cls_PalletBreakDown)
    Private _iPalletLineCounter As Integer

    Public WriteOnly Property DespatchCopy() As String
        Set(ByVal Value As String)
            _sDespatchCopy = Value
        End Set
    End Property
    ''' <summary>
    ''' Raised once per requested order ID in PickAndPrintCustOrders, whether that order was queued,
    ''' auto-despatched or skipped. Listeners can therefore count progress against the length of the
    ''' list.
    ''' </summary>
    Public Event OrderProcessed(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Sorts the requested orders by physical status, then prints pick slips for the orders that
    ''' still need picking. Status types 1 and 2 first try AutoDespatch and are queued only if it
    ''' does not return True. Type 10 is queued directly, and any other type is skipped. The queued
    ''' list is printed once, either as one RDLC criterion or through PrintBatchCustomerOrders with
    ''' the given printer name.
    ''' </summary>
    Public Sub PickAndPrintCustOrders(ByVal lstCustomerOrderIDs As List(Of Long), ByVal typConnection As IConnectionVars, ByVal sPickingSlipPrinterName As String, ByVal typRePriceConsignment As IRepriceConsignment)
        Try

            Dim lstPickedCustOrderIDs As New List(Of Long)
            Dim lCustomerOrderID, lCustomerOrderStatus As Long
            Dim typCustOrderp As clsLANTAVIAForms
            Dim iCustomerOrderStatusType As Integer

            For Each lCustomerOrderID In lstCustomerOrderIDs
                lCustomerOrderStatus = clsCustomerOrder.GetCustomerOrderStatus(lCustomerOrderID, typConnection)

                ' The order's physical status ID is mapped to its status type through the
                ' NumField1 column of the CUSTOMER_ORDER_PHYSICAL_STATUS parameter.
                iCustomerOrderStatusType = clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", lCustomerOrderStatus, ReturnTypes.NumField1)
                Select Case iCustomerOrderStatusType
                    Case 1, 2
                        ' AutoDespatch also returns False when it fails, so an order whose
                        ' automatic despatch throws is still queued for a printed pick slip.
                        If Not AutoDespatch(lCustomerOrderID, typConnection, typRePriceConsignment) Then
                            lstPickedCustOrderIDs.Add(lCustomerOrderID)
                        End If
                    Case 10
                        lstPickedCustOrderIDs.Add(lCustomerOrderID)
                End Select
                RaiseEvent OrderProcessed(Me, New System.EventArgs)
            Next

            ' Created with print-preview output only to read the configured ReportFormat and, for
            ' RDLC, to pass the criteria and print.
            typCustOrderp = New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.LANTAVIA_FORM_CUSTOMER_ORDER_PICK_SLIP, enumLANTAVIAFormsOutputDestination.cLANTAVIAFormsOutputDestination_PrintPreview)
            ' RDLC formats get the whole picked ID list as one report criterion. Other formats build each
            ' order here and print all of them as one job.
            Select Case typCustOrderp.ReportFormat
                Case enumLANTAVIAFormsReportFormat.cLANTAVIAFormsReportFormat_RDLC
                    typCustOrderp.Criteria("CustomerOrderID") = lstPickedCustOrderIDs
                    typCustOrderp.Print()
                Case Else
                    ' An empty printer name makes the batch routine show one combined document. A
                    ' given name makes each order print on its own inside PrintDocument.
                    PrintBatchCustomerOrders(lstPickedCustOrderIDs, typConnection, sPickingSlipPrinterName)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Tries to allocate every line of the order to bins and, when nothing is left to pick, saves
    ''' the order through UpdateCustomerOrder. For each line, AutoPopulateBins is called with the
    ''' line's QtyShipped, and its return values are summed in decQtytoPick. A zero return attaches
    ''' the batch rows held for that line to the line object, along with any new package IDs. The
    ''' function returns the update's result only when the sum is zero; otherwise it returns its
    ''' default, False.
    ''' </summary>
    Private Function AutoDespatch(ByVal lCustomerOrderID As Long, ByVal typConnection As IConnectionVars, ByVal typRePriceConsignment As IRepriceConsignment) As Boolean
        Dim typCustomerOrder As cls_CustomerOrder

        Try
            Dim typBatchDetail As cls_CustomerOrderBatchDetail
            Dim dtsCustomerOrderLines As DataSet
            Dim dtsBatchDetails As DataSet
            Dim i As Integer
            Dim decAvailBatchQty As Decimal
            Dim decQtytoPick As Decimal = 0
            Dim decOutstandingQty As Decimal

            typCustomerOrder = clsCustomerOrder.GetCustomerOrder(lCustomerOrderID, typConnection, False)
            dtsCustomerOrderLines = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection)
            dtsBatchDetails = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOrder, typConnection)
            ' Extra charges are loaded into the order object before it may be passed to
            ' UpdateCustomerOrder below.
            clsCustomerOrderExtraCharges.PopulateCustomerExtraCharges(clsCustomerOrderExtraCharges.GetCustomerExtraChargesDataset(typCustomerOrder, typConnection), typCustomerOrder, typConnection)

            Dim dtvBatchDetails As New DataView(dtsBatchDetails.Tables(0))

            ' The line object is added before allocation, so CustomerOrderLines.Item(i) below
            ' matches dataset row i.
            For i = 0 To dtsCustomerOrderLines.Tables(0).Rows.Count - 1
                typCustomerOrder.CustomerOrderLines.Add(clsCustomerOrderLine.Populate_CustomerOrderLine(dtsCustomerOrderLines, typConnection, i))
                ' The allocation call receives the whole line and batch tables with row index i,
                ' the line's QtyShipped, and the order's warehouse, principal and grade settings,
                ' with today's date.
                decAvailBatchQty = clsProductWarehouseBatchBin.AutoPopulateBins(dtsCustomerOrderLines, dtsBatchDetails, i, CDec(dtsCustomerOrderLines.Tables(0)(i)("QtyShipped")), typCustomerOrder.WarehouseID, Today, "CustomerOrderLineID", "QtyShipped", typCustomerOrder.PrincipalID, typConnection, False, False, typCustomerOrder.GradeID, typCustomerOrder.GradedStockOnly = YesNoType.Yes)

                If decAvailBatchQty = 0 Then
                    ' Commits the row changes made by the allocation call before the view is
                    ' filtered and read.
                    dtvBatchDetails.Table.AcceptChanges()
                    ' Limits the view to this line's batch rows; Populate_CustomerOrderBatchDetail
                    ' then reads them by view index c.
                    dtvBatchDetails.RowFilter = "CustomerOrderLineID = " & typCustomerOrder.CustomerOrderLines.Item(i).ID

                    For c As Integer = 0 To dtvBatchDetails.Count - 1
                        With typCustomerOrder.CustomerOrderLines.Item(i)
                            typBatchDetail = clsCustomerOrderBatchDetail.Populate_CustomerOrderBatchDetail(dtvBatchDetails, typConnection, c)
                            .BatchDetailLines.Add(typBatchDetail)
                            ' PackageLines collects each non-zero PackageID once, and a batch row
                            ' whose package is already listed adds nothing. For example, rows with
                            ' packages 7, 7 and 0 yield one package line.
                            If typBatchDetail.PackageID > 0 AndAlso typCustomerOrder.PackageLines.Exists(Function(typPackLine) typPackLine.PackageID = typBatchDetail.PackageID) = False Then
                                typCustomerOrder.PackageLines.Add(New cls_CustomerOrderPackage)
                                typCustomerOrder.PackageLines(typCustomerOrder.PackageLines.Count - 1).PackageID = typBatchDetail.PackageID
                            End If
                        End With
                    Next
                End If

                decQtytoPick += decAvailBatchQty
            Next

            ' A line with a non-zero allocation return leaves the order unsaved here, and the
            ' caller prints a pick slip for it instead.
            If decQtytoPick = 0 Then
                AutoDespatch = clsCustomerOrder.UpdateCustomerOrder(typCustomerOrder, False, False, typConnection, typRePriceConsignment)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prints one pick slip. It uses the order object it is given or loads one, builds a fresh
    ''' instance, and then previews when no printer is named or prints straight to the named
    ''' printer. When the pages are built, GetCustOrderHeader replaces the reprint flag set here
    ''' with a value taken from the order's pick-slip print count.
    ''' </summary>
    Public Shared Sub PrintCustomerOrderPickSlip(ByVal lCustomerOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bReprint As Boolean = False, Optional ByVal typCustomerOrder As cls_CustomerOrder = Nothing, Optional ByVal sPrinterName As String = "")
        Try
            Dim typCustomerOrderPS As clsCustomerOrderPickSlip
            _bReprinted = bReprint
            If typCustomerOrder Is Nothing Then
                typCustomerOrder = clsCustomerOrder.GetCustomerOrder(lCustomerOrderID, typConnection, False)
            End If
            typCustomerOrderPS = New clsCustomerOrderPickSlip(typCustomerOrder, typConnection)
            If sPrinterName = "" Then
                typCustomerOrderPS.PrintDocument(True, typConnection)
            Else
                typCustomerOrderPS.PrintDocument(False, typConnection, sPrinterName)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints one despatch docket, choosing the output in this order: a PDF path writes a file with
    ''' no preview or printer; otherwise an empty printer name previews and a given name prints
    ''' directly. An order object passed in first has its DespatchPrintCount refreshed from the
    ''' database, so the reprint marker follows the stored count.
    ''' </summary>
    Public Shared Sub PrintDespatchDocket(
        ByVal lCustomerOrderID As Long,
        ByVal typConnection As IConnectionVars,
        Optional ByVal bReprint As Boolean = False,
        Optional ByVal typCustomerOrder As cls_CustomerOrder = Nothing,
        Optional ByVal sPrinterName As String = "",
        Optional ByVal sPDFOutputPath As String = "")
        Try
            Dim typCustomerOrderDD As clsCustomerOrderPickSlip
            Dim sSQL As String = ""
            Dim dtsCustomerOrder As DataSet

            _bReprinted = bReprint

            If typCustomerOrder Is Nothing Then
                typCustomerOrder = clsCustomerOrder.GetCustomerOrder(lCustomerOrderID, typConnection, False)
            Else
                ' The numeric order ID is concatenated into the query text. An empty result leaves
                ' the object's count as it was.
                sSQL = "SELECT DespatchPrintCount FROM CustomerOrder WHERE ID = " & lCustomerOrderID
                dtsCustomerOrder = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsCustomerOrder) = TrueFalseErrorType.False Then
                    typCustomerOrder.DespatchPrintCount = dtsCustomerOrder.Tables(0).Rows(0)("DespatchPrintCount")
                End If

            End If

            ' A stored despatch count above zero marks the docket as a reprint. GetCustOrderHeader
            ' applies the same rule when it builds the header.
            If typCustomerOrder.DespatchPrintCount > 0 Then
                _bReprinted = True
            End If


            typCustomerOrderDD = New clsCustomerOrderPickSlip(typCustomerOrder, typConnection)
            ' Set after New so that the pick-slip options read by the constructor are cleared
            ' before PrintDocument lays out the pages.
            typCustomerOrderDD.IsDespatch = True
            If sPDFOutputPath <> "" Then
                typCustomerOrderDD.PrintDocument(False, typConnection, "", sPDFOutputPath)
            Else
                If sPrinterName = "" Then
                    typCustomerOrderDD.PrintDocument(True, typConnection)
                Else
                    typCustomerOrderDD.PrintDocument(False, typConnection, sPrinterName)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds pick slips for several orders and joins their pages into one document. Each order
    ''' gets its own instance and a PrintDocument call without preview. With a printer name, each
    ''' order is printed inside that call, so the joined document is only sent to PrintToPrinter
    ''' here when no name was given. Orders for which PrintDocument returns Nothing are left out.
    ''' </summary>
    Public Shared Sub PrintBatchCustomerOrders(ByVal lstCustomerOrderIDs As List(Of Long), ByVal typConnection As IConnectionVars, Optional ByVal sPrinterName As String = "")
        Try
            Dim typCustomerOrders As cls_CustomerOrder
            Dim typCOP As clsCustomerOrderPickSlip
            Dim i, iX, iContinueAt As Integer
            Dim sDocument(), sReportPages() As String
            Dim hshImages As New Hashtable


            sDocument = New String() {}
            For i = 0 To lstCustomerOrderIDs.Count - 1
                typCustomerOrders = clsCustomerOrder.GetCustomerOrder(lstCustomerOrderIDs.Item(i), typConnection, False)

                With typCustomerOrders
                    typCOP = New clsCustomerOrderPickSlip(typCustomerOrders, typConnection)
                    ' The shared reprint flag is set for each order from its pick-slip print count
                    ' before that order's pages are built.
                    If typCustomerOrders.PickSlipPrintCount > 0 Then
                        _bReprinted = True
                    Else
                        _bReprinted = False
                    End If
                    sReportPages = typCOP.PrintDocument(False, typConnection, sPrinterName)
                    ' Merges this order's images into the combined table; a key that is already
                    ' present is replaced by this order's image.
                    For Each oKey As Object In typCOP.Images.Keys
                        hshImages(oKey) = typCOP.Images(oKey)
                    Next
                End With
                ' PrintDocument returns Nothing when a line builder reported an error and it left
                ' early, so that order contributes no pages.
                If sReportPages Is Nothing Then Continue For

                ' Appends the new pages. With 3 pages already held and 2 new ones, iContinueAt is
                ' 3, the array is resized to upper bound 4, and the new pages land at indexes 3
                ' and 4.
                iContinueAt = sDocument.Length

                ReDim Preserve sDocument(sDocument.Length + (sReportPages.Length - 1))

                For iX = 0 To sReportPages.Length - 1
                    sDocument(iContinueAt + iX) = sReportPages(iX)
                Next
            Next

            ' And evaluates both sides. Pages are sent only when at least one order produced pages
            ' and no printer was named.
            If sDocument.Length > 0 And sPrinterName = "" Then
                Dim prvPrintPreview As New Print_Preview.PrintPreview(False)
                prvPrintPreview.PrintToPrinter(sDocument, typConnection.chlHandler.ApplicationObject, hshImages, False)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds despatch dockets for several orders and prints them as one job. Each instance is
    ''' switched to despatch mode after New, and PrintDocument is called with no preview, printer or
    ''' PDF. Each call therefore only builds pages, including copies and dangerous-goods pages, and
    ''' updates the order's print flags. Printing happens once at the end: to pstPrinter when given,
    ''' otherwise through the default PrintToPrinter overload.
    ''' </summary>
    Public Shared Sub PrintBatchDespatchDocket(ByVal lstCustomerOrderIDs As List(Of Long), ByVal typConnection As IConnectionVars, Optional ByVal pstPrinter As Printing.PrinterSettings = Nothing)
        Try
            Dim typCustomerOrders As cls_CustomerOrder
            Dim typCustOrderDD As clsCustomerOrderPickSlip
            Dim i, iX, iContinueAt As Integer
            Dim sDocument(), sReportPages() As String
            Dim hshImages As New Hashtable

            sDocument = New String() {}
            For i = 0 To lstCustomerOrderIDs.Count - 1
                typCustomerOrders = clsCustomerOrder.GetCustomerOrder(lstCustomerOrderIDs.Item(i), typConnection, False)

                With typCustomerOrders
                    typCustOrderDD = New clsCustomerOrderPickSlip(typCustomerOrders, typConnection)
                    typCustOrderDD.IsDespatch = True
                    sReportPages = typCustOrderDD.PrintDocument(False, typConnection)
                    For Each oKey As Object In typCustOrderDD.Images.Keys
                        hshImages(oKey) = typCustOrderDD.Images(oKey)
                    Next
                End With
                If sReportPages Is Nothing Then Continue For

                iContinueAt = sDocument.Length

                ReDim Preserve sDocument(sDocument.Length + (sReportPages.Length - 1))

                For iX = 0 To sReportPages.Length - 1
                    sDocument(iContinueAt + iX) = sReportPages(iX)
                Next
            Next

            If sDocument.Length > 0 Then
                Dim prvPrintPreview As New Print_Preview.PrintPreview(False)
                If Not pstPrinter Is Nothing Then
                    prvPrintPreview.PrintToPrinter(sDocument, typConnection.chlHandler.ApplicationObject, pstPrinter, hshImages)
                Else
                    prvPrintPreview.PrintToPrinter(sDocument, typConnection.chlHandler.ApplicationObject, hshImages, False)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the parameter rows named sParamName into a table keyed by each row's Code, so a
    ''' template is found by a section name such as "Line Detail". The return value is never
    ''' Nothing, because an empty or failed read gives an empty table. On success it also writes
    ''' back the current language and the newest LastUpdated through the ByRef arguments, which the
    ''' callers keep in their Shared cache fields.
    ''' </summary>
    Private Function LoadFormats(ByVal sParamName As String, ByRef dteLastUpdated As DateTime, ByRef lCurrentLanguageID As Long, ByVal typConnection As IConnectionVars) As Hashtable
        LoadFormats = New Hashtable

        Try
            Dim dtsCustOrder As DataSet
            Dim i As Integer
            Dim typParam As cls_Param
            Dim dtvParams As DataView

            dtsCustOrder = typConnection.prmParameters.GetParamDataset(sParamName, True)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCustOrder)
                Case TrueFalseErrorType.True
                    ' An empty read exits before the language and date are written. The cache
                    ' fields keep their earlier values, and the next construction tries the load
                    ' again.
                    Exit Try
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select

            lCurrentLanguageID = typConnection.chlHandler.Language.CurrentLanguageID

            For i = 0 To dtsCustOrder.Tables(0).Rows.Count - 1
                typParam = typConnection.prmParameters.PopulateParam(dtsCustOrder, i)
                ' Rows that share a Code overwrite one another, so the later row's template is
                ' kept.
                LoadFormats.Item(dtsCustOrder.Tables(0).Rows(i)("Code")) = typParam
            Next

            dtvParams = New DataView(dtsCustOrder.Tables(0))
            ' Sorting newest first makes row 0 the latest change, which IsUpdatedSince later
            ' compares against.
            dtvParams.Sort = "LastUpdated DESC"

            dteLastUpdated = dtvParams.Item(0)("LastUpdated")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Picks the template table for the current order by following a chain of parameters. The field
    ''' parameter must have Code CUSTGROUP. The customer's group ID then selects an
    ''' ALT_CUSTOMERORDER_FORMAT_LINK row by NumField1, that row's NumField2 selects an
    ''' ALT_CUSTOMERORDER_FORMATS row, and that row's TextField1 names the template set passed to
    ''' LoadFormats. Any step that finds nothing returns _hstStandardFormats. Example: group 12
    ''' links to format 40, whose TextField1 names the set to load.
    ''' </summary>
    Private Function GetAlternatePrintFormat(ByVal lAltPrintFieldID As Long, ByVal typConnection As IConnectionVars) As Hashtable
        Try
            Dim typAltFieldType As cls_Param
            Dim bLoadFormats As Boolean
            Dim lCustGroupOrCreditorID As Long

            If lAltPrintFieldID = 0 Then
                Return _hstStandardFormats
            End If

            bLoadFormats = False
            ' Fetched on the first call only; later calls reuse it whatever lAltPrintFieldID they
            ' pass.
            If _typPrintField Is Nothing Then
                _typPrintField = typConnection.prmParameters.GetParamClass("FIELD_NAMES", lAltPrintFieldID)
            End If

            Select Case _typPrintField.Code
                Case "CUSTGROUP"
                    lCustGroupOrCreditorID = clsDebtor.GetDebtor(_typCustomerOrder.CustomerID, typConnection, True).CustomGroupID
                Case Else
                    Return _hstStandardFormats
            End Select

            If lCustGroupOrCreditorID = 0 Then
                Return _hstStandardFormats
            End If

            ' bLoadFormats becomes True whenever a step finds its cached key unchanged, and the
            ' cached parameter object for that step is then kept instead of re-read.
            If lCustGroupOrCreditorID = _lAltFieldID Then
                bLoadFormats = True
            Else
                ' A new customer group re-reads the link parameter, searching NumField1 for the
                ' group ID as text.
                _lAltFieldID = lCustGroupOrCreditorID
                _typAltFormatLink = typConnection.prmParameters.GetParamClass("ALT_CUSTOMERORDER_FORMAT_LINK", SearchParam_SortByTypes.NumField1, CStr(lCustGroupOrCreditorID))
            End If

            If _typAltFormatLink.ID = 0 Then
                Return _hstStandardFormats
            End If

            If _typAltFormatLink.NumField2 = _lAltFormatID Then
                bLoadFormats = True
            Else
                _lAltFormatID = _typAltFormatLink.NumField2
                ' A new format ID re-reads the format parameter, whose TextField1 names the
                ' template set.
                _typAltFormat = typConnection.prmParameters.GetParamClass("ALT_CUSTOMERORDER_FORMATS", _lAltFormatID)
            End If

            If _typAltFormat.ID = 0 Or _typAltFormat.TextField1 = "" Then
                Return _hstStandardFormats
            End If

            If _sFormatName = _typAltFormat.TextField1 Then
                bLoadFormats = True
            Else
                _sFormatName = _typAltFormat.TextField1
            End If

            ' The table is reloaded when no step matched its cache, when nothing is cached yet, or
            ' when the language has changed. Otherwise only a newer LastUpdated triggers a reload.
            If bLoadFormats = False Or _hstAlternativeFormats Is Nothing Or _lAltLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                _hstAlternativeFormats = LoadFormats(_sFormatName, _dteAltLastUpdated, _lAltLastLanguageID, typConnection)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteAltLastUpdated, _sFormatName, typConnection) Then
                _hstAlternativeFormats = LoadFormats(_sFormatName, _dteAltLastUpdated, _lAltLastLanguageID, typConnection)
            End If

            ' An alternative set with no rows falls back to the standard templates.
            If _hstAlternativeFormats.Count = 0 Then
                Return _hstStandardFormats
            End If

            Return _hstAlternativeFormats
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Private, so instances come only from the shared print routines. The order of steps matters.
    ''' Templates are chosen first, then the option flags are read, and GetBinDetails comes after
    ''' them because its SQL adds the PalletQty and CartonQty columns only for options that are
    ''' already set. Dangerous-goods rows and the translated continued text are loaded last.
    ''' </summary>
    Private Sub New(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars)
        Try
            ' A new instance always has this field unset, so the CUSTOMER_ORDER defaults are read
            ' on every construction.
            If _typCustOrderDefaultValueVar Is Nothing Then
                _typCustOrderDefaultValueVar = New clsDefaultValueVar(typConnection, "CUSTOMER_ORDER")
            End If

            _typCustomerOrder = typCustomerOrder
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            ' Reload rule for the shared standard templates. A missing cache or a different
            ' current language forces a load; otherwise only a LastUpdated newer than
            ' _dteLastUpdated does.
            If _hstStandardFormats Is Nothing Or Not typConnection.chlHandler.Language.CurrentLanguageID = _lLastLanguageID Then
                _hstStandardFormats = LoadFormats("CUSTOMER_PICK_SLIP", _dteLastUpdated, _lLastLanguageID, typConnection)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "CUSTOMER_PICK_SLIP", typConnection) Then
                _hstStandardFormats = LoadFormats("CUSTOMER_PICK_SLIP", _dteLastUpdated, _lLastLanguageID, typConnection)
            End If

            ' Val turns a blank or non-numeric default into 0, which keeps the standard templates.
            Dim lAltPrintField As Long = Val(_typCustOrderDefaultValueVar.GetValue("ALT_CO_PRINT_FIELD"))
            If lAltPrintField > 0 Then
                _hstCustOrderFormats = GetAlternatePrintFormat(lAltPrintField, typConnection)
            Else
                _hstCustOrderFormats = _hstStandardFormats
            End If
            ' _bDespatchDocket is still False during construction, so these options are always
            ' read here. For dockets, IsDespatch clears them afterwards.
            If Not _bDespatchDocket Then
                ' Each Yes/No option is compared with the numeric value of the Yes entry, not as
                ' text.
                _bCombineProductBatch = Val(_typCustOrderDefaultValueVar.GetValue("PICKING_SLIP_COMBINE_PRODUCT_BATCH")) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes))
                _bShowPalletBreakdown = Val(_typCustOrderDefaultValueVar.GetValue("SHOW_PALLET_BREAKDOWN")) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes))
                ' A positive carton UOM ID turns on carton quantities and looks up that unit's
                ' code for the %UOM% cell.
                _lCartonUOMID = Val(_typCustOrderDefaultValueVar.GetValue("PICK_SHOW_CARTON_QTY"))
                If _lCartonUOMID > 0 Then
                    _bShowCartonQty = True
                    _sCartonUOMCode = typConnection.prmParameters.GetParamClass("UNIT_OF_MEASURE", _lCartonUOMID).Code
                End If
                _bShowInnerOuter = Val(_typCustOrderDefaultValueVar.GetValue("SHOW_INNEROUTER")) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes))
            End If

            GetBinDetails(typConnection)
            ' The grouped view is loaded only when this option is on; GetDGLines checks the same
            ' option before using it.
            If Val(_typCustOrderDefaultValueVar.GetValue("PRINT_GROUPED_DG_INFO_LINES")) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes)) Then
                GetDGDetailsGroupBy(typConnection)
            End If
            GetDGDetails(typConnection)
            _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.FlagText, "(Cont.)", SearchParam_SortByTypes.FlagText)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds all pages of one document and sends them to the chosen output. The first pass fills
    ''' the main pages: header and column templates, then lines in bin or product order, the
    ''' optional pallet breakdown and the footer, repeated while a builder sets _bMoreToCome. Pages
    ''' are then numbered, images are gathered, despatch copies are made, and dangerous-goods pages
    ''' are added with their own numbering. Output goes to preview, a named printer and/or a PDF,
    ''' and the order's print flags are updated afterwards.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal sPrinterName As String = "", Optional ByVal sPDFOutputPath As String = "") As String()
        Try
            Dim sSQL, sHeaders As String
            Dim iHeadHeight, iAvailable, iFootHeight, iFound As Integer
            Dim i As Integer
            Dim dtsSession As DataSet

            Dim sTrackPackages As String = ""
            ' TRACK_PACKAGES decides whether bin-order slips use the pallet variants of the line
            ' templates.
            Dim typDefaultValueVar As New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            Dim bTrackPackages As Boolean = Val(typDefaultValueVar.GetValue("TRACK_PACKAGES")) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes))

            ' ReDim to -1 gives an empty array, so the first stored page lands at index 0.
            ReDim _sPages(-1)

            ' GetReportXML assigns the section height rather than adding to it. The header call
            ' therefore sets iHeadHeight, and the column call, which adds its height, must come
            ' after it.
            sHeaders = GetCustOrderHeader(iHeadHeight, typConnection)
            sHeaders &= GetCustOrderColumns(iHeadHeight, typConnection)
            ' Called only to learn the footer height. The text is discarded, and the footer is
            ' rebuilt at the end of each page so its totals match the lines placed so far.
            GetCustOrderFooter(iFootHeight, typConnection)
            _bMoreToCome = True

            _bytProductImage = Nothing

            ' Example budget: a header of 60 plus columns of 10 gives iHeadHeight 70. With a
            ' footer of 30, the first page offers 297 - 70 - 30 = 197 to the line builder.
            While _bMoreToCome
                _bMoreToCome = False
                ' From the second pass on, the page built by the previous pass is stored, and a
                ' fresh builder and page height are started.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1
                ' Every page starts with the same header and column markup, built once before the
                ' loop.
                _stbCurrentPage.Append(sHeaders)
                _iCurrPageHeight += iHeadHeight

                iFound = 0

                ' Despatch dockets always list lines in product order, whatever the bin-order
                ' option says.
                If _bDespatchDocket Then
                    Dim sDespotchLines As String = GetLinesInProductOrder(CInt(dPageHeight - _iCurrPageHeight - iFootHeight), iFound, typConnection)
                    ' A result that starts with Error: carries a message key after the prefix, and
                    ' Mid from position 7 strips the prefix before the message is shown. Exit
                    ' Function then skips the final assignment, so the caller receives Nothing and
                    ' no print flags are updated.
                    If Left(sDespotchLines, 6) = "Error:" Then
                        typConnection.chlHandler.MLMsg_Handler(Mid(sDespotchLines, 7, Len(sDespotchLines)), MsgBoxStyle.Exclamation)
                        Exit Function
                    Else
                        _stbCurrentPage.Append(sDespotchLines)
                    End If
                Else
                    If Val(_typCustOrderDefaultValueVar.GetValue("PRINT_PICKING_SLIP_BIN_LOCATION_ORDER")) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes)) Then
                        _stbCurrentPage.Append(GetLinesInBinOrder(CInt(dPageHeight - _iCurrPageHeight - iFootHeight), iFound, bTrackPackages, typConnection))
                    Else
                        Dim sOtherLines As String = GetLinesInProductOrder(CInt(dPageHeight - _iCurrPageHeight - iFootHeight), iFound, typConnection)
                        If Left(sOtherLines, 6) = "Error:" Then
                            typConnection.chlHandler.MLMsg_Handler(Mid(sOtherLines, 7, Len(sOtherLines)), MsgBoxStyle.Exclamation)
                            Exit Function
                        Else
                            _stbCurrentPage.Append(sOtherLines)
                        End If
                    End If

                End If
                ' When the summary was placed, the builder already added its height to
                ' _iCurrPageHeight and returned zero here, so the height is counted only once
                ' either way.
                _iCurrPageHeight += iFound
                iFound = 0
                'Place pallet breakdown if required.
                If _bShowPalletBreakdown AndAlso _lstPalletBreakdown.Count > 0 Then
                    ' Uses whatever space is left on the page after the lines. Entries that do not
                    ' fit set _bMoreToCome and continue on the next page from _iPalletLineCounter.
                    _stbCurrentPage.Append(GetPalletBreakdown(CInt(dPageHeight - _iCurrPageHeight - iFootHeight), iFound, typConnection))
                    _iCurrPageHeight += iFound
                    iFound = 0
                End If
                ' With inner and outer totals on, the footer blanks them while more pages follow,
                ' so they appear only on the last page.
                _stbCurrentPage.Append(GetCustOrderFooter(iFootHeight, typConnection))
            End While

            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            For i = 0 To _sPages.Length - 1
                _stbCurrentPage = New Text.StringBuilder(_sPages(i))
                ' Numbers are written as position over total, e.g. 2 / 3. This runs before
                ' despatch copies are made, so each copy repeats the same numbering.
                _stbCurrentPage.Replace("%PageNo%", CStr(i + 1) & " / " & CStr(_sPages.Length))
                If Not _bDespatchDocket Then
                    ' Pick slips blank the copy label here. Despatch dockets keep %CopyType% for
                    ' ProcessDespatchDuplicates to stamp.
                    _stbCurrentPage.Replace("%CopyType%", "")
                End If
                ' Dangerous-goods pages are added after this loop, so their headers fill
                ' %DebtorID% themselves.
                _stbCurrentPage.Replace("%DebtorID%", _typCustomerOrder.CustomerID)
                _sPages(i) = _stbCurrentPage.ToString
                clsPrinting.GetPrintingImages(_sPages(i), _hstImages, typConnection)
            Next

            With _typCustomerOrder
                ' A despatch docket whose lines carried a product image shows that image under the
                ' debtor logo key; otherwise the debtor's stored logo is used.
                If _bDespatchDocket And Not _bytProductImage Is Nothing Then
                    _hstImages("DEBTORLOGO_" & .CustomerID) = clsImages.BytesToImage(_bytProductImage, typConnection)
                Else
                    _hstImages("DEBTORLOGO_" & .CustomerID) = clsDebtor.GetDebtorLogo(.CustomerID, typConnection)
                End If
                ' The order-number barcode encodes OrderNo and BackOrderNo joined by a hyphen,
                ' e.g. 1001-2.
                _hstImages("BARCODE_NUMBER") = clsBarCodeInfo.GetBarCodeImage("CUSTOMERORDER_ORDERNO", .OrderNo & "-" & .BackOrderNo, typConnection, False)
                _hstImages("BARCODE_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("CUSTOMERORDER_REFERENCE", .Reference, typConnection, False)
            End With

            If _bDespatchDocket Then
                ' Copies are made before the dangerous-goods pages are appended, so those pages
                ' print only once.
                ProcessDespatchDuplicates(typConnection)
            End If

            ' Dangerous goods pages are added after the main document pages (if required).
            Dim iStartCount As Integer = _sPages.Length
            ' Clears the per-product filter left by the line builders, so Count covers every
            ' dangerous-goods row.
            _dtvDGData.RowFilter = ""
            If _dtvDGData.Count > 0 Then
                _bMoreToCome = True
                sHeaders = GetDGHeader(iHeadHeight, typConnection)
                GetDGFooter(iFootHeight, typConnection)
                ' _iLineCounter is reused as the resume point into the dangerous-goods rows, so it
                ' restarts at 0.
                _iLineCounter = 0
                _stbCurrentPage = New Text.StringBuilder
            Else
                ' Nothing marks that there are no dangerous-goods pages. _bMoreToCome is already
                ' False after the first pass, so the loop below does not run.
                _stbCurrentPage = Nothing
            End If
            _iPageNumber = 0
            _iCurrPageHeight = 0
            While _bMoreToCome
                _bMoreToCome = False
                ' Same page-break steps as the first pass, using the dangerous-goods header and
                ' footer.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New Text.StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1
                _stbCurrentPage.Append(sHeaders)
                _iCurrPageHeight += iHeadHeight
                iFound = 0
                ' Dangerous-goods pages use the landscape height budget.
                _stbCurrentPage.Append(GetDGLines(CInt(dLandscapePageHeight - _iCurrPageHeight - iFootHeight), iFound, typConnection))
                _iCurrPageHeight += iFound
                iFound = 0
                _stbCurrentPage.Append(GetDGFooter(iFootHeight, typConnection))
            End While
            ' Stores the last dangerous-goods page. When there were none, the builder is Nothing
            ' and no page is added.
            If Not _stbCurrentPage Is Nothing Then
                ReDim Preserve _sPages(_sPages.Length)
                _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            End If

            ' Only the appended pages are renumbered, counting from iStartCount. With 4 main pages
            ' and 2 dangerous-goods pages, the latter read 1 / 2 and 2 / 2.
            For i = iStartCount To _sPages.Length - 1
                _stbCurrentPage = New Text.StringBuilder(_sPages(i))
                _stbCurrentPage.Replace("%PageNo%", CStr(i - iStartCount + 1) & " / " & CStr(_sPages.Length - iStartCount))
                _sPages(i) = _stbCurrentPage.ToString
                clsPrinting.GetPrintingImages(_sPages(i), _hstImages, typConnection)
            Next

            Dim prvPrintPreview As New Print_Preview.PrintPreview(False)
            ' The preview is shown only when it was requested and no printer is named. Super users
            ' get the preview in editing mode.
            If bPreview And sPrinterName = "" Then
                If Not typConnection.chlHandler.SecurityObject Is Nothing Then
                    If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                        prvPrintPreview.EditingMode = True
                    End If
                End If
                prvPrintPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages)
            End If
            If sPrinterName <> "" Then
                Dim prtLabelPrinter As Printing.PrinterSettings
                ' SuppressErrors and ErrorException are Shared on PrintPreview, so the error is
                ' read and cleared right after printing, before another print can reuse it.
                If typConnection.chlHandler.SuppressMessages Then Print_Preview.PrintPreview.SuppressErrors = True
                prtLabelPrinter = New Printing.PrinterSettings
                prtLabelPrinter.PrinterName = sPrinterName
                ' CheckForIllegalCrossThreadCalls is a process-wide Shared setting, so it stays
                ' off for all controls from this point on.
                Control.CheckForIllegalCrossThreadCalls = False

                ' ToArray passes a copy of the page array to the printer call.
                prvPrintPreview.PrintToPrinter(_sPages.ToArray, typConnection.chlHandler.ApplicationObject, prtLabelPrinter, _hstImages)
                If Not Print_Preview.PrintPreview.ErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                    Print_Preview.PrintPreview.ErrorException = Nothing
                End If
            End If

            If sPDFOutputPath <> "" Then
                ' PDF output does not depend on the preview and printer branches. The despatch PDF
                ' route passes no printer name, so only the file is written.
                prvPrintPreview.PrintToPDF(sPDFOutputPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages)
            End If

            ' Runs after every output branch, and also after a build-only call from batch
            ' printing. Batch orders are therefore flagged before the combined job is printed.
            If _bDespatchDocket Then
                clsCustomerOrder.UpdateFlags(_typCustomerOrder.ID, False, True, typConnection)
            Else
                clsCustomerOrder.UpdateFlags(_typCustomerOrder.ID, True, False, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' After a caught exception, the pages built so far are still returned.
        PrintDocument = _sPages
        Exit Function

    End Function
    ''' <summary>
    ''' Produces one set of despatch pages per copy name and stamps each set's %CopyType%. The names
    ''' come from the customer's DespatchCopyNames, one per line, unless its override setting is No.
    ''' In that case the driver, customer and office defaults that are set to 1 are used, in that
    ''' order. The last name goes on the original pages and the others on copies appended after
    ''' them. Example with names Driver, Customer, Office and 2 pages: pages 0-1 read Office, 2-3
    ''' Driver and 4-5 Customer.
    ''' </summary>
    Private Sub ProcessDespatchDuplicates(ByVal typConnection As IConnectionVars)
        Try
            Dim typDefaultValueVar As New clsDefaultValueVar(typConnection, "CUSTOMER_ORDER")
            Dim bDriverCopy, bCustCopy, bOfficeCopy As Boolean
            Dim i, iPageCounter, iTotalHeaders As Integer
            Dim iX As Integer
            Dim iTotalPages As Integer
            Dim sAdditionalPages()() As String = {}
            Dim iNumberOfCustCopies As Integer
            Dim sCopies() As String

            ' Any override value other than No uses the customer's own list of copy names.
            If Not _typCustomerOrder.Customer.OverrideDefaultDespatchCopyNames = YesNoType.No Then
                ' Splitting a string always yields at least one element, so an empty setting
                ' counts as one copy with a blank label.
                iNumberOfCustCopies = _typCustomerOrder.Customer.DespatchCopyNames.Split({Environment.NewLine}, StringSplitOptions.None).Length
                If iNumberOfCustCopies = 0 Then
                    For i = 0 To _sPages.Length - 1
                        _stbCurrentPage = New Text.StringBuilder(_sPages(i))
                        _stbCurrentPage.Replace("%CopyType%", "")
                        _sPages(i) = _stbCurrentPage.ToString
                    Next
                End If
                If iNumberOfCustCopies > 0 Then
                    ' N names need N - 1 extra copies. ReDim to N - 2 gives that many slots, and
                    ' for one name, ReDim to -1 leaves none.
                    ReDim sAdditionalPages(iNumberOfCustCopies - 2)
                    For iX = 0 To iNumberOfCustCopies - 2
                        ' Each copy is an array of the same length holding the same page strings,
                        ' which are then edited copy by copy.
                        sAdditionalPages(iX) = New String(_sPages.Length - 1) {}
                        Array.Copy(_sPages, 0, sAdditionalPages(iX), 0, _sPages.Length)
                    Next iX
                End If

                Dim sCustPrintedCopies() As String = _typCustomerOrder.Customer.DespatchCopyNames.Split({Environment.NewLine}, StringSplitOptions.None)
                For Each cText As String In sCustPrintedCopies
                    cText = cText.Trim()
                    iPageCounter += 1
                    For i = 0 To _sPages.Length - 1
                        ' The turn whose number equals the name count edits the original pages;
                        ' earlier turns edit copy slot iPageCounter - 1.
                        If iPageCounter = iNumberOfCustCopies Then
                            _stbCurrentPage = New Text.StringBuilder(_sPages(i))
                            _stbCurrentPage.Replace("%CopyType%", cText)
                            _sPages(i) = _stbCurrentPage.ToString
                        Else
                            'Write to Pages array
                            _stbCurrentPage = New Text.StringBuilder(sAdditionalPages(iPageCounter - 1)(i))
                            _stbCurrentPage.Replace("%CopyType%", cText)
                            sAdditionalPages(iPageCounter - 1)(i) = _stbCurrentPage.ToString
                        End If
                    Next i
                Next
            Else
                ' Each default copy is counted only when its stored value evaluates to 1.
                bDriverCopy = Val(typDefaultValueVar.GetValue("DESP_PRINT_DRIVERS_COPY", EnumReturnValue.Value)) = 1
                If bDriverCopy = True Then iNumberOfCustCopies += 1
                bCustCopy = Val(typDefaultValueVar.GetValue("DESP_PRINT_CUST_COPY", EnumReturnValue.Value)) = 1
                If bCustCopy = True Then iNumberOfCustCopies += 1
                bOfficeCopy = Val(typDefaultValueVar.GetValue("DESP_PRINT_OFFICE_COPY", EnumReturnValue.Value)) = 1
                If bOfficeCopy = True Then iNumberOfCustCopies += 1

                If iNumberOfCustCopies = 0 Then
                    For i = 0 To _sPages.Length - 1
                        _stbCurrentPage = New Text.StringBuilder(_sPages(i))
                        _stbCurrentPage.Replace("%CopyType%", "")
                        _sPages(i) = _stbCurrentPage.ToString
                    Next
                End If

                ' With exactly one default copy, no extra set is needed, and that copy's label is
                ' written onto the original pages.
                If iNumberOfCustCopies > 1 Then
                    ReDim sAdditionalPages(iNumberOfCustCopies - 2)
                    For iX = 0 To iNumberOfCustCopies - 2
                        sAdditionalPages(iX) = New String(_sPages.Length - 1) {}
                        Array.Copy(_sPages, 0, sAdditionalPages(iX), 0, _sPages.Length)
                    Next iX
                End If

                If bDriverCopy = True Then
                    iPageCounter += 1
                    ' The label is looked up in the TRANSLATIONS parameters and kept in
                    ' _sDespatchCopy for the stamping below.
                    _sDespatchCopy = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.FlagText, "Drivers Copy", SearchParam_SortByTypes.FlagText)
                    For i = 0 To _sPages.Length - 1
                        If iPageCounter = iNumberOfCustCopies Then
                            _stbCurrentPage = New Text.StringBuilder(_sPages(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            _sPages(i) = _stbCurrentPage.ToString
                        Else
                            'Write to Pages array
                            _stbCurrentPage = New Text.StringBuilder(sAdditionalPages(iPageCounter - 1)(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            sAdditionalPages(iPageCounter - 1)(i) = _stbCurrentPage.ToString
                        End If
                    Next i
                End If

                If bCustCopy = True Then
                    iPageCounter += 1
                    _sDespatchCopy = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.FlagText, "Customer Copy", SearchParam_SortByTypes.FlagText)

                    For i = 0 To _sPages.Length - 1
                        If iPageCounter = iNumberOfCustCopies Then
                            _stbCurrentPage = New Text.StringBuilder(_sPages(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            _sPages(i) = _stbCurrentPage.ToString
                        Else
                            'Write to Pages array
                            _stbCurrentPage = New Text.StringBuilder(sAdditionalPages(iPageCounter - 1)(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            sAdditionalPages(iPageCounter - 1)(i) = _stbCurrentPage.ToString
                        End If
                    Next i
                End If

                If bOfficeCopy = True Then
                    iPageCounter += 1
                    _sDespatchCopy = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.FlagText, "Office Copy", SearchParam_SortByTypes.FlagText)
                    For i = 0 To _sPages.Length - 1
                        If iPageCounter = iNumberOfCustCopies Then
                            _stbCurrentPage = New Text.StringBuilder(_sPages(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            _sPages(i) = _stbCurrentPage.ToString
                        Else
                            'Write to Pages array
                            _stbCurrentPage = New Text.StringBuilder(sAdditionalPages(iPageCounter - 1)(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            sAdditionalPages(iPageCounter - 1)(i) = _stbCurrentPage.ToString
                        End If
                    Next i
                End If
            End If

            iTotalPages = _sPages.Length
            ' Total length after appending is the pages per set times the number of sets, e.g. 2
            ' pages times 3 sets gives 6.
            iTotalHeaders = iTotalPages * iPageCounter

            If iPageCounter > 0 Then
                'Append the additional copies after the original pages
                ReDim Preserve _sPages(iTotalHeaders - 1)
                For iPageCounter = 0 To sAdditionalPages.Length - 1
                    For i = 0 To iTotalPages - 1
                        ' Copy set k starts at (k + 1) times the page count, right after the
                        ' originals and the earlier sets. iPageCounter is reused here as the set
                        ' index.
                        _sPages((iPageCounter + 1) * iTotalPages + i) = sAdditionalPages(iPageCounter)(i)
                    Next i
                Next iPageCounter
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the page header template with company, customer, delivery, order, carrier, warehouse
    ''' and depot values. Each value is HTML-encoded before substitution, so characters such as
    ''' &amp; or &lt; in the data cannot break the markup. The customer-logo variant is used when
    ''' the customer wants its logo on despatch documents. The method also sets the shared reprint
    ''' flag from the print count that matches the document kind.
    ''' </summary>
    Private Function GetCustOrderHeader(ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetCustOrderHeader = ""
        Try
            Dim stbMessage As New System.Text.StringBuilder
            Dim sDebtorAddress, sCustomerAddress, sDeliveryAddress, sDispatchBinCode As String
            Dim typBinLocation As New clsBinLocation
            Dim typDeliveryRun As New clsDeliveryRun
            Dim sDeliveryRun, sDeliveryArea As String
            Dim typDA As New clsPickupDeliveryArea

            If _typCustomerOrder.Customer.UseLogoOnDespatchDoc = YesNoType.Yes Then
                stbMessage.Append(GetReportXML("Document Header Customer", iSectionHeight, typConnection))
            Else
                stbMessage.Append(GetReportXML("Document Header", iSectionHeight, typConnection))
            End If
            If _bDespatchDocket Then
                ' The title and the entry-time text depend on the document kind. The pick slip
                ' shows the order's entry time after a fixed English prefix.
                stbMessage.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.FlagText, "Delivery Docket", SearchParam_SortByTypes.FlagText))
                stbMessage.Replace("%DateTimeEntered%", "")
            Else
                stbMessage.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.FlagText, "Picking Slip", SearchParam_SortByTypes.FlagText))
                stbMessage.Replace("%DateTimeEntered%", HttpUtility.HtmlEncode("Order created: " & _typCustomerOrder.DateEntered))
            End If

            ' And binds tighter than Or, so this reads as (pick slip and printed before) or
            ' (docket and printed before).
            If Not _bDespatchDocket And _typCustomerOrder.PickSlipPrintCount > 0 Or _bDespatchDocket And _typCustomerOrder.DespatchPrintCount > 0 Then
                _bReprinted = True
            Else
                _bReprinted = False
            End If

            If _bReprinted = True Then
                stbMessage.Replace("%Reprint%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.FlagText, "Reprint", SearchParam_SortByTypes.FlagText))
            Else
                stbMessage.Replace("%Reprint%", "")
            End If

            If _bDespatchDocket Then
                ' The print count shown is the value loaded with the order, since UpdateFlags runs
                ' only after output.
                stbMessage.Replace("%PrintCount%", HttpUtility.HtmlEncode(_typCustomerOrder.DespatchPrintCount))
            Else
                stbMessage.Replace("%PrintCount%", HttpUtility.HtmlEncode(_typCustomerOrder.PickSlipPrintCount))
            End If


            With _typCompanyInfo.PostalAddress
                ' Addresses are two lines: the street, then suburb, state code and postcode
                ' separated by spaces.
                sDebtorAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With


            With _typCustomerOrder.Customer.PostalAddress
                sCustomerAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            With _typCustomerOrder.DestinationAddress
                sDeliveryAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            ' GetDetails returns the area description through its ByRef third argument. The same
            ' pattern fills sDeliveryRun and sDispatchBinCode below.
            typDA.GetDetails(_typCustomerOrder.DestinationAreaID, "", sDeliveryArea, "", "", CType(1, AdvancedTextBox.eSearchField), typConnection.chlHandler)

            typDeliveryRun.GetDetails(_typCustomerOrder.DeliveryRunID, sDeliveryRun, "", "", "", CType(1, AdvancedTextBox.eSearchField), typConnection.chlHandler)

            Dim typWarehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, _typCustomerOrder.WarehouseID, True)

            Dim typDepot As cls_TMS_Depot

            ' A warehouse with no depot gets an empty depot object, so the depot placeholders are
            ' still replaced.
            If (typWarehouse.DepotID > 0) Then
                typDepot = clsTMS_Depot.GetTMS_Depot(typWarehouse.DepotID, typConnection, True)
            Else
                typDepot = New cls_TMS_Depot()
            End If
            stbMessage.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stbMessage.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbMessage.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sDebtorAddress))
            stbMessage.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbMessage.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stbMessage.Replace("%CompanyEmail%", HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))

            ' Telephone numbers are reloaded into the customer object on every header build.
            _typCustomerOrder.Customer.TelephoneNumbers = clsTelephone.Populate_Telephone(typConnection, ReferenceType.Customer, _typCustomerOrder.CustomerID)

            stbMessage.Replace("%CustPhone%", HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Phone, typConnection)))
            stbMessage.Replace("%CustFax%", HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Facsimile, typConnection)))
            stbMessage.Replace("%CustNo%", HttpUtility.HtmlEncode(_typCustomerOrder.Customer.DebtorNo))
            stbMessage.Replace("%CustName%", HttpUtility.HtmlEncode(_typCustomerOrder.Customer.DebtorName))
            stbMessage.Replace("%CustABN%", HttpUtility.HtmlEncode(_typCustomerOrder.Customer.ABN))
            stbMessage.Replace("%CustDetails%", HttpUtility.HtmlEncode(sCustomerAddress))
            stbMessage.Replace("%CustPostContact%", HttpUtility.HtmlEncode(_typCustomerOrder.Customer.PostalContactPerson))
            stbMessage.Replace("%CustOperContact%", HttpUtility.HtmlEncode(_typCustomerOrder.Customer.OperationalContactPerson))
            stbMessage.Replace("%DelName%", HttpUtility.HtmlEncode(_typCustomerOrder.DestinationName))
            stbMessage.Replace("%DelDetails%", HttpUtility.HtmlEncode(sDeliveryAddress))
            stbMessage.Replace("%DelAddress%", HttpUtility.HtmlEncode(_typCustomerOrder.DestinationAddress.Address))
            stbMessage.Replace("%DestContact%", HttpUtility.HtmlEncode(_typCustomerOrder.DestinationContactName))
            stbMessage.Replace("%OrderNo%", HttpUtility.HtmlEncode(_typCustomerOrder.OrderNo))
            stbMessage.Replace("%BackOrderNo%", HttpUtility.HtmlEncode(_typCustomerOrder.BackOrderNo))
            ' The print and order dates use the short date format, while the delivery date goes
            ' through the multilingual date formatter.
            stbMessage.Replace("%PrintDate%", HttpUtility.HtmlEncode(FormatDateTime(Now, DateFormat.ShortDate)))
            stbMessage.Replace("%OrderDate%", HttpUtility.HtmlEncode(FormatDateTime(_typCustomerOrder.OrderDate, DateFormat.ShortDate)))
            stbMessage.Replace("%Instructions%", HttpUtility.HtmlEncode(_typCustomerOrder.Instructions))
            stbMessage.Replace("%SendRef%", HttpUtility.HtmlEncode(_typCustomerOrder.Reference))
            stbMessage.Replace("%CustRef%", HttpUtility.HtmlEncode(_typCustomerOrder.CustomerReference))
            stbMessage.Replace("%ConsignmentNo%", HttpUtility.HtmlEncode(_typCustomerOrder.ConsignmentReference))
            stbMessage.Replace("%ReceiverCode%", HttpUtility.HtmlEncode(clsSenderReceiver.GetSenderReceiver(_typCustomerOrder.DestinationID, typConnection).Code))
            stbMessage.Replace("%DelArea%", HttpUtility.HtmlEncode(sDeliveryArea))
            stbMessage.Replace("%DelRun%", HttpUtility.HtmlEncode(sDeliveryRun))
            stbMessage.Replace("%DelDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typCustomerOrder.DeliveryDate)))
            typBinLocation.GetDetails(_typCustomerOrder.DispatchBinID, sDispatchBinCode, "", "", "", CType(1, AdvancedTextBox.eSearchField), typConnection.chlHandler)
            stbMessage.Replace("%PickTo%", HttpUtility.HtmlEncode(sDispatchBinCode))

            Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("THIRD_PARTY_CARRIER", SearchParam_SortByTypes.ID, CStr(_typCustomerOrder.CarrierID))
            ' %Carrier% is blanked; carrier details come through %CarrierCode% and %CarrierName%
            ' from the THIRD_PARTY_CARRIER parameter matched by ID.
            stbMessage.Replace("%Carrier%", "")
            stbMessage.Replace("%CarrierCode%", HttpUtility.HtmlEncode(typParam.Code))
            stbMessage.Replace("%CarrierName%", HttpUtility.HtmlEncode(typParam.Description))

            Dim typSubcontractor As cls_TMS_Subcontractor = clsSubcontractor.GetSubcontractor(_typCustomerOrder.SubcontractorID, typConnection)

            stbMessage.Replace("%SubcontractorCode%", HttpUtility.HtmlEncode(typSubcontractor.Creditor.Code))
            stbMessage.Replace("%SubcontractorName%", HttpUtility.HtmlEncode(typSubcontractor.Creditor.Name))

            stbMessage.Replace("%WarehouseCode%", HttpUtility.HtmlEncode(typWarehouse.Code))
            stbMessage.Replace("%WarehouseDesc%", HttpUtility.HtmlEncode(typWarehouse.Description))
            stbMessage.Replace("%DepotCode%", HttpUtility.HtmlEncode(typDepot.Code))
            stbMessage.Replace("%DepotDesc%", HttpUtility.HtmlEncode(typDepot.Name))

            'This may not always be correct but it is for those clients that reference their PO on the order.
            If _dtsOrderLines.Tables(0).Rows.Count > 0 Then
                ' Uses the first order line's PO number. With no lines, the placeholder is left in
                ' the text.
                stbMessage.Replace("%CustomerPONumber%", HttpUtility.HtmlEncode(_dtsOrderLines.Tables(0).Rows(0)("CustomerPONumber")))
            End If
            GetCustOrderHeader = stbMessage.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Appends the column header template and adds its height to the header height. Despatch
    ''' dockets use the standard columns. On pick slips, either the bin-order option or combined
    ''' product-batch rows selects the bin-order columns; otherwise the standard columns are used. A
    ''' template missing from the table leaves iHeight at 0, so nothing is added.
    ''' </summary>
    Private Function GetCustOrderColumns(ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetCustOrderColumns = ""
        Dim stbMessage As System.Text.StringBuilder
        Dim typDefaultValueVar As clsDefaultValueVar
        Dim iHeight As Integer
        Try
            stbMessage = New Text.StringBuilder
            typDefaultValueVar = New clsDefaultValueVar(typConnection, "CUSTOMER_ORDER")

            If _bDespatchDocket Then
                stbMessage.Append(GetReportXML("Column Headers", iHeight, typConnection))
            ElseIf Val(typDefaultValueVar.GetValue("PRINT_PICKING_SLIP_BIN_LOCATION_ORDER")) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes)) Then
                stbMessage.Append(GetReportXML("Column Headers Bin Order", iHeight, typConnection))
            ElseIf _bCombineProductBatch Then
                stbMessage.Append(GetReportXML("Column Headers Bin Order", iHeight, typConnection))
            Else
                stbMessage.Append(GetReportXML("Column Headers", iHeight, typConnection))
            End If

            iSectionHeight += iHeight

            GetCustOrderColumns = stbMessage.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the footer for the current page. Totals are running values, so a non-final page shows
    ''' the totals reached so far; with inner/outer totals on, those cells and the weight stay blank
    ''' until the last page. Each call also adds the order total to _decCurTotal, including the call
    ''' PrintDocument makes only to learn the height.
    ''' </summary>
    Private Function GetCustOrderFooter(ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetCustOrderFooter = ""
        Try
            Dim stbMessage As New System.Text.StringBuilder
            If _bDespatchDocket Then
                stbMessage.Append(GetReportXML("DD_Document Footer", iSectionHeight, typConnection))
            Else
                stbMessage.Append(GetReportXML("Document Footer", iSectionHeight, typConnection))
            End If
            If _bShowInnerOuter Then
                If _bMoreToCome Then
                    ' Blanking %WeightTotal% here also stops the later weight replacement from
                    ' filling it on this page.
                    stbMessage.Replace("%TotalInners%", "")
                    stbMessage.Replace("%TotalOuters%", "")
                    stbMessage.Replace("%WeightTotal%", "")
                Else
                    stbMessage.Replace("%TotalInners%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(_decInnerQty), "Decimal")))
                    stbMessage.Replace("%TotalOuters%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(_decOuterQty), "Decimal")))
                    stbMessage.Replace("%WeightTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(_decProductWeightTotal), "Round_1")))
                End If
            End If

            ' Shipment totals are read fresh on every footer build, including the height-only
            ' call.
            Dim typTotalDetail As cls_CustomerOrderShipmentTotals = clsCustomerOrderShipmentDetail.GetShipmentTotals(LANTAVIA.Enums.ReferenceType.CustomerOrder, _typCustomerOrder.ID, typConnection)

            stbMessage.Replace("%ActualWeightTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(typTotalDetail.TotalWeight), "Round_1"))
            stbMessage.Replace("%ShipmentPackageTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(typTotalDetail.PackageWeight), "Round_1"))
            stbMessage.Replace("%ShipmentVolumeTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(typTotalDetail.TotalVolume), "Round_3"))
            typTotalDetail = Nothing

            stbMessage.Replace("%WeightTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decProductWeightTotal), "Round_1"))
            stbMessage.Replace("%MinFillWeightTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decProductMinFillWeightTotal), "Round_1"))
            stbMessage.Replace("%VolumeTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decProductVolumeTotal), "Round_3"))
            stbMessage.Replace("%TotalAmount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typCustomerOrder.TotalAmount, "Currency")))
            If _bDespatchDocket Then
                stbMessage.Replace("%PrintCount%", HttpUtility.HtmlEncode(_typCustomerOrder.DespatchPrintCount))
            Else
                stbMessage.Replace("%PrintCount%", HttpUtility.HtmlEncode(_typCustomerOrder.PickSlipPrintCount))
            End If
            _decCurTotal += _typCustomerOrder.TotalAmount
            GetCustOrderFooter = stbMessage.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Fills the dangerous-goods page header with company, customer and order values. The
    ''' customer-logo variant also fills %DebtorID% here, because these pages are added after the
    ''' main renumbering loop in PrintDocument that fills it for main pages. The reprint text
    ''' follows the shared flag that GetCustOrderHeader set earlier.
    ''' </summary>
    Private Function GetDGHeader(ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetDGHeader = ""
        Try
            Dim stbMessage As New System.Text.StringBuilder
            Dim sCompanyAddress As String = "", sDebtorFullAddress As String = ""
            Dim iCopies As Integer = 1

            If _typCustomerOrder.Customer.UseLogoDangerousGoodsDoc = YesNoType.Yes Then
                stbMessage.Append(GetReportXML("DG Document Header Customer", iSectionHeight, typConnection))
                stbMessage.Replace("%DebtorID%", _typCustomerOrder.CustomerID)
            Else
                stbMessage.Append(GetReportXML("DG Document Header", iSectionHeight, typConnection))
            End If
            If _bReprinted = True Then
                stbMessage.Replace("%Reprint%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.FlagText, "Reprint", SearchParam_SortByTypes.FlagText))
            Else
                stbMessage.Replace("%Reprint%", "")
            End If

            With _typCompanyInfo.PostalAddress
                sCompanyAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With
            Select Case iCopies
                Case 1
                Case Is = 2
                    stbMessage.Replace("%CopyType%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.FlagText, "Delivery Docket", SearchParam_SortByTypes.FlagText))
                Case Else
                    stbMessage.Replace("%CopyType%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.FlagText, "Office Copy", SearchParam_SortByTypes.FlagText))
            End Select
            With _typCustomerOrder.Customer.PostalAddress
                sDebtorFullAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With
            stbMessage.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbMessage.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sCompanyAddress))
            stbMessage.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbMessage.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))

            _typCustomerOrder.Customer.TelephoneNumbers = clsTelephone.Populate_Telephone(typConnection, ReferenceType.Customer, _typCustomerOrder.CustomerID)
            stbMessage.Replace("%CustPhone%", HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Phone, typConnection)))
            stbMessage.Replace("%CustFax%", HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Facsimile, typConnection)))
            stbMessage.Replace("%OrderNo%", HttpUtility.HtmlEncode(_typCustomerOrder.OrderNo))
            stbMessage.Replace("%PrintDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now)))
            stbMessage.Replace("%DelDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typCustomerOrder.DeliveryDate)))
            stbMessage.Replace("%CustName%", HttpUtility.HtmlEncode(_typCustomerOrder.Customer.DebtorName))
            stbMessage.Replace("%CustDetails%", HttpUtility.HtmlEncode(sDebtorFullAddress))
            stbMessage.Replace("%CustPhone%", HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Phone, typConnection)))
            stbMessage.Replace("%CustFax%", HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Facsimile, typConnection)))
            ' The custom message prints only when the customer has it enabled and it is not empty;
            ' otherwise the placeholder is blanked.
            If _typCustomerOrder.Customer.UseCustomMessageDG = YesNoType.Yes And _typCustomerOrder.Customer.CustomMessageDG <> "" Then
                stbMessage.Replace("%CustomMessageDG%", HttpUtility.HtmlEncode(_typCustomerOrder.Customer.CustomMessageDG).ToString())
            Else
                stbMessage.Replace("%CustomMessageDG%", "")
            End If

            GetDGHeader = stbMessage.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' PrintDocument's first call to this uses only the height. Later calls append the text to each
    ''' dangerous-goods page.
    ''' </summary>
    Private Function GetDGFooter(ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetDGFooter = ""
        Try
            Dim stbMessage As New System.Text.StringBuilder
            stbMessage.Append(GetReportXML("DG Document Footer", iSectionHeight, typConnection))
            GetDGFooter = stbMessage.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Lays out order lines in product order into the space iAvailable, starting at Y =
    ''' _iCurrPageHeight and resuming at _iLineCounter. Each line gets a detail row, then a
    ''' dangerous-goods row, then product batches (dockets) or bin rows, then a line footer if it
    ''' fits. The detail row is skipped in combined mode, where the batch rows carry the product
    ''' values. When space runs out, the method sets _bMoreToCome and leaves _iLineCounter on the
    ''' unfinished line. After the last line, the summary is added if it fits.
    ''' </summary>
    Private Function GetLinesInProductOrder(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetLinesInProductOrder = ""
        Try
            Dim stbMessage As New System.Text.StringBuilder
            Dim sLineDetail, sLineFooter, sLineSummary As String
            Dim iDetailHeight, iFooterHeight, iSummaryHeight As Integer
            Dim iAvailableLineHeight As Integer
            Dim lastPackageKey As String
            sLineDetail = ""
            sLineFooter = ""
            sLineSummary = ""
            iAvailableLineHeight = _iCurrPageHeight
            sLineDetail = GetReportXML("Line Detail", iDetailHeight, typConnection)
            sLineFooter = GetReportXML("Line Footer", iFooterHeight, typConnection)
            sLineSummary = GetReportXML("Line Summary", iSummaryHeight, typConnection)

            ' Using the field as the loop variable keeps the position after Exit For. After a full
            ' run it equals the row count, so later pages add no rows.
            For _iLineCounter = _iLineCounter To _dtsOrderLines.Tables(0).Rows.Count - 1
                ' Every line with an image must carry the same bytes as the first, compared by
                ' content. A different image returns an error key for PrintDocument to show.
                If Not IsDBNull(_dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("ImageContent")) Then
                    If _bytProductImage Is Nothing Then
                        _bytProductImage = _dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("ImageContent")
                    Else
                        'Compare the arrays by content
                        If Not StructuralComparisons.StructuralEqualityComparer.Equals(_bytProductImage, CType(_dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("ImageContent"), Byte())) Then
                            GetLinesInProductOrder = "Error:clsCustomerOrderPickSlip_1"
                            Exit Try
                        End If
                    End If
                End If
                ' When the detail row no longer fits, the page ends before anything of this line
                ' is written, so the whole line starts the next page.
                If iAvailable < iDetailHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                If _bCombineProductBatch = False Then
                    stbMessage.Append(sLineDetail)
                    ' The detail row's LineYPlus positions are set from the current Y before the
                    ' product values are filled in.
                    clsCommonFunctions.SetXMLPosition(stbMessage, "LineYPlus", iAvailableLineHeight, typConnection)
                    ReplaceProductLineVariables(stbMessage, _dtsOrderLines.Tables(0).Rows(_iLineCounter), iAvailableLineHeight, typConnection, CDec(_dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("QtyShipped")))
                    iSectionHeight += iDetailHeight
                    iAvailableLineHeight += iDetailHeight
                    iAvailable -= iDetailHeight
                End If

                ' Sub-builders receive iAvailable and the Y position by value and report the
                ' height they used through iFound, which is added back here.
                Dim iFound As Integer = 0

                stbMessage.Append(GetLineDGDetail(iAvailable, iAvailableLineHeight, iFound, typConnection))
                iSectionHeight += iFound
                iAvailableLineHeight += iFound
                iAvailable -= iFound
                iFound = 0

                If Not _dtvProductBatches Is Nothing Then
                    ' Document batches are matched to the order line by DocumentLineID.
                    _dtvProductBatches.RowFilter = "DocumentLineID = " & _dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("ID")
                End If
                ' AndAlso keeps pick slips from reading the batch view. Dockets whose line has
                ' document batches print those instead of bin rows.
                If _bDespatchDocket AndAlso _dtvProductBatches.Count > 0 Then
                    stbMessage.Append(GetProductBatches(iAvailable, iAvailableLineHeight, iFound, typConnection))
                Else
                    stbMessage.Append(GetBatchBinLines(iAvailable, iAvailableLineHeight, iFound, typConnection))
                End If
                iSectionHeight += iFound
                iAvailableLineHeight += iFound
                iAvailable -= iFound
                iFound = 0

                ' The line footer is placed only after the whole line has fit on this page.
                If _bMoreToCome = False And iAvailable >= iFooterHeight Then
                    stbMessage.Append(sLineFooter)
                    clsCommonFunctions.SetXMLPosition(stbMessage, "LineYPlus", iAvailableLineHeight, typConnection)
                    iSectionHeight += iFooterHeight
                    iAvailableLineHeight += iFooterHeight
                    iAvailable -= iFooterHeight
                End If
                ' Totals are added only on the pass that finishes the line. Trace: a line cut in
                ' its bin rows sets _bLineContinued and skips this block. On the next page its
                ' detail repeats with the continued text, which resets the flag, and the totals
                ' are added then, once.
                If _bLineContinued = False Then
                    Dim decCustQtyOrdered As Decimal = CDec(_dtsOrderLines.Tables(0).Rows(_iLineCounter)("QtyShipped"))
                    ' Volume, weight and minimum-fill weight are unit values times QtyShipped,
                    ' e.g. a volume of 0.02 times 10 adds 0.2.
                    _decProductVolumeTotal += _dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("ProductVolume") * decCustQtyOrdered
                    _decProductWeightTotal += _dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("ProductWeight") * decCustQtyOrdered
                    _decProductMinFillWeightTotal += _dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("ProductMinFillWeight") * decCustQtyOrdered
                    _decQtyTotal += decCustQtyOrdered
                End If

                ' Leaves _iLineCounter on this line so the next page resumes it.
                If _bMoreToCome Then
                    Exit For
                End If
            Next

            If _bMoreToCome = False Then
                ' If the summary does not fit, one more page is started; no lines are left for it,
                ' so it carries only the summary. When the summary is placed, its height goes
                ' straight into _iCurrPageHeight and iSectionHeight returns zero.
                If iAvailable >= iSummaryHeight Then
                    _iCurrPageHeight += iSectionHeight
                    iSectionHeight = 0
                    ' Append returns the same builder, so the summary template is added and its
                    ' totals filled in one call.
                    ReplaceLineSummaryVariables(stbMessage.Append(sLineSummary), iAvailableLineHeight, typConnection)
                Else
                    _bMoreToCome = True
                End If

            End If
            GetLinesInProductOrder = stbMessage.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Lays out the order by bin, using bin rows sorted by pick sequence, bin code and product and
    ''' resuming at _iLineCounter. The first row of a bin and product pair prints a line detail with
    ''' the quantity summed over every row of that pair. That detail uses a dangerous-goods variant
    ''' when the product has such rows, and pallet variants when bIncludePallets is set. Later rows
    ''' of the same pair print batch rows. When space runs out, _bMoreToCome is set and the row
    ''' starts the next page.
    ''' </summary>
    Private Function GetLinesInBinOrder(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal bIncludePallets As Boolean, ByVal typConnection As IConnectionVars) As String
        GetLinesInBinOrder = ""
        Try
            Dim stbMessage As New System.Text.StringBuilder
            Dim sLineDetail, sPalletDetail, sLineColumns, sLineFooter, sPalletColumns As String
            Dim iPositionHeight, iAvailableLineHeight As Integer
            Dim iDetailHeight, iFooterHeight, iSummaryHeight, iPalletHeight, iColumnHeight As Integer
            Dim sQuery As String
            Dim decTotalQty, decProductVolumeTotal, decProductWeightTotal, decProductMinFillWeightTotal As Decimal
            Dim sCurrentBatch As String
            Dim sCurrentBin As String
            Dim sLineSummary, sPreviousBin, sPrevProductCode As String
            Dim stbGroupMessage As New System.Text.StringBuilder
            Dim bShowOnlyGradedBatches As Boolean = False
            Dim iBatchDetailHeight, iDGHeight As Integer
            Dim dtvDispatchBatches As DataView
            Dim bHasMoreGradedLines As Boolean

            sLineDetail = ""
            sLineColumns = ""
            sPalletDetail = ""
            sLineFooter = ""
            sCurrentBatch = ""
            sCurrentBin = ""
            sPrevProductCode = ""
            sPreviousBin = ""
            iAvailableLineHeight = _iCurrPageHeight

            ' With SHOW_ONLY_GRADED_BATCHES on, batch rows are printed only where graded rows
            ' exist for the line and bin.
            If _typCustOrderDefaultValueVar.GetValue_DefaultValue("SHOW_ONLY_GRADED_BATCHES") = clsYesNoVar.Yes(typConnection) Then
                bShowOnlyGradedBatches = True
            End If
            stbGroupMessage.Append(GetReportXML("Line Summary", iSummaryHeight, typConnection))

            _dtvBinDetails.Sort = "PickSequenceNo, BinCode, ProductID"
            ' A second view over the same table, so the graded checks can change its filter
            ' without disturbing _dtvBinDetails, which the loop is indexing.
            dtvDispatchBatches = New DataView(_dtvBinDetails.Table)
            dtvDispatchBatches.RowFilter = _dtvBinDetails.RowFilter
            ' Rows are read through the sorted view, so _iLineCounter counts positions in
            ' pick-sequence order.
            For _iLineCounter = _iLineCounter To _dtvBinDetails.Table.Rows.Count - 1
                With _dtvBinDetails.Item(_iLineCounter)
                    sLineColumns = ""
                    iBatchDetailHeight = 0

                    For Each drCustOrderLine As DataRow In _dtsOrderLines.Tables(0).Select("ID=" & .Item("CustomerOrderLineID"))
                        ' The same bin and product as the previous row means this row is a further
                        ' batch of that pair.
                        If (.Item("BinCode").ToString.Trim = sPreviousBin And drCustOrderLine("ProductCode").ToString.Trim = sPrevProductCode) Then
                            If bShowOnlyGradedBatches Then
                                dtvDispatchBatches.RowFilter = "GradeID > 0 AND CustomerOrderLineID = " & .Item("CustomerOrderLineID") & " AND BinCode = " & typConnection.dbcConnector.Str2RowFilter(sPreviousBin)
                                If dtvDispatchBatches.Count > 0 Then
                                    bHasMoreGradedLines = True
                                Else
                                    ' With no graded rows, the template is emptied and its height
                                    ' zeroed, so nothing visible is added for this row.
                                    bHasMoreGradedLines = False
                                    sLineDetail = ""
                                    iDetailHeight = 0
                                End If
                            Else
                                bHasMoreGradedLines = True
                            End If

                            If bHasMoreGradedLines = True Then
                                If bIncludePallets Then
                                    sLineDetail = GetReportXML("Batch Pallet Detail Bin Order", iDetailHeight, typConnection)
                                Else
                                    sLineDetail = GetReportXML("Batch Detail Bin Order", iDetailHeight, typConnection)
                                End If
                            End If

                        Else

                            sPrevProductCode = drCustOrderLine("ProductCode").ToString.Trim
                            sPreviousBin = .Item("BinCode").ToString.Trim
                            ' Filters the dangerous-goods rows to this product. The same filter
                            ' decides the template and the dangerous-goods values filled in below.
                            _dtvDGData.RowFilter = "ProductID=" & drCustOrderLine("ProductID")
                            If _dtvDGData.Count = 0 Then
                                If bIncludePallets Then
                                    sLineDetail = GetReportXML("Line Pallet Detail Bin Order", iDetailHeight, typConnection)
                                Else
                                    sLineDetail = GetReportXML("Line Detail Bin Order", iDetailHeight, typConnection)
                                End If
                                ' Graded-only mode adds the batch-detail template under the new
                                ' line when graded rows exist, and its height is counted in
                                ' iBatchDetailHeight.
                                If bShowOnlyGradedBatches Then
                                    dtvDispatchBatches.RowFilter = "GradeID > 0 AND CustomerOrderLineID = " & .Item("CustomerOrderLineID") & " AND BinCode = " & typConnection.dbcConnector.Str2RowFilter(sPreviousBin)
                                    If dtvDispatchBatches.Count > 0 Then
                                        sLineColumns = GetReportXML("Batch Detail Bin Order", iBatchDetailHeight, typConnection)
                                    End If
                                End If
                            Else
                                If bIncludePallets Then
                                    sLineDetail = GetReportXML("Line Pallet Detail DG Bin Order", iDetailHeight, typConnection)
                                Else
                                    sLineDetail = GetReportXML("Line Detail DG Bin Order", iDetailHeight, typConnection)
                                End If
                            End If

                            ' Sums QtyShipped over all rows with this bin code and product, e.g.
                            ' rows of 5 and 3 in one bin give 8. A row without a bin code uses its
                            ' own quantity.
                            If Not IsDBNull(_dtvBinDetails.Item(_iLineCounter).Item("BinCode")) Then
                                sQuery = "BinCode= " & typConnection.dbcConnector.Str2RowFilter(_dtvBinDetails.Item(_iLineCounter).Item("BinCode"))
                                sQuery &= " and ProductID =" & _dtvBinDetails.Item(_iLineCounter).Item("ProductID")
                                decTotalQty = 0
                                For Each drQtyRow As DataRow In _dtvBinDetails.Table.Select(sQuery)
                                    decTotalQty += drQtyRow.Item("QtyShipped")
                                Next
                            Else
                                decTotalQty = Val(_dtvBinDetails.Item(_iLineCounter).Item("QtyShipped").ToString)
                            End If

                            ' Continue For moves on to the next matching order line. With none
                            ' left, the check after the inner loop ends the page with
                            ' _iLineCounter still on this row and before its totals are added.
                            If iAvailable < iDetailHeight + iBatchDetailHeight Then
                                _bMoreToCome = True
                                Continue For
                            End If

                            ' Only the first row of a pair adds to the totals, using the summed
                            ' quantity, so the later batch rows of the pair add nothing.
                            If _bLineContinued = False Then
                                _decProductVolumeTotal += drCustOrderLine.Item("ProductVolume") * decTotalQty
                                _decProductWeightTotal += drCustOrderLine.Item("ProductWeight") * decTotalQty
                                _decProductMinFillWeightTotal += drCustOrderLine.Item("ProductMinFillWeight") * decTotalQty
                                _decQtyTotal += decTotalQty

                            End If
                        End If

                        ' A batch row that does not fit ends the page and marks the line as
                        ' continued, so the line detail that opens the next page shows the
                        ' continued text.
                        If iAvailable < (iDetailHeight + iBatchDetailHeight) Then
                            _bMoreToCome = True
                            If .Item("BinCode").ToString.Trim = sPreviousBin And drCustOrderLine("ProductCode").ToString.Trim = sPrevProductCode Then
                                _bLineContinued = True
                            End If
                        Else
                            stbMessage.Append(sLineDetail)
                            ' Batch rows also get the product placeholders, filled with the summed
                            ' quantity that decTotalQty kept from the pair's first row.
                            ReplaceProductLineVariables(stbMessage, drCustOrderLine, iAvailableLineHeight, typConnection, decTotalQty)
                            ' When the batch-columns template was added, the line detail height is
                            ' used up here and zeroed, so the shared height update below adds only
                            ' the batch part.
                            If iBatchDetailHeight > 0 Then
                                stbMessage.Append(sLineColumns)
                                iAvailableLineHeight += iDetailHeight
                                iAvailable -= iDetailHeight
                                iDetailHeight = 0
                            End If
                            ' StringBuilder.Replace works on the whole page text, but earlier rows
                            ' are already filled, so only the placeholders of the templates just
                            ' appended are matched.
                            ReplaceBatchBinVariables(stbMessage, _dtvBinDetails.Item(_iLineCounter), drCustOrderLine.Item("ProductUOMID"), iAvailableLineHeight, typConnection)
                            If _dtvDGData.Count <> 0 Then
                                ' The dangerous-goods weight uses the summed quantity converted to
                                ' stock-on-hand units.
                                ReplaceDGInfo(stbMessage, _dtvDGData.Item(0), iAvailableLineHeight, clsUnitOfMeasure.GetStockOnHandUOMQty(CLng(drCustOrderLine.Item("ProductUOMID")), decTotalQty, typConnection), typConnection)
                            End If
                            clsCommonFunctions.SetXMLPosition(stbMessage, "LineYPlus", iAvailableLineHeight, typConnection)
                            iSectionHeight += (iDetailHeight + iBatchDetailHeight)
                            iAvailableLineHeight += (iDetailHeight + iBatchDetailHeight)
                            iAvailable -= (iDetailHeight + iBatchDetailHeight)
                            If _bMoreToCome Then
                                Exit For
                            End If
                        End If

                    Next
                End With
                If _bMoreToCome Then
                    Exit For
                End If
            Next

            If _bMoreToCome = False Then
                ' As in product order, a summary that does not fit forces one more page, and the
                ' flag marks the lines as continued.
                If iAvailable >= iSummaryHeight Then
                    _iCurrPageHeight += iSectionHeight
                    iSectionHeight = 0
                    ' The summary template loaded before the loop is appended and its totals
                    ' filled in.
                    ReplaceLineSummaryVariables(stbMessage.Append(stbGroupMessage), iAvailableLineHeight, typConnection)
                Else
                    _bMoreToCome = True
                    _bLineContinued = True
                End If
            End If


            GetLinesInBinOrder = stbMessage.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Fills the product placeholders of the template appended last. A continued line shows the
    ''' translated continued text in its quantity cells and clears _bLineContinued, so only the
    ''' first repeat after a break is marked. With carton display on and a carton conversion for the
    ''' product, the shipped quantity is converted to stock-on-hand units and divided by the carton
    ''' size: 48 units at 12 per carton gives 4, and %UOM% shows the carton code. Otherwise the
    ''' quantities are simply formatted.
    ''' </summary>
    Private Sub ReplaceProductLineVariables(ByRef stbBuilder As Text.StringBuilder, ByVal rowProduct As DataRow, ByVal iHeight As Integer, ByVal typConnection As IConnectionVars, ByVal decQtyShipped As Decimal)
        Try
            stbBuilder.Replace("%LineY1%", iHeight)

            stbBuilder.Replace("%LineNo%", HttpUtility.HtmlEncode(rowProduct.Item("LineNumber").ToString))
            stbBuilder.Replace("%Product%", HttpUtility.HtmlEncode(rowProduct.Item("ProductCode").ToString))
            stbBuilder.Replace("%Description%", HttpUtility.HtmlEncode(rowProduct.Item("ProductDesc").ToString))
            stbBuilder.Replace("%ShortDescription%", HttpUtility.HtmlEncode(rowProduct.Item("ShortDesc").ToString))
            stbBuilder.Replace("%CustPONumber%", HttpUtility.HtmlEncode(rowProduct.Item("CustomerPONumber").ToString))
            stbBuilder.Replace("%CustProduct%", HttpUtility.HtmlEncode(rowProduct.Item("CustomerProductNumber").ToString))
            stbBuilder.Replace("%CustQtyOrd%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(rowProduct.Item("CustomerOrderedQty")), "Currency")))
            If _bLineContinued Then
                stbBuilder.Replace("%QtyOrd%", HttpUtility.HtmlEncode(_sContinued))
                stbBuilder.Replace("%Continued%", HttpUtility.HtmlEncode(_sContinued))
                stbBuilder.Replace("%QtyShipped%", HttpUtility.HtmlEncode(_sContinued))
                stbBuilder.Replace("%SOHUnits%", HttpUtility.HtmlEncode(_sContinued))
                If _bShowCartonQty Then
                    stbBuilder.Replace("%CtnQtyShipped%", HttpUtility.HtmlEncode(_sContinued))
                End If
                _bLineContinued = False
            Else
                stbBuilder.Replace("%Continued%", "")
                Dim decStockOnHandQty As Decimal
                If _bShowCartonQty Then
                    Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM_ProdUOMID(rowProduct.Item("ProductID"), typConnection, _lCartonUOMID)
                    If typProdAltUOM.ConversionQty > 0 Then
                        Dim decCartonQtyShipped As Decimal
                        decStockOnHandQty = clsUnitOfMeasure.GetStockOnHandUOMQty(rowProduct.Item("ProductUOMID"), decQtyShipped, typConnection)
                        decCartonQtyShipped = decStockOnHandQty / typProdAltUOM.ConversionQty
                        stbBuilder.Replace("%QtyOrd%", "")
                        stbBuilder.Replace("%QtyShipped%", "")
                        stbBuilder.Replace("%CtnQtyShipped%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decCartonQtyShipped), "Decimal")))
                        ' Because %UOM% is replaced with the carton code here, the general %UOM%
                        ' replacement below finds nothing left to change.
                        stbBuilder.Replace("%UOM%", HttpUtility.HtmlEncode(_sCartonUOMCode))
                    Else
                        stbBuilder.Replace("%QtyOrd%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(rowProduct.Item("QtyShipped")), "Currency")))
                        stbBuilder.Replace("%QtyShipped%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decQtyShipped), "Decimal")))
                        stbBuilder.Replace("%CtnQtyShipped%", "")
                    End If
                Else
                    stbBuilder.Replace("%QtyOrd%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(rowProduct.Item("QtyShipped")), "Currency")))
                    stbBuilder.Replace("%QtyShipped%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decQtyShipped), "Decimal")))
                    stbBuilder.Replace("%CtnQtyShipped%", "")
                End If
                decStockOnHandQty = clsUnitOfMeasure.GetStockOnHandUOMQty(rowProduct.Item("ProductUOMID"), rowProduct.Item("QtyShipped"), typConnection)
                stbBuilder.Replace("%SOHUnits%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decStockOnHandQty), "Currency")))
            End If
            stbBuilder.Replace("%UOM%", HttpUtility.HtmlEncode(rowProduct.Item("ProductUOMCode").ToString))
            ' Line volume and weights are unit values times decQtyShipped, which in bin order is
            ' the summed bin quantity.
            stbBuilder.Replace("%cubic%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(rowProduct.Item("ProductVolume") * decQtyShipped), "Round_3")))
            stbBuilder.Replace("%weight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(rowProduct.Item("ProductWeight") * decQtyShipped), "Round_1")))
            stbBuilder.Replace("%MinFillWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(rowProduct.Item("ProductMinFillWeight") * decQtyShipped), "Round_1")))
            clsCommonFunctions.SetXMLPosition(stbBuilder, "LineYPlus", iHeight, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the bin and batch placeholders of one bin row and feeds the footer and pallet totals.
    ''' With inner/outer display, the stock-on-hand quantity is split by the carton conversion: 30
    ''' units at 12 per carton give decInnerQty 2, shown as %OuterQty%, and a remainder of 6, shown
    ''' as %InnerQty%. Otherwise, carton display divides by the carton size, or the plain batch
    ''' quantity is shown.
    ''' </summary>
    Private Sub ReplaceBatchBinVariables(ByRef stbBuilder As Text.StringBuilder, ByVal drvBatchBin As DataRowView, ByVal lProductUOMID As Long, ByVal iHeight As Integer, ByVal typConnection As IConnectionVars)
        Dim decStockOnHandQty As Decimal
        Dim decInnerQty As Decimal = 0
        Try
            Dim sBatch As String = ""
            Dim sPallet As String = ""
            sBatch = drvBatchBin.Item("SerialBatch").ToString
            sPallet = drvBatchBin.Item("PalletNo").ToString
            stbBuilder.Replace("%LineY1%", iHeight)
            clsCommonFunctions.SetXMLPosition(stbBuilder, "LineYPlus", iHeight, typConnection)
            stbBuilder.Replace("%Bin%", HttpUtility.HtmlEncode(drvBatchBin.Item("BinCode").ToString))

            stbBuilder.Replace("%Batch%", HttpUtility.HtmlEncode(sBatch))
            stbBuilder.Replace("%Pallet%", HttpUtility.HtmlEncode(sPallet))
            stbBuilder.Replace("%PackTypeCode%", HttpUtility.HtmlEncode(drvBatchBin.Item("PackageTypeCode").ToString))
            stbBuilder.Replace("%PackTypeDesc%", HttpUtility.HtmlEncode(drvBatchBin.Item("PackageTypeDesc").ToString))
            stbBuilder.Replace("%ReceiptReference%", HttpUtility.HtmlEncode(drvBatchBin.Item("ReceiptReference").ToString))
            ' Empty dates leave blank cells instead of a formatted date.
            If IsDBNull(drvBatchBin.Item("UseByDate")) Then
                stbBuilder.Replace("%UseBy%", "")
            Else
                stbBuilder.Replace("%UseBy%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(drvBatchBin.Item("UseByDate"))))
            End If

            If IsDBNull(drvBatchBin.Item("MfgDate")) Then
                stbBuilder.Replace("%MfgDate%", "")
            Else
                stbBuilder.Replace("%MfgDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(drvBatchBin.Item("MfgDate"))))
            End If
            stbBuilder.Replace("%Grade%", HttpUtility.HtmlEncode(drvBatchBin.Item("GradeCode").ToString))

            If _bShowInnerOuter Then
                Dim decInnerOuterQty As Decimal
                Dim typProdAltUOM As New cls_ProdAltUOM
                Dim typInnerUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM_SOH(_typCustomerOrder.PrincipalID, drvBatchBin.Item("ProductID"), typConnection)
                decStockOnHandQty = clsUnitOfMeasure.GetStockOnHandUOMQty(drvBatchBin.Item("ProductUOMID"), drvBatchBin.Item("QtyShipped"), typConnection)

                ' If the product's stock-on-hand unit already is the carton unit, there is nothing
                ' to split.
                If typInnerUOM.UOMID = _lCartonUOMID Then
                    decInnerOuterQty = decStockOnHandQty
                Else
                    typProdAltUOM = clsProdAltUOM.GetProdAltUOM_ProdUOMID(drvBatchBin.Item("ProductID"), typConnection, _lCartonUOMID)
                    ' With no carton conversion, or one of 1 or less, the whole quantity goes in
                    ' the remainder cell.
                    If typProdAltUOM.ID = 0 Or typProdAltUOM.ConversionQty <= 1 Then
                        decInnerOuterQty = decStockOnHandQty
                    Else
                        ' Int drops the fraction, so only whole cartons are counted.
                        decInnerQty = Int(decStockOnHandQty / typProdAltUOM.ConversionQty)
                        decInnerOuterQty = decStockOnHandQty Mod CDec(typProdAltUOM.ConversionQty)
                    End If
                End If
                stbBuilder.Replace("%InnerUOM%", HttpUtility.HtmlEncode(typInnerUOM._UOM_Code))
                stbBuilder.Replace("%InnerQty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decInnerOuterQty), "Decimal")))
                ' The outer cells stay blank when no whole carton results.
                If decInnerQty > 0 Then
                    stbBuilder.Replace("%OuterUOM%", HttpUtility.HtmlEncode(typProdAltUOM._UOM_Code))
                    stbBuilder.Replace("%OuterQty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decInnerQty), "Decimal")))
                Else
                    stbBuilder.Replace("%OuterUOM%", "")
                    stbBuilder.Replace("%OuterQty%", "")
                End If

                ' Line weight is the stock-on-hand quantity times the stock-on-hand unit weight.
                stbBuilder.Replace("%LineWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decStockOnHandQty) * typInnerUOM.Weight, "Currency")))

                ' Accumulated for the footer totals on the last page.
                _decInnerQty += decInnerOuterQty
                _decOuterQty += decInnerQty

            ElseIf _bShowCartonQty Then
                Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM_ProdUOMID(drvBatchBin.Item("ProductID"), typConnection, _lCartonUOMID)
                If typProdAltUOM.ConversionQty > 0 Then
                    Dim decCartonBatchQty As Decimal
                    decStockOnHandQty = clsUnitOfMeasure.GetStockOnHandUOMQty(drvBatchBin.Item("ProductUOMID"), drvBatchBin.Item("QtyShipped"), typConnection)
                    ' Decimal division keeps fractions, e.g. 30 units at 12 per carton gives 2.5
                    ' cartons.
                    decCartonBatchQty = decStockOnHandQty / typProdAltUOM.ConversionQty
                    stbBuilder.Replace("%BatchQty%", "")
                    stbBuilder.Replace("%CtnBatchQty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decCartonBatchQty), "Currency")))
                Else
                    stbBuilder.Replace("%BatchQty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(drvBatchBin.Item("QtyShipped")), "Currency")))
                    stbBuilder.Replace("%CtnBatchQty%", "")
                End If

            Else
                stbBuilder.Replace("%BatchQty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(drvBatchBin.Item("QtyShipped")), "Currency")))
                stbBuilder.Replace("%CtnBatchQty%", "")
            End If
            ' PackageLineSOHQty comes from GetBinDetails: the matching package quantity divided by
            ' the conversion of the line's unit.
            stbBuilder.Replace("%PalletLineQty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(drvBatchBin.Item("PackageLineSOHQty")), "Currency")))
            ' %BatchSOHUnits% converts the batch quantity using the order line's unit, which the
            ' caller passes in.
            decStockOnHandQty = clsUnitOfMeasure.GetStockOnHandUOMQty(lProductUOMID, drvBatchBin.Item("QtyShipped"), typConnection)
            stbBuilder.Replace("%BatchSOHUnits%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decStockOnHandQty), "Currency")))

            'Add pallet breakdown line.
            If _bShowPalletBreakdown Then
                Dim typPalletBreakdown As New cls_PalletBreakDown

                typPalletBreakdown.PalletNo = sPallet
                ' PalletQty exists in the row only because GetBinDetails adds that column when the
                ' pallet option is on. CInt rounds both quantities to whole numbers.
                typPalletBreakdown.PalletQty = CInt(drvBatchBin.Item("PalletQty"))
                typPalletBreakdown.BatchQty = CInt(drvBatchBin.Item("QtyShipped"))

                ' Entries accumulate for the whole document, and GetPalletBreakdown prints them
                ' from its saved position.
                _lstPalletBreakdown.Add(typPalletBreakdown)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the dangerous-goods cells of a bin-order line. Total weight is the row's NetWeight
    ''' times the quantity passed in, e.g. 1.5 times 4 gives 6.0.
    ''' </summary>
    Private Sub ReplaceDGInfo(ByRef stbBuilder As Text.StringBuilder, ByVal drvDGInfo As DataRowView, ByVal iHeight As Integer, ByVal decQtyShipped As Decimal, ByVal typConnection As IConnectionVars)
        Try
            With drvDGInfo
                clsCommonFunctions.SetXMLPosition(stbBuilder, "LineYPlus", iHeight, typConnection)
                stbBuilder.Replace("%Class%", HttpUtility.HtmlEncode(.Item("DGClassCode").ToString))
                stbBuilder.Replace("%UNNum%", HttpUtility.HtmlEncode(.Item("DGUNIDText").ToString))
                stbBuilder.Replace("%ShippingDesc%", HttpUtility.HtmlEncode(.Item("DGShippingDesc").ToString))
                stbBuilder.Replace("%PckGrp%", HttpUtility.HtmlEncode(.Item("DGPackGroupCode").ToString))
                stbBuilder.Replace("%TotWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(Double.Parse(.Item("NetWeight") * decQtyShipped), "Round_1")))
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the running totals into the summary. It runs once, after the last line, so the values
    ''' are the totals for the whole order.
    ''' </summary>
    Private Sub ReplaceLineSummaryVariables(ByRef stbBuilder As Text.StringBuilder, ByVal iHeight As Integer, ByVal typConnection As IConnectionVars)
        Try
            stbBuilder.Replace("%QtyTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decQtyTotal), "Decimal"))
            stbBuilder.Replace("%VolumeTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decProductVolumeTotal), "Round_3"))
            stbBuilder.Replace("%WeightTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decProductWeightTotal), "Round_1"))
            stbBuilder.Replace("%MinFillWeightTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decProductMinFillWeightTotal), "Round_1"))
            stbBuilder.Replace("%LineY1%", iHeight)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Lays out dangerous-goods rows for the appended pages, resuming at _iLineCounter. With
    ''' grouped printing on, rows come from the grouped view and show its summed quantities and
    ''' weights as stored. Otherwise each product row shows its package count converted into the
    ''' dangerous-goods pack unit, together with the unit weight looked up for the product. A row
    ''' that does not fit sets _bMoreToCome and is printed first on the next page.
    ''' </summary>
    Private Function GetDGLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetDGLines = ""
        Try
            Dim sLineDGDetail, sLineFooter As String
            Dim iDetailHeight As Integer
            Dim sDGShippingName, sDGClass, sDGUNIDNumber, sDGPackGroup, sDGLongDesc, sDGNumPkg, sDGUOM As String
            Dim decCustQtyOrdered, decStockOnHandWeight, decStockOnHandQty, decTotalWeight As Decimal
            Dim stbMessage As New System.Text.StringBuilder
            Dim iAvailableLineHeight As Integer
            iAvailableLineHeight = _iCurrPageHeight
            sLineDGDetail = GetReportXML("DG Line Detail", iDetailHeight, typConnection)

            If Val(_typCustOrderDefaultValueVar.GetValue("PRINT_GROUPED_DG_INFO_LINES")) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes)) Then

                For _iLineCounter = _iLineCounter To _dtvDGDataGroupByPrintOut.Count - 1

                    ' When there is not enough height, the page ends and _iLineCounter stays on
                    ' this row.
                    If iAvailable < iDetailHeight Then
                        _bMoreToCome = True
                        Exit For
                    End If

                    stbMessage.Append(sLineDGDetail)
                    With _dtvDGDataGroupByPrintOut.Item(_iLineCounter)
                        stbMessage.Replace("%LineY1%", iAvailableLineHeight)
                        clsCommonFunctions.SetXMLPosition(stbMessage, "LineYPlus", iAvailableLineHeight, typConnection)

                        stbMessage.Replace("%ProdShipName%", HttpUtility.HtmlEncode(.Item("DGShippingDesc").ToString))
                        stbMessage.Replace("%Class%", HttpUtility.HtmlEncode(.Item("DGClassCode").ToString))
                        stbMessage.Replace("%SubRisk%", HttpUtility.HtmlEncode(.Item("DGSubClassCode").ToString))
                        stbMessage.Replace("%UNNum%", HttpUtility.HtmlEncode(.Item("DGUNIDText").ToString))
                        stbMessage.Replace("%PckGrp%", HttpUtility.HtmlEncode(.Item("DGPackGroupCode").ToString))
                        stbMessage.Replace("%PckType%", HttpUtility.HtmlEncode(.Item("DGPackTypeUOMDesc").ToString))


                        ' Quantities are read from the row as text and converted back through
                        ' gcmlFunction.GetValue before they are formatted.
                        decCustQtyOrdered = gcmlFunction.GetValue(.Item("QTYShipped").ToString, 6)
                        decStockOnHandQty = gcmlFunction.GetValue(.Item("SOHQuantity").ToString, 6)
                        stbMessage.Replace("%NumPkg%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decStockOnHandQty), "Currency")))
                        stbMessage.Replace("%QtyOrd%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decCustQtyOrdered), "Currency")))
                        stbMessage.Replace("%NetWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Item("NetWeight"), "Decimal")))
                        decTotalWeight = gcmlFunction.GetValue(.Item("TotalWeight").ToString, 6)
                        stbMessage.Replace("%TotWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decTotalWeight), "Decimal")))
                        stbMessage.Replace("%EPGNo%", HttpUtility.HtmlEncode(.Item("DGEPGNumber").ToString))

                        iSectionHeight += iDetailHeight
                        iAvailableLineHeight += iDetailHeight
                        iAvailable -= iDetailHeight
                    End With
                    If _bMoreToCome Then Exit For
                Next

            Else
                For _iLineCounter = _iLineCounter To _dtvDGData.Count - 1

                    If iAvailable < iDetailHeight Then
                        _bMoreToCome = True
                        Exit For
                    End If

                    stbMessage.Append(sLineDGDetail)
                    With _dtvDGData.Item(_iLineCounter)
                        stbMessage.Replace("%LineY1%", iAvailableLineHeight)
                        clsCommonFunctions.SetXMLPosition(stbMessage, "LineYPlus", iAvailableLineHeight, typConnection)

                        stbMessage.Replace("%ProdShipName%", HttpUtility.HtmlEncode(.Item("DGShippingDesc").ToString))
                        stbMessage.Replace("%Class%", HttpUtility.HtmlEncode(.Item("DGClassCode").ToString))
                        stbMessage.Replace("%SubRisk%", HttpUtility.HtmlEncode(.Item("DGSubClassCode").ToString))
                        stbMessage.Replace("%UNNum%", HttpUtility.HtmlEncode(.Item("DGUNIDText").ToString))
                        stbMessage.Replace("%PckGrp%", HttpUtility.HtmlEncode(.Item("DGPackGroupCode").ToString))
                        stbMessage.Replace("%PckType%", HttpUtility.HtmlEncode(.Item("DGPackTypeUOMDesc").ToString))


                        decCustQtyOrdered = gcmlFunction.GetValue(.Item("QTYShipped").ToString, 6)
                        decStockOnHandQty = gcmlFunction.GetValue(.Item("SOHQuantity").ToString, 6)
                        ' Converts the stock-on-hand quantity with the pack-type UOM ID, so
                        ' %NumPkg% is counted in that unit.
                        decStockOnHandQty = clsUnitOfMeasure.GetFromStockOnHandUOMQty(Val(.Item("DGPackTypeUOMID").ToString), decStockOnHandQty, typConnection)
                        stbMessage.Replace("%NumPkg%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decStockOnHandQty), "Currency")))
                        stbMessage.Replace("%QtyOrd%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decCustQtyOrdered), "Currency")))
                        decStockOnHandWeight = clsUnitOfMeasure.GetStockOnHandWeight(.Item("ProductID"), typConnection)
                        stbMessage.Replace("%NetWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decStockOnHandWeight), "Decimal")))
                        decTotalWeight = gcmlFunction.GetValue(.Item("TotalWeight").ToString, 6)
                        stbMessage.Replace("%TotWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decTotalWeight), "Decimal")))
                        stbMessage.Replace("%EPGNo%", HttpUtility.HtmlEncode(.Item("DGEPGNumber").ToString))

                        iSectionHeight += iDetailHeight
                        iAvailableLineHeight += iDetailHeight
                        iAvailable -= iDetailHeight
                    End With
                    If _bMoreToCome Then Exit For
                Next
            End If

            GetDGLines = stbMessage.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Adds the dangerous-goods row under one product-order line, using the first dangerous-goods
    ''' row of that product. Weight is the line's QtyShipped converted to stock-on-hand units, times
    ''' the stock-on-hand unit weight: 2 cartons of 12 give 24 units, and 24 times 0.5 gives 12. A
    ''' row that does not fit ends the page and marks the line as continued. iHeight and iAvailable
    ''' are ByVal, so only iSectionHeight reports the height back.
    ''' </summary>
    Private Function GetLineDGDetail(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetLineDGDetail = ""
        Try
            Dim stbMessage As New System.Text.StringBuilder
            Dim sLineDGDetail As String
            Dim iDetailHeight As Integer
            Dim decStockOnHandWeight, decTotalWeight As Decimal

            sLineDGDetail = ""
            sLineDGDetail = GetReportXML("Line DG Detail", iDetailHeight, typConnection)


            '-- Populate Dangerous goods data
            _dtvDGData.RowFilter = "ProductID=" & _dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("ProductID")

            ' This is checked before the empty case, so a product with no dangerous-goods data
            ' never ends a page.
            If _dtvDGData.Count > 0 AndAlso iAvailable < iDetailHeight Then
                _bMoreToCome = True
                _bLineContinued = True
                Exit Try
            End If

            If _dtvDGData.Count = 0 Then Exit Try

            With _dtvDGData.Item(0)
                stbMessage.Append(sLineDGDetail)
                stbMessage.Replace("%LineY1%", iHeight)
                clsCommonFunctions.SetXMLPosition(stbMessage, "LineYPlus", iHeight, typConnection)
                stbMessage.Replace("%Class%", HttpUtility.HtmlEncode(.Item("DGClassCode").ToString))
                stbMessage.Replace("%UNNum%", HttpUtility.HtmlEncode(.Item("DGUNIDText").ToString))
                stbMessage.Replace("%ShippingDesc%", HttpUtility.HtmlEncode(.Item("DGShippingDesc").ToString))
                stbMessage.Replace("%PckGrp%", HttpUtility.HtmlEncode(.Item("DGPackGroupCode").ToString))
                decTotalWeight = CDec(_dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("QtyShipped"))
                decTotalWeight = clsUnitOfMeasure.GetStockOnHandUOMQty(CLng(.Item("ProductUOMID")), decTotalWeight, typConnection)
                decStockOnHandWeight = clsUnitOfMeasure.GetStockOnHandWeight(CLng(.Item("ProductID")), typConnection)
                decTotalWeight = decTotalWeight * decStockOnHandWeight
                stbMessage.Replace("%TotWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decTotalWeight), "Decimal")))
                iSectionHeight += iDetailHeight
                iHeight += iDetailHeight
                iAvailable -= iDetailHeight
            End With

            GetLineDGDetail = stbMessage.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Adds the bin rows of the current product-order line, sorted by pick sequence and bin,
    ''' resuming at _iBatchLineCounter. The first row of each bin location uses the bin template, or
    ''' the batch template on dockets. Repeats in the same bin use the batch template, or the bin
    ''' template in combined mode, which also fills product values into each row. Example on a pick
    ''' slip: bins 5, 5 and 8 give bin, batch and bin rows. The counter returns to 0 once all of the
    ''' line's rows are placed.
    ''' </summary>
    Private Function GetBatchBinLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetBatchBinLines = ""
        Try
            Dim stbMessage As New System.Text.StringBuilder
            Dim sBatchDetail, sBatchBinDetail As String
            Dim iDispatchHeight, iBinHeight As Integer
            ' Starts at 0 on every call, so the first row placed after a page break always shows
            ' its bin.
            Dim lPreviousDispatchBin As Long
            Dim decStockOnHandQty As Decimal
            Dim iUsedHeight As Integer

            sBatchDetail = ""
            sBatchBinDetail = ""
            sBatchDetail = GetReportXML("Line Batch Detail", iDispatchHeight, typConnection)
            sBatchBinDetail = GetReportXML("Line Bin Batch Detail", iBinHeight, typConnection)
            ' Changes the shared view's filter and sort; GetLinesInBinOrder sorts the same view
            ' again when it is used.
            _dtvBinDetails.RowFilter = "CustomerOrderLineID=" & _dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("ID")
            _dtvBinDetails.Sort = "PickSequenceNo, BinCode"

            For _iBatchLineCounter = _iBatchLineCounter To _dtvBinDetails.Count - 1
                ' The fit check uses the bin template's height for every row, whichever template
                ' is appended.
                If iAvailable < iBinHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If
                With _dtvBinDetails.Item(_iBatchLineCounter)
                    ' Val of an empty value is 0, so rows without a bin location compare equal to
                    ' the starting value.
                    If lPreviousDispatchBin <> Val(.Item("BinLocationID").ToString) Then
                        If _bDespatchDocket Then
                            stbMessage.Append(sBatchDetail)
                            iUsedHeight = iDispatchHeight
                        Else
                            stbMessage.Append(sBatchBinDetail)
                            iUsedHeight = iBinHeight
                        End If

                    Else
                        If _bCombineProductBatch Then
                            stbMessage.Append(sBatchBinDetail)
                            iUsedHeight = iBinHeight
                        Else
                            stbMessage.Append(sBatchDetail)
                            iUsedHeight = iDispatchHeight
                        End If

                    End If
                    If IsDBNull(.Item("BinLocationID")) Then
                        lPreviousDispatchBin = 0
                    Else
                        lPreviousDispatchBin = CLng(.Item("BinLocationID"))
                    End If
                    clsCommonFunctions.SetXMLPosition(stbMessage, "LineYPlus", iHeight, typConnection)
                    ReplaceBatchBinVariables(stbMessage, _dtvBinDetails.Item(_iBatchLineCounter), CLng(_dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("ProductUOMID")), iHeight, typConnection)
                    If _bCombineProductBatch Then
                        ReplaceProductLineVariables(stbMessage, _dtsOrderLines.Tables(0).Rows(_iLineCounter), iHeight, typConnection, _dtsOrderLines.Tables(0).Rows(_iLineCounter)("QtyShipped"))
                    End If
                    iSectionHeight += iUsedHeight
                    iHeight += iUsedHeight
                    iAvailable -= iUsedHeight
                End With
                If _bMoreToCome Then
                    Exit For
                End If
            Next

            If _bMoreToCome = False Then
                _iBatchLineCounter = 0
            End If

            GetBatchBinLines = stbMessage.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Adds the document batch rows already filtered to the current line, each showing its batch
    ''' and quantity. It resumes at _iBatchLineCounter and resets the counter to 0 when done. A row
    ''' that does not fit marks the line as continued.
    ''' </summary>
    Private Function GetProductBatches(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        Dim stbMesssage As New Text.StringBuilder()

        Try
            Dim sBatchDetail As String = ""
            Dim iDispatchHeight As Integer = 0

            sBatchDetail = GetReportXML("Product Batch Line", iDispatchHeight, typConnection)

            For _iBatchLineCounter = _iBatchLineCounter To _dtvProductBatches.Count - 1
                If iAvailable < iDispatchHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If
                With _dtvProductBatches.Item(_iBatchLineCounter)
                    stbMesssage.Append(sBatchDetail)
                    stbMesssage.Replace("%LineY1%", iHeight)
                    clsCommonFunctions.SetXMLPosition(stbMesssage, "LineYPlus", iHeight, typConnection)

                    stbMesssage.Replace("%Batch%", HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))
                    stbMesssage.Replace("%BatchQty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Item("Quantity"), "Decimal")))
                    iSectionHeight += iDispatchHeight
                    iHeight += iDispatchHeight
                    iAvailable -= iDispatchHeight
                End With
            Next

            If Not _bMoreToCome Then
                _iBatchLineCounter = 0
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return stbMesssage.ToString()
    End Function
    ''' <summary>
    ''' One pallet breakdown entry: the pallet number, the product's pallet conversion and the batch
    ''' quantity, both quantities rounded to whole numbers.
    ''' </summary>
    Private Class cls_PalletBreakDown
        Friend PalletNo As String
        Friend PalletQty As Integer
        Friend BatchQty As Integer
    End Class
    ''' <summary>
    ''' Prints the pallet breakdown entries collected since the last call, resuming at
    ''' _iPalletLineCounter. The first entry of each call uses the first-line template and the rest
    ''' use the additional template. decAveragePalletWeight is BatchQty divided by PalletQty, e.g.
    ''' 120 over 40 gives 3, and it is 0 when PalletQty is 0.
    ''' </summary>
    Private Function GetPalletBreakdown(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetPalletBreakdown = ""
        Try
            Dim stbMessage As New System.Text.StringBuilder
            Dim sInitialPage, sAdditionalPages, sCurrentReportText As String
            Dim iInitialLineHeight, iAdditionalLineHeight, iOutputHeight As Integer
            Dim decAveragePalletWeight As Decimal
            Dim bIsInitialPage As Boolean = True
            Dim iInternalHeight As Integer

            sInitialPage = ""
            sAdditionalPages = ""

            iInternalHeight = _iCurrPageHeight
            sInitialPage = GetReportXML("Pallet Breakdown First Line", iInitialLineHeight, typConnection)
            sAdditionalPages = GetReportXML("Pallet Breakdown Additional", iAdditionalLineHeight, typConnection)

            For _iPalletLineCounter = _iPalletLineCounter To _lstPalletBreakdown.Count - 1
                Dim typPBL As cls_PalletBreakDown = _lstPalletBreakdown(_iPalletLineCounter)
                If bIsInitialPage Then
                    sCurrentReportText = sInitialPage
                    iOutputHeight = iInitialLineHeight
                    bIsInitialPage = False
                Else
                    sCurrentReportText = sAdditionalPages
                    iOutputHeight = iAdditionalLineHeight
                End If
                ' Leaves _iPalletLineCounter on this entry so the next page starts with it.
                If iAvailable < iOutputHeight Then
                    _bMoreToCome = True
                    Exit For
                End If
                If typPBL.PalletQty = 0 Then
                    decAveragePalletWeight = 0
                Else
                    ' The / operator on the two integers gives a fractional result, e.g. 100 over
                    ' 40 gives 2.5.
                    decAveragePalletWeight = typPBL.BatchQty / typPBL.PalletQty
                End If
                stbMessage.Append(sCurrentReportText)
                ' Each entry is placed at iInternalHeight, which starts at _iCurrPageHeight, the
                ' height already used on the page.
                clsCommonFunctions.SetXMLPosition(stbMessage, "LineYPlus", iInternalHeight, typConnection)
                stbMessage.Replace("%PalletNo%", HttpUtility.HtmlEncode(typPBL.PalletNo))
                stbMessage.Replace("%PalletBreakdown%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decAveragePalletWeight), "Currency")))
                iSectionHeight += iOutputHeight
                iInternalHeight += iOutputHeight
                iAvailable -= iOutputHeight
            Next

            GetPalletBreakdown = stbMessage.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns a template's markup from TextField4 and writes its height from NumField1. A name
    ''' missing from the current table returns an empty string and leaves iSectionHeight unchanged,
    ''' so the caller's variable keeps whatever value it held.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetReportXML = ""
        Try
            Dim typFormat As cls_Param
            typFormat = _hstCustOrderFormats(sReportName)

            If Not typFormat Is Nothing Then
                GetReportXML = typFormat.TextField4
                iSectionHeight = typFormat.NumField1
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads the order lines, then one row per batch allocation with its bin, package, grade and
    ''' receipt details, then the document batches. Returns False only when the bin query reports an
    ''' error or an exception occurs.
    ''' </summary>
    Private Function GetBinDetails(ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsBinDetails As DataSet

            ' PRINT_PICKING_SLIP_PRODUCT_ORDER switches the line order from line ID to product
            ' code, and the product-order layout follows that order.
            Dim sOrderBy As String = " ORDER BY CustomerOrderLine.ID "
            If Val(_typCustOrderDefaultValueVar.GetValue("PRINT_PICKING_SLIP_PRODUCT_ORDER")) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes)) Then
                sOrderBy = " ORDER BY ProductCode "
            End If

            ' The order lines use the shared line query with this order's WHERE and ORDER BY
            ' appended.
            sSQL = clsCustomerOrderLine.GetSQL_CustomerOrderLine(typConnection, " WHERE CustomerOrderID = " & _typCustomerOrder.ID & sOrderBy, True)

            _dtsOrderLines = typConnection.dbcConnector.GetDataSet(sSQL)

            sSQL = "     SELECT " & vbNewLine
            sSQL = sSQL & "     [CustomerOrderBatchDetail].[ID] " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderLine.[LineNumber] " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderLine.[ProductID] " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderLine.ProductUOMID " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderBatchDetail.[SerialBatchID] " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderBatchDetail.[SerialBatch] " & vbNewLine
            ' Each CASE falls back to the order line's value when the batch row has none.
            sSQL = sSQL & "     , CASE WHEN CustomerOrderBatchDetail.QtyOrdered IS NULL THEN " & vbNewLine
            sSQL = sSQL & "         CustomerOrderLine.QtyOrdered " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "         CustomerOrderBatchDetail.[QtyOrdered]  " & vbNewLine
            sSQL = sSQL & "     END AS QtyOrdered " & vbNewLine
            sSQL = sSQL & "     , CASE WHEN CustomerOrderBatchDetail.QtyShipped IS NULL THEN " & vbNewLine
            sSQL = sSQL & "         CustomerOrderLine.QtyShipped " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "         CustomerOrderBatchDetail.[QtyShipped]  " & vbNewLine
            sSQL = sSQL & "     END AS QtyShipped " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderLine.BackOrderQty " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderLine.CustomerPONumber " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderLine.CustomerProductNumber " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderLine.CustomerOrderedQty " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderBatchDetail.[UseByDate] " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderBatchDetail.[GradeID] " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderBatchDetail.[MfgDate] " & vbNewLine
            sSQL = sSQL & "     ,  WMS_Package.PalletNo " & vbNewLine
            sSQL = sSQL & "     ,  ISNULL(PackTypeParam_ML.Code, PackTypeParam.Code) AS PackageTypeCode " & vbNewLine
            sSQL = sSQL & "     ,  ISNULL(PackTypeParam_ML.Description, PackTypeParam.Description) AS PackageTypeDesc " & vbNewLine
            sSQL = sSQL & "     , CASE WHEN CustomerOrderBatchDetail.[CustomerOrderLineID]  IS NULL THEN " & vbNewLine
            sSQL = sSQL & "         CustomerOrderLine.ID " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "         CustomerOrderBatchDetail.[CustomerOrderLineID]   " & vbNewLine
            sSQL = sSQL & "     END AS CustomerOrderLineID " & vbNewLine
            sSQL = sSQL & "     , CASE WHEN CustomerOrderBatchDetail.[CustomerOrderID]  IS NULL THEN " & vbNewLine
            sSQL = sSQL & "         CustomerOrderLine.CustomerOrderID " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "         CustomerOrderBatchDetail.[CustomerOrderID]  " & vbNewLine
            sSQL = sSQL & "     END AS CustomerOrderID " & vbNewLine
            sSQL = sSQL & "     , CASE WHEN CustomerOrderBatchDetail.[SOHQtyShipped] IS NULL THEN " & vbNewLine
            sSQL = sSQL & "         CustomerOrderLine.SOHQuantity " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "         CustomerOrderBatchDetail.SOHQtyShipped " & vbNewLine
            sSQL = sSQL & "     END AS SOHQuantity " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderBatchDetail.[ProdWHBatchBinID] " & vbNewLine
            sSQL = sSQL & "     , WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderBatchDetail.QtyShipped " & vbNewLine
            sSQL = sSQL & "     , CustomerOrderBatchDetail.SOHQtyShipped " & vbNewLine
            ' ReceiptReference is the reference of one stock order that received this product and
            ' batch with the same use-by date, where two null dates count as equal.
            sSQL = sSQL & "     , (SELECT TOP 1 StockOrder.reference" & vbNewLine
            sSQL = sSQL & "         FROM StockOrder " & vbNewLine
            sSQL = sSQL & "         INNER JOIN StockOrderLine ON StockOrderLine.StockOrderID = StockOrder.ID AND StockOrderLine.ProductID = CustomerOrderBatchDetail.ProductID " & vbNewLine
            sSQL = sSQL & "         INNER JOIN StockOrderBatch ON StockOrderBatch.StockOrderLineID = StockOrderLine.ID " & vbNewLine
            sSQL = sSQL & "             AND StockOrderBatch.serialbatch = CustomerOrderBatchDetail.SerialBatch " & vbNewLine
            sSQL = sSQL & "             AND ((StockOrderBatch.usebydate IS NULL " & vbNewLine
            sSQL = sSQL & "             AND CustomerOrderBatchDetail.usebydate IS NULL) " & vbNewLine
            sSQL = sSQL & "             OR StockOrderBatch.usebydate = CustomerOrderBatchDetail.usebydate)) " & vbNewLine
            sSQL = sSQL & "     AS ReceiptReference " & vbNewLine
            sSQL = sSQL & "     ," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "GradeCode") & vbNewLine
            ' Rows whose bin location ID is -99 get a fixed code text and a pick sequence of -1,
            ' so in the bin-order layout they sort ahead of rows with higher sequence numbers.
            sSQL = sSQL & "     , CASE WHEN WMS_ProdWHBatchBin.BinLocationID = -99 THEN " & vbNewLine
            sSQL = sSQL & "         '?????'" & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "         " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "")
            sSQL = sSQL & "     END AS BinCode " & vbNewLine
            sSQL = sSQL & "     , CASE WHEN WMS_ProdWHBatchBin.BinLocationID = -99 THEN "
            sSQL = sSQL & "         -1 " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "         [WMS_BinLocation].PickSequenceNo " & vbNewLine
            sSQL = sSQL & "     END AS PickSequenceNo " & vbNewLine
            ' Sums the quantity of the matching package lines: same package, product, batch, dates
            ' and grade, with null dates compared through a fixed fallback date. The sum is
            ' divided by the conversion of the line's unit, e.g. 24 in the package at 12 per line
            ' unit gives 2.
            sSQL = sSQL & "     , ISNULL((SELECT SUM(WMS_PackageLine.Quantity) FROM WMS_PackageLine WHERE PackageID = CustomerOrderBatchDetail.PackageID AND WMS_PackageLine.ProductID = CustomerOrderLine.ProductID " & vbNewLine
            sSQL = sSQL & "        AND WMS_PackageLine.SerialBatch = CustomerOrderBatchDetail.SerialBatch AND ISNULL(WMS_PackageLine.UseByDate, '1900-01-01') = ISNULL(CustomerOrderBatchDetail.UseByDate, '1900-01-01') " & vbNewLine
            sSQL = sSQL & "        AND ISNULL(WMS_PackageLine.MfgDate, '1900-01-01') = ISNULL(CustomerOrderBatchDetail.MfgDate, '1900-01-01') " & vbNewLine
            sSQL = sSQL & "        AND WMS_PackageLine.GradeID = CustomerOrderBatchDetail.GradeID " & vbNewLine
            sSQL = sSQL & "     ), 0) / ProdAltUOM.ConversionQty AS PackageLineSOHQty" & vbNewLine
            ' Optional columns and their joins are added only for options set in the constructor,
            ' which is why ReplaceBatchBinVariables reads PalletQty only under the same option.
            If _bShowPalletBreakdown Then
                sSQL = sSQL & "     , ISNULL(PalletUOM.ConversionQty, 0) AS PalletQty " & vbNewLine
            End If
            If _bShowCartonQty Then
                sSQL = sSQL & "     , ISNULL(CartonUOM.ConversionQty, 0) AS CartonQty " & vbNewLine
            End If
            sSQL = sSQL & " FROM CustomerOrderBatchDetail " & vbNewLine
            sSQL = sSQL & " INNER JOIN [CustomerOrderLine] ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param AS [GradeParam] ON [GradeParam].[ID] = [CustomerOrderBatchDetail].[GradeID] " & vbNewLine
            ' Multilingual joins take the language from sysInfo.CurrentLanguageID.
            sSQL = sSQL & " LEFT JOIN Param_ML AS [GradeParam_ML] ON [GradeParam_ML].[ParamID] = [GradeParam].[ID] AND [GradeParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN WMS_BinLocation_ML ON WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN WMS_Package ON WMS_Package.ID = CustomerOrderBatchDetail.PackageID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param AS [PackTypeParam] ON [PackTypeParam].[ID] = WMS_Package.PackageTypeID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param_ML AS [PackTypeParam_ML] ON [PackTypeParam_ML].[ParamID] = [PackTypeParam].[ID] AND [PackTypeParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & vbNewLine
            If _bShowPalletBreakdown Then
                sSQL = sSQL & " LEFT JOIN ProdAltUOM PalletUOM ON PalletUOM.ProductID = CustomerOrderLine.ProductID " & vbNewLine
                ' The pallet unit is the first UNIT_OF_MEASURE parameter with FlagField1 = 1.
                sSQL = sSQL & "     AND PalletUOM.UOMID = (SELECT TOP 1 ID FROM Param WHERE Param = 'UNIT_OF_MEASURE' AND FlagField1 = 1) " & vbNewLine
            End If
            If _bShowCartonQty Then
                sSQL = sSQL & " LEFT JOIN ProdAltUOM CartonUOM ON CartonUOM.ProductID = CustomerOrderLine.ProductID " & _
                    " AND CartonUOM.UOMID = " & _lCartonUOMID & vbNewLine
            End If
            sSQL = sSQL & " WHERE CustomerOrderLine.CustomerOrderID = " & _typCustomerOrder.ID

            dtsBinDetails = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only an error stops here. An empty result still builds an empty view, so the
            ' builders see zero rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBinDetails)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

            _dtvBinDetails = New DataView(dtsBinDetails.Tables(0))

            ' Document batches are loaded for the product-batch rows on despatch dockets.
            Dim dtsProductBatches As DataSet = clsProductBatch.GetDocumentBatches(ReferenceType.CustomerOrder, _typCustomerOrder.ID, typConnection)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsBinDetails) <> TrueFalseErrorType.Error Then
                _dtvProductBatches = New DataView(dtsProductBatches.Tables(0))
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Loads dangerous-goods data for the order. Order lines are summed per product and line unit,
    ''' and only products with a DG class are kept. SOHQuantity is the line unit's conversion times
    ''' the summed QtyShipped, and TotalWeight multiplies that by the stock-on-hand unit weight: 3
    ''' cartons at 12 give 36 units, and 36 times 0.25 gives 9. A product ordered in two units gives
    ''' two rows, and lookups by ProductID read the first one.
    ''' </summary>
    Private Sub GetDGDetails(ByVal typConnection As IConnectionVars)
        Dim sSQL As String
        Try
            sSQL = ""
            sSQL = sSQL & " SELECT  " & vbNewLine
            sSQL = sSQL & "    Product.DGClassID " & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGClass", "P_DGClass_ML", "DGClassCode") & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGClass", "P_DGClass_ML", "DGClassDesc") & vbNewLine
            sSQL = sSQL & "  , Product.DGSubClassID " & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassCode") & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassDesc") & vbNewLine
            sSQL = sSQL & "  , Product.DGPackGroupID " & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupCode") & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupDesc") & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DGShippingDesc", "Product", "Product_ML", "DGShippingDesc") & vbNewLine
            sSQL = sSQL & "  , DG_UNIDInfo.UNIDText AS DGUNIDText " & vbNewLine
            sSQL = sSQL & "  , Product.DGEPGNumber " & vbNewLine
            sSQL = sSQL & "  , DGUOM.ID AS DGPackTypeUOMID " & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackTypeUOM", "P_DGPackTypeUOM_ML", "DGPackTypeUOMDesc") & vbNewLine
            sSQL = sSQL & "  , Product.ID as ProductID " & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode") & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ProductDesc") & vbNewLine
            sSQL = sSQL & "  , ProdAltUOM.Weight AS NetWeight " & vbNewLine
            sSQL = sSQL & "  , CustomerOrderProducts.QTYShipped " & vbNewLine
            sSQL = sSQL & "  , LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped AS SOHQuantity " & vbNewLine
            sSQL = sSQL & "  , CustomerOrderProducts.ProductUOMID " & vbNewLine
            sSQL = sSQL & "  , LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * ProdAltUOM.Weight AS TotalWeight " & vbNewLine
            sSQL = sSQL & "  , LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * ProdAltUOM.MinFillWeight AS ProductMinFillWeight " & vbNewLine
            sSQL = sSQL & " FROM  "
            sSQL = sSQL & "  ( SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID " & vbNewLine
            sSQL = sSQL & "       , SUM(QTYShipped) AS QTYShipped , CustomerOrderLine.ProductUOMID" & vbNewLine
            sSQL = sSQL & "    FROM CustomerOrderLine WHERE CustomerOrderID = " & _typCustomerOrder.ID & vbNewLine
            sSQL = sSQL & "    GROUP BY ProductID, CustomerOrderLine.ProductUOMID) AS CustomerOrderProducts " & vbNewLine
            sSQL = sSQL & " INNER JOIN Product ON Product.ID = CustomerOrderProducts.ProductID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param_ML AS P_DGClass_ML ON P_DGClass_ML.ParamID = P_DGClass.ID AND P_DGClass_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param AS P_DGSubClass ON P_DGSubClass.ID = Product.DGSubClassID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param_ML AS P_DGSubClass_ML ON P_DGSubClass_ML.ParamID = P_DGSubClass.ID AND P_DGSubClass_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param AS P_DGPackGroup ON P_DGPackGroup.ID = Product.DGPackGroupID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param_ML AS P_DGPackGroup_ML ON P_DGPackGroup_ML.ParamID = P_DGPackGroup.ID AND P_DGPackGroup_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param AS P_DGPackTypeUOM ON P_DGPackTypeUOM.ID = Product.DGPackTypeUOMID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param_ML AS P_DGPackTypeUOM_ML ON P_DGPackTypeUOM_ML.ParamID = P_DGPackTypeUOM.ID AND P_DGPackTypeUOM_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN DG_UNIDInfo ON DG_UNIDInfo.ID = Product.DGUNIDNumberID " & vbNewLine
            ' This join picks the product's stock-on-hand unit, so NetWeight and MinFillWeight are
            ' per stock-on-hand unit.
            sSQL = sSQL & " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = Product.SOH_UOMID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN ProdAltUOM AS DGUOM ON DGUOM.ProductID = Product.ID AND DGUOM.UOMID = Product.DGPackTypeUOMID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN ProdAltUOM AS LineUOM ON LineUOM.ID = CustomerOrderProducts.ProductUOMID " & vbNewLine
            sSQL = sSQL & " WHERE Product.DGClassID > 0 " & vbNewLine
            _dtvDGData = typConnection.dbcConnector.GetDataView(sSQL)
            ' A view without a table signals that the query failed, and the connector's error is
            ' reported.
            Select Case _dtvDGData.Table Is Nothing
                Case True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Wraps the per-product dangerous-goods query and groups it by shipping name, classes, UN
    ''' text, pack group, pack type and EPG number. Products that share these print as one row with
    ''' summed quantities and weights, and NetWeight becomes the sum of the grouped products' unit
    ''' weights.
    ''' </summary>
    Private Sub GetDGDetailsGroupBy(ByVal typConnection As IConnectionVars)
        Dim sSQL As String
        Try
            sSQL = ""
            sSQL = sSQL & " SELECT  " & vbNewLine
            sSQL = sSQL & "    DGShippingDesc " & vbNewLine
            sSQL = sSQL & "  , DGClassDesc " & vbNewLine
            sSQL = sSQL & "  , DGClassCode " & vbNewLine
            sSQL = sSQL & "  , DGSubClassDesc " & vbNewLine
            sSQL = sSQL & "  , DGSubClassCode " & vbNewLine
            sSQL = sSQL & "  , DGUNIDText " & vbNewLine
            sSQL = sSQL & "  , DGPackTYpeUOMDesc " & vbNewLine
            sSQL = sSQL & "  , DGPackGroupCode " & vbNewLine
            sSQL = sSQL & "  , DGEPGNumber " & vbNewLine
            sSQL = sSQL & "  , SUM(QTYShipped) AS QTYShipped " & vbNewLine
            sSQL = sSQL & "  , SUM(SOHQuantity) AS SOHQuantity " & vbNewLine
            sSQL = sSQL & "  , SUM(NetWeight) AS NetWeight " & vbNewLine
            sSQL = sSQL & "  , SUM(TotalWeight) AS TotalWeight " & vbNewLine
            sSQL = sSQL & " FROM ( " & vbNewLine
            sSQL = sSQL & "  SELECT " & vbNewLine
            sSQL = sSQL & "    Product.DGClassID " & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGClass", "P_DGClass_ML", "DGClassCode") & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGClass", "P_DGClass_ML", "DGClassDesc") & vbNewLine
            sSQL = sSQL & "  , Product.DGSubClassID " & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassCode") & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassDesc") & vbNewLine
            sSQL = sSQL & "  , Product.DGPackGroupID " & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupCode") & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupDesc") & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DGShippingDesc", "Product", "Product_ML", "DGShippingDesc") & vbNewLine
            sSQL = sSQL & "  , DG_UNIDInfo.UNIDText AS DGUNIDText " & vbNewLine
            sSQL = sSQL & "  , Product.DGEPGNumber " & vbNewLine
            sSQL = sSQL & "  , DGUOM.ID AS DGPackTypeUOMID " & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackTypeUOM", "P_DGPackTypeUOM_ML", "DGPackTypeUOMDesc") & vbNewLine
            sSQL = sSQL & "  , Product.ID as ProductID " & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode") & vbNewLine
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ProductDesc") & vbNewLine
            sSQL = sSQL & "  , ProdAltUOM.Weight AS NetWeight " & vbNewLine
            sSQL = sSQL & "  , CustomerOrderProducts.QTYShipped " & vbNewLine
            sSQL = sSQL & "  , LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped AS SOHQuantity " & vbNewLine
            sSQL = sSQL & "  , CustomerOrderProducts.ProductUOMID " & vbNewLine
            sSQL = sSQL & "  , LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * ProdAltUOM.Weight as TotalWeight " & vbNewLine
            sSQL = sSQL & " FROM  " & vbNewLine
            sSQL = sSQL & "  ( SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID " & vbNewLine
            sSQL = sSQL & "      , SUM(QTYShipped) AS QTYShipped , CustomerOrderLine.ProductUOMID " & vbNewLine
            sSQL = sSQL & "    FROM CustomerOrderLine WHERE CustomerOrderID = " & _typCustomerOrder.ID & vbNewLine
            sSQL = sSQL & "    GROUP BY ProductID, CustomerOrderLine.ProductUOMID) AS CustomerOrderProducts " & vbNewLine
            sSQL = sSQL & " INNER JOIN Product ON Product.ID = CustomerOrderProducts.ProductID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param_ML AS P_DGClass_ML ON P_DGClass_ML.ParamID = P_DGClass.ID AND P_DGClass_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param AS P_DGSubClass ON P_DGSubClass.ID = Product.DGSubClassID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param_ML AS P_DGSubClass_ML ON P_DGSubClass_ML.ParamID = P_DGSubClass.ID AND P_DGSubClass_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param AS P_DGPackGroup ON P_DGPackGroup.ID = Product.DGPackGroupID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param_ML AS P_DGPackGroup_ML ON P_DGPackGroup_ML.ParamID = P_DGPackGroup.ID AND P_DGPackGroup_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param AS P_DGPackTypeUOM ON P_DGPackTypeUOM.ID = Product.DGPackTypeUOMID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN Param_ML AS P_DGPackTypeUOM_ML ON P_DGPackTypeUOM_ML.ParamID = P_DGPackTypeUOM.ID AND P_DGPackTypeUOM_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & " LEFT JOIN DG_UNIDInfo ON DG_UNIDInfo.ID = Product.DGUNIDNumberID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = Product.SOH_UOMID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN ProdAltUOM AS DGUOM ON DGUOM.ProductID = Product.ID AND DGUOM.UOMID = Product.DGPackTypeUOMID " & vbNewLine
            sSQL = sSQL & " LEFT JOIN ProdAltUOM AS LineUOM ON LineUOM.ID = CustomerOrderProducts.ProductUOMID " & vbNewLine
            sSQL = sSQL & "  WHERE Product.DGClassID > 0 " & vbNewLine
            sSQL = sSQL & "  ) AS GroupByTable "
            sSQL = sSQL & " GROUP BY "
            sSQL = sSQL & "    DGShippingDesc "
            sSQL = sSQL & "  , DGClassDesc "
            sSQL = sSQL & "  , DGClassCode "
            sSQL = sSQL & "  , DGSubClassCode "
            sSQL = sSQL & "  , DGSubClassDesc "
            sSQL = sSQL & "  , DGUNIDText "
            sSQL = sSQL & "  , DGPackGroupCode "
            sSQL = sSQL & "  , DGPackTYpeUOMDesc "
            sSQL = sSQL & "  , DGEPGNumber "
            _dtvDGDataGroupByPrintOut = typConnection.dbcConnector.GetDataView(sSQL)
            Select Case _dtvDGDataGroupByPrintOut.Table Is Nothing
                Case True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Dispose(Boolean) only records that disposal happened; the data sets and views are
        ' released in the public Dispose below.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
        ' Releases the order lines and the views built by the constructor. Each is checked first
        ' because a failed query or a skipped grouped load leaves it unset.
        If Not _dtsOrderLines Is Nothing Then
            _dtsOrderLines.Dispose()
        End If
        If Not _dtvBinDetails Is Nothing Then
            _dtvBinDetails.Dispose()
        End If
        If Not _dtvDGData Is Nothing Then
            _dtvDGData.Dispose()
        End If
        If Not _dtvDGDataGroupByPrintOut Is Nothing Then
            _dtvDGDataGroupByPrintOut.Dispose()
        End If
        If Not _dtvProductBatches Is Nothing Then
            _dtvProductBatches.Dispose()
        End If
    End Sub
End Class
