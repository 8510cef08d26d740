' Turns one sales invoice or credit note into a list of page markup strings built from
' configurable templates, then previews, prints or exports the pages to PDF through Print_Preview.
' The constructor loads the invoice, its sales order and lines, the customer, addresses, terms,
' translations and the chosen template set. PrintDocument then builds pages by repeating header,
' line block and footer until the line routines report that nothing more is to come. Each page
' resumes from the line, batch and note position kept in fields. After pagination it fills
' page-number placeholders, gathers images, adds copy pages and marks the invoice printed, while
' the public entry points build a fresh instance for each invoice.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Web.HttpUtility
Imports CentralHandlerLibrary
Imports System.Text
Imports System.Data.OleDb
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.InterfacesWin
Imports CommonLibrary.clsGlobalVariables
Imports CommonLibrary.clsConstants
Imports CommonLibrary.clsGlobalVariables.eFieldTypes
Imports CommonLibrary.clsGlobalVariables.eMessageType
Imports Print_Preview

''' <summary>
''' Holds one invoice's loaded data and its running pagination position. PrintDocument is meant to
''' run once per instance, because the page number and line counter it relies on are not reset
''' there; only the page list is cleared.
''' </summary>
Public Class clsSalesOrderPrint
    Implements IDisposable

    ''' <summary>
    ''' Raised by PrintBatchInvoices once per invoice, after that invoice's pages have been queued,
    ''' so a caller can track progress through the batch.
    ''' </summary>
    Public Event InvoicePrinted(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Height budget shared by header, lines and footer. 210 is only the starting value; GetHeader
    ''' replaces it when the DocumentHeader template carries a page height in its NumField2.
    ''' </summary>
    Private _decPageHeight As Decimal = 210
    ''' <summary>
    ''' Active template set that GetReportXML reads from, keyed by template Code. The constructor
    ''' points it at the standard, credit-note or alternative set.
    ''' </summary>
    Private _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Newest LastUpdated among the standard templates, compared through IsUpdatedSince to decide
    ''' whether the standard set must be reloaded.
    ''' </summary>
    Private _dteLastUpdated As DateTime
    Private _dtsMessages As DataSet
    Private _dtsGenericMessages As DataSet
    ''' <summary>
    ''' Language the standard templates and translations were loaded for; a different current
    ''' language forces them to load again.
    ''' </summary>
    Private _lCurrentLanguageID As Object
    Private _sReprint As String
    Private _sTaxInvoice As String
    Private _sAdjustmentNote As String
    ''' <summary>
    ''' ID of the INVOICE_RECORD_TYPE parameter for credit notes. It is compared with the invoice's
    ''' Type_InvCred to switch titles and labels between invoice and adjustment note.
    ''' </summary>
    Private _lCreditNoteTypeID As Long
    Private _sCreditNo As String
    Private _sCreditReason As String
    Private _sInvoiceNo As String
    Private _sIntOrderNo As String
    Private _sInvoiceRef As String
    ''' <summary>
    ''' Cache of TAX parameters keyed by a line's tax ID (NumField8), filled in GetLines so each tax
    ''' code is fetched from the parameters only once per instance.
    ''' </summary>
    Private _hstTax As Hashtable
    ''' <summary>
    ''' Customer product codes and descriptions keyed by product ID. LoadCustomerProductDescription
    ''' replaces the whole table each time it runs.
    ''' </summary>
    Private _hstCustProdDesc As New Hashtable
    Private _typDefaultValueVar_POS As clsDefaultValueVar
    Private _typDefaultValueVar_SO As clsDefaultValueVar
    Private _typDefaultValueVar_INV As clsDefaultValueVar
    Private _hstStandardFormats As Hashtable
    Private _hstAlternativeFormats As Hashtable
    ''' <summary>
    ''' Newest LastUpdated of the alternative or credit-note set last loaded; used by IsUpdatedSince
    ''' checks on that set.
    ''' </summary>
    Private _dteAltLastUpdated As DateTime
    Private _lAltCurrentLanguageID As Long
    ''' <summary>
    ''' Field parameter naming what links a customer to an alternative format; fetched once and
    ''' reused by GetAlternatePrintFormat.
    ''' </summary>
    Private _typPrintField As cls_Param
    Private _typAltFormatLink As cls_Param
    Private _typAltFormat As cls_Param
    ''' <summary>
    ''' Last custom group ID used to look up the format link, kept so the link is fetched again only
    ''' when the group changes.
    ''' </summary>
    Private _lAltFieldID As Long
    ''' <summary>
    ''' Last alternative format ID taken from the link row, kept so the format parameter is fetched
    ''' again only when it changes.
    ''' </summary>
    Private _lAltFormatID As Long
    ''' <summary>
    ''' Name of the alternative or credit-note parameter set last loaded; empty until one is, which
    ''' makes the first comparison in the constructor load it.
    ''' </summary>
    Private _sFormatName As String = ""

    ' Set at class creation
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    ''' <summary>
    ''' Dangerous-goods product rows for the sales order, built by GetProducts. Nothing after a
    ''' query error, which GetProductDGLines treats as having no dangerous-goods data.
    ''' </summary>
    Private _dtvProducts As DataView

    ' Set when invoice print started
    Private _stbCurrentPage As New StringBuilder
    ''' <summary>
    ''' Finished pages in print order; returned by PrintDocument and extended by MakeMultipleCopies.
    ''' </summary>
    Private _sPages() As String
    Private _iPageNumber As Integer
    Private _iLineCounter As Integer 'current line attempting to print
    ''' <summary>
    ''' Position within the current line's batch sublines. It is kept when a page break falls inside
    ''' them and reset to 0 once every batch row is out.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Running number shown as %LineNo% when zero-quantity lines are filtered out; it is the
    ''' position after filtering plus one.
    ''' </summary>
    Private _iSelectedLineCount As Integer = 0
    ''' <summary>
    ''' Set by the line, notes, batch and instruction routines when something did not fit.
    ''' PrintDocument starts another page while it is True, and GetFooter picks the page footer
    ''' instead of the document footer.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' True when the current line's main detail is already on an earlier page, so the next call
    ''' prints only what is left of that line.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Marks that the current line's customer product description is placed, so a page break later
    ''' in the same line does not print it twice.
    ''' </summary>
    Private _bCustProdDescDone As Boolean
    ''' <summary>
    ''' Marks that the current line's dangerous-goods block is placed, for the same reason.
    ''' </summary>
    Private _bProductDGDone As Boolean
    ''' <summary>
    ''' Nothing until the instructions first overflow a page; afterwards it holds the instruction
    ''' text still to be printed on the next page.
    ''' </summary>
    Private _sRemainingInstructions As String = Nothing
    ''' <summary>
    ''' Height already used on the current page; GetLines starts its Y positions from it and
    ''' GetInstructionsLine positions its section with it.
    ''' </summary>
    Private _iCurrPageHeight As Integer

    Private _typInvoice As cls_FMS_InvoiceHeader
    Private _typCustAddress As New cls_Address
    Private _typDestAddress As New cls_Address
    ''' <summary>
    ''' Code of the sales order's destination, filled by the constructor for %DestCode%; empty when
    ''' the order has no destination.
    ''' </summary>
    Private _sDestCode As String = ""

    ''' <summary>
    ''' Images referenced by the pages, filled by GetPrintingImages and the signature step after
    ''' pagination.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    Private _typBankAccount As cls_FMS_BankAccount
    Private _sTerms As String
    Private _sTermsDesc As String
    Private _typDebtor As New cls_Debtor
    Private _typDebtorDelivRun As cls_DeliveryRun
    ''' <summary>
    ''' Notes of the current line still to print after a page break; GetLines prints them instead of
    ''' the line's full notes when the line is continued.
    ''' </summary>
    Private _sRemainingNotes As String
    ''' <summary>
    ''' Delivery date shown as %DateWanted%: the order's delivery date, or invoice DateField2 when
    ''' the order has none.
    ''' </summary>
    Private _dteDateWanted As DateTime
    Private _typSalesOrder As cls_SalesOrder
    Private _typEmployee As cls_Employee
    Private _sRoundingChargeDesc As String
    Private _bSO_VehicleOn As Boolean
    Private _dtsAgeings As DataSet

    ''' <summary>
    ''' Item and quantity totals summed in the constructor over inventory lines only and printed in
    ''' the footer.
    ''' </summary>
    Private _decTotalItems As Decimal
    Private _decTotalQtyOrdered As Decimal = 0
    Private _decTotalQtyShipped As Decimal = 0
    Private _decTotalCartons As Decimal = 0
    ''' <summary>
    ''' Amount still owing on this invoice, set by GetInvoiceBalance and used by GetFooter for
    ''' outstanding and received figures.
    ''' </summary>
    Private _decInvoiceCurrentBalance As Decimal

    ''' <summary>
    ''' Returns the field itself, so PrintBatchInvoices reads the very entries this instance
    ''' collected while paginating.
    ''' </summary>
    Public ReadOnly Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

    ''' <summary>
    ''' Exports one invoice as PDF through a fresh, fully loaded instance. When folder and file name
    ''' join to a non-empty path, PrintDocument writes the file and the returned stream stays empty.
    ''' When they are both empty the PDF goes into the stream, and an empty result returns Nothing.
    ''' Any error is reported and also returns Nothing.
    ''' </summary>
    Public Function PrintInvoicePDF(lInvoiceID As Long, ByVal sPdfOutputFolder As String, sFilename As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing) As MemoryStream
        Dim sPdfStream As New MemoryStream
        Try
            ' The invoice is read from the database only when the caller has not passed one in.
            If typInvoice Is Nothing Then
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            End If
            Dim clsPrint As New clsSalesOrderPrint(typInvoice, typConnection)
            ' Preview is off, so PrintDocument picks the PDF file when the joined path is
            ' non-empty and otherwise writes into the stream passed by reference.
            clsPrint.PrintDocument(False, , sPdfOutputFolder & sFilename, sPdfStream)
            ' Both operands are always evaluated here; the result is Nothing only when there was
            ' no file path and the stream received nothing.
            If sPdfStream.Length = 0 And sPdfOutputFolder & sFilename = "" Then
                sPdfStream = Nothing
            End If
            clsPrint.Dispose()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sPdfStream = Nothing
        End Try
        Return sPdfStream
    End Function

    ''' <summary>
    ''' Shows the invoice on screen through a fresh instance. When printer settings are given, it
    ''' prints straight to them with no preview.
    ''' </summary>
    Public Sub PrintInvoice(ByVal lInvoiceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing, Optional ByVal pstPrinterSettings As PrinterSettings = Nothing)
        Try
            If typInvoice Is Nothing Then
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            End If
            ' The loaded instance does the work; this object is used only as the place the call is
            ' made from.
            Dim clsPrint As New clsSalesOrderPrint(typInvoice, typConnection)
            If pstPrinterSettings IsNot Nothing Then
                clsPrint.PrintDocument(False, pstPrinterSettings)
            Else
                clsPrint.PrintDocument(True)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints many invoices as a few print jobs. After one printer dialog, each invoice is
    ''' paginated by its own instance and its pages are appended to a shared array. That array is
    ''' sent as one job whenever it reaches MaxPagePerPrintJob pages. With a limit of 10 and
    ''' invoices of 4, 4 and 3 pages, the third invoice brings the total to 11, all 11 go out
    ''' together and the array is cleared. Only the dictionary keys are used.
    ''' </summary>
    Public Sub PrintBatchInvoices(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As ProgressBar, _
            ByVal lblProgress As Label, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            ' Image table shared by every job; each invoice's images are merged in, and a later
            ' invoice overwrites any key already present.
            Dim hstImages As New Hashtable
            Dim prtPrintDoc As New System.Drawing.Printing.PrinterSettings
            Dim prvPrintPreview As New Print_Preview.PrintPreview(False)
            Dim defMaxPagePerPrintJob As New clsDefaultValueVar(typConnection, "PRINTING")
            ' Cancelling the dialog ends the batch before any invoice is loaded or marked printed.
            If prvPrintPreview.ShowPrintDialog(prtPrintDoc) <> System.Windows.Forms.DialogResult.OK Then Exit Sub

            ' Val turns an unset or non-numeric MaxPagePerPrintJob into 0, which falls back to 10
            ' pages per job.
            Dim iMaxPagePerPrintJob As Integer = Val(defMaxPagePerPrintJob.GetValue("MaxPagePerPrintJob", EnumReturnValue.Value))
            If iMaxPagePerPrintJob = 0 Then iMaxPagePerPrintJob = 10
            ' Starts as an empty array so the length arithmetic below works for the first invoice.
            Dim sPages() As String = {}

            Dim lBeforeArrayLength As Integer
            Dim iValueCount As Integer
            Dim lIdx As Integer
            Dim i As Integer = 0
            prgProgress.Value = 0
            prgProgress.Maximum = dicInvoiceIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0" & " / " & dicInvoiceIDs.Count
            For Each lInvoiceID As Long In dicInvoiceIDs.Keys

                Dim typInvoice As cls_FMS_InvoiceHeader = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
                Dim clsPrint As New clsSalesOrderPrint(typInvoice, typConnection)

                ' With preview off and no PDF path, stream or printer settings, PrintDocument
                ' paginates and returns the pages without sending them anywhere, leaving the
                ' sending to this loop. It still marks the invoice printed.
                Dim sInvoicePages() As String = clsPrint.PrintDocument(False, Nothing)

                'Check images
                Dim hstLoopImages As Hashtable = clsPrint.Images
                Dim sKey As String
                If hstImages Is Nothing Then
                    hstImages = hstLoopImages
                Else
                    For Each sKey In hstLoopImages.Keys
                        hstImages(sKey) = hstLoopImages(sKey)
                    Next
                End If

                i = i + 1

                ' Grows the array by this invoice's page count. The new upper bound is old length
                ' plus new count minus one, so 3 pages held and 2 added give bound 4 and length 5.
                ' An empty page array from a failed invoice leaves the length unchanged.
                lBeforeArrayLength = sPages.Length
                ReDim Preserve sPages(0 To (sPages.Length + (sInvoicePages.Length - 1)))
                For lIdx = 0 To sInvoicePages.Length - 1
                    sPages(lBeforeArrayLength + lIdx) = sInvoicePages(lIdx)
                Next

                ' The check runs after whole invoices, so one job can exceed the limit but an
                ' invoice is never split across jobs.
                If sPages.Length >= iMaxPagePerPrintJob Then
                    ' Full jobs are sent without the application object, unlike the final job
                    ' after the loop.
                    prvPrintPreview.PrintToPrinter(sPages, Nothing, prtPrintDoc, hstImages)

                    ' With errors suppressed, the preview component keeps the exception instead of
                    ' showing it. Here it is logged and cleared so the next job does not report
                    ' the same error again.
                    If PrintPreview.SuppressErrors AndAlso PrintPreview.ErrorException IsNot Nothing Then
                        typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name(), PrintPreview.ErrorException.ToString)
                        PrintPreview.ErrorException = Nothing
                    End If

                    ' An upper bound of -1 leaves an empty array for the next job.
                    ReDim sPages(-1)
                End If


                prgProgress.Increment(1)
                iValueCount += 1
                lblProgress.Text = iValueCount & " / " & dicInvoiceIDs.Count
                ' Lets the form repaint the progress bar and label during the long loop.
                Application.DoEvents()

                RaiseEvent InvoicePrinted(Me, New EventArgs())

            Next
            ' Forces the bar to full even if the increments fell short.
            prgProgress.Value = prgProgress.Maximum

            ' Sends whatever remains below the job size; skipped when the last flush already
            ' emptied the array.
            If sPages.Length > 0 Then
                prvPrintPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, prtPrintDoc, hstImages)

                If PrintPreview.SuppressErrors AndAlso PrintPreview.ErrorException IsNot Nothing Then
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name(), PrintPreview.ErrorException.ToString)
                    PrintPreview.ErrorException = Nothing
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Same batching as the overload above, for the LANTAVIA_DX progress bar and label. The two
    ''' bodies are line-for-line alike, so a change to one should be made in the other.
    ''' </summary>
    Public Sub PrintBatchInvoices(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar, _
            ByVal lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim hstImages As New Hashtable
            Dim prtPrintDoc As New System.Drawing.Printing.PrinterSettings
            Dim prvPrintPreview As New Print_Preview.PrintPreview(False)
            Dim defMaxPagePerPrintJob As New clsDefaultValueVar(typConnection, "PRINTING")
            If prvPrintPreview.ShowPrintDialog(prtPrintDoc) <> System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If

            ' As above, an unset or non-numeric limit becomes 10 pages per job.
            Dim iMaxPagePerPrintJob As Integer = Val(defMaxPagePerPrintJob.GetValue("MaxPagePerPrintJob", EnumReturnValue.Value))
            If iMaxPagePerPrintJob = 0 Then iMaxPagePerPrintJob = 10
            Dim sPages() As String = {}

            Dim lBeforeArrayLength As Integer
            Dim iValueCount As Integer
            Dim lIdx As Integer
            Dim i As Integer = 0
            prgProgress.Value = 0
            prgProgress.Maximum = dicInvoiceIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0" & " / " & dicInvoiceIDs.Count
            For Each lInvoiceID As Long In dicInvoiceIDs.Keys

                Dim typInvoice As cls_FMS_InvoiceHeader = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
                Dim clsPrint As New clsSalesOrderPrint(typInvoice, typConnection)

                Dim sInvoicePages() As String = clsPrint.PrintDocument(False, Nothing)

                'Check images
                Dim hstLoopImages As Hashtable = clsPrint.Images
                Dim sKey As String
                If hstImages Is Nothing Then
                    hstImages = hstLoopImages
                Else
                    For Each sKey In hstLoopImages.Keys
                        hstImages(sKey) = hstLoopImages(sKey)
                    Next
                End If

                i = i + 1

                lBeforeArrayLength = sPages.Length
                ' Same growth rule as the other overload: the upper bound becomes old length plus
                ' this invoice's page count minus one.
                ReDim Preserve sPages(0 To (sPages.Length + (sInvoicePages.Length - 1)))
                For lIdx = 0 To sInvoicePages.Length - 1
                    sPages(lBeforeArrayLength + lIdx) = sInvoicePages(lIdx)
                Next

                If sPages.Length >= iMaxPagePerPrintJob Then
                    prvPrintPreview.PrintToPrinter(sPages, Nothing, prtPrintDoc, hstImages)

                    If PrintPreview.SuppressErrors AndAlso PrintPreview.ErrorException IsNot Nothing Then
                        typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name(), PrintPreview.ErrorException.ToString)
                        PrintPreview.ErrorException = Nothing
                    End If

                    ' Clears the array after each full job so pages are never sent twice.
                    ReDim sPages(-1)
                End If


                prgProgress.Increment(1)
                iValueCount += 1
                lblProgress.Text = iValueCount & " / " & dicInvoiceIDs.Count
                Application.DoEvents()

                RaiseEvent InvoicePrinted(Me, New EventArgs())

            Next
            prgProgress.Value = prgProgress.Maximum

            ' Final partial job, sent with the application object.
            If sPages.Length > 0 Then
                prvPrintPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, prtPrintDoc, hstImages)

                If PrintPreview.SuppressErrors AndAlso PrintPreview.ErrorException IsNot Nothing Then
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name(), PrintPreview.ErrorException.ToString)
                    PrintPreview.ErrorException = Nothing
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Sub
        End Try
    End Sub

    ' Get and set the last updated date so that changes in parameters can be handled correctly
    Private Function LoadFormats(ByVal sParamName As String, ByRef dteLastUpdated As DateTime, ByRef lCurrentLanguageID As Long) As Hashtable
        ' Reads every row of the named parameter set into a table keyed by its Code column, so
        ' GetReportXML can find each template by name. dteLastUpdated receives the newest
        ' LastUpdated by sorting descending and taking the first row. For an empty set the table
        ' stays empty and the date keeps its old value. The language ID is recorded even when
        ' loading fails, so the caller's cache check then matches the current language.
        Dim hstFormats As New Hashtable
        Try
            clsCommonFunctions.DebugWriteline("Formats:" & sParamName)
            Dim dtsFormats As DataSet = _typConnection.prmParameters.GetParamDataset(sParamName, True, False)
            ' Rows are read only when DatasetIsEmpty returns 0; -1 is reported as an error, and
            ' any other result leaves the table empty.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsFormats)
                Case 0
                    hstFormats = New Hashtable
                    Dim lIdx As Integer
                    For lIdx = 0 To dtsFormats.Tables(0).Rows.Count - 1
                        Dim sFormat As cls_Param = _typConnection.prmParameters.PopulateParam(dtsFormats, lIdx)
                        ' A later row with the same Code replaces an earlier one, so each template
                        ' name maps to a single parameter.
                        hstFormats(dtsFormats.Tables(0).Rows(lIdx)("Code")) = sFormat
                    Next
                    Dim dvwFormats As New DataView(dtsFormats.Tables(0))
                    dvwFormats.Sort = "LastUpdated DESC"
                    'Get the last updated date
                    dteLastUpdated = dvwFormats(0)("LastUpdated")
                Case -1
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            lCurrentLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return hstFormats
    End Function

    ''' <summary>
    ''' Chooses the template set for the customer when an alternative print field is configured. The
    ''' field parameter's Code says what links customer to format; only CUSTGROUP is handled,
    ''' through the debtor's custom group. The group finds an ALT_SO_INVOICE_FORMAT_LINK row, whose
    ''' NumField2 names an ALT_SO_INVOICE_FORMATS row, whose TextField1 is the parameter set to
    ''' load. A zero ID, an empty name or an empty load at any step falls back to the standard
    ''' formats.
    ''' </summary>
    Private Function GetAlternatePrintFormat(ByVal lAltPrintFieldID As Long) As Hashtable
        Dim bLoadRequired As Boolean = False
        Dim lAltFieldID As Long
        Try
            ' If any failure at any point, return standard format
            If lAltPrintFieldID = 0 Then
                Return _hstStandardFormats
            Else
                ' Get the alternative print format parameters
                If _typPrintField Is Nothing Then
                    ' Fetched once per instance and reused on later calls.
                    _typPrintField = _typConnection.prmParameters.GetParamClass("FIELD_NAMES", lAltPrintFieldID)
                End If

                ' Call case based on field type
                Select Case _typPrintField.Code
                    Case "CUSTGROUP"
                        ' Get the link parameter
                        lAltFieldID = _typDebtor.CustomGroupID
                    Case Else
                        Return _hstStandardFormats
                End Select

                If lAltFieldID = 0 Then
                    ' The link field is undefined, return the standard format
                    Return _hstStandardFormats
                End If

                ' Check if the link changed
                If lAltFieldID = _lAltFieldID Then
                    bLoadRequired = True
                Else
                    _lAltFieldID = lAltFieldID
                    _typAltFormatLink = _typConnection.prmParameters.GetParamClass("ALT_SO_INVOICE_FORMAT_LINK", SearchParam_SortByTypes.Parm_Numfield_1, lAltFieldID)
                End If

                If _typAltFormatLink.ID = 0 Then
                    ' The link is invalid, return the standard format
                    Return _hstStandardFormats
                Else
                    ' Check if the alt format changed
                    If _typAltFormatLink.NumField2 = _lAltFormatID Then
                        bLoadRequired = True
                    Else
                        _lAltFormatID = _typAltFormatLink.NumField2
                        _typAltFormat = _typConnection.prmParameters.GetParamClass("ALT_SO_INVOICE_FORMATS", _lAltFormatID)
                    End If
                End If

                If _typAltFormat.ID = 0 Or _typAltFormat.TextField1 = "" Then
                    ' The link is invalid, return the standard format
                    Return _hstStandardFormats
                Else
                    ' Check if the format changed
                    If _sFormatName = _typAltFormat.TextField1 Then
                        bLoadRequired = True
                    Else
                        _sFormatName = _typAltFormat.TextField1
                    End If
                End If

                ' Load alternate formats if required
                If Not bLoadRequired Or _hstAlternativeFormats Is Nothing Or _lAltCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                    _hstAlternativeFormats = LoadFormats(_sFormatName, _dteAltLastUpdated, _lAltCurrentLanguageID)
                Else
                    If clsCommonFunctions.IsUpdatedSince(_dteAltLastUpdated, _sFormatName, _typConnection) Then
                        ' reload formats if they have changed
                        _hstAlternativeFormats = LoadFormats(_sFormatName, _dteAltLastUpdated, _lAltCurrentLanguageID)
                    End If
                End If

                ' An alternative set with no rows would leave every template missing, so the
                ' standard set is used instead.
                If _hstAlternativeFormats.Count = 0 Then
                    ' The link is invalid, return the standard format
                    Return _hstStandardFormats
                End If

                Return _hstAlternativeFormats
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' An instance made this way has no invoice loaded. It can run PrintInvoice, PrintInvoicePDF
    ''' and PrintBatchInvoices, which build their own loaded instance per invoice.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Loads everything the page routines read. First come the sales order and its lines (from
    ''' invoice NumField1), quantity totals, employee, company, bank account, addresses,
    ''' dangerous-goods products, debtor, delivery run and terms. Then come templates, messages,
    ''' translations, default-value sets, the format choice, credit-note type, rounding description,
    ''' vehicle flag, ageings and the invoice balance. The debtor is read before the format choice
    ''' because the alternative lookup uses its custom group. Any exception is reported and leaves
    ''' later fields unset.
    ''' </summary>
    Public Sub New(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        MyBase.New()
        Try
            Dim clsSender As New clsSenderReceiver
            Dim lInvOrderID As Long = typInvoice.NumField1
            _typConnection = typConnection
            _typSalesOrder = clsSalesOrder.GetSalesOrder(lInvOrderID, typConnection, True)

            'GET Destination Code used in Delivery Distribution
            If _typSalesOrder.DestinationID > 0 Then
                With _typSalesOrder
                    clsSender.GetDetails(.DestinationID, _sDestCode, "", "", "", AdvancedTextBox.eSearchField.Code, _typConnection.chlHandler)
                End With
            End If

            ' Order lines are read fresh here; GetLines later pairs them with invoice lines by
            ' position.
            _typSalesOrder.SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(lInvOrderID, typConnection, False)

            Dim lineOrderQty As cls_SalesOrderLine
            For Each lineOrderQty In _typSalesOrder.SalesOrderLines
                ' Only lines flagged as inventory in both NonInventory fields count toward the
                ' totals. For example, two stock lines shipping 5 and 3 give 8 items and 8
                ' shipped.
                If lineOrderQty._NonInventory = YesNoType.No And lineOrderQty.NonInventory = YesNoType.No Then
                    _decTotalItems += lineOrderQty.QtyShipped
                    _decTotalQtyOrdered += lineOrderQty.QtyOrdered
                    _decTotalQtyShipped += lineOrderQty.QtyShipped
                End If
            Next
            _decTotalCartons = _typSalesOrder.TotalCartons

            _typEmployee = clsEmployee.GetEmployee(_typSalesOrder.EmployeeID, typConnection)
            _typInvoice = typInvoice
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(_typConnection)
            _typBankAccount = clsBankAccount.GetFMS_BankAccount(_typCompanyInfo.BankAccountID, _typConnection)
            clsAddress.GetAddress(_typConnection, typInvoice.CustAddrID, _typCustAddress)
            clsAddress.GetAddress(_typConnection, typInvoice.ReceiverAddrID, _typDestAddress)
            GetProducts(typInvoice.NumField1)

            _typDebtor = clsDebtor.GetDebtor(_typInvoice.CustID, _typConnection, True, False)
            _typDebtorDelivRun = clsDeliveryRun.GetDeliveryRun(_typDebtor.DeliveryRunID, _typConnection)

            _sTerms = _typConnection.prmParameters.GetParamID("TRADING_TERMS", SearchParam_Types.Parm_Code, _typDebtor.TermsID, SearchParam_SortByTypes.Parm_Code)
            _sTermsDesc = _typConnection.prmParameters.GetParamID("TRADING_TERMS", SearchParam_Types.Parm_Code, _typDebtor.TermsID, SearchParam_SortByTypes.Parm_Description)

            _dteDateWanted = _typSalesOrder.DeliveryDate
            ' A DateTime whose year is 1 is the unset default, so the invoice's DateField2 is used
            ' instead.
            If _dteDateWanted.Year = 1 Then
                _dteDateWanted = _typInvoice.DateField2
            End If

            ' On a new instance nothing is cached, so templates, messages and translations load
            ' here. The Else branch only reloads standard templates that changed after the cached
            ' date.
            If _hstStandardFormats Is Nothing Or _lCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                ' Get invoice formats to print
                _hstStandardFormats = LoadFormats("SALES_ORD_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)

                ' Get messages to print on the invoice
                _dtsMessages = _typConnection.prmParameters.GetParamDataset("INVOICE_MESSAGE", True, True)
                If _typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = -1 Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                'Get generic line messages to print on the invoice
                _dtsGenericMessages = _typConnection.prmParameters.GetParamDataset("GENERIC_LINE_MESSAGE", True, True)
                If _typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = -1 Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                ' Get translations to use on the invoice rather than doing multiple database hits
                _sReprint = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Parm_Description, "Reprint", SearchParam_SortByTypes.Parm_Description)
                _sTaxInvoice = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Parm_Description, "TAX INVOICE", SearchParam_SortByTypes.Parm_Description)
                _sAdjustmentNote = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Parm_Description, "ADJUSTMENT NOTE", SearchParam_SortByTypes.Parm_Description)
                _sCreditNo = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Parm_Description, "Credit No", SearchParam_SortByTypes.Parm_Description)
                _sInvoiceNo = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Parm_Description, "Invoice No", SearchParam_SortByTypes.Parm_Description)
                _sIntOrderNo = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Parm_Description, "Int. Order No", SearchParam_SortByTypes.Parm_Description)
                _sInvoiceRef = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Parm_Description, "Invoice Ref", SearchParam_SortByTypes.Parm_Description)
                _sCreditReason = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Parm_Description, "Credit Reason", SearchParam_SortByTypes.Parm_Description)

                ' The tax cache starts empty; GetLines fills it as tax codes are met.
                _hstTax = New Hashtable
            Else
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "SALES_ORD_PRINT_FORMAT", typConnection) Then
                    ' reload formats if they have changed
                    _hstStandardFormats = LoadFormats("SALES_ORD_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
                End If
            End If

            ' Each default-value set is created once and then read by the constructor and the page
            ' routines.
            If _typDefaultValueVar_SO Is Nothing Then
                _typDefaultValueVar_SO = New clsDefaultValueVar(_typConnection, "SALES_ORDER")
            End If
            If _typDefaultValueVar_POS Is Nothing Then
                _typDefaultValueVar_POS = New clsDefaultValueVar(_typConnection, "POS")
            End If
            If _typDefaultValueVar_INV Is Nothing Then
                _typDefaultValueVar_INV = New clsDefaultValueVar(_typConnection, "INVOICE")
            End If

            ' When credit notes have their own layout and this order is a credit note,
            ' SALES_CREDIT_PRINT_FORMAT becomes the active set. It is loaded when the remembered
            ' format name differs, when it changed after the cached date, or when the language
            ' changed. The name is then remembered for the next check.
            If _typDefaultValueVar_SO.GetValue_DefaultValue("USE_ALT_CREDIT_NOTE_FORMAT") = clsYesNoVar.Yes(_typConnection) And _typSalesOrder.IsCreditNote = YesNoType.Yes Then
                Dim sFormatName As String = "SALES_CREDIT_PRINT_FORMAT"
                If _sFormatName <> sFormatName OrElse clsCommonFunctions.IsUpdatedSince(_dteAltLastUpdated, _sFormatName, typConnection) Then
                    ' reload formats if they have changed
                    _hstPrintFormats = LoadFormats(sFormatName, _dteAltLastUpdated, _lAltCurrentLanguageID)
                ElseIf _lCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                    _hstPrintFormats = LoadFormats(sFormatName, _dteAltLastUpdated, _lAltCurrentLanguageID)
                End If
                _sFormatName = sFormatName
            Else
                ' Val turns an unset or non-numeric ALT_PRINT_FIELD into 0, which keeps the
                ' standard formats.
                Dim lAltPrintFieldID As Long = Val(_typDefaultValueVar_SO.GetValue("ALT_PRINT_FIELD", EnumReturnValue.Value))
                If lAltPrintFieldID > 0 Then
                    'Get the alternative format required
                    _hstPrintFormats = GetAlternatePrintFormat(lAltPrintFieldID)
                Else
                    _hstPrintFormats = _hstStandardFormats
                End If
            End If

            ' The parameter whose NumField1 is the credit-note record type gives the ID that
            ' GetHeader compares with Type_InvCred.
            If _lCreditNoteTypeID = 0 Then
                _lCreditNoteTypeID = Val(_typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.Parm_Numfield_1, eInvoiceRecordType.CreditNote, SearchParam_SortByTypes.Parm_ID))
            End If

            ' An unset rounding account is looked up as -1 rather than 0.
            Dim lRoundingAcc As Long = Val(_typDefaultValueVar_POS.GetValue("GLACCOUNT_ROUNDING", EnumReturnValue.Value))
            If lRoundingAcc = 0 Then
                lRoundingAcc = -1
            End If
            ' GetLines leaves out of the line detail any invoice line whose description equals
            ' this rounding charge description.
            _sRoundingChargeDesc = _typConnection.prmParameters.GetParamID("SALES_EXTRA_CHARGES", SearchParam_Types.Parm_Code, lRoundingAcc, SearchParam_SortByTypes.Parm_Description)

            ' True when SO_VEHICLE holds the ID of the Yes value; GetHeader then fills vehicle
            ' placeholders from the order's fleet record.
            _bSO_VehicleOn = (Val(_typDefaultValueVar_SO.GetValue("SO_VEHICLE", EnumReturnValue.Value)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID))
            ' Ageings are read for the customer using the current year and month as a six-digit
            ' period. Otherwise _dtsAgeings is left unset.
            If _typDefaultValueVar_SO.GetValue_DefaultValue("PRINT_AGING_ON_INVOICE") = clsYesNoVar.Yes(typConnection) Then
                _dtsAgeings = clsDebtorTransaction.GetAgeings(typInvoice.CustID, Now().ToString("yyyyMM"), False, _typConnection)
            End If

            ' Runs last because it reads the invoice's ID, totals and status, all set above.
            GetInvoiceBalance()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets _decInvoiceCurrentBalance, which GetFooter prints as outstanding and subtracts from the
    ''' total to show payments received. For invoices not yet updated, it subtracts the summed cash
    ''' receipts of one status that reference the invoice as pro-forma. For updated invoices, it
    ''' takes the newest debtor-transaction closing balance. An invoice linked through
    ''' CreditNotesInvoiceID is shown as 0. With no transaction row the balance keeps its default of
    ''' 0.
    ''' </summary>
    Private Sub GetInvoiceBalance()
        Try
            Dim ssql As String = ""
            'If invoice is not updated then get the Total received amount from the FMSCashReceiptHeader
            'but if invoice is updated then check in debtor transaction 
            'if Invoice bal is not 0 then account and invoice is not paid in full
            If _typInvoice.InvoiceUpdated = YesNoType.No Then
                ssql = "SELECT SUM(TotalAmount) AS TotalReceived FROM FMS_CashReceiptsHeader "
                ssql = ssql & "WHERE ProFormaInvoiceID = " & _typInvoice.ID
                ' Only receipts in the status looked up from CASH_RECEIPT_STATUS are summed;
                ' receipts in other statuses do not reduce the balance.
                ssql &= " AND StatusID = " & clsParamVar.GetID(_typConnection, "CASH_RECEIPT_STATUS", 0, ReturnTypes.NumField1, False)

                Dim dtsCurrentBalance As DataSet = _typConnection.dbcConnector.GetDataSet(ssql)
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsCurrentBalance)
                    Case -1
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case Else
                        ' A NULL sum, meaning no matching receipts, leaves the whole total
                        ' outstanding. Otherwise it is total minus received; for example, 100
                        ' minus 40 gives 60.
                        If Not IsDBNull(dtsCurrentBalance.Tables(0).Rows(0).Item("TotalReceived")) Then
                            _decInvoiceCurrentBalance = CDec(dtsCurrentBalance.Tables(0).Rows(0).Item("TotalReceived"))
                            _decInvoiceCurrentBalance = _typInvoice.TotalAmount - _decInvoiceCurrentBalance
                        Else
                            _decInvoiceCurrentBalance = _typInvoice.TotalAmount
                        End If
                End Select
            Else
                If _typInvoice.CreditNotesInvoiceID > 0 Then
                    _decInvoiceCurrentBalance = 0
                Else
                    Dim lDocType As Integer
                    ' TOP 1 with RecordDate DESC, ID DESC takes the newest transaction for this
                    ' document, the higher ID winning when dates are equal.
                    ssql = "SELECT TOP 1 ClosingBalanceAmount FROM FMS_DebtorTransaction WHERE DocumentTypeID = "
                    ' The invoice's record type decides whether the transaction is found under the
                    ' credit or the debtor-invoice document reference type.
                    lDocType = clsParamVar.GetEnum(_typConnection, "INVOICE_RECORD_TYPE", _typInvoice.Type_InvCred, ReturnTypes.NumField1, False)
                    If lDocType = eInvoiceRecordType.CreditNote Then
                        ssql &= clsParamVar.GetID(_typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Credit, ReturnTypes.NumField1, False)
                    Else
                        ssql &= clsParamVar.GetID(_typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ReturnTypes.NumField1, False)
                    End If
                    ssql &= " AND DocumentReferenceID = " & _typInvoice.ID
                    ssql &= " ORDER BY RecordDate DESC, ID DESC"
                    Dim dtsCurrentBalance As DataSet = _typConnection.dbcConnector.GetDataSet(ssql)
                    Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsCurrentBalance)
                        Case -1
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' Only a result that DatasetIsEmpty reports as having rows is read; an
                        ' empty result leaves the balance at 0.
                        Case 0
                            _decInvoiceCurrentBalance = CDec(dtsCurrentBalance.Tables(0).Rows(0).Item("ClosingBalanceAmount"))
                    End Select
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Paginates the invoice into page strings and sends them to one output. Preview is used when
    ''' bPreview is True. Otherwise it writes a PDF file if sPDFPath is set, else the stream if one
    ''' is given, else prints to the printer settings if given, else sends nothing, which is how
    ''' batch printing collects pages. It returns the pages, an empty array after an error, or
    ''' Nothing when the forced print dialog is cancelled.
    ''' </summary>
    Public Function PrintDocument(ByVal bPreview As Boolean, Optional ByVal pstPrinterSettings As PrinterSettings = Nothing, Optional ByVal sPDFPath As String = "", Optional ByRef msStream As MemoryStream = Nothing) As String()
        Try
            Dim iLineHeight As Integer
            Dim sPageHeader As String = ""
            Dim iHeaderHeight As Integer
            Dim iFooterHeight As Integer

            Dim PrintPreview As New Print_Preview.PrintPreview(False)
            ' if instructed to always print then check if there is a default printer
            ' if valid then print to that printer without displaying dialogs to user
            If _typDefaultValueVar_INV.GetValue_DefaultValue("INVOICE_FORCE_PRINT") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                If PrintPreview.ShowPrintDialog(pstPrinterSettings) <> System.Windows.Forms.DialogResult.OK Then
                    Exit Function
                End If
                'copies for non-silent mode are handled in 1 printer driver
                If pstPrinterSettings.Copies > 1 Then _typConnection.chlHandler.MLMsg_Handler("clsManualInvoicePrint_1", MsgBoxStyle.Exclamation)
                pstPrinterSettings.Copies = 1
                bPreview = False
            End If

            ' Clears pages from any earlier run; page number and line position are not reset.
            ReDim _sPages(-1)

            ' Built once and reused on every page. It must come first because GetHeader may
            ' replace _decPageHeight with the template's page height.
            sPageHeader = GetHeader(iHeaderHeight)

            ' Called only to learn the footer height before the first page, and the text is
            ' discarded. _bMoreToCome is still False on a new instance, so the height is that of
            ' DocumentFooter.
            GetFooter(iFooterHeight)

            _bMoreToCome = True

            ' Each pass builds one page: the header, as many lines as fit, the instructions once
            ' all lines are placed, then the footer. GetFooter picks PageFooter with a Continued
            ' text while another page follows, or DocumentFooter on the last page, and updates
            ' iFooterHeight for the next page's budget.
            While _bMoreToCome
                _bMoreToCome = False
                ' Add new page to the end of the array
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1

                ' Add page header
                _stbCurrentPage.Append(sPageHeader)
                _iCurrPageHeight += iHeaderHeight
                iLineHeight = 0
                ' Space for lines is page height minus height used minus footer height, so 210 -
                ' 60 - 30 leaves 120. GetLines sets _bMoreToCome when a line does not fit, which
                ' ends this page.
                _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight))
                _iCurrPageHeight += iLineHeight
                iLineHeight = 0
                ' Instructions are tried only after every line is placed. If they overflow,
                ' GetInstructionsLine sets _bMoreToCome and another page follows, on which
                ' GetLines finds no lines left.
                If Not _bMoreToCome Then
                    _stbCurrentPage.Append(GetInstructionsLine(_decPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If

                ' Add page footer
                _stbCurrentPage.Append(GetFooter(iFooterHeight))
            End While

            ' Copy this last page onto the end of the array 
            ReDim Preserve _sPages(_sPages.Length)
            ' The last page is never stored inside the loop, so the array grows by one here to
            ' take it.
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            Dim i As Integer

            'Run through each page and add Page & No of Pages etc.
            For i = 0 To _sPages.Length - 1
                ' Page totals are known only now, so each page's %PageNo% and %NumPages% are
                ' filled afterwards; with 3 pages the second shows 2 and 3. %INVOICE_ID% receives
                ' the invoice ID on every page.
                _stbCurrentPage = New StringBuilder(_sPages(i))
                _stbCurrentPage.Replace("%PageNo%", i + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _stbCurrentPage.Replace("%INVOICE_ID%", _typInvoice.ID)
                _sPages(i) = _stbCurrentPage.ToString
            Next

            'Get all the images on the page
            clsPrinting.GetPrintingImages(String.Join("", _sPages), _hstImages, _typConnection)
            ' Add the signature to the pdf
            If clsSignatureModule.SignatureModuleInstalled(_typConnection) Then
                ' The signature image is stored under a key built from the invoice ID, matching
                ' the name the pages are expected to reference.
                clsInvoice.SetInvoiceSignature(_typInvoice.ID, _hstImages, "INVOICE_SIGNATURE_" & _typInvoice.ID, _typConnection)
            End If
            ' Copies are made after numbering, so every copy repeats page numbers 1 to N instead
            ' of continuing them.
            MakeMultipleCopies()
            ' The printed flag is written before the document is shown or sent, so it is set even
            ' if the output step later reports an error.
            clsInvoice.UpdatePrintedFlag(_typInvoice.ID, YesNoType.Yes, _typConnection)

            'If applications suppress messages and autoprint is used, use SuppressErrors functionality in printpreview.
            If _typConnection.chlHandler.SuppressMessages Or Not bPreview Then
                ' Errors from the preview component are kept instead of shown when messages are
                ' suppressed or when output is not a preview; they are reported after output
                ' below.
                PrintPreview.SuppressErrors = True
            End If

            If bPreview Then
                ' Super users get editing mode in the preview window.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    PrintPreview.EditingMode = True
                End If

                'Bool for whether or not to force print preview.  IF this value is set to no and you call printpreview you get a print dialog!
                Dim bForcePrintPreview As Boolean = _typDefaultValueVar_POS.GetValue_DefaultValue("USE_PRINT_PREVIEW") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)

                ' And binds tighter than Or, so the preview opens when no printer settings were
                ' passed or when USE_PRINT_PREVIEW forces it.
                If bPreview And pstPrinterSettings Is Nothing Or bForcePrintPreview Then
                    ' Call the print routine
                    Dim typPrintingOptions As New PrintingOptions
                    ' Printing options are read by record type; any other type keeps the new,
                    ' empty PrintingOptions.
                    Select Case clsInvoice.GetInvoiceRecordType_ByTypeID(_typInvoice.Type_InvCred, _typConnection)
                        Case eInvoiceRecordType.Invoice
                            typPrintingOptions = clsPrintingOption.GetDebtorInvoicePrintingOption(_typInvoice.ID, _typConnection)
                        Case eInvoiceRecordType.CreditNote
                            typPrintingOptions = clsPrintingOption.GetDebtorCreditNotesPrintingOption(_typInvoice.ID, _typConnection)
                    End Select

                    PrintPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, typPrintingOptions)
                End If
            Else
                If sPDFPath <> "" Then
                    PrintPreview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                ElseIf msStream IsNot Nothing Then
                    ' The PDF is written into the caller's stream, which PrintInvoicePDF then
                    ' returns.
                    PrintPreview.PrintTo(Print_Preview.EnumExportType.PDF, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, "", msStream, Nothing)
                ElseIf pstPrinterSettings IsNot Nothing Then
                    PrintPreview.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
                End If
            End If
            ' With messages suppressed the kept exception goes to Err_Handler. Otherwise, for
            ' non-preview output with errors suppressed, it is only logged.
            If _typConnection.chlHandler.SuppressMessages And PrintPreview.ErrorException IsNot Nothing Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
            ElseIf Not bPreview And PrintPreview.SuppressErrors And PrintPreview.ErrorException IsNot Nothing Then
                _typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name(), PrintPreview.ErrorException.ToString)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An error discards any pages built so far, so callers receive an empty array.
            ReDim _sPages(-1)
        End Try

        Return _sPages

    End Function

    ''' <summary>
    ''' When MULTIPLE_SO_INVOICE is Yes, repeats the pages once per SO_INVOICE_COPIES row and fills
    ''' %CopyType% on each copy with that row's Description. The last row's copy is written into
    ''' _sPages itself and the others into sourceArray, which are then appended after it. For 2
    ''' pages and rows Customer, Office and File, the result is 6 pages in the order File, Customer,
    ''' Office. With one row only its description is filled in, and with no rows nothing changes.
    ''' </summary>
    Private Sub MakeMultipleCopies()
        Dim i As Integer, j As Integer
        Try
            'Check if more than one copy is to be printed and duplicate the array by the no of copies
            'Correctly label the copies
            'If Multiple copies option is ON then make copies of pages
            Dim iNumberOfCopies As Integer
            Dim iArrayLength As Integer
            Dim iBeforeArrayLength As Integer
            Dim iLoopCopyNo As Integer
            Dim sDescription As String = ""
            ' Jagged array holding one full page array for each copy except the last.
            Dim sourceArray()() As String
            ReDim sourceArray(-1)

            If _typDefaultValueVar_SO.GetValue_DefaultValue("MULTIPLE_SO_INVOICE") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                'Get the Copies to be printed for each invoice
                Dim dtsInvCopies As DataSet = _typConnection.prmParameters.GetParamDataset("SO_INVOICE_COPIES", True, True)
                ' A failed read of the copies set is reported and leaves the pages as a single
                ' copy.
                If _typConnection.dbcConnector.DatasetIsEmpty(dtsInvCopies) = -1 Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
                Else
                    iNumberOfCopies = dtsInvCopies.Tables(0).Rows.Count
                    If iNumberOfCopies = 0 Then
                        iNumberOfCopies = 1
                    End If
                    If iNumberOfCopies > 1 Then
                        ' Holds N-1 copies, each a full copy of the numbered pages taken before
                        ' any %CopyType% is filled.
                        ReDim sourceArray(iNumberOfCopies - 2)
                        For j = 0 To iNumberOfCopies - 2
                            ReDim sourceArray(j)(_sPages.Length - 1)
                            Array.Copy(_sPages, 0, sourceArray(j), 0, _sPages.Length)
                        Next
                    End If
                    For i = 0 To dtsInvCopies.Tables(0).Rows.Count - 1 Step 1
                        iLoopCopyNo = iLoopCopyNo + 1
                        sDescription = dtsInvCopies.Tables(0).Rows(i)("Description").ToString
                        For j = 0 To _sPages.Length - 1 Step 1
                            ' The final copy number edits the original pages in place rather than
                            ' a stored copy.
                            If iLoopCopyNo = iNumberOfCopies Then
                                _stbCurrentPage = New StringBuilder(_sPages(j))
                                _stbCurrentPage.Replace("%CopyType%", sDescription)
                                _sPages(j) = _stbCurrentPage.ToString
                            Else
                                _stbCurrentPage = New StringBuilder(sourceArray(iLoopCopyNo - 1)(j))
                                _stbCurrentPage.Replace("%CopyType%", sDescription)
                                sourceArray(iLoopCopyNo - 1)(j) = _stbCurrentPage.ToString
                            End If
                        Next
                    Next
                    'Add the extra copies appropriately
                    If iNumberOfCopies > 1 Then
                        iBeforeArrayLength = _sPages.Length
                        ' iLoopCopyNo equals the row count here, so the array grows to page count
                        ' times copy count.
                        iArrayLength = iBeforeArrayLength * iLoopCopyNo
                        ReDim Preserve _sPages(0 To (iArrayLength - 1))
                        For i = 0 To sourceArray.Length - 1
                            For j = 0 To iBeforeArrayLength - 1
                                ' Copy i+1 starts after i+1 full sets; with 2 pages,
                                ' sourceArray(1) fills indexes 4 and 5.
                                _sPages(((i + 1) * iBeforeArrayLength) + j) = sourceArray(i)(j)
                            Next
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the DocumentHeader template with company, customer, delivery, order, salesman,
    ''' carrier, terms and vehicle details, and returns it. iSectionHeight receives the template's
    ''' height. Credit notes get the adjustment title and labels, show the original invoice's code
    ''' as the order number and may show a credit reason. Values are HTML-encoded before insertion
    ''' so characters such as &amp; or &lt; do not break the template markup.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim sResult As String = ""

        Try
            Dim stbPageHeader As New StringBuilder
            Dim sDeliveryName As String = ""
            Dim sShipAddress As String = ""
            Dim sCustomerDetails As String = ""

            Dim typBin As New clsBinLocation
            Dim typDeliveryRun As New cls_DeliveryRun
            Dim typChassis As New clsMFGChassis
            Dim typFloorPlan As cls_MFG_FloorPlan
            Dim typEmail As New cls_Email
            Dim typWarehouse As New cls_WMS_Warehouse
            Dim sChassisNo As String = ""
            Dim sChassisNo_Second As String = ""
            Dim sOPSheet As String = ""
            Dim sCompOpsAddress As String = ""
            Dim sCompPostAddress As String = ""
            Dim dteTime As DateTime
            Dim iLineHeight As Integer = 0
            Dim sLine As String = ""

            Dim sSalesmanName As String
            clsCommonFunctions.DebugWriteline("Printformat:" & _sFormatName)

            ' A credit note linked to an invoice whose code is not yet known has that code looked
            ' up now, for %OrderNo% below.
            If _typInvoice._CreditNotesInvoiceCode = "" And _typInvoice.CreditNotesInvoiceID > 0 Then
                Call New clsInvoice().GetDetails(_typInvoice.CreditNotesInvoiceID, _typInvoice._CreditNotesInvoiceCode, "", "", "", AdvancedTextBox.eSearchField.Code, _typConnection.chlHandler)
            End If
            ' A nonzero page height in the template overrides the page height for every page of
            ' this document.
            stbPageHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, iLineHeight))
            If iLineHeight > 0 Then
                _decPageHeight = iLineHeight
            End If
            ' The title follows the record type; whichever of InvoiceTitle and AdjNoteTitle does
            ' not apply is blanked.
            If _typInvoice.Type_InvCred = _lCreditNoteTypeID Then
                stbPageHeader.Replace("%DocumentTitle%", HtmlEncode(_sAdjustmentNote))
                stbPageHeader.Replace("%InvoiceTitle%", HtmlEncode(""))
                stbPageHeader.Replace("%AdjNoteTitle%", HtmlEncode(_sAdjustmentNote))
            Else
                stbPageHeader.Replace("%DocumentTitle%", HtmlEncode(_sTaxInvoice))
                stbPageHeader.Replace("%InvoiceTitle%", HtmlEncode(_sTaxInvoice))
                stbPageHeader.Replace("%AdjNoteTitle%", HtmlEncode(""))
            End If

            ' The flag comes from the invoice as loaded, so only an invoice printed before this
            ' run is marked as a reprint.
            If _typInvoice.InvoicePrintedFlag = YesNoType.Yes Then
                stbPageHeader.Replace("%Reprint%", _sReprint)
            Else
                stbPageHeader.Replace("%Reprint%", "")
            End If

            ' With the MFG new print format module, addresses use the state description; otherwise
            ' they use the state code. Every address prints as street line, line break, then
            ' suburb, state and postcode.
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.MFG_PrintNewFormat, _typConnection, False) Then
                With _typCompanyInfo
                    With .PostalAddress
                        sCompPostAddress = .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
                    End With
                    With .OperationAddress
                        sCompOpsAddress = .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
                    End With
                End With
                With _typCustAddress
                    sCustomerDetails = .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With
                With _typDestAddress
                    sShipAddress = .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With
            Else
                'Get address details
                With _typCompanyInfo
                    With .PostalAddress
                        sCompPostAddress = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
                    End With
                    With .OperationAddress
                        sCompOpsAddress = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
                    End With
                End With

                'GET The Customer or revised address
                'to print the requested address. Remove old revised address option
                'Default Printing : add notes printing
                'Changed because it was looking for a Man_Customer address for the invoice that was not required
                'Now using the customer address 0
                If _typSalesOrder.ManCustAddressFlag = YesNoType.Yes Then
                    sCustomerDetails = _typSalesOrder.ManCustomerAddress
                Else
                    With _typCustAddress
                        sCustomerDetails = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
                    End With
                End If

                With _typDestAddress
                    sShipAddress = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
            End If
            ' Chassis code comes from the order's NumField1 and may be combined below with a
            ' second number.
            typChassis.GetDetails(_typSalesOrder.NumField1, sChassisNo, "", "", "", AdvancedTextBox.eSearchField.Code, _typConnection.chlHandler)
            ' Floor plan comes from the order's NumField2 and delivery run code from its
            ' DeliveryRunID.
            typFloorPlan = clsMFGFloorPlan.GetMFG_FloorPlan(_typSalesOrder.NumField2, _typConnection)
            sOPSheet = clsDeliveryRun.GetDeliveryRun(_typSalesOrder.DeliveryRunID, _typConnection).Code
            stbPageHeader.Replace("%CompanyABN%", HtmlEncode(_typCompanyInfo.ABN))
            stbPageHeader.Replace("%CompanyName%", HtmlEncode(_typCompanyInfo.Name))
            stbPageHeader.Replace("%CompanyBranch%", HtmlEncode(_typCompanyInfo.CompBranch))
            stbPageHeader.Replace("%CompanyDetails%", HtmlEncode(sCompPostAddress))
            stbPageHeader.Replace("%OperationalAddress%", HtmlEncode(sCompOpsAddress))
            stbPageHeader.Replace("%PostalAddress%", HtmlEncode(sCompPostAddress))
            stbPageHeader.Replace("%CompanyPhone%", HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbPageHeader.Replace("%CompanyFax%", HtmlEncode(_typCompanyInfo.FaxNo))
            stbPageHeader.Replace("%WebAddress%", HtmlEncode(_typCompanyInfo.WebAddress))
            stbPageHeader.Replace("%EmailAddress%", HtmlEncode(_typCompanyInfo.EmailAddress))
            'Populating the total cartons in the invoice on the bottom on the invoice
            stbPageHeader.Replace("%TotalCartons%", HtmlEncode(Format(_decTotalCartons, "#.####")))
            typWarehouse = clsWarehouse.GetWarehouse(_typConnection, _typSalesOrder.WarehouseID, False, False)
            stbPageHeader.Replace("%Warehouse%", HtmlEncode(typWarehouse.Description))
            stbPageHeader.Replace("%CustNo%", HtmlEncode(_typInvoice.CustCode))
            Dim sTempCustName As String

            sTempCustName = _typInvoice.CustName
            ' A manually entered customer name on the order overrides the invoice's customer name.
            If _typSalesOrder.ManCustomerName <> "" Then
                sTempCustName = _typSalesOrder.ManCustomerName
            End If

            stbPageHeader.Replace("%CustName%", HtmlEncode(sTempCustName))

            stbPageHeader.Replace("%CustDetails%", HtmlEncode(sCustomerDetails))
            stbPageHeader.Replace("%Contact%", HtmlEncode(_typDebtor.PostalContactPerson))

            'Retrieves the default email of the customer debtor currently
            'processing the invoice 
            typEmail = clsEmail.GetDefaultEmail(ReferenceType.emlref_Debtor, _typDebtor.ID, _typConnection)
            stbPageHeader.Replace("%CustomerEmail%", HtmlEncode(typEmail.EmailAddress))
            stbPageHeader.Replace("%DebtorABN%", HtmlEncode(_typDebtor.ABN))
            stbPageHeader.Replace("%DebtorBranch%", HtmlEncode(_typDebtor.CompBranch))
            ' Credit notes swap the labels to credit number and invoice reference.
            If _typInvoice.Type_InvCred = _lCreditNoteTypeID Then
                stbPageHeader.Replace("%InvoiceLabel%", HtmlEncode(_sCreditNo))
                stbPageHeader.Replace("%OrderLabel%", HtmlEncode(_sInvoiceRef))
                stbPageHeader.Replace("%OrderNo%", HtmlEncode(_typInvoice._CreditNotesInvoiceCode))
                ' The credit reason label and description are filled only when the order has a
                ' credit reason; otherwise both are blanked.
                If _typSalesOrder.CreditReasonID > 0 Then
                    Dim sCreditReason As String = ""
                    sCreditReason = _typConnection.prmParameters.GetParamID("SALES_CREDIT_REASON", SearchParam_Types.Parm_Code, _typSalesOrder.CreditReasonID, SearchParam_SortByTypes.Parm_Description)
                    stbPageHeader.Replace("%CreditReasonText%", HtmlEncode(_sCreditReason))
                    stbPageHeader.Replace("%CreditReasonDesc%", HtmlEncode(sCreditReason))
                Else
                    stbPageHeader.Replace("%CreditReasonText%", HtmlEncode(""))
                    stbPageHeader.Replace("%CreditReasonDesc%", HtmlEncode(""))
                End If
            Else
                stbPageHeader.Replace("%InvoiceLabel%", HtmlEncode(_sInvoiceNo))
                stbPageHeader.Replace("%OrderLabel%", HtmlEncode(_sIntOrderNo))
                stbPageHeader.Replace("%OrderNo%", HtmlEncode(_typInvoice.TextField1))
                stbPageHeader.Replace("%CreditReasonText%", HtmlEncode(""))
                stbPageHeader.Replace("%CreditReasonDesc%", HtmlEncode(""))
            End If

            'populating the Release no from the salesorder textfield1
            stbPageHeader.Replace("%ReleaseNo%", HtmlEncode(_typSalesOrder.TextField1))
            'populating the Floorplan No from the salesorder table numfield2
            'populating the Floorplan Second Description from the mfgfloorplan table
            stbPageHeader.Replace("%FloorplanNo%", HtmlEncode(typFloorPlan.Code))
            stbPageHeader.Replace("%FloorplanSecDesc%", HtmlEncode(typFloorPlan.SecondDescription))
            sChassisNo_Second = _typSalesOrder.TextField3.Trim
            ' Both numbers present give first / second, e.g. C100 and X2 give C100 / X2. Only the
            ' second gives X2, and only the first gives C100.
            If sChassisNo_Second.Trim <> "" Then
                If sChassisNo.Trim <> "" Then
                    stbPageHeader.Replace("%ChassisNo%", HtmlEncode(sChassisNo & " / " & sChassisNo_Second))
                Else
                    stbPageHeader.Replace("%ChassisNo%", HtmlEncode(sChassisNo_Second))
                End If
            Else
                stbPageHeader.Replace("%ChassisNo%", HtmlEncode(sChassisNo))
            End If
            stbPageHeader.Replace("%CustomerName%", HtmlEncode(_typSalesOrder.TextField2))

            stbPageHeader.Replace("%InvoiceNo%", HtmlEncode(_typInvoice.InvoiceNo))
            stbPageHeader.Replace("%DestCode%", HtmlEncode(_sDestCode))
            stbPageHeader.Replace("%DelName%", HtmlEncode(_typInvoice.ReceiverCode))
            stbPageHeader.Replace("%DelDetails%", HtmlEncode(sShipAddress))
            stbPageHeader.Replace("%DeliveryContact%", HtmlEncode(_typSalesOrder.DestinationContactName))
            stbPageHeader.Replace("%DeliveryPhone%", HtmlEncode(_typSalesOrder.DestinationTelephoneNo))
            ' The same invoice date is offered in the short format and in the day-month-year
            ' format.
            stbPageHeader.Replace("%PrintDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "DATE_Short")))
            stbPageHeader.Replace("%PrintDateDDMMMYYYY%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "DATE_DDMMMYYYY")))
            stbPageHeader.Replace("%Instructions%", HtmlEncode(_typInvoice.TextField11))
            stbPageHeader.Replace("%Reference%", HtmlEncode(_typInvoice.TextField6))
            stbPageHeader.Replace("%CustRef%", HtmlEncode(_typInvoice.TextField5))
            stbPageHeader.Replace("%ConsignRef%", HtmlEncode(_typInvoice.TextField7))
            stbPageHeader.Replace("%DelArea%", HtmlEncode(sDeliveryName))
            stbPageHeader.Replace("%DelRun%", HtmlEncode(sOPSheet))

            'Get customer related delivery run
            stbPageHeader.Replace("%CustDelRun%", HtmlEncode(_typDebtorDelivRun.Code))

            stbPageHeader.Replace("%OrderDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField3, "DATE_Short")))
            stbPageHeader.Replace("%DelDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField2, "DATE_Short")))
            stbPageHeader.Replace("%DateWanted%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteDateWanted, "DATE_Short")))

            ' Pick-to bin code comes from the invoice's NumField7.
            typBin.GetDetails(_typInvoice.NumField7, sLine, "", "", "", AdvancedTextBox.eSearchField.Code, _typConnection.chlHandler)

            stbPageHeader.Replace("%PickTo%", HtmlEncode(sLine))
            ' Salesman description comes from the SALESMAN parameter selected by invoice
            ' NumField2; GetFooter repeats this lookup.
            sSalesmanName = _typConnection.prmParameters.GetParamID("SALESMAN", SearchParam_Types.Parm_Code, _typInvoice.NumField2, SearchParam_SortByTypes.Parm_Description)
            stbPageHeader.Replace("%SalesmanName%", HtmlEncode(sSalesmanName))

            'Replaced OpSheet with Carrier Code on the invoice
            Dim sCarrier As String
            ' Carrier code comes from the CARRIER parameter selected by invoice NumField8.
            sCarrier = _typConnection.prmParameters.GetParamID("CARRIER", SearchParam_Types.Parm_Code, _typInvoice.NumField8, SearchParam_SortByTypes.Parm_Code)
            stbPageHeader.Replace("%Carrier%", HtmlEncode(sCarrier))

            stbPageHeader.Replace("%AccountCode%", HtmlEncode(_typInvoice.CustCode))
            stbPageHeader.Replace("%Terms%", HtmlEncode(_sTerms))

            'Mapping the description as well as the code associated to the customer
            stbPageHeader.Replace("%TermsDesc%", HtmlEncode(_sTermsDesc))

            'Get the print time from update date
            dteTime = _typSalesOrder.LastUpdated
            ' hh with tt gives a 12-hour clock with AM/PM marker, taken from the order's last
            ' update time.
            stbPageHeader.Replace("%PrintTime%", HtmlEncode(Format(dteTime, "hh:mm tt")))

            'If the Sales Order Vehicle Flag is ON then Get Fleet Details for the Invoice
            'else commit blank string for fleet details

            'Added Condition to check Fleet Number is present
            If _bSO_VehicleOn And _typSalesOrder.NumField1 > 0 Then
                ' Vehicle placeholders are filled from the order's fleet record. When the vehicle
                ' option is off or no fleet is linked they are all blanked, so no raw placeholder
                ' text reaches the page.
                With _typSalesOrder.Fleet
                    Dim sVehicleMake As String = ""
                    Dim sVehicleModel As String = ""
                    Dim sVehicleFuel As String = ""
                    sVehicleMake = _typConnection.prmParameters.GetParamClass("VEHICLE_MAKE", .VehicleMakeID).Description
                    sVehicleModel = _typConnection.prmParameters.GetParamClass("VEHICLE_MODEL", .VehicleModelID).Description
                    sVehicleFuel = _typConnection.prmParameters.GetParamClass("VEHICLE_MODEL", .VehicleModelID).Description
                    ' Vehicle type is looked up with the model ID.
                    Dim typVehicleType As cls_TMS_VehicleType = clsVehicleType.GetTMS_VehicleType(.VehicleModelID, _typConnection)
                    stbPageHeader.Replace("%VehCode%", HtmlEncode(.FleetNo))
                    stbPageHeader.Replace("%VehRego%", HtmlEncode(.RegistrationNo))
                    stbPageHeader.Replace("%VehMake%", HtmlEncode(sVehicleMake))
                    stbPageHeader.Replace("%VehModel%", HtmlEncode(sVehicleModel))
                    stbPageHeader.Replace("%VehYear%", HtmlEncode(.YearManufacture))
                    stbPageHeader.Replace("%VehType%", HtmlEncode(typVehicleType.Description))
                    stbPageHeader.Replace("%VehVIN%", HtmlEncode(.ChassisNo))
                    stbPageHeader.Replace("%VehOdometer%", HtmlEncode(.OdometerIndicated))
                    stbPageHeader.Replace("%VehFuelType%", HtmlEncode(sVehicleFuel))
                End With
            Else
                stbPageHeader.Replace("%VehCode%", HtmlEncode(""))
                stbPageHeader.Replace("%VehRego%", HtmlEncode(""))
                stbPageHeader.Replace("%VehMake%", HtmlEncode(""))
                stbPageHeader.Replace("%VehModel%", HtmlEncode(""))
                stbPageHeader.Replace("%VehYear%", HtmlEncode(""))
                stbPageHeader.Replace("%VehType%", HtmlEncode(""))
                stbPageHeader.Replace("%VehVIN%", HtmlEncode(""))
                stbPageHeader.Replace("%VehOdometer%", HtmlEncode(""))
                stbPageHeader.Replace("%VehFuelType%", HtmlEncode(""))
            End If
            sResult = stbPageHeader.ToString
        Catch ex As Exception
            ' An error leaves the header empty and pagination goes on without it.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Builds the footer for the current page from PageFooter while _bMoreToCome is True and from
    ''' DocumentFooter otherwise. It fills messages, terms, totals, due date, bank details, ageing
    ''' balance, payment figures and quantity totals. The template height goes back through
    ''' iSectionHeight for the next page's budget.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Dim sResult As String = ""
        Dim stbPageFooter As StringBuilder
        Dim dteAging As DateTime
        Dim sSalesmanName As String
        Dim decSubTotalAndExtras As Decimal
        Dim decAging As Decimal
        Try
            stbPageFooter = New StringBuilder
            sSalesmanName = ""
            If _bMoreToCome Then
                stbPageFooter.Append(GetReportXML("PageFooter", iSectionHeight))
                stbPageFooter.Replace("%Continued%", _typConnection.chlHandler.GetMLMessage("Continued"))
            Else
                stbPageFooter.Append(GetReportXML("DocumentFooter", iSectionHeight))
            End If

            'Get the footer message to be printed next to the total amount of invoice
            If _typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = 0 Then
                stbPageFooter.Replace("%InvMessage%", HtmlEncode(_dtsMessages.Tables(0).Rows(0)("TextField4").ToString))
            Else
                stbPageFooter.Replace("%InvMessage%", "")
            End If

            'Check for generic messages that are to be printed on the line print out
            If _typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = 0 Then
                ' Same rule for the generic line message: first row only, blank when there are
                ' none.
                stbPageFooter.Replace("%GenericLineMessage%", HtmlEncode(_dtsGenericMessages.Tables(0).Rows(0)("TextField4").ToString))
            Else
                stbPageFooter.Replace("%GenericLineMessage%", "")
            End If

            stbPageFooter.Replace("%Terms%", HtmlEncode(_sTerms))
            'Mapping the description as well as the code associated to the customer
            stbPageFooter.Replace("%TermsDesc%", HtmlEncode(_sTermsDesc))

            ' Every total uses the SALES_INV_TOTAL_AMT number format, with Currency as the
            ' fallback name.
            stbPageFooter.Replace("%SubTotal%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.SubTotal, clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection, "Currency"))))
            stbPageFooter.Replace("%TotalExtras%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalExtras, clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection, "Currency"))))

            ' Subtotal and extras are also shown combined; e.g. 100 and 15 print 115.
            decSubTotalAndExtras = _typInvoice.SubTotal + _typInvoice.TotalExtras
            stbPageFooter.Replace("%SubTotalExtras%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decSubTotalAndExtras, clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection, "Currency"))))

            stbPageFooter.Replace("%TotalTax%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalTax, clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection, "Currency"))))
            stbPageFooter.Replace("%TotalAmount%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalAmount, clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection, "Currency"))))
            stbPageFooter.Replace("%AccountCode%", HtmlEncode(_typInvoice.CustCode))

            ' Due date is worked out from the customer and the invoice date.
            dteAging = clsDocumentAgeing.GetDueDate(_typInvoice.CustID, _typInvoice.DateField1, _typConnection, 1, 0)
            stbPageFooter.Replace("%PaymentDue%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(dteAging, "DATE_Short")))

            sSalesmanName = _typConnection.prmParameters.GetParamID("SALESMAN", SearchParam_Types.Parm_Code, _typInvoice.NumField2, SearchParam_SortByTypes.Parm_Description)
            stbPageFooter.Replace("%SalesmanName%", HtmlEncode(sSalesmanName))

            stbPageFooter.Replace("%InvoiceNo%", HtmlEncode(_typInvoice.InvoiceNo))

            'populating the Field CounterStaff with the employee name
            stbPageFooter.Replace("%CounterStaff%", HtmlEncode(_typEmployee.Name))

            ' Get instructions
            stbPageFooter.Replace("%Instructions%", HtmlEncode(_typInvoice.TextField11))

            stbPageFooter.Replace("%Reference%", HtmlEncode(_typInvoice.TextField6))
            stbPageFooter.Replace("%EmailAddress%", HtmlEncode(_typCompanyInfo.EmailAddress))
            stbPageFooter.Replace("%CompanyPhone%", HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbPageFooter.Replace("%CompanyFax%", HtmlEncode(_typCompanyInfo.FaxNo))
            stbPageFooter.Replace("%WebAddress%", HtmlEncode(_typCompanyInfo.WebAddress))

            stbPageFooter.Replace("%BankAccountNo%", HtmlEncode(_typBankAccount.AccountNo))
            stbPageFooter.Replace("%BankAccountName%", HtmlEncode(_typBankAccount.AccountName))
            stbPageFooter.Replace("%BankAccountBSB%", HtmlEncode(_typBankAccount.BSBNo))

            'populate the aging and history section
            If _typConnection.dbcConnector.DatasetIsEmpty(_dtsAgeings) = 0 Then
                decAging = _dtsAgeings.Tables(0).Rows(0)("Balance")
            End If
            stbPageFooter.Replace("%CurrentBalance%", _typConnection.mlpProcessor.FormatNumber(decAging, "Currency"))
            ' Payments received is total minus outstanding; a total of 100 with 60 outstanding
            ' shows 40.
            stbPageFooter.Replace("%PaymentsReceived%", _typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalAmount - _decInvoiceCurrentBalance, "Currency"))
            stbPageFooter.Replace("%InvoiceBalanceOutstanding%", _typConnection.mlpProcessor.FormatNumber(_decInvoiceCurrentBalance, "Currency"))

            ' Item and quantity totals come from the constructor and cover inventory lines only.
            stbPageFooter.Replace("%NumItems%", _typConnection.mlpProcessor.FormatNumber(_decTotalItems, "DecimalFloat"))
            stbPageFooter.Replace("%QtyOrderedTotal%", _typConnection.mlpProcessor.FormatNumber(_decTotalQtyOrdered, "DecimalFloat"))
            stbPageFooter.Replace("%QtyShipTotal%", _typConnection.mlpProcessor.FormatNumber(_decTotalQtyShipped, "DecimalFloat"))

            sResult = stbPageFooter.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Appends invoice lines to the page until one does not fit in iAvailable. Each line adds its
    ''' detail, customer product details, customer product description, dangerous-goods block,
    ''' wrapped notes and batch rows. It returns the markup and adds the height used to
    ''' iSectionHeight. Position survives between pages in _iLineCounter, _iBatchLineCounter,
    ''' _bLineContinued, the two done flags and _sRemainingNotes, so the next call resumes mid-line
    ''' without repeating what is already printed.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sResult As String = ""
        Dim psMeasure As DevExpress.XtraPrinting.PrintingSystem = Nothing
        Dim fntMeasure As Drawing.Font = Nothing
        Try
            Dim bNoZeroLines As Boolean
            Dim lProductID As Long
            Dim stbLines As New StringBuilder
            Dim sLine As String = ""
            Dim iLineHeight As Integer
            Dim typProduct As New cls_Product
            Dim typTax As cls_Param
            Dim sTintNote As String = ""
            Dim sCatPric As String = ""
            Dim iHeight As Integer
            Dim sCon As String
            Dim sTaxCode As String = ""
            Dim decTaxUnit As Decimal
            Dim decPrePrice As Decimal
            Dim sNotes As String
            Dim dblLine As Double
            Dim strWeightUOM As String = ""

            Dim dblWordWrapWidth As Double

            Dim decDisc As Decimal
            Dim decQtySupplied As Decimal = 0

            Dim sizeAvailable As New SizeF(0, 0)
            Dim wordWrapFont As Drawing.Font
            Dim grpGraph As DevExpress.XtraPrinting.BrickGraphics

            Dim typLine As cls_SalesOrderLine = New cls_SalesOrderLine

            Dim lTaxID As Long
            Dim decTaxPercetage As Decimal
            Dim iPrevLines As Integer = 0
            sNotes = ""
            lTaxID = 0
            sCon = ""
            Dim iLinesToShow As Integer = 0

            ' iHeight is the Y position written into %LineY1%, starting below what is already on
            ' the page.
            iHeight = _iCurrPageHeight

            ' Get the height of each type of line e.g. lineheader, lineitem, linenotes
            Dim iLineHeight_Cust As Integer
            Dim sLine_Cust As String
            Dim iLineHeight_HazD As Integer
            Dim sLine_HazD As String

            ' Heights of the notes and customer-product blocks are read once per page; a missing
            ' template gives height 0.
            sLine_Cust = GetReportXML("LineNotes", iLineHeight_Cust)

            sLine_HazD = GetReportXML("LineCustProdDetails", iLineHeight_HazD)

            ' Set up a print system graph to measure text with
            psMeasure = New DevExpress.XtraPrinting.PrintingSystem
            grpGraph = psMeasure.Graph
            With grpGraph
                .PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter

                wordWrapFont = New Drawing.Font("Arial", 10, FontStyle.Regular)
                fntMeasure = wordWrapFont
            End With

            ' When PRINT_ZERO_QTY_LINES is No, both line arrays lose their zero-quantity lines and
            ' %LineNo% becomes a running count. Otherwise the invoice's own line number
            ' (TextField4) is shown. Filtering runs on every page, but later pages find nothing
            ' more to remove, so _iLineCounter stays valid.
            If CLng(Val(_typDefaultValueVar_SO.GetValue("PRINT_ZERO_QTY_LINES", EnumReturnValue.Value))) = clsYesNoVar.GetValue(_typConnection, YesNoType.No, ReturnTypes.ID) Then
                bNoZeroLines = False
                ' Invoice lines are filtered on NumField4 and order lines on QtyShipped,
                ' separately, and the two are later paired by index.
                _typInvoice.InvoiceLines = (From value As cls_FMS_InvoiceLines In _typInvoice.InvoiceLines Where value.NumField4 <> 0).ToArray
                _typSalesOrder.SalesOrderLines = (From value As cls_SalesOrderLine In _typSalesOrder.SalesOrderLines Where value.QtyShipped <> 0).ToArray
            Else
                bNoZeroLines = True
            End If

            ' A zero BRIRELOR_CREDITREASON becomes -1, so an unset value matches no credit reason.
            Dim iCreditReasonNoCut As Long = Val(_typDefaultValueVar_SO.GetValue("BRIRELOR_CREDITREASON", EnumReturnValue.Value))
            If iCreditReasonNoCut = 0 Then
                iCreditReasonNoCut = -1
            End If

            ' Starts at the stored counter, so a new page resumes at the line that did not fit;
            ' Exit For keeps the counter on that line.
            For _iLineCounter = _iLineCounter To _typInvoice.InvoiceLines.Length - 1
                _iSelectedLineCount = _iLineCounter + 1
                sTintNote = ""
                ' Order lines are paired by position. An invoice line past the end of the order
                ' lines gets no order line, so tint, catalogue, consignment, pack size and
                ' discount fields stay blank.
                If _typSalesOrder.SalesOrderLines.Length > _iLineCounter Then
                    typLine = _typSalesOrder.SalesOrderLines(_iLineCounter)
                    sTintNote = typLine.Tint.Trim()
                Else
                    typLine = Nothing
                End If

                Dim iPrevNotes As Integer = 0

                ' Tinted lines use the LineTintDetail template and an 8-unit span between Y1 and
                ' Y2. Other lines use LineDetail, whose NumField3 is read into iPrevNotes for
                ' GetLineHeight.
                If sTintNote <> "" Then
                    sLine = GetReportXML("LineTintDetail", iLineHeight)
                    iLinesToShow = 8
                Else
                    sLine = GetReportXML("LineDetail", iLineHeight, 0, iPrevNotes)
                    iLinesToShow = 0
                End If

                ' The line's template height must fit in what is left, or the page ends here and
                ' this line starts the next one.
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True

                    Exit For
                Else
                    ' Skipped when this line's detail is already on an earlier page.
                    If _bLineContinued = False Then

                        With _typInvoice.InvoiceLines(_iLineCounter)
                            Dim iLineHeightTMP As Double
                            ' Rounding charge lines are left out of the detail; when no rounding
                            ' description exists every line is printed.
                            If .TextField2 <> _sRoundingChargeDesc Or _sRoundingChargeDesc = "" Then
                                ' GetLineHeight returns the height the description needs; the code
                                ' then reads _bMoreToCome to learn whether the line still fits.
                                iLineHeightTMP = clsCommonFunctions.GetLineHeight(_typConnection, _bMoreToCome, .TextField2, iPrevLines, iPrevNotes, iAvailable, iLineHeight, 9)
                                dblLine = iLineHeightTMP
                                If _bMoreToCome Then
                                    Exit For
                                Else
                                    ' Earlier placeholders in stbLines are already replaced, so
                                    ' each Replace after an Append touches only the newly appended
                                    ' block.
                                    stbLines.Append(sLine)

                                    If _hstTax(.NumField8) Is Nothing Then
                                        typTax = _typConnection.prmParameters.GetParamClass("TAX", .NumField8)
                                        _hstTax(.NumField8) = typTax
                                    Else
                                        typTax = _hstTax(.NumField8)
                                    End If

                                    sCatPric = ""
                                    If typLine IsNot Nothing Then
                                        ' Lines priced from the catalogue are marked with #.
                                        If typLine.CataloguePrice = YesNoType.Yes Then
                                            sCatPric = "#"
                                        End If
                                    End If

                                    sCon = ""
                                    If typLine IsNot Nothing Then
                                        ' An internal consignment's number is fetched only when
                                        ' there is no external reference; otherwise the external
                                        ' reference prints, which may be empty.
                                        If typLine.ConsignmentID > 0 And typLine.ExternalConsignmentReference = "" Then
                                            sCon = clsConsignment.GetConsignment(typLine.ConsignmentID, _typConnection, True, False).Consignment_Number
                                        Else
                                            sCon = typLine.ExternalConsignmentReference
                                        End If
                                    End If

                                    lTaxID = .NumField8
                                    ' Tax percentage comes from the TAX parameter's NumField1 for
                                    ' the line's tax ID.
                                    decTaxPercetage = _typConnection.prmParameters.GetParamID("TAX", SearchParam_Types.Parm_Code, lTaxID, SearchParam_SortByTypes.Parm_Numfield_1)

                                    lProductID = CType(_typInvoice.InvoiceLines(_iLineCounter).NumField9, Int64)
                                    ' Product comes from invoice line NumField9 and supplies the
                                    ' short description.
                                    typProduct = clsProduct.GetProduct(_typConnection, lProductID, False, True)

                                    stbLines.Replace("%ProductShortDes%", HtmlEncode(typProduct.ShortDescription))
                                    stbLines.Replace("%CataloguePriceItem%", HtmlEncode(sCatPric))
                                    stbLines.Replace("%LineTintNote%", HtmlEncode(sTintNote))
                                    ' Lines are positioned absolutely: Y1 is the current page
                                    ' position and Y2 adds the tint span, 0 or 8. The DUP variants
                                    ' repeat both 148 units lower.
                                    stbLines.Replace("%LineY1%", iHeight)
                                    stbLines.Replace("%LineY2%", iHeight + iLinesToShow)
                                    stbLines.Replace("%LineY1DUP%", iHeight + 148)
                                    stbLines.Replace("%LineY2DUP%", iHeight + iLinesToShow + 148)
                                    If bNoZeroLines Then
                                        stbLines.Replace("%LineNo%", HtmlEncode(.TextField4))
                                    Else
                                        stbLines.Replace("%LineNo%", HtmlEncode(_iSelectedLineCount))
                                    End If
                                    stbLines.Replace("%Product%", HtmlEncode(.TextField1))
                                    'Description is read from InvoiceLine textfield2 so that user long overtyped description can appear on invoice
                                    stbLines.Replace("%Description%", HtmlEncode(.TextField2))
                                    stbLines.Replace("%UOM%", HtmlEncode(.TextField3))
                                    strWeightUOM = .TextField3
                                    stbLines.Replace("%Consignment%", HtmlEncode(sCon))
                                    stbLines.Replace("%QtyOrd%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField7, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection, "Currency"))))
                                    ' Quantity supplied shows the ordered quantity (NumField7) or
                                    ' the invoiced quantity (NumField4). The choice depends on the
                                    ' order's credit-note value and on whether its credit reason
                                    ' equals the configured BRIRELOR_CREDITREASON. The chosen
                                    ' value also drives %LineWeight% for lines not priced by the
                                    ' kilo.
                                    If Not _typSalesOrder.IsCreditNote And _typSalesOrder.CreditReasonID = iCreditReasonNoCut Then
                                        decQtySupplied = .NumField7
                                        stbLines.Replace("%QtySupplied%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField7, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection, "Currency"))))

                                    Else
                                        decQtySupplied = .NumField4
                                        stbLines.Replace("%QtySupplied%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField4, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection, "Currency"))))
                                    End If
                                    stbLines.Replace("%QtyBackOrd%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField10, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection, "Currency"))))
                                    stbLines.Replace("%Quantity%", HtmlEncode(.NumField4))
                                    stbLines.Replace("%PackQty%", HtmlEncode(.TextField6))
                                    stbLines.Replace("%UnitPrice%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField5, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency"))))
                                    If typLine IsNot Nothing Then
                                        stbLines.Replace("%PackSize%", _typConnection.mlpProcessor.FormatNumber(typLine._PackSize, "Decimal"))
                                    Else
                                        stbLines.Replace("%PackSize%", "")
                                    End If
                                    If typLine Is Nothing Then
                                        stbLines.Replace("%DiscountPct%", "")
                                        stbLines.Replace("%PricePreDiscount%", "")
                                    Else
                                        ' Discount percent and pre-discount price come from the
                                        ' order line, rounded to 2 places.
                                        decDisc = gcmlFunction.RoundNumber(typLine.UnitPriceDiscPerc, 2)
                                        decPrePrice = gcmlFunction.RoundNumber(typLine.SystemPrice, 2)
                                        stbLines.Replace("%DiscountPct%", _typConnection.mlpProcessor.FormatNumber(decDisc, "Decimal"))
                                        stbLines.Replace("%PricePreDiscount%", _typConnection.mlpProcessor.FormatNumber(decPrePrice, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency")))
                                    End If
                                    ' Unit discounted price is extension over quantity, e.g. 50
                                    ' over 4 gives 12.5; it is blank for zero quantity to avoid
                                    ' dividing by zero.
                                    If .NumField4 <> 0 Then
                                        stbLines.Replace("%UnitDiscPrice%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField3 / .NumField4, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency"))))
                                    Else
                                        stbLines.Replace("%UnitDiscPrice%", "")
                                    End If
                                    If .NumField6 = 0 Then
                                        stbLines.Replace("%Discount%", "")
                                    Else
                                        stbLines.Replace("%Discount%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField6, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency"))))
                                    End If
                                    stbLines.Replace("%Tax%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField2, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency"))))
                                    ' A nonzero quantity converts to True. Unit tax is line tax
                                    ' over quantity rounded to 3 places, so 10 over 3 gives 3.333.
                                    If .NumField4 Then
                                        decTaxUnit = gcmlFunction.RoundNumber(.NumField2 / .NumField4, 3)
                                    Else
                                        decTaxUnit = 0
                                    End If
                                    stbLines.Replace("%UnitTax%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decTaxUnit, clsFormat.FormatNumericValue("SALES_INV_UNIT_TAX_AMT", _typConnection, "DecimalTwo"))))
                                    stbLines.Replace("%UnitPriceInclTax%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField1, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "DecimalTwo"))))
                                    sTaxCode = ""
                                    ' Tax code prints as the line's prefix, a space, then the TAX
                                    ' parameter's code; without a prefix only the code prints.
                                    If .TextField5 <> "" Then
                                        sTaxCode = .TextField5 & " "
                                    End If
                                    sTaxCode = sTaxCode & typTax.Code
                                    stbLines.Replace("%TaxCode%", HtmlEncode(sTaxCode))
                                    ' Kilo-priced lines print their entered weight in KG, falling
                                    ' back to the total weight when nothing was entered; other
                                    ' lines print the supplied quantity with the line's unit.
                                    If typLine IsNot Nothing AndAlso typLine.KiloPriced = YesNoType.Yes Then
                                        ' Set default TotalWeightEntered to total Weight when entered weight is zero(0)
                                        If typLine.TotalWeightEntered = Decimal.Zero Then
                                            typLine.TotalWeightEntered = typLine.TotalWeight
                                        End If
                                        stbLines.Replace("%LineWeight%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(typLine.TotalWeightEntered, 2)))
                                        ' If kiloprice, use KG as unit of measure
                                        stbLines.Replace("%WeightUOM%", "KG")
                                    Else
                                        stbLines.Replace("%LineWeight%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decQtySupplied, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection, "Currency"))))
                                        stbLines.Replace("%WeightUOM%", strWeightUOM)
                                    End If
                                    ' A zero or negative percentage prints a single space.
                                    If decTaxPercetage > 0 Then
                                        stbLines.Replace("%TaxPct%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decTaxPercetage, 2)))
                                    Else
                                        stbLines.Replace("%TaxPct%", " ")
                                    End If
                                    stbLines.Replace("%Extension%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField3, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency"))))
                                    stbLines.Replace("%LineTotal%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField1, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency"))))
                                End If
                            End If

                            'Check if the product has customer product description linked to this debtor.
                            'If so, this returns debtor assigned product and adds to line detail.
                            Dim typCustomerProduct As cls_WMS_CustomerProduct = clsCustomerProduct.GetWMS_CustomerProduct(_typInvoice.CustID, .NumField9, _typConnection, False)
                            ' Customer product details are added for every fresh line whose
                            ' product has a record for this customer, rounding lines included.
                            ' They take their height from LineCustProdDetails and print 5 units
                            ' below the line's Y.
                            If typCustomerProduct.ID > 0 Then
                                stbLines.Append(sLine_HazD)
                                stbLines.Replace("%LineY1%", iHeight + 5)
                                stbLines.Replace("%ProdCode%", HtmlEncode(typCustomerProduct.ProductCode))
                                stbLines.Replace("%ProdDesc%", HtmlEncode(typCustomerProduct.ProductDescription))

                                'Update the height and line counters, else there will be overlap of text.
                                iSectionHeight += iLineHeight_HazD
                                iHeight += iLineHeight_HazD
                                iAvailable -= iLineHeight_HazD
                            End If

                        End With
                        ' The description height from GetLineHeight moves the position down and
                        ' reduces the space left.
                        iSectionHeight += dblLine
                        iHeight += dblLine
                        iAvailable -= dblLine
                    End If
                End If
                Dim iCustProdDescLineHeight As Integer = 0

                ' The customer product description is tried once per line. After a page break
                ' inside it, the done flag stays False so it is tried again on the next page.
                If Not _bCustProdDescDone Then stbLines.Append(GetCustProdDescLines(iAvailable, iHeight, iCustProdDescLineHeight))
                iSectionHeight += iCustProdDescLineHeight
                iHeight += iCustProdDescLineHeight
                iAvailable = iAvailable - iCustProdDescLineHeight

                If _bMoreToCome Then
                    Exit For
                End If
                _bCustProdDescDone = True

                ' Print the info for dangerous goods
                iCustProdDescLineHeight = 0
                ' The dangerous-goods block follows the same done-flag rule.
                If Not _bProductDGDone Then stbLines.Append(GetProductDGLines(iAvailable, iHeight, iCustProdDescLineHeight))
                iSectionHeight += iCustProdDescLineHeight
                iHeight += iCustProdDescLineHeight
                iAvailable = iAvailable - iCustProdDescLineHeight

                If _bMoreToCome Then
                    Exit For
                End If
                _bProductDGDone = True

                ' Get the notes that are the actual line notes or the notes that spill onto another line
                If _bLineContinued = True And _sRemainingNotes <> "" Then
                    sNotes = _sRemainingNotes
                    _sRemainingNotes = ""
                ElseIf _bLineContinued = False Then
                    sNotes = _typInvoice.InvoiceLines(_iLineCounter).Notes
                End If


                'check if text is present or not
                If sNotes <> "" Then

                    'check the length of the text to print
                    If iAvailable < iLineHeight_Cust Then
                        _sRemainingNotes = sNotes
                        _bLineContinued = True
                        _bMoreToCome = True
                        Exit For
                    Else
                        'width is initialized to 180 because the LineNotes x parameters area is over lapping with "Fleet"
                        ' and not able to place the QoD and QoA,so as selecting notes on the text area.
                        ' Only applied to the LineNotes not to LineCustProdDetails - OK
                        Dim dblWordWrapTop As Double

                        dblWordWrapWidth = 180 'top
                        dblLine = 0
                        Dim iNoteIndex As Integer = 0
                        Dim sngTextWidth As Decimal
                        Dim sngTextHeight As Decimal
                        Dim iTempNotePos As Long

                        ' Each pass lets GetWrapText fit one more wrapped row, advancing
                        ' iTempNotePos. The first row costs the LineNotes height and each further
                        ' row 3 units, so height 5 and three rows give 11.
                        While iNoteIndex < sNotes.Length And _bMoreToCome = False
                            'Find out the standard rows and the wrap segment which
                            ' build the notes
                            If iLineHeight_Cust = 0 Then
                                Exit While
                            Else
                                If dblLine = 0 Then
                                    dblLine = dblLine + iLineHeight_Cust
                                Else
                                    dblLine = dblLine + 3
                                End If

                                dblWordWrapTop = dblLine
                                Dim sTextString As String
                                sTextString = sNotes
                                sngTextHeight = dblWordWrapTop
                                sngTextWidth = dblWordWrapWidth

                                'Generic function has been added.
                                iTempNotePos = iNoteIndex
                                sLine = Print_Preview.PrintPreview_CommonFunction.GetWrapText(sizeAvailable, _
                                                                                                 sTextString, _
                                                                                                 sngTextWidth, _
                                                                                                 sngTextHeight, _
                                                                                                 grpGraph, _
                                                                                                 wordWrapFont, _
                                                                                                 iTempNotePos)
                                iNoteIndex = iTempNotePos
                                dblWordWrapTop = CType(sngTextHeight, Double)
                                dblWordWrapWidth = CType(sngTextWidth, Double)
                                If iNoteIndex < sNotes.Length Then
                                    ' When less than a line-detail height would remain, the notes
                                    ' are cut at the current position. The printed part stays on
                                    ' this page and the rest goes to _sRemainingNotes.
                                    If iAvailable - dblLine < iLineHeight Then
                                        _sRemainingNotes = sNotes.Substring(iNoteIndex)
                                        sNotes = sNotes.Substring(0, iNoteIndex)
                                        _bLineContinued = True
                                        _bMoreToCome = True
                                        Exit While
                                    End If
                                End If
                            End If
                        End While
                        stbLines.Append(sLine_Cust)

                        ' %LineHeight% gets the total notes height so the notes box grows with the
                        ' wrapped rows.
                        stbLines.Replace("%LineY1%", iHeight)
                        stbLines.Replace("%LineHeight%", dblLine)
                        stbLines.Replace("%LineNotes%", HtmlEncode(sNotes))
                        iSectionHeight += dblLine
                        iHeight += dblLine
                        iAvailable -= dblLine
                        If _bMoreToCome Then
                            Exit For
                        End If
                    End If
                End If

                ' Batch details can be printed on the lines if necessary
                Dim iBatchLineHeight As Integer = 0
                ' Batch rows follow the notes; GetBatchBinLines sets _bMoreToCome when they run
                ' past the page.
                stbLines.Append(GetBatchBinLines(iAvailable, iHeight, iBatchLineHeight))
                iSectionHeight += iBatchLineHeight
                iHeight += iBatchLineHeight
                iAvailable = iAvailable - iBatchLineHeight

                If _bMoreToCome Then
                    Exit For
                End If

                ' The line is complete, so the continuation and done flags are cleared for the
                ' next line.
                _bLineContinued = False
                _bCustProdDescDone = False
                _bProductDGDone = False
            Next

            sResult = stbLines.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Font and measuring system are disposed here on every exit, including early Exit For
            ' and errors.
            If fntMeasure IsNot Nothing Then fntMeasure.Dispose()
            If psMeasure IsNot Nothing Then psMeasure.Dispose()
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Returns the customer's own code and description for the current line's product as (code -
    ''' description). For example, A1 and Bolt give (A1 - Bolt), and a description without a code
    ''' gives (Bolt). Nothing is added when LineDetail_CustProdDesc is empty. When the block does
    ''' not fit, it returns nothing, sets _bMoreToCome and _bLineContinued and queues the line's
    ''' full notes for the next page.
    ''' </summary>
    Private Function GetCustProdDescLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
        Dim sResult As String = ""

        Try
            Dim stbLines As New StringBuilder
            Dim sLine As String = ""
            Dim sCustProdDesc As String = ""
            Dim iLineHeight As Integer = 0
            sLine = GetReportXML("LineDetail_CustProdDesc", iLineHeight)

            'Check for relevant customer product description from either Debtor set up OR from Sales order creation
            'The loading of the relevant products has been moved out of the for loop as it 
            'caused the complete reload for each page of an invoice 
            If sLine.Trim() <> "" Then
                ' The table is rebuilt from the database on each call that has a template.
                LoadCustomerProductDescription(_typInvoice.CustID, _typInvoice.ID)
            End If
            ' The lookup key is the line's product ID (NumField9) converted to Long.
            If Not IsNothing(_hstCustProdDesc(CLng(_typInvoice.InvoiceLines(_iLineCounter).NumField9))) Then


                Dim typProd As cls_WMS_CustomerProduct = CType(_hstCustProdDesc(CLng(_typInvoice.InvoiceLines(_iLineCounter).NumField9)), cls_WMS_CustomerProduct)
                sCustProdDesc = typProd.ProductCode
                If sCustProdDesc <> "" Then
                    sCustProdDesc = sCustProdDesc & " - "
                End If
                sCustProdDesc = sCustProdDesc & typProd.ProductDescription
                If sCustProdDesc <> "" Then
                    If iAvailable < iLineHeight Then
                        _sRemainingNotes = _typInvoice.InvoiceLines(_iLineCounter).Notes
                        _bMoreToCome = True
                        _bLineContinued = True
                        Return sResult
                    Else
                        sCustProdDesc = "(" & sCustProdDesc & ")"
                        stbLines.Append(sLine)
                        stbLines.Replace("%LineY1%", iHeight)
                        stbLines.Replace("%CustProdDesc%", HtmlEncode(sCustProdDesc))
                        ' The added height goes back through iSectionHeight so GetLines can move
                        ' its own position.
                        iSectionHeight += iLineHeight
                        iHeight += iLineHeight
                        iAvailable = iAvailable - iLineHeight
                    End If
                End If
            End If

            sResult = stbLines.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Adds the dangerous-goods block for the current line when its product is among the rows
    ''' GetProducts loaded. The first GetReportXML call only reads the block's height. If the block
    ''' does not fit, the height is zeroed, the line's notes are queued and a new page is requested.
    ''' Total weight is invoiced quantity times unit weight, e.g. 4 at 2.5 gives 10.
    ''' </summary>
    Private Function GetProductDGLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
        Dim sResult As String = ""

        Try
            Dim stbDGDetails As New StringBuilder
            Dim decTotWeight As Decimal
            Dim sPackQty As String

            If _dtvProducts Is Nothing Then
                sResult = ""
                Return sResult
            Else
                ' RowFilter narrows the shared view to this product; the filter stays in place
                ' until the next call replaces it.
                _dtvProducts.RowFilter = "ProductID = " & _typInvoice.InvoiceLines(_iLineCounter).NumField9
                If _dtvProducts.Count = 0 Then
                    sResult = ""
                    Return sResult
                End If
            End If

            GetReportXML("LineDGDetails", iSectionHeight)
            If iAvailable < iSectionHeight Then
                iSectionHeight = 0
                _sRemainingNotes = _typInvoice.InvoiceLines(_iLineCounter).Notes
                _bLineContinued = True
                _bMoreToCome = True
                Return ""
            End If


            stbDGDetails.Append(GetReportXML("LineDGDetails", iSectionHeight))
            ' Only the first matching row is used.
            Dim rowProd As Data.DataRowView = _dtvProducts(0)
            stbDGDetails.Replace("%LineY1%", iHeight)
            stbDGDetails.Replace("%Class%", HtmlEncode(rowProd("DGClassCode").ToString))
            stbDGDetails.Replace("%UNNum%", HtmlEncode(rowProd("DGUNIDNumber").ToString))
            stbDGDetails.Replace("%PckGrp%", HtmlEncode(rowProd("DGPackGroupCode").ToString))
            decTotWeight = _typInvoice.InvoiceLines(_iLineCounter).NumField4
            decTotWeight = decTotWeight * gcmlFunction.GetValue(rowProd("Weight").ToString, 6)
            stbDGDetails.Replace("%TotWeight%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decTotWeight, "Decimal")))
            ' A pack quantity prints in parentheses; without one the placeholder is blanked.
            If _typInvoice.InvoiceLines(_iLineCounter).TextField6 <> "" Then
                sPackQty = _typInvoice.InvoiceLines(_iLineCounter).TextField6
                sPackQty = "(" & sPackQty & ")"
                stbDGDetails.Replace("%PackQty%", HtmlEncode(sPackQty))
            Else
                stbDGDetails.Replace("%PackQty%", "")
            End If
            rowProd = Nothing

            sResult = stbDGDetails.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Adds one row per batch subline of the current line from the Line Batch Detail template. It
    ''' resumes at _iBatchLineCounter after a page break and resets it to 0 once every row is out.
    ''' Y2 is Y1 plus height minus one, so Y1 100 and height 5 give 104.
    ''' </summary>
    Private Function GetBatchBinLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
        Dim sResult As String = ""

        Try
            Dim stbDGDetails As New StringBuilder
            Dim sLine As String = ""
            Dim iLineHeight As Integer = 0

            sLine = GetReportXML("Line Batch Detail", iLineHeight)

            For _iBatchLineCounter = _iBatchLineCounter To _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines.Length - 1
                ' A row that does not fit ends the page and marks the line continued, so the next
                ' page resumes at this batch row.
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                Else
                    With _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines(_iBatchLineCounter)
                        stbDGDetails.Append(sLine)
                        stbDGDetails.Replace("%LineY1%", iHeight)
                        stbDGDetails.Replace("%LineY2%", iHeight + iLineHeight - 1)
                        stbDGDetails.Replace("%Batch%", HtmlEncode(.TextField1))
                        stbDGDetails.Replace("%UseBy%", .TextField3)
                        stbDGDetails.Replace("%Grade%", HtmlEncode(.TextField2))
                        stbDGDetails.Replace("%BatchQty%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField2, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection, "Currency"))))
                        iSectionHeight += iLineHeight
                        iHeight += iLineHeight
                        iAvailable = iAvailable - iLineHeight
                    End With
                    If _bMoreToCome Then Exit For
                End If
            Next
            If _bMoreToCome = False Then _iBatchLineCounter = 0

            sResult = stbDGDetails.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Adds the instructions section, InstructionsHeader then InstructionsLine, after the last
    ''' invoice line. It wraps TextField11 to the template's width, or 150 when that is unset. It
    ''' needs room for the header plus 3 units, or it requests a new page. Overflowing text is
    ''' carried over in _sRemainingInstructions.
    ''' </summary>
    Private Function GetInstructionsLine(ByVal iAvailable As Integer, ByVal iSectionHeight As Integer) As String
        Dim stbLines As New StringBuilder
        Dim psMeasure As DevExpress.XtraPrinting.PrintingSystem = Nothing
        Dim fntMeasure As Drawing.Font = Nothing
        Try
            Dim sLine As String = ""
            Dim sSectionHeader As String = ""
            Dim sInstructionsLine As String = ""

            Dim sizeAvailable As New SizeF(0, 0)
            Dim dblInstructionsWidth As Double
            Dim ctlLabel As Drawing.Font
            Dim grpGraph As DevExpress.XtraPrinting.BrickGraphics

            Dim iLineSectionHeight As Integer
            Dim iInstructionsLineHeight As Integer
            Dim iInstructionsPos As Integer
            Dim dblInstructionsHeight As Double
            Dim sInstructions As String = ""

            ' If no instructions then nothing to do 
            If _typInvoice.TextField11.Trim = "" Then
                ' Exit Try goes straight to Finally, so an invoice without instructions adds
                ' nothing.
                Exit Try
            End If

            ' Set up a print system graph to measure text with
            psMeasure = New DevExpress.XtraPrinting.PrintingSystem
            grpGraph = psMeasure.Graph
            With grpGraph
                .PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter

                ctlLabel = New Drawing.Font("Arial", 10, FontStyle.Regular)
                fntMeasure = ctlLabel
            End With

            sLine = GetReportXML("InstructionsLine", iLineSectionHeight, 0, dblInstructionsWidth)
            sSectionHeader = GetReportXML("InstructionsHeader", iInstructionsLineHeight)

            If dblInstructionsWidth = 0 Then
                dblInstructionsWidth = 150
            End If

            ' Without an InstructionsLine template nothing is printed, even when instructions
            ' exist.
            If sLine = "" Then
                Exit Try
            End If

            If iAvailable < iInstructionsLineHeight + 3 Then
                _bMoreToCome = True
                Exit Try
            End If
            dblInstructionsHeight = 0
            iInstructionsPos = 0
            sInstructions = _typInvoice.TextField11
            ' After an overflow the remaining text takes the place of the full instructions.
            If _sRemainingInstructions IsNot Nothing Then sInstructions = _sRemainingInstructions
            dblInstructionsHeight = iLineSectionHeight
            ' Each pass adds 3 units for one more wrapped row on top of the line template's
            ' height.
            Do While iInstructionsPos < sInstructions.Length And _bMoreToCome = False
                'Find out the standard rows and the wrap segment which
                'build the instructions
                dblInstructionsHeight = dblInstructionsHeight + 3
                Dim sTextString As String
                sTextString = sInstructions
                Dim sngTextHeight As Double
                sngTextHeight = dblInstructionsHeight
                Dim sngTextWidth As Double
                sngTextWidth = dblInstructionsWidth

                sInstructionsLine = Print_Preview.PrintPreview_CommonFunction.GetWrapText(sizeAvailable, _
                                                                                     sTextString, _
                                                                                     sngTextWidth, _
                                                                                     sngTextHeight, _
                                                                                     grpGraph, _
                                                                                     ctlLabel, _
                                                                                     iInstructionsPos)

                dblInstructionsHeight = sngTextHeight
                dblInstructionsWidth = sngTextWidth

                ' The first time the text would run past the page, nothing is returned and
                ' _bMoreToCome is set, so all the instructions move to a new page. From then on
                ' the part that fits is printed and the rest moves to the following page.
                If iInstructionsPos < sInstructions.Length Then
                    If iAvailable - dblInstructionsHeight < 3 Then
                        _bMoreToCome = True
                        If _sRemainingInstructions Is Nothing Then
                            _sRemainingInstructions = sInstructions
                            Exit Try
                        End If
                        sInstructionsLine = sInstructions.Substring(0, iInstructionsPos)
                        _sRemainingInstructions = sInstructions.Substring(iInstructionsPos)
                        Exit Do
                    End If
                Else
                    ' Everything fit, so the whole text is printed.
                    sInstructionsLine = sInstructions
                End If
            Loop

            stbLines.Append(sSectionHeader)

            ' The header is positioned at the current page height, and the instructions line below
            ' it at page height plus header height.
            clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", _iCurrPageHeight, _typConnection)

            stbLines.Append(sLine)

            stbLines.Replace("%Instructions%", HtmlEncode(sInstructionsLine))
            stbLines.Replace("%LineHeight%", dblInstructionsHeight)
            clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", _iCurrPageHeight + iInstructionsLineHeight, _typConnection)
            iSectionHeight = iSectionHeight + iInstructionsLineHeight
            iSectionHeight = iSectionHeight + dblInstructionsHeight
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If fntMeasure IsNot Nothing Then fntMeasure.Dispose()
            If psMeasure IsNot Nothing Then psMeasure.Dispose()
        End Try

        Return stbLines.ToString
    End Function

    ''' <summary>
    ''' Returns template markup (TextField4) by name from the active set, along with its section
    ''' height (NumField1), page height (NumField2) and wrap width (NumField3). A missing name
    ''' returns an empty string and leaves every ByRef value as the caller had it, so callers keep
    ''' their previous heights.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, Optional ByRef iPageHeight As Integer = 0, Optional ByRef iWordWrapWidth As Integer = 0) As String
        Dim sResult As String = ""
        Try
            Dim typParam As cls_Param = _hstPrintFormats(sReportName)
            If typParam IsNot Nothing Then
                sResult = typParam.TextField4
                iSectionHeight = typParam.NumField1
                iPageHeight = typParam.NumField2
                iWordWrapWidth = typParam.NumField3
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Rebuilds _hstCustProdDesc from this customer's product records that match products on the
    ''' invoice. GROUP BY returns each product once even when it appears on several lines. A failed
    ''' query is reported and leaves the table empty.
    ''' </summary>
    Private Function LoadCustomerProductDescription(ByVal lCustomerID As Long, ByVal lInvoiceID As Long)
        Try
            Dim typCustomerProduct As cls_WMS_CustomerProduct
            _hstCustProdDesc = New Hashtable
            'retrieving relevant customer product description from Invoice Line


            Dim ssql As String = ""
            'Selecting from Product table for AdditionalDesc to remove dependancy on specificstocklink being created
            ssql = " SELECT "
            ssql += "  CP.ProductID "
            ssql += " ,CP.ProductCode "
            ssql += " ,CP.ProductDescription "
            ssql += " FROM "
            ssql += "  [FMS_InvoiceLines] AS [IL] "
            ssql += "  INNER JOIN "
            ssql = ssql & "  [WMS_CustomerProduct] [CP] ON (IL.Numfield9 = CP.ProductID AND CP.CustomerID = " & lCustomerID & ") "
            ssql += " WHERE "
            ssql = ssql & "  IL.InvoiceHeaderID = " & lInvoiceID
            ssql += " GROUP BY "
            ssql += "  CP.ProductID "
            ssql += " ,CP.ProductCode "
            ssql += " ,CP.ProductDescription "


            Dim ds As DataSet
            With _typConnection.dbcConnector
                ds = .GetDataSet(ssql)
                Select Case .DatasetIsEmpty(ds)
                    Case 0
                        Dim dt As DataTable
                        dt = ds.Tables(0)
                        Dim i As Integer
                        For i = 0 To dt.Rows.Count - 1
                            typCustomerProduct = New cls_WMS_CustomerProduct
                            ' Val turns the product ID text into the number used as the table key.
                            typCustomerProduct.ProductID = Val(dt.Rows(i).Item("ProductID").ToString)
                            typCustomerProduct.ProductCode = dt.Rows(i).Item("ProductCode").ToString
                            typCustomerProduct.ProductDescription = dt.Rows(i).Item("ProductDescription").ToString
                            _hstCustProdDesc(typCustomerProduct.ProductID) = typCustomerProduct
                        Next
                        dt = Nothing
                    Case -1
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Loads distinct dangerous-goods details (class, UN number, packing group and unit weight) for
    ''' products on the sales order whose DGClassID is above 0. A query error or exception leaves
    ''' _dtvProducts as Nothing, which GetProductDGLines treats as having no dangerous-goods data.
    ''' </summary>
    Private Sub GetProducts(ByVal lSalesOrderID As Long)
        Try
            Dim sSQL As String = ""

            _dtvProducts = Nothing

            sSQL = "SELECT DISTINCT "
            sSQL += "  Product.ID AS ProductID "
            sSQL += ", Product.DGClassID "
            sSQL += ", DG_UNIDInfo.UNIDText AS DGUNIDNumber "
            sSQL += ", ProdAltUOM.Weight "
            sSQL += ", P_DGClass.Code AS DGClassCode "
            sSQL += ", P_PackGroup.Code AS DGPackGroupCode "
            sSQL += " FROM SalesOrderLine "
            ' LEFT JOINs keep a product even when its weight, class, pack group or UN record is
            ' missing; those columns then come back null.
            sSQL += " LEFT JOIN Product ON Product.ID = SalesOrderLine.ProductID "
            sSQL += " LEFT JOIN ProdAltUOM ON ProdAltUOM.ID = SalesOrderLine.ProductUOMID "
            sSQL += " LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            sSQL += " LEFT JOIN Param AS P_PackGroup ON P_PackGroup.ID = Product.DGPackGroupID "
            sSQL += " LEFT JOIN DG_UNIDInfo ON DG_UNIDInfo.ID = Product.DGUNIDNumberID "
            sSQL = sSQL & " WHERE SalesOrderLine.SalesOrderID = " & lSalesOrderID
            sSQL += " AND Product.DGClassID > 0 "

            Dim dts As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case -1
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
                Case Else
                    _dtvProducts = New DataView(dts.Tables(0))
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Guards Dispose so the releases below run only once.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Disposes the datasets and product view and drops references to the loaded data; after
        ' this the instance is not meant to paginate or print again.
        If Not Me.disposedValue Then
            _hstPrintFormats = Nothing
            If _dtsMessages IsNot Nothing Then _dtsMessages.Dispose()
            If _dtsAgeings IsNot Nothing Then _dtsAgeings.Dispose()
            If _dtsGenericMessages IsNot Nothing Then _dtsGenericMessages.Dispose()
            _hstTax = Nothing
            _hstCustProdDesc = Nothing
            _typDefaultValueVar_POS = Nothing
            _typDefaultValueVar_SO = Nothing
            _hstStandardFormats = Nothing
            _hstAlternativeFormats = Nothing
            _typPrintField = Nothing
            _typAltFormatLink = Nothing
            _typAltFormat = Nothing
            If _dtvProducts IsNot Nothing Then _dtvProducts.Dispose()
            _stbCurrentPage = Nothing
            _sPages = Nothing
            _typInvoice = Nothing
            _typCustAddress = Nothing
            _typDestAddress = Nothing
            _hstImages = Nothing
            _typCompanyInfo = Nothing
            _typDebtor = Nothing
            _typSalesOrder = Nothing
            _typEmployee = Nothing
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Calls the guarded release with disposing set to True, then tells the runtime no
        ' finalization is needed.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
