' Renders a prompt payment into paginated print markup and sends it to a preview window, a printer
' or a PDF file. The shared entry points load the payment when none is passed, build an instance
' and call PrintDocument; the batch entry point instead collects the returned pages of many
' payments and prints them in jobs. The constructor loads the PROMPT_PAYMENT_PRINT_FORMAT
' templates into a table keyed by section code. PrintDocument then fills pages in a loop: header,
' then invoice lines, distribution lines, withholding tax and adjustments in that order, then a
' page or document footer. The section builders share the page height used so far, the
' _bMoreToCome flag and per-section counters and completion fields, so a section that runs out of
' room stops, flags another page and resumes from the same row on the next pass. Page numbers are
' filled in only after every page exists; images are then gathered and the pages are output.
Imports LANTAVIA.Interfaces
Imports CommonLibrary

Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports Print_Preview
Imports System.Web
Imports System.Windows.Forms

Imports System.Text

''' <summary>
''' Counters, page number and running totals start at zero only in a new instance, so each payment
''' is rendered by its own instance, as the shared methods do.
''' </summary>
Public Class clsPrintPromptPayment
    Implements System.IDisposable

#Region "Constants & Variables"
    ''' <summary>
    ''' Page height the layout fills. 297 is used unless the DocumentHeader format supplies a
    ''' positive NumField2, which GetHeader writes here before any body section is measured.
    ''' </summary>
    Private _decPageHeight As Decimal = 297
    ''' <summary>
    ''' Format parameters keyed by their Code column, with section names such as DocumentHeader or
    ''' InvoiceLineDetail; each carries the template text and heights that GetReportXML reads.
    ''' </summary>
    Private _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Images referenced by the finished pages. clsPrinting.GetPrintingImages fills it in
    ''' PrintDocument, and the Images property exposes it for batch printing.
    ''' </summary>
    Private _hstImages As New Hashtable
    ''' <summary>
    ''' Newest LastUpdated among the loaded formats, plus the language they were loaded under; the
    ''' constructor compares these to decide whether to reload.
    ''' </summary>
    Private _dteLastUpdated As Date
    Private _lCurrentLanguageID As Object
    Private _typPaymentDefaults As clsDefaultValueVar
    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Markup of the page being built. PrintDocument moves it into _sPages and starts a new builder
    ''' at each page break.
    ''' </summary>
    Private _stbCurrentPage As New System.Text.StringBuilder
    Private _sPages() As String
    ''' <summary>
    ''' Pages started so far. The first loop pass of a new instance sees zero, so it does not store
    ''' an empty page before the first header.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Set by any section builder that runs out of room. It both keeps the page loop running and
    ''' makes GetFooter choose PageFooter.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page; each section builder lays out its rows starting
    ''' from this y position.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Next row to print in each section. They are kept as fields so that a section split across
    ''' pages resumes where the previous page stopped.
    ''' </summary>
    Private _iLineCounter As Integer
    Private _iDistLineCounter As Integer
    Private _iWTLineCounter As Integer
    Private _iAdjLineCounter As Integer
    ''' <summary>
    ''' GetHeader clears this when the payment has no withholding tax, even if the module is
    ''' installed.
    ''' </summary>
    Private _bPrintWithholdingTax As Boolean
    Private _bPrintAdjustments As Boolean
    ''' <summary>
    ''' Completion flags tell PrintDocument to skip a section on later pages once that section's
    ''' footer has been written.
    ''' </summary>
    Private _bLinesComplete As Boolean
    Private _bDistLinesComplete As Boolean
    Private _bWTComplete As Boolean
    Private _bAdjComplete As Boolean
    Private _typPromptPayment As New cls_FMS_PromptPayment
    Private _typCompanyInfo As New cls_CompanyInfo
    Private _typAddress As New cls_Address
    ''' <summary>
    ''' Running totals summed row by row in GetWTLines and GetAdjLines and printed by GetFooter. The
    ''' document footer is built only after those sections finish, so it sees the full sums.
    ''' </summary>
    Private _dWTAmount As Double = 0
    Private _dAdjAmount As Double = 0
    ''' <summary>
    ''' Translated captions looked up in the constructor from the TRANSLATIONS parameters;
    ''' _sChequeNo labels the cheque number in both header and footer.
    ''' </summary>
    Private _sReprint As String
    Private _sChequeNo As String

#End Region

#Region " Public / Friend Functions & Subs "

    ''' <summary>
    ''' Renders one payment straight to a PDF at sPdfOutputFolder &amp; sFilename, so the folder
    ''' must already end with a path separator. Returns True only when at least one page was
    ''' produced, and False after any exception, which is reported through the error handler.
    ''' </summary>
    Public Shared Function PrintPromptPaymentToPDF(ByVal lPromptPaymentID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal typPromptPayment As cls_FMS_PromptPayment = Nothing) As Boolean
        Dim bSuccess As Boolean = False
        Try
            If typPromptPayment Is Nothing Then
                ' Loads the payment from its ID only when the caller did not pass an already
                ' loaded one.
                typPromptPayment = clsPromptPayment.GetFMS_PromptPayment(lPromptPaymentID, typConnection, True)
            End If

            Dim objPrintPromptPayment As New clsPrintPromptPayment(typPromptPayment, typConnection)
            ' PrintDocument returns an empty array when it fails, which is what the length test
            ' relies on.
            Dim PDFStreams() As String = objPrintPromptPayment.PrintDocument(False, Nothing, sPdfOutputFolder & sFilename)
            If PDFStreams.Length > 0 Then
                bSuccess = True
            End If
            objPrintPromptPayment.Dispose()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Prints one payment. With printer settings the pages go straight to that printer; otherwise
    ''' the preview window opens.
    ''' </summary>
    Public Shared Sub PrintPromptPayment(ByVal lPromptPaymentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal typPromptPayment As cls_FMS_PromptPayment = Nothing _
                                   , Optional ByVal pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing)

        Try
            If typPromptPayment Is Nothing Then
                typPromptPayment = clsPromptPayment.GetFMS_PromptPayment(lPromptPaymentID, typConnection, True)
            End If

            Dim objPrintPromptPayment As New clsPrintPromptPayment(typPromptPayment, typConnection)

            If pstPrinterSettings IsNot Nothing Then
                objPrintPromptPayment.PrintDocument(False, pstPrinterSettings, "")
            Else
                objPrintPromptPayment.PrintDocument(True, Nothing, "")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Prints many payments as a few print jobs. The user picks a printer once, and each payment's
    ''' pages are rendered without output and appended to a shared buffer. The buffer is sent
    ''' whenever it reaches the MaxPagePerPrintJob preference, and the remainder is sent at the end.
    ''' Only the dictionary keys are used, and the progress bar and label advance once per payment.
    ''' </summary>
    Public Shared Sub PrintBatchPromptPayments(ByVal dicPromptPaymentIDs As Dictionary(Of Long, String), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As IConnectionVars)
        Try
            Dim iPrintedCount As Integer
            Dim sPrintPages() As String
            Dim typPromptPayment As cls_FMS_PromptPayment

            Dim sPrintingPages() As String
            Dim iPrintingCounter As Integer
            Dim hstImages As New Hashtable
            Dim pstPrinterSettings As New System.Drawing.Printing.PrinterSettings
            Dim prvPreview As New Print_Preview.PrintPreview(False)

            Dim iMaxPaperPerPrintJob As Integer
            Dim iCounter As Integer: Dim jCount As Integer
            Dim typDefaultVar As New clsDefaultValueVar(typConnection, "PRINTING")

            ' Cancelling the printer dialog ends the batch before anything is rendered.
            If prvPreview.ShowPrintDialog(pstPrinterSettings) <> DialogResult.OK Then
                Exit Sub
            End If

            ' Val yields 0 for a missing or non-numeric preference, which the next line turns into
            ' 10.
            iMaxPaperPerPrintJob = Val(typDefaultVar.GetValue("MaxPagePerPrintJob", EnumReturnValue.Preference))

            ' Added this check as Devexpress didn't like when max page per print job was 0
            If iMaxPaperPerPrintJob = 0 Then iMaxPaperPerPrintJob = 10

            ReDim sPrintingPages(-1)
            iPrintedCount = 0

            prgProgress.Value = 0
            prgProgress.Maximum = dicPromptPaymentIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicPromptPaymentIDs.Count


            For Each lPromptPaymentID As Long In dicPromptPaymentIDs.Keys
                typPromptPayment = clsPromptPayment.GetFMS_PromptPayment(lPromptPaymentID, typConnection, True)
                Dim objPrintPromptPayment As New clsPrintPromptPayment(typPromptPayment, typConnection)
                ' With no preview, printer or PDF path, PrintDocument only builds and returns the
                ' pages.
                sPrintPages = objPrintPromptPayment.PrintDocument(False, Nothing, "")
                ' Keeps the image table of the payment just rendered for the next printer call.
                hstImages = objPrintPromptPayment.Images

                iPrintedCount += 1

                iCounter = sPrintingPages.Length
                ' Grows the buffer to fit the new pages. For example, 3 buffered and 4 new pages
                ' give bounds 0 To 6, and the loop copies the new pages into slots 3 to 6.
                ReDim Preserve sPrintingPages(0 To sPrintingPages.Length + (sPrintPages.Length - 1))
                For jCount = 0 To (sPrintPages.Length - 1)
                    sPrintingPages(iCounter + jCount) = sPrintPages(jCount)
                Next

                ' The check runs only after a whole payment is appended, so a job can exceed the
                ' limit. With a limit of 10 and 4 pages per payment, the third payment brings the
                ' buffer to 12, and those 12 print as one job.
                If sPrintingPages.Length >= iMaxPaperPerPrintJob Then
                    prvPreview.PrintToPrinter(sPrintingPages, Nothing, pstPrinterSettings, hstImages)
                    ReDim sPrintingPages(-1)
                End If

                prgProgress.Increment(1)
                iPrintingCounter += 1
                lblProgress.Text = iPrintingCounter & " / " & dicPromptPaymentIDs.Count
                ' Processes pending window messages so the progress bar and label repaint while
                ' the loop continues.
                Application.DoEvents()
            Next

            prgProgress.Value = prgProgress.Maximum
            ' Sends whatever is still buffered after the last payment.
            If sPrintingPages.Length > 0 Then
                prvPreview.PrintToPrinter(sPrintingPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, hstImages)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
