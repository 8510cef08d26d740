''' <summary>
''' Builds the printable pages of a purchase credit request from format templates and then previews
''' or prints them. The shared entry points load a credit, construct an instance and call
''' PrintDocument. The constructor loads the company details, the credit lines, the batch details
''' and the extra charges, and caches the templates in shared fields. PrintDocument builds the
''' header once and then fills one page per pass: the lines, then the extra charges, then the
''' footer. GetLines and GetExtraChargeLines keep instance counters, so each pass resumes where the
''' last one stopped. After all pages exist, PrintDocument fills in the page numbers and updates the
''' credit's printed flag.
''' </summary>
Public Class clsPrintPurchaseCreditRequest

    ''' <summary>
    ''' Page height in template units. It is replaced by the DOCUMENT_HEADER format's page height
    ''' whenever that value is above zero.
    ''' </summary>
    Private _decPageHeight As Double = 210
    ''' <summary>
    ''' Markup of the page being filled. PrintDocument stores it in _sPages and replaces it with a
    ''' new builder at the start of each later pass.
    ''' </summary>
    Private _stbCurrentPage As New Text.StringBuilder
    Private _sPages() As String
    ''' <summary>
    ''' Counts the passes of the pagination loop and is never reset. A value of 0 tells
    ''' PrintDocument that no page has been stored yet.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index into _dtvLines of the next credit line to render. It persists across calls, so the
    ''' next page starts at the line that did not fit.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Index of the next extra charge row. Like the line counter, it lets a later page continue the
    ''' extra charges.
    ''' </summary>
    Private _iExtraChargeLineCounter As Integer
    ''' <summary>
    ''' Index of the next batch row under the current line. GetLines resets it to 0 only after a
    ''' line has been fully placed.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Set when a line, its batches or its notes did not fit. The next page then prints that line
    ''' again with the continued text in place of its quantity. It also suppresses the gap row
    ''' before the extra charges.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set by GetLines or GetExtraChargeLines when content remains. It keeps the pagination loop
    ''' running and makes GetFooter blank the totals.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height used so far on the current page. Rendered rows take their starting vertical position
    ''' from this value.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _typPurchaseCredit As LANTAVIA.Entities.cls_PurchaseCredit
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As LANTAVIA.Entities.cls_CompanyInfo
    Private _dtvLines As DataView
    Private _dtvBatches As DataView
    Private _dtsExtraCharges As DataSet

    Private _typSupplierProduct As New LANTAVIA.Entities.cls_WMS_SupplierProduct
    Private _iNoteCharStart As Integer
    ''' <summary>
    ''' Format parameters keyed by their Code value, such as DOCUMENT_HEADER or LINE_DETAILS. The
    ''' field is reloaded by LoadFormats.
    ''' </summary>
    Private _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Shared cache state: the newest LastUpdated value of the loaded formats and the language they
    ''' were loaded in. The constructor uses both to decide when to reload.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' Translated captions that are looked up only when the formats are reloaded. They are shared
    ''' by every instance.
    ''' </summary>
    Private Shared _sTelephoneNo As String
    Private Shared _sFaxNumber As String
    Private Shared _sRePrinted As String
    Private Shared _sContinued As String
    ''' <summary>
    ''' Created on first construction and then reused by all later instances.
    ''' </summary>
    Private Shared _typDefaultValueVar As clsDefaultValueVar

    Public Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
        Set(value As Hashtable)
            _hstImages = value
        End Set
    End Property

    Public Shared Sub PrintPurchaseCredit(ByVal lPurchaseCreditID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal typPurchaseCredit As LANTAVIA.Entities.cls_PurchaseCredit = Nothing)
        Try
            ' Loads the credit from the database only when the caller did not supply one.
            If typPurchaseCredit Is Nothing Then typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lPurchaseCreditID, typConnection)
            Dim objPrintPurchaseCreditRequest As New clsPrintPurchaseCreditRequest(typPurchaseCredit, typConnection)
            ' True means PrintDocument opens the preview window instead of returning pages for a
            ' batch.
            objPrintPurchaseCreditRequest.PrintDocument(True, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints many credits in as few print jobs as the page limit allows and reports progress on
    ''' standard WinForms controls. The overload below repeats the same logic for the custom
    ''' progress controls.
    ''' </summary>
    Public Shared Sub PrintBatchPurchaseCredit(ByVal dicCreditIDs As Dictionary(Of Long, String), ByVal prgProgress As ProgressBar, _
                                               ByVal lblProgress As Label, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim iNumPages As Integer
            Dim iCurrPage As Integer
            Dim typPurchaseCredit As LANTAVIA.Entities.cls_PurchaseCredit
            Dim sPages() As String
            Dim iNumber As Integer
            Dim sPrintarray() As String
            Dim hstImages As New Hashtable
            Dim sNewPages() As String
            Dim typPrintSetting As New System.Drawing.Printing.PrinterSettings
            Dim typPreview As New Print_Preview.PrintPreview(False)
            Dim typDefaultValueVar As New clsDefaultValueVar(typConnection, "PRINTING")
            Dim iMaxPages As Integer
            Dim iCounter As Integer
            Dim iObjCounter As Integer

            ' The printer is chosen once for the whole batch. Cancelling the dialog ends the
            ' method before any credit is loaded.
            If typPreview.ShowPrintDialog(typPrintSetting) <> DialogResult.OK Then Return
            ' Val returns 0 for a missing or non-numeric setting, and the next line turns that 0
            ' into a default of 10 pages per job.
            iMaxPages = Val(typDefaultValueVar.GetValue("MaxPagePerPrintJob", LANTAVIA.Enums.EnumReturnValue.Value))
            If iMaxPages = 0 Then iMaxPages = 10
            ' An empty array of length 0, so the first append starts copying at index 0.
            ReDim sNewPages(-1)
            iNumPages = 0
            prgProgress.Value = 0
            prgProgress.Maximum = dicCreditIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicCreditIDs.Count
            iCounter = 0

            For Each lCreditID As Long In dicCreditIDs.Keys
                iNumPages += 1
                typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lCreditID, typConnection)
                Dim objPrintRequest As New clsPrintPurchaseCreditRequest(typPurchaseCredit, typConnection)
                ' PrintDocument is called without preview, so it only returns the pages. It still
                ' updates each credit's printed flag.
                sPrintarray = objPrintRequest.PrintDocument(False, typConnection)
                hstImages = objPrintRequest.Images
                iNumber = sNewPages.Length
                ' Grows the buffer to hold the new pages. For example, a buffer of 6 with 4 new
                ' pages becomes indices 0 to 9, and copying starts at iNumber = 6.
                ReDim Preserve sNewPages(sNewPages.Length + sPrintarray.Length - 1)
                For iObjCounter = 0 To sPrintarray.Length - 1
                    sNewPages(iNumber + iObjCounter) = sPrintarray(iObjCounter)
                Next
                ' The check happens only after a whole credit is added, so a job can pass the
                ' limit. With a limit of 10 and 4 pages per credit, the third credit sends one job
                ' of 12 pages. A credit is never split across jobs.
                If sNewPages.Length >= iMaxPages Then
                    typPreview.PrintToPrinter(sNewPages, Nothing, typPrintSetting, hstImages)
                    ReDim sNewPages(-1)
                End If
                prgProgress.Increment(1)
                iCounter += 1
                lblProgress.Text = iCounter & " / " & dicCreditIDs.Count
                ' Lets the form repaint the progress bar and label during the long loop.
                Application.DoEvents()
            Next

            prgProgress.Value = prgProgress.Maximum

            ' Sends the pages left after the loop, which are always fewer than iMaxPages. Only
            ' this last job passes the application object.
            If sNewPages.Length > 0 Then
                typPreview.PrintToPrinter(sNewPages, typConnection.chlHandler.ApplicationObject, typPrintSetting, hstImages)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same batching as the overload above, with the custom progress bar and label types. A change
    ''' to one overload needs the same change in the other.
    ''' </summary>
    Public Shared Sub PrintBatchPurchaseCredit(ByVal dicCreditIDs As Dictionary(Of Long, String), ByVal prgProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar, _
                                              ByVal lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim iNumPages As Integer
            Dim iCurrPage As Integer
            Dim typPurchaseCredit As LANTAVIA.Entities.cls_PurchaseCredit
            Dim sPages() As String
            Dim iNumber As Integer
            Dim sPrintarray() As String
            Dim hstImages As New Hashtable
            Dim sNewPages() As String
            Dim typPrintSetting As New System.Drawing.Printing.PrinterSettings
            Dim typPreview As New Print_Preview.PrintPreview(False)
            Dim typDefaultValueVar As New clsDefaultValueVar(typConnection, "PRINTING")
            Dim iMaxPages As Integer
            Dim iCounter As Integer
            Dim iObjCounter As Integer

            ' Cancelling the printer dialog returns at once, with no credits loaded and no flags
            ' changed.
            If typPreview.ShowPrintDialog(typPrintSetting) <> DialogResult.OK Then Return
            iMaxPages = Val(typDefaultValueVar.GetValue("MaxPagePerPrintJob", LANTAVIA.Enums.EnumReturnValue.Value))
            If iMaxPages = 0 Then iMaxPages = 10
            ReDim sNewPages(-1)
            iNumPages = 0
            prgProgress.Value = 0
            prgProgress.Maximum = dicCreditIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicCreditIDs.Count
            iCounter = 0

            For Each lCreditID As Long In dicCreditIDs.Keys
                iNumPages += 1
                typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lCreditID, typConnection)
                Dim objPrintRequest As New clsPrintPurchaseCreditRequest(typPurchaseCredit, typConnection)
                sPrintarray = objPrintRequest.PrintDocument(False, typConnection)
                hstImages = objPrintRequest.Images
                iNumber = sNewPages.Length
                ReDim Preserve sNewPages(sNewPages.Length + sPrintarray.Length - 1)
                For iObjCounter = 0 To sPrintarray.Length - 1
                    sNewPages(iNumber + iObjCounter) = sPrintarray(iObjCounter)
                Next
                ' A job is sent once the buffer reaches the page limit. Whole credits are kept
                ' together, so a job may hold more pages than the limit.
                If sNewPages.Length >= iMaxPages Then
                    typPreview.PrintToPrinter(sNewPages, Nothing, typPrintSetting, hstImages)
                    ReDim sNewPages(-1)
                End If
                prgProgress.Increment(1)
                iCounter += 1
                lblProgress.Text = iCounter & " / " & dicCreditIDs.Count
                Application.DoEvents()
            Next

            prgProgress.Value = prgProgress.Maximum

            ' Prints the remainder with the application object, as the other overload does.
            If sNewPages.Length > 0 Then
                typPreview.PrintToPrinter(sNewPages, typConnection.chlHandler.ApplicationObject, typPrintSetting, hstImages)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the shared format cache from the PURCHASE_CREDIT_REQUEST_PRINT_FORMAT parameters. If
    ''' the dataset is empty, nothing is changed, so a null cache causes another load attempt on the
    ''' next construction.
    ''' </summary>
    Private Sub LoadFormats(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim iCount As Integer
            Dim dstFormats As DataSet
            Dim dicFormat As LANTAVIA.Entities.cls_Param
            dstFormats = typConnection.prmParameters.GetParamDataset("PURCHASE_CREDIT_REQUEST_PRINT_FORMAT", True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstFormats)
                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorOccured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.No
                    ' The language is recorded only after a successful read. A failed load
                    ' therefore does not mark the cache as current.
                    _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                    _hstPrintFormats = New Hashtable
                    For iCount = 0 To dstFormats.Tables(0).Rows.Count - 1
                        dicFormat = typConnection.prmParameters.PopulateParam(dstFormats, iCount)
                        ' Each format is stored under its Code column. A duplicate code keeps the
                        ' last row read.
                        _hstPrintFormats(dstFormats.Tables(0).Rows(iCount)("Code")) = dicFormat
                    Next
                    ' Sorts a view of the format rows newest first and keeps the first LastUpdated
                    ' value. The constructor compares later changes against this date.
                    _dteLastUpdated = (New DataView(dstFormats.Tables(0)) With {.Sort = "LastUpdated DESC"})(0)("LastUpdated")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares one credit for printing: it refreshes the shared format cache when needed and loads
    ''' the lines, batch details and extra charges that the page builders read.
    ''' </summary>
    Public Sub New(ByVal typPurchaseCredit As LANTAVIA.Entities.cls_PurchaseCredit, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typPurchaseCredit = typPurchaseCredit
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            If _typDefaultValueVar Is Nothing Then _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_CREDIT")

            ' Or evaluates both sides. A first use or a change of user language triggers a full
            ' reload, including the translated captions below.
            If _hstPrintFormats Is Nothing Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats(typConnection)
                _sTelephoneNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ExactText, "Telephone", LANTAVIA.Enums.SearchParam_SortByTypes.Code)
                _sFaxNumber = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ExactText, "Fax", LANTAVIA.Enums.SearchParam_SortByTypes.Code)
                _sRePrinted = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ExactText, "Reprint", LANTAVIA.Enums.SearchParam_SortByTypes.Code)
                _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ExactText, "(Cont.)", LANTAVIA.Enums.SearchParam_SortByTypes.Code)
            Else
                ' With a current cache, the formats are reloaded only when IsUpdatedSince reports
                ' a change after _dteLastUpdated.
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PURCHASE_ORDER_PRINT_FORMAT", typConnection) Then LoadFormats(typConnection)
            End If

            ' The lines view is walked by index in GetLines. The batches view is filtered per line
            ' through RowFilter.
            _dtvLines = clsPurchaseCreditLine.GetPurchaseCreditLines(typPurchaseCredit.ID, typConnection)
            _dtvBatches = clsPurchaseCreditBatchDetail.GetPurchaseCreditBatchDetails(typPurchaseCredit.ID, typConnection)
            _dtsExtraCharges = clsPurchaseCreditExtraCharges.GetPurchaseCreditExtraCharges(typPurchaseCredit.ID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Paginates the credit into an array of page markup strings and optionally previews it.
    ''' Because the return is outside the Try, the pages built so far are still returned after an
    ''' error.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String()
        Try
            Dim iPageNo As Integer
            Dim sHeader As String = ""
            Dim iFooterHeight As Integer
            Dim iHeaderHeight As Integer

            ' Resets the page list. _iPageNumber is not reset, so the instance is built for a
            ' single call.
            _iNoteCharStart = 1
            ReDim _sPages(-1)
            ' The header is built once and appended unchanged to every page. Building it may also
            ' change _decPageHeight.
            sHeader = GetHeader(iHeaderHeight, typConnection)
            ' Called only to learn the footer height for the space budget. Its markup is
            ' discarded, and each page gets a fresh footer at the end of its pass.
            GetFooter(iFooterHeight, typConnection)
            _bMoreToCome = True
            While _bMoreToCome
                ' Cleared before each pass. Only a section that runs out of space sets it again.
                _bMoreToCome = False

                ' From the second pass on, the previous page is stored and a new empty page is
                ' started. The first pass has nothing to store.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight

                Dim iContentHeight As Integer = 0
                ' Space for lines is the page height minus what is used minus the footer. For
                ' example, 210 − 40 − 30 leaves 140 units.
                _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iContentHeight, typConnection))
                _iCurrPageHeight += iContentHeight
                iContentHeight = 0

                ' Extra charges start only on the pass in which the last credit line was placed.
                If _bMoreToCome = False Then
                    _stbCurrentPage.Append(GetExtraChargeLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iContentHeight, typConnection))
                    _iCurrPageHeight += iContentHeight
                    iContentHeight = 0
                End If

                ' Called after the sections so that _bMoreToCome is final. Pages that continue get
                ' blank totals, and the last page gets the real amounts.
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))
            End While

            ' The loop exits with its last page still in the builder, so that page is stored here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            For iPageNo = 0 To _sPages.Length - 1
                _stbCurrentPage = New Text.StringBuilder(_sPages(iPageNo))
                ' Page numbers can be filled in only now that the total is known. With 3 pages,
                ' the second page gets 2 for %PageNo% and 3 for %NumPages%.
                _stbCurrentPage.Replace("%PageNo%", iPageNo + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iPageNo) = _stbCurrentPage.ToString
            Next

            ' Image references are resolved from the first page only. Every page carries the same
            ' header.
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)
            Dim objPrintForm As New Print_Preview.PrintPreview(False)
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then objPrintForm.EditingMode = True

            If bPreview Then objPrintForm.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ' A credit that is ready to print is flagged as printed and moved to InProgress. Any
            ' other status is flagged with ePurchaseCreditStatus.None passed instead.
            If _typPurchaseCredit.StatusID = clsPurchaseCreditStatusVar.GetValue(ePurchaseCreditStatus.ReadyToPrint, typConnection, LANTAVIA.Enums.ReturnTypes.ID) Then
                clsPurchaseCredit.UpdatePrintedFlag(_typPurchaseCredit.ID, "RequestPrinted", typConnection, ePurchaseCreditStatus.InProgress)
            Else
                clsPurchaseCredit.UpdatePrintedFlag(_typPurchaseCredit.ID, "RequestPrinted", typConnection, ePurchaseCreditStatus.None)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _sPages
    End Function

    ''' <summary>
    ''' Builds the page header markup from the DOCUMENT_HEADER template and returns its height
    ''' through iSectionHeight. Text values are HTML-encoded before they replace their placeholders.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetHeader = ""

        Try
            Dim stbHeader As New Text.StringBuilder
            Dim sCompanyAddress As String = ""
            Dim sDestinationDetails As String = ""
            Dim sChargedDetails As String = ""
            Dim sChargedCode As String = ""
            Dim sReceiverName As String = ""
            Dim dblPageHeight As Decimal = 0
            Dim objUser As New clsUser
            Dim sUserName As String = ""
            Dim typParam As LANTAVIA.Entities.cls_Param
            Dim typAddress As New LANTAVIA.Entities.cls_Address
            Dim typPurchaseOrder As LANTAVIA.Entities.cls_PurchaseOrder

            With _typPurchaseCredit
                ' The charged party decides whose code, name and postal address fill %ChargedCode%
                ' and %ChargedDetails%: the customer's when charged to a customer, otherwise the
                ' supplier's.
                If .Charged = ePurchaseCreditCharged.Customer Then
                    sChargedCode = .Customer.DebtorNo
                    sReceiverName = .Customer.DebtorName
                    clsAddress.GetAddress(typConnection, .Customer.PostalAddressID, typAddress)
                Else
                    sChargedCode = .Supplier.Code
                    sReceiverName = .Supplier.Name
                    clsAddress.GetAddress(typConnection, .Supplier.PostalAddressID, typAddress)
                End If
            End With

            ' When the WMS module is installed, addresses show the state description. Otherwise
            ' they show the state code. The rest of each address layout is the same.
            If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.WMS, typConnection, False) Then
                With _typCompanyInfo.PostalAddress
                    sCompanyAddress = .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode & vbNewLine
                End With
                sChargedDetails = sReceiverName & vbNewLine
                With typAddress
                    sChargedDetails = sChargedDetails & .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With
                sDestinationDetails = _typPurchaseCredit.ReceiverName & vbNewLine
                With _typPurchaseCredit.ReceiverAddress
                    sDestinationDetails = sDestinationDetails & .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With
            Else
                With _typCompanyInfo.PostalAddress
                    sCompanyAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode & vbNewLine
                End With
                sChargedDetails = sReceiverName & vbNewLine
                With typAddress
                    sChargedDetails = sChargedDetails & .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
                sDestinationDetails = _typPurchaseCredit.ReceiverName & vbNewLine
                With _typPurchaseCredit.ReceiverAddress
                    sDestinationDetails = sDestinationDetails & .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
            End If

            ' The optional page height comes back from the format's second numeric field. Zero
            ' means the format sets none.
            stbHeader.Append(GetReportXML("DOCUMENT_HEADER", iSectionHeight, typConnection, dblPageHeight))
            If dblPageHeight > 0 Then _decPageHeight = dblPageHeight

            ' A credit whose request was already printed gets the translated reprint caption. The
            ' first print leaves the placeholder empty.
            If _typPurchaseCredit.RequestPrinted Then
                stbHeader.Replace("%RePrint%", Web.HttpUtility.HtmlEncode(_sRePrinted))
            Else
                stbHeader.Replace("%RePrint%", "")
            End If

            With _typCompanyInfo
                stbHeader.Replace("%CompanyName%", Web.HttpUtility.HtmlEncode(.Name))
                stbHeader.Replace("%CompanyAddress%", Web.HttpUtility.HtmlEncode(sCompanyAddress))
                stbHeader.Replace("%TelephoneNo%", Web.HttpUtility.HtmlEncode(.TelephoneNo))
                stbHeader.Replace("%FaxNumber%", Web.HttpUtility.HtmlEncode(.FaxNo))
                stbHeader.Replace("%CompanyABN%", Web.HttpUtility.HtmlEncode(.ABN))
                stbHeader.Replace("%WEBAddress%", Web.HttpUtility.HtmlEncode(.WebAddress))
            End With

            With _typPurchaseCredit
                ' The credit number and dates are inserted without HTML encoding, unlike the text
                ' fields.
                stbHeader.Replace("%CreditNo%", .CreditNo)
                stbHeader.Replace("%CreditDate%", typConnection.mlpProcessor.FormatDate(.CreditDate, "DATE_Short"))
                stbHeader.Replace("%ChargedCode%", Web.HttpUtility.HtmlEncode(sChargedCode))
                stbHeader.Replace("%ChargedDetails%", Web.HttpUtility.HtmlEncode(sChargedDetails))
                stbHeader.Replace("%DestinationDetails%", Web.HttpUtility.HtmlEncode(sDestinationDetails))
                stbHeader.Replace("%ReceiverContact%", Web.HttpUtility.HtmlEncode(.ReceiverContactName))
                stbHeader.Replace("%DeliverBy%", typConnection.mlpProcessor.FormatDate(.DeliverByDate, "DATE_Short"))
                stbHeader.Replace("%Reference%", Web.HttpUtility.HtmlEncode(.Reference))

                ' GetDetails fills sUserName through its third argument. The same variable is
                ' reused for the entered-by and requested-by users.
                objUser.GetDetails(.EnteredByID, "", sUserName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                stbHeader.Replace("%EnteredByName%", Web.HttpUtility.HtmlEncode(sUserName))
                objUser.GetDetails(.RequestedByID, "", sUserName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                stbHeader.Replace("%RequestedByName%", Web.HttpUtility.HtmlEncode(sUserName))

                typParam = typConnection.prmParameters.GetParamClass("PURCHASE_CREDIT_REASON", .ReasonID)
                stbHeader.Replace("%Reason%", Web.HttpUtility.HtmlEncode(typParam.Description))

                stbHeader.Replace("%CreditNotes%", Web.HttpUtility.HtmlEncode(.Notes))

                ' Loads the linked purchase order only to show its order number.
                typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(.PurchaseOrderID, typConnection, True)
                stbHeader.Replace("%PurchaseOrderNo%", Web.HttpUtility.HtmlEncode(typPurchaseOrder.OrderNo))

                GetHeader = stbHeader.ToString
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the footer from the DOCUMENT_FOOTER template. Its content depends on whether more
    ''' pages follow.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetFooter = ""

        Try
            Dim stbFooter As New Text.StringBuilder
            Dim sDestinationDetails As String = ""
            Dim dblSubTotalExtras As Decimal

            stbFooter.Append(GetReportXML("DOCUMENT_FOOTER", iSectionHeight, typConnection))

            sDestinationDetails = _typPurchaseCredit.ReceiverName & vbNewLine
            If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.WMS, typConnection, False) Then
                With _typPurchaseCredit.ReceiverAddress
                    sDestinationDetails &= .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With
            Else
                With _typPurchaseCredit.ReceiverAddress
                    sDestinationDetails &= .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
            End If
            stbFooter.Replace("%DestinationDetails%", Web.HttpUtility.HtmlEncode(sDestinationDetails))

            stbFooter.Replace("%Instructions%", Web.HttpUtility.HtmlEncode(_typPurchaseCredit.Instructions))

            ' On a page that continues, the amount placeholders are emptied and the total shows
            ' the translated continued caption.
            If _bMoreToCome Then
                stbFooter.Replace("%SubTotal%", "")
                stbFooter.Replace("%ExtraCharges%", "")
                stbFooter.Replace("%SubTotalExtras%", "")
                stbFooter.Replace("%TaxAmount%", "")
                stbFooter.Replace("%TotalAmount%", Web.HttpUtility.HtmlEncode(_sContinued))
            Else
                With _typPurchaseCredit
                    stbFooter.Replace("%SubTotal%", typConnection.mlpProcessor.FormatNumber(.SubTotal, "Currency"))
                    stbFooter.Replace("%ExtraCharges%", typConnection.mlpProcessor.FormatNumber(.TotalExtraCharges, "Currency"))
                    ' Subtotal including extras, for example 100.00 + 15.00 = 115.00. Tax is shown
                    ' separately and is not added here.
                    dblSubTotalExtras = .SubTotal + .TotalExtraCharges
                    stbFooter.Replace("%SubTotalExtras%", typConnection.mlpProcessor.FormatNumber(dblSubTotalExtras, "Currency"))
                    stbFooter.Replace("%TaxAmount%", typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"))
                    stbFooter.Replace("%TotalAmount%", typConnection.mlpProcessor.FormatNumber(.TotalAmount, "Currency"))
                End With
            End If

            GetFooter = stbFooter.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Renders credit lines, each followed by its batch rows and wrapped notes, until iAvailable
    ''' runs out. It adds the height used to iSectionHeight and sets _bMoreToCome when content
    ''' remains.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, _
                              ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetLines = ""
        Try
            Dim stbContent As New Text.StringBuilder
            Dim iLineY1 As Integer
            Dim sLine As String = ""
            Dim sBatchLine As String = ""
            Dim sLineNotes As String = ""
            Dim iNoteLimit As Integer
            Dim decNumLines As Decimal
            Dim iStartPos As Integer = 1
            Dim iLineHeight As Integer
            Dim iBatchLine As Integer
            Dim iNotesHeight As Integer
            Dim sCurrLine As String = ""
            Dim sCurrNote As String = ""


            ' Rows start just below what is already on the page. Each row moves iLineY1 down by
            ' its template height.
            iLineY1 = _iCurrPageHeight
            sLine = GetReportXML("LINE_DETAILS", iLineHeight, typConnection)
            sBatchLine = GetReportXML("BATCH_LINE_DETAILS", iBatchLine, typConnection)
            sLineNotes = GetReportXML("LINE_NOTES", iNotesHeight, typConnection)

            Dim decUnitCost As Decimal
            Dim decUnitTax As Decimal
            Dim decUnitCostInclTax As Decimal
            Dim decTaxRate As Decimal

            ' Resumes from the saved line index. Exit For leaves the counter on the unfinished
            ' line, so the next page starts with it. When all lines were printed earlier, the loop
            ' body does not run.
            For _iLineCounter = _iLineCounter To _dtvLines.Count - 1
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    Exit For
                End If
                ' Each template copy is appended and Replace then runs over the whole builder.
                ' This works because earlier copies no longer contain placeholders.
                stbContent.Append(sLine)
                With _dtvLines(_iLineCounter)
                    ' A line that carries over from the previous page repeats with the continued
                    ' caption in place of its quantity. The flag is then cleared.
                    If _bLineContinued Then
                        stbContent.Replace("%QtyCredited%", Web.HttpUtility.HtmlEncode(_sContinued))
                        _bLineContinued = False
                    Else
                        stbContent.Replace("%QtyCredited%", typConnection.mlpProcessor.FormatNumber(.Item("QtyCredited"), "Decimal"))
                    End If
                    stbContent.Replace("%LineY1%", iLineY1)
                    stbContent.Replace("%LineNo%", Web.HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                    stbContent.Replace("%ProductCode%", Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbContent.Replace("%ProductDescription%", Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                    stbContent.Replace("%ProductShortDescription%", Web.HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString))
                    stbContent.Replace("%UnitOfMeasure%", Web.HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))

                    ' The tax rate comes from the TAX parameter as a percentage. For example, a
                    ' unit cost of 20.00 at 10 percent gives a unit tax of 2.00 and 22.00
                    ' including tax.
                    decTaxRate = typConnection.prmParameters.GetParamClass("TAX", .Item("TaxID")).NumField1 / 100

                    decUnitCost = .Item("UnitCost")
                    decUnitTax = decUnitCost * decTaxRate
                    decUnitCostInclTax = decUnitCost + decUnitTax

                    stbContent.Replace("%UnitCost%", typConnection.mlpProcessor.FormatNumber(decUnitCost, clsFormat.FormatNumericValue("PURCRED_UNITCOST", typConnection, "Decimal")))
                    stbContent.Replace("%UnitTax%", typConnection.mlpProcessor.FormatNumber(decUnitTax, clsFormat.FormatNumericValue("PURCRED_UNITTAX", typConnection, "Currency")))
                    stbContent.Replace("%UnitCostInclTax%", typConnection.mlpProcessor.FormatNumber(decUnitCostInclTax, clsFormat.FormatNumericValue("PURCRED_UNITCOSTINCLTAX", typConnection, "Currency")))
                    stbContent.Replace("%Tax%", typConnection.mlpProcessor.FormatNumber(.Item("Tax"), clsFormat.FormatNumericValue("PURCRED_TAX", typConnection, "Currency")))
                    stbContent.Replace("%LineExtCost%", typConnection.mlpProcessor.FormatNumber(.Item("LineExtendedCost"), clsFormat.FormatNumericValue("PURCRED_EXTCOST", typConnection, "Currency")))
                    stbContent.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("LineTotal"), clsFormat.FormatNumericValue("PURCRED_LINETOTAL", typConnection, "Currency")))

                    iLineY1 += iLineHeight
                    iAvailable -= iLineHeight
                    iSectionHeight += iLineHeight

                    ' Limits the batch view to this line's batches, so the batch index counts
                    ' within the current line.
                    _dtvBatches.RowFilter = "PurchaseCreditLineID = " & .Item("ID")

                    If _dtvBatches.Count > 0 Then
                        For _iBatchLineCounter = _iBatchLineCounter To _dtvBatches.Count - 1
                            ' A batch row that does not fit marks both flags. The line is then
                            ' repeated on the next page, and the batches continue from
                            ' _iBatchLineCounter.
                            If iAvailable < iBatchLine Then
                                _bMoreToCome = True
                                _bLineContinued = True
                                Exit For
                            End If

                            stbContent.Append(sBatchLine)
                            With _dtvBatches(_iBatchLineCounter)
                                stbContent.Replace("%LineY1%", iLineY1)
                                stbContent.Replace("%QtyCredited%", typConnection.mlpProcessor.FormatNumber(.Item("QtyCredited"), "Decimal"))

                                stbContent.Replace("%BatchNo%", Web.HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))
                                If Not IsDBNull(.Item("UseByDate")) Then
                                    stbContent.Replace("%UseByDate%", typConnection.mlpProcessor.FormatDate(.Item("UseByDate"), "DATE_Short"))
                                Else
                                    stbContent.Replace("%UseByDate%", "")
                                End If

                                If Not IsDBNull(.Item("MfgDate")) Then
                                    stbContent.Replace("%MfgDate%", typConnection.mlpProcessor.FormatDate(.Item("MfgDate"), "DATE_Short"))
                                Else
                                    stbContent.Replace("%MfgDate%", "")
                                End If

                                stbContent.Replace("%GradeCode%", Web.HttpUtility.HtmlEncode(.Item("GradeCode").ToString))

                                iLineY1 += iBatchLine
                                iAvailable -= iBatchLine
                                iSectionHeight += iBatchLine
                            End With
                        Next
                    End If

                    sCurrNote = Trim(.Item("Notes").ToString)
                    iStartPos = 1
                    iNoteLimit = 85

                    ' Notes are cut into pieces of 85 characters, and the row count is rounded up.
                    ' For example, 200 characters gives 200 / 85 ≈ 2.35, which is 3 rows.
                    If Len(sCurrNote) > 0 Then
                        decNumLines = Len(sCurrNote) / iNoteLimit
                        If Fix(decNumLines) < decNumLines Then
                            decNumLines = Fix(decNumLines) + 1
                        Else
                            decNumLines = Fix(decNumLines)
                        End If
                        ' Notes are never split across pages. If all the rows do not fit, the
                        ' whole line carries over to the next page.
                        If iAvailable < (iNotesHeight * decNumLines) Then
                            _bMoreToCome = True
                            _bLineContinued = True
                            Exit For
                        End If

                        Do While Len(sCurrNote) > 0
                            ' Takes the next 85 characters. The remainder then drops those
                            ' characters, so iStartPos stays at 1.
                            sCurrLine = Mid(sCurrNote, iStartPos, iNoteLimit)
                            sCurrNote = Mid(sCurrNote, iNoteLimit + 1)

                            If sCurrLine <> "" Then
                                stbContent.Append(sLineNotes)
                                stbContent.Replace("%LineY1%", iLineY1)
                                stbContent.Replace("%LineNotes%", Web.HttpUtility.HtmlEncode(sCurrLine))

                                iSectionHeight += iNotesHeight
                                iLineY1 += iNotesHeight
                                iAvailable -= iNotesHeight
                            End If

                        Loop

                    End If

                    ' Leaves the line loop without advancing _iLineCounter or resetting the batch
                    ' index, so the next page resumes at this line.
                    If _bMoreToCome Then Exit For

                End With
                ' Reached only after a line and all its batches and notes fit. The next line then
                ' starts at its first batch.
                _iBatchLineCounter = 0
            Next

            GetLines = stbContent.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Renders extra charge rows in the space left on the page where the credit lines ended. The
    ''' row index is kept in _iExtraChargeLineCounter so that an overflow continues on the next
    ''' page.
    ''' </summary>
    Private Function GetExtraChargeLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, _
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetExtraChargeLines = ""
        Try
            Dim stbContent As New Text.StringBuilder
            Dim iLineY1 As Integer
            Dim sLine As String = ""
            Dim iLineHeight As Integer

            iLineY1 = _iCurrPageHeight
            sLine = GetReportXML("EXTRA_CHG_DETAILS", iLineHeight, typConnection)

            ' Leaves one blank row height between the lines and the charges, but only if charges
            ' exist, more than two rows of space remain, and this is not a continued page. For
            ' example, 50 units of space and 10-unit rows give 5 > 2, so the gap is added.
            If _bLineContinued = False AndAlso _dtsExtraCharges.Tables(0).Rows.Count > 0 AndAlso (iAvailable / iLineHeight) > 2 Then
                iLineY1 += iLineHeight
                iAvailable -= iLineHeight
                iSectionHeight += iLineHeight
            End If

            For _iExtraChargeLineCounter = _iExtraChargeLineCounter To _dtsExtraCharges.Tables(0).Rows.Count - 1
                ' A row that does not fit sets both flags. The next pass then renders no credit
                ' lines and skips the gap row.
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If
                stbContent.Append(sLine)
                With _dtsExtraCharges.Tables(0).Rows(_iExtraChargeLineCounter)
                    stbContent.Replace("%LineY1%", iLineY1)
                    stbContent.Replace("%ChargeCode%", Web.HttpUtility.HtmlEncode(.Item("ChargeCode").ToString))
                    stbContent.Replace("%ChargeDescription%", Web.HttpUtility.HtmlEncode(.Item("ChargeDesc").ToString))
                    stbContent.Replace("%Tax%", typConnection.mlpProcessor.FormatNumber(.Item("Tax"), "Currency"))
                    stbContent.Replace("%ChargeTotal%", typConnection.mlpProcessor.FormatNumber(.Item("ChargeTotal"), "Currency"))
                    ' The line total is the charge plus its tax, for example 50.00 + 5.00 = 55.00.
                    stbContent.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("ChargeTotal") + .Item("Tax"), "Currency"))
                    iLineY1 += iLineHeight
                    iAvailable -= iLineHeight
                    iSectionHeight += iLineHeight

                    If _bMoreToCome Then Exit For
                End With
            Next

            GetExtraChargeLines = stbContent.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the markup of a named format, stored in TextField4, with its section height from
    ''' NumField1 and an optional page height from NumField2. An unknown name returns an empty
    ''' string and leaves the heights unchanged.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByRef iPageHeight As Integer = 0) As String

        GetReportXML = ""
        Try
            Dim typParam As LANTAVIA.Entities.cls_Param = _hstPrintFormats(sReportName)

            If typParam IsNot Nothing Then
                GetReportXML = typParam.TextField4
                iSectionHeight = typParam.NumField1
                iPageHeight = typParam.NumField2
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Private Function GetNumberLines(ByVal sStr As String, ByVal sStrChar As String, _
                                    ByVal iMaxLength As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        GetNumberLines = 0

        Try
            Dim iEndPos As Integer = 0
            Dim iNumLines As Integer = 0

            Do While Len(sStr) > 0
                iEndPos = InStr(sStr, sStrChar)
                If iEndPos = 0 Then iEndPos = iMaxLength

                If iEndPos > iMaxLength Then
                    iEndPos = iMaxLength
                End If
                If iEndPos > Len(sStr) Then
                    iEndPos = Len(sStr) + 1
                End If

                iNumLines += 1
                If Len(sStr) < iMaxLength Then
                    Exit Do
                End If

                sStr = Mid(sStr, iEndPos + 1)

            Loop

            GetNumberLines = iNumLines

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Private Function GetEndLine(ByVal sStr As String, ByVal sStrChar As String, _
                                ByVal iMaxLength As Integer, ByRef iIncPos As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        GetEndLine = 0

        Try
            Dim iEndPos As Integer

            iEndPos = InStr(sStr, sStrChar)
            If iEndPos > Len(sStr) Or iEndPos = 0 Then
                iEndPos = Len(sStr)
            End If

            If iEndPos > iMaxLength Then
                iEndPos = iMaxLength
                iIncPos = 0
                iEndPos = InStrRev(Left(sStr, iMaxLength), " ", , CompareMethod.Binary)
            Else
                iIncPos = 1
            End If

            If iEndPos < 0 Then
                iEndPos = 0
            End If

            GetEndLine = iEndPos

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
