' Renders invoices and credit notes into paged print markup by filling the placeholders of
' template sections with invoice, debtor, company and consignment values, then previews, prints or
' returns the pages. The shared entry points load the invoice, and for the detail layout also the
' consignment of the first invoice line into a shared field. Each then builds an instance and
' calls PrintDocument, which loops page by page: header, line sections, summary, price
' calculation, remittance block, then footer. Layout is tracked in page units against a page 297
' high, and each section reports its height through a ByRef argument. A section that does not fit
' sets _bMoreToCome, so the loop starts a new page and resumes from the saved line and sub-line
' counters, while running totals gathered from the lines feed the summary and remittance blocks.
' The manual and batch-manual paths instead pass an invoice ID to a named report.
Imports LANTAVIA.Connections
Imports LANTAVIA.Entities
Imports DBConnector
Imports AdvancedTextBox
Imports System.Web.HttpUtility
Imports LANTAVIA
Imports LANTAVIA.Enums
Imports System.Runtime.InteropServices
Imports System.Text
Imports ClientSpecificInterface
Imports LANTAVIA.Interfaces
Imports Print_Preview

''' <summary>
''' Each instance renders one invoice and keeps its page position, counters and totals in instance
''' fields. The format cache and the consignment are shared across instances, so every entry point
''' sets _typConsignment before it constructs an instance.
''' </summary>
Public Class clsTMSInvoicePrint_Detail
	''' <summary>
	''' Page height in the same units as the section heights read from the format cache; every
	''' available-space calculation subtracts from it.
	''' </summary>
	Private Const _dPageHeight As Double = 297 'A4

	''' <summary>
	''' Exposes the images collected from this instance's pages once PrintDocument has run;
	''' PrintBatchInvoices merges them into one table for its single print job.
	''' </summary>
	Public ReadOnly Property Images As Hashtable
		Get
			Return _hstImages
		End Get
	End Property

#Region " Private Declarations "

	''' <summary>
	''' Markup of the page being built. PrintDocument moves it into _sPages when a new page starts
	''' and replaces it with a fresh builder.
	''' </summary>
	Private _stbCurrentPage As New System.Text.StringBuilder
    ''' <summary>
    ''' Finished pages in order, grown one slot at a time with ReDim Preserve and returned by
    ''' PrintDocument.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Count of pages started; zero means the first page, whose builder has nothing to store yet.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Height reserved at the bottom of every page. It is first measured before the page loop and
    ''' then updated each time GetFooter runs.
    ''' </summary>
    Private _iFooterHeight As Integer
    Private _lCurrentID As Long
    ''' <summary>
    ''' Index of the next invoice line to print. GetLines and GetCreditLines use this field as their
    ''' For counter, so after Exit For it stays on the line that did not fit and the next page
    ''' resumes there.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Index of the next sub-line within the current invoice line, used the same way by the
    ''' sub-line loops. The value -1 means no line has started; it is set to 0 whenever a new line
    ''' ID is met.
    ''' </summary>
    Private _iSubLineCounter As Integer = -1
    ''' <summary>
    ''' Set by any section that runs out of space. PrintDocument clears it at the start of each page
    ''' and keeps looping while it is True.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Vertical position reached on the current page; reset to 0 when a new page starts.
    ''' </summary>
    Private _iCurrPageHeight As Integer

    ''' <summary>
    ''' Invoice, company and debtor data loaded once by the constructor and read by every section
    ''' builder.
    ''' </summary>
    Private _typInvoice As cls_FMS_InvoiceHeader
    Private _typCompanyInfo As cls_CompanyInfo
    Private _typDebtor As cls_Debtor
    ''' <summary>
    ''' Running totals added as each line footer is written.
    ''' </summary>
    Private _decCurTotal As Decimal
    ''' <summary>
    ''' Running GST total, added alongside _decCurTotal in the line and credit footers and printed
    ''' in the remittance block.
    ''' </summary>
    Private _decGSTTotal As Decimal
    ''' <summary>
    ''' Overdue and now-due balances computed by GetSummaryDetails and reused by
    ''' GetRemittanceDetails, so the summary has to run first.
    ''' </summary>
    Private _decOverDue As Decimal
    Private _decExistDue As Decimal
    ''' <summary>
    ''' ID of the invoice line whose header was last written. A change of ID marks a new line and
    ''' resets _iSubLineCounter, while an unchanged ID on a new page continues the split line.
    ''' </summary>
    Private _lLastLineID As Long
    ''' <summary>
    ''' Set once in the constructor from the consignment invoice printing settings.
    ''' </summary>
    Private _bUseFinMess As Boolean
    Private _bUseRemitDetails As Boolean
    Private _bUseTradingName As Boolean
    ''' <summary>
    ''' True when the debtor's payment detail parameter reads 1; GetFooter then picks the
    ''' FinancedMessage section for the last page when financial messages are on.
    ''' </summary>
    Private _bFinanced As Boolean
    ''' <summary>
    ''' Set by PrintDocument from the first invoice line and used to choose credit-note sections and
    ''' to leave out the remittance block.
    ''' </summary>
    Private _bIsCreditNote As Boolean
    ''' <summary>
    ''' Set when the closing footer did not fit; the extra page that follows carries only the header
    ''' and footer.
    ''' </summary>
    Private _bFinalFooter As Boolean
    ''' <summary>
    ''' Filled by GetCRMNotes and printed by the summary block.
    ''' </summary>
    Private _sCRMNotes As String
    Private _typTerms As cls_Param
    ''' <summary>
    ''' Friday on or after the invoice date, set by GetHeader. The period-end text and the now-due
    ''' and overdue date windows are built from it.
    ''' </summary>
    Private _dteWeekEnd As DateTime
    ''' <summary>
    ''' Images found in the finished pages, filled by clsPrinting.GetPrintingImages.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Guards that make the summary and price-calculation blocks print only once, even when the
    ''' page loop runs again.
    ''' </summary>
    Private _bHasPrintedSummary As Boolean
    Private _bHasPrintedPriceCalc As Boolean
    ''' <summary>
    ''' Sum of the amounts of sub-lines named Fuel Levy, accumulated in GetConsignmentLines and
    ''' shown in the summary.
    ''' </summary>
    Private _decTotalFuelLevy As Decimal

