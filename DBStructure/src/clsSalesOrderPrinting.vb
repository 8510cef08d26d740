' Builds a sales order as a series of markup pages from stored section templates, then sends them
' to a PDF file, an on-screen preview or a printer. Each public entry point creates an instance.
' Its constructor loads the order, its parties and addresses, and refreshes a shared cache of
' templates, messages and translations. PrintDocument then fills pages in a loop: a header; as
' many lines as fit (each with customer product text, notes and batch rows); the extra charges
' once every line is placed; and a footer. Instance counters and flags carry the position of a
' split line from one page to the next, so the section builders must run in that order. Page
' numbers are filled in only after every page exists.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports Print_Preview.PrintPreview
Imports LANTAVIA.Entities
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Native.WebClientUIControl
Imports System.Web
Imports LANTAVIA.Interfaces

''' <summary>
''' The Shared fields are a cache that every instance reads. The instance fields hold the paging
''' position for one order, so the entry points create a new instance for each run.
''' </summary>
Public Class clsSalesOrderPrinting : Implements IDisposable


#Region "Constants"

    ''' <summary>
    ''' Height budget for one page. PrintDocument subtracts the header, footer and body heights read
    ''' from the templates from it to decide how much still fits.
    ''' </summary>
    Private Const dPageHeight As Double = 297
#End Region

