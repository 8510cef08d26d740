' Turns one purchase order into a list of page strings by filling XML print templates, stored as
' parameters, with HTML-encoded order, supplier, line, batch, lab-test, note and extra-charge
' values, and then previews them, writes them to PDF or returns them for batch printing. The
' constructor gathers the order data, picks and caches the template set, and sets the order-type
' flags. PrintDocument then builds pages one at a time. On each page it places the header, the
' lines that fit (with their batches and lab tests), then notes, then extra charges, then the
' footer. Resume counters and the _bMoreToCome and _bLineContinued flags are kept in fields, so
' each page carries on exactly where the previous one stopped. The two shared
' PrintBatchPurchaseOrder procedures render many orders this way and group their pages into
' printer jobs, keeping watermarked orders in jobs of their own.
Imports System.Text
Imports System.Windows.Forms
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports AdvancedTextBox

Public Class clsPrintPurchaseOrder
    Implements IDisposable

    ''' <summary>
    ''' Usable page height in template units. GetHeader overwrites it when the DOCUMENT_HEADER
    ''' template carries a page height greater than zero. Each page's room for content is this value
    ''' minus the header height and minus the footer height.
    ''' </summary>
    Private _decPageHeight As Double = 210

    ''' <summary>
    ''' Text of the page being assembled. PrintDocument stores it into _sPages and replaces it with
    ''' a new builder each time a page is finished.
    ''' </summary>
    Private _stbCurrentPage As New StringBuilder
    ''' <summary>
    ''' Finished pages in order. The %PageNo% and %NumPages% tokens stay unresolved until every page
    ''' is known.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Zero until the first page starts, which tells PrintDocument there is no earlier page to
    ''' store yet.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index into _dtvLines of the next product line to render. It is the loop variable of
    ''' GetLines, so an early exit leaves it on the line that did not fit and the next page restarts
    ''' from that line.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Resume index into the extra-charge rows. It is used as the GetExtraChargeLines loop variable
    ''' in the same way as _iLineCounter.
    ''' </summary>
    Private _iExtraChargeLineCounter As Integer
    ''' <summary>
    ''' Resume index into the filtered batch rows of the current product line. GetLines resets it to
    ''' zero only after a product line has been rendered in full.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Resume index into the filtered lab-test rows of the current product line. It is reset
    ''' together with _iBatchLineCounter.
    ''' </summary>
    Private _iLabTestLineCounter As Integer
    ''' <summary>
    ''' Set when a section was cut off part way. On the next page this makes the repeated product
    ''' line show the continued caption instead of its quantity, makes the notes title read as
    ''' continued, and stops the extra-charge spacing row from being added.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set by any section builder that runs out of room. PrintDocument loops while it is set, later
    ''' sections are skipped on that page, and GetFooter shows the continued caption instead of
    ''' totals.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page. It is the Y start for each section, and it goes
    ''' back to zero when a page is stored.
    ''' </summary>
    Private _iCurrPageHeight As Integer

    Private _typPurchaseOrder As cls_PurchaseOrder
    ''' <summary>
    ''' Images handed to the printer with the pages, keyed by name. GetLines adds one barcode per
    ''' line, and clsPrinting.GetPrintingImages fills in the rest.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    Private _dtvLines As DataView
    Private _dtvBatches As DataView
    Private _dtvLabTests As DataView
    ''' <summary>
    ''' Extra charges for the order. Only the first table is read.
    ''' </summary>
    Private _dtsExtraCharges As DataSet

    ''' <summary>
    ''' Template sets cached across all instances, keyed first by format name and then by template
    ''' code. They are reloaded when the language changes or the stored parameters change.
    ''' </summary>
    Private Shared _dicFormats As New Dictionary(Of String, Dictionary(Of String, cls_Param))
    Private Shared _dicFormatLastUpdated As New Dictionary(Of String, Date) ' To store date/time of the last time we read the parameters.
    ''' <summary>
    ''' The template set in use. Because it is shared, the most recently constructed instance
    ''' decides which set GetReportXML reads, so each instance is printed before the next one is
    ''' constructed, as the batch loops do.
    ''' </summary>
    Private Shared _dicPrintFormats As Dictionary(Of String, cls_Param)
    ''' <summary>
    ''' Newest LastUpdated value from the most recent load. It is copied into _dicFormatLastUpdated
    ''' for the format that was loaded.
    ''' </summary>
    Private Shared _dteLastUpdated As DateTime
    ''' <summary>
    ''' Language that was current at the last load. The constructor compares it with the current
    ''' language to decide whether to reload formats and captions.
    ''' </summary>
    Private Shared _lLastLanguageID As Long

    ''' <summary>
    ''' Translated captions used in headers and footers. They are loaded only on the reload branch
    ''' of the constructor, so they follow the language of the last reload.
    ''' </summary>
    Private Shared _sTelephoneNo As String
    Private Shared _sFaxNumber As String
    Private Shared _sRePrinted As String
    Private Shared _sContinued As String
    Private Shared _sHeadOffice As String
    Private Shared _sBranch As String

    ''' <summary>
    ''' Accessor for the PURCHASE_ORDER default values, shared and created on first use by either
    ''' the constructor or a batch procedure.
    ''' </summary>
    Private Shared _typDefaultValueVar As clsDefaultValueVar

    ''' <summary>
    ''' Reads every parameter of the named format group into a new dictionary keyed by each row's
    ''' Code, caches it under the format name, and records the newest LastUpdated value so later
    ''' refresh checks have a baseline. When the set is empty nothing is cached, so the
    ''' constructor's lookup of that format name raises and goes to its error handler.
    ''' </summary>
    Private Sub LoadFormats(ByVal sFormatName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim dtsParameters As DataSet
            Dim i As Integer
            Dim typPrintFormat As cls_Param

            dtsParameters = typConnection.prmParameters.GetParamDataset(sFormatName, True, False)
            ' DatasetIsEmpty answers True, False or Error, and only the False case (the set has
            ' rows) builds a cache.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsParameters)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    ' Do nothing, empty set.
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False ' False - has records
                    ' Recording the language here lets the constructor's language test pass on
                    ' later calls until the language changes again.
                    _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                    ' A new dictionary is made on each load, so dictionaries already cached for
                    ' other format names are left untouched.
                    _dicPrintFormats = New Dictionary(Of String, cls_Param)
                    For i = 0 To dtsParameters.Tables(0).Rows.Count - 1
                        typPrintFormat = typConnection.prmParameters.PopulateParam(dtsParameters, i)
                        ' The indexer assignment means that when two rows share a Code, the later
                        ' row wins.
                        _dicPrintFormats(dtsParameters.Tables(0).Rows(i)("Code")) = typPrintFormat
                    Next
                    'Save list and last date of update into COLLECTION
                    _dicFormats(sFormatName) = _dicPrintFormats
                    ' Sorting newest first puts the latest change in row zero. For example, when
                    ' three rows were updated at different times, row zero holds the most recent
                    ' of the three.
                    Dim dtvLine As New DataView(dtsParameters.Tables(0))
                    dtvLine.Sort = "LastUpdated DESC"
                    _dteLastUpdated = CDate(dtvLine(0)("LastUpdated"))
                    _dicFormatLastUpdated.Item((sFormatName)) = _dteLastUpdated
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Product-type IDs for the Bulk, IBC and PKG codes, read in the constructor's reload branch.
    ''' GetExtraChargeLines uses them to total excise per product type, and a code that is not found
    ''' gives zero through Val.
    ''' </summary>
    Shared _lEXDBulk As Long
    Shared _lEXDIBC As Long
    Shared _lEXDPKG As Long
    ''' <summary>
    ''' Prints one order to the preview window. It loads the order only when the caller has not
    ''' supplied one, then renders it with bPreview set to True and no PDF path.
    ''' </summary>
    Public Shared Sub PrintPurchaseOrder(lPurchaseOrderID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars,
    Optional typPurchaseOrder As cls_PurchaseOrder = Nothing)
        Try

            If typPurchaseOrder Is Nothing Then
                typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(lPurchaseOrderID, typConnection, False)
            End If

            Dim typPrintSupplier As New clsPrintPurchaseOrder(typPurchaseOrder, typConnection)
            ' Passing True opens the preview. PrintDocument also marks the order as printed, so
            ' later prints show the reprint caption.
            typPrintSupplier.PrintDocument(True, typConnection, "")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints many orders after one printer dialog, moving a WinForms progress bar and label along.
    ''' Orders are rendered in key order of dicOrderIDs and their pages are buffered. The buffer is
    ''' sent as a job when it reaches MaxPagePerPrintJob, and pages left at the end are sent as a
    ''' final job. A backorder or repair order that needs a watermark is printed as a job of its
    ''' own.
    ''' </summary>
    Public Shared Sub PrintBatchPurchaseOrder(ByVal dicOrderIDs As Dictionary(Of Long, String), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim arrPages() As String
            Dim typPurchaseOrder As cls_PurchaseOrder

            Dim iPreviouslySentDocs As Integer

            Dim hstImages As New Hashtable

            Dim prcPrinter As New Drawing.Printing.PrinterSettings

            Dim tpvPrintView As New Print_Preview.PrintPreview(False)

            Dim typClientDefaultValues As clsDefaultValueVar
            ' The PRINTING default group supplies the MaxPagePerPrintJob setting read below.
            typClientDefaultValues = New clsDefaultValueVar(typConnection, "PRINTING")

            Dim slistMaxPagePerPrintJob As Integer

            Dim sWatermark As String
            Dim sRepairOrderWatermark As String
            Dim sBackOrderWatermark As String

            Dim bIsRepairOrder As Boolean
            Dim bIsBackOrder As Boolean
            Dim sOrigWatermark As String
            Dim iCurrent As Integer

            sOrigWatermark = ""
            sRepairOrderWatermark = ""
            sBackOrderWatermark = ""
            bIsRepairOrder = False
            bIsBackOrder = False
            sWatermark = ""

            If _typDefaultValueVar Is Nothing Then _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            ' Each watermark caption is looked up only when its default says Yes. An empty caption
            ' turns that watermark off for the whole batch.
            If _typDefaultValueVar.GetValue_DefaultValue("PURCH_WATERMARK_REPAIR") = clsYesNoVar.Yes(typConnection) Then
                sRepairOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "RepairOrder", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
            End If

            If _typDefaultValueVar.GetValue_DefaultValue("BACKORDER_WATERMARK") = clsYesNoVar.Yes(typConnection) Then
                sBackOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "Backorder", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
            End If

            ' Cancelling the printer dialog prints nothing and leaves the progress controls
            ' unchanged.
            If tpvPrintView.ShowPrintDialog(prcPrinter) = Windows.Forms.DialogResult.OK Then

                ' Val gives zero for an empty or non-numeric setting, and zero is replaced with
                ' ten pages per job.
                slistMaxPagePerPrintJob = Val(typClientDefaultValues.GetValue("MaxPagePerPrintJob", LANTAVIA.Enums.EnumReturnValue.Value))
                If slistMaxPagePerPrintJob = 0 Then slistMaxPagePerPrintJob = 10

                ' An upper bound of -1 gives an empty array, so Length is zero.
                ReDim arrPages(-1)
                iPreviouslySentDocs = 0

                prgProgress.Value = 0
                prgProgress.Maximum = dicOrderIDs.Count
                prgProgress.Visible = True
                lblProgress.Visible = True
                lblProgress.Text = "0 / " & dicOrderIDs.Count
                iCurrent = 0
                ' The preview's own watermark text is kept so it can be put back after each
                ' watermarked job.
                sOrigWatermark = tpvPrintView.WatermarkText
                For Each lPurchaseOrderID As Long In dicOrderIDs.Keys
                    iPreviouslySentDocs = iPreviouslySentDocs + 1
                    typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(lPurchaseOrderID, typConnection, False)
                    Dim lBackOrderID As Long = typPurchaseOrder.OrderTypeID
                    Dim typPrintSupplier As clsPrintPurchaseOrder
                    Dim arrNewPages() As String
                    Dim iLoop As Integer

                    'Repair Order & Backorder Watermarks
                    Dim lRepairOrderID As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", ePurchaseOrderType.Works, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                    bIsRepairOrder = False
                    ' An order counts as a repair order when its type ID matches the ID looked up
                    ' for the Repair purchase-order type.
                    If typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", ePurchaseOrderType.Repair, LANTAVIA.Enums.ReturnTypes.NumField1, False) Then bIsRepairOrder = True
                    bIsBackOrder = False
                    ' Val gives zero for an empty or non-numeric BackOrderNo, so only a positive
                    ' number together with a configured caption marks a backorder. The watermark
                    ' becomes the original text, a new line when the original is not empty, and
                    ' then the caption. When the original is empty, the watermark is the caption
                    ' alone.
                    If Val(typPurchaseOrder.BackOrderNo) > 0 And sBackOrderWatermark <> "" Then
                        bIsBackOrder = True
                        sWatermark = sOrigWatermark
                        If sWatermark <> "" Then sWatermark = sWatermark & vbNewLine
                        sWatermark = sWatermark & sBackOrderWatermark
                    End If
                    ' This test runs after the backorder test and rebuilds sWatermark from the
                    ' original text, so a repair order that is also a backorder shows only the
                    ' repair caption. bIsBackOrder is reused here to mean that the order needs a
                    ' job of its own.
                    If bIsRepairOrder And sRepairOrderWatermark <> "" Then
                        bIsBackOrder = True
                        sWatermark = sOrigWatermark
                        If sWatermark <> "" Then sWatermark = sWatermark & vbNewLine
                        sWatermark = sWatermark & sRepairOrderWatermark
                    End If


                    ' Pages already buffered from earlier orders are sent first with the original
                    ' watermark, so the watermark of this order does not land on them.
                    If arrPages.Length > 0 And bIsBackOrder Then 'Lodge pages or print out those earlier pages
                        tpvPrintView.WatermarkText = sOrigWatermark
                        tpvPrintView.PrintToPrinter(arrPages, Nothing, prcPrinter, hstImages)
                        ReDim arrPages(-1)
                    End If

                    typPrintSupplier = New clsPrintPurchaseOrder(typPurchaseOrder, typConnection)
                    ' Passing False with no PDF path means PrintDocument only builds the pages and
                    ' marks the order as printed. Preview and PDF output are skipped.
                    arrNewPages = typPrintSupplier.PrintDocument(False, typConnection, "")

                    ' The image table of the latest order is what the next PrintToPrinter call
                    ' receives.
                    hstImages = typPrintSupplier.Images
                    iLoop = arrPages.Length
                    ' The buffer grows by the number of new pages and they are copied after the
                    ' old ones. For example, with 3 buffered and 2 new, the bound becomes 4 and
                    ' the new pages land at indexes 3 and 4.
                    ReDim Preserve arrPages(arrPages.Length - 1 + arrNewPages.Length)
                    For iPageCntr As Integer = 0 To arrNewPages.Length - 1
                        arrPages(iLoop + iPageCntr) = arrNewPages(iPageCntr)
                    Next

                    ' A watermarked order is printed alone with its own watermark, after which the
                    ' buffer is emptied and the original watermark put back.
                    If bIsBackOrder Then
                        tpvPrintView.WatermarkText = sWatermark
                        tpvPrintView.PrintToPrinter(arrPages, Nothing, prcPrinter, hstImages)
                        ReDim arrPages(-1)
                        tpvPrintView.WatermarkText = sOrigWatermark
                    End If


                    ' The whole order is appended before this test, so a job can go over the
                    ' limit. With a limit of 10, a buffer of 8 plus a 4-page order is sent as one
                    ' job of 12.
                    If arrPages.Length >= slistMaxPagePerPrintJob Then
                        tpvPrintView.PrintToPrinter(arrPages, Nothing, prcPrinter, hstImages)
                        ReDim arrPages(-1)
                    End If
                    prgProgress.Increment(1)
                    iCurrent = iCurrent + 1
                    lblProgress.Text = iCurrent & " / " & dicOrderIDs.Count
                    ' DoEvents lets the form repaint the progress bar and label during the loop.
                    Application.DoEvents()
                Next
                prgProgress.Value = prgProgress.Maximum
                'print out those earlier pages
                If arrPages.Length > 0 Then
                    ' The last job passes the application object, while the jobs sent inside the
                    ' loop pass Nothing.
                    tpvPrintView.PrintToPrinter(arrPages, typConnection.chlHandler.ApplicationObject, prcPrinter, hstImages)
                End If

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Same batch procedure for the DX progress bar and DX label control types. The watermark
    ''' rules, the job grouping and the final job match the ProgressBar overload step for step.
    ''' </summary>
    Public Shared Sub PrintBatchPurchaseOrder(ByVal dicOrderIDs As Dictionary(Of Long, String), ByVal prgProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar, ByVal lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim arrPages() As String
            Dim typPurchaseOrder As cls_PurchaseOrder

            Dim iPreviouslySentDocs As Integer

            Dim hstImages As New Hashtable

            Dim prcPrinter As New Drawing.Printing.PrinterSettings

            Dim tpvPrintView As New Print_Preview.PrintPreview(False)

            Dim typClientDefaultValues As clsDefaultValueVar
            typClientDefaultValues = New clsDefaultValueVar(typConnection, "PRINTING")

            Dim slistMaxPagePerPrintJob As Integer
            Dim sWatermark As String
            Dim sRepairOrderWatermark As String
            Dim sBackOrderWatermark As String

            Dim bIsRepairOrder As Boolean
            Dim bIsBackOrder As Boolean
            Dim sOrigWatermark As String
            Dim iCurrent As Integer

            sOrigWatermark = ""
            sRepairOrderWatermark = ""
            sBackOrderWatermark = ""
            bIsRepairOrder = False
            bIsBackOrder = False
            sWatermark = ""
            If _typDefaultValueVar Is Nothing Then _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            If _typDefaultValueVar.GetValue_DefaultValue("PURCH_WATERMARK_REPAIR") = clsYesNoVar.Yes(typConnection) Then
                sRepairOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "RepairOrder", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
            End If

            If _typDefaultValueVar.GetValue_DefaultValue("BACKORDER_WATERMARK") = clsYesNoVar.Yes(typConnection) Then
                sBackOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "Backorder", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
            End If

            If tpvPrintView.ShowPrintDialog(prcPrinter) = Windows.Forms.DialogResult.OK Then

                slistMaxPagePerPrintJob = Val(typClientDefaultValues.GetValue("MaxPagePerPrintJob", LANTAVIA.Enums.EnumReturnValue.Value))
                If slistMaxPagePerPrintJob = 0 Then slistMaxPagePerPrintJob = 10

                ReDim arrPages(-1)
                iPreviouslySentDocs = 0

                prgProgress.Value = 0
                prgProgress.Maximum = dicOrderIDs.Count
                prgProgress.Visible = True
                lblProgress.Visible = True
                lblProgress.Text = "0 / " & dicOrderIDs.Count
                iCurrent = 0
                ' As in the other overload, the preview's starting watermark is the baseline that
                ' each watermarked job extends and then puts back.
                sOrigWatermark = tpvPrintView.WatermarkText
                For Each lPurchaseOrderID As Long In dicOrderIDs.Keys
                    iPreviouslySentDocs = iPreviouslySentDocs + 1
                    typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(lPurchaseOrderID, typConnection, False)
                    Dim lBackOrderID As Long = typPurchaseOrder.OrderTypeID
                    Dim typPrintSupplier As clsPrintPurchaseOrder
                    Dim arrNewPages() As String
                    Dim iLoop As Integer

                    'Repair Order & Backorder Watermarks
                    Dim lRepairOrderID As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", ePurchaseOrderType.Works, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                    bIsRepairOrder = False
                    If typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", ePurchaseOrderType.Repair, LANTAVIA.Enums.ReturnTypes.NumField1, False) Then bIsRepairOrder = True
                    bIsBackOrder = False
                    If Val(typPurchaseOrder.BackOrderNo) > 0 And sBackOrderWatermark <> "" Then
                        bIsBackOrder = True
                        sWatermark = sOrigWatermark
                        If sWatermark <> "" Then sWatermark = sWatermark & vbNewLine
                        sWatermark = sWatermark & sBackOrderWatermark
                    End If
                    If bIsRepairOrder And sRepairOrderWatermark <> "" Then
                        bIsBackOrder = True
                        sWatermark = sOrigWatermark
                        If sWatermark <> "" Then sWatermark = sWatermark & vbNewLine
                        sWatermark = sWatermark & sRepairOrderWatermark
                    End If

                    ' Buffered pages are sent with the plain watermark before any order that will
                    ' be printed under a watermark of its own.
                    If arrPages.Length > 0 And bIsBackOrder Then 'Lodge pages or print out those earlier pages
                        tpvPrintView.WatermarkText = sOrigWatermark
                        tpvPrintView.PrintToPrinter(arrPages, Nothing, prcPrinter, hstImages)
                        ReDim arrPages(-1)
                    End If

                    typPrintSupplier = New clsPrintPurchaseOrder(typPurchaseOrder, typConnection)
                    arrNewPages = typPrintSupplier.PrintDocument(False, typConnection, "")

                    hstImages = typPrintSupplier.Images
                    iLoop = arrPages.Length
                    ReDim Preserve arrPages(arrPages.Length - 1 + arrNewPages.Length)
                    For iPageCntr As Integer = 0 To arrNewPages.Length - 1
                        arrPages(iLoop + iPageCntr) = arrNewPages(iPageCntr)
                    Next

                    If bIsBackOrder Then

                        tpvPrintView.WatermarkText = sWatermark
                        tpvPrintView.PrintToPrinter(arrPages, Nothing, prcPrinter, hstImages)
                        ReDim arrPages(-1)
                        tpvPrintView.WatermarkText = sOrigWatermark
                    End If

                    If arrPages.Length >= slistMaxPagePerPrintJob Then
                        tpvPrintView.PrintToPrinter(arrPages, Nothing, prcPrinter, hstImages)
                        ReDim arrPages(-1)
                    End If
                    prgProgress.Increment(1)
                    iCurrent = iCurrent + 1
                    lblProgress.Text = iCurrent & " / " & dicOrderIDs.Count
                    Application.DoEvents()
                Next
                prgProgress.Value = prgProgress.Maximum
                'print out those earlier pages
                If arrPages.Length > 0 Then
                    ' The remaining buffered pages go out as one last job that carries the
                    ' application object.
                    tpvPrintView.PrintToPrinter(arrPages, typConnection.chlHandler.ApplicationObject, prcPrinter, hstImages)
                End If

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Prepares one order for rendering. It fills the auto-print instructions, reads company info,
    ''' decides the template set and order-type flags, loads the watermark, currency and
    ''' authorisation settings, refreshes the shared template cache when needed, and loads the
    ''' lines, batches, extra charges and lab tests that the section builders read.
    ''' </summary>
    Public Sub New(ByVal typPurchaseOrder As cls_PurchaseOrder, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim sFormatName As String = ""

            _bIsWorksOrder = False
            _typPurchaseOrder = typPurchaseOrder
            ' This fills the order's auto-print instruction fields. GetHeader and GetFooter use
            ' them for %Instructions2%, and for %Instructions% when the typed instructions are
            ' blank.
            clsPurchaseOrder.GetPurchaseOrder_AutoPrintInstructions(_typPurchaseOrder, typConnection)
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            Dim typPurchaseOrderInstruction As cls_Param = clsParamVar.GetClass(typConnection, "PURCHASE_ORDER_TYPE", LANTAVIA.Enums.ReturnTypes.ID, _typPurchaseOrder.OrderTypeID, False)
            ' TextField3 of the order-type parameter names the template group. When it is empty,
            ' lab-test orders fall back to their own group and all other orders to the general
            ' purchase-order group.
            sFormatName = typPurchaseOrderInstruction.TextField3
            If sFormatName = "" Then
                If _typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", ePurchaseOrderType.LabTest, LANTAVIA.Enums.ReturnTypes.NumField1, False) Then   'Lab Test PO
                    sFormatName = "PURCH_ORD_LAB_TEST_PRINT_FORMAT"
                Else
                    sFormatName = "PURCHASE_ORDER_PRINT_FORMAT"
                End If
            End If
            ' NumField1 of the order-type parameter classifies the order. Special and
            ' IndirectSpecial both set the special flag, and any other value leaves every type
            ' flag False.
            If typPurchaseOrderInstruction.NumField1 = ePurchaseOrderType.SundryOrder Then
                _bIsSundryOrder = True
            ElseIf typPurchaseOrderInstruction.NumField1 = ePurchaseOrderType.Works Then
                _bIsWorksOrder = True
            ElseIf typPurchaseOrderInstruction.NumField1 = ePurchaseOrderType.Repair Then
                _bIsRepairOrder = True
            ElseIf typPurchaseOrderInstruction.NumField1 = ePurchaseOrderType.Special Then
                _bIsSpecialOrder = True
            ElseIf typPurchaseOrderInstruction.NumField1 = ePurchaseOrderType.IndirectSpecial Then
                _bIsSpecialOrder = True
            End If

            ' Countries are printed on all addresses when either the supplier or the receiver is
            ' in a different country from the company's operation address. A foreign receiver
            ' alone is enough to add the country to the company and supplier addresses too.
            If _typCompanyInfo.OperationAddress.CountryID <> _typPurchaseOrder.SupplierAddress.CountryID _
             Or _typCompanyInfo.OperationAddress.CountryID <> _typPurchaseOrder.ReceiverAddress.CountryID Then
                _bIncludeCountry = True
            Else
                _bIncludeCountry = False
            End If

            If _typDefaultValueVar Is Nothing Then _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            ' Repair, special and backorder captions are read per instance here. PrintDocument
            ' uses them only for preview and PDF output.
            If _typDefaultValueVar.GetValue_DefaultValue("PURCH_WATERMARK_REPAIR") = clsYesNoVar.Yes(typConnection) Then
                _sRepairOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "RepairOrder", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
            End If

            If _typDefaultValueVar.GetValue_DefaultValue("PURCH_WATERMARK_SPECIAL") = clsYesNoVar.Yes(typConnection) Then
                _sSpecialOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "SpecialOrder", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
            End If

            If _typDefaultValueVar.GetValue_DefaultValue("BACKORDER_WATERMARK") = clsYesNoVar.Yes(typConnection) Then
                _sBackOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "Backorder", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
            End If

            ' When the order uses the default purchase currency and the multilingual address
            ' module is absent, the currency token is blanked. Otherwise it shows the currency
            ' parameter's code in parentheses, for example "(" followed by the code and ")".
            _lDefaultCurrencyID = Val(_typDefaultValueVar.GetValue("PURCH_DEFAULT_CURRENCY", LANTAVIA.Enums.EnumReturnValue.Value))
            If _lDefaultCurrencyID = _typPurchaseOrder.CurrencyID And clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.eMultiLingual_Address, typConnection, False) = False Then
                _sCurrencyCode = ""
            Else
                _sCurrencyCode = "(" & typConnection.prmParameters.GetParamID("CURRENCY_TYPE", LANTAVIA.Enums.SearchParam_Types.Name, CStr(_typPurchaseOrder.CurrencyID), LANTAVIA.Enums.SearchParam_SortByTypes.Code) & ")"
            End If

            ' Authorisation counts as required when the PURCH_REQUIRE_AUTH value equals the ID of
            ' Yes. Only then does GetHeader look up the authoriser's name.
            If CLng(Val(_typDefaultValueVar.GetValue("PURCH_REQUIRE_AUTH", LANTAVIA.Enums.EnumReturnValue.Value))) = clsYesNoVar.GetValue(typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID) Then
                _bRequiresAuthorisation = True
            End If

            ' A format not yet cached, or a change of language, reloads the templates, the
            ' translated captions and the excise product-type IDs, all of which are shared.
            If Not _dicFormats.ContainsKey(sFormatName) Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats(sFormatName, typConnection)
                _sTelephoneNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "Telephone", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
                _sFaxNumber = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "Fax", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
                _sRePrinted = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "Reprint", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
                _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "(Cont.)", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
                _sHeadOffice = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "Head Office", LANTAVIA.Enums.SearchParam_SortByTypes.Description)
                _sBranch = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code, "Branch", LANTAVIA.Enums.SearchParam_SortByTypes.Description)

                _lEXDBulk = Val(clsParamVar.GetValue(typConnection, "PRODUCT_TYPE", LANTAVIA.Enums.ReturnTypes.Code, "Bulk", LANTAVIA.Enums.ReturnTypes.ID, False, False))
                _lEXDIBC = Val(clsParamVar.GetValue(typConnection, "PRODUCT_TYPE", LANTAVIA.Enums.ReturnTypes.Code, "IBC", LANTAVIA.Enums.ReturnTypes.ID, False, False))
                _lEXDPKG = Val(clsParamVar.GetValue(typConnection, "PRODUCT_TYPE", LANTAVIA.Enums.ReturnTypes.Code, "PKG", LANTAVIA.Enums.ReturnTypes.ID, False, False))
            ElseIf clsCommonFunctions.IsUpdatedSince(_dicFormatLastUpdated(sFormatName), sFormatName, typConnection) Then
                LoadFormats(sFormatName, typConnection)
            End If

            ' This selects the shared template set that every GetReportXML call on this instance
            ' reads until another instance is constructed.
            _dicPrintFormats = _dicFormats(sFormatName)

            ' Sundry orders fetch their lines with the sundry flag. GetLines later treats them as
            ' needing a separate manufacturing-job row.
            _dtvLines = clsPurchaseOrderLine.GetPurchaseOrderLines(typPurchaseOrder.ID, _bIsSundryOrder, typConnection, "grdPurchaseOrderProduct")
            _dtvBatches = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typPurchaseOrder.ID, typConnection, "grdPurchaseOrderBatches")

            _dtsExtraCharges = clsPurchaseOrderExtraCharges.GetPurchaseOrderExtraCharges(typPurchaseOrder.ID, typConnection)
            _dtvLabTests = clsPurchaseOrderLabTest.GetPurchaseOrderLabTestLines(typPurchaseOrder.ID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' One-based position in OrderNotes of the first character not yet printed. PrintDocument
    ''' resets it and GetNotes moves it forward.
    ''' </summary>
    Private _iNoteCharStart As Integer
    Private _bIncludeCountry As Boolean
    Private _bRequiresAuthorisation As Boolean
    ''' <summary>
    ''' The preview control's starting watermark, kept so it can be restored after preview or PDF
    ''' output.
    ''' </summary>
    Private _sOrigWatermark As String = ""
    Private _sRepairOrderWatermark As String = ""
    Private _sSpecialOrderWatermark As String = ""
    Private _sBackOrderWatermark As String = ""

    ''' <summary>
    ''' Last supplier product looked up. GetLines queries again only when the ProductID changes, so
    ''' consecutive lines for the same product reuse it.
    ''' </summary>
    Private _typSupplierProduct As New cls_WMS_SupplierProduct

    ''' <summary>
    ''' Builds all pages and returns them. It previews them when bPreview is True, writes a PDF when
    ''' sPDFPath is not empty, and in every path marks the order as printed. On an exception the
    ''' error is reported and whatever pages were built so far are returned.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sPDFPath As String = "") As String()
        Try
            Dim iLineHeight As Integer
            Dim iNewLineHeight As Integer
            Dim iFooterHeight As Integer
            Dim sSectionHeader As String = ""

            _iNoteCharStart = 1
            ' Resets the note position and the page list, so each call starts the notes from the
            ' beginning and returns only its own pages.
            ReDim _sPages(-1)

            ' The header is built once and reused on every page. It also runs before any space
            ' sums because it may change _decPageHeight, and it sets the entered-by and
            ' authorised-by names that the footer reads.
            sSectionHeader = GetHeader(iLineHeight, typConnection)

            ' This first footer call only measures the footer height. Its text is discarded
            ' because the totals depend on whether more pages follow.
            GetFooter(iFooterHeight, typConnection)

            _bMoreToCome = True
            ' Each pass builds one page. _bMoreToCome is cleared at the start of the pass and set
            ' again by any section that runs out of room.
            Do Until _bMoreToCome = False
                _bMoreToCome = False
                ' From the second pass on, the finished page is stored and the height counter
                ' starts again at zero.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1

                _stbCurrentPage.Append(sSectionHeader)
                _iCurrPageHeight += iLineHeight

                iNewLineHeight = 0
                ' Room for lines is the page height minus the height used so far minus the footer.
                ' With the default 210, a 60-unit header and a 40-unit footer, GetLines receives
                ' 110. Once every line has been placed, GetLines returns nothing because its
                ' counter is already at the end.
                _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iNewLineHeight, typConnection))
                _iCurrPageHeight += iNewLineHeight
                iNewLineHeight = 0
                ' Notes are attempted only after all lines are done, and extra charges only after
                ' the notes are done, which keeps the sections in order across page breaks.
                If _bMoreToCome = False Then
                    _stbCurrentPage.Append(GetNotes(_decPageHeight - _iCurrPageHeight - iFooterHeight, iNewLineHeight, typConnection))
                    _iCurrPageHeight += iNewLineHeight
                    iNewLineHeight = 0
                End If
                If _bMoreToCome = False Then
                    _stbCurrentPage.Append(GetExtraChargeLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iNewLineHeight, typConnection))
                    _iCurrPageHeight += iNewLineHeight
                    iNewLineHeight = 0
                End If
                ' The per-page footer is built after the sections have run, so it knows whether
                ' this is the last page and whether to show totals.
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))
            Loop

            ' The loop ends without storing its final page, so that page is added here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            ' Page tokens are filled only once the count is known. With 3 pages, the second page
            ' gets 2 for %PageNo% and 3 for %NumPages%.
            For iCntr As Integer = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iCntr))
                _stbCurrentPage.Replace("%PageNo%", iCntr + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iCntr) = _stbCurrentPage.ToString
            Next
            'Get the images from the images folder
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)
            Dim tpvPrintView As New Print_Preview.PrintPreview(False)
            ' Super users get the preview in editing mode.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then tpvPrintView.EditingMode = True
            _sOrigWatermark = tpvPrintView.WatermarkText
            ' Watermarks are added only for preview or PDF output. A caller that prints pages
            ' itself sets its own watermark. A backorder shows only the backorder caption, while
            ' repair and special captions can both be stacked, each on a new line.
            If bPreview = True Or sPDFPath <> "" Then
                tpvPrintView.WatermarkText = _sOrigWatermark
                'Watermark for Repair Order and Special Order Watermarks
                If Val(_typPurchaseOrder.BackOrderNo) > 0 And _sBackOrderWatermark <> "" Then
                    If tpvPrintView.WatermarkText <> "" Then tpvPrintView.WatermarkText = tpvPrintView.WatermarkText & vbNewLine
                    tpvPrintView.WatermarkText = tpvPrintView.WatermarkText & _sBackOrderWatermark
                Else
                    If _bIsRepairOrder Then
                        If tpvPrintView.WatermarkText <> "" Then tpvPrintView.WatermarkText = tpvPrintView.WatermarkText & vbNewLine
                        tpvPrintView.WatermarkText = tpvPrintView.WatermarkText & _sRepairOrderWatermark

                    End If
                    If _bIsSpecialOrder Then
                        If tpvPrintView.WatermarkText <> "" Then tpvPrintView.WatermarkText = tpvPrintView.WatermarkText & vbNewLine
                        tpvPrintView.WatermarkText = tpvPrintView.WatermarkText & _sSpecialOrderWatermark
                    End If
                End If
            End If

            If bPreview Then
                ' Printing options for the preview are read for this order.
                Dim typPrintOption As Print_Preview.PrintingOptions = clsPrintingOption.GetPurchaseOrderPrintingOption(_typPurchaseOrder.ID, typConnection, _typPurchaseOrder)

                tpvPrintView.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, typPrintOption)
                tpvPrintView.WatermarkText = _sOrigWatermark
            ElseIf sPDFPath <> "" Then
                ' When messages are suppressed, the shared SuppressErrors flag is set before
                ' writing the PDF. Any error left in the shared ErrorException is then reported
                ' and cleared, so it is not reported again for the next order.
                If typConnection.chlHandler.SuppressMessages Then Print_Preview.PrintPreview.SuppressErrors = True

                tpvPrintView.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, vbCritical)
                    Print_Preview.PrintPreview.ErrorException = Nothing
                End If
                tpvPrintView.WatermarkText = _sOrigWatermark
            End If
            ' The printed flag is set whether the pages were previewed, written to PDF or only
            ' returned. Later renders of the order therefore show the reprint caption.
            clsPurchaseOrder.UpdatePrintedFlag(_typPurchaseOrder.ID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return _sPages
    End Function

    ''' <summary>
    ''' Fills the DOCUMENT_HEADER template with company, supplier, destination and order details and
    ''' returns it. The template height comes back through iSectionHeight. Text values are
    ''' HTML-encoded so characters such as &amp; and &lt; cannot break the XML.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sHeader As String = ""
        Try
            Dim stbHeader As New StringBuilder
            Dim col_sComapnyAddress As String = ""
            Dim col_sSupplierDetails As String = ""
            Dim col_sDestinationDetails As String = ""
            Dim typCreditor As cls_Creditor
            Dim sSupplierCode As String = ""

            Dim clsUser As New clsUser
            ' Receives the DOCUMENT_HEADER page height through the ByRef parameter of
            ' GetReportXML. Zero leaves the default page height in place.
            Dim dc As Decimal = Nothing
            Dim sOrderNoDescription As String

            Dim sTermsDesc As String = ""

            Dim typDefaultEmail As New cls_Email
            Dim typCompPostalAddress, typSupplierAddress, typReceiverAddress As cls_Address

            Dim typCompStreetAddress As cls_Address
            Dim typSupplierAlternativeAddress As cls_Address
            Dim typDestinationAddress As cls_Address

            ' With the multilingual address module, addresses use the state description; without
            ' it, they use the state code. In both branches the company address comes from
            ' PostalAddress.
            If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.eMultiLingual_Address, typConnection, False) Then
                typCompPostalAddress = _typCompanyInfo.PostalAddress
                ' The company address ends with a line break before the optional country. Supplier
                ' and destination details add a line break only when the country follows.
                col_sComapnyAddress = typCompPostalAddress.Address & vbCrLf _
                & typCompPostalAddress.Suburb & " " & typCompPostalAddress._StateDescription & " " & typCompPostalAddress.Postcode & vbCrLf
                If _bIncludeCountry Then col_sComapnyAddress = col_sComapnyAddress & typCompPostalAddress._CountryDescription
                typCompPostalAddress = Nothing

                col_sSupplierDetails = _typPurchaseOrder.SupplierName & vbCrLf
                typSupplierAddress = _typPurchaseOrder.SupplierAddress
                col_sSupplierDetails = col_sSupplierDetails & typSupplierAddress.Address & vbCrLf _
                & typSupplierAddress.Suburb & " " & typSupplierAddress._StateDescription & " " & typSupplierAddress.Postcode
                If _bIncludeCountry Then col_sSupplierDetails = col_sSupplierDetails & vbCrLf & typSupplierAddress._CountryDescription
                typSupplierAddress = Nothing

                col_sDestinationDetails = _typPurchaseOrder.ReceiverName & vbCrLf
                typReceiverAddress = _typPurchaseOrder.ReceiverAddress
                col_sDestinationDetails = col_sDestinationDetails & typReceiverAddress.Address & vbCrLf _
                & typReceiverAddress.Suburb & " " & typReceiverAddress._StateDescription & " " & typReceiverAddress.Postcode
                If _bIncludeCountry Then col_sDestinationDetails = col_sDestinationDetails & vbCrLf & typReceiverAddress._CountryDescription
                typReceiverAddress = Nothing

            Else
                typCompStreetAddress = _typCompanyInfo.PostalAddress
                col_sComapnyAddress = typCompStreetAddress.Address & vbCrLf _
                & typCompStreetAddress.Suburb & " " & typCompStreetAddress._StateCode & " " & typCompStreetAddress.Postcode & vbCrLf
                If _bIncludeCountry Then col_sComapnyAddress = col_sComapnyAddress & typCompStreetAddress._CountryDescription
                typCompStreetAddress = Nothing

                col_sSupplierDetails = _typPurchaseOrder.SupplierName & vbCrLf
                typSupplierAlternativeAddress = _typPurchaseOrder.SupplierAddress
                col_sSupplierDetails = col_sSupplierDetails & typSupplierAlternativeAddress.Address & vbCrLf _
                & typSupplierAlternativeAddress.Suburb & " " & typSupplierAlternativeAddress._StateCode & " " & typSupplierAlternativeAddress.Postcode
                If _bIncludeCountry = True Then col_sSupplierDetails = col_sSupplierDetails & vbCrLf & typSupplierAlternativeAddress._CountryDescription
                typSupplierAlternativeAddress = Nothing

                col_sDestinationDetails = _typPurchaseOrder.ReceiverName & vbCrLf
                typDestinationAddress = _typPurchaseOrder.ReceiverAddress
                col_sDestinationDetails = col_sDestinationDetails & typDestinationAddress.Address & vbCrLf _
                & typDestinationAddress.Suburb & " " & typDestinationAddress._StateCode & " " & typDestinationAddress.Postcode
                If _bIncludeCountry = True Then col_sDestinationDetails = col_sDestinationDetails & vbCrLf & typDestinationAddress._CountryDescription
                typDestinationAddress = Nothing
            End If
            stbHeader.Append(GetReportXML("DOCUMENT_HEADER", iSectionHeight, typConnection, dc))
            If dc > 0 Then _decPageHeight = dc
            ' Any non-zero printed flag shows the translated reprint caption; otherwise the token
            ' is blanked.
            If _typPurchaseOrder.PrintedFlag <> 0 Then
                stbHeader.Replace("%RePrint%", Web.HttpUtility.HtmlEncode(_sRePrinted))
            Else
                stbHeader.Replace("%RePrint%", "")
            End If

            With _typCompanyInfo
                stbHeader.Replace("%CompanyName%", Web.HttpUtility.HtmlEncode(.Name))
                stbHeader.Replace("%CompanyAddress%", Web.HttpUtility.HtmlEncode(col_sComapnyAddress))
                stbHeader.Replace("%TelephoneNo%", Web.HttpUtility.HtmlEncode(.TelephoneNo))
                stbHeader.Replace("%FaxNumber%", Web.HttpUtility.HtmlEncode(.FaxNo))
                stbHeader.Replace("%ABNNumber%", Web.HttpUtility.HtmlEncode(.ABN))
                stbHeader.Replace("%WEBAddress%", Web.HttpUtility.HtmlEncode(.WebAddress))
                stbHeader.Replace("%OurEmail%", Web.HttpUtility.HtmlEncode(.EmailAddress))
                stbHeader.Replace("%OurContact%", Web.HttpUtility.HtmlEncode(.OperationContact))
                If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.eMultiLingual_Address, typConnection, False) Then
                    ' The branch caption is the head-office text when the company branch equals
                    ' TextField1 of the HO_BRANCH preference, and the branch text otherwise.
                    ' Without the multilingual module, these tokens are left unreplaced.
                    Dim typSys As cls_Param = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", LANTAVIA.Enums.SearchParam_SortByTypes.Code, "HO_BRANCH")
                    If .CompBranch = typSys.TextField1 Then
                        stbHeader.Replace("%BranchDesc%", Web.HttpUtility.HtmlEncode(_sHeadOffice))
                    Else
                        stbHeader.Replace("%BranchDesc%", Web.HttpUtility.HtmlEncode(_sBranch))
                    End If
                    stbHeader.Replace("%CompBranch%", Web.HttpUtility.HtmlEncode(.CompBranch))
                End If

            End With

            With _typPurchaseOrder
                ' The entered-by name is returned into the _sEnteredByDesc field, which GetFooter
                ' also prints. The header must therefore be built before any footer.
                clsUser.GetDetails(.EnteredByID, "", _sEnteredByDesc, "", "", AdvancedTextBox.eSearchField.Name, typConnection.chlHandler)
                Dim _typUser As New cls_User

                _typUser = clsUser.GetUser(.EnteredByID, typConnection)
                _sEnteredByEmail = _typUser.Email

                typCreditor = clsCreditor.GetCreditor(_typPurchaseOrder.SupplierID, typConnection, True)
                sSupplierCode = typCreditor.Code
                Dim typSupplierTerms As cls_Param = clsParamVar.GetClass(typConnection, "TRADING_TERMS", LANTAVIA.Enums.ReturnTypes.ID, typCreditor.TermsID, False)
                ' The supplier's trading-terms description fills %Terms%.
                sTermsDesc = typSupplierTerms.Description

                ' The supplier's first default email address, or an empty email object when there
                ' is none.
                typDefaultEmail = GetDefaultEmail(LANTAVIA.Enums.ReferenceType.eCreditor, typCreditor.ID, typConnection)

                sOrderNoDescription = ""
                ' A one-letter prefix marks works, repair and special orders, followed by the
                ' order number, a dash and the backorder number. A works order 1234 with backorder
                ' 0 prints as W1234-0.
                If _bIsWorksOrder Then
                    sOrderNoDescription = "W"
                ElseIf _bIsRepairOrder Then
                    sOrderNoDescription = "R"
                ElseIf _bIsSpecialOrder Then
                    sOrderNoDescription = "S"
                End If
                sOrderNoDescription = sOrderNoDescription & .OrderNo & "-" & .BackOrderNo
                stbHeader.Replace("%OrderNo%", sOrderNoDescription)

                stbHeader.Replace("%OrderDate%", typConnection.mlpProcessor.FormatDate(.OrderDate, "DATE_Short"))
                stbHeader.Replace("%CustDetails%", Web.HttpUtility.HtmlEncode(col_sSupplierDetails))
                stbHeader.Replace("%ABN%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
                stbHeader.Replace("%Attention%", Web.HttpUtility.HtmlEncode(.SupplierContact))
                stbHeader.Replace("%SupplierEmail%", Web.HttpUtility.HtmlEncode(typDefaultEmail.EmailAddress))
                stbHeader.Replace("%SupplierNo%", Web.HttpUtility.HtmlEncode(sSupplierCode))
                stbHeader.Replace("%SupplierTelephone%", Web.HttpUtility.HtmlEncode(.SupplierTelephone))
                stbHeader.Replace("%SupplierFax%", Web.HttpUtility.HtmlEncode(.SupplierFax))
                stbHeader.Replace("%Terms%", Web.HttpUtility.HtmlEncode(sTermsDesc))
                stbHeader.Replace("%DestinationDetails%", Web.HttpUtility.HtmlEncode(col_sDestinationDetails))
                stbHeader.Replace("%ReceiverContact%", Web.HttpUtility.HtmlEncode(.ReceiverContact))
                stbHeader.Replace("%OrderWantedBy%", typConnection.mlpProcessor.FormatDate(.DateWanted, "DATE_Short"))
                stbHeader.Replace("%Reference%", Web.HttpUtility.HtmlEncode(.Reference))
                stbHeader.Replace("%DeliveryDocketNo%", Web.HttpUtility.HtmlEncode(.DeliveryDocketNo))
                stbHeader.Replace("%EnteredByName%", Web.HttpUtility.HtmlEncode(_sEnteredByDesc))
                ' A user without an email address falls back to the company email address.
                If _sEnteredByEmail = "" Then _sEnteredByEmail = _typCompanyInfo.EmailAddress
                stbHeader.Replace("%UserEmail%", Web.HttpUtility.HtmlEncode(_sEnteredByEmail))

                ' The authoriser is looked up only when authorisation is required. Otherwise the
                ' name is blank, and the token is still replaced so it does not appear on the
                ' page.
                _sAuthorisedByDesc = ""
                If _bRequiresAuthorisation Then
                    clsUser.GetDetails(.AuthorisedByID, "", _sAuthorisedByDesc, "", "", AdvancedTextBox.eSearchField.Name, typConnection.chlHandler)
                    stbHeader.Replace("%AuthorisedByName%", Web.HttpUtility.HtmlEncode(_sAuthorisedByDesc))
                End If
                stbHeader.Replace("%AuthorisedByName%", Web.HttpUtility.HtmlEncode(_sAuthorisedByDesc))
                ' Instructions that are blank after trimming are replaced by the first auto-print
                ' instruction.
                If _typPurchaseOrder.Instructions.Trim <> "" Then
                    stbHeader.Replace("%Instructions%", Web.HttpUtility.HtmlEncode(_typPurchaseOrder.Instructions))
                Else
                    stbHeader.Replace("%Instructions%", Web.HttpUtility.HtmlEncode(_typPurchaseOrder._AutoPrintInstruction1))
                End If

                stbHeader.Replace("%Instructions2%", Web.HttpUtility.HtmlEncode(_typPurchaseOrder._AutoPrintInstruction2))

                stbHeader.Replace("%Currency%", Web.HttpUtility.HtmlEncode(_sCurrencyCode))
                sHeader = stbHeader.ToString
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sHeader
    End Function

    ''' <summary>
    ''' Returns the first default email row for the reference. It returns a new, empty email object
    ''' when the set is empty, reports an error, or raises.
    ''' </summary>
    Private Function GetDefaultEmail(ByVal eReferenceType As LANTAVIA.Enums.ReferenceType, ByVal lReferenceID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_Email

        Dim lstEmailAddress As New List(Of cls_Email)
        Dim typEmailAddress As New cls_Email
        Try
            Dim dtsDefaultEmail As DataSet = clsEmail.GetEmail_Default_Dataset(eReferenceType, lReferenceID, typConnection)
            Dim _DBInterface As LANTAVIA.Interfaces.IDatabaseInterface
            Dim dtvDefaultEmail As DataView
            _DBInterface = typConnection.chlHandler.DatabaseObject
            Select Case _DBInterface.DatasetIsEmpty(dtsDefaultEmail)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _DBInterface.GetErrorException, vbCritical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    dtvDefaultEmail = New DataView(dtsDefaultEmail.Tables(0))
                    For lCntr As Integer = 0 To dtvDefaultEmail.Count - 1
                        lstEmailAddress.Add(clsEmail.Populate_Email(typConnection, dtvDefaultEmail, lCntr))
                    Next
            End Select
            _DBInterface = Nothing
            If lstEmailAddress.Count > 0 Then typEmailAddress = lstEmailAddress(0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typEmailAddress
    End Function

    ''' <summary>
    ''' Fills the DOCUMENT_FOOTER template and returns its height through iSectionHeight.
    ''' PrintDocument calls it once to measure the footer and then once per page, and amounts appear
    ''' only when _bMoreToCome is False.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sFooter As String = ""
        Try
            Dim stbFooter As New StringBuilder
            Dim sDestinationDetails As String = ""
            Dim typCurrAddress As cls_Address

            stbFooter.Append(GetReportXML("DOCUMENT_FOOTER", iSectionHeight, typConnection))

            ' The destination block repeats the receiver name and address, using the same state
            ' and country rules as the header.
            sDestinationDetails = _typPurchaseOrder.ReceiverName & vbCrLf

            If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.eMultiLingual_Address, typConnection, False) Then
                typCurrAddress = _typPurchaseOrder.ReceiverAddress
                sDestinationDetails = sDestinationDetails & typCurrAddress.Address & vbCrLf _
                & typCurrAddress.Suburb & " " & typCurrAddress._StateDescription & " " & typCurrAddress.Postcode
                If _bIncludeCountry Then sDestinationDetails = sDestinationDetails & vbCrLf & typCurrAddress._CountryDescription

                typCurrAddress = Nothing
            Else
                typCurrAddress = _typPurchaseOrder.ReceiverAddress
                sDestinationDetails = sDestinationDetails & typCurrAddress.Address & vbCrLf _
                & typCurrAddress.Suburb & " " & typCurrAddress._StateCode & " " & typCurrAddress.Postcode
                If _bIncludeCountry Then sDestinationDetails = sDestinationDetails & vbCrLf & typCurrAddress._CountryDescription

                typCurrAddress = Nothing
            End If
            stbFooter.Replace("%DestinationDetails%", Web.HttpUtility.HtmlEncode(sDestinationDetails))
            If _typPurchaseOrder.Instructions.Trim <> "" Then
                stbFooter.Replace("%Instructions%", Web.HttpUtility.HtmlEncode(_typPurchaseOrder.Instructions))
            Else
                stbFooter.Replace("%Instructions%", Web.HttpUtility.HtmlEncode(_typPurchaseOrder._AutoPrintInstruction1))
            End If

            stbFooter.Replace("%Instructions2%", Web.HttpUtility.HtmlEncode(_typPurchaseOrder._AutoPrintInstruction2))
            ' Pages followed by more pages blank every amount and show the continued caption in
            ' the total. For a 3-page order, only page 3 shows totals.
            If _bMoreToCome = True Then
                stbFooter.Replace("%GoodsTotal%", "")
                stbFooter.Replace("%FreightAmount%", "")
                stbFooter.Replace("%SubTotalExtras%", "")
                stbFooter.Replace("%TaxAmount%", "")
                stbFooter.Replace("%GSTAmount%", "")
                stbFooter.Replace("%TotalOrder%", Web.HttpUtility.HtmlEncode(_sContinued))
            Else
                With _typPurchaseOrder
                    stbFooter.Replace("%GoodsTotal%", typConnection.mlpProcessor.FormatNumber(.SubTotal, "Currency"))
                    stbFooter.Replace("%FreightAmount%", typConnection.mlpProcessor.FormatNumber(.TotalExtraCharges, "Currency"))
                    ' The subtotal including extras adds goods and extra charges, so a goods total
                    ' of 100 with extra charges of 15 shows 115. Both the tax token and the GST
                    ' token print the same Tax value.
                    Dim decSubTotalExtrasAmt As Decimal = .SubTotal + .TotalExtraCharges
                    stbFooter.Replace("%SubTotalExtras%", typConnection.mlpProcessor.FormatNumber(decSubTotalExtrasAmt, "Currency"))
                    stbFooter.Replace("%TaxAmount%", typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"))
                    stbFooter.Replace("%GSTAmount%", typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"))
                    stbFooter.Replace("%TotalOrder%", typConnection.mlpProcessor.FormatNumber(.TotalAmount, "Currency"))
                End With
            End If

            stbFooter.Replace("%Currency%", Web.HttpUtility.HtmlEncode(_sCurrencyCode))
            stbFooter.Replace("%EnteredByName%", Web.HttpUtility.HtmlEncode(_sEnteredByDesc))
            stbFooter.Replace("%AuthorisedByName%", Web.HttpUtility.HtmlEncode(_sAuthorisedByDesc))

            Dim dtsMessages1 As DataSet
            Dim dtsMessages2 As DataSet
            ' The two message parameter groups are read again on every footer call.
            dtsMessages1 = typConnection.prmParameters.GetParamDataset("PURCHASE_MESSAGE_1", True, False)
            dtsMessages2 = typConnection.prmParameters.GetParamDataset("PURCHASE_MESSAGE_2", True, False)

            ' Each message is the TextField4 of the first row flagged Yes, inserted into the
            ' template without HTML encoding.
            stbFooter.Replace("%PurchaseMSG1%", GetMessageFromParam(dtsMessages1, typConnection))
            stbFooter.Replace("%PurchaseMSG2%", GetMessageFromParam(dtsMessages2, typConnection))
            sFooter = stbFooter.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sFooter
    End Function

    ''' <summary>
    ''' Renders product lines, starting at _iLineCounter, until one does not fit in iAvailable, and
    ''' adds each rendered height to iSectionHeight. After each LINE_DETAILS row it may add a short
    ''' description, a supplier product row, a manufacturing-job row, batch rows, lab-test rows,
    ''' wrapped notes and a separator. A break part way through a line leaves the counter on that
    ''' line, so the next page renders it again with the continued caption in the quantity column.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sLines As String = ""
        Dim stbLines As New StringBuilder
        Try
            Dim sLineTemplate As String = ""
            Dim iLineDetailsHeight As Integer
            Dim iLineStart As Integer
            Dim sLineShortDesc As String = ""
            Dim sShortDesc As String = ""
            Dim iLineShortDescHeight As Integer
            Dim sLineNotes As String = ""
            Dim iLineNotesHeight As Integer
            Dim dblWordWrapWidth As Double
            Dim sWrapText As String = ""
            Dim iStringStartChar As Integer
            Dim iMaxLineLength As Integer
            Dim decLineHeight As Decimal
            Dim iBatchHeight As Integer
            Dim sLineSectionFooter As String
            Dim iLineSectionFooterHeight As Integer
            Dim sLineTemplateJob As String = ""
            Dim sLineTemplateSupplier As String = ""
            Dim iNewLineHeight As Integer
            Dim iMfgJobHeight As Integer

            ' Descriptions are measured in millimetres with 10-point regular Arial to find how
            ' many wrapped rows they need.
            Dim gpdGraph As DevExpress.XtraPrinting.BrickGraphics = New DevExpress.XtraPrinting.PrintingSystem().Graph
            Dim szfText As Drawing.SizeF
            gpdGraph.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter
            Dim fntText As New Drawing.Font("Arial", 10, Drawing.FontStyle.Regular)


            ' Y positions start at the height already used on the page.
            iLineStart = _iCurrPageHeight

            ' LINE_DETAILS also returns the word-wrap width. When the template gives zero, the
            ' width defaults to 100.
            sLineTemplate = GetReportXML("LINE_DETAILS", iLineDetailsHeight, typConnection, 0, dblWordWrapWidth)
            sLineTemplateSupplier = GetReportXML("SUPPLIER_LINE_DETAILS", iNewLineHeight, typConnection)
            sLineShortDesc = GetReportXML("SHORT_DESC_LINE", iLineShortDescHeight, typConnection)
            sLineNotes = GetReportXML("LINE_NOTES", iLineNotesHeight, typConnection)
            sLineSectionFooter = GetReportXML("LINE_SEPARATOR", iLineSectionFooterHeight, typConnection)

            If dblWordWrapWidth = 0 Then dblWordWrapWidth = 100

            ' The field itself is the loop variable, which is what lets the next page resume at
            ' the same line.
            For _iLineCounter = _iLineCounter To _dtvLines.Count - 1

                ' A line needs at least one detail row, so less room than that ends the page
                ' before the line starts.
                If iAvailable < iLineDetailsHeight Then
                    _bMoreToCome = True
                    Exit For
                End If
                With _dtvLines(_iLineCounter)

                    ' The supplier product is queried again only for a new ProductID. The ID is
                    ' stored on the result so the next comparison works even if the lookup does
                    ' not set it.
                    If _typSupplierProduct.ProductID <> .Item("ProductID") Then
                        _typSupplierProduct = clsSupplierProduct.GetWMS_SupplierProduct(_typPurchaseOrder.SupplierID, CLng(.Item("ProductID")), Val(.Item("ProductUOMID").ToString), typConnection, False, False, 0)
                        _typSupplierProduct.ProductID = CLng(.Item("ProductID"))
                    End If
                    ' The supplier row shows the supplier's code and description only when they
                    ' are not blank and differ from ours, joined with " - ". A differing code AB-1
                    ' and a differing description Widget give AB-1 - Widget; a differing
                    ' description alone gives just Widget.
                    If (_typSupplierProduct.ProductCode.Trim <> "") AndAlso _typSupplierProduct.ProductCode.Trim <> .Item("ProductCode").ToString.Trim Then
                        sLineTemplateJob = _typSupplierProduct.ProductCode
                    Else
                        sLineTemplateJob = ""
                    End If

                    If (_typSupplierProduct.ProductDescription.Trim <> "") Then
                        If (_typSupplierProduct.ProductDescription.Trim <> .Item("ProductDesc").ToString.Trim) Then
                            If sLineTemplateJob.Trim <> "" Then
                                sLineTemplateJob = sLineTemplateJob & " - "
                                sLineTemplateJob = sLineTemplateJob & _typSupplierProduct.ProductDescription
                            Else
                                sLineTemplateJob = _typSupplierProduct.ProductDescription
                            End If
                        End If
                    End If
                End With

                sShortDesc = _dtvLines(_iLineCounter).Item("ProductShortDesc").trim
                ' Room left after the mandatory rows of this line. A result of zero or less also
                ' ends the page before the line starts.
                Dim iAvailbleLeft As Integer = iAvailable - iLineDetailsHeight
                If sShortDesc <> "" And iLineShortDescHeight > 0 Then iAvailbleLeft = iAvailbleLeft - iLineShortDescHeight
                If sLineTemplateJob <> "" Then iAvailbleLeft = iAvailbleLeft - iNewLineHeight

                If iAvailbleLeft <= 0 Then
                    _bMoreToCome = True
                    Exit For
                End If
                Dim sProductDesc As String = _dtvLines(_iLineCounter).Item("ProductDesc").ToString
                decLineHeight = 0
                iStringStartChar = 0
                ' The first wrapped row counts the full detail height and each further row adds 3.
                ' With a detail height of 5 and a description that wraps onto 3 rows, the height
                ' is 11. The code treats a returned start position of 0 as the end of the text.
                Do While iStringStartChar < sProductDesc.Length And _bMoreToCome = False
                    If decLineHeight = 0 Then
                        decLineHeight += iLineDetailsHeight
                    Else
                        decLineHeight += 3
                    End If
                    Print_Preview.PrintPreview_CommonFunction.GetWrapText(szfText, sProductDesc, dblWordWrapWidth, decLineHeight, gpdGraph, fntText, iStringStartChar)
                    If (iStringStartChar <> 0) Then
                        ' When text is still left and the room after the measured height is less
                        ' than one detail row, the page ends. The line has not been appended yet,
                        ' so the next page begins with it.
                        If (iStringStartChar < sProductDesc.Length AndAlso (iAvailable - decLineHeight) < iLineDetailsHeight) Then 'If there is nore than 1 line left and it not enough for another line
                            _bMoreToCome = True
                            Exit For
                        End If
                    Else 'Reached the end of the string
                        Exit Do
                    End If
                Loop


                ' Each template is appended and then StringBuilder.Replace runs over the whole
                ' text. Every token of this row must be filled before the next template is
                ' appended, or the values would go into the wrong row.
                stbLines.Append(sLineTemplate)

                With _dtvLines(_iLineCounter)

                    ' A line that is being repeated after a break shows the continued caption
                    ' instead of its quantity, and the flag is cleared so later lines show their
                    ' quantities.
                    If _bLineContinued Then
                        stbLines.Replace("%Quantity%", Web.HttpUtility.HtmlEncode(_sContinued))
                        _bLineContinued = False
                    Else
                        stbLines.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("QtyOrdered")), clsFormat.FormatNumericValue("PURORD_QUANTITY", typConnection, "Currency")))
                    End If

                    stbLines.Replace("%LineY1%", iLineStart)

                    stbLines.Replace("%LineNo%", Web.HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                    stbLines.Replace("%ProductCode%", Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    ' A barcode image for the product code is stored under BARCODE_, the line
                    ' number, an underscore and the product code. It is sent to the printer with
                    ' the pages.
                    _hstImages("BARCODE_" & .Item("LineNumber").ToString & "_" & .Item("ProductCode").ToString) = clsBarCodeInfo.GetBarCodeImage("PRODUCT_LINE", .Item("ProductCode").ToString, typConnection, False)

                    stbLines.Replace("%ProductDescription%", Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))

                    sShortDesc = .Item("ProductShortDesc").trim
                    stbLines.Replace("%ProductShortDescription%", Web.HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString))
                    stbLines.Replace("%UnitOfMeasure%", Web.HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
                    stbLines.Replace("%LineNotes%", Web.HttpUtility.HtmlEncode(.Item("Notes").ToString))
                    stbLines.Replace("%JobNumber%", Web.HttpUtility.HtmlEncode(.Item("ManufactJobCode").ToString))
                    Dim lTaxID As Long = .Item("TaxID")
                    ' The tax rate is NumField1 of the line's TAX parameter, read as a percentage.
                    ' A rate of 10 and a unit cost of 20 give a unit tax of 2, a unit cost
                    ' including tax of 22, and 10 in %GSTPct%.
                    Dim decTaxRate As Decimal = Val(clsParamVar.GetValue(typConnection, "TAX", LANTAVIA.Enums.ReturnTypes.ID, lTaxID, LANTAVIA.Enums.ReturnTypes.NumField1, False, False).ToString) / 100
                    Dim decUnitCost As Decimal = .Item("UnitCost")
                    Dim decUnitTax As Decimal = decUnitCost * decTaxRate
                    Dim decUnitCostInclTax As Decimal = decUnitCost + decUnitTax
                    Dim strTaxRate As String = Format(decTaxRate * 100, "#.##").ToString

                    stbLines.Replace("%UnitCost%", typConnection.mlpProcessor.FormatNumber(decUnitCost, clsFormat.FormatNumericValue("PURORD_UNITCOST", typConnection, "Decimal")))
                    stbLines.Replace("%UnitTax%", typConnection.mlpProcessor.FormatNumber(decUnitTax, clsFormat.FormatNumericValue("PURORD_UNITTAX", typConnection, "Currency")))
                    stbLines.Replace("%UnitCostInclTax%", typConnection.mlpProcessor.FormatNumber(decUnitCostInclTax, clsFormat.FormatNumericValue("PURORD_UNITCOSTINCLTAX", typConnection, "Currency")))
                    stbLines.Replace("%GST%", typConnection.mlpProcessor.FormatNumber(.Item("Tax"), clsFormat.FormatNumericValue("PURORD_TAX", typConnection, "Currency")))
                    stbLines.Replace("%GSTPct%", strTaxRate)
                    stbLines.Replace("%LineExtCost%", typConnection.mlpProcessor.FormatNumber(.Item("LineExtendedCost"), clsFormat.FormatNumericValue("PURORD_EXTCOST", typConnection, "Currency")))
                    stbLines.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("LineTotal"), clsFormat.FormatNumericValue("PURORD_LINETOTAL", typConnection, "Currency")))
                    If IsDBNull(.Item("OriginalDate")) Then
                        stbLines.Replace("%WantedBy%", "")
                    Else
                        stbLines.Replace("%WantedBy%", typConnection.mlpProcessor.FormatDate(CDate(.Item("OriginalDate")), clsFormat.FormatDateValue("PURORD_WANTEDBY", typConnection, "DATE_Short")))
                    End If

                    ' The measured height is zero only when the description is empty, and then the
                    ' template's own height is used. The committed height moves the Y position,
                    ' reduces the room left and adds to the section height.
                    If decLineHeight = 0 Then decLineHeight = iLineDetailsHeight
                    stbLines.Replace("%LineHeight%", decLineHeight)
                    iLineStart = iLineStart + decLineHeight
                    iAvailable = iAvailable - decLineHeight
                    iSectionHeight = iSectionHeight + decLineHeight

                    ' The short description needs its own row. When it does not fit, the detail
                    ' row stays on this page and the line is repeated with the continued caption
                    ' on the next one.
                    If sShortDesc <> "" And iLineShortDescHeight > 0 Then
                        If iAvailable < iLineShortDescHeight Then
                            _bMoreToCome = True
                            _bLineContinued = True
                            Exit For
                        End If
                        stbLines.Append(sLineShortDesc)
                        stbLines.Replace("%LineY1%", iLineStart)
                        stbLines.Replace("%ShortDescription%", Web.HttpUtility.HtmlEncode(sShortDesc))
                        iLineStart += iLineShortDescHeight
                        iAvailable = iAvailable - iLineShortDescHeight
                        iSectionHeight = iSectionHeight + iLineShortDescHeight
                    End If

                    ' The supplier product row also has to fit on the page, or the line is
                    ' continued on the next page. Its text goes into the %ProductDescription%
                    ' token of the SUPPLIER_LINE_DETAILS template.
                    If sLineTemplateJob <> "" Then
                        If iAvailable < iNewLineHeight Then
                            _bMoreToCome = True
                            _bLineContinued = True
                            Exit For
                        End If
                        stbLines.Append(sLineTemplateSupplier)
                        stbLines.Replace("%LineY1%", iLineStart)
                        stbLines.Replace("%ProductDescription%", Web.HttpUtility.HtmlEncode(sLineTemplateJob))
                        iLineStart += iNewLineHeight
                        iAvailable = iAvailable - iNewLineHeight
                        iSectionHeight = iSectionHeight + iNewLineHeight
                        ' When a supplier row exists, the manufacturing-job row is drawn at that
                        ' row's Y position and adds no height.
                        If Val(.Item("ManufactJobID").ToString) > 0 Then
                            stbLines.Append(GetReportXML("MFGJOB_LINE_DETAILS", iMfgJobHeight, typConnection))
                            stbLines.Replace("%JobNumber%", Web.HttpUtility.HtmlEncode(.Item("ManufactJobCode").ToString))
                            stbLines.Replace("%LineY1%", iLineStart - iNewLineHeight)
                        End If
                    End If

                    ' Sundry lines, and lines without a supplier row, give the manufacturing-job
                    ' row a height of its own below the line.
                    If _bIsSundryOrder Or sLineTemplateJob = "" Then
                        With _dtvLines.Item(_iLineCounter)
                            If Val(.Item("ManufactJobID").ToString) > 0 Then
                                stbLines.Append(GetReportXML("MFGJOB_LINE_DETAILS", iMfgJobHeight, typConnection))
                                stbLines.Replace("%JobNumber%", Web.HttpUtility.HtmlEncode(.Item("ManufactJobCode").ToString))
                                stbLines.Replace("%LineY1%", iLineStart)
                                iLineStart += iMfgJobHeight
                                iAvailable = iAvailable - iMfgJobHeight
                                iSectionHeight = iSectionHeight + iMfgJobHeight
                            End If
                        End With
                    End If

                    '#Batches (NOT Serialised)                 '#Lab Tests
                    iBatchHeight = 0
                    ' Batch rows start at the current Y. If they run out of room, the exit below
                    ' keeps both _iLineCounter and _iBatchLineCounter, so the next page repeats
                    ' the line and carries on from the batch that did not fit.
                    stbLines.Append(GetBatchLines(iAvailable, iLineStart, .Item("ID"), iBatchHeight, typConnection))
                    iLineStart += iBatchHeight
                    iAvailable = iAvailable - iBatchHeight
                    iSectionHeight = iSectionHeight + iBatchHeight
                    If Me._bMoreToCome Then Exit For
                    iBatchHeight = 0
                    ' Lab-test rows follow the batches with the same resume rule, using
                    ' _iLabTestLineCounter.
                    stbLines.Append(GetLabTestLines(iAvailable, iLineStart, .Item("ID"), iBatchHeight, typConnection))
                    iLineStart += iBatchHeight
                    iAvailable = iAvailable - iBatchHeight
                    iSectionHeight = iSectionHeight + iBatchHeight
                    If Me._bMoreToCome Then Exit For

                    ' Line notes are cut every 85 characters, and the number of rows is rounded
                    ' up. 200 characters give 2.35, which becomes 3 rows, so 3 times the notes
                    ' height must fit or the line is continued on the next page.
                    If sLineNotes <> "" Then
                        sWrapText = Trim(.Item("Notes").ToString)
                        iStringStartChar = 1
                        iMaxLineLength = 85
                        If Len(sWrapText) > 0 Then
                            decLineHeight = Len(sWrapText) / iMaxLineLength
                            If Fix(decLineHeight) < decLineHeight Then
                                decLineHeight = Fix(decLineHeight) + 1
                            Else
                                decLineHeight = Fix(decLineHeight)
                            End If
                            ' Chk if available height to accomadate the line.
                            If iAvailable < (iLineNotesHeight * decLineHeight) Then
                                _bMoreToCome = True
                                _bLineContinued = True
                                Exit For
                            End If
                            Do While Len(sWrapText) > 0
                                ' The description variable is reused here to hold each
                                ' 85-character piece while the rest of the text is shortened.
                                sProductDesc = Mid(sWrapText, iStringStartChar, iMaxLineLength)
                                sWrapText = Mid(sWrapText, iMaxLineLength + 1)
                                If sProductDesc <> "" Then
                                    stbLines.Append(sLineNotes)
                                    stbLines.Replace("%LineY1%", iLineStart)
                                    stbLines.Replace("%LineNotes%", Web.HttpUtility.HtmlEncode(sProductDesc))
                                    iSectionHeight = iSectionHeight + iLineNotesHeight
                                    iLineStart += iLineNotesHeight
                                    iAvailable = iAvailable - iLineNotesHeight
                                End If
                            Loop
                        End If
                    End If ' Wrap text for add'l lines.
                    If Me._bMoreToCome Then Exit For
                    ' The separator row closes a line only when all of its parts fitted.
                    stbLines.Append(sLineSectionFooter)
                    stbLines.Replace("%LineY1%", iLineStart)
                    iLineStart += iLineSectionFooterHeight
                    iAvailable = iAvailable - iLineSectionFooterHeight
                    iSectionHeight = iSectionHeight + iLineSectionFooterHeight
                End With

                ' This is reached only after a whole line has been rendered, so the batch and
                ' lab-test indexes start again from zero for the next line. An exit above skips it
                ' and keeps them for resuming.
                _iBatchLineCounter = 0
                _iLabTestLineCounter = 0
            Next

            sLines = stbLines.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sLines


    End Function

    ''' <summary>
    ''' Appends BATCH_LINE_DETAILS rows for one order line, starting at Y position iHeight and at
    ''' the saved _iBatchLineCounter. It stops, marking more to come and continued, when a row does
    ''' not fit, and adds each row's fixed height to iSectionHeight.
    ''' </summary>
    Private Function GetBatchLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByVal lPurchaseOrderLineID As Long, ByRef iSectionHeight As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sBatches As String = ""
        Dim stbBatches As StringBuilder
        Dim sTemplate As String
        Dim iLineHeight As Integer

        Try
            stbBatches = New StringBuilder
            sTemplate = ""

            sTemplate = GetReportXML("BATCH_LINE_DETAILS", iLineHeight, typConnection)

            ' The filter makes the view, and the saved index, refer only to this line's batches.
            _dtvBatches.RowFilter = "PurchaseOrderLineID = " & lPurchaseOrderLineID
            If _dtvBatches.Count > 0 Then
                For _iBatchLineCounter = _iBatchLineCounter To _dtvBatches.Count - 1

                    If iAvailable < iLineHeight Then
                        _bMoreToCome = True
                        _bLineContinued = True
                        Exit For
                    End If

                    stbBatches.Append(sTemplate)

                    With _dtvBatches(_iBatchLineCounter)

                        ' A missing use-by or manufacturing date keeps the default Date value,
                        ' which is still passed to FormatDate.
                        Dim dtmBatchUseByDate As Date = Nothing
                        Dim dtmMfgDate As Date = Nothing

                        If Not IsDBNull(.Item("UseByDate")) Then
                            dtmBatchUseByDate = CDate(.Item("UseByDate"))
                        End If

                        If Not IsDBNull(.Item("MfgDate")) Then
                            dtmMfgDate = CDate(.Item("MfgDate"))
                        End If


                        stbBatches.Replace("%LineY1%", iHeight)
                        stbBatches.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("QtyOrdered")), "Decimal"))
                        stbBatches.Replace("%BatchNo%", Web.HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))
                        stbBatches.Replace("%UseByDate%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(dtmBatchUseByDate, "DATE_Short")))
                        stbBatches.Replace("%MfgDate%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(dtmMfgDate, "DATE_Short")))
                        stbBatches.Replace("%GradeCode%", Web.HttpUtility.HtmlEncode(.Item("GradeCode").ToString))
                        stbBatches.Replace("%LineNotes%", Web.HttpUtility.HtmlEncode(.Item("Notes").ToString))

                        iHeight = iHeight + iLineHeight
                        iAvailable = iAvailable - iLineHeight
                        iSectionHeight = iSectionHeight + iLineHeight
                    End With

                Next
            End If
            sBatches = stbBatches.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sBatches
    End Function

    ''' <summary>
    ''' Appends LAB_TEST_LINE_DETAILS rows for one order line, each followed by its notes when it
    ''' has any. Notes are measured with 9-point Arial and a wrap width that defaults to 200 when
    ''' the notes template gives zero. Rendering resumes from _iLabTestLineCounter.
    ''' </summary>
    Private Function GetLabTestLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByVal lPurchaseOrderLineID As Long, ByRef iSectionHeight As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sLabTests As String = ""
        Try
            Dim stbLabTests As New StringBuilder
            Dim sTemplate As String = ""
            Dim iLabTestHeight As Integer
            Dim sNotesTemplate As String = ""
            Dim iNotesHeight As Integer
            Dim sNotes As String = ""
            Dim decUnitPrice As Decimal
            Dim decTaxPerc As Decimal
            Dim decUnitTaxAmt As Decimal
            Dim decUnitPriceInclTax As Decimal
            Dim lTaxID As Long
            Dim iStringStartChar As Integer
            Dim decLineHeight As Decimal
            Dim dblWordWrapWidth As Double

            Dim gpdGraph As DevExpress.XtraPrinting.BrickGraphics = New DevExpress.XtraPrinting.PrintingSystem().Graph
            Dim szfText As Drawing.SizeF
            gpdGraph.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter
            Dim fntText As New Drawing.Font("Arial", 9, Drawing.FontStyle.Regular)

            sTemplate = GetReportXML("LAB_TEST_LINE_DETAILS", iLabTestHeight, typConnection)
            sNotesTemplate = GetReportXML("LAB_TEST_LINE_NOTES", iNotesHeight, typConnection, 0, dblWordWrapWidth)

            If dblWordWrapWidth = 0 Then dblWordWrapWidth = 200

            ' As with batches, the filter limits the view and the resume index to this line's
            ' tests.
            _dtvLabTests.RowFilter = "PurchaseOrderLineID = " & lPurchaseOrderLineID

            If _dtvLabTests.Count > 0 Then
                For _iLabTestLineCounter = _iLabTestLineCounter To _dtvLabTests.Count - 1

                    ' A test needs room for its row, plus one notes row when it has notes, before
                    ' it is started.
                    If iAvailable < iLabTestHeight + IIf(_dtvLabTests(_iLabTestLineCounter).Item("Notes").ToString <> "", iNotesHeight, 0) Then
                        _bMoreToCome = True
                        _bLineContinued = True
                        Exit For
                    End If
                    stbLabTests.Append(sTemplate)

                    With _dtvLabTests(_iLabTestLineCounter)

                        decUnitPrice = .Item("UnitCost")
                        '#Product Description
                        clsCommonFunctions.SetXMLPosition(stbLabTests, "LineYPlus", iHeight, typConnection)
                        stbLabTests.Replace("%LineY1%", iHeight)
                        stbLabTests.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("QtyOrdered")), "Decimal"))
                        stbLabTests.Replace("%TestCode%", Web.HttpUtility.HtmlEncode(.Item("TestCode").ToString))
                        stbLabTests.Replace("%TestDesc%", Web.HttpUtility.HtmlEncode(.Item("TestDesc").ToString))
                        lTaxID = .Item("TaxID")

                        ' The tax rate is the TAX parameter's NumField1 divided by 100, and it
                        ' gives the unit tax and the unit price including tax in the same way as
                        ' product lines.
                        decTaxPerc = CDbl(clsParamVar.GetValue(typConnection, "TAX", LANTAVIA.Enums.ReturnTypes.ID, lTaxID, LANTAVIA.Enums.ReturnTypes.NumField1, False, False)) / 100
                        decUnitPrice = .Item("UnitCost")

                        decUnitTaxAmt = decUnitPrice * decTaxPerc
                        decUnitPriceInclTax = decUnitPrice + decUnitTaxAmt
                        'UnitCost
                        stbLabTests.Replace("%UnitCost%", typConnection.mlpProcessor.FormatNumber(decUnitPrice, clsFormat.FormatNumericValue("PURORD_UNITCOST", typConnection, "Decimal")))
                        'Unit Price incl tax
                        stbLabTests.Replace("%UnitCostInclTax%", typConnection.mlpProcessor.FormatNumber(decUnitPriceInclTax, clsFormat.FormatNumericValue("PURORD_UNITCOSTINCLTAX", typConnection, "Currency")))
                        'GST
                        stbLabTests.Replace("%GST%", typConnection.mlpProcessor.FormatNumber(.Item("TaxAmount"), clsFormat.FormatNumericValue("PURORD_TAX", typConnection, "Currency")))
                        'Line extended Cost
                        stbLabTests.Replace("%LineExtCost%", typConnection.mlpProcessor.FormatNumber(.Item("ExtCost"), clsFormat.FormatNumericValue("PURORD_EXTCOST", typConnection, "Currency")))
                        'Line Total
                        stbLabTests.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("LineTotal"), clsFormat.FormatNumericValue("PURORD_LINETOTAL", typConnection, "Currency")))

                        iHeight = iHeight + iLabTestHeight
                        iAvailable = iAvailable - iLabTestHeight
                        iSectionHeight = iSectionHeight + iLabTestHeight
                        '#Notes
                        If .Item("Notes").ToString.Trim <> "" Then
                            sNotes = .Item("Notes").ToString
                            decLineHeight = 0
                            iStringStartChar = 0
                            ' The notes are measured as in GetLines. When text is left over
                            ' without room for another row, the page ends and the loop exits with
                            ' the counter still on this test, so the test row is rendered again on
                            ' the next page.
                            Do While iStringStartChar < sNotes.Length And _bMoreToCome = False
                                If decLineHeight = 0 Then
                                    decLineHeight += iNotesHeight
                                Else
                                    decLineHeight += 3
                                End If
                                Print_Preview.PrintPreview_CommonFunction.GetWrapText(szfText, sNotes, dblWordWrapWidth, decLineHeight, gpdGraph, fntText, iStringStartChar)

                                If iStringStartChar <> 0 Then
                                    If iStringStartChar < sNotes.Length AndAlso (iAvailable - decLineHeight) < iNotesHeight Then 'If there is nore than 1 line left and it not enough for another line
                                        _bMoreToCome = True
                                        Exit For
                                    End If
                                Else 'Reached the end of the string
                                    Exit Do
                                End If
                            Loop

                            ' Notes that produce no measured rows still take one notes height.
                            If decLineHeight = 0 Then decLineHeight = iNotesHeight
                            ' Notes are appended only when their measurement finished without
                            ' running out of room, and their measured height moves the Y position
                            ' on.
                            If _bMoreToCome = False Then
                                stbLabTests.Append(sNotesTemplate)
                                stbLabTests.Replace("%LineNotes%", Web.HttpUtility.HtmlEncode(.Item("Notes").ToString))
                                stbLabTests.Replace("%LineHeight%", decLineHeight)
                                clsCommonFunctions.SetXMLPosition(stbLabTests, "LineYPlus", iHeight, typConnection)
                                iHeight = iHeight + decLineHeight
                                iAvailable = iAvailable - decLineHeight
                                iSectionHeight = iSectionHeight + decLineHeight
                            End If
                        End If
                    End With
                Next
            End If
            sLabTests = stbLabTests.ToString


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sLabTests
    End Function

    Private _bIsSundryOrder As Boolean = False
    Private _bIsWorksOrder As Boolean = False
    Private _bIsRepairOrder As Boolean = False
    Private _bIsSpecialOrder As Boolean = False
    Private _sCurrencyCode As String
    Private _lDefaultCurrencyID As Long
    Private _sEnteredByDesc As String = ""
    Private _sEnteredByEmail As String = ""

    Private _sAuthorisedByDesc As String = ""

    ''' <summary>
    ''' Appends EXTRA_CHG_DETAILS rows, starting at _iExtraChargeLineCounter, until one does not
    ''' fit. When excise comes from the order lines, the %V1% token in a charge description is
    ''' filled with the excise total of the matching product type.
    ''' </summary>
    Private Function GetExtraChargeLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sExtraCharges As String = ""
        Dim stbTemplate As StringBuilder
        Dim sTemplate As String
        Dim iLineHeight As Integer
        Dim iStart As Integer

        Dim decEXDBulk As Decimal
        Dim decEXDIBC As Decimal
        Dim decEXDPKG As Decimal

        Dim lBulk As Long
        Dim lIBC As Long
        Dim lPKG As Long

        Try

            stbTemplate = New StringBuilder
            sTemplate = ""

            decEXDBulk = 0
            decEXDIBC = 0
            decEXDPKG = 0

            Dim bExciseFromOrderLines As Boolean

            ' The option is on when the USE_EXCISE_FOR_PURCHASE_ORDER value equals the ID of Yes.
            bExciseFromOrderLines = CLng(Val(_typDefaultValueVar.GetValue("USE_EXCISE_FOR_PURCHASE_ORDER", LANTAVIA.Enums.EnumReturnValue.Value))) = clsYesNoVar.GetValue(typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID)

            iStart = _iCurrPageHeight

            sTemplate = GetReportXML("EXTRA_CHG_DETAILS", iLineHeight, typConnection)

            ' On first appearance a gap of one row is left before the charges, but only when more
            ' than two rows of room remain. With 30 units of room and 10-unit rows, 3 is greater
            ' than 2, so the gap is added.
            If _bLineContinued = False Then  'First time around

                If _dtsExtraCharges.Tables(0).Rows.Count > 0 Then
                    If iAvailable / iLineHeight > 2 Then
                        iStart = iStart + iLineHeight
                        iAvailable = iAvailable - iLineHeight
                        iSectionHeight = iSectionHeight + iLineHeight
                    End If
                End If

            End If

            If bExciseFromOrderLines Then

                ' These default values give the charge IDs that receive the bulk, IBC and package
                ' excise totals.
                lBulk = Val(_typDefaultValueVar.GetValue("EXD-BULK", LANTAVIA.Enums.EnumReturnValue.Value))
                lIBC = Val(_typDefaultValueVar.GetValue("EXD-IBC", LANTAVIA.Enums.EnumReturnValue.Value))
                lPKG = Val(_typDefaultValueVar.GetValue("EXD-PKG", LANTAVIA.Enums.EnumReturnValue.Value))

                Dim dblCurrID As Double
                Dim dtrLine As DataRowView

                ' Every order line is summed, not only the lines printed on this page. Each line's
                ' ExciseUnit value, converted by gcmlFunction.GetValue, goes to the total of its
                ' product type.
                For lCntr As Integer = 0 To _dtvLines.Count - 1
                    dtrLine = _dtvLines(lCntr)
                    dblCurrID = Val(dtrLine.Item("ProdTypeID").ToString)
                    If dblCurrID = _lEXDBulk Then
                        decEXDBulk = decEXDBulk + gcmlFunction.GetValue(dtrLine.Item("ExciseUnit").ToString, 6)
                    ElseIf dblCurrID = _lEXDIBC Then
                        decEXDIBC = decEXDIBC + gcmlFunction.GetValue(dtrLine.Item("ExciseUnit").ToString, 6)
                    ElseIf dblCurrID = _lEXDPKG Then
                        decEXDPKG = decEXDPKG + gcmlFunction.GetValue(dtrLine.Item("ExciseUnit").ToString, 6)
                    End If

                    dtrLine = Nothing
                Next

            End If
            For _iExtraChargeLineCounter = _iExtraChargeLineCounter To _dtsExtraCharges.Tables(0).Rows.Count - 1

                ' Each charge takes one fixed-height row. When a row does not fit, the counter
                ' stays on that charge for the next page.
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If

                stbTemplate.Append(sTemplate)

                With _dtsExtraCharges.Tables(0).Rows(_iExtraChargeLineCounter)
                    stbTemplate.Replace("%LineY1%", iStart)
                    stbTemplate.Replace("%ChargeCode%", Web.HttpUtility.HtmlEncode(.Item("ChargeCode").ToString))
                    stbTemplate.Replace("%ChargeDescription%", Web.HttpUtility.HtmlEncode(.Item("ChargeDesc").ToString))

                    If bExciseFromOrderLines Then
                        'Excise Values calculated from the line items, not from the DefaultValue item
                        Select Case Val(.Item("ChargeID").ToString)
                            Case lBulk
                                If (.Item("ChargeDesc").ToString.Contains("%V1%")) Then
                                    stbTemplate.Replace("%V1%", gcmlFunction.RoundNumber(decEXDBulk, 1))
                                End If
                            Case lIBC
                                If (.Item("ChargeDesc").ToString.Contains("%V1%")) Then
                                    stbTemplate.Replace("%V1%", gcmlFunction.RoundNumber(decEXDIBC, 1))
                                End If
                            Case lPKG
                                If (.Item("ChargeDesc").ToString.Contains("%V1%")) Then
                                    stbTemplate.Replace("%V1%", gcmlFunction.RoundNumber(decEXDPKG, 1))
                                End If
                        End Select
                    End If
                    stbTemplate.Replace("%GST%", typConnection.mlpProcessor.FormatNumber(.Item("Tax"), "Currency"))
                    stbTemplate.Replace("%ChargeTotal%", typConnection.mlpProcessor.FormatNumber(.Item("ChargeTotal"), "Currency"))
                    ' The line total adds charge and tax, so a charge of 50 with tax of 5 shows
                    ' 55.
                    stbTemplate.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("ChargeTotal") + .Item("Tax"), "Currency"))
                    iStart = iStart + iLineHeight
                    iAvailable = iAvailable - iLineHeight
                    iSectionHeight = iSectionHeight + iLineHeight
                    If _bMoreToCome Then Exit For

                End With
            Next

            sExtraCharges = stbTemplate.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sExtraCharges
    End Function

