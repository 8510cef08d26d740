' Builds the printable pages of a purchase request from markup templates stored as parameters,
' then previews them, writes them to PDF or returns them for batch printing. Each shared entry
' point creates an instance, whose constructor loads the company, the request lines and the cached
' formats; PrintDocument fills the header and footer, then builds pages one at a time with
' GetLines and, once every line fits, GetNotes. Instance fields carry the resume point between
' pages, while formats and translated labels sit in shared fields reused by every instance in the
' process.
Imports System.Collections.Generic
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports Print_Preview.PrintPreview_CommonFunction
Imports LANTAVIA.Entities
Imports AdvancedTextBox
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting
Imports System.Drawing
Imports LANTAVIA_DX_Controls
Imports LANTAVIA_DX_TreeList

Public Class clsPrintPurchaseRequest : Implements IDisposable

    ''' <summary>
    ''' Template units are millimetres. The DOCUMENT_HEADER format's page height replaces this A4
    ''' value when it is above zero.
    ''' </summary>
    Private _decPageHeight As Double = 210 'A4 = 210mm tall
    ''' <summary>
    ''' Text of the page being built. PrintDocument moves it into _sPages at each page break and
    ''' then starts a fresh builder.
    ''' </summary>
    Private _stbCurrentPage As New System.Text.StringBuilder
    Private _sPages() As String
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index into _dtvLines of the next line to print. GetLines uses this field as its loop
    ''' variable, so when a page fills it still points at the line that did not fit, and the next
    ''' page resumes there.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Set when a line's notes or the request notes ran out of room. On the next page GetLines
    ''' shows the translated "(Cont.)" text in the quantity column, and GetNotes titles its header
    ''' "Notes (cont...):".
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Cleared at the start of each page and set by GetLines or GetNotes when content is left over,
    ''' which keeps PrintDocument's page loop going.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page; it is also the starting Y position for the next
    ''' section.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Images used by the page markup. GetPrintingImages fills this table from the first page, and
    ''' batch printing passes it to the printer.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typPurchaseRequest As LANTAVIA.Entities.cls_PurchaseRequest
    Private _typCompanyInfo As cls_CompanyInfo
    Private _dtvLines As DataView
    ''' <summary>
    ''' 1-based position in RequestNotes of the next note character to print. GetNotes advances it
    ''' as rows are placed, so a later page continues from there.
    ''' </summary>
    Private _iNoteCharStart As Integer
    ''' <summary>
    ''' True when the receiver is in a different country from the company's operation address; the
    ''' header and footer then add the country line to addresses.
    ''' </summary>
    Private _bIncludeCountry As Boolean
    Private _bRequiresApproval As Boolean


    Public Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
        Set
            _hstImages = Value
        End Set
    End Property

    ''' <summary>
    ''' Shows the request in the print preview. It loads the request by ID only when no request
    ''' object is supplied.
    ''' </summary>
    Public Shared Sub PrintPurchaseRequest(lPurchaseRequestID As Long, typConnection As IConnectionVars, Optional typPurchaseRequest As cls_PurchaseRequest = Nothing)
        Try

            If typPurchaseRequest Is Nothing Then
                'Get the purchase request and print it
                typPurchaseRequest = clsPurchaseRequest.GetPurchaseRequest(lPurchaseRequestID, typConnection)
            End If

            Dim clsPrint As New clsPrintPurchaseRequest(typPurchaseRequest, typConnection)
            ' True asks for preview; the returned pages are not used here.
            clsPrint.PrintDocument(True, typConnection, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Prints many requests under one printer choice, grouping their pages into jobs of about
    ''' MaxPagePerPrintJob pages and updating the progress bar and label after each request.
    ''' </summary>
    Public Shared Sub PrintBatchPurchaseRequest(dicRequestIDs As Dictionary(Of Long, String), _
                                                prgProgress As ProgressBar, lblProgress As Label, typConnection As IConnectionVars)

        Try

            Dim dicImages As New Hashtable
            Dim typPurchaseRequest As cls_PurchaseRequest

            Dim prnSettings As New Drawing.Printing.PrinterSettings
            Dim PrintPreview As New Print_Preview.PrintPreview(False)
            Dim clsDefault As New clsDefaultValueVar(typConnection, "PRINTING")

            ' The printer is chosen once for the whole batch; cancelling the dialog prints
            ' nothing.
            If PrintPreview.ShowPrintDialog(prnSettings) <> DialogResult.OK Then
                Exit Sub
            End If

            ' Val gives 0 for a missing or non-numeric setting, which the next test replaces.
            Dim iMaxPagePerJob As Integer = Val(clsDefault.GetValue("MaxPagePerPrintJob", EnumReturnValue.StringValue))
            If iMaxPagePerJob = 0 Then
                iMaxPagePerJob = 10 'For safety, just in case it's not been set up.
            End If

            ' Pages gathered but not yet sent. Pages from several requests share one job.
            Dim sPages() As String = {}

            Dim iTotalTransCount As Integer = 0

            prgProgress.Value = 0
            prgProgress.Maximum = dicRequestIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicRequestIDs.Count

            Dim iCount As Integer = 0
            For Each lKey As Long In dicRequestIDs.Keys

                iTotalTransCount += 1

                ' Each request is reloaded with its details from its ID; the dictionary's string
                ' values are not read.
                typPurchaseRequest = clsPurchaseRequest.GetPurchaseRequestDetails(lKey, typConnection)

                Dim clsPrintPurchaseRequest As New clsPrintPurchaseRequest(typPurchaseRequest, typConnection)
                ' False with an empty PDF path means PrintDocument only builds and returns the
                ' pages, printing nothing itself.
                Dim sPageBuffer() As String = clsPrintPurchaseRequest.PrintDocument(False, typConnection, "")
                dicImages = clsPrintPurchaseRequest.Images

                Dim iCurrentIndex As Integer = sPages.Length
                ' Grows the array by the new request's page count. Example: 3 pages held plus 2
                ' new gives indexes 0 to 4, and the copy loop fills 3 and 4.
                ReDim Preserve sPages(sPages.Length + (sPageBuffer.Length - 1))
                For i As Integer = 0 To sPageBuffer.Length - 1
                    sPages(iCurrentIndex + i) = sPageBuffer(i)
                Next

                ' Example with a limit of 10 and 4 pages per request: after the third request 12
                ' pages are held, so one 12-page job is sent and the buffer is emptied.
                If sPages.Length >= iMaxPagePerJob Then
                    PrintPreview.PrintToPrinter(sPages, Nothing, prnSettings, dicImages)
                    ' ReDim to -1 leaves an empty array, so the next request starts filling at
                    ' index 0.
                    ReDim sPages(-1)
                End If

                'Progress Update
                prgProgress.Increment(1)
                iCount += 1
                lblProgress.Text = iCount & " / " & dicRequestIDs.Count
                ' Lets the form repaint the progress bar and label while the loop runs on the UI
                ' thread.
                Application.DoEvents()

            Next

            prgProgress.Value = prgProgress.Maximum

            ' Sends the pages left after the last full job, if any.
            If sPages.Length > 0 Then
                PrintPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, prnSettings, dicImages)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Same steps as the overload above, for the LANTAVIA_DX controls. Any change must be made in
    ''' both.
    ''' </summary>
    Public Shared Sub PrintBatchPurchaseRequest(dicRequestIDs As Dictionary(Of Long, String), _
                                      prgProgress As LANTAVIA_DX_ProgressBar, lblProgress As LANTAVIA_DX_Label, typConnection As IConnectionVars)

        ' Same flow as the other overload: one printer dialog, pages grouped into jobs of
        ' MaxPagePerPrintJob, progress updated per request.
        Try

            Dim dicImages As New Hashtable
            Dim typPurchaseRequest As cls_PurchaseRequest

            Dim prnSettings As New Drawing.Printing.PrinterSettings
            Dim PrintPreview As New Print_Preview.PrintPreview(False)
            Dim clsDefault As New clsDefaultValueVar(typConnection, "PRINTING")

            If PrintPreview.ShowPrintDialog(prnSettings) <> DialogResult.OK Then
                Exit Sub
            End If

            Dim iMaxPagePerJob As Integer = Val(clsDefault.GetValue("MaxPagePerPrintJob", EnumReturnValue.StringValue))
            ' Val gives 0 when the setting is missing or not numeric.
            If iMaxPagePerJob = 0 Then iMaxPagePerJob = 10 'For safety, just in case it's not been set up.

            Dim sPages() As String = {}

            Dim iTotalTransCount As Integer = 0

            prgProgress.Value = 0
            prgProgress.Maximum = dicRequestIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicRequestIDs.Count

            Dim iCount As Integer = 0
            For Each lKey As Long In dicRequestIDs.Keys

                iTotalTransCount += 1

                ' The request is reloaded from its ID; the dictionary values are not used.
                typPurchaseRequest = clsPurchaseRequest.GetPurchaseRequestDetails(lKey, typConnection)

                Dim clsPrintPurchaseRequest As New clsPrintPurchaseRequest(typPurchaseRequest, typConnection)
                Dim sPageBuffer() As String = clsPrintPurchaseRequest.PrintDocument(False, typConnection, "")
                dicImages = clsPrintPurchaseRequest.Images

                Dim iCurrentIndex As Integer = sPages.Length
                ' Extends the buffer by the new request's page count before the pages are copied
                ' in behind the existing ones.
                ReDim Preserve sPages(sPages.Length + (sPageBuffer.Length - 1))
                For i As Integer = 0 To sPageBuffer.Length - 1
                    sPages(iCurrentIndex + i) = sPageBuffer(i)
                Next

                ' Once the held pages reach the limit they go out as one job and the buffer is
                ' reset to empty.
                If sPages.Length >= iMaxPagePerJob Then
                    PrintPreview.PrintToPrinter(sPages, Nothing, prnSettings, dicImages)
                    ReDim sPages(-1)
                End If

                'Progress Update
                prgProgress.Increment(1)
                iCount += 1
                lblProgress.Text = iCount & " / " & dicRequestIDs.Count
                ' Keeps the progress controls repainting while this loop holds the UI thread.
                Application.DoEvents()

            Next

            prgProgress.Value = prgProgress.Maximum

            ' Prints whatever remains after the last full job.
            If sPages.Length > 0 Then
                PrintPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, prnSettings, dicImages)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Cache of parsed print formats keyed by format name, each a dictionary of template parameters
    ''' keyed by their Code column. Being shared, it outlives instances.
    ''' </summary>
    Private Shared _dicFormats As New Dictionary(Of String, Dictionary(Of String, cls_Param))
    ''' <summary>
    ''' Newest LastUpdated value per format name. The constructor uses it to ask whether stored
    ''' formats changed since the last load.
    ''' </summary>
    Private Shared _dicFormatLastUpdated As New Dictionary(Of String, Date)
    ''' <summary>
    ''' Template dictionary for the format in use. GetReportXML reads it, and the constructor points
    ''' it at the cached entry each time.
    ''' </summary>
    Private Shared _dicPrintFormats As Dictionary(Of String, cls_Param)
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' Language in force at the last load; a different current language forces a reload of formats
    ''' and translated labels.
    ''' </summary>
    Private Shared _lLastLanguageID As Long

    Private Shared _sTelephoneNo As String
    Private Shared _sFaxNumber As String
    Private Shared _sRePrinted As String
    Private Shared _sContinued As String
    ''' <summary>
    ''' Request type ID for which lines are loaded in sundry form. It is looked up once and kept
    ''' while nonzero.
    ''' </summary>
    Private Shared _lSundryTypeID As Long
    Private Shared _sHeadOffice As String
    Private Shared _sBranch As String
    Private Shared _typDefaultValueVar As clsDefaultValueVar

    ''' <summary>
    ''' Reads every row of the named parameter set into a new dictionary keyed by Code, stores it in
    ''' the shared cache and records the newest LastUpdated value. On a data error or an empty set
    ''' it returns without touching the cache.
    ''' </summary>
    Private Sub LoadFormats(sFormatName As String, typConnection As IConnectionVars)

        Try

            Dim dsPrint As DataSet = typConnection.prmParameters.GetParamDataset(sFormatName, True, False)
            Dim eIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsPrint)
            ' DatasetIsEmpty returns three states: an error is reported; any result other than
            ' x_False (not empty) ends the load quietly.
            If eIsEmpty = TrueFalseErrorType.x_Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            ElseIf eIsEmpty <> TrueFalseErrorType.x_False Then
                Exit Sub
            End If
            _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID

            _dicPrintFormats = New Dictionary(Of String, cls_Param)

            Dim typParam As cls_Param
            For i As Integer = 0 To dsPrint.Tables(0).Rows.Count - 1
                typParam = typConnection.prmParameters.PopulateParam(dsPrint, i)
                ' A repeated Code keeps the row read last.
                _dicPrintFormats(dsPrint.Tables(0).Rows(i)("Code")) = typParam
            Next

            ' update the dictionary for the specific Format Name
            _dicFormats(sFormatName) = _dicPrintFormats

            Dim dvTemp As New DataView(dsPrint.Tables(0))
            ' Sorting newest first makes row 0 hold the latest change; the set is known not to be
            ' empty at this point.
            dvTemp.Sort = "LastUpdated DESC"
            _dteLastUpdated = dvTemp(0)("LastUpdated")

            ' Update Dictionary
            _dicFormatLastUpdated(sFormatName) = _dteLastUpdated

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads everything the page builders need: company details, the country flag, shared defaults,
    ''' the cached formats and the request's lines. Any failure goes to the error handler, leaving
    ''' later fields unset.
    ''' </summary>
    Public Sub New(typPurchaseRequest As cls_PurchaseRequest, typConnection As IConnectionVars)

        Try

            Dim sFormatName As String = ""
            Dim bSundryType As Boolean

            _typPurchaseRequest = typPurchaseRequest
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            sFormatName = "PURCHASE_REQUEST_PRINT_FORMAT"

            'check if we need to print the country.
            If _typCompanyInfo.OperationAddress.CountryID <> _typPurchaseRequest.ReceiverAddress.CountryID Then
                _bIncludeCountry = True
            Else
                _bIncludeCountry = False
            End If

            'Get the posting params
            If _typDefaultValueVar Is Nothing Then
                _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_REQUEST")
            End If

            'Get format.
            If (Not _dicFormats.ContainsKey(sFormatName)) Or (typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID) Then
                LoadFormats(sFormatName, typConnection)

                'Print Specific
                _sTelephoneNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.ParamDesc_Field, "Telephone", SearchParam_SortByTypes.ParamDesc_Field)
                _sFaxNumber = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.ParamDesc_Field, "Fax", SearchParam_SortByTypes.ParamDesc_Field)
                _sRePrinted = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.ParamDesc_Field, "Reprint", SearchParam_SortByTypes.ParamDesc_Field)
                _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.ParamDesc_Field, "(Cont.)", SearchParam_SortByTypes.ParamDesc_Field)
                _sHeadOffice = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.ParamDesc_Field, "Head Office", SearchParam_SortByTypes.ParamDesc_Field)
                _sBranch = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.ParamDesc_Field, "Branch", SearchParam_SortByTypes.ParamDesc_Field)

            ElseIf clsCommonFunctions.IsUpdatedSince(_dicFormatLastUpdated(sFormatName), sFormatName, typConnection) Then
                LoadFormats(sFormatName, typConnection)
            End If
            ' LoadFormats adds no entry when its set is empty or fails, so on a first load this
            ' lookup then throws and the Catch below handles it.
            _dicPrintFormats = _dicFormats(sFormatName)
            ' load info from Dictionary
            If _lSundryTypeID = 0 Then _lSundryTypeID = typConnection.prmParameters.GetParamID("PURCHASE_REQUEST_TYPE", SearchParam_Types.ParamNum_Field, 2, SearchParam_SortByTypes.ParamNum_Field)

            'Bring back all the lines.
            bSundryType = (typPurchaseRequest.RequestTypeID = _lSundryTypeID)
            ' Sundry requests load their lines in a different form, chosen by comparing the
            ' request type with the cached sundry type ID.
            _dtvLines = clsPurchaseRequestLine.GetPurchaseRequestLines(typPurchaseRequest.ID, bSundryType, typConnection, "grdPurchaseRequestProduct")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds all pages and, depending on the arguments, previews them, writes a PDF or does
    ''' neither, then marks the request as printed. It returns the pages built so far even after an
    ''' error, and the batch printer uses that array.
    ''' </summary>
    Private Function PrintDocument(bPreview As Boolean, typConnection As IConnectionVars, Optional sPDFPath As String = "") As String()

        Try

            Dim sHeader As String = ""
            Dim iFooterHeight As Integer
            Dim iTotalSectionHeight As Integer
            Dim iLineSectionHeight As Integer

            'Notes
            _iNoteCharStart = 1

            'Generates our header and footer details
            'At this point we don't know our totals
            ReDim _sPages(-1)
            ' Header and footer are built once; their heights come back through the ByRef
            ' arguments and are subtracted on every page.
            sHeader = GetHeader(iTotalSectionHeight, typConnection)
            ' Called here only for iFooterHeight, since line space must exclude the footer before
            ' the footer text is added at the page end.
            GetFooter(iFooterHeight, typConnection)

            _bMoreToCome = True
            ' Each pass builds one page: header, as many lines as fit, the notes once the lines
            ' are done, then the footer.
            Do While _bMoreToCome

                _bMoreToCome = False
                ' From the second pass on, the finished page is stored and height tracking
                ' restarts for the new page.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iTotalSectionHeight

                iLineSectionHeight = 0
                ' Space for lines is page height minus used height minus footer. Example: page
                ' 210, header 60, footer 30 gives 120.
                _stbCurrentPage.Append(GetLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iLineSectionHeight, typConnection))
                _iCurrPageHeight += iLineSectionHeight

                iLineSectionHeight = 0
                ' Notes start only on the page where the last line fitted. If they overflow, the
                ' next pass finds no lines left and GetNotes continues from _iNoteCharStart.
                If _bMoreToCome = False Then
                    _stbCurrentPage.Append(GetNotes(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iLineSectionHeight, typConnection))
                    _iCurrPageHeight += iLineSectionHeight
                    iLineSectionHeight = 0
                End If

                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))

            Loop

            ' Adds the last page, which no further pass pushed into _sPages.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Page numbers are filled in only now because the total is known only after every page
            ' exists. Example: with 3 pages, the second page gets 2 for %PageNo% and 3 for
            ' %NumPages%.
            For i As Integer = 0 To _sPages.Length - 1
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                _stbCurrentPage.Replace("%PageNo%", CStr(i + 1))
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(i) = _stbCurrentPage.ToString
            Next

            ' Images are gathered from the first page only.
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)
            Dim clsPreview As New Print_Preview.PrintPreview(False)
            ' Super users get the preview in editing mode.
            If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                clsPreview.EditingMode = True
            End If

            If bPreview = True Then
                clsPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            Else
                ' Without preview, a PDF is written only when a path was given; with an empty path
                ' nothing is output and the caller uses the returned pages.
                If sPDFPath <> "" Then
                    ' PrintPreview reports PDF errors through the shared ErrorException field
                    ' rather than an exception. It is read, passed to the error handler and
                    ' cleared so a later call does not report it again.
                    If typConnection.chlHandler.SuppressMessages Then Print_Preview.PrintPreview.SuppressErrors = True
                    clsPreview.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                    If (Not Print_Preview.PrintPreview.ErrorException Is Nothing) Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                        Print_Preview.PrintPreview.ErrorException = Nothing
                    End If
                End If
            End If

            ' Marks the request as printed after output, so the next header shows the translated
            ' reprint text.
            clsPurchaseRequest.UpdatePrintedFlag(_typPurchaseRequest.ID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _sPages

    End Function

    ''' <summary>
    ''' Builds the header from the DOCUMENT_HEADER template by replacing its %...% placeholders with
    ''' company and request values. The template's section height and page height come back through
    ''' ByRef arguments.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String

        Dim sHeader As String = ""

        Try
            Dim stbHeader As New System.Text.StringBuilder
            Dim sSendAddress As String = ""
            Dim sShipAddress As String = ""

            Dim clsUser As New clsUser
            Dim sPerson As String = ""
            Dim decPageHeight As New Decimal

            ' When this module is installed, addresses use the state description; otherwise they
            ' use the state code. Both branches build the same two address blocks.
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.Multicap, typConnection, False) Then
                Dim typAddress As cls_Address

                'Send To
                typAddress = _typCompanyInfo.PostalAddress
                With typAddress
                    ' Company postal address block. The trailing new line is kept even when no
                    ' country follows.
                    sSendAddress = .Address & vbNewLine _
                                & .Suburb & " " _
                                & ._StateDescription & " " _
                                & .Postcode & vbNewLine
                    If _bIncludeCountry = True Then
                        sSendAddress &= ._CountryDescription
                    End If
                End With
                typAddress = Nothing

                'Ship To
                sShipAddress = _typPurchaseRequest.ReceiverName & vbNewLine
                typAddress = _typPurchaseRequest.ReceiverAddress
                With typAddress
                    sShipAddress &= .Address & vbNewLine _
                                & .Suburb & " " _
                                & ._StateDescription & " " _
                                & .Postcode
                    If _bIncludeCountry = True Then
                        sShipAddress &= vbNewLine & ._CountryDescription
                    End If
                End With
                typAddress = Nothing

            Else
                'Send To
                With _typCompanyInfo.PostalAddress
                    sSendAddress = .Address & vbNewLine _
                                & .Suburb & " " _
                                & ._StateCode & " " _
                                & .Postcode & vbNewLine
                    If _bIncludeCountry = True Then
                        sSendAddress &= ._CountryDescription
                    End If
                End With

                'Ship To
                sShipAddress = _typPurchaseRequest.ReceiverName & vbNewLine
                With _typPurchaseRequest.ReceiverAddress
                    sShipAddress &= .Address & vbNewLine _
                                & .Suburb & " " _
                                & ._StateCode & " " _
                                & .Postcode
                    If _bIncludeCountry = True Then
                        sShipAddress &= vbNewLine & ._CountryDescription
                    End If
                End With

            End If

            ' DOCUMENT_HEADER also supplies the page height in NumField2; a missing template
            ' leaves the height at 0, so the default is kept.
            stbHeader.Append(GetReportXML("DOCUMENT_HEADER", iSectionHeight, typConnection, decPageHeight))
            If decPageHeight > 0 Then _decPageHeight = decPageHeight

            'If this have been printed once before then put RePrinted on receipt
            If _typPurchaseRequest.PrintedFlag <> 0 Then
                stbHeader.Replace("%RePrint%", System.Web.HttpUtility.HtmlEncode(_sRePrinted))
            Else
                stbHeader.Replace("%RePrint%", "")
            End If

            'Company Information
            With _typCompanyInfo
                ' Templates are markup, so text values are HTML-encoded to keep characters such as
                ' & and < from breaking the page text.
                stbHeader.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(.Name))
                stbHeader.Replace("%CompanyAddress%", System.Web.HttpUtility.HtmlEncode(sSendAddress))
                stbHeader.Replace("%TelephoneNo%", System.Web.HttpUtility.HtmlEncode(.TelephoneNo))
                stbHeader.Replace("%FaxNumber%", System.Web.HttpUtility.HtmlEncode(.FaxNo))
                stbHeader.Replace("%ABNNumber%", System.Web.HttpUtility.HtmlEncode(.ABN))
                stbHeader.Replace("%WEBAddress%", System.Web.HttpUtility.HtmlEncode(.WebAddress))
                If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.Multicap, typConnection, False) Then
                    ' The branch label compares the company branch with the HO_BRANCH system
                    ' preference: a match prints the translated head office label, anything else
                    ' the branch label.
                    Dim typSysPreference As cls_Param = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", SearchParam_SortByTypes.ParamID_Field, "HO_BRANCH")
                    If .CompBranch = typSysPreference.TextField1 Then
                        stbHeader.Replace("%BranchDesc%", System.Web.HttpUtility.HtmlEncode(_sHeadOffice))
                    Else
                        stbHeader.Replace("%BranchDesc%", System.Web.HttpUtility.HtmlEncode(_sBranch))
                    End If
                    stbHeader.Replace("%CompBranch%", System.Web.HttpUtility.HtmlEncode(.CompBranch))
                End If
            End With

            'Purchase Request Information
            With _typPurchaseRequest
                stbHeader.Replace("%RequestNo%", .RequestNo)
                stbHeader.Replace("%RequestDate%", typConnection.mlpProcessor.FormatDate(.RequestDate, "DATE_Short"))
                stbHeader.Replace("%ABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
                stbHeader.Replace("%ShipToDetails%", System.Web.HttpUtility.HtmlEncode(sShipAddress))
                stbHeader.Replace("%ReceiverContact%", System.Web.HttpUtility.HtmlEncode(.ReceiverContact))
                stbHeader.Replace("%RequiredDate%", typConnection.mlpProcessor.FormatDate(.RequiredDate, "DATE_Short"))
                stbHeader.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(.Reference))
                stbHeader.Replace("%Notes%", System.Web.HttpUtility.HtmlEncode(.RequestNotes))

                'Enter By
                clsUser.GetDetails(.EnteredByID, "", sPerson, "", "", eSearchField.ID, typConnection.chlHandler)
                stbHeader.Replace("%EnteredByName%", System.Web.HttpUtility.HtmlEncode(sPerson))

                'LastUpdate By
                clsUser.GetDetails(.LastUpdatedByID, "", sPerson, "", "", eSearchField.ID, typConnection.chlHandler)
                stbHeader.Replace("%LastUpdatedName%", System.Web.HttpUtility.HtmlEncode(sPerson))

                'Approved By
                clsUser.GetDetails(.ApprovedByID, "", sPerson, "", "", eSearchField.ID, typConnection.chlHandler)
                stbHeader.Replace("%ApprovedByName%", System.Web.HttpUtility.HtmlEncode(sPerson))

            End With

            sHeader = stbHeader.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sHeader

    End Function

    ''' <summary>
    ''' Builds the footer from the DOCUMENT_FOOTER template with the ship-to address, the request
    ''' notes and the three user names. PrintDocument calls it once for its height and again at the
    ''' end of each page.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String

        Dim sFooter As String = ""

        Try

            Dim stbFooter As New System.Text.StringBuilder
            Dim sShipAddress As String = ""

            Dim clsUser As New clsUser
            Dim sPerson As String = ""

            ' Footer height comes back through iSectionHeight, and PrintDocument reserves it on
            ' every page.
            stbFooter.Append(GetReportXML("DOCUMENT_FOOTER", iSectionHeight, typConnection))

            sShipAddress = _typPurchaseRequest.ReceiverName & vbNewLine
            ' Same address rule as the header: state description when the module is installed,
            ' state code otherwise.
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.Multicap, typConnection, False) Then
                With _typPurchaseRequest.ReceiverAddress
                    sShipAddress &= .Address & vbNewLine
                    sShipAddress &= .Suburb & " " _
                                  & ._StateDescription & " " _
                                  & .Postcode
                    If _bIncludeCountry = True Then
                        sShipAddress &= vbNewLine & ._CountryDescription
                    End If
                End With
            Else
                With _typPurchaseRequest.ReceiverAddress
                    sShipAddress &= .Address & vbNewLine
                    sShipAddress &= .Suburb & " " _
                                  & ._StateCode & " " _
                                  & .Postcode
                    If _bIncludeCountry = True Then
                        sShipAddress &= vbNewLine & ._CountryDescription
                    End If
                End With
            End If

            With _typPurchaseRequest
                stbFooter.Replace("%ShipToDetails%", System.Web.HttpUtility.HtmlEncode(sShipAddress))

                stbFooter.Replace("%Notes%", System.Web.HttpUtility.HtmlEncode(_typPurchaseRequest.RequestNotes))

                'Enter By
                clsUser.GetDetails(.EnteredByID, "", sPerson, "", "", eSearchField.ID, typConnection.chlHandler)
                stbFooter.Replace("%EnteredByName%", System.Web.HttpUtility.HtmlEncode(sPerson))

                'LastUpdate By
                clsUser.GetDetails(.LastUpdatedByID, "", sPerson, "", "", eSearchField.ID, typConnection.chlHandler)
                stbFooter.Replace("%LastUpdatedName%", System.Web.HttpUtility.HtmlEncode(sPerson))

                'Approved By
                clsUser.GetDetails(.ApprovedByID, "", sPerson, "", "", eSearchField.ID, typConnection.chlHandler)
                stbFooter.Replace("%ApprovedByName%", System.Web.HttpUtility.HtmlEncode(sPerson))

            End With

            sFooter = stbFooter.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sFooter

    End Function

    ''' <summary>
    ''' Appends one LINE_DETAILS block per request line from _iLineCounter on, each followed by its
    ''' line-note rows and a separator, while space allows. It adds the height used to
    ''' iSectionHeight and sets _bMoreToCome when lines are left over.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String

        Dim sLines As String = ""

        Try

            Dim stbLines As New System.Text.StringBuilder
            Dim sLine As String
            Dim iLineHeight As Decimal
            Dim sLineNotesHdr As String = ""
            Dim iLineCompHeight As Integer
            Dim iLineDefHeight As Integer

            'line notes
            Dim iLineNoteHdrHeight As Integer
            Dim iLineNoteComHeight As Integer
            Dim sCurrentLineNote As String = ""
            Dim sTempLineNote As String = ""
            Dim decNumLines As Decimal


            'Quantity
            Dim dblQty As Double

            'For Header Details
            Dim iTmpY As Integer

            'Make sure all lines fitted on the page
            Dim iPrevious As Integer

            'GenLedger - Tax - Get Line Tax from Tax table
            Dim lTaxID As Long
            Dim decTaxRate As Decimal
            Dim decUnitCost As Decimal
            Dim decUnitTax As Decimal
            Dim decUnitCostInclTax As Decimal

            Dim sFormattedDate As String = ""

            'Word Wrap pre requisite
            Dim sngLineHeight As New SizeF
            Dim fntFont As Font
            ' A DevExpress graphics object in millimetres and a 10-point Arial font let the
            ' description be measured in the same units as the templates.
            Dim brickGraph As BrickGraphics = New PrintingSystem().Graph

            brickGraph.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter
            fntFont = New Font("Arial", 10, FontStyle.Regular)

            Dim dblWrapWidth As Double

            ' Y positions start where the header ended, so %LineY1% values are measured from the
            ' top of the page.
            iTmpY = _iCurrPageHeight
            ' LINE_DETAILS supplies the block height in NumField1 and the description wrap width
            ' in NumField3.
            sLine = GetReportXML("LINE_DETAILS", iLineCompHeight, typConnection, , dblWrapWidth)

            ' An empty LINE_NOTES template switches off the per-line note rows below.
            sLineNotesHdr = GetReportXML("LINE_NOTES", iLineNoteHdrHeight, typConnection)

            'Line Separator (Dotted line in between lines)
            Dim iLineSeparatorHeight As Integer
            Dim sLineSeparator As String = ""
            sLineSeparator = GetReportXML("LINE_SEPARATOR", iLineSeparatorHeight, typConnection)

            ' A missing wrap width falls back to 100.
            If dblWrapWidth = 0 Then dblWrapWidth = 100

            ' Starting from the saved counter continues the lines left from the previous page;
            ' once every line is done the loop body does not run.
            For _iLineCounter = _iLineCounter To _dtvLines.Count - 1

                ' A new line starts only when a full LINE_DETAILS block still fits.
                If iAvailable < iLineCompHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                ' Each template is appended and its placeholders replaced before the next append.
                ' Replace works on the whole builder, but earlier blocks have no placeholders
                ' left.
                stbLines.Append(sLine)

                With _dtvLines(_iLineCounter)
                    ' A line that was cut off by its notes is shown again on the next page, with
                    ' the continued label in place of the quantity.
                    If _bLineContinued Then
                        'Replacing Byqty with (Cont.)
                        stbLines.Replace("%Quantity%", System.Web.HttpUtility.HtmlEncode(_sContinued))
                        _bLineContinued = False
                    Else
                        dblQty = CDbl(.Item("QtyRequested"))
                        stbLines.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(dblQty, "Decimal"))
                    End If

                    stbLines.Replace("%LineY1%", iTmpY)
                    stbLines.Replace("%LineNo%", System.Web.HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                    'Replace ItemCode
                    stbLines.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbLines.Replace("%ProductDescription%", System.Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                    'Short desc
                    stbLines.Replace("%ProductShortDescription%", System.Web.HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString))
                    stbLines.Replace("%UnitOfMeasure%", System.Web.HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
                    stbLines.Replace("%LineNotes%", System.Web.HttpUtility.HtmlEncode(.Item("Notes").ToString))

                    lTaxID = CLng(.Item("TaxID"))
                    ' NumField1 of the TAX parameter holds a percentage. Example: 10 gives
                    ' 0.1, so a unit cost of 25.00 gives tax 2.50 and 27.50 including tax.
                    ' A tax that is not found gives 0.
                    decTaxRate = Val(clsParamVar.GetValue(typConnection, "TAX", ReturnTypes.ID, lTaxID, ReturnTypes.NumField1, False, False).ToString) / 100

                    'GenLedger - Tax - Get Line Tax from Tax table
                    decUnitCost = CDec(.Item("UnitCost"))
                    decUnitTax = decUnitCost * decTaxRate
                    decUnitCostInclTax = decUnitCost + decUnitTax

                    stbLines.Replace("%UnitCost%", typConnection.mlpProcessor.FormatNumber(decUnitCost, clsFormat.FormatNumericValue("PURREQ_UNITCOST", typConnection, "Decimal")))
                    stbLines.Replace("%UnitTax%", typConnection.mlpProcessor.FormatNumber(decUnitTax, clsFormat.FormatNumericValue("PURREQ_UNITTAX", typConnection, "Currency")))
                    stbLines.Replace("%UnitCostInclTax%", typConnection.mlpProcessor.FormatNumber(decUnitCostInclTax, clsFormat.FormatNumericValue("PURREQ_UNITCOSTINCLTAX", typConnection, "Currency")))
                    ' Tax, extended cost and line total come from the line row as stored; only the
                    ' unit tax figures are worked out here.
                    stbLines.Replace("%Tax%", typConnection.mlpProcessor.FormatNumber(.Item("Tax"), clsFormat.FormatNumericValue("PURREQ_TAX", typConnection, "Currency")))
                    stbLines.Replace("%LineExtCost%", typConnection.mlpProcessor.FormatNumber(.Item("LineExtendedCost"), clsFormat.FormatNumericValue("PURREQ_EXTCOST", typConnection, "Currency")))
                    stbLines.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("LineTotal"), clsFormat.FormatNumericValue("PURREQ_LINETOTAL", typConnection, "Currency")))

                    ' A line without its own required date prints blank in that column.
                    If IsDBNull(.Item("RequiredDate")) = True Then
                        stbLines.Replace("%RequiredDate%", "")
                    Else
                        sFormattedDate = typConnection.mlpProcessor.FormatDate(.Item("RequiredDate"), clsFormat.FormatDateValue("PURREQ_REQUIRED", typConnection, "DATE_Short"))
                        stbLines.Replace("%RequiredDate%", sFormattedDate)
                    End If

                    'Make sure that there is enough room for at least one line.
                    Dim currDescRemaining As String
                    currDescRemaining = .Item("ProductDesc").ToString
                    iLineHeight = 0

                    ' Wraps the description into rows. The first pass counts the full block height
                    ' and each later pass adds 3. Example: block 5 with three passes gives 11. The
                    ' loop stops when iLineDefHeight is 0 or no longer less than the remaining
                    ' text length.
                    Do While (iLineDefHeight < currDescRemaining.Length) And (_bMoreToCome = False)

                        If iLineHeight = 0 Then
                            iLineHeight += iLineCompHeight

                        Else
                            iLineHeight += 3 ' This was added to increase the gap between multi-lines only.
                        End If

                        GetWrapText(sngLineHeight, currDescRemaining, dblWrapWidth, iLineHeight, brickGraph, fntFont, iLineDefHeight)
                        If iLineDefHeight = 0 Then Exit Do

                        If iLineDefHeight < currDescRemaining.Length Then

                            ' If another wrapped row would leave less than one block of space, the
                            ' page ends here and the counter stays on this line.
                            If (iAvailable - iLineHeight) < iLineCompHeight Then
                                _bMoreToCome = True
                                Exit For
                            End If
                        End If
                    Loop

                    ' A description that needed no wrapping still takes one full block.
                    If iLineHeight = 0 Then iLineHeight = iLineCompHeight

                End With

                ' Position and available space move down by the height this line used.
                stbLines.Replace("%LineHeight%", iLineHeight)
                'Increment the Y value for the next detail
                iTmpY += iLineHeight
                iAvailable -= iLineHeight
                iSectionHeight += iLineHeight

                If _bMoreToCome = True Then
                    Exit For
                End If

                If sLineNotesHdr <> "" Then

                    'Line Notes
                    sCurrentLineNote = Trim(_dtvLines(_iLineCounter).Item("Notes").ToString())
                    iPrevious = 1
                    ' Set to 85 and used as the number of characters per line-note row.
                    iLineNoteComHeight = 85

                    If Len(sCurrentLineNote) > 0 Then

                        'Figure out how many lines there are
                        decNumLines = Len(sCurrentLineNote) / iLineNoteComHeight
                        If Fix(decNumLines) < decNumLines Then
                            decNumLines = Fix(decNumLines) + 1
                        Else
                            decNumLines = Fix(decNumLines)
                        End If

                        'See if theres enough room, including the space needed for the next item line
                        If iAvailable >= iLineNoteHdrHeight * decNumLines Then
                            Do While Len(sCurrentLineNote) > 0
                                ' Takes the next 85 characters and keeps the rest for the
                                ' following row.
                                sTempLineNote = Mid(sCurrentLineNote, iPrevious, iLineNoteComHeight)
                                'Keeps the rest of the text.
                                sCurrentLineNote = Mid(sCurrentLineNote, iLineNoteComHeight + 1)

                                If sTempLineNote <> "" Then
                                    stbLines.Append(sLineNotesHdr)
                                    stbLines.Replace("%LineY1%", iTmpY)
                                    stbLines.Replace("%LineNotes%", System.Web.HttpUtility.HtmlEncode(sTempLineNote))

                                    iSectionHeight += iLineNoteHdrHeight
                                    iTmpY += iLineNoteHdrHeight
                                    iAvailable -= iLineNoteHdrHeight

                                End If


                            Loop
                        Else
                            ' Notes that do not fit end the page. The counter stays on this line,
                            ' so the next page repeats it marked as continued, followed by its
                            ' notes.
                            _bMoreToCome = True
                            _bLineContinued = True
                            Exit For
                        End If
                    End If
                End If

                If _bMoreToCome = True Then
                    Exit For
                End If

                ' A separator follows each completed line and its notes, using the LINE_SEPARATOR
                ' height.
                stbLines.Append(sLineSeparator)
                stbLines.Replace("%LineY1%", iTmpY)
                iTmpY += iLineSeparatorHeight
                iAvailable -= iLineSeparatorHeight
                iSectionHeight += iLineSeparatorHeight

            Next

            sLines = stbLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sLines

    End Function

    ''' <summary>
    ''' Prints the request notes from _iNoteCharStart onward in rows of up to 85 characters, under a
    ''' NOTES_HEADER title, until the notes end or the space runs out. A blank remainder returns an
    ''' empty string.
    ''' </summary>
    Private Function GetNotes(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String

        Dim sNotes As String = ""

        Try

            Dim stbNotes As New System.Text.StringBuilder
            Dim sNotesHdr As String = ""
            Dim sNotesDtl As String = ""
            Dim sCurrentNote As String = ""

            Dim iNotesHdrCompHeight As Integer
            Dim iNotesCompHeight As Integer
            Dim iNotesDefHeight As Integer
            Dim decNumNoteLines As Decimal
            Dim iIncPosition As Integer

            Dim iMaxLineChars As Integer
            Dim sNoteCharacter As String = ""
            Dim iTmpY As Integer

            'Line Notes
            iMaxLineChars = 85
            iTmpY = _iCurrPageHeight
            ' Mid from the saved start position skips the text already printed on earlier pages.
            sCurrentNote = Trim(Mid(_typPurchaseRequest.RequestNotes, _iNoteCharStart))

            If Len(sCurrentNote) = 0 Then Return ""

            sNotesHdr = GetReportXML("NOTES_HEADER", iNotesHdrCompHeight, typConnection)
            decNumNoteLines = GetNumberLines(sCurrentNote, vbNewLine, iMaxLineChars, typConnection)

            If Not _bLineContinued Then
                'See if theres enough room for a notes area, only have room for 3 lines then don't bother.
                If Len(sCurrentNote) > 0 Then
                    ' A fresh notes title is printed only if more than three header heights of
                    ' space remain. Example: 40 available with a header of 10 gives 4, so the
                    ' title is shown.
                    If iAvailable / iNotesHdrCompHeight > 3 Then
                        stbNotes.Append(sNotesHdr)
                        stbNotes.Replace("%LineY1%", iTmpY)
                        stbNotes.Replace("%NotesTitle%", System.Web.HttpUtility.HtmlEncode("Notes:"))
                        iTmpY += iNotesHdrCompHeight
                        iSectionHeight += iNotesHdrCompHeight
                        iAvailable -= iNotesHdrCompHeight
                    End If
                End If
            Else
                stbNotes.Append(sNotesHdr)
                stbNotes.Replace("%LineY1%", iTmpY)
                stbNotes.Replace("%NotesTitle%", System.Web.HttpUtility.HtmlEncode("Notes (cont...):"))
                iTmpY += iNotesHdrCompHeight
                iSectionHeight += iNotesHdrCompHeight
                iAvailable -= iNotesHdrCompHeight
            End If
            ' Cleared once the title is placed; it is set again below only if the notes overflow
            ' this page too.
            _bLineContinued = False

            sNotesDtl = GetReportXML("NOTES", iNotesCompHeight, typConnection)

            Do While (Len(sCurrentNote) > 0)

                ' When one more note row will not fit, both flags are set so PrintDocument starts
                ' another page and the title there reads continued.
                If iAvailable < iNotesCompHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit Do
                End If

                ' GetEndLine gives the length of the next row and sets iIncPosition to 1 for a row
                ' that ends at a line break, or 0 for one cut at a word.
                iNotesDefHeight = GetEndLine(sCurrentNote, vbNewLine, iMaxLineChars, iIncPosition, typConnection)
                sNoteCharacter = Left(sCurrentNote, iNotesDefHeight)

                'Fix - iIncPosition is the referance position which is used
                _iNoteCharStart += iNotesDefHeight + iIncPosition

                ' The remainder is taken again from the full notes text so the start position and
                ' the remaining text stay matched.
                sCurrentNote = Trim(Mid(_typPurchaseRequest.RequestNotes, _iNoteCharStart))

                If sNoteCharacter <> "" Then
                    stbNotes.Append(sNotesDtl)
                    stbNotes.Replace("%LineY1%", iTmpY)
                    stbNotes.Replace("%Notes%", System.Web.HttpUtility.HtmlEncode(sNoteCharacter))

                    iTmpY += iNotesCompHeight
                    iSectionHeight += iNotesCompHeight
                    iAvailable -= iNotesCompHeight
                End If

            Loop

            sNotes = stbNotes.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sNotes

    End Function

    ''' <summary>
    ''' Returns the markup of the named format entry, TextField4, and passes its section height,
    ''' page height and wrap width back from NumField1 to NumField3. For an unknown name it returns
    ''' an empty string and leaves the ByRef values unchanged.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer, typConnection As IConnectionVars, Optional ByRef iPageHeight As Integer = 0, Optional ByRef iWordWrapWidth As Integer = 0) As String

        Dim sReportXML As String = ""

        Try
            If _dicPrintFormats.ContainsKey(sReportName) Then
                Dim typFormat As cls_Param = _dicPrintFormats(sReportName)
                sReportXML = typFormat.TextField4
                iSectionHeight = CInt(typFormat.NumField1)
                iPageHeight = CInt(typFormat.NumField2)
                iWordWrapWidth = CInt(typFormat.NumField3)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReportXML

    End Function

    ''' <summary>
    ''' Counts the rows a text would need when broken at each separator or every iMaxLength
    ''' characters. Example: 200 characters with no separator and a limit of 85 give 85, 85 and then
    ''' 30, so 3.
    ''' </summary>
    Private Function GetNumberLines(sStr As String, sStrChar As String, iMaxLength As Integer, typConnection As IConnectionVars) As Integer

        Dim iNumLines As Integer = 0

        Try

            Dim iChPos As Integer = 0

            Do While Len(sStr) > 0
                iChPos = InStr(sStr, sStrChar)

                'CR or LF not found
                If iChPos = 0 Then iChPos = iMaxLength
                'Chop off part greater than iMaxLength
                If iChPos > iMaxLength Then iChPos = iMaxLength
                If iChPos > Len(sStr) Then iChPos = Len(sStr) + 1

                iNumLines += 1

                ' A remainder shorter than the limit is the last row, so the loop ends without
                ' cutting it.
                If Len(sStr) < iMaxLength Then Exit Do

                'Chop off text processed string
                sStr = Mid(sStr, iChPos + 1)
            Loop

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return iNumLines
        End Try

        Return iNumLines

    End Function

    ''' <summary>
    ''' Returns how many characters of sStr go on the next row. A row ends at the first separator if
    ''' that lies within iMaxLength; otherwise it ends at the last space within the first iMaxLength
    ''' characters, or exactly at iMaxLength when there is no space. iIncPos tells the caller how
    ''' many extra characters to skip.
    ''' </summary>
    Private Function GetEndLine(sStr As String, sStrChar As String, iMaxLength As Integer, ByRef iIncPos As Integer, typConnection As IConnectionVars) As Integer

        Dim iPos As Integer

        Try

            iPos = InStr(sStr, sStrChar)
            'If no char found then force the length of this line at the entire rest of the line.
            If iPos > Len(sStr) Or iPos = 0 Then
                iPos = Len(sStr)
            End If

            'Make sure the line isn't greater than the maximum allowed
            If iPos > iMaxLength Then
                iPos = iMaxLength
                iIncPos = 0
                'Find the end of the last WORD.
                iPos = InStrRev(Left(sStr, iMaxLength), " ")
                'No space found, so break the word at the maximum length.
                If iPos = 0 Then iPos = iMaxLength
            Else
                iIncPos = 1
            End If

            If iPos < 0 Then iPos = 0

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return iPos
        End Try

        Return iPos

    End Function

    ''' <summary>
    ''' Builds the pages and writes them to the PDF file named by the folder and file name joined as
    ''' given, so the folder must end with a path separator. It returns True when at least one page
    ''' was built.
    ''' </summary>
    Public Function PrintPurchaseRequestToPDF(lPurchaseRequestID As Long, sPdfOutputFolder As String, sFilename As String, typConnection As IConnectionVars, Optional typPurchaseRequest As cls_PurchaseRequest = Nothing) As Boolean

        Dim bOK As Boolean = False

        Try

            If typPurchaseRequest Is Nothing Then
                typPurchaseRequest = clsPurchaseRequest.GetPurchaseRequest(lPurchaseRequestID, typConnection)
            End If

            ' A new instance is used here, so this instance's own fields are not involved.
            Dim typPRPrint As New clsPrintPurchaseRequest(typPurchaseRequest, typConnection)
            Dim sPages() As String = typPRPrint.PrintDocument(False, typConnection, sPdfOutputFolder & sFilename)

            If sPages.Length > 0 Then
                bOK = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _stbCurrentPage = Nothing
                _sPages = Nothing
                _hstImages = Nothing
                _dicPrintFormats = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
        ' The lines view is disposed after the main dispose, and the null-conditional skips it
        ' when the constructor failed before loading the lines.
        _dtvLines?.Dispose()
    End Sub
#End Region

End Class
