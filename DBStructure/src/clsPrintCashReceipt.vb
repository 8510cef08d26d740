' Builds the page markup for one cash receipt from stored print templates and sends it to a
' preview window, a printer or a PDF file. The constructor loads the receipt's company, debtor,
' postal address and template table. PrintDocument then builds the header once and fills each page
' with receipt lines, sub lines, withholding tax lines and, when enabled, adjustment lines,
' closing every page with a page or document footer. Field counters and completion flags carry
' each section's position from page to page, so the section builders must run in that fixed order
' within one pass. After paging, page-number and copy-type tokens are filled, images are gathered
' and copies are appended; shared entry points wrap all of this for PDF output, single printing
' and batch printing.
Imports System.Drawing.Printing
Imports System.Web
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Each shared entry point creates a fresh instance per receipt, because section positions, page
''' state and running totals are kept in fields across pages.
''' </summary>
Public Class clsPrintCashReceipt : Implements IDisposable


    'This object contains the required information to ensure a Cash Receipt is printed Successfully 
    Private _decPageHeight As Decimal = 297
    ''' <summary>
    ''' Templates keyed by their Code column (for example DocumentHeader, LineDetail, PageFooter),
    ''' each holding markup and heights; filled by LoadFormats and read only through GetReportXML.
    ''' </summary>
    Private _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Filled by clsPrinting.GetPrintingImages from the finished pages and passed with them to the
    ''' preview or printer; batch printing reads it through Images.
    ''' </summary>
    Private _hstImages As New Hashtable 'List of images used during the printing
    ''' <summary>
    ''' Time of the newest template row and the language the templates were loaded for; LoadFormats
    ''' writes both back through its ByRef parameters.
    ''' </summary>
    Private ReadOnly _dteLastUpdated As Date
    Private ReadOnly _lCurrentLanguageID As Object
    ''' <summary>
    ''' Markup of the page being built; replaced by a new builder each time a page moves into
    ''' _sPages, and reused as scratch space when tokens are filled afterwards.
    ''' </summary>
    Private _stbCurrentPage As New Text.StringBuilder
    ''' <summary>
    ''' Finished pages in print order; grown one slot at a time while paging, extended by
    ''' MakeMultipleCopies, and returned by PrintDocument.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Counts pages started; it is zero only before the first pass, which is how PrintDocument
    ''' knows there is no earlier page to store.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Set by a section builder when the current page runs out of room; it makes PrintDocument
    ''' start another page and makes GetFooter choose the page footer instead of the document
    ''' footer.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page; the section builders take it as the top position of
    ''' their first row.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' These four counters are the For loop variables of the section builders, so on a page break
    ''' each keeps the index of the first unprinted item and the next page resumes there.
    ''' </summary>
    Private _iLineCounter As Integer
    Private _iSubLineCounter As Integer
    Private _iWTLineCounter As Integer
    Private _iAdjLineCounter As Integer
    ''' <summary>
    ''' Cash receipt defaults, read for the settlement discount hiding option and the copies option.
    ''' </summary>
    Private ReadOnly _typDefaultValueVar_CR As clsDefaultValueVar
    Private ReadOnly _bPrintAdjustments As Boolean
    ''' <summary>
    ''' Starts True only when the withholding tax module is installed; GetHeader clears it for a
    ''' receipt without withholding tax, which changes the line templates, the footer template and
    ''' whether the withholding tax section runs.
    ''' </summary>
    Private _bPrintWithholdingTax As Boolean
    ''' <summary>
    ''' A section is skipped on later pages once its flag is set; PrintDocument clears the lines,
    ''' sub lines and withholding tax flags before paging.
    ''' </summary>
    Private _bLinesComplete As Boolean
    Private _bSubLinesComplete As Boolean
    Private _bWTComplete As Boolean
    Private _bAdjComplete As Boolean
    Private _typCashReceipt As New cls_FMS_CashReceiptsHeader
    Private _typCompanyInfo As New cls_CompanyInfo
    Private _typDebtor As New cls_Debtor
    Private _typDebtorAddress As New cls_Address
    ''' <summary>
    ''' Running totals added by GetWTLines and GetAdjLines per printed line; the withholding tax
    ''' total reaches the document footer because that footer is built after the last withholding
    ''' tax line on the last page.
    ''' </summary>
    Private _dWTAmount As Double = 0
    Private _dAdjAmount As Double = 0
    ''' <summary>
    ''' Translated labels looked up in the constructor; _sChequeNo is the text shown beside the
    ''' cheque reference for cheque payments.
    ''' </summary>
    Private ReadOnly _sReprint As String
    Private ReadOnly _sChequeNo As String
    Private ReadOnly _typConnection As IConnectionVars

    ''' <summary>
    ''' Gives batch printing the images collected by PrintDocument so they can travel with the
    ''' combined pages.
    ''' </summary>
    Public ReadOnly Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

    ''' <summary>
    '''     Print a Cash Receipts to PDF without showing preview to  the user
    ''' </summary>
    ''' <param name="lCashReceiptID">ID of the cash receipt</param>
    ''' <param name="sPdfOutputFolder">PDF output folder</param>
    ''' <param name="sFilename">PDF output file name with extension</param>
    ''' <returns>True if successfully printed to PDF, False otherwise</returns>
    Public Shared Function PrintCashReceiptToPDF(lCashReceiptID As Long, sPdfOutputFolder As String, sFilename As String,
                    typConnection As IConnectionVars, Optional typCashReceipt As cls_FMS_CashReceiptsHeader = Nothing) As Boolean


        ' Stays False when PrintDocument fails, because PrintDocument empties its page array on
        ' any error it catches.
        Dim bResult As Boolean = False
        Try
            ' Callers that already hold the receipt can pass it and skip loading it again by ID.
            If typCashReceipt Is Nothing Then typCashReceipt = clsCashReceipt.GetCashReceiptDetail(lCashReceiptID, typConnection)

            Dim prnPrintCashReceipt As New clsPrintCashReceipt(typCashReceipt, typConnection)
            ' With no printer settings and a path, PrintDocument takes its PDF branch; folder and
            ' name are joined by plain concatenation, so the folder must already end with a path
            ' separator.
            Dim sCRContent() = prnPrintCashReceipt.PrintDocument(False, Nothing, sPdfOutputFolder + sFilename)

            ' Success is judged only by whether any page was produced.
            If sCRContent.Length > 0 Then bResult = True

            prnPrintCashReceipt.Dispose()
        Catch ex As Exception
            ' Errors are reported through the connection's handler and the method returns False
            ' rather than throwing.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Prints one receipt: with printer settings the pages go straight to that printer, otherwise a
    ''' preview window opens using the receipt's stored printing options.
    ''' </summary>
    Public Shared Sub PrintCashReceipt(lCashReceiptID As Long, typConnection As IConnectionVars, Optional typCashReceipt As cls_FMS_CashReceiptsHeader = Nothing, Optional pstPrinterSettings As PrinterSettings = Nothing)
        Try
            If typCashReceipt Is Nothing Then typCashReceipt = clsCashReceipt.GetCashReceiptDetail(lCashReceiptID, typConnection)
            Dim prnCashReceipt As New clsPrintCashReceipt(typCashReceipt, typConnection)

            If pstPrinterSettings IsNot Nothing Then
                prnCashReceipt.PrintDocument(False, pstPrinterSettings)
            Else
                prnCashReceipt.PrintDocument(True, Nothing)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints many receipts behind a single print dialog, building each receipt's pages without
    ''' output and sending them to the printer in groups; the dictionary keys are the receipt IDs
    ''' and the progress bar and label advance once per receipt.
    ''' </summary>
    Public Shared Sub PrintBatchCashReceipts(dicCashReceiptIDs As Dictionary(Of Long, String),
                                             prgProgress As ProgressBar, lblProgress As Label, typConnection As IConnectionVars)
        Try
            Dim iCounter As Integer
            Dim typCashReceipt As cls_FMS_CashReceiptsHeader
            Dim hstImages As New Hashtable 'List of images used during the printing

            'Setup printing options and start printing
            Dim pstPrinterSettings As New PrinterSettings
            ' One preview component serves the dialog and every print job of the batch.
            Dim prnPreview As New Print_Preview.PrintPreview(False)
            Dim typDefaultValueVar As New clsDefaultValueVar(typConnection, "PRINTING")
            ' Nothing is built or printed if the user cancels the dialog.
            If prnPreview.ShowPrintDialog(pstPrinterSettings) = DialogResult.OK Then

                ' Val yields 0 for a blank or non-numeric setting, so both fall back to 10 pages
                ' per job.
                Dim iMaxPagePerPrintJob As Integer = Val(typDefaultValueVar.GetValue("MaxPagePerPrintJob", EnumReturnValue.Value))
                If iMaxPagePerPrintJob = 0 Then iMaxPagePerPrintJob = 10

                Dim sPages(-1) As String
                Dim iDocumentCount As Integer = 0
                prgProgress.Value = 0
                prgProgress.Maximum = dicCashReceiptIDs.Count
                prgProgress.Visible = True
                lblProgress.Visible = True
                lblProgress.Text = "0 / " & dicCashReceiptIDs.Count

                For Each iCashReceiptID As Long In dicCashReceiptIDs.Keys

                    typCashReceipt = clsCashReceipt.GetCashReceiptDetail(iCashReceiptID, typConnection)

                    Dim prnPrintCashReceipt As New clsPrintCashReceipt(typCashReceipt, typConnection)
                    ' With no preview, settings or PDF path, PrintDocument only builds the pages
                    ' and returns them.
                    Dim sInvoiceContent() = prnPrintCashReceipt.PrintDocument(False)

                    hstImages = prnPrintCashReceipt.Images

                    iDocumentCount += 1

                    ' Appends this receipt's pages to the pending job. Example: 3 pending pages
                    ' and a 2 page receipt give iCurrLength 3, the upper bound becomes 4, and the
                    ' new pages land in slots 3 and 4.
                    Dim iCurrLength = sPages.Length
                    ReDim Preserve sPages(iCurrLength + sInvoiceContent.Length - 1)
                    For i = 0 To sInvoiceContent.Length - 1
                        sPages(iCurrLength + i) = sInvoiceContent(i)
                    Next

                    ' A job goes out once it reaches the limit, so a receipt is never split across
                    ' jobs and a job can exceed the limit by part of one receipt. Example with a
                    ' limit of 10 and 4 page receipts: jobs of 12 pages go out after the 3rd, 6th
                    ' and 9th receipt.
                    If sPages.Length >= iMaxPagePerPrintJob Then
                        prnPreview.PrintToPrinter(sPages, Nothing, pstPrinterSettings, hstImages)
                        ReDim sPages(-1)
                    End If

                    prgProgress.Increment(1)
                    iCounter += 1
                    lblProgress.Text = iCounter & " / " & dicCashReceiptIDs.Count
                    ' Lets the form repaint the progress bar and label while this loop holds the
                    ' UI thread.
                    Application.DoEvents()

                Next

                prgProgress.Value = prgProgress.Maximum
                ' Sends the pages that never reached the limit.
                If sPages.Length > 0 Then prnPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, hstImages)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Reads every row of the named parameter list into a table keyed by Code and returns, through
    ''' the ByRef arguments, the newest LastUpdated and the current language. An empty list gives an
    ''' empty table and leaves the date untouched; a data error is reported and also yields an empty
    ''' table.
    ''' </summary>
    Private Function LoadFormats(ByVal sParamName As String, ByRef dteLastUpdated As Date, ByRef lCurrentLanguageID As Long) As Hashtable
        Dim hstPrintFormats As New Hashtable
        Try
            Dim dstFormats As DataSet = _typConnection.prmParameters.GetParamDataset(sParamName, True, False)
            ' DatasetIsEmpty answers Err, False or True; only False, meaning rows are present,
            ' fills the table.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstFormats)
                Case TrueFalseErrorType.Err
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    'Initialise the variables 
                    Dim typTempParam As cls_Param
                    Dim iCount As Integer
                    hstPrintFormats = New Hashtable
                    For iCount = 0 To dstFormats.Tables(0).Rows.Count - 1
                        typTempParam = _typConnection.prmParameters.PopulateParam(dstFormats, iCount)
                        ' A later row with the same Code replaces an earlier one.
                        hstPrintFormats(dstFormats.Tables(0).Rows(iCount)("Code")) = typTempParam
                    Next
                    ' Sorting descending puts the most recent change first, so row 0 holds the
                    ' newest LastUpdated of all templates.
                    Dim viewFormats As New DataView(dstFormats.Tables(0))
                    viewFormats.Sort = "LastUpdated DESC"
                    dteLastUpdated = viewFormats(0)("LastUpdated")
            End Select

            'Store the current language ID
            lCurrentLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return hstPrintFormats
    End Function

    ''' <summary>
    ''' Loads everything the print needs: company, debtor and postal address, templates, translated
    ''' labels and defaults. Withholding tax starts on only when the LANTAVIA_ATO module is installed,
    ''' and GetHeader can still turn it off for the receipt. An error is reported and leaves the
    ''' object partly filled.
    ''' </summary>
    Public Sub New(ByVal typCashReceipt As cls_FMS_CashReceiptsHeader, ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            'Get the cash receipt information
            _typCashReceipt = typCashReceipt

            'Get Company Information
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            ' The debtor is fetched by the receipt's customer ID, and its postal address ID then
            ' feeds the address lookup, so these two calls must stay in this order.
            _typDebtor = clsDebtor.GetDebtor(_typCashReceipt.CustomerID, typConnection, True, False)

            'Get the debtor address detail
            clsAddress.GetAddress(typConnection, _typDebtor.PostalAddressID, _typDebtorAddress)

            'Check if the Print Format Hash needs to be reloaded
            If _hstPrintFormats Is Nothing Or _lCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                ' A new object has no templates yet, so this branch loads them together with the
                ' two translation strings used in the header.
                _hstPrintFormats = LoadFormats("CASH_RECEIPT_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
                _sReprint = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.CODE, "Reprint", SearchParam_SortByTypes.CODE)
                _sChequeNo = _typConnection.prmParameters.GetParamClass("TRANSLATIONS", _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.CODE, "Cheque No", SearchParam_SortByTypes.CODE)).Description
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "CASH_RECEIPT_PRINT_FORMAT", typConnection) Then
                _hstPrintFormats = LoadFormats("CASH_RECEIPT_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
            End If

            'initialize default value
            If _typDefaultValueVar_CR Is Nothing Then _typDefaultValueVar_CR = New clsDefaultValueVar(typConnection, "CASH_RECEIPTS")

            'Check if we need to print the withholding tax section
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.LANTAVIA_ATO, typConnection, False) Then _bPrintWithholdingTax = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Creates an empty object: no receipt, connection or templates are loaded.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Lays out all pages, fills page tokens, collects images, adds copies and then outputs them;
    ''' returns the pages, or an empty array on error. Preview with no settings opens the preview;
    ''' no preview with a PDF path writes the PDF; no preview with settings prints; no preview, no
    ''' path and no settings only returns the pages.
    ''' </summary>
    Public Function PrintDocument(ByVal bPreview As Boolean, Optional ByVal pstPrinterSettings As PrinterSettings = Nothing, Optional sPDFPath As String = "") As String()
        Try
            Dim iHeadHeight, iFootHeight, iPageFootHeight As Integer
            Dim iLineHeight As Integer
            Dim sHeader As String = ""

            ' Clearing the flags makes paging start from the first item of each section.
            _bLinesComplete = False
            _bSubLinesComplete = False
            _bWTComplete = False
            ReDim _sPages(-1)

            ' The header is built once and repeated on every page; it must run before GetFooter
            ' and the line builders because it can change the page height and turn off withholding
            ' tax.
            sHeader = GetHeader(iHeadHeight)

            ' Only the height is used here; the text is thrown away. _bMoreToCome is still False
            ' at this point, so the first page reserves room for the document footer. After that,
            ' iFootHeight keeps the larger of that and each footer appended since.
            GetFooter(iFootHeight)

            ' Each pass builds one page; _bMoreToCome is cleared at the start of a pass and set
            ' again by any section that runs out of room.
            _bMoreToCome = True
            While _bMoreToCome
                _bMoreToCome = False
                ' From the second pass on, the finished page is stored and a blank page is
                ' started.
                If _iPageNumber > 0 Then
                    ' ReDim Preserve with the current length as the new upper bound adds exactly
                    ' one slot.
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New Text.StringBuilder
                    ' The new page's used height restarts at zero before the header height is
                    ' added below.
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeadHeight
                iLineHeight = 0
                If Not _bLinesComplete Then
                    ' Space left for lines is page height minus used height minus footer reserve.
                    ' Example: page 297, header 80, reserve 40 leaves 177; with a 10 high line
                    ' header and 6 high rows, 167 remains after the header, 27 rows fit leaving 5,
                    ' and the 28th row starts the next page.
                    _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFootHeight, iLineHeight))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If
                ' A later section starts only on the page where every earlier section finished,
                ' which keeps the order lines, sub lines, withholding tax, adjustments.
                If Not _bMoreToCome And Not _bSubLinesComplete Then
                    _stbCurrentPage.Append(GetSubLines(_decPageHeight - _iCurrPageHeight - iFootHeight, iLineHeight))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If
                If _bPrintWithholdingTax And Not _bMoreToCome And Not _bWTComplete Then
                    _stbCurrentPage.Append(GetWTLines(_decPageHeight - _iCurrPageHeight - iFootHeight, iLineHeight))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If
                If _bPrintAdjustments And Not _bMoreToCome And Not _bAdjComplete Then
                    _stbCurrentPage.Append(GetAdjLines(_decPageHeight - _iCurrPageHeight - iFootHeight, iLineHeight))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If
                ' The next pass reserves the larger of this footer's height and the reserve so far,
                ' so the last page leaves room for the document footer.
                _stbCurrentPage.Append(GetFooter(iPageFootHeight))
                iFootHeight = Math.Max(iFootHeight, iPageFootHeight)
            End While
            ' The last page is never stored inside the loop, so it is added here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            'Update final page number and total page number
            Dim iCounter As Integer
            ' Page tokens are filled only after paging, when the total is known. Example: with 3
            ' pages, the second page gets 2 for %PageNo% and 3 for %NumPages%.
            For iCounter = 0 To _sPages.Length - 1
                _stbCurrentPage = New Text.StringBuilder(_sPages(iCounter))
                _stbCurrentPage.Replace("%PageNo%", iCounter + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iCounter) = _stbCurrentPage.ToString
            Next

            'Retrieve all the images used within the print
            clsPrinting.GetPrintingImages(String.Join("", _sPages), _hstImages, _typConnection)

            'Make multiple copies where required
            MakeMultipleCopies()

            'Setup printing options and start printing
            Dim prnPreview As New Print_Preview.PrintPreview(False)
            ' When the handler suppresses messages, the preview component holds errors instead of
            ' showing them, and the check after output reports any held error through the handler.
            If _typConnection.chlHandler.SuppressMessages Then Print_Preview.PrintPreview.SuppressErrors = True
            If bPreview Then
                ' Super users get a preview in which the layout can be edited.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    prnPreview.EditingMode = True
                End If
                If bPreview And pstPrinterSettings Is Nothing Then
                    'load printing option
                    Dim typPrintingOption As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorCashReceiptPrintingOption(_typCashReceipt.ID, _typConnection)
                    ' The preview uses the printing options stored for this receipt.
                    prnPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, typPrintingOption)
                End If
            Else
                ' A PDF path takes priority over printer settings when both are given.
                If sPDFPath <> "" Then
                    prnPreview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                Else
                    If pstPrinterSettings IsNot Nothing Then prnPreview.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
                End If
            End If

            If _typConnection.chlHandler.SuppressMessages And Print_Preview.PrintPreview.ErrorException IsNot Nothing Then _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            'Something went wrong! Do not print the cash receipt
            ReDim _sPages(-1)
        End Try

        ' Callers treat an empty array as failure.
        Return _sPages
    End Function

    ''' <summary>
    ''' When copies are turned on, makes one full set of pages per row of the copies list, fills
    ''' %CopyType% in each set with that row's description, and appends the extra sets after the
    ''' original. Page numbers are already filled, so every set is numbered from 1.
    ''' </summary>
    Private Sub MakeMultipleCopies()
        Try

            'if we need to print more copies then we need to know 
            'the total number of pages in the cash receipt.
            Dim iNumPages As Integer
            Dim iTotalPages As Integer
            Dim iCounter As Integer
            Dim iInnerCounter As Integer
            Dim sDescription As String = ""
            Dim iCopy As Integer
            Dim iMaxCopies As Integer
            Dim sPages(-1)() As String

            'Do we print copies of the cash receipt
            If Val(_typDefaultValueVar_CR.GetValue("CASHRECEIPT_COPIES", EnumReturnValue.Value)) = clsYesNoVar.GetValue(_typConnection, YesNoType.YES, ReturnTypes.ID) Then

                ' Each row of this list stands for one copy and supplies its Description.
                Dim rsCopies As DataSet = _typConnection.prmParameters.GetParamDataset("CASH_RECEIPT_PRINT_COPIES", True, True)
                If _typConnection.dbcConnector.DatasetIsEmpty(rsCopies) = TrueFalseErrorType.Err Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Sub
                End If

                iMaxCopies = rsCopies.Tables(0).Rows.Count
                ' An empty list counts as a single copy, so no extra sets are made.
                If iMaxCopies = 0 Then iMaxCopies = 1

                If iMaxCopies > 1 Then
                    ' Array.Copy copies string references, which is enough because each
                    ' replacement below builds a new string instead of changing the shared one.
                    ReDim sPages(iMaxCopies - 2) '1st copy is already within _sPages
                    For iInnerCounter = 0 To iMaxCopies - 2
                        sPages(iInnerCounter) = New String(_sPages.Length - 1) {}
                        Array.Copy(_sPages, 0, sPages(iInnerCounter), 0, _sPages.Length)
                    Next
                End If

                'iterate through all copies 
                For iCounter = 0 To rsCopies.Tables(0).Rows.Count - 1
                    iCopy += 1
                    'get the copy type description
                    sDescription = rsCopies.Tables(0).Rows(iCounter).Item("Description").ToString

                    'iterate through all pages and replace %copytype% with the description
                    For iInnerCounter = 0 To _sPages.Length - 1
                        ' Rows map to sets in order, except that the last row is written into the
                        ' original pages and the earlier rows into the extra sets. Example with
                        ' rows A, B, C: the original gets C, extra set 0 gets A, extra set 1 gets
                        ' B.
                        If iCopy = iMaxCopies Then
                            'only replace the description
                            _stbCurrentPage = New System.Text.StringBuilder(_sPages(iInnerCounter))
                            _stbCurrentPage.Replace("%CopyType%", sDescription)
                            _sPages(iInnerCounter) = _stbCurrentPage.ToString
                        Else
                            'replace the description and the page string with the page string in the array
                            _stbCurrentPage = New System.Text.StringBuilder(sPages(iCopy - 1)(iInnerCounter))
                            _stbCurrentPage.Replace("%CopyType%", sDescription)
                            sPages(iCopy - 1)(iInnerCounter) = _stbCurrentPage.ToString
                        End If
                    Next iInnerCounter
                Next iCounter

                'merge pages only if there is more than one copy
                'the combined pages will follow one after the other to keep page numbering correct.
                If iMaxCopies > 1 Then
                    'get the total page count
                    iNumPages = _sPages.Length
                    ' After the row loop iCopy equals the row count, so this is pages times
                    ' copies.
                    iTotalPages = iNumPages * iCopy

                    'create new instance of _sPages and fill up with all pages
                    ReDim Preserve _sPages(iTotalPages - 1)
                    For iCopy = 0 To sPages.Length - 1
                        For iInnerCounter = 0 To iNumPages - 1
                            ' The original stays in slots 0 to iNumPages-1 and extra set n fills
                            ' the block after it. Example continuing A, B, C with a 2 page
                            ' receipt: slots 0-1 hold C, 2-3 hold A, 4-5 hold B.
                            _sPages((iCopy + 1) * iNumPages + iInnerCounter) = sPages(iCopy)(iInnerCounter)
                        Next iInnerCounter
                    Next iCopy
                End If

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the document header from its template, replacing company, debtor and receipt tokens,
    ''' and returns its height through iSectionHeight; it may also change the page height and turn
    ''' off withholding tax for the rest of the print.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""

        Try
            Dim stbPart As New System.Text.StringBuilder
            Dim sDebtorAddress As String = ""
            Dim sCompAddress As String = ""
            Dim sSettDisc As String = ""
            Dim sPaymentType As String = ""
            Dim iPageHeight As Integer = 0

            'Print the header for the cash receipt
            stbPart.Append(GetReportXML("DocumentHeader", iSectionHeight, iPageHeight))

            'Update the page format if defined on the xml data
            If iPageHeight > 0 Then _decPageHeight = iPageHeight

            sCompAddress = clsAddress.GetAddressPrintFormat(_typCompanyInfo.PostalAddress, _typConnection)

            sDebtorAddress = clsAddress.GetAddressPrintFormat(_typDebtorAddress, _typConnection)

            sPaymentType = _typConnection.prmParameters.GetParamClass("PAYMENT_TYPE", _typCashReceipt.PaymentMethodID).Description

            ' Every value passes through HtmlEncode because the templates are markup, so
            ' characters such as < or & in names and addresses cannot break them.
            stbPart.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbPart.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stbPart.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sCompAddress))
            stbPart.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbPart.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stbPart.Replace("%CompanyCompBranch%", HttpUtility.HtmlEncode(_typCompanyInfo.CompBranch))
            stbPart.Replace("%WebAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            stbPart.Replace("%EmailAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
            stbPart.Replace("%DebtorNo%", HttpUtility.HtmlEncode(_typDebtor.DebtorNo))
            stbPart.Replace("%DebtorName%", HttpUtility.HtmlEncode(_typDebtor.DebtorName))
            stbPart.Replace("%DebtorAddress%", HttpUtility.HtmlEncode(sDebtorAddress))
            stbPart.Replace("%Contact%", HttpUtility.HtmlEncode(_typDebtor.PostalContactPerson))
            stbPart.Replace("%DebtorABN%", HttpUtility.HtmlEncode(_typDebtor.ABN))
            stbPart.Replace("%DebtorCompBranch%", HttpUtility.HtmlEncode(_typDebtor.CompBranch))
            With _typCashReceipt
                stbPart.Replace("%CashReceiptNo%", HttpUtility.HtmlEncode(.ReceiptNo))
                stbPart.Replace("%ReceiptDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(.ReceiptDate, "DATE_Short")))
                stbPart.Replace("%Reference%", HttpUtility.HtmlEncode(.PaymentReference))
                stbPart.Replace("%PaymentMethod%", HttpUtility.HtmlEncode(sPaymentType))

                ' Only cheque payments show the cheque label and reference; every other method
                ' blanks both tokens.
                Select Case clsPaymentTypeVar.GetEnumValue(.PaymentMethodID, _typConnection)
                    Case ePaymentType.Cheque
                        stbPart.Replace("%ChequeDesc%", HttpUtility.HtmlEncode(_sChequeNo))
                        stbPart.Replace("%ChequeRef%", HttpUtility.HtmlEncode(.DDChequeReferenceNo))
                    Case Else
                        stbPart.Replace("%ChequeDesc%", HttpUtility.HtmlEncode(""))
                        stbPart.Replace("%ChequeRef%", HttpUtility.HtmlEncode(""))
                End Select

                stbPart.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(.TotalAmount), clsFormat.FormatNumericValue("CASHRECEIPT_TOTAL_AMT", _typConnection, "Currency"))))
                ' Discount tokens are blanked when the default hides settlement discount or the
                ' receipt has none.
                If Val(_typDefaultValueVar_CR.GetValue("HIDE_SETTLEMENT_DISCOUNT", EnumReturnValue.ID)) = YesNoType.YES Or .SettlementDiscount = 0 Then
                    stbPart.Replace("%SettDiscount%", HttpUtility.HtmlEncode(""))
                    stbPart.Replace("%SettDiscountAmt%", HttpUtility.HtmlEncode(""))
                    stbPart.Replace("%Percent%", HttpUtility.HtmlEncode(""))
                    stbPart.Replace("%Currency%", HttpUtility.HtmlEncode(""))
                Else
                    If _typCashReceipt.IsPercentageDiscount = YesNoType.YES Then
                        ' For a percentage discount the amount is worked back from the net total:
                        ' total / (1 - rate/100) - total. Example: 950 paid at 5% gives 950 / 0.95
                        ' - 950 = 50. The result is stored on the receipt object.
                        ._SettlementDiscountAmount = gcmlFunction.RoundNumber(Convert.ToDouble(.TotalAmount) / (1 - (.SettlementDiscount / 100)) - Convert.ToDouble(.TotalAmount), -1) 'consider percentage discount
                        sSettDisc = "(" & _typConnection.mlpProcessor.FormatNumber(_typCashReceipt.SettlementDiscount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC", _typConnection, "Decimal")) & "%) "
                        stbPart.Replace("%SettDiscount%", HttpUtility.HtmlEncode(sSettDisc))
                        stbPart.Replace("%SettDiscountAmt%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typCashReceipt._SettlementDiscountAmount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC_AMT", _typConnection, "Currency"))))
                    Else
                        stbPart.Replace("%SettDiscount%", HttpUtility.HtmlEncode(""))
                        ' Without the percentage flag, SettlementDiscount is shown as an amount
                        ' and no percentage text appears.
                        stbPart.Replace("%SettDiscountAmt%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typCashReceipt.SettlementDiscount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC_AMT", _typConnection, "Currency"))))
                    End If
                End If
                If ._IsWithholdingTax Then
                    stbPart.Replace("%WTFormNo%", HttpUtility.HtmlEncode(.WithholdingTaxForm.WTFormNumber))
                Else
                    stbPart.Replace("%WTFormNo%", HttpUtility.HtmlEncode(""))
                    ' Clearing this here, before GetFooter and the line builders run, switches
                    ' them to the templates without withholding tax and skips the withholding tax
                    ' section.
                    _bPrintWithholdingTax = False
                End If
            End With

            sReturn = stbPart.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Chooses the page footer while more pages follow, otherwise the document footer with or
    ''' without withholding tax, and fills the total, the total in words, the discount and the
    ''' withholding tax total; its height comes back through iSectionHeight for PrintDocument's
    ''' footer reserve.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""

        Try

            Dim stbPart As New System.Text.StringBuilder
            Dim sSettDisc As String = ""
            Dim sTotalAmountWords As String = ""

            If _bMoreToCome Then
                stbPart.Append(GetReportXML("PageFooter", iSectionHeight))
            ElseIf _bPrintWithholdingTax Then
                stbPart.Append(GetReportXML("DocumentFooter_WT", iSectionHeight))
            Else
                stbPart.Append(GetReportXML("DocumentFooter", iSectionHeight))
            End If

            With _typCashReceipt
                stbPart.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(.TotalAmount), clsFormat.FormatNumericValue("CASHRECEIPT_TOTAL_AMT", _typConnection, "Currency"))))

                ' The total also appears in words for the footer.
                sTotalAmountWords = clsNumberInWords.Words_Money(.TotalAmount, _typConnection, False)
                stbPart.Replace("%TotalAmountWords%", HttpUtility.HtmlEncode(sTotalAmountWords))
                ' Same hiding and percentage rules as GetHeader, so header and footer show the
                ' same discount figures.
                If Val(_typDefaultValueVar_CR.GetValue("HIDE_SETTLEMENT_DISCOUNT", EnumReturnValue.ID)) = YesNoType.YES Or .SettlementDiscount = 0 Then
                    stbPart.Replace("%SettDiscount%", HttpUtility.HtmlEncode(""))
                    stbPart.Replace("%SettDiscountAmt%", HttpUtility.HtmlEncode(""))
                    stbPart.Replace("%Percent%", HttpUtility.HtmlEncode(""))
                    stbPart.Replace("%Currency%", HttpUtility.HtmlEncode(""))
                Else
                    If _typCashReceipt.IsPercentageDiscount = YesNoType.YES Then
                        ._SettlementDiscountAmount = gcmlFunction.RoundNumber(Convert.ToDouble(.TotalAmount) / (1 - (.SettlementDiscount / 100)) - Convert.ToDouble(.TotalAmount), -1) 'consider percentage discount
                        sSettDisc = "(" & _typConnection.mlpProcessor.FormatNumber(_typCashReceipt.SettlementDiscount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC", _typConnection, "Decimal")) & "%) "
                        stbPart.Replace("%SettDiscount%", HttpUtility.HtmlEncode(sSettDisc))
                        stbPart.Replace("%SettDiscountAmt%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typCashReceipt._SettlementDiscountAmount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC_AMT", _typConnection, "Currency"))))
                    Else
                        stbPart.Replace("%SettDiscount%", HttpUtility.HtmlEncode(""))
                        stbPart.Replace("%SettDiscountAmt%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typCashReceipt.SettlementDiscount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC_AMT", _typConnection, "Currency"))))
                    End If
                End If
                ' _dWTAmount holds the sum of every withholding tax line printed so far.
                If _bPrintWithholdingTax Then
                    stbPart.Replace("%WTaxAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_dWTAmount, clsFormat.FormatNumericValue("CASHRECEIPT_WT_AMT", _typConnection, "Currency"))))
                End If
            End With

            sReturn = stbPart.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Repeats the line header and then adds as many receipt lines as fit in iAvailable, starting
    ''' at _iLineCounter; the used height is added to iSectionHeight and _bMoreToCome is set when
    ''' the header or a line does not fit.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""
        Dim iLineHeaderHeight As Integer
        Dim iLineDetailHeight As Integer

        Try
            Dim stbPart As New System.Text.StringBuilder
            Dim sLineHeader As String = ""
            Dim sLineDetail As String = ""

            ' A receipt without lines marks the section done and adds nothing, not even the
            ' header.
            If _typCashReceipt.Details.Length = 0 Then
                _bLinesComplete = True
                Exit Function
            End If

            ' Running top position of each row on the page, starting below what the page already
            ' holds.
            Dim iTempPageHeight As Integer = _iCurrPageHeight
            If _bPrintWithholdingTax Then
                sLineHeader = GetReportXML("LineHeader_WT", iLineHeaderHeight)
                sLineDetail = GetReportXML("LineDetail_WT", iLineDetailHeight)
            Else
                sLineHeader = GetReportXML("LineHeader", iLineHeaderHeight)
                sLineDetail = GetReportXML("LineDetail", iLineDetailHeight)
            End If

            ' If even the header does not fit, nothing is added and the whole section, header
            ' included, moves to the next page.
            If iAvailable < iLineHeaderHeight Then
                _bMoreToCome = True
                Exit Function
            End If
            stbPart.Append(sLineHeader)
            ' Passes the running position to SetXMLPosition for the part just appended, before the
            ' position is advanced past it.
            clsCommonFunctions.SetXMLPosition(stbPart, "LineYPlus", iTempPageHeight, _typConnection)
            iSectionHeight += iLineHeaderHeight
            iTempPageHeight += iLineHeaderHeight
            iAvailable -= iLineHeaderHeight


            'Now print the details
            For Me._iLineCounter = _iLineCounter To _typCashReceipt.Details.Length - 1
                'Check if there is sufficient space to output a line
                If iAvailable < iLineDetailHeight Then
                    ' Leaving here keeps _iLineCounter on this line, so the next page starts with
                    ' it.
                    _bMoreToCome = True
                    Exit For
                End If

                With _typCashReceipt.Details(_iLineCounter)
                    'Print the detail line
                    stbPart.Append(sLineDetail)
                    clsCommonFunctions.SetXMLPosition(stbPart, "LineYPlus", iTempPageHeight, _typConnection)
                    ' %LineY1% receives the row's top position on the page.
                    stbPart.Replace("%LineY1%", iTempPageHeight)

                    stbPart.Replace("%DocumentType%", HttpUtility.HtmlEncode(._DocType))
                    stbPart.Replace("%DocumentDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(._DocumentDate, "DATE_Short")))
                    stbPart.Replace("%DocumentNo%", HttpUtility.HtmlEncode(._DocumentNo))
                    stbPart.Replace("%Reference%", HttpUtility.HtmlEncode(._Reference))
                    stbPart.Replace("%Amount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(.AmountPaid), clsFormat.FormatNumericValue("CASHRECEIPT_LINE_AMT", _typConnection, "Currency"))))
                    ' The per-line discount column is blanked when settlement discount is hidden.
                    If Val(_typDefaultValueVar_CR.GetValue("HIDE_SETTLEMENT_DISCOUNT", EnumReturnValue.ID)) = YesNoType.YES Then
                        stbPart.Replace("%Discount%", HttpUtility.HtmlEncode(""))
                    Else
                        stbPart.Replace("%Discount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(.DiscountAllowed), clsFormat.FormatNumericValue("CASHRECEIPT_DISC_AMT", _typConnection, "Currency"))))
                    End If
                    stbPart.Replace("%Adjustments%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(.Adjustments), clsFormat.FormatNumericValue("CASHRECEIPT_LINE_AMT", _typConnection, "Currency"))))
                    ' The withholding tax column is filled only while withholding tax is printed.
                    If _bPrintWithholdingTax Then
                        stbPart.Replace("%WTax%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(.WithholdingTaxAmount), clsFormat.FormatNumericValue("CASHRECEIPT_LINE_AMT", _typConnection, "Currency"))))
                    Else
                        stbPart.Replace("%WTax%", HttpUtility.HtmlEncode(""))
                    End If
                End With

                iSectionHeight += iLineDetailHeight
                iTempPageHeight += iLineDetailHeight
                iAvailable -= iLineDetailHeight

                'In case the list of lines for the current page is too big, this will sign that there are remaining lines to be output on the next page
                If _bMoreToCome Then Exit For
            Next
            ' Only a finished section adds 4 to its height, leaving a gap before the next section
            ' on the same page.
            If Not _bMoreToCome Then
                _bLinesComplete = True
                iSectionHeight += 4
            End If

            sReturn = stbPart.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Works like GetLines for the receipt's sub lines, with the SubLineHeader and SubLineDetail
    ''' templates and _iSubLineCounter; it only runs on the page where the receipt lines finished.
    ''' </summary>
    Private Function GetSubLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""
        Dim iSubLineHeaderHeight As Integer
        Dim iSubLineDetailHeight As Integer

        Try
            Dim stbPart As New System.Text.StringBuilder
            Dim sSubLineHeader As String = ""
            Dim sSubLineDetail As String = ""

            ' No sub lines: the section is marked done and no header is printed.
            If _typCashReceipt.SubLines.Count = 0 Then
                _bSubLinesComplete = True
                Exit Function
            End If

            Dim iTempPageHeight As Integer = _iCurrPageHeight

            sSubLineHeader = GetReportXML("SubLineHeader", iSubLineHeaderHeight)
            sSubLineDetail = GetReportXML("SubLineDetail", iSubLineDetailHeight)
            If iAvailable < iSubLineHeaderHeight Then
                _bMoreToCome = True
                Exit Function
            End If
            stbPart.Append(sSubLineHeader)
            clsCommonFunctions.SetXMLPosition(stbPart, "LineYPlus", iTempPageHeight, _typConnection)
            iSectionHeight += iSubLineHeaderHeight
            iTempPageHeight += iSubLineHeaderHeight
            iAvailable -= iSubLineHeaderHeight

            'Now print the details
            For Me._iSubLineCounter = _iSubLineCounter To _typCashReceipt.SubLines.Count - 1
                'Check if there is sufficient space to output a line
                If iAvailable < iSubLineDetailHeight Then
                    ' The counter stays on the unprinted sub line for the next page.
                    _bMoreToCome = True
                    Exit For
                End If

                With _typCashReceipt.SubLines(_iSubLineCounter)
                    'Print the detail line
                    stbPart.Append(sSubLineDetail)
                    clsCommonFunctions.SetXMLPosition(stbPart, "LineYPlus", iTempPageHeight, _typConnection)
                    stbPart.Replace("%LineY1%", iTempPageHeight)

                    stbPart.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(._InvoiceNo))
                    stbPart.Replace("%InvoiceDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(._InvoiceDate, "DATE_Short")))
                    stbPart.Replace("%DocTypeCode%", HttpUtility.HtmlEncode(._DocTypeCode))
                    stbPart.Replace("%DocReference%", HttpUtility.HtmlEncode(._DocReference))
                    stbPart.Replace("%DocumentDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(._DocumentDate, "DATE_Short")))
                    stbPart.Replace("%Amount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(.Amount), clsFormat.FormatNumericValue("CASHRECEIPT_LINE_AMT", _typConnection, "Currency"))))
                    stbPart.Replace("%Discount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(.DiscountAmount), clsFormat.FormatNumericValue("CASHRECEIPT_DISC_AMT", _typConnection, "Currency"))))
                    stbPart.Replace("%Notes%", HttpUtility.HtmlEncode(.Notes))
                End With

                iSectionHeight += iSubLineDetailHeight
                iTempPageHeight += iSubLineDetailHeight
                iAvailable -= iSubLineDetailHeight

                'In case the list of lines for the current page is too big, this will sign that there are remaining lines to be output on the next page
                If _bMoreToCome Then Exit For
            Next
            ' Gap of 4 after a finished section, as in GetLines.
            If Not _bMoreToCome Then
                _bSubLinesComplete = True
                iSectionHeight += 4
            End If

            sReturn = stbPart.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Works like GetLines for the receipt's adjustments, using _iAdjLineCounter and adding each
    ''' printed amount to _dAdjAmount; it has no early exit for an empty list, so when its header
    ''' fits it prints the header even with no adjustments.
    ''' </summary>
    Private Function GetAdjLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""
        Dim iAdjLineHeaderHeight As Integer
        Dim iAdjLineDetailHeight As Integer

        Try
            Dim stbPart As New System.Text.StringBuilder
            Dim sAdjLineHeader As String = ""
            Dim sAdjLineDetail As String = ""
            Dim iTempPageHeight As Integer = _iCurrPageHeight

            sAdjLineHeader = GetReportXML("AdjustmentsHeader", iAdjLineHeaderHeight)
            sAdjLineDetail = GetReportXML("AdjustmentsDetail", iAdjLineDetailHeight)
            If iAvailable < iAdjLineHeaderHeight Then
                _bMoreToCome = True
                Exit Function
            End If
            stbPart.Append(sAdjLineHeader)
            clsCommonFunctions.SetXMLPosition(stbPart, "LineYPlus", iTempPageHeight, _typConnection)
            iSectionHeight += iAdjLineHeaderHeight
            iTempPageHeight += iAdjLineHeaderHeight
            iAvailable -= iAdjLineHeaderHeight

            'Now print the details
            For Me._iAdjLineCounter = Me._iAdjLineCounter To _typCashReceipt.Adjustments.Count - 1
                'Check if there is sufficient space to output a line
                If iAvailable < iAdjLineDetailHeight Then
                    ' The counter stays on the unprinted adjustment for the next page.
                    _bMoreToCome = True
                    Exit For
                End If

                With _typCashReceipt.Adjustments(_iAdjLineCounter)
                    'Print the detail line
                    stbPart.Append(sAdjLineDetail)
                    clsCommonFunctions.SetXMLPosition(stbPart, "LineYPlus", iTempPageHeight, _typConnection)
                    stbPart.Replace("%LineY1%", iAdjLineDetailHeight)

                    stbPart.Replace("%AdjCode%", HttpUtility.HtmlEncode(._AdjustmentTypeCode))
                    stbPart.Replace("%AdjDesc%", HttpUtility.HtmlEncode(._AdjustmentTypeDesc))
                    stbPart.Replace("%Amount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("CASHRECEIPT_ADJ_AMT", _typConnection, "Currency"))))
                    ' Running total of printed adjustment amounts.
                    _dAdjAmount += .Amount
                End With

                iSectionHeight += iAdjLineDetailHeight
                iTempPageHeight += iAdjLineDetailHeight
                iAvailable -= iAdjLineDetailHeight

                'In case the list of lines for the current page is too big, this will sign that there are remaining lines to be output on the next page
                If _bMoreToCome Then Exit For
            Next
            If Not _bMoreToCome Then
                _bAdjComplete = True
                iSectionHeight += 4
            End If

            sReturn = stbPart.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Works like GetLines for the withholding tax lines: prints the section header with the form
    ''' number, then the lines from _iWTLineCounter, adding each WTAmount to _dWTAmount for the
    ''' document footer; like GetAdjLines it prints its header even when the list is empty.
    ''' </summary>
    Private Function GetWTLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""
        Dim iWTLineHeaderHeight As Integer
        Dim iWTLineDetailHeight As Integer

        Try
            Dim stbPart As New System.Text.StringBuilder
            Dim sWTLineHeader As String = ""
            Dim sWTLineDetail As String = ""
            Dim iTempPageHeight As Integer = _iCurrPageHeight

            sWTLineHeader = GetReportXML("WithholdingTaxHeader", iWTLineHeaderHeight)
            sWTLineDetail = GetReportXML("WithholdingTaxDetail", iWTLineDetailHeight)
            If iAvailable < iWTLineHeaderHeight Then
                _bMoreToCome = True
                Exit Function
            End If
            stbPart.Append(sWTLineHeader)
            ' The header is positioned and its form number filled on each page the section spans.
            clsCommonFunctions.SetXMLPosition(stbPart, "LineYPlus", iTempPageHeight, _typConnection)
            'header of WT Section
            stbPart.Replace("%WTFormNo%", HttpUtility.HtmlEncode(_typCashReceipt.WithholdingTaxForm.WTFormNumber))
            iSectionHeight += iWTLineHeaderHeight
            iTempPageHeight += iWTLineHeaderHeight
            iAvailable -= iWTLineHeaderHeight

            'Now print the details
            For Me._iWTLineCounter = _iWTLineCounter To _typCashReceipt.WithholdingTax.Count - 1
                'Check if there is sufficient space to output a line
                If iAvailable < iWTLineDetailHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                With _typCashReceipt.WithholdingTax(_iWTLineCounter)
                    'Print the detail line
                    stbPart.Append(sWTLineDetail)
                    clsCommonFunctions.SetXMLPosition(stbPart, "LineYPlus", iTempPageHeight, _typConnection)
                    stbPart.Replace("%LineY1%", iTempPageHeight)

                    stbPart.Replace("%TaxCode%", HttpUtility.HtmlEncode(._TaxCode))
                    stbPart.Replace("%TaxDesc%", HttpUtility.HtmlEncode(._TaxDesc))
                    stbPart.Replace("%TaxRate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.TaxRate, clsFormat.FormatNumericValue("CASHRECEIPT_WT_PERC", _typConnection, "Currency"))))
                    stbPart.Replace("%PayAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.PaymentAmount, clsFormat.FormatNumericValue("CASHRECEIPT_LINE_AMT", _typConnection, "Currency"))))
                    stbPart.Replace("%WTAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.WTAmount, clsFormat.FormatNumericValue("CASHRECEIPT_WT_AMT", _typConnection, "Currency"))))
                    ' Added only for printed lines, so the footer total covers exactly what
                    ' appears on the pages.
                    _dWTAmount += .WTAmount
                End With

                iSectionHeight += iWTLineDetailHeight
                iTempPageHeight += iWTLineDetailHeight
                iAvailable -= iWTLineDetailHeight

                'In case the list of lines for the current page is too big, this will sign that there are remaining lines to be output on the next page
                If _bMoreToCome Then Exit For
            Next
            ' Gap of 4 after a finished section, as in GetLines.
            If Not _bMoreToCome Then
                _bWTComplete = True
                iSectionHeight += 4
            End If

            sReturn = stbPart.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Returns the markup of the named template and, through the ByRef arguments, its section
    ''' height and page height; an unknown name returns an empty string and leaves both heights as
    ''' the caller had them.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, Optional ByRef iPageHeight As Integer = 0) As String
        Dim sReturn As String = ""
        Try
            'Load the XML and the size information
            Dim typReportDefinition As cls_Param = CType(_hstPrintFormats(sReportName), cls_Param)
            If typReportDefinition IsNot Nothing Then
                sReturn = typReportDefinition.TextField4
                iSectionHeight = typReportDefinition.NumField1
                iPageHeight = typReportDefinition.NumField2
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call so later calls do nothing more.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Drops the references to loaded data, templates and pages; the disposing flag is not
        ' consulted here.
        If Not Me.disposedValue Then
            _hstPrintFormats = Nothing
            _stbCurrentPage = Nothing
            _sPages = Nothing
            _typCashReceipt = Nothing
            _typDebtorAddress = Nothing
            _hstImages = Nothing
            _typCompanyInfo = Nothing
            _typDebtor = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