#Region " Private Functions "

#Region " Note Functions "
    ''' <summary>
    ''' Prints the order notes from _iNoteCharStart onward, one NOTES row per piece, under a title
    ''' row. Pieces end at a new line, or at the last space within 85 characters. When a row does
    ''' not fit, the page ends with the position saved, and the next page starts with the continued
    ''' title.
    ''' </summary>
    Private Function GetNotes(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sNotes As String = ""

        Try
            Dim stbNotes As New StringBuilder
            Dim sNotesTemp As String = "" ' Full notes minus already extracted lines
            Dim sNotesTitle As String
            'Template For the note line
            Dim sTemplate As String = ""
            Dim iNoteHeight As Integer
            Dim sSingleNote As String = ""
            Dim iMaxCharPerLine As Integer = 85
            Dim iLineHeight As Integer
            Dim iLineCharPos As Integer
            Dim iIncPos As Integer
            Dim decTotal As Decimal

            iLineHeight = _iCurrPageHeight
            ' Notes are always read from the full OrderNotes at the saved position, so positions
            ' count from the start of the notes.
            sNotesTemp = Trim(Mid(_typPurchaseOrder.OrderNotes, _iNoteCharStart))

            ' Empty notes produce neither a title nor any height.
            If Len(sNotesTemp) = 0 Then Return ""
            sNotesTitle = GetReportXML("NOTES_HEADER", iNoteHeight, typConnection)
            decTotal = GetNumberLines(sNotesTemp, vbNewLine, iMaxCharPerLine, typConnection)

            If _bLineContinued = False Then
                If Len(sNotesTemp) > 0 Then
                    ' On first appearance the title is printed only when more than three title
                    ' heights of room remain. With 20 units of room and a 5-unit title, 4 is
                    ' greater than 3, so the title is printed. Otherwise the notes start without a
                    ' title.
                    If iAvailable / iNoteHeight > 3 Then
                        stbNotes.Append(sNotesTitle)
                        stbNotes.Replace("%LineY1%", iLineHeight)
                        stbNotes.Replace("%NotesTitle%", Web.HttpUtility.HtmlEncode("Notes:"))
                        iLineHeight = iLineHeight + iNoteHeight
                        iSectionHeight += iNoteHeight
                        iAvailable = iAvailable - iNoteHeight
                    End If

                End If
            Else
                ' Notes carried over from an earlier page always get the continued title.
                stbNotes.Append(sNotesTitle)
                stbNotes.Replace("%LineY1%", iLineHeight)
                stbNotes.Replace("%NotesTitle%", Web.HttpUtility.HtmlEncode("Notes (cont...):"))
                iLineHeight = iLineHeight + iNoteHeight
                iSectionHeight += iNoteHeight
                iAvailable = iAvailable - iNoteHeight
            End If
            ' Clearing the flag here means the extra charges that follow see a fresh start and may
            ' add their spacing row.
            _bLineContinued = False
            sTemplate = GetReportXML("NOTES", iNoteHeight, typConnection)

            Do While Len(sNotesTemp) > 0

                If iAvailable < iNoteHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit Do
                End If

                ' For the text "Deliver AM" followed by a new line and "Gate 3", the new line is
                ' found at position 11, which is within 85. The piece is therefore the first 11
                ' characters, and iIncPos is 1, so the position moves from 1 to 13, past both
                ' new-line characters.
                iLineCharPos = GetEndLine(sNotesTemp, vbNewLine, iMaxCharPerLine, iIncPos, typConnection)
                sSingleNote = Left(sNotesTemp, iLineCharPos)
                _iNoteCharStart += iLineCharPos + iIncPos
                clsCommonFunctions.DebugWriteline("Notes length = " & _typPurchaseOrder.OrderNotes.Length & " iLineCharPos" & iLineCharPos & " incPos=" & iIncPos & " _iNoteCharStart=" & _iNoteCharStart, "D:\AzureDevopsAgent\_work\3\s\DBStructure\WMS\Purchase Order\clsPrintPurchaseOrder.vb", 1468, "GetNotes")

                sNotesTemp = Trim(Mid(_typPurchaseOrder.OrderNotes, _iNoteCharStart))

                ' A piece that comes back empty is skipped without using any page height.
                If sSingleNote <> "" Then
                    stbNotes.Append(sTemplate)
                    stbNotes.Replace("%LineY1%", iLineHeight)
                    stbNotes.Replace("%Notes%", Web.HttpUtility.HtmlEncode(sSingleNote))
                    iLineHeight = iLineHeight + iNoteHeight
                    iSectionHeight += iNoteHeight
                    iAvailable = iAvailable - iNoteHeight
                End If

            Loop

            sNotes = stbNotes.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sNotes

    End Function

#End Region

#Region " Generic Functions "
    ''' <summary>
    ''' Returns the template text (TextField4) for a code in the current format set. It passes back
    ''' the section height (NumField1), the page height (NumField2) and the wrap width (NumField3),
    ''' each converted with CInt. An unknown code returns an empty string and leaves the ByRef
    ''' values unchanged, so callers keep their earlier values, usually zero.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByRef iPageHeight As Integer = 0, Optional ByRef iWordWrapWidth As Integer = 0) As String
        Dim sXML As String = ""
        Try
            If _dicPrintFormats.ContainsKey(sReportName) Then

                Dim typPrintFormat As cls_Param = _dicPrintFormats(sReportName)
                sXML = typPrintFormat.TextField4

                iSectionHeight = CInt(typPrintFormat.NumField1)
                iPageHeight = CInt(typPrintFormat.NumField2)
                iWordWrapWidth = CInt(typPrintFormat.NumField3)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sXML
    End Function

    ''' <summary>
    ''' Returns TextField4 of the first row whose FlagField1 equals Yes, or an empty string when no
    ''' row is flagged.
    ''' </summary>
    Private Function GetMessageFromParam(ByVal dtsDataSet As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sMessage As String = ""
        Try
            Dim iCntr As Integer
            With dtsDataSet.Tables(0)
                Do While iCntr < .Rows.Count
                    If .Rows(iCntr).Item("FlagField1") = LANTAVIA.Enums.YesNoType.Yes Then
                        sMessage = .Rows(iCntr).Item("TextField4")
                        Exit Do
                    End If
                    iCntr = iCntr + 1
                Loop

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sMessage
    End Function

#End Region

#End Region

#Region " String Functions "
    'Get the number of lines
    Private Function GetNumberLines(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        ' Counts the pieces a text splits into when each piece ends at the separator or after
        ' iMaxLength characters. 200 characters with no separator and a maximum of 85 give 85,
        ' then another 85, then 30, so 3.
        Dim iLines As Integer = 0
        Try


            Dim iPos As Integer = 0

            Do While Len(sStr) > 0
                iPos = InStr(sStr, sStrChar)
                If iPos = 0 Then iPos = iMaxLength
                If iPos > iMaxLength Then iPos = iMaxLength
                If iPos > Len(sStr) Then iPos = Len(sStr) + 1
                iLines = iLines + 1
                ' A remainder shorter than the maximum is the final piece, so counting stops.
                If Len(sStr) < iMaxLength Then Exit Do
                sStr = Mid(sStr, iPos + 1)
            Loop


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return iLines
        End Try
        Return iLines
    End Function

    ''' <summary>
    ''' Returns the length of the next piece of text and sets iIncPos to the number of extra
    ''' characters the caller skips after it. Text up to the first separator is used when that fits
    ''' within iMaxLength, with iIncPos 1. Otherwise the piece ends at the last space within
    ''' iMaxLength, or at iMaxLength when there is no space, with iIncPos 0.
    ''' </summary>
    Private Function GetEndLine(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer, ByRef iIncPos As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        Dim iLinePos As Integer

        Try
            iLinePos = InStr(sStr, sStrChar)
            If iLinePos > Len(sStr) Or iLinePos = 0 Then
                iLinePos = Len(sStr)
            End If

            ' For a 120-character text without a new line whose last space within 85 is at 80, the
            ' result is 80. The space is included in the piece, and the next piece starts at
            ' character 81.
            If iLinePos > iMaxLength Then
                iLinePos = iMaxLength
                iIncPos = 0
                iLinePos = InStrRev(Left(sStr, iMaxLength), " ")
                If iLinePos <= 0 Then iLinePos = iMaxLength
            Else
                iIncPos = 1
            End If

            If iLinePos < 0 Then iLinePos = 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return iLinePos
        End Try
        Return iLinePos

    End Function
#End Region

    ''' <summary>
    ''' Renders the supplied order object straight to a PDF file and returns True when any page was
    ''' produced. The path is formed by joining the folder and the file name with no separator
    ''' added, so the folder must end with one.
    ''' </summary>
    Public Function PrintPurchaseOrderToPDF(ByVal lPurchaseOrderID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal typPurchaseOrder As cls_PurchaseOrder = Nothing) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim typPrintSupplier As New clsPrintPurchaseOrder(typPurchaseOrder, typConnection)
            If typPrintSupplier.PrintDocument(False, typConnection, sPdfOutputFolder & sFilename).Length > 0 Then
                bResult = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bResult
    End Function


    ''' <summary>
    ''' The batch procedures read this after PrintDocument to get the barcode and printing images
    ''' for the pages.
    ''' </summary>
    Public Property Images As Hashtable
        Get
            Return _hstImages
        End Get
        Set(value As Hashtable)
            _hstImages = value
        End Set
    End Property

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Drops references to the pages and images and disposes the data views and the extra-charge
    ''' dataset. _dicPrintFormats is shared, so clearing it affects every instance until the next
    ''' constructor selects a template set again.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me._stbCurrentPage = Nothing
                Me._sPages = Nothing
                Me._hstImages = Nothing
                _dicPrintFormats = Nothing
                If Me._dtvLines IsNot Nothing Then Me._dtvLines.Dispose()
                If Me._dtvBatches IsNot Nothing Then Me._dtvBatches.Dispose()
                If Me._dtvLabTests IsNot Nothing Then Me._dtvLabTests.Dispose()

                If Me._dtsExtraCharges IsNot Nothing Then Me._dtsExtraCharges.Dispose()

            End If
        End If

        ' The object is marked disposed even when it is called with disposing set to False, so
        ' later calls do nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(disposing:=True)
        ' The standard dispose pattern: cleanup has run, so finalization is suppressed.
        GC.SuppressFinalize(Me)
    End Sub

End Class
