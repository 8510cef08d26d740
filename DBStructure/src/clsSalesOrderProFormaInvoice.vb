' Builds a paginated pro forma invoice, or quote, for one sales order from markup templates and
' sends the pages to a preview window, a printer or a PDF file. The shared entry points load the
' order and create an instance, and the constructor gathers the order lines, lookups, terms,
' invoice number and payments, refreshing the shared template and label caches as needed.
' PrintDocument builds the header once, then fills one page at a time with GetLines between header
' and footer until no lines remain, and finally fills in the page-number tokens. Section templates
' come from the SALES_ORD_PRO_FORMA_PRINT_FORMAT parameter set through GetReportXML. Pagination
' state lives in instance fields that GetLines, GetLineCustProdDetail and GetFooter read and write
' in turn, so one instance serves one print run.
Imports DevExpress.XtraPrinting
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsSalesOrderProFormaInvoice

    ''' <summary>
    ''' Holds the markup of the page being built; PrintDocument moves it into _sPages and starts a
    ''' new builder at each page break.
    ''' </summary>
    Private _stbCurrentPage As New Text.StringBuilder

    ''' <summary>
    ''' Finished pages in order; its length after pagination is the page count substituted for
    ''' %NumPages%.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Counts pages started; zero means the first page, where there is no previous page to store
    ''' yet.
    ''' </summary>
    Private _iPageNumber As Integer

    Private _lCurrentID As Long

    ''' <summary>
    ''' Index of the next order line to print. GetLines uses this field itself as its For variable,
    ''' so after a page break it still points at the line that did not fit and the next page resumes
    ''' there.
    ''' </summary>
    Private _iLineCounter As Integer
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Set when a line was cut by a page break after its detail row was emitted; the next page
    ''' repeats that row with the continued label in the quantity columns and prints the leftover
    ''' notes.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set by GetLines or GetLineCustProdDetail when the page is full; it drives both the page loop
    ''' in PrintDocument and which footer GetFooter picks.
    ''' </summary>
    Private _bMoreToCome As Boolean

    ''' <summary>
    ''' These Shared fields live across instances. _bReprinted is set by each PrintProFormaInvoice
    ''' call and read later in GetHeader. The PDF path clears it before building the document.
    ''' </summary>
    Private Shared _bReprinted As Boolean

    ''' <summary>
    ''' Height already used on the current page, which is the header height when GetLines starts, so
    ''' it is the y position of the first line.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Page height used for the space sum; being shared, a page height set by one document's header
    ''' template carries over to later instances until another template overrides it.
    ''' </summary>
    Private Shared _decPageHeight As Double = 210

    Private _typSalesOrder As cls_SalesOrder

    Private _decCurTotal As Decimal
    Private _decGSTTotal As Decimal

    Private _lLastLineID As Long

    ''' <summary>
    ''' Images referenced by the pages, filled by clsPrinting.GetPrintingImages during PrintDocument
    ''' and passed to every output path.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    Private _dtsOrderLines As DataSet

    Private _sContinued As String
    ''' <summary>
    ''' Part of a line's notes that did not fit on the previous page, printed first on the next
    ''' page.
    ''' </summary>
    Private _sRemainingNotes As String
    Private _sDestCode As String = ""
    ''' <summary>
    ''' Invoice or pro forma invoice number; when it stays empty the header shows the order number
    ''' instead.
    ''' </summary>
    Private _sInvoiceNo As String = ""

    ''' <summary>
    ''' Sum of cash receipts against the pro forma or invoice, used for deposit and balance in the
    ''' footer; stays zero when none are found or the order is not pre-pay.
    ''' </summary>
    Private _decTotalPaymentsReceived As Decimal

    Private _typWarehouse As New cls_WMS_Warehouse

    ''' <summary>
    ''' Terms code and description for the customer's TermsID, looked up once in the constructor.
    ''' </summary>
    Private _sTerms As String
    Private _sTermsDesc As String

    ' DefaultValue variable for PRE_PAY_Invoice
    Private _typSalesOrderDefaults As clsDefaultValueVar

    ''' <summary>
    ''' Shared across instances: the message dataset and translated labels are reloaded only when
    ''' the language changes, while the template table is also reloaded when its parameter rows
    ''' change after _dteLastUpdated.
    ''' </summary>
    Private Shared _dtsMessages As DataSet
    Private Shared _sReprint As String
    Private Shared _sTaxInvoice As String
    Private Shared _lCreditNoteTypeID As Long
    Private Shared _sInvoiceNoLabel As String
    Private Shared _sIntOrderNo As String
    Private Shared _sInvoiceRef As String
    Private Shared _hstCustOrderFormats As Hashtable
    Private Shared _lLastLanguageID As Long
    Private Shared _dteLastUpdated As Date

    ''' <summary>
    ''' Switches the line SQL and order loading to the quote tables and skips the pre-pay invoice
    ''' logic.
    ''' </summary>
    Private _bIsQuote As Boolean = False

    ''' <summary>
    ''' Images collected while the pages were built; empty until PrintDocument has run.
    ''' </summary>
    Public ReadOnly Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

    ''' <summary>
    ''' Loads the order and shows or prints it. For quotes the order is always reloaded from the
    ''' quote tables, even when one is passed; otherwise a passed order is used as is. With printer
    ''' settings the pages go straight to that printer, without them to the preview window. Errors
    ''' are reported through the connection's handler rather than thrown.
    ''' </summary>
    Public Shared Sub PrintProFormaInvoice(lSalesOrderID As Long, typConnection As IConnectionVars, Optional bReprint As Boolean = False, Optional typSalesOrder As cls_SalesOrder = Nothing, Optional bIsQuote As Boolean = False, Optional pstPrinterSettings As Printing.PrinterSettings = Nothing)
        Try
            _bReprinted = bReprint
            If bIsQuote Then
                typSalesOrder = clsSalesOrder_Quote.GetSalesOrder(lSalesOrderID, typConnection, False)
            End If
            If typSalesOrder Is Nothing Then
                typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, False)
            End If
            ' The instance lives only for this call; its constructor does all the loading before
            ' PrintDocument paginates.
            With New clsSalesOrderProFormaInvoice(typSalesOrder, typConnection, bIsQuote)
                .PrintDocument(True, typConnection, pstPrinterSettings)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the document to a PDF file and returns True only when at least one page was produced;
    ''' any exception yields False. Folder and file name are joined directly, so the folder must end
    ''' with a path separator.
    ''' </summary>
    Public Shared Function PrintProFormaInvoiceToPDF(lSalesOrderID As Long, sPdfOutputFolder As String, sFilename As String, typConnection As IConnectionVars, Optional bIsQuote As Boolean = False, Optional typSalesOrder As cls_SalesOrder = Nothing) As Boolean
        Try
            _bReprinted = False
            If bIsQuote Then
                typSalesOrder = clsSalesOrder_Quote.GetSalesOrder(lSalesOrderID, typConnection, False)
            End If
            If typSalesOrder Is Nothing Then
                typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, False)
            End If
            With New clsSalesOrderProFormaInvoice(typSalesOrder, typConnection, bIsQuote)
                ' Passing a non-empty path makes PrintDocument take the PDF branch; no printer
                ' settings are passed.
                If .PrintDocument(True, typConnection,,
                             sPDFPath:=sPdfOutputFolder & sFilename).Length > 0 Then
                    PrintProFormaInvoiceToPDF = True
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the shared template table from the print-format parameter set, one cls_Param per
    ''' row keyed by its Code column, which holds section names such as DocumentHeader or
    ''' LineDetail. When the set is empty the error is reported and the previous table is kept; if
    ''' none was loaded yet, the next instance tries again. Any other DatasetIsEmpty result changes
    ''' nothing.
    ''' </summary>
    Private Sub LoadPrintFormat(typConnection As IConnectionVars)
        Try
            Dim dtsTemp As DataSet = typConnection.prmParameters.GetParamDataset("SALES_ORD_PRO_FORMA_PRINT_FORMAT", True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    _hstCustOrderFormats = New Hashtable
                    Dim typParam As cls_Param
                    For iLoop As Integer = 0 To dtsTemp.Tables(0).Rows.Count - 1
                        typParam = typConnection.prmParameters.PopulateParam(dtsTemp, iLoop)
                        _hstCustOrderFormats(dtsTemp.Tables(0).Rows(iLoop)("Code")) = typParam
                    Next iLoop

                    ' Records which language and update time the table belongs to; the constructor
                    ' compares these to decide on a reload.
                    _lLastLanguageID = sysInfo.CurrentLanguageID
                    ' Sorting by LastUpdated descending and taking the first row gives the newest
                    ' change time across all rows.
                    _dteLastUpdated = New DataView(dtsTemp.Tables(0)) With {.Sort = "LastUpdated DESC"}(0)("LastUpdated")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Collects everything the pages need: order lines, destination and warehouse codes, company
    ''' info, terms, shared templates and labels, and for pre-pay orders the invoice number and
    ''' payments received. Nothing is printed here; a failure is reported and leaves the remaining
    ''' fields at their defaults.
    ''' </summary>
    Public Sub New(ByVal typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars, bIsQuote As Boolean)
        Try

            Dim sSQL As String
            sSQL = ""

            Dim clsWarehouse As New clsWarehouse

            ' Set the status to whether it is a Quote
            Me._bIsQuote = bIsQuote

            ' Set the sales order variable
            Me._typSalesOrder = typSalesOrder

            ' Lines are ordered by ID so pages follow entry order; the quote and order tables are
            ' named differently in the ORDER BY.
            If _bIsQuote Then
                sSQL = clsSalesOrderLine_Quote.GetSQL_SalesOrderLine(typConnection, " WHERE SalesOrderID = " & Me._typSalesOrder.ID & " ORDER BY SalesOrderLine_Quote.[ID]", False)
            Else
                sSQL = clsSalesOrderLine.GetSQL_SalesOrderLine(typConnection, " WHERE SalesOrderID = " & Me._typSalesOrder.ID & " ORDER BY SalesOrderLine.[ID]", False)
            End If

            ' A destination ID of zero means no destination record, so %DestCode% stays empty.
            If Me._typSalesOrder.DestinationID > 0 Then
                Dim clsSenderReceiver As New clsSenderReceiver
                clsSenderReceiver.GetDetails(Me._typSalesOrder.DestinationID,
                                             Me._sDestCode,
                                             "", "", "",
                                             AdvancedTextBox.eSearchField.ID,
                                             typConnection.chlHandler)
            End If
            ' Warehouse details for the header; the description is printed as %Warehouse%.
            clsWarehouse.GetDetails(Me._typSalesOrder.WarehouseID,
                                    Me._typWarehouse.Code,
                                    Me._typWarehouse.Description, "", "",
                                    AdvancedTextBox.eSearchField.ID,
                                    typConnection.chlHandler)

            Me._typSalesOrderDefaults = New clsDefaultValueVar(typConnection, "SALES_ORDER")

            ' Load the Order details
            '---------------------------
            Me._dtsOrderLines = typConnection.dbcConnector.GetDataSet(sSQL)

            Me._typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            ' The same TRADING_TERMS row is read twice, once sorted by code and once by
            ' description, giving %Terms% and %TermsDesc%.
            Me._sTerms = typConnection.prmParameters.GetParamID("TRADING_TERMS", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchID, Me._typSalesOrder.Customer.TermsID, LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchCode)
            Me._sTermsDesc = typConnection.prmParameters.GetParamID("TRADING_TERMS", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchID, Me._typSalesOrder.Customer.TermsID, LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchDescription)

            ' Shared caches load on first use, or when the current language differs from the one
            ' they were loaded in.
            If _hstCustOrderFormats Is Nothing Or Not _lLastLanguageID = sysInfo.CurrentLanguageID Then
                LoadPrintFormat(typConnection)

                ' Only the first row's TextField4 is used later as %InvMessage%; an empty set is
                ' reported here and GetFooter then prints no message.
                _dtsMessages = typConnection.prmParameters.GetParamDataset("INVOICE_MESSAGE", True, True)
                If typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = LANTAVIA.Enums.TrueFalseErrorType.True Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                ' Translated labels kept in shared fields; GetHeader uses the invoice and order
                ' number labels.
                _sReprint = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchCode, "Reprint", LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchDescription)
                _sTaxInvoice = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchCode, "TAX INVOICE", LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchDescription)
                _sInvoiceNoLabel = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchCode, "Invoice No", LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchDescription)
                _sIntOrderNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchCode, "Int. Order No", LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchDescription)
                _sInvoiceRef = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchCode, "Invoice Ref", LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchDescription)

            Else
                ' see if we need to reload the format from the DB
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "SALES_ORD_PRO_FORMA_PRINT_FORMAT", typConnection) Then
                    ' With the same language only the templates are refreshed, and only if their
                    ' parameter rows changed after the cached time.
                    LoadPrintFormat(typConnection)
                End If
            End If

            ' The continued label fills the %Continued% footer token and replaces the quantities
            ' on a repeated line.
            Me._sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchCode, "(Cont.)", LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchDescription)

            If _bIsQuote = False Then
                ' Pre-pay handling applies only to orders, not quotes, and only when the
                ' SALES_ORDER default PRE_PAY_PRO_FORMA equals the Yes value.
                If Me._typSalesOrderDefaults.GetValue_DefaultValue("PRE_PAY_PRO_FORMA") = clsYesNoVar.Yes(typConnection) Then

                    ' Assign Pro Forma Invoice ID
                    '----------------------------------
                    If typSalesOrder.ProFormaInvoiceID = 0 And typSalesOrder.InvoiceID = 0 Then
                        ' With neither a pro forma nor a real invoice yet, a pro forma number is
                        ' reserved now; payments are not summed in this branch, so
                        ' _decTotalPaymentsReceived stays zero.
                        If clsPreInvoice_SalesOrder.ReserveProFormaInvoiceNumber(typSalesOrder, typConnection, False) = True Then

                            ' Load the Invoice Details
                            '-----------------------------
                            Dim clsInvHeader As New clsInvoiceHeader
                            ' Looks up the number for the order's ProFormaInvoiceID as it stands
                            ' after the reservation.
                            clsInvHeader.GetDetails(typSalesOrder.ProFormaInvoiceID, Me._sInvoiceNo,"","","", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                        End If
                    Else
                        ' Find the total payments received on this document
                        '-------------------------------------------------
                        Dim clsInvoiceHeader As clsInvoiceHeader = New clsInvoiceHeader
                        ' Receipts are matched on the ProFormaInvoiceID column in both cases: once
                        ' a real invoice exists its ID is used for that column, otherwise the pro
                        ' forma ID.
                        sSQL = "SELECT SUM(TotalAmount) AS TotalReceived FROM FMS_CashReceiptsHeader "
                        If typSalesOrder.InvoiceID > 0 Then
                            sSQL &= "WHERE ProFormaInvoiceID = " & typSalesOrder.InvoiceID
                        Else
                            sSQL &= "WHERE ProFormaInvoiceID = " & typSalesOrder.ProFormaInvoiceID
                        End If

                        ' Only receipts whose status matches the ID returned for
                        ' CASH_RECEIPT_STATUS are counted.
                        sSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 0, LANTAVIA.Enums.ReturnTypes.NumField1, False)

                        Dim dtsTotalReceived As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTotalReceived)
                            Case LANTAVIA.Enums.TrueFalseErrorType.True
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Case Else
                                ' SUM over no matching rows returns NULL, which leaves the total
                                ' at zero.
                                If Not IsDBNull(dtsTotalReceived.Tables(0).Rows(0).Item("TotalReceived")) Then
                                    _decTotalPaymentsReceived = dtsTotalReceived.Tables(0).Rows(0).Item("TotalReceived")
                                End If
                        End Select
                        ' If there is an Invoice, load the details
                        If typSalesOrder.InvoiceID > 0 Then
                            ' The real invoice number takes priority over the pro forma number
                            ' when both exist.
                            clsInvoiceHeader.GetDetails(typSalesOrder.InvoiceID, Me._sInvoiceNo,"","","", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                        Else
                            clsInvoiceHeader.GetDetails(typSalesOrder.ProFormaInvoiceID, Me._sInvoiceNo,"","","", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Paginates and outputs the document, returning the finished pages, or an empty array if it
    ''' failed before storing any. The header is built once and reused on every page; the footer is
    ''' fetched once before the loop only to learn its height. Each pass stores the previous page,
    ''' starts a new one with the header, lets GetLines fill the space left and closes it with the
    ''' footer GetFooter chooses from _bMoreToCome.
    ''' </summary>
    Private Function PrintDocument(bPreview As Boolean, typConnection As IConnectionVars, Optional pstPrinterSettings As Printing.PrinterSettings = Nothing, Optional ByVal sPDFPath As String = "") As String()

        Dim iLineHeight As Integer
        Dim iFooterHeight As Integer
        Dim iHeaderHeight As Integer

        Dim iPageLoop As Integer

        Try
            Dim sHeader As String
            sHeader = ""

            ' Starts with a zero-length array so the grow-by-one steps below can append each
            ' finished page.
            ReDim _sPages(-1)
            sHeader = GetHeader(iHeaderHeight, typConnection)

            ' Called while _bMoreToCome is still False, so the first page's space is sized with
            ' the DocumentFooter height; the returned text is discarded.
            GetFooter(iFooterHeight, typConnection)

            _bMoreToCome = True

            ' Set True above only to enter the loop; cleared at the start of each pass so the loop
            ' ends after this page unless GetLines flags an overflow.
            While _bMoreToCome
                _bMoreToCome = False
                ' From the second pass on, the page built in the previous pass is complete and is
                ' stored before starting a fresh one.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight
                iLineHeight = 0
                ' Space for lines is page height minus header and footer; a 210 page with a 60
                ' header and a 40 footer leaves 110. iFooterHeight comes from the footer chosen on
                ' the previous pass, so the space follows whichever footer was last fetched.
                _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, typConnection))
                _iCurrPageHeight += iLineHeight
                iLineHeight = 0
                ' GetFooter sees the flag GetLines just set: a page footer when more pages follow,
                ' the document footer on the last page.
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))

            End While

            ' The last page is stored only here, after the loop ends.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Page tokens are replaced only now because the total is unknown until pagination
            ' ends; with three pages the second reads 2 of 3. Images are then gathered from each
            ' finished page.
            For iPageLoop = 0 To _sPages.Length - 1
                _stbCurrentPage = New Text.StringBuilder(_sPages(iPageLoop))
                _stbCurrentPage.Replace("%PageNo%", iPageLoop + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iPageLoop) = _stbCurrentPage.ToString

                ' Load the images
                '----------------
                clsPrinting.GetPrintingImages(_sPages(iPageLoop), _hstImages, typConnection)
            Next

            ' The error state of PrintPreview is shared, so it is checked once after whichever
            ' output ran.
            Dim PrintPreview As Print_Preview.PrintPreview = New Print_Preview.PrintPreview(False)
            If typConnection.chlHandler.SuppressMessages Then Print_Preview.PrintPreview.SuppressErrors = True
            ' A PDF path wins over everything else; otherwise preview needs bPreview and no
            ' printer settings, and given printer settings print directly. With bPreview False and
            ' no settings nothing is output, but the pages are still returned.
            If sPDFPath <> "" Then
                PrintPreview.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf bPreview And pstPrinterSettings Is Nothing Then
                If typConnection.chlHandler.SecurityObject.IsSuperUser Then PrintPreview.EditingMode = True
                ' Preview printing options are chosen by order ID and quote flag; super users also
                ' get editing mode.
                Dim PrintOptions As Print_Preview.PrintingOptions = clsPrintingOption.GetProFormaInvoicePrintingOption(_typSalesOrder.ID, _bIsQuote, typConnection, Nothing)
                PrintPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, PrintOptions)
            ElseIf pstPrinterSettings IsNot Nothing Then
                PrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
            End If

            ' Cleared after reporting so the same error is not reported again on a later run.
            If Print_Preview.PrintPreview.ErrorException Is Nothing = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                Print_Preview.PrintPreview.ErrorException = Nothing
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _sPages
    End Function

    ''' <summary>
    ''' Builds the header markup from the DocumentHeader template by replacing % tokens with encoded
    ''' values from the order, the customer or prospect, the company and several lookups;
    ''' iSectionHeight returns the template's height. A page height above zero on that template
    ''' replaces the shared _decPageHeight. %PageNo% and %NumPages% are left for PrintDocument.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim stbTemp As New Text.StringBuilder

            Dim sCust As String
            Dim sDelivery As String
            Dim sInvoiceAddress As String
            Dim sBin As String
            Dim clsBin As New clsBinLocation
            Dim clsDelRun As New clsDeliveryRun
            Dim sDelRun As String
            Dim clsPickupDeliveryArea As New clsPickupDeliveryArea
            Dim sDelArea As String
            Dim sCarrier As String
            Dim sCarrierName As String
            Dim clsUser As New clsUser
            Dim sEnteredBy As String

            Dim iPageHeight As Integer

            Dim typEmail As New cls_Email

            sCust = ""
            sDelivery = ""
            sInvoiceAddress = ""

            sBin = ""
            sDelRun = ""
            sDelArea = ""
            sCarrier = ""
            sCarrierName = ""
            sEnteredBy = ""

            stbTemp.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection, iPageHeight))
            If iPageHeight > 0 Then _decPageHeight = iPageHeight

            stbTemp.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchCode, "Pro Forma Invoice", LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchDescription))

            ' Without a reprint the token is replaced with nothing so no placeholder shows.
            If _bReprinted Then
                stbTemp.Replace("%Reprint%", typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchCode, "Reprint", LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchDescription))
            Else
                stbTemp.Replace("%Reprint%", "")
            End If

            ' Addresses are built as the street line, a line break, then suburb, state and
            ' postcode on a second line.
            With _typCompanyInfo.PostalAddress
                sInvoiceAddress = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            With _typSalesOrder.DestinationAddress
                sDelivery = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            clsPickupDeliveryArea.GetDetails(_typSalesOrder.DestinationAreaID, "", sDelArea, "", "",
                                             AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            clsDelRun.GetDetails(_typSalesOrder.DeliveryRunID, sDelRun, "", "", "",
                                 AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

            stbTemp.Replace("%InvoiceLabel%", Web.HttpUtility.HtmlEncode(_sInvoiceNoLabel))
            stbTemp.Replace("%OrderLabel%", Web.HttpUtility.HtmlEncode(_sIntOrderNo))

            ' An empty invoice number, as for quotes or orders without pre-pay handling, falls
            ' back to the order number.
            If _sInvoiceNo <> "" Then
                stbTemp.Replace("%InvoiceNo%", Web.HttpUtility.HtmlEncode(_sInvoiceNo))
            Else
                stbTemp.Replace("%InvoiceNo%", Web.HttpUtility.HtmlEncode(_typSalesOrder.OrderNo))
            End If

            ' Replace the variables with the values
            '--------------------------------------
            stbTemp.Replace("%CompanyABN%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbTemp.Replace("%CompanyName%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stbTemp.Replace("%CompanyDetails%", Web.HttpUtility.HtmlEncode(sInvoiceAddress))
            stbTemp.Replace("%CompanyPhone%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbTemp.Replace("%CompanyFax%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stbTemp.Replace("%CompanyEmail%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
            stbTemp.Replace("%CompanyWeb%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))

            ' A prospect is used only when there is no customer and a prospect ID is set; every
            ' other case uses the customer, even with ID zero.
            If _typSalesOrder.CustomerID = 0 And _typSalesOrder.ProspectID > 0 Then
                With _typSalesOrder.Prospect
                    ' Replace the variables with the values
                    '--------------------------------------
                    stbTemp.Replace("%CustNo%", Web.HttpUtility.HtmlEncode(.ProspectNo))
                    stbTemp.Replace("%CustName%", Web.HttpUtility.HtmlEncode(.ProspectName))
                    With .PostalAddress
                        sCust = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
                    End With
                    stbTemp.Replace("%Contact%", Web.HttpUtility.HtmlEncode(.PostalContactPerson))
                End With
            Else
                With _typSalesOrder.Customer
                    ' Replace the variables with the values
                    '--------------------------------------
                    stbTemp.Replace("%CustNo%", Web.HttpUtility.HtmlEncode(.DebtorNo))
                    stbTemp.Replace("%CustName%", Web.HttpUtility.HtmlEncode(.DebtorName))
                    With .PostalAddress
                        sCust = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
                    End With
                    stbTemp.Replace("%Contact%", Web.HttpUtility.HtmlEncode(.PostalContactPerson))
                End With
            End If
            stbTemp.Replace("%CustDetails%", Web.HttpUtility.HtmlEncode(sCust))

            stbTemp.Replace("%DestCode%", Web.HttpUtility.HtmlEncode(_sDestCode))
            stbTemp.Replace("%DelName%", Web.HttpUtility.HtmlEncode(_typSalesOrder.DestinationName))
            stbTemp.Replace("%DelDetails%", Web.HttpUtility.HtmlEncode(sDelivery))

            ' Order number and back order number are joined with a hyphen, so 5012 and 2 give
            ' 5012-2.
            stbTemp.Replace("%OrderNo%", Web.HttpUtility.HtmlEncode(_typSalesOrder.OrderNo & "-" & _typSalesOrder.BackOrderNo))

            ' Dates use the DATE_Short format of the language processor; PrintDate is the date the
            ' header is built.
            stbTemp.Replace("%PrintDate%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Today, "DATE_Short")))
            stbTemp.Replace("%OrderDate%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.OrderDate, "DATE_Short")))
            stbTemp.Replace("%Instructions%", Web.HttpUtility.HtmlEncode(_typSalesOrder.Instructions))

            stbTemp.Replace("%Reference%", Web.HttpUtility.HtmlEncode(_typSalesOrder.Reference))
            stbTemp.Replace("%CustRef%", Web.HttpUtility.HtmlEncode(_typSalesOrder.CustomerReference))
            stbTemp.Replace("%DelArea%", Web.HttpUtility.HtmlEncode(sDelArea))
            stbTemp.Replace("%DelRun%", Web.HttpUtility.HtmlEncode(sDelRun))
            stbTemp.Replace("%DelDate%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.DeliveryDate, "DATE_Short")))
            clsBin.GetDetails(_typSalesOrder.DispatchBinID, sBin, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            stbTemp.Replace("%PickTo%", Web.HttpUtility.HtmlEncode(sBin))

            ' The carrier row is read by ID twice, by code for %Carrier% and by description for
            ' %CarrierName%.
            sCarrier = typConnection.prmParameters.GetParamID("CARRIER", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchID, _typSalesOrder.CarrierID, LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchCode)
            stbTemp.Replace("%Carrier%", Web.HttpUtility.HtmlEncode(sCarrier))

            sCarrierName = typConnection.prmParameters.GetParamID("CARRIER", LANTAVIA.Enums.SearchParam_Types.AbsoluteMatchID, _typSalesOrder.CarrierID, LANTAVIA.Enums.SearchParam_SortByTypes.AbsoluteMatchDescription)
            stbTemp.Replace("%CarrierName%", Web.HttpUtility.HtmlEncode(sCarrierName))

            stbTemp.Replace("%ConsignRef%", Web.HttpUtility.HtmlEncode(_typSalesOrder.ConsignmentReference))
            clsUser.GetDetails(_typSalesOrder.EnteredByID, "", sEnteredBy, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            stbTemp.Replace("%EnteredByName%", Web.HttpUtility.HtmlEncode(sEnteredBy))
            stbTemp.Replace("%Warehouse%", Web.HttpUtility.HtmlEncode(_typWarehouse.Description))
            ' The default email is looked up by CustomerID, also for prospect orders.
            typEmail = clsEmail.GetDefaultEmail(LANTAVIA.Enums.ReferenceType.Debtor, _typSalesOrder.CustomerID, typConnection)
            stbTemp.Replace("%CustomerEmail%", Web.HttpUtility.HtmlEncode(typEmail.EmailAddress))

            sReturn = stbTemp.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' On any error the empty string is returned, so pages carry no header but pagination still
        ' runs.
        Return sReturn

    End Function

    ''' <summary>
    ''' Returns the footer for the current page and, through iSectionHeight, its height. While more
    ''' pages follow it uses DD_PageFooter, falling back to PageFooter when that template is missing
    ''' or blank; on the last page it uses DocumentFooter.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim sReturn As String = ""
        Try

            Dim stbTemp As New Text.StringBuilder
            Dim sSectionHTML As String

            sSectionHTML = ""


            If _bMoreToCome Then
                sSectionHTML = GetReportXML("DD_PageFooter", iSectionHeight, typConnection)
                If sSectionHTML = "" Then
                    sSectionHTML = GetReportXML("PageFooter", iSectionHeight, typConnection)
                End If
            Else
                sSectionHTML = GetReportXML("DocumentFooter", iSectionHeight, typConnection)
            End If

            stbTemp.Append(sSectionHTML)

            stbTemp.Replace("%Continued%", Web.HttpUtility.HtmlEncode(_sContinued))

            ' Uses TextField4 of the first message row; with no message rows the token is removed.
            If typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = LANTAVIA.Enums.TrueFalseErrorType.False Then
                stbTemp.Replace("%InvMessage%", Web.HttpUtility.HtmlEncode(_dtsMessages.Tables(0).Rows(0).Item("TextField4").ToString))
            Else
                stbTemp.Replace("%InvMessage%", "")
            End If

            stbTemp.Replace("%Terms%", Web.HttpUtility.HtmlEncode(_sTerms))
            stbTemp.Replace("%TermsDesc%", Web.HttpUtility.HtmlEncode(_sTermsDesc))

            stbTemp.Replace("%SubTotal%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.SubTotal, "Currency")))
            stbTemp.Replace("%TotalExtras%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalExtraCharges, "Currency")))
            stbTemp.Replace("%TotalTax%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.Tax, "Currency")))
            stbTemp.Replace("%TotalAmount%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalAmount, "Currency")))
            ' Deposit is the receipts total and balance is the order total minus it, so a total of
            ' 1100 with 400 received leaves 700.
            stbTemp.Replace("%DepositReceived%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(_decTotalPaymentsReceived), "Currency")))
            stbTemp.Replace("%BalanceOutstanding%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalAmount - CDbl(_decTotalPaymentsReceived), "Currency")))
            stbTemp.Replace("%Reference%", Web.HttpUtility.HtmlEncode(_typSalesOrder.Reference))

            _decCurTotal += _typSalesOrder.TotalAmount

            sReturn = stbTemp.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Fills the space iAvailable with line rows from _iLineCounter onward, returns their markup
    ''' and adds the height used to iSectionHeight. Each line is a LineDetail row, an optional
    ''' customer product row and optional notes. A line whose description does not fit is left whole
    ''' for the next page, while a line whose notes or customer row overflow is marked continued so
    ''' the next page repeats it. Heights come from measuring wrapped text on a DevExpress printing
    ''' graphics in millimetres.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String

        Dim iLineHeight As Integer
        Dim iLineNoteHeight As Integer


        Dim sReturn As String = ""
        Try

            Dim stbSection As New Text.StringBuilder
            Dim sSectionHTML As String
            Dim sNotesFormat As String
            Dim sNotes As String = ""
            Dim dHeight As Double
            Dim dTempHeight As Double
            Dim iCharLoop As Integer

            Dim dQtyOrdered As Decimal
            Dim dQtyShipped As Decimal
            Dim dQtyBackOrdered As Decimal
            Dim dPackSize As Decimal
            Dim sQtyOrderedWithPackSize As String = ""
            sSectionHTML = ""
            sNotesFormat = ""

            ' determine the formats of the line and note
            Dim yLinePosition As Integer
            Dim szLineDetail As SizeF
            Dim szNote As SizeF

            ' A separate PrintingSystem supplies a graphics object used only for text measurement;
            ' it is disposed at the end.
            Dim psMeasure As New PrintingSystem()
            Dim dgMeasure As BrickGraphics = psMeasure.Graph
            dgMeasure.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter
            ' Default fonts and widths, 72 for the description and 180 for notes, apply unless the
            ' templates override them through FONT-SIZE and WIDTH attributes.
            Dim fntLineDetail As Font = New Font("Arial", 10, FontStyle.Regular)
            Dim fntNote As Font = New Font("Arial", 10, FontStyle.Regular)


            Dim dProdDescTextWidth As Double = 72

            Dim dNoteTextWidth As Double = 180

            yLinePosition = _iCurrPageHeight

            ' Templates and base heights are read once per page; iLineHeight is the height of one
            ' description row and the least space any line needs.
            sSectionHTML = GetReportXML("LineDetail", iLineHeight, typConnection)
            sNotesFormat = GetReportXML("LineNotes", iLineNoteHeight, typConnection)

            PopulateSalesLineAttributes(sSectionHTML, fntLineDetail, dProdDescTextWidth, "%Description%")
            PopulateSalesLineAttributes(sNotesFormat, fntNote, dNoteTextWidth, "%LineNotes%")


            ' With the field as loop variable, Exit For leaves it on the current line, and a full
            ' run leaves it at the row count so no further page is started.
            For _iLineCounter = _iLineCounter To _dtsOrderLines.Tables(0).Rows.Count - 1

                ' Not even one row height left: stop and carry this line to the next page.
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    Exit For
                End If


                With _dtsOrderLines.Tables(0).Rows(_iLineCounter)

                    ' Val of the text form turns null or empty quantities into zero instead of
                    ' failing the conversion.
                    dQtyOrdered = CDec(Val(.Item("QtyOrdered").ToString))
                    dQtyShipped = CDec(Val(.Item("QtyShipped").ToString))
                    dQtyBackOrdered = CDec(Val(.Item("BackOrderQty").ToString))
                    dPackSize = CDec(Val(.Item("PackSize").ToString))
                    sQtyOrderedWithPackSize = ""

                    ' A pack size of zero skips the pack text and avoids dividing by zero; 24
                    ' ordered in packs of 6 with UOM EA gives the rounded 24 / 6 followed by x 6
                    ' EA.
                    If dPackSize <> 0 Then
                        sQtyOrderedWithPackSize = gcmlFunction.RoundNumber(dQtyOrdered / dPackSize, -1) & " x "
                        sQtyOrderedWithPackSize &= dPackSize & " " & .Item("ProductUOMCode").ToString
                    End If
                    ' make sure that the created line and information for the line will fit on the page
                    dHeight = 0
                    iCharLoop = 0

                    sNotes = .Item("ProductDesc").ToString

                    ' The first wrapped row counts a full iLineHeight and each further row 3, so a
                    ' description wrapping to three rows with a line height of 6 needs 6 + 3 + 3 =
                    ' 12. The loop ends when iCharLoop reaches the end of the text or a page break
                    ' is flagged.
                    Do While iCharLoop < sNotes.Length And Not _bMoreToCome
                        If dHeight = 0 Then
                            dHeight += iLineHeight
                        Else
                            dHeight += 3
                        End If

                        dTempHeight = dHeight
                        Print_Preview.PrintPreview_CommonFunction.GetWrapText(szLineDetail, sNotes, dProdDescTextWidth, dTempHeight, dgMeasure, fntLineDetail, iCharLoop)

                        ' If text remains but the next row would leave less than a line height,
                        ' the whole line is deferred: Exit For leaves before any part of it is
                        ' appended.
                        If iCharLoop < sNotes.Length Then
                            If iAvailable - dHeight < iLineHeight Then
                                _bMoreToCome = True
                                Exit For
                            End If
                        End If
                    Loop


                    ' Replace below runs on the whole builder; rows appended earlier already had
                    ' their tokens replaced, so only the row just appended changes.
                    stbSection.Append(sSectionHTML)

                    ' %LineY1% is the row's top and %LineY2% its bottom minus 2, so a top of 60
                    ' and a height of 12 give 70.
                    stbSection.Replace("%LineY1%", yLinePosition)

                    ' populate the replacement variables
                    stbSection.Replace("%LineNo%", Web.HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                    stbSection.Replace("%Product%", Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbSection.Replace("%Description%", Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                    stbSection.Replace("%ProductShortDes%", Web.HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString))
                    stbSection.Replace("%QtyShipped%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(dQtyShipped), clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                    stbSection.Replace("%QtyBackOrdered%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(dQtyBackOrdered), clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                    stbSection.Replace("%QtyTotal%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(dQtyOrdered), clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                    stbSection.Replace("%UOM%", Web.HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))

                    stbSection.Replace("%UnitPrice%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("UnitPrice").ToString), "Currency")))
                    stbSection.Replace("%PricePreDiscount%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("SystemPrice").ToString), "Currency")))
                    stbSection.Replace("%UnitPriceDiscount%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("UnitPriceDiscPerc").ToString), "Currency")))
                    stbSection.Replace("%Discount%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("DiscountAmount").ToString), "Currency")))
                    stbSection.Replace("%Tax%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("Tax").ToString), "Currency")))
                    stbSection.Replace("%Extension%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("LineTotal").ToString), "Currency")))

                    stbSection.Replace("%LineTotal%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("LineTotal").ToString), "Currency")))
                    stbSection.Replace("%LineExtension%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("LineExtension").ToString), "Currency")))


                    stbSection.Replace("%LineY2%", CDbl(yLinePosition + dHeight - 2))
                    stbSection.Replace("%LineHeight%", dHeight)

                    ' On a repeated continued row both quantity tokens show the continued label
                    ' instead of numbers.
                    If _bLineContinued Then
                        stbSection.Replace("%QtyOrdered%", Web.HttpUtility.HtmlEncode(_sContinued))
                        stbSection.Replace("%QtyOrd%", Web.HttpUtility.HtmlEncode(_sContinued))
                    Else
                        stbSection.Replace("%QtyOrdered%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(dQtyOrdered), clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                        stbSection.Replace("%QtyOrd%", Web.HttpUtility.HtmlEncode(sQtyOrderedWithPackSize))
                    End If


                    ' Advance the position and shrink the space by the row's height before placing
                    ' the customer product row under it.
                    iSectionHeight += dHeight
                    yLinePosition += dHeight
                    iAvailable -= dHeight

                    ' show the customer product detail section for the line
                    Dim iLineExtraSectionHeight As Integer = 0
                    ' If that row does not fit, GetLineCustProdDetail sets both flags and returns
                    ' nothing, and the line is repeated on the next page.
                    stbSection.Append(GetLineCustProdDetail(iAvailable, yLinePosition, iLineExtraSectionHeight, typConnection))
                    iSectionHeight += iLineExtraSectionHeight
                    yLinePosition += iLineExtraSectionHeight
                    iAvailable -= iLineExtraSectionHeight
                    If _bMoreToCome Then Exit For


                    ' A continued line prints its leftover notes, otherwise the line's Comment;
                    ' clearing _sRemainingNotes right after means leftovers are used only once.
                    If _bLineContinued And Not _sRemainingNotes = "" Then
                        sNotes = _sRemainingNotes
                    Else
                        sNotes = _dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("Comment").ToString
                    End If
                    _sRemainingNotes = ""

                    If Not sNotes = "" Then
                        ' No room for even one note row: keep all notes for the next page and mark
                        ' the line continued.
                        If iAvailable < iLineNoteHeight Then
                            _sRemainingNotes = sNotes
                            _bMoreToCome = True
                            _bLineContinued = True
                            Exit For
                        End If

                        dHeight = 0
                        iCharLoop = 0
                        ' Same wrap measurement as the description, with the note font, note width
                        ' and note base height.
                        Do While iCharLoop < sNotes.Length And Not _bMoreToCome

                            If dHeight = 0 Then
                                dHeight += iLineNoteHeight
                            Else
                                dHeight += 3
                            End If

                            dTempHeight = dHeight
                            Print_Preview.PrintPreview_CommonFunction.GetWrapText(szNote, sNotes, dNoteTextWidth, dTempHeight, dgMeasure, fntNote, iCharLoop)


                            If iCharLoop < sNotes.Length Then
                                ' On overflow the notes are split at iCharLoop into the part
                                ' printed here and the remainder carried to the next page.
                                If iAvailable - dHeight < iLineHeight Then
                                    _sRemainingNotes = sNotes.Substring(iCharLoop)
                                    sNotes = sNotes.Substring(0, iCharLoop)
                                    _bLineContinued = True
                                    _bMoreToCome = True
                                    Exit Do
                                End If
                            End If
                        Loop

                        ' Now add the notes
                        stbSection.Append(sNotesFormat)

                        stbSection.Replace("%LineY1%", yLinePosition)
                        stbSection.Replace("%LineHeight%", dHeight)
                        stbSection.Replace("%LineNotes%", Web.HttpUtility.HtmlEncode(sNotes))

                        iSectionHeight += dHeight
                        yLinePosition += dHeight
                        iAvailable -= dHeight
                        If _bMoreToCome Then Exit For

                    End If


                    ' The line finished completely, so the next line is not treated as continued.
                    _bLineContinued = False

                    If _bMoreToCome Then Exit For
                End With
            Next _iLineCounter

            ' Measurement objects are released once this page's lines are done.
            fntLineDetail.Dispose()
            fntNote.Dispose()
            psMeasure.Dispose()

            sReturn = stbSection.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Reads font size and width overrides for one token from a template. The template is
    ''' uppercased and wrapped in a LINES root so it parses as one XML document and attribute names
    ''' match FONT-SIZE and WIDTH; only top-level elements whose whole text equals the token count.
    ''' An element with WIDTH 90 and FONT-SIZE 8 around %Description% sets width 90 and Arial 8.
    ''' Parse errors are ignored and the passed defaults stay.
    ''' </summary>
    Private Sub PopulateSalesLineAttributes(sSalesOrderLine As String, ByRef fntFont As Font, ByRef dWidth As Double, sValueText As String)

        Try
            ' External resources are not resolved while parsing the template.
            Dim xmlDoc = New System.Xml.XmlDocument() With {.XmlResolver = Nothing}
            Dim iFontSize As Integer
            xmlDoc.LoadXml("<LINES>" & sSalesOrderLine.ToUpper & "</LINES>")

            For Each xmlNode As System.Xml.XmlNode In xmlDoc.ChildNodes(0).ChildNodes
                If xmlNode.InnerText = sValueText.ToUpper Then
                    If Not xmlNode.Attributes("FONT-SIZE") Is Nothing Then
                        iFontSize = Val(xmlNode.Attributes("FONT-SIZE").Value)
                        ' The old font is disposed before the caller's variable, passed by
                        ' reference, receives the new one.
                        fntFont.Dispose()
                        fntFont = New Font("Arial", iFontSize, FontStyle.Regular)
                    End If
                    If Not xmlNode.Attributes("WIDTH") Is Nothing Then
                        dWidth = Val(xmlNode.Attributes("WIDTH").Value)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the optional customer product row at y position iHeight and adds its height to
    ''' iSectionHeight. The text joins customer product code and description: ABC and Widget give
    ''' (ABC - Widget), ABC alone gives (ABC). When both are blank nothing is returned and no space
    ''' is used, before any fit check.
    ''' </summary>
    Private Function GetLineCustProdDetail(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String

        Dim iLineHeight As Integer

        Dim sReturn As String = ""

        Try
            Dim stbTemp As New Text.StringBuilder
            Dim sSectionHTML As String
            Dim sCustProdDesc As String = ""
            Dim sProdDesc As String = ""

            Dim sCustProdCode As String = ""

            sSectionHTML = GetReportXML("LineCustProdDetail", iLineHeight, typConnection)

            ' check the fields to ensure that there is something worth printing
            With _dtsOrderLines.Tables(0).Rows(_iLineCounter)

                sCustProdCode = .Item("CustProdCode").ToString
                sProdDesc = .Item("CustProdDesc").ToString

                sCustProdDesc = sCustProdCode

                If sCustProdDesc.Trim <> "" And sProdDesc.Trim <> "" Then
                    sCustProdDesc &= " - "
                End If

                sCustProdDesc &= sProdDesc

                If sCustProdDesc.Trim = "" Then
                    Return sReturn
                Else
                    sCustProdDesc = "(" & sCustProdDesc & ")"
                End If

            End With

            ' make sure that the created line and notes will fit on the page
            If iAvailable < iLineHeight Then
                ' Flags both so GetLines stops and the next page repeats the line together with
                ' this row.
                _bMoreToCome = True
                _bLineContinued = True
                Return sReturn
            End If

            stbTemp.Append(sSectionHTML)

            stbTemp.Replace("%LineY1%", iHeight)
            stbTemp.Replace("%CustProdDesc%", Web.HttpUtility.HtmlEncode(sCustProdDesc))

            iSectionHeight += iLineHeight

            sReturn = stbTemp.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Estimates wrapped height for text in 9 point Arial at a width of 170, adding 4 per row, so
    ''' text wrapping to two rows gives 8. Empty text, or _bMoreToCome already set, gives 0.
    ''' </summary>
    Private Function GetTextHeight(sText As String, iWidth As Integer, typConnection As IConnectionVars) As Integer
        Dim iHeight As Double
        Dim dTempHeight As Double
        Dim iCharLoop As Integer

        Try
            Dim szText As SizeF
            Dim dgMeasure As BrickGraphics = New PrintingSystem().Graph
            dgMeasure.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter
            Dim fntTemp As Font = New Font("Arial", 9, FontStyle.Regular)
            Dim dWidth As Double = 170

            Do While iCharLoop < sText.Length And Not _bMoreToCome
                iHeight += 4
                dTempHeight = iHeight
                Print_Preview.PrintPreview_CommonFunction.GetWrapText(szText, sText, dWidth, dTempHeight, dgMeasure, fntTemp, iCharLoop)
                If iCharLoop >= sText.Length Then Exit Do
            Loop
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return CInt(iHeight)
    End Function

    ''' <summary>
    ''' Looks up a section template by code in the shared table, returning its TextField4 markup
    ''' with NumField1 as section height and NumField2 as page height. For an unknown code it
    ''' returns an empty string and leaves both ByRef values unchanged; if the table was never
    ''' loaded the lookup fails and is reported.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer, typConnection As IConnectionVars, Optional ByRef iPageHeight As Integer = 0) As String
        Dim sReturn As String = ""
        Dim typParam As cls_Param

        Try
            typParam = _hstCustOrderFormats.Item(sReportName)
            If Not typParam Is Nothing Then
                sReturn = typParam.TextField4
                iSectionHeight = typParam.NumField1
                iPageHeight = typParam.NumField2
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function


End Class