#End Region

#Region " Private Functions & Subs "
    ''' <summary>
    ''' Reads a parameter group into a table keyed by each row's Code, and reports through the ByRef
    ''' arguments the newest LastUpdated and the current language ID. An error dataset is reported
    ''' and yields an empty table, as an empty dataset does; in both cases dteLastUpdated is left
    ''' unchanged, and GetReportXML then returns blank templates.
    ''' </summary>
    Private Function LoadFormats(ByVal sParamName As String, ByRef dteLastUpdated As Date, ByRef lCurrentLanguageID As Long) As Hashtable
        Dim hstFormats As New Hashtable

        Try
            Dim dsFormats As DataSet = _typConnection.prmParameters.GetParamDataset(sParamName, True, False)
            Dim iCount As Integer
            Dim typFormat As cls_Param
            Dim dvwFormats As DataView

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsFormats)
                Case TrueFalseErrorType.[Error]
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.[False]
                    hstFormats = New Hashtable
                    For iCount = 0 To dsFormats.Tables(0).Rows.Count - 1
                        typFormat = _typConnection.prmParameters.PopulateParam(dsFormats, iCount)
                        hstFormats(dsFormats.Tables(0).Rows(iCount)("Code")) = typFormat
                    Next

                    dvwFormats = New DataView(dsFormats.Tables(0))
                    ' Sorting a view newest first makes row 0 the latest change, which
                    ' IsUpdatedSince later compares against to detect edits.
                    dvwFormats.Sort = "LastUpdated DESC"
                    dteLastUpdated = CDate(dvwFormats(0)("LastUpdated"))
            End Select

            lCurrentLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return hstFormats
    End Function

    ''' <summary>
    ''' Stores the payment and connection, loads company details and the print formats, and reads
    ''' the withholding-tax module and CRPAY_ADJUSTMENTS settings that decide which optional
    ''' sections PrintDocument lays out.
    ''' </summary>
    Public Sub New(ByVal typPromptPayment As cls_FMS_PromptPayment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typConnection = typConnection
            _typPromptPayment = typPromptPayment
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            ' On a new instance the formats table is Nothing, so the first branch loads both
            ' formats and captions. The second branch reloads only the formats, and only when the
            ' parameter group changed after _dteLastUpdated.
            If _hstPrintFormats Is Nothing Or _lCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                _hstPrintFormats = LoadFormats("PROMPT_PAYMENT_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
                _sReprint = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Contains, "Reprint", SearchParam_SortByTypes.Description)
                _sChequeNo = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Contains, "Cheque No", SearchParam_SortByTypes.Description)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PROMPT_PAYMENT_PRINT_FORMAT", typConnection) Then
                _hstPrintFormats = LoadFormats("PROMPT_PAYMENT_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
            End If

            ' Withholding tax is printed only when the module is installed; GetHeader may still
            ' turn it off for a payment that has none.
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.WithholdingTax, typConnection, False) Then
                _bPrintWithholdingTax = True
            End If

            If _typPaymentDefaults Is Nothing Then
                _typPaymentDefaults = New clsDefaultValueVar(typConnection, "CREDITOR_PAYMENT")
            End If
            ' Adjustments print only when the CRPAY_ADJUSTMENTS default equals the connection's
            ' Yes value.
            _bPrintAdjustments = _typPaymentDefaults.GetValue_DefaultValue("CRPAY_ADJUSTMENTS") = clsYesNoVar.Yes(typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds every page, fills in page numbers and gathers images, then previews, writes a PDF or
    ''' prints. These are checked in that order: bPreview wins over sPDFPath, which wins over
    ''' printer settings, and with none of them the pages are only returned. Returns the pages, or
    ''' an empty array after an exception.
    ''' </summary>
    Public Function PrintDocument(ByVal bPreview As Boolean, Optional ByVal pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing _
                                   , Optional ByVal sPDFPath As String = "") As String()
        Try
            Dim iHeaderHeight As Integer
            Dim iFooterHeight As Integer
            Dim iPageFooterHeight As Integer
            Dim iLineHeight As Integer
            Dim sHeader As String = ""

            ' Clears the invoice line, distribution and withholding completion flags before paging
            ' starts.
            _bLinesComplete = False
            _bDistLinesComplete = False
            _bWTComplete = False

            ReDim _sPages(-1)

            ' GetHeader runs first because it may replace _decPageHeight and clear
            ' _bPrintWithholdingTax, and both feed the measurements that follow.
            sHeader = GetHeader(iHeaderHeight)
            ' Measures the footer before paging so each page reserves room for it. _bMoreToCome is
            ' not yet set here, so this is the height of a document footer variant.
            GetFooter(iFooterHeight)

            _bMoreToCome = True

            ' Each pass builds one page. A section builder that overflows sets _bMoreToCome, which
            ' keeps the loop going.
            Do While _bMoreToCome
                _bMoreToCome = False

                ' From the second pass on, the finished previous page is stored, and a fresh
                ' builder and height counter start the new page.
                If _iPageNumber > 0 Then
                    ' Grows the array by one. With two stored pages, ReDim to bound 2 gives three
                    ' slots, and the new page goes in the last.
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1

                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight

                iLineHeight = 0
                If _bLinesComplete = False Then
                    ' Each section gets the room left between the content so far and the footer.
                    ' For example, page 297, header 60 and footer 40 leave 197; with a line header
                    ' of 10 and rows of 8, 23 rows fit (187 minus 184 leaves 3), and the 24th row
                    ' flags another page.
                    _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If

                ' A later section starts only if nothing earlier overflowed, which keeps the order
                ' lines, distribution, withholding tax, adjustments across pages.
                If _bMoreToCome = False And _bDistLinesComplete = False Then
                    _stbCurrentPage.Append(GetDistributionLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If

                If _bPrintWithholdingTax = True And _bMoreToCome = False And _bWTComplete = False Then
                    _stbCurrentPage.Append(GetWTLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If

                If _bPrintAdjustments = True And _bMoreToCome = False And _bAdjComplete = False Then
                    _stbCurrentPage.Append(GetAdjLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If

                ' The footer depends on _bMoreToCome: a page with more to follow gets PageFooter,
                ' and the final page gets the document footer. iFooterHeight keeps the larger of
                ' this footer's height and the reserve so far, so later pages leave room for either.
                _stbCurrentPage.Append(GetFooter(iPageFooterHeight))
                iFooterHeight = Math.Max(iFooterHeight, iPageFooterHeight)
            Loop

            'Add last page...
            ReDim Preserve _sPages(_sPages.Length)
            ' The loop ends after a page on which nothing overflowed; that page is still in the
            ' builder, so it is stored here.
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            Dim lCount As Integer
            ' Page numbers are filled in only now because the total is unknown until every page
            ' exists. With three pages, the second page gets 2 for %PageNo% and 3 for %NumPages%.
            For lCount = 0 To (_sPages.Length - 1)
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(lCount))
                _stbCurrentPage.Replace("%PageNo%", lCount + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(lCount) = _stbCurrentPage.ToString
            Next

            ' Scans the markup of all pages together to collect the images they reference into
            ' _hstImages.
            clsPrinting.GetPrintingImages(String.Join("", _sPages), _hstImages, _typConnection)

            Dim prvPreview As New Print_Preview.PrintPreview(False)

            ' With messages suppressed, the preview component records errors instead of showing
            ' them, and they are reported through the handler after output.
            If _typConnection.chlHandler.SuppressMessages = True Then
                PrintPreview.SuppressErrors = True
            End If

            If bPreview Then
                ' Super users get the preview in editing mode.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                    prvPreview.EditingMode = True
                End If

                prvPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            Else
                If sPDFPath <> "" Then
                    prvPreview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                Else
                    If pstPrinterSettings IsNot Nothing Then
                        prvPreview.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
                    End If
                End If
            End If

            If _typConnection.chlHandler.SuppressMessages = True And PrintPreview.ErrorException IsNot Nothing Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An empty result tells callers that rendering failed.
            ReDim _sPages(-1)
        End Try

        Return _sPages
    End Function

    ''' <summary>
    ''' Fills the DocumentHeader template with company, payee, payment, cheque and withholding-tax
    ''' fields. Each value is HTML-encoded so that characters such as &amp; or &lt; cannot break the
    ''' markup. Reports the header height through iSectionHeight, and returns an empty string if
    ''' anything fails.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim sHeader As String = ""

        Try
            Dim stbHeader As New System.Text.StringBuilder
            Dim sCompanyAddress As String = ""
            Dim sPayeeAddress As String = ""
            Dim sPaymentMethod As String = ""
            Dim iPageHeight As Integer = 0

            stbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, iPageHeight))

            ' A format that gives no page height (0) keeps the current one.
            If iPageHeight > 0 Then
                _decPageHeight = iPageHeight
            End If

            sCompanyAddress = clsAddress.GetAddressPrintFormat(_typCompanyInfo.PostalAddress, _typConnection)

            With _typPromptPayment
                ' Loads the payee address into the payment's Address before it is formatted.
                clsAddress.GetAddress(_typConnection, .AddressID, .Address)
                sPayeeAddress = clsAddress.GetAddressPrintFormat(.Address, _typConnection)
                sPaymentMethod = _typConnection.prmParameters.GetParamClass("PAYMENT_TYPE", .PaymentMethodID).Description
            End With

            stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stbHeader.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sCompanyAddress))
            stbHeader.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbHeader.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stbHeader.Replace("%WebAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            stbHeader.Replace("%EmailAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
            stbHeader.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbHeader.Replace("%CompanyBranch%", HttpUtility.HtmlEncode(_typCompanyInfo.CompBranch))

            With _typPromptPayment
                stbHeader.Replace("%PayeeName%", HttpUtility.HtmlEncode(.PayeeName))
                stbHeader.Replace("%PaymentAddress%", HttpUtility.HtmlEncode(sPayeeAddress))
                stbHeader.Replace("%PromptPaymentNo%", HttpUtility.HtmlEncode(.PaymentNo))
                stbHeader.Replace("%PaymentDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(.PaymentDate, "DATE_Short")))
                stbHeader.Replace("%Reference%", HttpUtility.HtmlEncode(.PaymentRef))
                stbHeader.Replace("%PaymentMethod%", HttpUtility.HtmlEncode(sPaymentMethod))

                ' The cheque caption and number appear only for cheque payments. Any other method
                ' blanks both placeholders, so no raw token is left in the output.
                Select Case clsPaymentTypeVar.GetEnumValue(.PaymentMethodID, _typConnection)
                    Case ePaymentType.Cheque
                        Dim typCheque As cls_ChequeRegister = clsCheque.GetCheque(.ChequeID, _typConnection)
                        stbHeader.Replace("%ChequeDesc%", HttpUtility.HtmlEncode(_sChequeNo))
                        stbHeader.Replace("%ChequeNo%", HttpUtility.HtmlEncode(typCheque.ChequeNo))
                    Case Else
                        stbHeader.Replace("%ChequeDesc%", HttpUtility.HtmlEncode(""))
                        stbHeader.Replace("%ChequeNo%", HttpUtility.HtmlEncode(""))
                End Select

                stbHeader.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("PROMPT_PAYMENT_TOTAL_AMOUNT", _typConnection, "Currency"))))

                ' For a payment without withholding tax, the WT fields are blanked, and both the
                ' WT section and the WT footer are switched off for this instance.
                If ._IsWithholdingTax Then
                    stbHeader.Replace("%WTFormNo%", HttpUtility.HtmlEncode(.WithholdingTaxForm.WTFormNumber))
                    stbHeader.Replace("%PayeeTaxID%", HttpUtility.HtmlEncode(.WithholdingTaxForm.TaxID))
                    stbHeader.Replace("%PayeeCompBranch%", HttpUtility.HtmlEncode(.WithholdingTaxForm.CompBranch))
                Else
                    stbHeader.Replace("%WTFormNo%", HttpUtility.HtmlEncode(""))
                    stbHeader.Replace("%PayeeTaxID%", HttpUtility.HtmlEncode(""))
                    stbHeader.Replace("%PayeeCompBranch%", HttpUtility.HtmlEncode(""))
                    _bPrintWithholdingTax = False
                End If

            End With

            sHeader = stbHeader.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sHeader
    End Function

    ''' <summary>
    ''' Chooses the template by page state: PageFooter while more pages follow, otherwise
    ''' DocumentFooter_WT or DocumentFooter depending on whether withholding tax prints. It then
    ''' fills in bank, payment method, cheque and total fields, including the amount in words.
    ''' Returns the markup with its height in iSectionHeight, or an empty string on error.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Dim sFooter As String = ""

        Try
            Dim stbFooter As New System.Text.StringBuilder
            Dim sTotalAmountWords As String = ""
            Dim typPaymentType As cls_Param
            Dim typFMS_BankAccount As cls_FMS_BankAccount
            Dim typBank As cls_Param
            Dim typCheque As cls_ChequeRegister

            If _bMoreToCome Then
                stbFooter.Append(GetReportXML("PageFooter", iSectionHeight))
            ElseIf _bPrintWithholdingTax Then
                stbFooter.Append(GetReportXML("DocumentFooter_WT", iSectionHeight))
            Else
                stbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight))
            End If

            With _typPromptPayment
                typPaymentType = clsParamVar.GetClass(_typConnection, "PAYMENT_TYPE", ReturnTypes.ID, .PaymentMethodID, False)
                typFMS_BankAccount = clsBankAccount.GetFMS_BankAccount(.BankAccountID, _typConnection)
                typBank = clsParamVar.GetClass(_typConnection, "FMS_BANK", ReturnTypes.ID, typFMS_BankAccount.BankID, False)
                typCheque = clsCheque.GetCheque(.ChequeID, _typConnection)


                stbFooter.Replace("%PaymentRef%", HttpUtility.HtmlEncode(.PaymentRef))
                stbFooter.Replace("%Notes%", HttpUtility.HtmlEncode(.Notes))

                ' Each total is replaced only when its section prints. The sums come from the WT
                ' and adjustment builders, which finish before the document footer is built.
                If _bPrintWithholdingTax Then stbFooter.Replace("%TotalWTAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_dWTAmount, clsFormat.FormatNumericValue("PROMPT_PAYMENT_WT_AMT", _typConnection, "Currency"))))
                If _bPrintAdjustments Then stbFooter.Replace("%TotalAdjAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_dAdjAmount, clsFormat.FormatNumericValue("PROMPT_PAYMENT_ADJ_AMT", _typConnection, "Currency"))))

                stbFooter.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("PROMPT_PAYMENT_TOTAL_AMOUNT", _typConnection, "Currency"))))

                sTotalAmountWords = clsNumberInWords.Words_Money(.Amount, _typConnection, False)

                stbFooter.Replace("%TotalAmountWords%", HttpUtility.HtmlEncode(sTotalAmountWords))
                stbFooter.Replace("%PaymentMethod%", HttpUtility.HtmlEncode(typPaymentType.Description))
                stbFooter.Replace("%BankName%", HttpUtility.HtmlEncode(typBank.Description))
                'When payment type is credit card, there should be no Branch/BSB No.
                If typPaymentType.ID = clsPayment.PaymentTypeVar(_typConnection).lPaymentTypeID_CreditCard Then
                    stbFooter.Replace("%Branch%", HttpUtility.HtmlEncode(""))
                Else
                    stbFooter.Replace("%Branch%", HttpUtility.HtmlEncode(typFMS_BankAccount.BSBNo))
                End If
                stbFooter.Replace("%AccountNo%", HttpUtility.HtmlEncode(typFMS_BankAccount.AccountNo))
                stbFooter.Replace("%AccountName%", HttpUtility.HtmlEncode(typFMS_BankAccount.AccountName))

                ' A ChequeID of 0 means no cheque, so the label and number are blanked.
                If .ChequeID = 0 Then
                    stbFooter.Replace("%ChequeLabel%", HttpUtility.HtmlEncode(""))
                    stbFooter.Replace("%ChequeNo%", HttpUtility.HtmlEncode(""))
                Else
                    stbFooter.Replace("%ChequeLabel%", HttpUtility.HtmlEncode(_sChequeNo))
                    stbFooter.Replace("%ChequeNo%", HttpUtility.HtmlEncode(typCheque.ChequeNo))
                End If

            End With

            sFooter = stbFooter.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sFooter
    End Function

    ''' <summary>
    ''' Lays out as many invoice lines as fit in iAvailable, starting at _iLineCounter, and adds the
    ''' height used to iSectionHeight. The line header is repeated on every page the section
    ''' reaches. The line footer is added only once all rows are out, which sets _bLinesComplete. If
    ''' even the header does not fit, nothing is emitted, and _bMoreToCome moves the whole section
    ''' to the next page.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLines As String = ""

        Try
            Dim stbLines As New System.Text.StringBuilder
            Dim sLineHeader As String = ""
            Dim sLineDetail As String = ""
            Dim sLineFooter As String = ""
            Dim iLineHeaderHeight As Integer
            Dim iLineDetailHeight As Integer
            Dim iLineFooterHeight As Integer
            Dim iLineYPos As Integer
            Dim typTaxCode As New cls_Param

            ' With no invoice lines, the section is marked complete and takes no space.
            If _typPromptPayment.Lines.Length = 0 Then
                _bLinesComplete = True
                Return sLines
            End If

            ' Rows are positioned from the height already used on the page.
            iLineYPos = _iCurrPageHeight

            sLineHeader = GetReportXML("InvoiceLineHeader", iLineHeaderHeight)
            sLineDetail = GetReportXML("InvoiceLineDetail", iLineDetailHeight)
            sLineFooter = GetReportXML("InvoiceLineFooter", iLineFooterHeight)


            If iAvailable < iLineHeaderHeight Then
                _bMoreToCome = True
                Return sLines
            End If

            stbLines.Append(sLineHeader)
            ' Passes the running y position to SetXMLPosition for the block just appended.
            clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)
            iSectionHeight += iLineHeaderHeight
            iLineYPos += iLineHeaderHeight
            iAvailable -= iLineHeaderHeight

            ' Starting the loop from the field resumes after the last row printed. When the loop
            ' runs out, the counter ends at Lines.Length; on overflow it stays on the first
            ' unprinted row.
            For _iLineCounter = _iLineCounter To _typPromptPayment.Lines.Length - 1

                If iAvailable < iLineDetailHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                With _typPromptPayment.Lines(_iLineCounter)
                    ' The tax code is looked up again only when it differs from the previous
                    ' row's, so consecutive rows of the same category share one lookup. The group
                    ' read is TAX with the withholding-tax module installed and BAS_CATEGORY
                    ' without it.
                    If .BASCategoryID <> typTaxCode.ID Then
                        If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.WithholdingTax, _typConnection, False) Then
                            typTaxCode = _typConnection.prmParameters.GetParamClass("TAX", .BASCategoryID)
                        Else
                            typTaxCode = _typConnection.prmParameters.GetParamClass("BAS_CATEGORY", .BASCategoryID)
                        End If
                    End If

                    stbLines.Append(sLineDetail)
                    clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)

                    ' Replace runs over the whole builder, but earlier rows' placeholders are
                    ' already filled, so only the newly appended row changes.
                    stbLines.Replace("%LineY1%", iLineYPos)
                    stbLines.Replace("%Reference%", HttpUtility.HtmlEncode(.Reference))
                    stbLines.Replace("%Description%", HttpUtility.HtmlEncode(.Description))
                    stbLines.Replace("%InvoiceDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(.InvoiceDate, "DATE_Short")))
                    stbLines.Replace("%TaxCode%", HttpUtility.HtmlEncode(typTaxCode.Code))

                    ' Net is the total less tax: an Amount of 110 with a GSTAmount of 10 prints
                    ' 100.
                    stbLines.Replace("%NetAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount - .GSTAmount, clsFormat.FormatNumericValue("CREDITOR_PAYMENT_LINE_AMT", _typConnection, "Currency"))))
                    stbLines.Replace("%TaxAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.GSTAmount, clsFormat.FormatNumericValue("CREDITOR_PAYMENT_LINE_AMT", _typConnection, "Currency"))))
                    stbLines.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("CREDITOR_PAYMENT_LINE_AMT", _typConnection, "Currency"))))

                End With

                iSectionHeight += iLineDetailHeight
                iLineYPos += iLineDetailHeight
                iAvailable -= iLineDetailHeight

                If _bMoreToCome Then Exit For
            Next

            If _bMoreToCome = False Then
                stbLines.Append(sLineFooter)
                clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)
                iSectionHeight += iLineFooterHeight
                iLineYPos += iLineFooterHeight
                iAvailable -= iLineFooterHeight
                _bLinesComplete = True
                ' Four extra units are added to the section height once the footer is written, so
                ' the next section starts that much lower.
                iSectionHeight += 4
            End If

            sLines = stbLines.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sLines
    End Function

    ''' <summary>
    ''' Follows the same paging pattern as GetLines for the payment's distribution lines, resuming
    ''' from _iDistLineCounter and setting _bDistLinesComplete after the footer. Each row shows its
    ''' GL location, GL account number, account name, description and amount.
    ''' </summary>
    Private Function GetDistributionLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLines As String = ""
        Try
            Dim stbLines As New System.Text.StringBuilder
            Dim sLineHeader As String = ""
            Dim sLineDetail As String = ""
            Dim sLineFooter As String = ""
            Dim iLineHeaderHeight As Integer
            Dim iLineDetailHeight As Integer
            Dim iLineFooterHeight As Integer
            Dim iLineYPos As Integer

            Dim typGLLocation As New cls_FMS_GL_Location
            Dim typGLAcc As New cls_FMS_GL_Account
            Dim typAcc As New cls_FMS_Account

            If _typPromptPayment.DistLines.Count = 0 Then
                _bDistLinesComplete = True
                Return sLines
            End If

            iLineYPos = _iCurrPageHeight


            sLineHeader = GetReportXML("DistLineHeader", iLineHeaderHeight)
            sLineDetail = GetReportXML("DistLineDetail", iLineDetailHeight)
            sLineFooter = GetReportXML("DistLineFooter", iLineFooterHeight)

            If iAvailable < iLineHeaderHeight Then
                _bMoreToCome = True
                Return sLines
            End If

            stbLines.Append(sLineHeader)
            clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)
            iSectionHeight += iLineHeaderHeight
            iLineYPos += iLineHeaderHeight
            iAvailable -= iLineHeaderHeight

            For _iDistLineCounter = _iDistLineCounter To _typPromptPayment.DistLines.Count - 1

                If iAvailable < iLineDetailHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                With _typPromptPayment.DistLines(_iDistLineCounter)
                    ' Location and account records are fetched only when the ID changes from the
                    ' previous row; consecutive rows on the same location or account reuse the
                    ' loaded records.
                    If typGLLocation.ID <> .GL_LocationID Then
                        typGLLocation = clsGL_Location.GetFMS_GL_Location(.GL_LocationID, _typConnection)
                    End If

                    If typGLAcc.ID <> .GL_AccountID Then
                        typGLAcc = clsGL_AccountFunction.GetFMS_GL_Account(.GL_AccountID, _typConnection)
                        ' The account name comes from a second lookup, by the GL account's
                        ' AccountID.
                        typAcc = clsAccount.GetFMS_Account(" WHERE ID = " & typGLAcc.AccountID, _typConnection)
                    End If

                    stbLines.Append(sLineDetail)
                    clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)

                    stbLines.Replace("%LineY1%", iLineYPos)
                    stbLines.Replace("%GLLocation%", HttpUtility.HtmlEncode(typGLLocation.Code))
                    stbLines.Replace("%AccountNo%", HttpUtility.HtmlEncode(typGLAcc.GL_AccountNo))
                    stbLines.Replace("%AccountName%", HttpUtility.HtmlEncode(typAcc.AccountName))
                    stbLines.Replace("%Description%", HttpUtility.HtmlEncode(.Description))
                    stbLines.Replace("%Amount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("CREDITOR_PAYMENT_LINE_AMT", _typConnection, "Currency"))))

                End With

                iSectionHeight += iLineDetailHeight
                iLineYPos += iLineDetailHeight
                iAvailable -= iLineDetailHeight

                If _bMoreToCome Then Exit For
            Next

            If _bMoreToCome = False Then
                stbLines.Append(sLineFooter)
                clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)
                iSectionHeight += iLineFooterHeight
                iLineYPos += iLineFooterHeight
                iAvailable -= iLineFooterHeight
                _bDistLinesComplete = True
                iSectionHeight += 4
            End If

            sLines = stbLines.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sLines
    End Function

    ''' <summary>
    ''' Follows the same paging pattern for adjustments, resuming at _iAdjLineCounter and summing
    ''' each printed amount into _dAdjAmount for the footer. Unlike the invoice and distribution
    ''' builders, it has no empty check, so with no adjustments it still emits the header and
    ''' footer.
    ''' </summary>
    Private Function GetAdjLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLines As String = ""

        Try
            Dim stbLines As New System.Text.StringBuilder
            Dim sLineHeader As String = ""
            Dim sLineDetail As String = ""
            Dim sLineFooter As String = ""
            Dim iLineHeaderHeight As Integer
            Dim iLineDetailHeight As Integer
            Dim iLineFooterHeight As Integer
            Dim iLineYPos As Integer

            iLineYPos = _iCurrPageHeight

            sLineHeader = GetReportXML("AdjustmentsHeader", iLineHeaderHeight)
            sLineDetail = GetReportXML("AdjustmentsDetail", iLineDetailHeight)
            sLineFooter = GetReportXML("AdjustmentsFooter", iLineFooterHeight)


            If iAvailable < iLineHeaderHeight Then
                _bMoreToCome = True
                Return sLines
            End If

            stbLines.Append(sLineHeader)
            clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)
            iSectionHeight += iLineHeaderHeight
            iLineYPos += iLineHeaderHeight
            iAvailable -= iLineHeaderHeight

            For _iAdjLineCounter = _iAdjLineCounter To _typPromptPayment.Adjustments.Count - 1

                If iAvailable < iLineDetailHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                With _typPromptPayment.Adjustments(_iAdjLineCounter)
                    stbLines.Append(sLineDetail)
                    clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)

                    stbLines.Replace("%LineY1%", iLineYPos)
                    stbLines.Replace("%AdjCode%", HttpUtility.HtmlEncode(._AdjustmentTypeCode))
                    stbLines.Replace("%AdjDesc%", HttpUtility.HtmlEncode(._AdjustmentTypeDesc))
                    stbLines.Replace("%Amount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("PromptPayment_ADJ_AMT", _typConnection, "Currency"))))

                    ' Each row is summed once: a row that does not fit is left for the next page
                    ' before it reaches this point.
                    _dAdjAmount += .Amount
                End With

                iSectionHeight += iLineDetailHeight
                iLineYPos += iLineDetailHeight
                iAvailable -= iLineDetailHeight


                If _bMoreToCome Then Exit For
            Next

            If _bMoreToCome = False Then
                stbLines.Append(sLineFooter)
                clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)
                iSectionHeight += iLineFooterHeight
                iLineYPos += iLineFooterHeight
                iAvailable -= iLineFooterHeight
                _bAdjComplete = True
                iSectionHeight += 4
            End If


            sLines = stbLines.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sLines
    End Function

    ''' <summary>
    ''' Follows the same paging pattern for withholding-tax rows, adding each printed row's WTAmount
    ''' into _dWTAmount. The section header also carries the withholding-tax form number, filled in
    ''' on every page the section reaches.
    ''' </summary>
    Private Function GetWTLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLines As String = ""

        Try
            Dim stbLines As New System.Text.StringBuilder
            Dim sLineHeader As String = ""
            Dim sLineDetail As String = ""
            Dim sLineFooter As String = ""
            Dim iLineHeaderHeight As Integer
            Dim iLineDetailHeight As Integer
            Dim iLineFooterHeight As Integer
            Dim iLineYPos As Integer

            iLineYPos = _iCurrPageHeight

            sLineHeader = GetReportXML("WithholdingTaxHeader", iLineHeaderHeight)
            sLineDetail = GetReportXML("WithholdingTaxDetail", iLineDetailHeight)
            sLineFooter = GetReportXML("WithholdingTaxFooter", iLineFooterHeight)


            If iAvailable < iLineHeaderHeight Then
                _bMoreToCome = True
                Return sLines
            End If

            stbLines.Append(sLineHeader)
            clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)
            stbLines.Replace("%WTFormNo%", HttpUtility.HtmlEncode((_typPromptPayment.WithholdingTaxForm.WTFormNumber)))
            iSectionHeight += iLineHeaderHeight
            iLineYPos += iLineHeaderHeight
            iAvailable -= iLineHeaderHeight

            For _iWTLineCounter = _iWTLineCounter To _typPromptPayment.WithholdingTax.Count - 1

                If iAvailable < iLineDetailHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                With _typPromptPayment.WithholdingTax(_iWTLineCounter)
                    stbLines.Append(sLineDetail)
                    clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)

                    stbLines.Replace("%LineY1%", iLineYPos)
                    stbLines.Replace("%TaxCode%", HttpUtility.HtmlEncode(._TaxCode))
                    stbLines.Replace("%TaxDesc%", HttpUtility.HtmlEncode(._TaxDesc))
                    stbLines.Replace("%TaxRate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.TaxRate, clsFormat.FormatNumericValue("PromptPayment_WT_PERC", _typConnection, "Currency"))))
                    stbLines.Replace("%PayAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.PaymentAmount, clsFormat.FormatNumericValue("PromptPayment_LINE_AMT", _typConnection, "Currency"))))
                    stbLines.Replace("%WTAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.WTAmount, clsFormat.FormatNumericValue("PromptPayment_WT_AMT", _typConnection, "Currency"))))

                    _dWTAmount += .WTAmount
                End With

                iSectionHeight += iLineDetailHeight
                iLineYPos += iLineDetailHeight
                iAvailable -= iLineDetailHeight


                If _bMoreToCome Then Exit For
            Next

            If _bMoreToCome = False Then
                stbLines.Append(sLineFooter)
                clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYPos, _typConnection)
                iSectionHeight += iLineFooterHeight
                iLineYPos += iLineFooterHeight
                iAvailable -= iLineFooterHeight
                _bWTComplete = True
                iSectionHeight += 4
            End If


            sLines = stbLines.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sLines
    End Function

    ''' <summary>
    ''' Looks up a section by name and returns its template text from TextField4, with its height
    ''' from NumField1 and, for callers that ask, the page height from NumField2. An unknown name
    ''' returns an empty string and leaves the ByRef heights as they were.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, Optional ByRef iPageHeight As Integer = 0) As String

        Dim sReportXML As String = ""

        Try
            Dim typPrintFormat As cls_Param = CType(_hstPrintFormats(sReportName), cls_Param)

            If typPrintFormat IsNot Nothing Then
                sReportXML = typPrintFormat.TextField4
                iSectionHeight = CInt(typPrintFormat.NumField1)
                iPageHeight = CInt(typPrintFormat.NumField2)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReportXML
    End Function

#End Region


#Region "Dispose / Destructor"
    ''' <summary>
    ''' Exposes the images gathered by the last PrintDocument call, so batch printing can pass them
    ''' to the printer; after Dispose it returns Nothing.
    ''' </summary>
    Public ReadOnly Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
    End Property


    ''' <summary>
    ''' On the first call, releases the references to the format table, pages, payment, address,
    ''' images and company info; disposedValue makes later calls skip the clearing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            _hstPrintFormats = Nothing
            _stbCurrentPage = Nothing
            _sPages = Nothing
            _typPromptPayment = Nothing
            _typAddress = Nothing
            _hstImages = Nothing
            _typCompanyInfo = Nothing
        End If
        Me.disposedValue = True
    End Sub
    Private disposedValue As Boolean = False

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