#Region " Language Support Variables "

    ''' <summary>
    ''' Shared cache of template sections keyed by section code. It holds only the format loaded
    ''' last; the language, timestamp and name below decide when it is reloaded.
    ''' </summary>
    Private Shared _hstFormats As Hashtable
    Private Shared _lLastLanguageID As Long
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' Translated reprint text, refreshed by every constructor.
    ''' </summary>
    Private Shared _sReprint As String
    Private Shared _sLastFormatName As String

#End Region

    ''' <summary>
    ''' Volume and weight totals of the detail layout, reset when the first sub-line of the first
    ''' line is written.
    ''' </summary>
    Private _decVolTotal As Decimal
    Private _decWgtTotal As Decimal
    ''' <summary>
    ''' Total of the consignment's extra charges, recomputed by GetSummaryDetails.
    ''' </summary>
    Private _decExtraChargesTotal As Decimal
    ''' <summary>
    ''' Shared by all instances and loaded by the detail entry points. The standard prints reset
    ''' it to an empty consignment.
    ''' </summary>
    Private Shared _typConsignment As New cls_TMS_Consignment
    Private Shared _sInvoiceFileFormat As String = "%INVOICENO% - %CUSTOMERNAME%"
    ''' <summary>
    ''' Quote number of the consignment, looked up in GetHeader when the consignment has a quote ID.
    ''' </summary>
    Private _sConsignmentQuote As String

#End Region

    ''' <summary>
    ''' Prints the standard layout with a preview. Callers that already hold the invoice pass it in
    ''' to skip the reload.
    ''' </summary>
    Public Shared Sub PrintInvoice(lInvoiceID As Long, typConnection As IConnectionVars, Optional typInvoice As cls_FMS_InvoiceHeader = Nothing)
        Try
            If typInvoice Is Nothing Then typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)

            ' Reset so that consignment placeholders come from a blank consignment rather than
            ' from whatever a previous detail print left in the shared field.
            _typConsignment = New cls_TMS_Consignment
            Dim cls As New clsTMSInvoicePrint_Detail(typInvoice, typConnection, "INVOICE_PRINTING_FORMAT")
            cls.PrintDocument(True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the detail layout with a preview. Consignment data comes from the first invoice line
    ''' only, and the consignment's lines and extra charges are loaded into the shared field before
    ''' the instance is built.
    ''' </summary>
    Public Shared Sub PrintInvoice_Detail(lInvoiceID As Long, typConnection As IConnectionVars, Optional typInvoice As cls_FMS_InvoiceHeader = Nothing)
        Try
            If typInvoice Is Nothing Then typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            ' With no invoice lines, the shared consignment keeps whatever an earlier call left in
            ' it.
            If typInvoice.InvoiceLines.Length > 0 Then
                ' NumField1 of the first invoice line is read as the consignment ID.
                _typConsignment = clsConsignment.GetConsignment(typInvoice.InvoiceLines(0).NumField1, typConnection, False, False)
                _typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(_typConsignment.ID, typConnection, _
                                                                        EnumConsignmentLineTable.Consign, False)
                clsConsignmentExtraCharge.PopulateExtraChargeLines(clsConsignmentExtraCharge.GetConsignmentExtraCharges(_typConsignment, typConnection, EnumConsignmentExtraChargesTable.ConsignExtraCharge, False, False), _typConsignment, typConnection)
            End If

            Dim cls As New clsTMSInvoicePrint_Detail(typInvoice, typConnection, "INVOICE_PRINTING_FORMAT_DETAIL")
            cls.PrintDocument(True, True)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Does the same loading as PrintInvoice_Detail but returns the page markup without a preview.
    ''' The result stays an empty array if anything throws before the pages are built.
    ''' </summary>
    Public Shared Function GetInvoiceDetail_PrintPages(lInvoiceID As Long, typConnection As IConnectionVars, Optional typInvoice As cls_FMS_InvoiceHeader = Nothing) As String()
        GetInvoiceDetail_PrintPages = {}
        Try
            If typInvoice Is Nothing Then typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            If typInvoice.InvoiceLines.Length > 0 Then
                _typConsignment = clsConsignment.GetConsignment(typInvoice.InvoiceLines(0).NumField1, typConnection, False, False)
                _typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(_typConsignment.ID, typConnection, _
                                                                        EnumConsignmentLineTable.Consign, False)
                clsConsignmentExtraCharge.PopulateExtraChargeLines(clsConsignmentExtraCharge.GetConsignmentExtraCharges(_typConsignment, typConnection, EnumConsignmentExtraChargesTable.ConsignExtraCharge, False, False), _typConsignment, typConnection)
            End If

            Dim cls As New clsTMSInvoicePrint_Detail(typInvoice, typConnection, "INVOICE_PRINTING_FORMAT_DETAIL")
            GetInvoiceDetail_PrintPages = cls.PrintDocument(False, True)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Hands the invoice to the report named TMS_ManualInvoice instead of building pages here. The
    ''' hashtable keys are that report's placeholders, and the invoice is flagged as printed once
    ''' the print call returns.
    ''' </summary>
    Public Shared Sub PrintInvoice_Manual(lInvoiceID As Long, typConnection As IConnectionVars)
        Try
            Dim hstParameters As New Hashtable
            hstParameters("%invoiceid%") = lInvoiceID
            hstParameters("%type_enum_creditnotes%") = eInvoiceRecordType.CreditNotes
			hstParameters("%type_enum_quote%") = eInvoiceRecordType.Quote

			' Printer options are looked up for each invoice.
			Dim typPrinterSetting As PrintingOptions = clsPrintingOption.GetInvoicePrintingOption(lInvoiceID, typConnection)
			clsPrinting.Print("TMS_ManualInvoice", typConnection, hstParameters, typPrinterSetting)

			Call clsInvoice.UpdatePrintedFlag(lInvoiceID, LANTAVIA.Enums.YesNoType.YES, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
	''' <summary>
	''' retreive the pdf file name base on concaticated delimited string and delimit
	''' </summary>
	''' <param name="sDelimitedContent"></param>
	''' <param name="chrDelimiter">enter character used for the string delimitation</param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Private Shared Function GetPdfFilename(ByVal sDelimitedContent As String, ByVal chrDelimiter As Char,
	ByVal typConnection As IConnectionVars) As String
		Dim sResult As String = ""
		Try
			' Example: with ChrW(1) as delimiter, text whose parts are 1001, x and Customer yields
			' "1001 - Customer.PDF" before filtering. The second part is never read.
			Dim arrParts() As String = sDelimitedContent.Split(chrDelimiter)

			If IsArray(arrParts) Then
				' With fewer than three parts the result stays empty, which
				' PrintBatchManualInvoice treats as no file to write.
				If arrParts.Length > 2 Then
					sResult = arrParts(0) & " - " & arrParts(2).ToString
					sResult &= ".PDF"

					'filter the filename
					sResult = clsCommonFunctions.GetValidFilename(sResult, typConnection)
				End If
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sResult
	End Function
    ''' <summary>
    ''' Runs the manual-invoice report for each key of dicInvoiceIDs, either to one printer chosen
    ''' once up front or to one PDF per invoice. The dictionary value is read only in PDF mode, as
    ''' the delimited text that GetPdfFilename turns into a file name.
    ''' </summary>
    Public Shared Sub PrintBatchManualInvoice(dicInvoiceIDs As Dictionary(Of Long, String), _
                     prgProgress As Windows.Forms.ProgressBar, lblProgress As Windows.Forms.Label, typConnection As IConnectionVars, _
					   Optional bPrintToPDF As Boolean = False, Optional sPdfOutputFolder As String = "")
        Try

			Dim hstParameters As New Hashtable
			Dim prnSettings As New System.Drawing.Printing.PrinterSettings
			Dim sPdfFilename As String = ""
			Dim ppPreview As New Print_Preview.PrintPreview(False)

			' The print dialog is shown only for printer output; cancelling it returns before any
			' invoice is touched.
			If Not bPrintToPDF Then
				If ppPreview.ShowPrintDialog(prnSettings) <> Windows.Forms.DialogResult.OK Then Return
			End If

			prgProgress.Value = 0
			prgProgress.Maximum = dicInvoiceIDs.Count
			prgProgress.Visible = True
			lblProgress.Visible = True
			lblProgress.Text = "0 / " & CStr(dicInvoiceIDs.Count)

			Dim iProcessed As Integer = 0
			' The same hashtable is reused, and each pass overwrites the invoice ID key.
			For Each lInvoiceID As Long In dicInvoiceIDs.Keys
				hstParameters("%invoiceid%") = lInvoiceID
				hstParameters("%type_enum_creditnotes%") = eInvoiceRecordType.CreditNotes
				hstParameters("%type_enum_quote%") = eInvoiceRecordType.Quote

				If bPrintToPDF Then
					sPdfFilename = GetPdfFilename(dicInvoiceIDs(lInvoiceID), ChrW(1), typConnection)
					' The folder string is joined directly to the file name, so it has to end with
					' a path separator.
					If sPdfFilename <> "" Then Call clsPrinting.PrintToPDF(sPdfOutputFolder & sPdfFilename, "TMS_ManualInvoice", _
										  typConnection, hstParameters)
				Else
					Call clsPrinting.PrintToPrinter("TMS_ManualInvoice", prnSettings, typConnection, hstParameters)
				End If

				Call clsInvoice.UpdatePrintedFlag(lInvoiceID, LANTAVIA.Enums.YesNoType.YES, typConnection)

				prgProgress.Increment(1)

				iProcessed += 1
				lblProgress.Text = CStr(iProcessed) & " / " & CStr(dicInvoiceIDs.Count)
				' DoEvents lets the progress bar and label repaint while this loop runs on the UI
				' thread.
				Application.DoEvents()
			Next

			prgProgress.Value = prgProgress.Maximum

		Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Renders each invoice in the standard layout without a preview, appends all the pages to one
    ''' array and sends them to the printer as a single job with the merged image table.
    ''' PrintDocument flags each invoice as printed while its pages are built, before the final
    ''' print call.
    ''' </summary>
    Public Shared Sub PrintBatchInvoices(dicInvoiceIDs As Dictionary(Of Long, String), prgProgress As ProgressBar, lblProgress As Label, typConnection As IConnectionVars)
        Try
            Dim hstImages As New Hashtable
            Dim arrPages() As String = {}, lPages, iProcessed As Integer
            Dim typInvoice As cls_FMS_InvoiceHeader
            Dim aryPrintPages() As String
            Dim I As Integer

            prgProgress.Value = 0
            prgProgress.Maximum = dicInvoiceIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & CStr(dicInvoiceIDs.Count)
            For Each lInvoiceID As Long In dicInvoiceIDs.Keys
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
                ' Reset for each invoice so no consignment data carries over from the previous
                ' one.
                _typConsignment = New cls_TMS_Consignment
                Dim clsTMSInvoicePrint_Detail As New clsTMSInvoicePrint_Detail(typInvoice, typConnection, "INVOICE_PRINTING_FORMAT")
                aryPrintPages = clsTMSInvoicePrint_Detail.PrintDocument(False, False)
                ' Each pass adds this invoice's images to the table sent to the printer.
                For Each oKey As Object In clsTMSInvoicePrint_Detail.Images.Keys
                    hstImages(oKey) = clsTMSInvoicePrint_Detail.Images(oKey)
                Next

                lPages = arrPages.Length
                ' ReDim takes an upper bound, so old length plus new count minus 1 grows the array
                ' by exactly the new pages. Example: 3 pages held and 2 new gives bound 4 and
                ' length 5, and the loop copies into slots 3 and 4.
                ReDim Preserve arrPages(arrPages.Length + (aryPrintPages.Length - 1))
                For I = 0 To aryPrintPages.Length - 1
                    arrPages(lPages + I) = aryPrintPages(I)
                Next

                prgProgress.Increment(1)
                iProcessed += 1
                lblProgress.Text = CStr(iProcessed) & " / " & CStr(dicInvoiceIDs.Count)
                Application.DoEvents()
            Next
            prgProgress.Value = prgProgress.Maximum

            ' Nothing is sent to the printer when no invoice produced pages.
            If arrPages.Length > 0 Then
                Dim prtPrintPreview As New Print_Preview.PrintPreview(False)
                prtPrintPreview.PrintToPrinter(arrPages, typConnection.chlHandler.ApplicationObject, hstImages, True)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the shared section cache from the parameter set named by the format. Each row
    ''' becomes a cls_Param keyed by its Code column, and the newest LastUpdated is kept for later
    ''' change checks. The language and format name are recorded for the constructor's reload test;
    ''' on an empty result the cache and its stamps are left unchanged.
    ''' </summary>
    Private Sub LoadFormats(sInvoicePrintingFormat As String)
        Dim dstFormats As DataSet
        Dim typFormat As cls_Param
        Dim I As Integer

        Try
            dstFormats = _typConnection.prmParameters.GetParamDataset(sInvoicePrintingFormat, True, False)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstFormats)
                Case TrueFalseErrorType.Not_Empty
                    ' A new table replaces the old one, so sections from a previously loaded
                    ' format do not linger.
                    _hstFormats = New Hashtable
                    For I = 0 To dstFormats.Tables(0).Rows.Count - 1
                        typFormat = _typConnection.prmParameters.PopulateParam(dstFormats, I)
                        _hstFormats(dstFormats.Tables(0).Rows(I).Item("Code")) = typFormat
                    Next

                    'Get data from the last updated format
                    Dim dv As New DataView(dstFormats.Tables(0))
                    ' Sorting in descending order puts the most recent change in row 0.
                    dv.Sort = "LastUpdated DESC"
                    _dteLastUpdated = dv(0)("LastUpdated")

                    'Store the current language ID and format name
                    _lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID
                    _sLastFormatName = sInvoicePrintingFormat
                Case TrueFalseErrorType.Is_Empty
                    'no action
                Case TrueFalseErrorType.Error_Condition
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Private, so instances are created only by the shared entry points, which set the shared
    ''' consignment first. The constructor loads the company, debtor and trading terms for the
    ''' invoice's customer, refreshes the section cache when needed, and reads three consignment
    ''' printing settings as yes/no flags.
    ''' </summary>
    Private Sub New(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars, _
                    Optional ByVal sInvoiceFormatName As String = "INVOICE_PRINTING_FORMAT")
        Try
            Dim clsConsign As New clsDefaultValueVar(typConnection, "CONSIGN_INVOICE_PRINTING")
            _typConnection = typConnection
            _typInvoice = typInvoice
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            _typDebtor = clsDebtor.GetDebtor(_typInvoice.CustID, _typConnection, True, False)
            _sReprint = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Translation, _
                                                                  "Reprint", 2)
            ' Val turns non-numeric parameter text into 0, which leaves the financed flag False.
            If CInt(Val(_typConnection.prmParameters.GetParamID("PAYMENT_DETAIL", SearchParam_Types.ID, _typDebtor.PaymentDetailID, 10))) = 1 Then
                _bFinanced = True
            End If
            _typTerms = _typConnection.prmParameters.GetParamClass("TRADING_TERMS", _typDebtor.TermsID)

            ' The shared cache is reloaded when nothing is cached, when the user's language
            ' changed, when another format name is asked for, or when a template changed since the
            ' last load. It holds the sections of whichever format name was loaded last.
            If _hstFormats Is Nothing Or _lLastLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Or _sLastFormatName <> sInvoiceFormatName Then
                LoadFormats(sInvoiceFormatName)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, sInvoiceFormatName, typConnection) Then
                LoadFormats(sInvoiceFormatName)
            End If

            'set use financials
            If CLng(Val(clsConsign.GetValue("USE_FINANCIAL_MESSAGE", 1))) = clsYesNoVar.GetValue(typConnection, LANTAVIA.Enums.YesNoType.YES, LANTAVIA.Enums.ReturnTypes.ID) Then
                _bUseFinMess = True
            End If

            'set use remittance detail
            If CLng(Val(clsConsign.GetValue("NO_REMITTANCE_DETAILS", 1))) = clsYesNoVar.GetValue(typConnection, LANTAVIA.Enums.YesNoType.YES, LANTAVIA.Enums.ReturnTypes.ID) Then
                _bUseRemitDetails = False
            Else
                _bUseRemitDetails = True
            End If

            'set use trading name
            If CLng(Val(clsConsign.GetValue("USE_TRADING_NAME", 1))) = clsYesNoVar.GetValue(typConnection, LANTAVIA.Enums.YesNoType.YES, LANTAVIA.Enums.ReturnTypes.ID) Then
                _bUseTradingName = True
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header section once per document. PrintDocument repeats the same text on every
    ''' page and fills in the page numbers later. This method also sets _dteWeekEnd, which the
    ''' summary and remittance blocks depend on, so it has to run before them; iSectionHeight
    ''' receives the chosen section's height.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        GetHeader = ""

        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sName As String = ""
            Dim sAddress As String = ""
            Dim sCompanyDets As String = ""
            Dim sCompanyName As String = ""
            Dim sCompanyABN As String = ""
            Dim sCompanyAddress As String = ""
            Dim sCompanyABNOnly As String = ""
            Dim sOperAddress As String = ""
            Dim sAddressOneLine As String = ""
            Dim sOperAddressOneLine As String = ""
            Dim sCompanyPhone As String = ""
            Dim sCompanyFax As String = ""
            Dim sCompanyEmail As String = ""
            Dim typCNAddress As cls_Address = New cls_Address
            Dim lWeek As Integer
            Dim iDayOfWeek As Integer
            Dim sCreditInvoiceNo As String = ""
            Dim sCompanyTextOne As String = ""
            Dim sCompanyTextTwo As String = ""
            Dim sCompanyStateOne As String = ""
            Dim sCompanyStateTwo As String = ""

            ' The week number rounds partial weeks up. Example: day 45 gives Fix(6.43) = 6, and 45
            ' Mod 7 = 3 adds one, making week 7; day 49 stays at week 7.
            lWeek = CInt(Fix(_typInvoice.DateField1.DayOfYear / 7))
            If (_typInvoice.DateField1.DayOfYear Mod 7) > 0 Then
                lWeek += 1
            End If

            ' Days forward to Friday (DayOfWeek 5). Example: a Wednesday (3) gives 2, and a Friday
            ' gives 0, so a Friday is its own week end.
            iDayOfWeek = 5 - _typInvoice.DateField1.DayOfWeek
            ' Past Friday the count wraps into the next week. Example: a Saturday (6) gives 7 - 6
            ' + 5 = 6 days.
            If iDayOfWeek < 0 Then iDayOfWeek = 7 - _typInvoice.DateField1.DayOfWeek + 5
            _dteWeekEnd = _typInvoice.DateField1.AddDays(iDayOfWeek)

            ' add consignment information
            Call clsAddress.GetAddress(_typConnection, _typInvoice.CustAddrID, typCNAddress)

            ' A manually entered customer on the consignment overrides the invoice's customer name
            ' and address.
            If _typConsignment.CustomerManAddress = YesNoType.Yes Then
                sName = _typConsignment.CustomerName.ToUpper
                sAddress = _typConsignment.CustomerAddress.ToUpper
            Else
                sName = _typInvoice.CustName.ToUpper
                sAddress = typCNAddress.Address & vbCrLf & typCNAddress.Suburb.ToUpper & " "
                sAddress &= typCNAddress._StateCode.ToUpper & " " & typCNAddress.Postcode
            End If

            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.AGL, _typConnection, False) Then
                'with this module the tax number is labelled Tax ID and states are shown in full
                sCompanyTextOne = "Tax ID"
                sCompanyStateOne = _typCompanyInfo.PostalAddress._StateDescription.ToUpper
                sCompanyStateTwo = _typCompanyInfo.OperationAddress._StateDescription.ToUpper
            Else
                sCompanyTextOne = "ABN"
                sCompanyStateOne = _typCompanyInfo.PostalAddress._StateCode.ToUpper
                sCompanyStateTwo = _typCompanyInfo.OperationAddress._StateCode.ToUpper
            End If

            ' With the trading name option, only the name, tax label, one-line postal address and
            ' contact details are set. The company details block, the ABN-only text, the postal
            ' single-line address and both operation address forms stay empty, so those
            ' placeholders print blank.
            If _bUseTradingName Then
                With _typCompanyInfo
                    sCompanyName = .TradingName
                    sCompanyABN = sCompanyTextOne & " " & .ABN
                    With .PostalAddress
                        sAddressOneLine = .Address & ", " & .Suburb.ToUpper & " " & sCompanyStateOne & " " & .Postcode
                    End With
                    sCompanyPhone = .TelephoneNo
                    sCompanyFax = .FaxNo
                    sCompanyEmail = .EmailAddress
                End With
            Else
                With _typCompanyInfo
                    sCompanyName = .Name
                    sCompanyABN = .Name & "  " & sCompanyTextOne & ":- " & .ABN & vbCrLf
                    sCompanyABNOnly = .ABN
                    sCompanyPhone = .TelephoneNo
                    sCompanyFax = .FaxNo
                    sCompanyEmail = .EmailAddress

                    sCompanyDets = .Name & vbCrLf & sCompanyTextOne & " " & .ABN & vbCrLf
                    With .PostalAddress
                        sCompanyDets &= .Address & vbCrLf & .Suburb.ToUpper & " " & sCompanyStateOne & " " & .Postcode
                    End With
                    sCompanyDets &= vbCrLf & "Phone No. " & .TelephoneNo
                    sCompanyDets &= vbCrLf & "Fax No. " & .FaxNo

                    With .PostalAddress
                        ' In this branch the value spans two lines and goes to %CompanyAddress%;
                        ' the single-line postal form goes to %PostAddressOneLine%.
                        sAddressOneLine = .Address & vbCrLf & .Suburb.ToUpper & ", " & sCompanyStateOne & " " & .Postcode
                        sCompanyAddress &= .Address.Replace(vbCrLf, ", ") & " " & .Suburb.ToUpper & " " & sCompanyStateOne & " " & .Postcode
                    End With

                    With .OperationAddress
                        sOperAddress = .Address & vbCrLf & .Suburb.ToUpper & ", " & sCompanyStateTwo & " " & .Postcode
                        sOperAddressOneLine = .Address.Replace(vbCrLf, ", ") & " " & .Suburb.ToUpper & ", " & sCompanyStateTwo & " " & .Postcode
                    End With
                End With
            End If

            ' For a credit note that references an invoice, the referenced invoice number is
            ' fetched for %CreditInvoiceNo%; otherwise that placeholder prints blank.
            If _typInvoice.CreditNotesInvoiceID > 0 Then
                Dim clsInv As New clsInvoice
                clsInv.GetDetails(_typInvoice.CreditNotesInvoiceID, sCreditInvoiceNo, "", "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)
            End If

            ' Credit notes use their own header section. When the code is not in the cache the
            ' header comes out empty and iSectionHeight is left unchanged.
            If _bIsCreditNote Then
                stbBuilder.Append(GetReportXML("CreditDocumentHeader", iSectionHeight))
            Else
                stbBuilder.Append(GetReportXML("DocumentHeader", iSectionHeight))
            End If

            ' consignment information
            Try 'refer RFC 1725
                stbBuilder.Replace("%Consignment_Reference%", _typConsignment.Consignment_Reference)
                stbBuilder.Replace("%Cons_CustomerReference%", HtmlEncode(_typConsignment.CustomerReference))
                stbBuilder.Replace("%InvDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "DATE_Short")))
                stbBuilder.Replace("%ConDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typConsignment.PickupDate, "DATE_Short")))
                With _typConsignment.SenderAddress
                    sAddress = _typConsignment.SenderName & vbCrLf
                    sAddress &= .Address & vbCrLf & .Suburb.ToUpper & ", " & ._StateCode & " " & .Postcode
                    stbBuilder.Replace("%HeaderSender%", HtmlEncode(sAddress))
                End With

                With _typConsignment.ReceiverAddress
                    sAddress = _typConsignment.ReceiverName & vbCrLf
                    sAddress &= .Address & vbCrLf & .Suburb.ToUpper & ", " & ._StateCode & " " & .Postcode
                    stbBuilder.Replace("%HeaderReceiver%", HtmlEncode(sAddress))
                End With

                ' Due date from the customer's ageing rules; GetSummaryDetails makes the same call
                ' for its own due date.
                Dim dteDueDate As Date = clsDocumentAgeing.GetDueDate(_typInvoice.CustID, _typInvoice.DateField1, _typConnection, 1, 0)
                stbBuilder.Replace("%DueDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(dteDueDate, "DATE_Short")))
                stbBuilder.Replace("%TermsDesc%", HtmlEncode(_typTerms.Description))
                _sConsignmentQuote = ""
                ' The quote number is looked up only when the consignment has a quote ID;
                ' otherwise the placeholder prints blank.
                If _typConsignment.CNQuoteID > 0 Then _sConsignmentQuote = clsConsignment.GetCNQuoteNo(_typConsignment.CNQuoteID, _typConnection)
                stbBuilder.Replace("%QuoteNo%", HtmlEncode(_sConsignmentQuote))
                stbBuilder.Replace("%Cons_ServiceType%", HtmlEncode(_typConnection.prmParameters.GetParamClass("FREIGHT_TYPE", _typConsignment.FreightTypeID).Description))
            Catch ex As Exception
                'do nothing just to show that the error has been handled
            End Try

            stbBuilder.Replace("%CompanyDets%", sCompanyDets)
            ' Data values are HTML-encoded before insertion so characters such as < or & do not
            ' break the section markup.
            stbBuilder.Replace("%CompanyName%", HtmlEncode(sCompanyName))
            stbBuilder.Replace("%CompanyABN%", sCompanyABN)
            stbBuilder.Replace("%CompanyABNOnly%", sCompanyABNOnly)
            stbBuilder.Replace("%CompanyInfo.ABN%", "ABN: " & sCompanyABNOnly)
            stbBuilder.Replace("%CompanyBranch%", HtmlEncode(_typCompanyInfo.CompBranch))
            stbBuilder.Replace("%CompanyAddress%", HtmlEncode(sAddressOneLine))
            stbBuilder.Replace("%PostAddressOneLine%", HtmlEncode(sCompanyAddress))
            stbBuilder.Replace("%CompanyOpAddress%", HtmlEncode(sOperAddress))
            stbBuilder.Replace("%OperAddressOneLine%", HtmlEncode(sOperAddressOneLine))
            stbBuilder.Replace("%CompanyEmail%", sCompanyEmail)
            stbBuilder.Replace("%CompanyPhone%", sCompanyPhone)
            stbBuilder.Replace("%CompanyFax%", sCompanyFax)

            ' Customer name and address share one placeholder, separated by a line break.
            stbBuilder.Replace("%CustName%", HtmlEncode(sName & vbCrLf & sAddress))
            stbBuilder.Replace("%DebtorABN%", HtmlEncode(_typDebtor.ABN))
            stbBuilder.Replace("%DebtorBranch%", HtmlEncode(_typDebtor.CompBranch))

            stbBuilder.Replace("%PeriodEnd%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteWeekEnd, "DATE_Short")))
            ' The week prints as its number, a slash and the invoice year.
            stbBuilder.Replace("%Week%", HtmlEncode(lWeek & "/" & _typInvoice.DateField1.Year))
            stbBuilder.Replace("%AccountNo%", HtmlEncode(_typInvoice.CustCode))
            stbBuilder.Replace("%InvoiceNo%", HtmlEncode(_typInvoice.InvoiceNo))
            stbBuilder.Replace("%InvoiceDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "DATE_DDMMYY")))
            stbBuilder.Replace("%CreditInvoiceNo%", HtmlEncode(sCreditInvoiceNo))

            ' The reprint text appears only when the invoice was already flagged as printed when
            ' it was loaded. PrintDocument sets that flag after building the pages, so the next
            ' print of the same invoice shows it.
            If _typInvoice.InvoicePrintedFlag = YesNoType.YES Then
                stbBuilder.Replace("%Reprint%", HtmlEncode(_sReprint))
            Else
                stbBuilder.Replace("%Reprint%", "")
            End If


            GetHeader = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Picks the footer section: PageFooter while more pages follow, otherwise DocumentFooter.
    ''' FinancedMessage replaces DocumentFooter for financed debtors when financial messages are on.
    ''' Its height goes back through iSectionHeight, which PrintDocument passes as _iFooterHeight,
    ''' so the space reserved on the next page follows the footer chosen last.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        GetFooter = ""
        Dim stbBuilder As New System.Text.StringBuilder
        Dim sFooter As String = ""

        Try
            If _bUseFinMess Then
                If _bMoreToCome Then
                    sFooter = "PageFooter"
                ElseIf _bFinanced Then
                    sFooter = "FinancedMessage"
                Else
                    sFooter = "DocumentFooter"
                End If
            Else
                If _bMoreToCome Then
                    sFooter = "PageFooter"
                Else
                    sFooter = "DocumentFooter"
                End If
            End If
            Dim sSection As String = GetReportXML(sFooter, iSectionHeight)
            ' When the closing footer does not fit below the content, a PageFooter replaces it here
            ' and one more page is forced. _bFinalFooter makes that page carry only the header and
            ' footer. Example: content reaches 250 and DocumentFooter is 60 high; 297 - 250 = 47 <
            ' 60, so an extra page follows. The ByRef height now holds the PageFooter height.
            If Not _bMoreToCome And _dPageHeight - _iCurrPageHeight < iSectionHeight Then
                _bMoreToCome = True
                _bFinalFooter = True
                sSection = GetReportXML("PageFooter", iSectionHeight)
            End If
            stbBuilder.Append(sSection)
            ' The footer section receives the position where the page content ended as %LineY1%.
            stbBuilder.Replace("%LineY1%", _iCurrPageHeight)

            stbBuilder.Replace("%Terms%", HtmlEncode(_typTerms.Code))
            stbBuilder.Replace("%TermsDesc%", HtmlEncode(_typTerms.Description))
            stbBuilder.Replace("%TotalAmt%", _typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalAmount, "Currency"))

            GetFooter = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds every page, numbers them, collects their images, optionally shows a preview and flags
    ''' the invoice as printed. It returns the pages even after an error, possibly partial or empty.
    ''' Call it once per instance, because its counters, totals and once-only flags are never reset.
    ''' </summary>
    Private Function PrintDocument(bPreview As Boolean, bIsDetailInvoice As Boolean) As String()
        Dim iHeight As Integer
        Dim sHeader As String = ""
        Dim dicQuery As New Hashtable
        Dim iCreditLine As Integer
        Dim iPriceCalculation_Y As Integer

        Try
            _sPages = {}

			If _typInvoice.InvoiceLines IsNot Nothing Then
				If _typInvoice.InvoiceLines(0).NumField7 = 2 Then   'invoice is a credit note
					_bIsCreditNote = True
				Else
					_bIsCreditNote = False
				End If
			Else
				_bIsCreditNote = False
			End If

			' Starts True so that the first GetFooter call measures PageFooter and the loop runs
			' at least once.
			_bMoreToCome = True
			' The header text is built once and its height is applied to every page.
			sHeader = GetHeader(iHeight)
			' Called only to measure. With _bMoreToCome True it picks PageFooter, skips the
			' overflow check and stores that height as the footer space for the first page.
			GetFooter(_iFooterHeight)

			Do While _bMoreToCome
				_bMoreToCome = False
				' From the second pass on, the finished page is stored before a new one starts.
				If _iPageNumber > 0 Then
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New StringBuilder
					_iCurrPageHeight = 0
				End If
				_iPageNumber += 1
				_stbCurrentPage.Append(sHeader)
				_iCurrPageHeight += iHeight
				' iCreditLine collects each section's height and is cleared after every use,
				' because the section functions add to it.
				iCreditLine = 0
				' On the forced closing page only the header and footer are written.
				If Not _bFinalFooter Then
					If _bIsCreditNote Then
						' Available space is the page height minus the height used so far and the
						' reserved footer. Example: 297 - 60 header - 20 footer leaves 217 on a
						' fresh page.
						_stbCurrentPage.Append(GetCreditLines(_dPageHeight - _iCurrPageHeight - _iFooterHeight, iCreditLine))
						_iCurrPageHeight += iCreditLine
						iCreditLine = 0
					Else
						' GetLines runs on each page until every invoice line has been written;
						' _iLineCounter holds the line where the previous page stopped.
						If _typInvoice.InvoiceLines Is Nothing OrElse _iLineCounter < _typInvoice.InvoiceLines.Length Then
							_stbCurrentPage.Append(GetLines(_dPageHeight - _iCurrPageHeight - _iFooterHeight, iCreditLine, bIsDetailInvoice, iPriceCalculation_Y))
							_iCurrPageHeight += iCreditLine
							iCreditLine = 0
						End If
					End If

					' The summary runs only once every line is done on this page. If it does not
					' fit, it sets _bMoreToCome and prints on the next page.
					If Not _bMoreToCome Then
						_stbCurrentPage.Append(GetSummaryDetails(_dPageHeight - _iCurrPageHeight - _iFooterHeight, iCreditLine))
						_iCurrPageHeight += iCreditLine
						iCreditLine = 0
					End If

                    If Not _bMoreToCome And Not _bHasPrintedPriceCalc Then
                        ''consign pricing details.
                        _stbCurrentPage.Append(GetConsignmentPriceCalcDetail(_dPageHeight - _iCurrPageHeight - _iFooterHeight, iCreditLine, bIsDetailInvoice, iPriceCalculation_Y))
                        _iCurrPageHeight += iCreditLine
                        iCreditLine = 0
                        ' Marked done only if the block fitted; otherwise the next page tries
                        ' again.
                        _bHasPrintedPriceCalc = Not _bMoreToCome
                    End If

                    ' Remittance details follow only for invoices, not credit notes, and only when
                    ' everything before them fitted on this page.
                    If _bUseRemitDetails And Not _bIsCreditNote And Not _bMoreToCome Then
						If Not _bMoreToCome Then
							_stbCurrentPage.Append(GetRemittanceDetails(_dPageHeight - _iCurrPageHeight - _iFooterHeight, iCreditLine))
							_iCurrPageHeight += iCreditLine
							iCreditLine = 0
						End If
					End If
				End If
				' The footer goes last. If the closing footer does not fit, GetFooter sets
				' _bMoreToCome and the loop makes one more page.
				_stbCurrentPage.Append(GetFooter(_iFooterHeight))
			Loop

			' The last page is stored here because the loop stores a page only when it starts the
			' next one.
			ReDim Preserve _sPages(_sPages.Length)
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

			' Page numbers are filled in only now, because the total count is unknown while pages
			' are built. Example: with 3 pages, the second gets %PageNo% 2 and %NumPages% 3.
			For I As Integer = 0 To _sPages.Length - 1
				_stbCurrentPage = New System.Text.StringBuilder(_sPages(I))
				_stbCurrentPage.Replace("%PageNo%", I + 1)
				_stbCurrentPage.Replace("%NumPages%", _sPages.Length)
				_sPages(I) = _stbCurrentPage.ToString
			Next

			' Images are collected from every page's markup.
			clsPrinting.GetPrintingImages(String.Join("", _sPages), _hstImages, _typConnection)


			Dim ppPreview As New Print_Preview.PrintPreview(False)

			If _typConnection.chlHandler.SuppressMessages Then Print_Preview.PrintPreview.SuppressErrors = True
			If bPreview = True Then
				' Super users get the preview in editing mode.
				If _typConnection.chlHandler.SecurityObject.IsSuperUser Then ppPreview.EditingMode = True
				ppPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages)
			End If

			' The preview class keeps its error in a shared member. Any recorded error is reported
			' here and then cleared so it is not reported again for the next document.
			If Not Print_Preview.PrintPreview.ErrorException Is Nothing Then
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
			End If
			Print_Preview.PrintPreview.ErrorException = Nothing

			' The invoice is flagged as printed whether or not a preview was shown, so building
			' pages for a batch also counts as printing.
			Call clsInvoice.UpdatePrintedFlag(_typInvoice.ID, LANTAVIA.Enums.YesNoType.YES, _typConnection)

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return _sPages
	End Function

    ''' <summary>
    ''' Writes invoice lines from _iLineCounter onward into iAvailable units of space and adds the
    ''' height used to iSectionHeight. Each line gets a consignment header when its ID differs from
    ''' the last one written, then its sub-lines, then its footer. A line that runs out of space
    ''' leaves the counters where it stopped so the next page carries on; iPriceCalculation_Y passes
    ''' back where the price calculation block starts.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, bIsDetailInvoice As Boolean, ByRef iPriceCalculation_Y As Integer) As String
        GetLines = ""

        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sConsignmentHeader As String = ""
            Dim iHeight As Integer
            Dim iLineCounterUsed As Integer
            Dim iLineSubSection As Integer
            Dim iFooterCounterUsed As Integer
            Dim bLastLineFull As Boolean
            Dim sConsignmentLines As String

            ' iHeight is the absolute position on the page where the next section goes.
            iHeight = _iCurrPageHeight
            ' The ConsignmentHeader height doubles as the least space a line needs before it is
            ' started.
            sConsignmentHeader = GetReportXML("ConsignmentHeader", iLineSubSection)
            sConsignmentLines = sConsignmentHeader

            ' Using the field as the loop variable keeps the resume point between pages; after a
            ' full run it equals the line count, which PrintDocument checks.
            For _iLineCounter = _iLineCounter To _typInvoice.InvoiceLines.Length - 1
                bLastLineFull = False

                If iAvailable < iLineSubSection Then
                    _bMoreToCome = True
                    Exit For
                Else
                    ' _lLastLineID starts at 0, so a line with a nonzero ID gets a header the
                    ' first time it is met. A line resumed on a new page keeps its ID, so its
                    ' header is not repeated and its sub-lines continue from _iSubLineCounter.
                    If _lLastLineID <> _typInvoice.InvoiceLines(_iLineCounter).ID Then
                        stbBuilder.Append(GetConsignmentHeader(sConsignmentLines, iHeight, bIsDetailInvoice))
                        _lLastLineID = _typInvoice.InvoiceLines(_iLineCounter).ID
                        _iSubLineCounter = 0
                        bLastLineFull = True
                    End If

                    iLineCounterUsed = 0
                    stbBuilder.Append(GetConsignmentLines(iAvailable, iHeight, iLineCounterUsed, bIsDetailInvoice, iPriceCalculation_Y))
                    ' When a header was written, at least the header height is charged. Example: a
                    ' header of 12 with sub-lines of 9 charges 12, while sub-lines of 20 charge
                    ' 20; with no header the sub-line height is charged as it is.
                    If iLineCounterUsed > iLineSubSection Or Not bLastLineFull Then
                        iSectionHeight += iLineCounterUsed
                        iAvailable -= iLineCounterUsed
                    Else
                        iSectionHeight += iLineSubSection
                        iAvailable -= iLineSubSection
                    End If

                    ' iHeight moves by the sub-line height only, so the footer sits right below
                    ' the sub-lines.
                    iHeight += iLineCounterUsed

                    ' The last argument is the bottom of the content so far, which the footer uses
                    ' for its %LineY2% value.
                    stbBuilder.Append(GetConsignmentFooter(iAvailable, iHeight, iFooterCounterUsed, _iCurrPageHeight + iSectionHeight))

                    If _bMoreToCome Then
                        Exit For
                    Else
                        iSectionHeight += iFooterCounterUsed
                        ' Re-syncs the write position with the charged height, which can exceed
                        ' the sub-line height when a header was charged.
                        iHeight = _iCurrPageHeight + iSectionHeight
                        iAvailable -= iFooterCounterUsed
                    End If
                End If
            Next

            GetLines = stbBuilder.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Fills the container or fleet placeholders from a database function for the consignment,
    ''' using the first row only. When the function returns no rows, the text placeholders print
    ''' blank and the length prints 0. Returns True once the replacements are done and False if an
    ''' exception occurred.
    ''' </summary>
    Private Function SetContainerOrFleetDetail(ByRef stbBuilder As System.Text.StringBuilder, lConsignmentID As Long) As Boolean
        SetContainerOrFleetDetail = False

        Try
            Dim sContainerOrFleet As String = ""
            Dim sContainerOrFleetNo As String = ""
            Dim decLength As Decimal = 0.0

            With _typConnection.dbcConnector
                ' The consignment ID is a Long, so it goes into the query text as a number.
                Dim dstDetails As DataSet = .GetDataSet("SELECT * FROM dbo.GetCNContainerOrFleetInfo(" & lConsignmentID & ")")
                Select Case .DatasetIsEmpty(dstDetails)
                    Case TrueFalseErrorType.Not_Empty
                        With dstDetails.Tables(0)
                            sContainerOrFleet = .Rows(0).Item("FleetOrContainer").ToString
                            sContainerOrFleetNo = .Rows(0).Item("FleetOrContainerNo").ToString
                            decLength = Val(.Rows(0).Item("Length").ToString)
                        End With
                    Case TrueFalseErrorType.Error_Condition
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With

            stbBuilder.Replace("%ContainerOrFleet%", HtmlEncode(sContainerOrFleet))
            stbBuilder.Replace("%ContainerOrFleetNo%", HtmlEncode(sContainerOrFleetNo))
            stbBuilder.Replace("%ContainerLength%", decLength)

            SetContainerOrFleetDetail = True


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

	''' <summary>
	''' Writes one PriceCalculation section per non-blank row of the consignment's charge breakdown,
	''' starting 10 units below the position GetConsignmentLines reported. If the space left is
	''' smaller than one section height, it writes nothing and requests another page. PrintDocument
	''' then retries on later pages until _bHasPrintedPriceCalc is set.
	''' </summary>
	Private Function GetConsignmentPriceCalcDetail(iAvailable As Integer, ByRef iSectionHeight As Integer, bIsDetailInvoice As Boolean, iPriceCalculation_Y As Integer) As String
        GetConsignmentPriceCalcDetail = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sConsignmentHeader As String = ""
            Dim iHeight As Integer
            Dim sConsignmentLines As String
            Dim iLineCounterUsed As Integer
            Dim iLineSubSection As Integer
            Dim bLastLineFull As Boolean
            Dim arrCharges() As String
            Dim sDetail As String = ""

            iHeight = iPriceCalculation_Y + 10
            sConsignmentHeader = GetReportXML("PriceCalculation", iLineSubSection)
            sConsignmentLines = sConsignmentHeader
            bLastLineFull = False

            ''if there is not available then we shoud run to the next page.
            If iAvailable < iLineSubSection Then
                _bMoreToCome = True
            Else
                ' Each row is charged a fixed 3 units of height. Example: four charge rows add 12
                ' to iSectionHeight.
                iLineCounterUsed = 3
                'calculation should always be recalculated for inv print
                ''Get calculation detail
                arrCharges = clsConsignment.GetConsignmentCharges(_typConsignment, _typConnection).Split(vbCrLf)
                If IsArray(arrCharges) Then
                    For x As Integer = 0 To arrCharges.Length - 1
                        If Trim(arrCharges(x)) <> "" Then
                            ' Each row starts from a fresh copy of the section text, so its
                            ' placeholders are available again; the leading line break separates
                            ' the copies.
                            sDetail = vbCrLf & sConsignmentLines.Replace("%PriceCalculation_LineY%", iHeight)
                            sDetail = sDetail.Replace("%DETAIL%", arrCharges(x))
                            stbBuilder.Append(sDetail)


                            If iLineCounterUsed > iLineSubSection Or Not bLastLineFull Then
                                iSectionHeight += iLineCounterUsed
                                iAvailable -= iLineCounterUsed
                            Else
                                iSectionHeight += iLineCounterUsed
                                iAvailable -= iLineCounterUsed
                            End If

                            If x > 0 Then iHeight += iLineCounterUsed
                        End If

                    Next


                End If
            End If

            GetConsignmentPriceCalcDetail = stbBuilder.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
	End Function
	''' <summary>
	''' Credit-note counterpart of GetLines. For each invoice line from _iLineCounter it writes a
	''' CreditNoteHeader, the sub-lines through GetCreditDetails and a CreditNoteFooter, stopping
	''' with _bMoreToCome when any of them does not fit. Unlike GetLines, it writes the header again
	''' when a line resumes on a new page.
	''' </summary>
	Private Function GetCreditLines(iAvailable As Integer, ByRef iSectionHeight As Integer) As String
		GetCreditLines = ""
		Try
			Dim stbBuilder As New System.Text.StringBuilder
			Dim sConsignmentHeader As String = ""
			Dim iHeight As Integer
			Dim iLineSubSection As Integer

			iHeight = _iCurrPageHeight
			sConsignmentHeader = GetReportXML("CreditNoteHeader", iLineSubSection)
			Dim iDetails As Integer

			For _iLineCounter = _iLineCounter To _typInvoice.InvoiceLines.Length - 1
				If iAvailable < iLineSubSection Then
					_bMoreToCome = True
					Exit For
				Else
					' Appending the raw section and then replacing across the whole builder works
					' because earlier sections already had their placeholders filled; only the new
					' copy still contains them.
					stbBuilder.Append(sConsignmentHeader)
					' _iSubLineCounter restarts only for a new line ID, so a split line continues
					' with its next sub-line.
					If _lLastLineID <> _typInvoice.InvoiceLines(_iLineCounter).ID Then _iSubLineCounter = 0
					_lLastLineID = _typInvoice.InvoiceLines(_iLineCounter).ID
					With _typInvoice.InvoiceLines(_iLineCounter)
						' Y placeholders are offsets from the current position: one above it, at
						' it, and one header height below it.
						stbBuilder.Replace("%LineY1%", iHeight - 1)
						stbBuilder.Replace("%LineY2%", iHeight)
						stbBuilder.Replace("%LineY3%", iHeight + iLineSubSection)
						stbBuilder.Replace("%ConDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(.DateField1, "DATE_DDMMYY")))
						stbBuilder.Replace("%ConReference%", HtmlEncode(.TextField1))
						stbBuilder.Replace("%ConNumber%", HtmlEncode(.TextField8))
						stbBuilder.Replace("%CustReference%", HtmlEncode(.TextField9))
						stbBuilder.Replace("%ConCreditHeaderNote%", HtmlEncode(.Notes))
					End With
					iSectionHeight += iLineSubSection
					iAvailable -= iLineSubSection
					iHeight += iLineSubSection

					iDetails = 0
					stbBuilder.Append(GetCreditDetails(iAvailable, iHeight, iDetails))
					iSectionHeight += iDetails
					iHeight += iDetails
					iAvailable -= iDetails
					' If the sub-lines ran out of space the footer is not tried, and the line
					' resumes on the next page.
					If _bMoreToCome Then Exit For

					iDetails = 0
					stbBuilder.Append(GetCreditFooter(iAvailable, iHeight, iDetails))
					iSectionHeight += iDetails
					iHeight += iDetails
					iAvailable -= iDetails
					If _bMoreToCome Then Exit For
				End If
			Next

			GetCreditLines = stbBuilder.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

    ''' <summary>
    ''' Writes a CreditLineDetail section for each sub-line of the current line from
    ''' _iSubLineCounter, one section high each, and stops at the first that does not fit. iHeight
    ''' is passed by value, so the caller moves its own position by the height returned.
    ''' </summary>
    Private Function GetCreditDetails(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer) As String
        GetCreditDetails = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sConsignmentHeader As String = ""
            Dim iLineSubSection As Integer

            sConsignmentHeader = GetReportXML("CreditLineDetail", iLineSubSection)

            For _iSubLineCounter = _iSubLineCounter To _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines.Length - 1
                If iAvailable < iLineSubSection Then
                    _bMoreToCome = True
                    Exit For
                Else
                    stbBuilder.Append(sConsignmentHeader)
                    With _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines(_iSubLineCounter)
                        stbBuilder.Replace("%LineY1%", iHeight)
                        stbBuilder.Replace("%LineY11%", iHeight + iLineSubSection - 3)
                        stbBuilder.Replace("%LineY2%", iHeight + iLineSubSection)
                        stbBuilder.Replace("%LineY3%", iHeight)
                        stbBuilder.Replace("%ConsignmentNo%", HtmlEncode(.TextField1))
                        stbBuilder.Replace("%ConsignmentRef%", HtmlEncode(.TextField2))
                        stbBuilder.Replace("%CustomerRef%", HtmlEncode(.TextField3))
                        stbBuilder.Replace("%ConsignmentCreditLineNote%", HtmlEncode(.TextField4))
                        stbBuilder.Replace("%ChargeDetails%", HtmlEncode(.TextField5))
                        stbBuilder.Replace("%ChargeAmount%", _typConnection.mlpProcessor.FormatNumber(.NumField1, "Currency"))
                    End With
                    iHeight += iLineSubSection

                    iSectionHeight += iLineSubSection
                    iAvailable -= iLineSubSection
                End If
            Next

            GetCreditDetails = stbBuilder.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes the CreditNoteFooter for the current line and adds its GST and amount to the running
    ''' totals. When there is no room it returns empty, sets _bMoreToCome and leaves the totals
    ''' untouched.
    ''' </summary>
    Private Function GetCreditFooter(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer) As String
        GetCreditFooter = ""
        Dim stbBuilder As New System.Text.StringBuilder
        Dim sConsignmentFooter As String = ""
        Dim iLineSubSection As Integer

        Try
            sConsignmentFooter = GetReportXML("CreditNoteFooter", iLineSubSection)
            If iAvailable < iLineSubSection Then
                _bMoreToCome = True
                Return ""
            Else
                stbBuilder.Append(sConsignmentFooter)
                With _typInvoice.InvoiceLines(_iLineCounter)
                    stbBuilder.Replace("%LineY1%", iHeight)
                    stbBuilder.Replace("%LineY2%", iHeight + iLineSubSection)
                    stbBuilder.Replace("%LineY3%", iHeight)
                    stbBuilder.Replace("%LineY31%", iHeight + 4)
                    With _typInvoice.InvoiceLines(_iLineCounter)
                        stbBuilder.Replace("%ChargeAmount%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField3, "Currency")))
                        stbBuilder.Replace("%TotalAmount%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, "Currency")))
                        ' %TotalGST% and %TotalAmountBeforeGST% use this line's GST. Example: a
                        ' line amount of 110 with line GST of 10 gives 100.
                        stbBuilder.Replace("%TotalGST%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField3, "Currency")))
                        stbBuilder.Replace("%TotalAmountBeforeGST%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount - .NumField3, "Currency")))
                        ' These totals feed the summary subtotal and the remittance block.
                        _decGSTTotal += .NumField3
                        _decCurTotal += .Amount
                    End With
                End With
                iSectionHeight += iLineSubSection

                GetCreditFooter = stbBuilder.ToString
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Fills a copy of the ConsignmentHeader section for the current invoice line. Sender and
    ''' receiver show a name, then suburb, state and postcode from the addresses whose IDs are in
    ''' NumField5 and NumField6. In detail mode the placeholders come from the shared consignment,
    ''' but the filled text is replaced by an empty string, so only the standard layout prints this
    ''' header.
    ''' </summary>
    Private Function GetConsignmentHeader(sConsignmentHeader As String, iPageHeight As Integer, bIsDetailInvoice As Boolean) As String
        Try
            Dim stbBuilder As New System.Text.StringBuilder(sConsignmentHeader)
            Dim sSender As String = ""
            Dim sReceiver As String = ""
            Dim typCNAddress As New cls_Address
            Dim typCNQouteAddress As New cls_Address
            Dim sConsignmentNoteHeader As String = ""

            With _typInvoice.InvoiceLines(_iLineCounter)
                stbBuilder.Replace("%LineY1%", iPageHeight - 1)
                stbBuilder.Replace("%LineY2%", iPageHeight)
                stbBuilder.Replace("%LineY3%", iPageHeight + 4)
                stbBuilder.Replace("%LineY4%", iPageHeight + 6)
                stbBuilder.Replace("%LineY5%", iPageHeight + 9)
                stbBuilder.Replace("%LineY55%", iPageHeight + 8)

                Call clsAddress.GetAddress(_typConnection, CLng(.NumField5), typCNAddress)
                Call clsAddress.GetAddress(_typConnection, CLng(.NumField6), typCNQouteAddress)

                sSender = .TextField6 & vbCrLf
                sSender &= typCNAddress.Suburb & vbCrLf & typCNAddress._StateCode
                sSender &= " " & typCNAddress.Postcode

                sReceiver = .TextField7 & vbCrLf
                sReceiver &= typCNQouteAddress.Suburb & vbCrLf & typCNQouteAddress._StateCode
                sReceiver &= " " & typCNQouteAddress.Postcode

                sConsignmentNoteHeader = .TextField8


                'set cns information
                If bIsDetailInvoice Then
                    With _typConsignment
                        stbBuilder.Replace("%PickupDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(.PickupDate, "DATE_DDMMYY")))
                        stbBuilder.Replace("%ConsignmentNo%", HtmlEncode(.Consignment_Number))
                        stbBuilder.Replace("%LantarexRef%", HtmlEncode(.Consignment_Reference))
                        stbBuilder.Replace("%CustomerRef%", HtmlEncode(.CustomerReference))
                        stbBuilder.Replace("%FreightType%", HtmlEncode(_typConnection.prmParameters.GetParamClass("FREIGHT_TYPE", .FreightTypeID).Code))
                        stbBuilder.Replace("%SenderDetail%", HtmlEncode(sSender))
                        stbBuilder.Replace("%ReceiverDetail%", HtmlEncode(sReceiver))
                        SetContainerOrFleetDetail(stbBuilder, _typConsignment.ID)
                        stbBuilder.Replace("%ConDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typConsignment.DateEntered, "DATE_DDMMYY")))
                        stbBuilder.Replace("%ConNumber%", HtmlEncode(_typConsignment.Consignment_Number))
                        stbBuilder.Replace("%CustReference%", HtmlEncode(_typConsignment.CustomerReference))
                        stbBuilder.Replace("%ConReference%", HtmlEncode(_typConsignment.Consignment_Reference))
                        stbBuilder.Replace("%SenderName%", HtmlEncode(""))
                    End With
                Else
                    stbBuilder.Replace("%ConDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(.DateField1, "DATE_DDMMYY")))
                    stbBuilder.Replace("%ConNumber%", HtmlEncode(.TextField1))
                    stbBuilder.Replace("%CustReference%", HtmlEncode(.TextField5))
                    stbBuilder.Replace("%ConsignNumber%", HtmlEncode(.TextField8))
                    stbBuilder.Replace("%ConsignCustRef%", HtmlEncode(.TextField9))
                    stbBuilder.Replace("%SenderName%", HtmlEncode(sSender & vbCrLf & sReceiver))
                    stbBuilder.Replace("%ConRefNumber%", HtmlEncode(sConsignmentNoteHeader))
                End If

            End With

            sConsignmentHeader = stbBuilder.ToString
            If bIsDetailInvoice Then sConsignmentHeader = ""
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sConsignmentHeader
    End Function

    ''' <summary>
    ''' Writes the ConsignmentFooter for the current invoice line and adds its NumField3 and Amount
    ''' to the GST and running totals. iSectionHeight receives the footer height whether or not the
    ''' footer fits.
    ''' </summary>
    Private Function GetConsignmentFooter(iAvailable As Integer, iPageHeight As Integer, ByRef iSectionHeight As Integer, iBottomPosition As Integer) As String
        GetConsignmentFooter = ""
        Dim stbBuilder As New System.Text.StringBuilder
        Dim sConsignmentFooter As String = ""

        Try
            sConsignmentFooter = GetReportXML("ConsignmentFooter", iSectionHeight)
            If iAvailable < iSectionHeight Then
                _bMoreToCome = True
                Return ""
            Else
                stbBuilder.Append(sConsignmentFooter)

                stbBuilder.Replace("%LineY1%", (iPageHeight - 1))
                ' %LineY2% is the bottom of the content so far plus this footer's height. Example:
                ' a content bottom of 180 and a footer of 8 give 188.
                Dim iLineY2 As Integer = iBottomPosition + iSectionHeight
                stbBuilder.Replace("%LineY2%", (iLineY2))
                stbBuilder.Replace("%LineY3%", iPageHeight)
                stbBuilder.Replace("%LineY4%", (iPageHeight + 4))
                With _typInvoice.InvoiceLines(_iLineCounter)
                    stbBuilder.Replace("%ChargeAmount%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField3, "Currency")))
                    stbBuilder.Replace("%TotalAmount%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, "Currency")))
                    stbBuilder.Replace("%ConNumber%", HtmlEncode(.TextField1))
                    _decGSTTotal += .NumField3
                    _decCurTotal += .Amount
                End With

                GetConsignmentFooter = stbBuilder.ToString
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

	'get the sublines informaltion and detects the fee charge type
	'add extra line for pallet
	Private Function GetConsignmentLines(iAvailable As Integer, iPageHeight As Integer, ByRef iSectionHeight As Integer, bIsDetailInvoice As Boolean, ByRef iPriceCalculation_Y As Integer) As String
		GetConsignmentLines = ""
		Try
			Dim stbBuilder As New System.Text.StringBuilder
			Dim sLineDetail As String = ""  'line detail
			Dim decLineDetailHeight As Decimal  'line detail hieght
			Dim sExtraChargesDetail As String = ""  'line detail for extra charges
			Dim sExtralineDetail As String = "" 'extra line info below line detail
			Dim decSubHeight As Decimal
			Dim decHeight As Decimal = iPageHeight
			Dim decExtralineHeight As Decimal
			Dim decExtraChargeHeight As Decimal
			Dim bIsDisplayEqual As Boolean
			Dim bIsExtraCharge As Boolean
			Dim decEqu As Decimal
			Dim lZoneID As Long
			Dim lAddrID As Long
			Dim dteDate As Date
			Dim iAvailableCache As Integer
			Dim sFuelLevyPercent As String = ""
			' These totals are reset only when the first line starts, so the summary shows the
			' volume and weight of every line.
			If _iLineCounter = 0 And _iSubLineCounter = 0 Then
				_decVolTotal = 0.0
				_decWgtTotal = 0.0
			End If
			Dim lConsignmentID As Long = 0
			' The invoice line's NumField1 serves as the consignment ID for the fuel levy rate
			' lookup.
			lConsignmentID = _typInvoice.InvoiceLines(_iLineCounter).NumField1
			lAddrID = _typInvoice.CustID
			dteDate = _typInvoice.InvoiceLines(_iLineCounter).DateField1

			'get the line heights
			sLineDetail = GetReportXML("LineDetail", decLineDetailHeight)
			sExtraChargesDetail = GetReportXML("ExtraChargeLineDetail", decExtraChargeHeight)
			sExtralineDetail = GetReportXML("ExtraConsLine", decExtralineHeight)
			decSubHeight = decHeight
			' A separate available-space counter for the second cursor, starting from the same
			' amount.
			iAvailableCache = iAvailable 'assign the available hieght
			For _iSubLineCounter = _iSubLineCounter To _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines.Length - 1
				With _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines(_iSubLineCounter)
					decEqu = 0.0
					bIsDisplayEqual = False
					bIsExtraCharge = False

					'detect if fee information by searching the fee fields
					If .NumField3 = 0.0 And .TextField2.Trim = "" Then  'fee information
                        ' A fee row needs a full extra-charge height; otherwise the loop stops
                        ' here with _iSubLineCounter left on this row.
                        If iAvailable < decExtraChargeHeight Then
                            _bMoreToCome = True
                            Exit For
                        End If

                        ' Fuel levy rows add their amount to the levy total and show the
                        ' consignment's formatted rate with a % sign in brackets after the charge
                        ' text.
                        If .TextField1 = "Fuel Levy" Then
                            _decTotalFuelLevy += .NumField1
                            sFuelLevyPercent = " (" & GetFuelLevyPercent(_typInvoice.CustID, dteDate, lConsignmentID) & "%)"
                        Else
                            sFuelLevyPercent = ""
                        End If


						stbBuilder.Append(sExtraChargesDetail)
						bIsExtraCharge = True
					ElseIf _iSubLineCounter = 0 Then    'reduce the score if the line exceeds the height or if it is the last line
						If iAvailable < decLineDetailHeight Then
							_bMoreToCome = True
							Exit For
						Else
							decSubHeight += decExtralineHeight

                            ''reduce available height for equ line. -3 is due to height of equ = 33 and height of cubic row = 30, so that excess 3 will reduce the available height
							iAvailableCache -= 3
							' The equivalent figure is the cubic conversion of this row's
							' NumField4 for the customer, the invoice line's date and the
							' consignment's charge zone.
							lZoneID = clsConsignment.GetChargeZoneID(_typInvoice.InvoiceLines(_iLineCounter).NumField1, _typConnection)
							decEqu = clsPricingInstance.GetConsignmentPricing(_typConnection).GetCubicConversion(lAddrID, dteDate, .NumField4, lZoneID, False)
							stbBuilder.Append(sExtralineDetail)
						End If
					Else
						' Later non-fee rows are checked against the second cursor's space.
						If iAvailableCache < decExtralineHeight Then
							_bMoreToCome = True
							Exit For
						Else
							stbBuilder.Append(sExtralineDetail)
							bIsDisplayEqual = True
						End If
					End If


					' Only the row at index 0 shows the consignment date, number and references;
					' other rows blank them so no placeholders are left in their copies.
					If _iSubLineCounter = 0 Then
						'consignment detail
                        stbBuilder.Replace("%ConDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typConsignment.DateEntered, "DATE_DDMMYY")))
						stbBuilder.Replace("%ConNumber%", HtmlEncode(_typConsignment.Consignment_Number))
                        stbBuilder.Replace("%CustReference%", HtmlEncode(_typConsignment.CustomerReference))
                        stbBuilder.Replace("%ConReference%", HtmlEncode(_typConsignment.Consignment_Reference))
                        stbBuilder.Replace("%SenderName%", HtmlEncode(""))
                    Else
                        'empty label
                        stbBuilder.Replace("%ConDate%", HtmlEncode(""))
                        stbBuilder.Replace("%ConNumber%", HtmlEncode(""))
                        stbBuilder.Replace("%CustReference%", HtmlEncode(""))
                        stbBuilder.Replace("%ConReference%", HtmlEncode(""))
                        stbBuilder.Replace("%SenderName%", HtmlEncode(""))
                    End If

                    ' Rows on the second cursor are placed at decSubHeight; fee rows and the first
                    ' row are placed at decHeight with their own fixed offsets.
                    If bIsDisplayEqual Then
                        stbBuilder.Replace("%LineY1%", decSubHeight)
                        stbBuilder.Replace("%LineY2%", decSubHeight + decExtralineHeight)
                        stbBuilder.Replace("%LineY3%", decSubHeight)
                    Else
                        stbBuilder.Replace("%LineY1%", decHeight - 1)
                        If bIsExtraCharge Then  'extra charge
                            stbBuilder.Replace("%LineY2%", decHeight + 4)
                            stbBuilder.Replace("%LineY3%", decHeight)
                        Else
                            stbBuilder.Replace("%LineY2%", decHeight + 13)
                            stbBuilder.Replace("%LineY3%", decHeight)
                            stbBuilder.Replace("%LineY4%", decHeight + 4)
                            stbBuilder.Replace("%LineY5%", decHeight + 8)
                        End If
                    End If

                    'return the current position, used for price calculation positioning
                    iPriceCalculation_Y = decSubHeight

					' In detail mode the item columns come from the consignment line at the same
					' index as this sub-line, with values looked up by the sub-line's LineID
					' against LineNumber. A consignment line with zero items prints only a
					' quantity of 0.
					If bIsDetailInvoice Then
						'item descr
						stbBuilder.Replace("%ItemDesc%", HtmlEncode(.TextField2))

                        If _typConsignment.ConsignmentLines.Length > 0 AndAlso _iSubLineCounter < _typConsignment.ConsignmentLines.Length Then
                            If _typConsignment.ConsignmentLines(_iSubLineCounter).Items = 0 Then
                                stbBuilder.Replace("%ItemQty%", HtmlEncode(0))
                                stbBuilder.Replace("%ItemPrice%", HtmlEncode(""))
                                stbBuilder.Replace("%ItemWeight%", HtmlEncode(""))
                                stbBuilder.Replace("%ItemLength%", HtmlEncode(""))
                                stbBuilder.Replace("%ItemWidth%", HtmlEncode(""))
                                stbBuilder.Replace("%ItemHeight%", HtmlEncode(""))
                                stbBuilder.Replace("%ItemCubic%", HtmlEncode(""))
                                stbBuilder.Replace("%ItemAmount%", HtmlEncode(""))

                            Else
                                'item qty
                                stbBuilder.Replace("%ItemQty%", HtmlEncode(.NumField3))

                                'item unit price 
                                stbBuilder.Replace("%ItemPrice%", HtmlEncode(GetConsignmentLineDetail("LineUnitPrice", .LineID)))

                                'dimensions
                                stbBuilder.Replace("%ItemWeight%", HtmlEncode(GetConsignmentLineDetail("Weight", .LineID)))
                                stbBuilder.Replace("%ItemLength%", HtmlEncode(GetConsignmentLineDetail("Length", .LineID)))
                                stbBuilder.Replace("%ItemWidth%", HtmlEncode(GetConsignmentLineDetail("Width", .LineID)))
                                stbBuilder.Replace("%ItemHeight%", HtmlEncode(GetConsignmentLineDetail("Height", .LineID)))
                                stbBuilder.Replace("%ItemCubic%", HtmlEncode(GetConsignmentLineDetail("Cubic", .LineID)))


                                'total line amount
                                stbBuilder.Replace("%ItemAmount%", HtmlEncode(GetConsignmentLineDetail("TotalAmount", .LineID)))

                                'add the ff for total row
                                Try
                                    ' The strings returned above are converted back to Decimal for
                                    ' the totals; if a conversion throws, it is caught and that
                                    ' row adds nothing.
                                    _decVolTotal += GetConsignmentLineDetail("Cubic", .LineID)
                                    _decWgtTotal += GetConsignmentLineDetail("Weight", .LineID)
                                Catch ex As Exception
                                    'do nothing, just to show the exception has been handled
                                End Try
                            End If
                        End If

                    Else
						If .NumField3 = 0 Then
							stbBuilder.Replace("%ItemDesc%", HtmlEncode(.TextField2))
						Else
							stbBuilder.Replace("%ItemDesc%", HtmlEncode(.NumField3 & " " & .TextField2))
						End If
					End If


                    'item wgt, cubic, equ
                    stbBuilder.Replace("%ItemWeight%", HtmlEncode(.NumField5))
                    stbBuilder.Replace("%ItemCubic%", HtmlEncode(.NumField4))
                    stbBuilder.Replace("%ItemEqu%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decEqu, "Decimal")))

                    'fee information
                    stbBuilder.Replace("%ChargeQuantity%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField6, "Decimal")))
                    stbBuilder.Replace("%ChargeRate%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField7, "DecimalTwo")))
                    stbBuilder.Replace("%ChargeDetails%", HtmlEncode(.TextField1 & sFuelLevyPercent))
                    stbBuilder.Replace("%ChargeAmount%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField1, "Currency")))

					' Fee rows and the row at index 0 move the main cursor and use up section
					' height; other rows move only the second cursor and its space.
					If bIsExtraCharge Then  'extra charge
						decHeight += decExtraChargeHeight
						iSectionHeight = iSectionHeight + decExtraChargeHeight
						iAvailable = iAvailable - decExtraChargeHeight
					ElseIf bIsDisplayEqual Then
						decSubHeight += decExtralineHeight
						iAvailableCache -= decExtralineHeight
					Else
						decHeight += decLineDetailHeight
						iSectionHeight += decLineDetailHeight
						iAvailable -= decLineDetailHeight
					End If

				End With
			Next
			' The section covers the lower of the two cursors. Example: starting at 100 with 13
			' charged on the main cursor, a second cursor at 130 gives 113 < 130, so the section
			' height becomes 30.
			If iPageHeight + iSectionHeight < decSubHeight Then iSectionHeight = decSubHeight - iPageHeight
			GetConsignmentLines = stbBuilder.ToString
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		' Writes the generated markup to the debug output after every call, including calls that
		' hit an error.
		Call clsCommonFunctions.DebugWriteline("clsTMSInvoicePrint(1182)" & GetConsignmentLines, sSubName:="GetConsignmentLines")
	End Function

    ''' <summary>
    ''' Returns one formatted value from the first consignment line whose LineNumber equals iLineNo.
    ''' No match, or an unrecognised field name, gives an empty string.
    ''' </summary>
    Private Function GetConsignmentLineDetail(sFields As String, iLineNo As Integer) As String
        GetConsignmentLineDetail = ""

        Try
            Dim dblTemp As Double
            Dim decTotal As Decimal = 0
            Dim decTotalLine As Decimal = 0

            For I As Integer = 0 To _typConsignment.ConsignmentLines.Count - 1
                With _typConsignment.ConsignmentLines(I)
                    If .LineNumber = iLineNo Then
                        Select Case sFields
                            Case "Reference"
                                GetConsignmentLineDetail = .Reference
                            Case "Items"
                                dblTemp = .Items
                                GetConsignmentLineDetail = dblTemp.ToString
                            Case "Weight"
                                ' Weight keeps at most one decimal, so 12.36 formats as 12.4;
                                ' length, width and height keep two.
                                GetConsignmentLineDetail = Format(.Weight, "#0.#")
                            Case "Length"
                                GetConsignmentLineDetail = Format(.Length, "#0.##")
                            Case "Width"
                                GetConsignmentLineDetail = Format(.Width, "#0.##")
                            Case "Height"
                                GetConsignmentLineDetail = Format(.Height, "#0.##")
                            Case "Cubic"
                                decTotal = Math.Round(.Cubic, 6)
                                GetConsignmentLineDetail = _typConnection.mlpProcessor.FormatNumber(decTotal, "Decimal")

                            Case "TotalAmount"
                                decTotal = .LineTotal
                                GetConsignmentLineDetail = _typConnection.mlpProcessor.FormatNumber(decTotal, "Currency")
                            Case "LineUnitPrice"
                                ' Unit price is the line total divided by items plus pallets,
                                ' rounded to cents. Example: 100 over 3 items and 1 pallet gives
                                ' 25.00; with a count of 0 the line total itself is shown.
                                decTotalLine = .Items + .Pallets
                                decTotal = .LineTotal
                                If decTotalLine <> 0 Then
                                    decTotal = decTotal / decTotalLine
                                End If
                                decTotal = Math.Round(decTotal, 2)
                                GetConsignmentLineDetail = _typConnection.mlpProcessor.FormatNumber(decTotal, "Currency")
                        End Select
                        Exit For
                    End If
                End With
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#Region " GetSummaryDetails "

    ''' <summary>
    ''' Writes the summary block once per document at the current position. It holds the terms and
    ''' due date, the now-due and overdue balances, the trading total, bank details, CRM notes, up
    ''' to four extra charges and the totals. If the block does not fit, it returns empty with a
    ''' height of zero and sets _bMoreToCome so PrintDocument retries on the next page.
    ''' </summary>
    Private Function GetSummaryDetails(iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        GetSummaryDetails = ""
        Try
            Dim dteCurrentFrom As Date
            Dim dteCurrentTo As Date
            Dim dtePeriodEnd As Date
            Dim stbBuilder As New System.Text.StringBuilder
            Dim lHeight As Integer
            Dim lWeek As Integer
            Dim typBankAccount As cls_FMS_BankAccount
            Dim decSubTotal As Decimal = 0
            'fuel levy options
            Dim iChargeCount As Integer = 0
            Dim sExtraChargeDescription As String = ""

            ' Bank details come from the account set on the company record.
            typBankAccount = clsBankAccount.GetFMS_BankAccount(_typCompanyInfo.BankAccountID, _typConnection)
            If _bHasPrintedSummary Then Return ""

            'get detail and header section height
            If _bIsCreditNote Then
                stbBuilder.Append(GetReportXML("CreditSummaryDetails", iSectionHeight))
            Else
                stbBuilder.Append(GetReportXML("SummaryDetails", iSectionHeight))
            End If

            'check for if there is available space instead of running all the codes.
            If iAvailable < iSectionHeight Then
                iSectionHeight = 0
                _bMoreToCome = True
                Return ""
            End If

            lHeight = _iCurrPageHeight

            ' Now due covers transactions from 13 days before the week end at 00:00 up to the week
            ' end at 23:59:59, leaving out credit documents that reference this invoice. Overdue
            ' covers everything up to 23:59:59 on the day before that start, with no lower bound.
            ' Example: a week end on the 20th gives now due from the 7th to the 20th and overdue
            ' up to the 6th.
            dteCurrentTo = _dteWeekEnd.AddDays(-13)
            dteCurrentTo = New Date(dteCurrentTo.Year, dteCurrentTo.Month, dteCurrentTo.Day, 0, 0, 0)
            dteCurrentFrom = New Date(_dteWeekEnd.Year, _dteWeekEnd.Month, _dteWeekEnd.Day, 23, 59, 59)
            _decExistDue = GetDebtorTransactionAmount(dteCurrentTo, dteCurrentFrom, _typInvoice.ID)

            dteCurrentFrom = dteCurrentTo.AddDays(-1)
            dteCurrentFrom = New Date(dteCurrentFrom.Year, dteCurrentFrom.Month, dteCurrentFrom.Day, 23, 59, 59)
            ' Passing Nothing gives the default Date in year 1, which GetDebtorTransactionAmount
            ' treats as no lower bound.
            _decOverDue = GetDebtorTransactionAmount(Nothing, dteCurrentFrom, 0)

            dtePeriodEnd = clsDocumentAgeing.GetDueDate(_typInvoice.CustID, _typInvoice.DateField1, _typConnection, 1, 0)

            ' This week number keeps only the whole part, so day 45 gives 6, while the header and
            ' remittance blocks round up.
            lWeek = CInt(Fix(_typInvoice.DateField1.DayOfYear / 7))
            stbBuilder.Replace("%LineY1%", lHeight)
            stbBuilder.Replace("%LineY2%", lHeight + 1)
            stbBuilder.Replace("%LineY3%", lHeight + 2)
            stbBuilder.Replace("%LineY31%", lHeight + 3)
            stbBuilder.Replace("%LineY32%", lHeight + 7)
            stbBuilder.Replace("%LineY4%", lHeight + 9)
            stbBuilder.Replace("%LineY5%", lHeight + 10)
            stbBuilder.Replace("%LineY51%", lHeight + 11)
            stbBuilder.Replace("%LineY6%", lHeight + 13)
            stbBuilder.Replace("%LineY7%", lHeight + 14)
            stbBuilder.Replace("%LineY8%", lHeight + 17)
            stbBuilder.Replace("%LineY9%", lHeight + 18)
            stbBuilder.Replace("%LineY10%", lHeight + 21)
            stbBuilder.Replace("%Terms%", HtmlEncode(_typTerms.Code))
            stbBuilder.Replace("%TermsDesc%", HtmlEncode(_typTerms.Description))
            stbBuilder.Replace("%DueDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(dtePeriodEnd, "DATE_Short")))
            stbBuilder.Replace("%NowDue%", _typConnection.mlpProcessor.FormatNumber(_decExistDue, "Currency"))

            stbBuilder.Replace("%PeriodEnd%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteWeekEnd, "DATE_Short")))
            stbBuilder.Replace("%Week%", HtmlEncode(lWeek & "/" & _typInvoice.DateField1.Year))
            stbBuilder.Replace("%AccountNo%", HtmlEncode(_typInvoice.CustCode))
            stbBuilder.Replace("%OverdueAmount%", _typConnection.mlpProcessor.FormatNumber(_decOverDue, "Currency"))
            stbBuilder.Replace("%WeekTrading%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decCurTotal, "Currency")))
            stbBuilder.Replace("%CompBankName%", HtmlEncode(_typConnection.prmParameters.GetParamID("FMS_BANK", LANTAVIA.Enums.SearchParam_Types.ID, typBankAccount.BankID, 2)))
            stbBuilder.Replace("%AccountName%", HtmlEncode(typBankAccount.AccountName))
            stbBuilder.Replace("%CompBSB%", HtmlEncode(typBankAccount.BSBNo))
            stbBuilder.Replace("%CompBankAccount%", HtmlEncode(typBankAccount.AccountNo))

            ' Up to three CRM note lines of the consignment are shown.
            Call GetCRMNotes(_typConsignment.ID, 3)
            stbBuilder.Replace("%CRMNotes%", HtmlEncode(_sCRMNotes))

            'Replace extra charges
            _decExtraChargesTotal = 0

            'determine line counts for charge description and charge totals
            Dim MaxExtraChargeLines As Integer = 4

            ' The template has four numbered slots. Charges beyond the fourth are left out of both
            ' the slots and _decExtraChargesTotal, and unused slots are blanked. Example: two
            ' charges fill slots 1 and 2 and blank slots 3 and 4.
            Try
                With _typConsignment.ExtraChargeLines
                    For iCharge As Integer = 0 To MaxExtraChargeLines - 1
                        iChargeCount = iCharge + 1
                        If iCharge > .Count - 1 Then
                            stbBuilder.Replace("%ExtraCharges.Description" & iChargeCount & "%", "")
                            stbBuilder.Replace("%ExtraCharges.Total" & iChargeCount & "%", "")
                        Else
                            sExtraChargeDescription = _typConsignment.ExtraChargeLines(iCharge).Description
                            decSubTotal = _typConsignment.ExtraChargeLines(iCharge).Total

                            _decExtraChargesTotal += decSubTotal

                            'Print extra charge description and total on iChargeCount line
                            stbBuilder.Replace("%ExtraCharges.Description" & iChargeCount & "%", HtmlEncode(sExtraChargeDescription))
                            stbBuilder.Replace("%ExtraCharges.Total" & iChargeCount & "%", _typConnection.mlpProcessor.FormatNumber(decSubTotal, "Currency"))
                        End If
                    Next
                End With
            Catch ex As Exception
                ' A failure here only goes to the debug output and does not stop the summary.
                clsCommonFunctions.DebugWriteline("1385" & ex.Message, sSubName:="GetSummaryDetails")
            End Try

            'Vol + Wgt Total
            stbBuilder.Replace("%LinesTotal.TotalWeight%", HtmlEncode(_decWgtTotal))
            stbBuilder.Replace("%LinesTotal.TotalCubic%", _typConnection.mlpProcessor.FormatNumber(Val(_decVolTotal), "Decimal"))

            'SubTotalAmount
            decSubTotal = (_decCurTotal - _decGSTTotal) - _decExtraChargesTotal
            ' The subtotal is the running total less the running GST less the extra charges.
            ' Example: a total of 1100, GST of 100 and extra charges of 150 give 850.
            stbBuilder.Replace("%SubTotalAmount%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decSubTotal, "Currency")))

            'Total Extra Charge
            stbBuilder.Replace("%TotalExtraCharges%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decExtraChargesTotal, "Currency")))

            'Total Fuel Levy
            stbBuilder.Replace("%TotalFuelLevy%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalFuelLevy, "Currency")))

            'Total Extra Charges (excluding fuel levy)
            decSubTotal = _decExtraChargesTotal - _decTotalFuelLevy
            ' Example: extra charges of 150 with a fuel levy of 40 give 110.
            stbBuilder.Replace("%ExtraChargesExclFuelLevy%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decSubTotal, "Currency")))

            'Total GST
            stbBuilder.Replace("%TotalGST%", _typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalTax, "Currency"))

            'Totals
            stbBuilder.Replace("%TotalAmount%", _typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalAmount, "Currency"))
            ' GST and total amounts here come from the invoice header, not from the running totals
            ' gathered from the lines.
            stbBuilder.Replace("%TotalAmountBeforeGST%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber((_typInvoice.TotalAmount - _typInvoice.TotalTax), "Currency")))

            GetSummaryDetails = stbBuilder.ToString
            ' Marked done so later passes of the page loop skip the block.
            _bHasPrintedSummary = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Collects the CRM note details linked to the given reference ID into _sCRMNotes. Rows are
    ''' joined, split back into lines and trimmed; blank lines and lines wrapped in **** markers are
    ''' dropped, and at most iMaxLines remain, each ending with a line feed. Example: lines a, ****
    ''' x ****, b, c and d with a maximum of 3 give a, b and c.
    ''' </summary>
    Public Sub GetCRMNotes(ByVal lConsignmentID As Long, ByVal iMaxLines As Integer)
        Dim sSQL As String = ""
        Dim dstNotes As DataSet
        Dim sNotes As String = ""
        Dim iLine As Integer = 0

        _sCRMNotes = ""
        sSQL = "SELECT Detail from CRM_Notes where DocReferenceID = " & lConsignmentID
        dstNotes = _typConnection.dbcConnector.GetDataSet(sSQL)

        If _typConnection.dbcConnector.DatasetIsEmpty(dstNotes) = TrueFalseErrorType.Not_Empty Then
            For iLine = 0 To dstNotes.Tables(0).Rows.Count - 1
                If Not IsDBNull(dstNotes.Tables(0).Rows(iLine).Item(0)) Then
                    _sCRMNotes &= dstNotes.Tables(0).Rows(iLine).Item(0) & vbCr
                End If
            Next
        End If

        'GET MULTIPLE LINES
        If _sCRMNotes > " " Then
            Dim arr As String()
            ' Null details were skipped above, so each remaining row adds one CR-terminated entry
            ' to split here.
            arr = _sCRMNotes.Split(vbCr)

            'clean up vbcr characters
            _sCRMNotes = ""
            iLine = 0
            For Each sNotes In arr
                sNotes.Replace(vbCr, "")
                sNotes.Replace(vbLf, "")
                sNotes = sNotes.Trim()
                ' Lines that both start and end with **** are skipped and do not count toward
                ' iMaxLines.
                If sNotes.StartsWith("****") And sNotes.EndsWith("****") Then
                    'ignore standard lines
                ElseIf sNotes > " " Then
                    iLine += 1
                    _sCRMNotes &= sNotes + vbLf

                    If iLine >= iMaxLines Then Exit For

                End If
            Next
        End If
    End Sub


#End Region

#Region " Batch print, load data in one print "
    ''' <summary>
    ''' Writes the remittance block at the bottom of the page, directly above the reserved footer,
    ''' rather than at the current position. It reuses the now-due and overdue amounts computed by
    ''' GetSummaryDetails, so it belongs after the summary. The total due is the running total plus
    ''' now-due plus overdue.
    ''' </summary>
    Public Function GetRemittanceDetails(iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        GetRemittanceDetails = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim lHeight As Integer
            Dim lWeek As Integer

            stbBuilder.Append(GetReportXML("RemittanceDetails", iSectionHeight))
            ' Example: a footer of 20 and a section of 40 put the block at 297 - 20 - 40 = 237.
            lHeight = _dPageHeight - _iFooterHeight - iSectionHeight

            'check for if there is available space instead of running all the codes.
            If iAvailable < iSectionHeight Then
                iSectionHeight = 0
                _bMoreToCome = True
                Return ""
            End If

            stbBuilder.Replace("%LineY11%", lHeight)
            stbBuilder.Replace("%LineY12%", lHeight + 2)
            stbBuilder.Replace("%LineY13%", lHeight + 8)
            stbBuilder.Replace("%LineY14%", lHeight + 13)
            stbBuilder.Replace("%LineY15%", lHeight + 18)
            stbBuilder.Replace("%LineY16%", lHeight + 14)
            lWeek = CInt(Fix(_typInvoice.DateField1.DayOfYear / 7))
            ' This block rounds the week up, as the header does.
            If _typInvoice.DateField1.DayOfYear Mod 7 > 0 Then lWeek += 1
            stbBuilder.Replace("%PeriodEnd%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteWeekEnd, "DATE_Short")))
            stbBuilder.Replace("%NowDue%", _typConnection.mlpProcessor.FormatNumber(_decExistDue, "Currency"))
            stbBuilder.Replace("%Week%", HtmlEncode(lWeek & "/" & _typInvoice.DateField1.Year))
            stbBuilder.Replace("%InvoiceNo%", HtmlEncode(_typInvoice.InvoiceNo))
            stbBuilder.Replace("%AccountNo%", HtmlEncode(_typInvoice.CustCode))
            stbBuilder.Replace("%OverdueAmount%", _typConnection.mlpProcessor.FormatNumber(_decOverDue, "Currency"))
            stbBuilder.Replace("%WeekTrading%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decCurTotal, "Currency")))
            stbBuilder.Replace("%TotalGST%", _typConnection.mlpProcessor.FormatNumber(_decGSTTotal, "Currency"))
            stbBuilder.Replace("%TotalDue%", _typConnection.mlpProcessor.FormatNumber(_decCurTotal + _decExistDue + _decOverDue, "Currency"))
            lHeight += iSectionHeight
            GetRemittanceDetails = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region " Common Private Functions "

    ''' <summary>
    ''' Returns the markup and height of a cached section by its code. When the code is not cached,
    ''' it returns an empty string and leaves iSectionHeight as it was, so callers keep whatever
    ''' height they passed in. Integer arguments passed to this Decimal ByRef parameter are
    ''' converted on the way in and again on the way out.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Decimal) As String
        GetReportXML = ""
        Dim typFormat As cls_Param
        Try
            typFormat = _hstFormats(sReportName)
            If Not (typFormat Is Nothing) Then
                GetReportXML = typFormat.TextField4
                iSectionHeight = typFormat.NumField1
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sums the debtor transactions of the invoice's customer up to dteTo, optionally from dteFrom,
    ''' and optionally excluding credit documents that reference lExistID. Returns 0 when there are
    ''' no rows, when the sum is null or when the query fails.
    ''' </summary>
    Private Function GetDebtorTransactionAmount(dteFrom As Date, dteTo As Date, Optional lExistID As Long = 0) As Decimal
        Dim decData As Double
        Try
            Dim sSQL As String = ""
            Dim dstData As DataSet
            Dim lCRDocTypeID As Long

            sSQL = " SELECT SUM(TransactionAmount) AS TotalAmount FROM [FMS_DebtorTransaction] "
            ' Only rows with GLPeriodID_FullyPaid_Allocated below 1 are summed.
            sSQL &= " WHERE [GLPeriodID_FullyPaid_Allocated] < 1 "
            sSQL &= " AND [TransactionDate] <= " & _typConnection.dbcConnector.Date2SQL(dteTo)
            sSQL &= " AND [DebtorID] = " & _typInvoice.CustID
            ' A dteFrom in year 1, the default Date, adds no lower bound.
            If dteFrom.Year > 1 Then sSQL &= " AND [TransactionDate] >= " & _typConnection.dbcConnector.Date2SQL(dteFrom)
            If lExistID > 0 Then
                ' The credit document type ID is read from the document reference type parameters
                ' and used to leave out credit documents that reference this invoice.
                lCRDocTypeID = _typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, eDocumentReferenceType.Credit, 6)
                sSQL &= " AND ID NOT IN( SELECT ID FROM [FMS_DebtorTransaction] WHERE "
                sSQL &= " [DocumentReferenceID] = " & lExistID
                sSQL &= " AND [DocumentTypeID] = " & lCRDocTypeID
                sSQL &= " ) "
            End If
            dstData = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.Not_Empty
                    ' The sum is held as a Double and converted to Decimal on return.
                    If Not IsDBNull(dstData.Tables(0).Rows(0).Item("TotalAmount")) Then decData = dstData.Tables(0).Rows(0).Item("TotalAmount")
                Case TrueFalseErrorType.Error_Condition
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return decData
    End Function

	''' <summary>
	''' Returns the formatted rate of the consignment's fuel levy charge, found by the extra charge
	''' codes FL or NEW_FUEL_LEVY, taking the first row. Returns an empty string when the
	''' consignment has no such charge.
	''' </summary>
	Private Function GetFuelLevyPercent(ByVal DebtorID As Long, ByVal ChargeDate As Date, lConsignmentID As Long) As String
		GetFuelLevyPercent = ""

		Try
			Dim dstData As DataSet
			Dim sSQL As String = ""

			sSQL = "SELECT RATE AS FuelLevyPercent FROM TMS_CONSIGNMENTEXTRACHARGES" & vbCrLf
			sSQL &= " INNER JOIN EXTRACHARGE ON EXTRACHARGE.ID = TMS_CONSIGNMENTEXTRACHARGES.CHARGEID " & vbCrLf
			sSQL &= " WHERE CONSIGNMENTID = " & lConsignmentID & " AND EXTRACHARGE.CODE IN ('FL','NEW_FUEL_LEVY')"

			With _typConnection.dbcConnector
				dstData = .GetDataSet(sSQL)
				Select Case .DatasetIsEmpty(dstData)
					Case TrueFalseErrorType.Not_Empty
						GetFuelLevyPercent = _typConnection.mlpProcessor.FormatNumber(CDbl(dstData.Tables(0).Rows(0).Item("FuelLevyPercent")), "Decimal").ToString
					Case TrueFalseErrorType.Error_Condition
						_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
				End Select
			End With
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
#End Region

End Class