#Region " Private Variables"

    ''' <summary>
    ''' Shared section templates keyed by their Code value, such as "DocumentHeader" or
    ''' "LineDetail". In each parameter, TextField4 holds the markup, NumField1 the section height
    ''' and NumField2 a wrap width. The map is refreshed only when it is Nothing, when the language
    ''' check differs, or when IsUpdatedSince reports a newer change.
    ''' </summary>
    Private Shared _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Newest LastUpdated among the loaded templates. The constructor hands it to IsUpdatedSince to
    ''' decide whether the templates must be reloaded.
    ''' </summary>
    Private Shared _dteLastUpdated As Date

    ''' <summary>
    ''' GetFooter uses TextField4 of the first row of each of these datasets for %InvMessage% and
    ''' %GenericLineMessage%.
    ''' </summary>
    Private Shared _dtsMessages As DataSet
    Private Shared _dtsGenericMessages As DataSet
    ''' <summary>
    ''' The constructor compares this with sysInfo.CurrentLanguageID. A difference triggers a full
    ''' reload of templates, messages and translations.
    ''' </summary>
    Private Shared _lCurrentLanguageID As Object

    Private Shared _sPrintingFormatName As String = ""
    Private Shared _sReprint As String
    Private Shared _sDocumentTitle As String
    ''' <summary>
    ''' Zero means it has not been looked up yet, so the constructor fetches it and later instances
    ''' reuse the value.
    ''' </summary>
    Private Shared _lCreditNoteTypeID As Long
    ''' <summary>
    ''' Customer-specific product code and description, keyed by product ID.
    ''' LoadCustomerProductDescription replaces the whole table each time it runs.
    ''' </summary>
    Private Shared _hstCustProdDesc As New Hashtable
    ''' <summary>
    ''' Tax parameters keyed by TaxID. The table is shared by all instances and replaced with an
    ''' empty one on every full reload in the constructor.
    ''' </summary>
    Private Shared _hstTax As Hashtable
    ''' <summary>
    ''' Markup of the page being assembled. PrintDocument moves it into _sPages and starts a fresh
    ''' builder when the page is closed.
    ''' </summary>
    Private _stbCurrentPage As New System.Text.StringBuilder
    Private _sPages() As String
    ''' <summary>
    ''' Only tested against zero, so the first pass of the page loop does not push an empty page.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index of the next order line to place. GetLines uses this field as its For variable, so
    ''' after a page break it still points at the line that did not fit, and after the last line it
    ''' equals the line count.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Resume position within the current line's batch rows. It returns to 0 only when all of that
    ''' line's batch rows are placed.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Resume position within the extra charges. It returns to 0 only when every charge is placed.
    ''' </summary>
    Private _iExtraChargesLineCounter As Integer
    ''' <summary>
    ''' Set by any section builder that ran out of room. PrintDocument clears it at the start of
    ''' each page and loops while it is True, and GetFooter reads it to choose continuation text or
    ''' totals.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' True when the current line's detail row is already on an earlier page, so the next page
    ''' prints only its leftover description, notes or batch rows.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Stops the customer product description of a split line from being printed a second time on
    ''' the next page.
    ''' </summary>
    Private _bCustProdDescDone As Boolean
    ''' <summary>
    ''' Height used so far on the current page. GetLines and GetExtraCharges also take it as the Y
    ''' position of their first row.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _typCustAddress As New cls_Address
    Private _typDestAddress As New cls_Address
    Private _hstImages As Hashtable = New Hashtable()
    Private _typCompanyInfo As cls_CompanyInfo
    Private _sTerms As String
    Private _typDebtor As New cls_Debtor
    ''' <summary>
    ''' Unprinted tail of a line's notes, or the whole comment, carried over to the next page.
    ''' </summary>
    Private _sRemainingNotes As String
    ''' <summary>
    ''' Delivery date, or the despatch date when no delivery date is set.
    ''' </summary>
    Private _dteDateWanted As Date
    Private _typSalesOrder As cls_SalesOrder
    Private _typEmployee As cls_Employee
    ''' <summary>
    ''' Translated continuation text that GetFooter puts in every total placeholder on all pages
    ''' except the last.
    ''' </summary>
    Private _sContinue As String = ""

    ''' <summary>
    ''' Makes Dispose clear the fields only once.
    ''' </summary>
    Private disposedValue As Boolean = False

#End Region

#Region " Public Properties"

    ''' <summary>
    ''' Images that PrintDocument finds in the page markup. The batch routine passes them to the
    ''' printer along with the combined pages.
    ''' </summary>
    Public ReadOnly Property Images As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

#End Region

#Region " Public Functions"

    ''' <summary>
    ''' Builds and outputs a single order. With printer settings it prints directly; without them it
    ''' opens the preview. Errors go to the connection's handler, so no exception reaches the
    ''' caller.
    ''' </summary>
    Public Shared Sub PrintOrder(lSalesOrderID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                           Optional typSalesOrder As cls_SalesOrder = Nothing,
                                           Optional pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing)

        Try
            Dim typSalesOrderPrinting As New clsSalesOrderPrinting(lSalesOrderID, typConnection, typSalesOrder)
            ' Passing True for preview means the preview is shown whenever no printer settings
            ' were supplied.
            typSalesOrderPrinting.PrintDocument(True, typConnection, pstPrinterSettings)
            typSalesOrderPrinting.Dispose()


        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Renders each order in turn without output and concatenates their pages into one array. The
    ''' combined set is sent to the printer as a single job, while the progress bar and label count
    ''' finished orders.
    ''' </summary>
    Public Shared Sub PrintBatchOrders(lSalesOrderIDs() As Long,
                                       prgProgress As Windows.Forms.ProgressBar,
                                       lblProgress As Windows.Forms.Label,
                                       typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            Dim typSalesOrderPrinting As clsSalesOrderPrinting = Nothing
            Dim hstImages As New Hashtable
            Dim sPages() As String = {}
            Dim iPageListCount As Integer
            Dim iCounter As Integer
            Dim sLoopPages() As String
            Dim iLoopCounter As Integer

            ' The progress bar and label start at 0 of the number of IDs, for example "0 / 12".
            prgProgress.Value = 0
            prgProgress.Maximum = lSalesOrderIDs.Length
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = ("0 / " & lSalesOrderIDs.Length)

            For iCounter = 0 To lSalesOrderIDs.Length - 1
                typSalesOrderPrinting = New clsSalesOrderPrinting(lSalesOrderIDs(iCounter), typConnection)
                ' Passing False with no printer settings and no PDF path makes PrintDocument only
                ' build and return the pages.
                sLoopPages = typSalesOrderPrinting.PrintDocument(False, typConnection)

                hstImages = typSalesOrderPrinting.Images

                iPageListCount = sPages.Length
                ' Grows the combined array by this order's page count. With 2 pages held and 3
                ' new, the upper bound becomes 4 (five slots) and the copy below fills slots 2 to
                ' 4. An order with no pages leaves the size unchanged.
                ReDim Preserve sPages(sPages.Length + sLoopPages.Length - 1)

                For iLoopCounter = 0 To sLoopPages.Length - 1
                    sPages(iPageListCount + iLoopCounter) = sLoopPages(iLoopCounter)
                Next

                prgProgress.Increment(1)
                lblProgress.Text = (iCounter + 1) & " / " & lSalesOrderIDs.Length
                ' Lets the form repaint the progress bar and label while the loop is still
                ' running.
                System.Windows.Forms.Application.DoEvents()
            Next

            prgProgress.Value = prgProgress.Maximum()

            ' Nothing is printed when no order produced any page.
            If sPages.Length > 0 Then
                Dim pvPrintPreview As New Print_Preview.PrintPreview(False)
                pvPrintPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, hstImages, True)
            End If

            ' Only the instance from the final iteration is still referenced here.
            If typSalesOrderPrinting IsNot Nothing Then
                typSalesOrderPrinting.Dispose()
            End If
            typSalesOrderPrinting = Nothing

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when PrintDocument produced at least one page, and stays False otherwise or
    ''' after a handled error. The folder and filename are joined as plain text, so the folder must
    ''' end with a path separator, e.g. "C:\Out\" &amp; "SO1045.pdf".
    ''' </summary>
    Public Shared Function PrintOrderToPDF(lSalesOrderID As Long,
                                           sPdfOutputFolder As String,
                                           sFilename As String,
                                           typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                           Optional typSalesOrder As cls_SalesOrder = Nothing) As Boolean

        Try
            Dim typSalesOrderPrinting As New clsSalesOrderPrinting(lSalesOrderID, typConnection, typSalesOrder)
            ' A non-empty sPDFPath makes PrintDocument send the pages to PrintToPDF instead of the
            ' preview or a printer.
            If typSalesOrderPrinting.PrintDocument(True, typConnection, pstPrinterSettings:=Nothing, sPDFPath:=sPdfOutputFolder & sFilename).Length > 0 Then
                PrintOrderToPDF = True
            End If
            typSalesOrderPrinting.Dispose()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the shared template map from the SALES_ORDER_PRINTING_FORMAT parameters. On an
    ''' empty result the previous map, which may be Nothing, is kept, and on a data error the
    ''' handler is called.
    ''' </summary>
    Private Sub LoadFormats(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim dtsFormats As DataSet
            Dim iMessageCounter As Integer
            Dim typPrintFormat As cls_Param

            _sPrintingFormatName = "SALES_ORDER_PRINTING_FORMAT"

            Call clsCommonFunctions.DebugWriteline("PrintFormat:" & _sPrintingFormatName)

            'Get the list of formats
            dtsFormats = typConnection.prmParameters.GetParamDataset(_sPrintingFormatName, True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormats)
                Case TrueFalseErrorType.False

                    _hstPrintFormats = New Hashtable
                    For iMessageCounter = 0 To dtsFormats.Tables(0).Rows.Count - 1
                        typPrintFormat = typConnection.prmParameters.PopulateParam(dtsFormats, iMessageCounter)
                        ' Keys are the Code column so GetReportXML can find a section by name. A
                        ' repeated Code replaces the earlier entry.
                        _hstPrintFormats(dtsFormats.Tables(0).Rows(iMessageCounter)("Code")) = typPrintFormat
                    Next

                    ' Sorting by LastUpdated descending puts the most recent change in row 0,
                    ' which becomes the timestamp for later IsUpdatedSince checks.
                    Dim DS As DataView = New DataView(dtsFormats.Tables(0))
                    DS.Sort = "LastUpdated DESC"
                    _dteLastUpdated = DS(0)("LastUpdated")

                Case TrueFalseErrorType.True
                    'Do nothing
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Gathers everything the page builders read, so it must finish before PrintDocument runs. A
    ''' supplied order is used through its Clone. Otherwise the order, its lines and its extra
    ''' charges are loaded by ID. Any failure is passed to the handler and leaves the remaining
    ''' fields unset.
    ''' </summary>
    Public Sub New(lSalesOrderID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional typSalesOrder As cls_SalesOrder = Nothing)

        Try
            If typSalesOrder Is Nothing Then
                _typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, False)
                _typSalesOrder.SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(lSalesOrderID, typConnection, False)
                clsSalesOrderExtraCharge.GetSalesOrderExtraCharges(_typSalesOrder, typConnection)
            Else
                _typSalesOrder = typSalesOrder.Clone
            End If

            _typEmployee = clsEmployee.GetEmployee(_typSalesOrder.EmployeeID, typConnection)
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            Call clsAddress.GetAddress(typConnection, _typSalesOrder.Customer.PostalAddressID, _typCustAddress)
            Call clsAddress.GetAddress(typConnection, _typSalesOrder.DestinationAddressID, _typDestAddress)

            _typDebtor = clsDebtor.GetDebtor(_typSalesOrder.CustomerID, typConnection, True, False)
            ' Looks up the terms text by the debtor's terms ID; GetFooter places it in %Terms%.
            _sTerms = typConnection.prmParameters.GetParamID("TRADING_TERMS", SearchParam_Types.Code, _typDebtor.TermsID, SearchParam_SortByTypes.SortCode)

            'Use the delivery date first, if it is blank use the despatch date
            _dteDateWanted = _typSalesOrder.DeliveryDate
            ' Year 1 is the default Date value, which here means no delivery date was entered.
            If _dteDateWanted.Year = 1 Then
                _dteDateWanted = _typSalesOrder.DespatchDate
            End If

            ' Full refresh when the shared cache was never loaded or the language differs from the
            ' cached one. Because Or evaluates both sides, the language comparison runs even when
            ' the map is Nothing. The refresh reloads templates, both message sets and the
            ' "Reprint" and "(Cont.)" translations, and empties the tax cache.
            If _hstPrintFormats Is Nothing Or _lCurrentLanguageID <> sysInfo.CurrentLanguageID Then
                LoadFormats(typConnection)
                _dtsMessages = typConnection.prmParameters.GetParamDataset("INVOICE_MESSAGE", True, True)
                If typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = TrueFalseErrorType.Error Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                _dtsGenericMessages = typConnection.prmParameters.GetParamDataset("GENERIC_LINE_MESSAGE", True, True)
                If typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = TrueFalseErrorType.Error Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                _sReprint = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Name, "Reprint", SearchParam_SortByTypes.SortName)
                _sContinue = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Name, "(Cont.)", SearchParam_SortByTypes.SortName)
                _hstTax = New Hashtable
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, _sPrintingFormatName, typConnection) Then
                LoadFormats(typConnection)
            End If

            If _lCreditNoteTypeID = 0 Then
                ' Val turns the looked-up text into a number. An empty or non-numeric result gives
                ' 0, so the next instance tries the lookup again.
                _lCreditNoteTypeID = Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.NumField1, 2, SearchParam_SortByTypes.ID))
            End If


        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Paginates the order, numbers the pages, collects images and then sends the pages to one
    ''' output. It returns the page array, which may be partial after an error the handler has
    ''' reported.
    ''' </summary>
    Private Function PrintDocument(bPreview As Boolean,
                                   typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                   Optional pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing,
                                   Optional sPDFPath As String = "") As String()
        Try
            Dim iLineHeight As Integer
            Dim iCounter As Integer
            Dim iHeaderHeight As Integer
            Dim iFooterHeight As Integer
            Dim sHeader As String = ""

            ' Only the page array is reset here. The page, line and charge counters are not, which
            ' is why each entry point uses a new instance per run.
            _sPages = {}

            'Set variables
            sHeader = GetHeader(iHeaderHeight, typConnection)
            ' Called only to learn the footer height before the loop. The returned markup is
            ' discarded.
            Call GetFooter(iFooterHeight, typConnection)

            _bMoreToCome = True
            ' Each pass produces one page. The builders set _bMoreToCome when something did not
            ' fit, and that forces another pass.
            While _bMoreToCome
                _bMoreToCome = False
                ' From the second pass on, the finished page is pushed onto the array and the
                ' builder and height start over.
                If _iPageNumber > 0 Then
                    ' Upper bound equal to the old length adds exactly one slot at the end.
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _iCurrPageHeight = 0

                End If
                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight
                iLineHeight = 0
                ' Space for lines is the page budget minus what is used and the footer. With a 60
                ' header and a 40 footer that gives 297 − 60 − 40 = 197.
                _stbCurrentPage.Append(GetLines(dPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, typConnection))
                _iCurrPageHeight += iLineHeight
                iLineHeight = 0
                ' Extra charges start only once every line has fitted. If the charges overflow,
                ' the next pass's GetLines has no lines left, because its counter equals the line
                ' count, so that page holds the header, the remaining charges and the footer.
                If Not _bMoreToCome Then
                    _stbCurrentPage.Append(GetExtraCharges(dPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, typConnection))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If
                ' The footer is built after the body so that _bMoreToCome decides between
                ' continuation text and real totals.
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))
            End While
            ' The loop leaves the final page in the builder, so it is pushed here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Page numbers can only be filled once the total is known. With three pages, the
            ' second gets %PageNo% 2 and %NumPages% 3.
            For iCounter = 0 To _sPages.Length - 1
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(iCounter))
                _stbCurrentPage.Replace("%PageNo%", iCounter + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iCounter) = _stbCurrentPage.ToString
            Next

            ' Images are collected from every page's markup.
            Call clsPrinting.GetPrintingImages(String.Join("", _sPages), _hstImages, typConnection)

            Dim pvPrintPreview As New Print_Preview.PrintPreview(False)
            ' When the handler suppresses messages, the preview component is told to suppress its
            ' own errors too.
            If typConnection.chlHandler.SuppressMessages Then
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            ' Output priority: a PDF path wins; next, the preview when it was requested and no
            ' printer settings were given, with superusers allowed to edit; next, direct printing
            ' whenever settings exist. With bPreview False, no settings and no path, nothing is
            ' output, which the batch routine relies on.
            If sPDFPath <> "" Then
                pvPrintPreview.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf bPreview And pstPrinterSettings Is Nothing Then
                If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    pvPrintPreview.EditingMode = True
                End If

                pvPrintPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf pstPrinterSettings IsNot Nothing Then
                pvPrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
            End If

            ' The preview component reports failures through a shared ErrorException. It is sent
            ' to the handler and then cleared so a later print does not report it again.
            If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                Print_Preview.PrintPreview.ErrorException = Nothing
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _sPages

    End Function

    ''' <summary>
    ''' Fills the DocumentHeader template and returns its NumField1 through iSectionHeight. Every
    ''' value is HTML-encoded because the templates are markup. Addresses are formatted as the
    ''' street line, a newline, then "Suburb State Postcode".
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer,
                               typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sResult As String = ""

        Try

            Dim stbHeaderTemplate As New System.Text.StringBuilder
            Dim sCustomerAddress As String = ""
            Dim sDestAddress As String = ""
            Dim sOperationAddress As String = ""
            Dim sPostalAddress As String = ""
            Dim iWrapWidth As Integer

            stbHeaderTemplate.Append(GetReportXML("DocumentHeader", iSectionHeight, iWrapWidth, typConnection))
            stbHeaderTemplate.Replace("%DocumentTitle%",
                                      HttpUtility.HtmlEncode(_sDocumentTitle))

            'Reprints
            If _typSalesOrder.OrderPrinted = 1 Then
                stbHeaderTemplate.Replace("%Reprint%", _sReprint)
            Else
                stbHeaderTemplate.Replace("%Reprint%", "")
            End If

            'Company Details
            With _typCompanyInfo
                With .PostalAddress
                    sPostalAddress = .Address & vbNewLine & .Suburb & " " & .[_StateCode] & " " & .Postcode
                End With
                With .OperationAddress
                    sOperationAddress = .Address & vbNewLine & .Suburb & " " & .[_StateCode] & " " & .Postcode
                End With
            End With

            'Customer Details
            With _typCustAddress
                sCustomerAddress = .Address & vbNewLine & .Suburb & " " & .[_StateCode] & " " & .Postcode
            End With

            'Delivery Details
            With _typDestAddress
                sDestAddress = .Address & vbNewLine & .Suburb & " " & .[_StateCode] & " " & .Postcode
            End With

            stbHeaderTemplate.Replace("%CompanyABN%",
                                      HttpUtility.HtmlEncode(_typCompanyInfo.ABN))

            stbHeaderTemplate.Replace("%CompanyName%",
                                      HttpUtility.HtmlEncode(_typCompanyInfo.Name))

            ' %CompanyDetails% and %PostalAddress% both receive the company's postal address.
            stbHeaderTemplate.Replace("%CompanyDetails%",
                                      HttpUtility.HtmlEncode(sPostalAddress))

            stbHeaderTemplate.Replace("%OperationalAddress%",
                                      HttpUtility.HtmlEncode(sOperationAddress))

            stbHeaderTemplate.Replace("%PostalAddress%",
                                      HttpUtility.HtmlEncode(sPostalAddress))

            stbHeaderTemplate.Replace("%CompanyPhone%",
                                      HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))

            stbHeaderTemplate.Replace("%CompanyFax%",
                                      HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))

            stbHeaderTemplate.Replace("%WebAddress%",
                                      HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))

            stbHeaderTemplate.Replace("%EmailAddress%",
                                      HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))

            ' For prospect orders, the prospect's postal address is read into _typCustAddress,
            ' overwriting the customer address the constructor loaded, and the prospect's number,
            ' name and contact are used. %AccountCode% further down still shows the customer's
            ' debtor number either way.
            If _typSalesOrder.ProspectID > 0 Then
                clsAddress.GetAddress(typConnection, _typSalesOrder.Prospect.PostalAddressID, _typCustAddress)
                With _typCustAddress
                    sCustomerAddress = .Address & vbNewLine & .Suburb & " " & .[_StateCode] & " " & .Postcode
                End With

                stbHeaderTemplate.Replace("%CustNo%",
                                          HttpUtility.HtmlEncode(_typSalesOrder.Prospect.ProspectNo))

                stbHeaderTemplate.Replace("%CustName%",
                                          HttpUtility.HtmlEncode(_typSalesOrder.Prospect.ProspectName))

                stbHeaderTemplate.Replace("%CustDetails%",
                                          HttpUtility.HtmlEncode(sCustomerAddress))

                stbHeaderTemplate.Replace("%CustNameAddress%",
                                          HttpUtility.HtmlEncode(_typSalesOrder.Prospect.ProspectName & vbNewLine & sCustomerAddress))

                stbHeaderTemplate.Replace("%Contact%",
                                          HttpUtility.HtmlEncode(_typSalesOrder.Prospect.PostalContactPerson))

            Else
                stbHeaderTemplate.Replace("%CustNo%",
                                          HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorNo))

                stbHeaderTemplate.Replace("%CustName%",
                                          HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorName))

                stbHeaderTemplate.Replace("%CustDetails%",
                                          HttpUtility.HtmlEncode(sCustomerAddress))

                stbHeaderTemplate.Replace("%CustNameAddress%",
                                          HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorName & vbNewLine & sCustomerAddress))

                stbHeaderTemplate.Replace("%Contact%",
                                          HttpUtility.HtmlEncode(_typDebtor.PostalContactPerson))
            End If

            ' The order number is joined to the back-order number, so 1045 and 2 give "1045-2".
            ' The footer uses the same form.
            stbHeaderTemplate.Replace("%OrderNo%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.OrderNo & "-" & _typSalesOrder.BackOrderNo))

            stbHeaderTemplate.Replace("%DelName%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.DestinationName))

            stbHeaderTemplate.Replace("%DelDetails%",
                                      HttpUtility.HtmlEncode(sDestAddress))

            stbHeaderTemplate.Replace("%DelNameAddress%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.DestinationName & vbNewLine & sDestAddress))


            ' %PrintDate% shows the order date, not the date of printing.
            stbHeaderTemplate.Replace("%PrintDate%",
                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.OrderDate, "DATE_Short")))

            stbHeaderTemplate.Replace("%Reference%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.CustomerReference))

            stbHeaderTemplate.Replace("%CustRef%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.CustomerReference))

            stbHeaderTemplate.Replace("%ConsignRef%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.ConsignmentReference))

            stbHeaderTemplate.Replace("%OrderDate%",
                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.OrderDate, "DATE_Short")))

            stbHeaderTemplate.Replace("%DelDate%",
                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.DeliveryDate, "DATE_Short")))

            stbHeaderTemplate.Replace("%DateWanted%",
                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_dteDateWanted, "DATE_Short")))


            stbHeaderTemplate.Replace("%DeliveryContact%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.DestinationContactName))

            stbHeaderTemplate.Replace("%DeliveryPhone%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.DestinationTelephoneNo))

            stbHeaderTemplate.Replace("%AccountCode%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorNo))


            ' %PrintTime% is the order's LastUpdated in 12-hour form, so 14:30 becomes "02:30 PM".
            stbHeaderTemplate.Replace("%PrintTime%",
                                      HttpUtility.HtmlEncode(Format(_typSalesOrder.LastUpdated, "hh:mm tt")))

            sResult = stbHeaderTemplate.ToString

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Fills the DocumentFooter template and returns its height through iSectionHeight.
    ''' PrintDocument calls it once for the height alone and then once per page.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sResult As String = ""

        Try
            Dim stbFooterTemplate As New System.Text.StringBuilder
            Dim sSalesman As String = ""
            Dim typUser As cls_User
            Dim iWrapWidth As Integer

            ' Both branches read the same template, so the footer height is the same on every
            ' page.
            If _bMoreToCome Then
                stbFooterTemplate.Append(GetReportXML("DocumentFooter", iSectionHeight, iWrapWidth, typConnection))

            Else
                stbFooterTemplate.Append(GetReportXML("DocumentFooter", iSectionHeight, iWrapWidth, typConnection))
            End If

            'Invoice Messages
            If typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = TrueFalseErrorType.False Then
                stbFooterTemplate.Replace("%InvMessage%",
                                          HttpUtility.HtmlEncode(_dtsMessages.Tables(0).Rows(0).Item("TextField4").ToString))
            Else
                stbFooterTemplate.Replace("%InvMessage%", "")
            End If

            stbFooterTemplate.Replace("%Terms%",
                                      HttpUtility.HtmlEncode(_sTerms))

            ' Pages that continue show the continuation text in all five total placeholders. Only
            ' the last page shows amounts.
            If _bMoreToCome Then
                stbFooterTemplate.Replace("%SubTotal%",
                                      HttpUtility.HtmlEncode(_sContinue))

                stbFooterTemplate.Replace("%SubTotalIncExtras%",
                                      HttpUtility.HtmlEncode(_sContinue))

                stbFooterTemplate.Replace("%TotalExtras%",
                                      HttpUtility.HtmlEncode(_sContinue))

                stbFooterTemplate.Replace("%TotalTax%",
                                     HttpUtility.HtmlEncode(_sContinue))

                stbFooterTemplate.Replace("%TotalAmount%",
                                     HttpUtility.HtmlEncode(_sContinue))
            Else
                stbFooterTemplate.Replace("%SubTotal%",
                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.SubTotal, "Currency")))

                ' Subtotal plus extra charges, e.g. 100 + 15 shows as 115.
                stbFooterTemplate.Replace("%SubTotalIncExtras%",
                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.SubTotal + _typSalesOrder.TotalExtraCharges, "Currency")))

                stbFooterTemplate.Replace("%TotalExtras%",
                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalExtraCharges, "Currency")))

                stbFooterTemplate.Replace("%TotalTax%",
                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.Tax, "Currency")))

                stbFooterTemplate.Replace("%TotalAmount%",
                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalAmount, "Currency")))
            End If

            stbFooterTemplate.Replace("%Instructions%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.Instructions))

            stbFooterTemplate.Replace("%OrderNo%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.OrderNo & "-" & _typSalesOrder.BackOrderNo))

            stbFooterTemplate.Replace("%AccountCode%",
                                      HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorNo))

            ' The salesman name and the entering user are looked up again on every footer build,
            ' once per page.
            sSalesman = typConnection.prmParameters.GetParamID("SALESMAN", SearchParam_Types.Code, _typSalesOrder.SalesmanID, SearchParam_SortByTypes.SortName)

            stbFooterTemplate.Replace("%SalesmanName%",
                                      HttpUtility.HtmlEncode(sSalesman))

            stbFooterTemplate.Replace("%CounterStaff%",
                                      HttpUtility.HtmlEncode(_typEmployee.Name))


            typUser = clsUser.GetUser(_typSalesOrder.EnteredByID, typConnection)

            stbFooterTemplate.Replace("%EnteredBy%",
                                      HttpUtility.HtmlEncode(typUser.Name))

            If typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = TrueFalseErrorType.False Then
                stbFooterTemplate.Replace("%GenericLineMessage%",
                                          HttpUtility.HtmlEncode(_dtsGenericMessages.Tables(0).Rows(0).Item("TextField4").ToString))
            Else
                stbFooterTemplate.Replace("%GenericLineMessage%", "")
            End If

            sResult = stbFooterTemplate.ToString

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Places as many order lines as fit in iAvailable, starting at _iLineCounter. Each line
    ''' contributes, in order, its detail row, customer product description, notes (wrapped and
    ''' possibly split) and batch rows. Consumed height is added to iSectionHeight. On overflow it
    ''' sets _bMoreToCome and leaves the counters and flags at the first unplaced part.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sResult As String = ""

        Try
            Dim stbLineDetailsTemplate As New System.Text.StringBuilder
            Dim typTax As cls_Param
            Dim iCustProdDescHeight As Integer
            Dim iLineHeight As Integer
            Dim iBatchHeight As Integer
            Dim sLineNotesTemplate As String = ""
            Dim sTaxCode As String = ""
            Dim sLineTemplate As String = ""
            Dim sLineNotes As String = ""
            Dim iLineNoteHeight As Integer
            Dim dblLineNoteTextHeight As Double
            Dim iWrapWidth As Integer
            Dim iLineY As Integer
            Dim sgSize As New SizeF
            Dim iLineNoteLastCharIndex As Integer
            Dim iTextSize As Double
            Dim iMaxTextStringHeight As Integer
            Dim iLineNoteY As Integer

            ' Rows are positioned absolutely, starting below the height already used on the page.
            iLineY = _iCurrPageHeight
            sLineTemplate = GetReportXML("LineDetail", iLineHeight, iWrapWidth, typConnection)
            ' The LineNotes template's wrap width lands in iLineNoteY, which is later passed to
            ' GetWrapText as the width of the note box.
            sLineNotesTemplate = GetReportXML("LineNotes", iLineNoteHeight, iLineNoteY, typConnection)

            'Line Notes Preparation
            Dim ps As New PrintingSystem
            Dim bxg As BrickGraphics = ps.Graph
            bxg.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter

            Dim fontLineNotes As New Font("Arial", 10, FontStyle.Regular)


            ' The loop variable is the field itself, so its value after an Exit For is where the
            ' next page resumes.
            For _iLineCounter = _iLineCounter To _typSalesOrder.SalesOrderLines.Length - 1
                ' Not even a bare detail row fits, so the line moves to the next page.
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    Exit For

                Else
                    If Not _bLineContinued Then
                        ' Each template is appended and then its placeholders are replaced across
                        ' the whole builder. This works only because earlier rows have no
                        ' placeholders left, so every row must be fully filled before the next
                        ' append.
                        stbLineDetailsTemplate.Append(sLineTemplate)
                        With _typSalesOrder.SalesOrderLines(_iLineCounter)
                            ' Tax parameters are fetched once per TaxID and then served from the
                            ' shared cache.
                            If _hstTax.Item(.TaxID) Is Nothing Then
                                typTax = typConnection.prmParameters.GetParamClass("TAX", .TaxID)
                                _hstTax.Item(.TaxID) = typTax
                            Else
                                typTax = _hstTax.Item(.TaxID)
                            End If

                            ' GetLineHeight measures the description against the wrap width and
                            ' the space left. It returns the row height and can set _bMoreToCome
                            ' when the line will not fit.
                            Dim iResult As Integer = clsCommonFunctions.GetLineHeight(typConnection, _bMoreToCome, ._ProductDesc, iMaxTextStringHeight, iWrapWidth, iAvailable, iLineHeight, 9)
                            iTextSize = iResult

                            If _bMoreToCome Then
                                ' Cutting the length back removes the template just appended,
                                ' still unfilled, so the whole line moves to the next page.
                                stbLineDetailsTemplate.Length -= sLineTemplate.Length
                                Exit For
                            End If

                            stbLineDetailsTemplate.Replace("%LineY1%", iLineY)
                            stbLineDetailsTemplate.Replace("%LineNo%",
                                                      HttpUtility.HtmlEncode(.LineNumber))

                            stbLineDetailsTemplate.Replace("%Product%",
                                                      HttpUtility.HtmlEncode(._ProductCode))

                            stbLineDetailsTemplate.Replace("%Description%",
                                                      HttpUtility.HtmlEncode(._ProductDesc))


                            stbLineDetailsTemplate.Replace("%UOM%",
                                                      HttpUtility.HtmlEncode(._ProductUOMCode))


                            stbLineDetailsTemplate.Replace("%QtyOrd%",
                                                          HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.QtyOrdered, clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))

                            stbLineDetailsTemplate.Replace("%PackQty%",
                                                          HttpUtility.HtmlEncode(._PackSize))


                            stbLineDetailsTemplate.Replace("%QtySupplied%",
                                                          HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.QtyShipped, clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))

                            stbLineDetailsTemplate.Replace("%QtyBackOrd%",
                                                           HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.BackOrderQty, clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))

                            stbLineDetailsTemplate.Replace("%UnitPrice%",
                                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.UnitPrice, "Currency")))

                            ' A numeric value in an If is true when non-zero, which guards the
                            ' division. An extension of 90 over 3 ordered gives a unit price of
                            ' 30.
                            If .QtyOrdered Then
                                stbLineDetailsTemplate.Replace("%UnitDiscPrice%",
                                                               HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.LineExtension / .QtyOrdered, "Currency")))

                            Else
                                stbLineDetailsTemplate.Replace("%UnitDiscPrice%", "")

                            End If


                            If .DiscountAmount = 0 Then
                                stbLineDetailsTemplate.Replace("%Discount%", "")
                            Else
                                stbLineDetailsTemplate.Replace("%Discount%",
                                                          HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.DiscountAmount, "Currency")))
                            End If

                            stbLineDetailsTemplate.Replace("%Tax%",
                                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Tax, "Currency")))
                            Dim dblUnitTax As Decimal
                            If .QtyOrdered Then
                                ' Unit tax is rounded to three places and shown with two, e.g.
                                ' 1.00 over 3 gives 0.333.
                                dblUnitTax = gcmlFunction.RoundNumber(.Tax / .QtyOrdered, 3)
                            Else
                                dblUnitTax = 0
                            End If

                            stbLineDetailsTemplate.Replace("%UnitTax%",
                                                            HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dblUnitTax, "DecimalTwo")))

                            sTaxCode = ""

                            ' An excise code comes first, separated by a space, e.g. "E1 T1";
                            ' without one only the tax code is shown.
                            If ._ExciseCode <> "" Then
                                sTaxCode = ._ExciseCode & " "
                            End If

                            sTaxCode &= typTax.Code

                            stbLineDetailsTemplate.Replace("%TaxCode%",
                                                      HttpUtility.HtmlEncode(sTaxCode))

                            stbLineDetailsTemplate.Replace("%Extension%",
                                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.LineExtension, "Currency")))


                            stbLineDetailsTemplate.Replace("%LineTotal%",
                                                      HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.LineTotal, "Currency")))


                        End With

                        ' Advances by the measured height rather than the template's fixed line
                        ' height, so wrapped descriptions take more room.
                        iSectionHeight += iTextSize
                        iLineY += iTextSize
                        iAvailable -= iTextSize


                    End If

                    iCustProdDescHeight = 0
                    ' Skipped when this line's description was already placed on an earlier page.
                    If Not _bCustProdDescDone Then stbLineDetailsTemplate.Append(GetCustProdDescLines(iAvailable, iLineY, iCustProdDescHeight, typConnection))
                    iSectionHeight += iCustProdDescHeight
                    iLineY += iCustProdDescHeight
                    iAvailable -= iCustProdDescHeight
                    If _bMoreToCome Then Exit For
                    ' Set before the notes so a later break inside this line does not print the
                    ' description again.
                    _bCustProdDescDone = True

                    ' A continued line resumes with its leftover notes; a fresh line starts from
                    ' its comment.
                    If _bLineContinued And _sRemainingNotes <> "" Then
                        sLineNotes = _sRemainingNotes
                    ElseIf Not _bLineContinued Then
                        sLineNotes = _typSalesOrder.SalesOrderLines(_iLineCounter).Comment
                    End If

                    If sLineNotes <> "" Then

                        ' Not even the first note row fits, so the whole note is deferred to the
                        ' next page.
                        If iAvailable < iLineNoteHeight Then
                            _sRemainingNotes = sLineNotes
                            _bLineContinued = True
                            _bMoreToCome = True

                            Exit For
                        Else

                            ' 180 is used as the note wrap width when the template supplies none.
                            If iLineNoteY = 0 Then
                                iLineNoteY = 180
                            End If
                            iTextSize = 0 'to reset the note height

                            iLineNoteLastCharIndex = 0
                            ' Each pass enlarges the note box, first to the template note height
                            ' and then by 3 per pass, and asks GetWrapText how many characters
                            ' fit. The updated iLineNoteLastCharIndex is treated as that count.
                            ' With a note height of 5 the box tries 5, 8, 11 and so on until the
                            ' whole note fits.
                            While iLineNoteLastCharIndex < sLineNotes.Length And Not _bMoreToCome

                                If iTextSize = 0 Then
                                    iTextSize += iLineNoteHeight
                                Else
                                    iTextSize += 3
                                End If

                                dblLineNoteTextHeight = iTextSize

                                Call Print_Preview.PrintPreview_CommonFunction.GetWrapText(sgSize, sLineNotes,
                                                                     iLineNoteY,
                                                                     dblLineNoteTextHeight,
                                                                      bxg, fontLineNotes, iLineNoteLastCharIndex)

                                ' When no character fits, growing stops and the note is written at
                                ' the current height.
                                If iLineNoteLastCharIndex = 0 Then
                                    Exit While
                                End If

                                If iLineNoteLastCharIndex < sLineNotes.Length Then
                                    ' Growing further would leave less than a line's height. The
                                    ' part that fits is written now, the rest is kept in
                                    ' _sRemainingNotes, and the page ends.
                                    If iAvailable - iTextSize < iLineHeight Then
                                        _sRemainingNotes = sLineNotes.Substring(iLineNoteLastCharIndex)
                                        _bLineContinued = True
                                        _bMoreToCome = True

                                        stbLineDetailsTemplate.Append(sLineNotesTemplate)
                                        stbLineDetailsTemplate.Replace("%LineY1%", iLineY)
                                        stbLineDetailsTemplate.Replace("%LineHeight%", iTextSize)
                                        stbLineDetailsTemplate.Replace("%LineNotes%",
                                                                       HttpUtility.HtmlEncode(sLineNotes.Substring(0, iLineNoteLastCharIndex)))
                                        iSectionHeight += iTextSize

                                        Exit For
                                    End If
                                End If
                            End While


                            ' The whole remaining note goes in one box of the final measured
                            ' height, and the carried text is cleared.
                            stbLineDetailsTemplate.Append(sLineNotesTemplate)
                            stbLineDetailsTemplate.Replace("%LineY1%", iLineY)
                            stbLineDetailsTemplate.Replace("%LineHeight%", iTextSize)

                            stbLineDetailsTemplate.Replace("%LineNotes%",
                                                           HttpUtility.HtmlEncode(sLineNotes))
                            _sRemainingNotes = ""

                            iSectionHeight += iTextSize
                            iLineY += iTextSize
                            iAvailable -= iTextSize

                        End If

                    End If

                    iBatchHeight = 0
                    ' Batch rows always follow the notes. If they overflow, GetBatchLines sets the
                    ' flags and keeps its own position.
                    stbLineDetailsTemplate.Append(GetBatchLines(iAvailable, iLineY, iBatchHeight, typConnection))
                    iSectionHeight += iBatchHeight
                    iLineY += iBatchHeight
                    iAvailable -= iBatchHeight

                    ' The per-line flags are reset only when the line is fully placed, so the next
                    ' line starts with its detail row.
                    If Not _bMoreToCome Then
                        _bLineContinued = False
                        _bCustProdDescDone = False
                    End If

                    If _bMoreToCome Then
                        Exit For
                    End If
                End If

            Next

            ' Releases the measuring font and printing system once the loop ends.
            fontLineNotes.Dispose()
            ps.Dispose()

            sResult = stbLineDetailsTemplate.ToString

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Returns the "(code - description)" row for the current line. iAvailable and iHeight are
    ''' passed by value, so only iSectionHeight reports the used height back to the caller.
    ''' </summary>
    Private Function GetCustProdDescLines(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String

        Dim sResult As String = ""
        Try
            Dim stbCustProdDescTemplate As New Text.StringBuilder
            Dim sCustProdDescTemplate As String = ""
            Dim sCustProdDesc As String = ""
            Dim iCustProdDescHeight As Integer

            ' A literal 0 is given for the wrap width, so that value is discarded.
            sCustProdDescTemplate = GetReportXML("LineDetail_CustProdDesc", iCustProdDescHeight, 0, typConnection)

            ' The shared map is rebuilt from the database only when this template is not blank.
            If sCustProdDescTemplate.Trim <> "" Then
                LoadCustomerProductDescription(_typSalesOrder.ID, _typSalesOrder.CustomerID, typConnection)
            End If

            ' A product with no entry yields an empty result and uses no height.
            Dim CustProdDesc As cls_WMS_CustomerProduct = CType(_hstCustProdDesc(_typSalesOrder.SalesOrderLines(_iLineCounter).ProductID), cls_WMS_CustomerProduct)

            If Not IsNothing(CustProdDesc) Then

                ' Code and description are joined with " - ", or the description stands alone when
                ' the code is blank. For example, "AB12" and "Blue widget" become "(AB12 - Blue
                ' widget)".
                sCustProdDesc = CustProdDesc.ProductCode

                If sCustProdDesc <> "" Then
                    sCustProdDesc &= " - "
                End If

                sCustProdDesc &= CustProdDesc.ProductDescription

                If sCustProdDesc <> "" Then
                    ' Too little room: the line's comment is queued as remaining notes with the
                    ' continued flag, so the next page prints the description and then the notes.
                    ' Exit Try returns an empty string.
                    If iAvailable < iCustProdDescHeight Then
                        _sRemainingNotes = _typSalesOrder.SalesOrderLines(_iLineCounter).Comment
                        _bMoreToCome = True
                        _bLineContinued = True
                        Exit Try
                    End If

                    sCustProdDesc = "(" & sCustProdDesc & ")"

                    stbCustProdDescTemplate.Append(sCustProdDescTemplate)
                    stbCustProdDescTemplate.Replace("%LineY1%", iHeight)
                    stbCustProdDescTemplate.Replace("%CustProdDesc%", HttpUtility.HtmlEncode(sCustProdDesc))

                    iSectionHeight += iCustProdDescHeight
                    iHeight += iCustProdDescHeight
                    iAvailable = iAvailable - iCustProdDescHeight
                End If

            End If

            sResult = stbCustProdDescTemplate.ToString

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Places the extra charges after the last line, resuming at _iExtraChargesLineCounter and
    ''' using the template's fixed row height.
    ''' </summary>
    Private Function GetExtraCharges(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sResult As String = ""

        Try
            Dim stbExtraChargesDetailsTemplate As New System.Text.StringBuilder
            Dim sLineTemplate As String = ""
            Dim iLineY As Integer
            Dim iLineHeight As Integer
            Dim iWrapWidth As Integer

            iLineY = _iCurrPageHeight
            sLineTemplate = GetReportXML("ExtraChargesDetail", iLineHeight, iWrapWidth, typConnection)

            For _iExtraChargesLineCounter = _iExtraChargesLineCounter To _typSalesOrder.SalesOrderExtraCharges.Count - 1
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For

                Else
                    With _typSalesOrder.SalesOrderExtraCharges(_iExtraChargesLineCounter)
                        ' Charges with neither a code nor a description are skipped and take no
                        ' height.
                        If ._ChargeCode <> "" Or ._ChargeDesc <> "" Then
                            stbExtraChargesDetailsTemplate.Append(sLineTemplate)

                            stbExtraChargesDetailsTemplate.Replace("%LineY1%", iLineY)
                            stbExtraChargesDetailsTemplate.Replace("%ChargeCode%",
                                                                  HttpUtility.HtmlEncode(._ChargeCode))

                            stbExtraChargesDetailsTemplate.Replace("%ChargeDesc%",
                                                                   HttpUtility.HtmlEncode(._ChargeDesc))


                            stbExtraChargesDetailsTemplate.Replace("%ChargeTax%",
                                                                   HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Tax, "Currency")))

                            stbExtraChargesDetailsTemplate.Replace("%ChargeTotal%",
                                                                   HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.ChargeTotal, "Currency")))

                            stbExtraChargesDetailsTemplate.Replace("%ChargeDiscount%",
                                                                   HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.DiscAmount, "Currency")))

                            ' Extension is total minus discount plus tax, e.g. 20 − 2 + 1.80 =
                            ' 19.80.
                            stbExtraChargesDetailsTemplate.Replace("%ChargeExtension%",
                                                                   HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.ChargeTotal - .DiscAmount + .Tax, "Currency")))

                            iSectionHeight += iLineHeight
                            iLineY += iLineHeight
                            iAvailable = iAvailable - iLineHeight
                        End If

                    End With
                End If
                If _bMoreToCome Then
                    Exit For
                End If
            Next

            ' The counter returns to 0 only when every charge was placed. Otherwise it keeps the
            ' resume point.
            If Not _bMoreToCome Then
                _iExtraChargesLineCounter = 0
            End If

            sResult = stbExtraChargesDetailsTemplate.ToString

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Places the batch rows of the line at _iLineCounter, starting from _iBatchLineCounter so a
    ''' line split across pages continues its batch list.
    ''' </summary>
    Private Function GetBatchLines(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sResult As String = ""

        Try
            Dim stbBatchDetailTemplate As New System.Text.StringBuilder
            Dim sBatchTemplate As String = ""
            Dim iBatchHeight As Integer
            Dim iWrapWidth As Integer

            sBatchTemplate = GetReportXML("Line Batch Detail", iBatchHeight, iWrapWidth, typConnection)

            For _iBatchLineCounter = _iBatchLineCounter To _typSalesOrder.SalesOrderLines(_iLineCounter).BatchDetailLines.Count - 1
                If iAvailable < iBatchHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For

                Else
                    With _typSalesOrder.SalesOrderLines(_iLineCounter).BatchDetailLines(_iBatchLineCounter)
                        ' Rows whose batch and grade are blank and whose dates are both at the
                        ' default Year 1 carry nothing to show and are skipped.
                        If .SerialBatch <> "" Or ._GradeCode <> "" Or .MfgDate.Year > 1 Or .UseByDate.Year > 1 Then

                            stbBatchDetailTemplate.Append(sBatchTemplate)

                            stbBatchDetailTemplate.Replace("%LineY1%", iHeight)
                            stbBatchDetailTemplate.Replace("%Batch%",
                                                           HttpUtility.HtmlEncode(.SerialBatch))

                            stbBatchDetailTemplate.Replace("%UseBy%",
                                                           typConnection.mlpProcessor.FormatDate(.UseByDate, "DATE_Short"))

                            stbBatchDetailTemplate.Replace("%MfgDate%",
                                                           typConnection.mlpProcessor.FormatDate(.MfgDate, "DATE_Short"))

                            stbBatchDetailTemplate.Replace("%Grade%",
                                                           HttpUtility.HtmlEncode(._GradeCode))

                            stbBatchDetailTemplate.Replace("%BatchQty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.QtyShipped, "Currency")))

                            iSectionHeight += iBatchHeight
                            iHeight += iBatchHeight
                            iAvailable = iAvailable - iBatchHeight
                        End If

                    End With
                End If
                If _bMoreToCome Then
                    Exit For
                End If
            Next

            ' The counter resets only after the last batch row, ready for the next line.
            If Not _bMoreToCome Then
                _iBatchLineCounter = 0
            End If

            sResult = stbBatchDetailTemplate.ToString

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Looks up a section by name and returns its markup, setting the height and wrap width through
    ''' the ByRef arguments. A name that is not in the map returns "" and leaves both ByRef values
    ''' unchanged. When the map is Nothing, the freshly created cls_Param is read instead.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer, ByRef iWrapWidth As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sResult As String = ""

        Try
            Dim typPrintingFormat As New cls_Param
            If _hstPrintFormats IsNot Nothing Then
                typPrintingFormat = _hstPrintFormats(sReportName)
            End If

            If typPrintingFormat IsNot Nothing Then
                sResult = typPrintingFormat.TextField4
                iSectionHeight = typPrintingFormat.NumField1
                iWrapWidth = typPrintingFormat.NumField2
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function
    ''' <summary>
    ''' Replaces the shared customer-product map with entries for products on this order that have a
    ''' record for this customer. GROUP BY collapses a product that appears on several lines into
    ''' one row. The IDs are numeric and joined straight into the SQL text.
    ''' </summary>
    Private Function LoadCustomerProductDescription(lSalesOrderID As Long, lCustomerID As Long,
                                                    typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            Dim iResolutionCounter As Integer
            Dim dtsCustProdDesc As DataSet
            Dim typCustProdDesc As cls_WMS_CustomerProduct

            _hstCustProdDesc = New Hashtable

            Dim sSQL As String = ""

            sSQL = " SELECT "
            sSQL &= "  CustomerProduct.ProductID "
            sSQL &= " ,CustomerProduct.ProductCode "
            sSQL &= " ,CustomerProduct.ProductDescription "

            sSQL &= " FROM "
            sSQL &= "  [SalesOrderLine] "
            sSQL &= "  INNER JOIN "
            sSQL &= "  [WMS_CustomerProduct] [CustomerProduct] ON (SalesOrderLine.ProductID = CustomerProduct.ProductID AND CustomerProduct.CustomerID = " & lCustomerID & ") "

            sSQL &= " WHERE "
            sSQL &= "  SalesOrderLine.SalesOrderID = " & lSalesOrderID

            sSQL &= " GROUP BY "
            sSQL &= "  CustomerProduct.ProductID "
            sSQL &= " ,CustomerProduct.ProductCode "
            sSQL &= " ,CustomerProduct.ProductDescription "

            '*****************************************************************
            ' Get the dataset from the SQL statement
            '*****************************************************************
            With typConnection.dbcConnector
                dtsCustProdDesc = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsCustProdDesc)
                    Case TrueFalseErrorType.False
                        With dtsCustProdDesc.Tables(0)
                            For iResolutionCounter = 0 To .Rows.Count - 1
                                '*****************************************************************
                                ' Populate WMS Customer Product 
                                '*****************************************************************
                                typCustProdDesc = New cls_WMS_CustomerProduct
                                typCustProdDesc.ProductID = Val(.Rows(iResolutionCounter)("ProductID").ToString)
                                typCustProdDesc.ProductCode = .Rows(iResolutionCounter)("ProductCode").ToString
                                typCustProdDesc.ProductDescription = .Rows(iResolutionCounter)("ProductDescription").ToString

                                ' Keyed by ProductID so GetCustProdDescLines can look up each
                                ' order line's product; a later row with the same ID replaces an
                                ' earlier one.
                                _hstCustProdDesc(typCustProdDesc.ProductID) = typCustProdDesc
                            Next
                        End With
                    Case TrueFalseErrorType.Error
                        Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Drops references to the order, debtor, pages and images. Clearing the shared template map
    ''' makes the next constructor do a full reload of templates, messages, translations and the tax
    ''' cache.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            _hstPrintFormats = Nothing
            _typSalesOrder = Nothing
            _typDebtor = Nothing

            _stbCurrentPage = Nothing
            _sPages = Nothing

            _hstImages = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' The public Dispose clears the references by delegating to the protected overload.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
