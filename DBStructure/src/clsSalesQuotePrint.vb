' Builds a printable sales quote from XML layout templates stored as SALES_QUOTE_PRINT_FORMAT
' parameters, filling placeholder tokens with quote, customer, company and line data and splitting
' the result into page strings. The constructor loads the quote and its related records and
' refreshes the shared caches of templates, messages and translated labels. PrintDocument then
' builds the header and footer and repeatedly calls GetLines and GetExtraCharges, which resume
' from instance counters so each page continues where the previous one stopped. Finished pages get
' their page numbers and images are gathered. The quote is then flagged as printed and the pages
' go to the preview, a printer or a PDF. The shared entry points create an instance, print and
' dispose it, and the batch entry point joins several quotes into one print job.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports Print_Preview
Imports System.Drawing.Printing
Imports System.Text

''' <summary>
''' PrintDocument does not reset _iPageNumber or _iLineCounter, so a second call on the same
''' instance would carry on from the end of the first run; every public entry point creates a fresh
''' instance per quote.
''' </summary>
Public Class clsSalesQuotePrint
	Implements IDisposable

	''' <summary>
	''' Shared cache of cls_Param format rows keyed by their Code, such as DocumentHeader or
	''' LineDetail, rebuilt by LoadFormats. Dispose sets it to Nothing, which sends the next
	''' constructor down the full reload path.
	''' </summary>
	Private Shared _hstPrintFormats As Hashtable
	''' <summary>
	''' Newest LastUpdated among the loaded format rows, passed to IsUpdatedSince to decide whether
	''' the cached formats must be reloaded.
	''' </summary>
	Private Shared _dteLastUpdated As Date

	''' <summary>
	''' The first row's TextField4 supplies %InvMessage% in the footer; loaded only on the full
	''' reload path in the constructor.
	''' </summary>
	Private Shared _dtsMessages As DataSet
	''' <summary>
	''' The first row's TextField4 supplies %GenericLineMessage% in the footer; loaded together with
	''' _dtsMessages.
	''' </summary>
	Private Shared _dtsGenericMessages As DataSet

	''' <summary>
	''' Compared with sysInfo.CurrentLanguageID in the constructor; a mismatch forces the formats,
	''' messages and translated labels to be reloaded.
	''' </summary>
	Private Shared _lCurrentLanguageID As Object
	''' <summary>
	''' _sReprint through _sInvoiceRef are translated labels read from TRANSLATIONS on the full
	''' reload path and then reused by every later instance.
	''' </summary>
	Private Shared _sReprint As String
	Private Shared _sDocumentTitle As String
	''' <summary>
	''' Looked up only while it is zero, since comparing a Long with Nothing in Visual Basic
	''' compares it with 0.
	''' </summary>
	Private Shared _lCreditNoteTypeID As Long
	Private Shared _sCreditNo As String
	Private Shared _sSalesQuote As String
	Private Shared _sIntOrderNo As String
	Private Shared _sInvoiceRef As String
	''' <summary>
	''' Shared cache of TAX parameters keyed by TaxID, filled on demand by GetLines and recreated
	''' empty on every full reload.
	''' </summary>
	Private Shared _hstTax As Hashtable

	''' <summary>
	''' Text of the page being built; PrintDocument moves it into _sPages and starts a new builder
	''' whenever another page begins.
	''' </summary>
	Private _stbCurrentPage As New StringBuilder
	Private _sPages() As String
	''' <summary>
	''' Number of pages started so far; while it is 0 there is no finished page to store.
	''' </summary>
	Private _iPageNumber As Integer
	''' <summary>
	''' _iLineCounter, _iBatchLineCounter and _iExtraChargesLineCounter are used directly as For
	''' loop variables, so they keep their position between calls and the next page resumes at the
	''' row where the previous page ran out of room.
	''' </summary>
	Private _iLineCounter As Integer
	Private _iBatchLineCounter As Integer
	Private _iExtraChargesLineCounter As Integer
	''' <summary>
	''' Shared, so a page height read from the DocumentHeader format stays in effect for later
	''' instances; header, footer and body heights are subtracted from it to find room for rows.
	''' </summary>
	Private Shared _dPageHeight As Double = 297
	''' <summary>
	''' Set by any section that runs out of room. PrintDocument clears it at the start of each page
	''' and starts another page while it is True, and GetFooter shows the continuation label instead
	''' of totals while it is set.
	''' </summary>
	Private _bMoreToCome As Boolean
	''' <summary>
	''' True when the current sales order line was split across a page, so the next page skips its
	''' detail row and carries on with what was left.
	''' </summary>
	Private _bLineContinued As Boolean
	''' <summary>
	''' Running vertical position on the current page: the header height and then the body heights
	''' are added, and the row sections start their %LineY1% values from it.
	''' </summary>
	Private _iCurrPageHeight As Integer
	Private _typCustAddress As New cls_Address
	Private _typDestAddress As New cls_Address
	Private _hstImages As New Hashtable
	Private _typCompanyInfo As cls_CompanyInfo
	Private _sTerms As String
	Private _typDebtor As New cls_Debtor
	''' <summary>
	''' Note text of a split line that did not fit on the previous page.
	''' </summary>
	Private _sRemainingNotes As String
	''' <summary>
	''' Delivery date, or the despatch date when no delivery date is set.
	''' </summary>
	Private _dteDateWanted As Date
	Private _typSalesOrder As cls_SalesOrder
	Private _typEmployee As cls_Employee
	''' <summary>
	''' Label shown in place of the footer totals on every page except the last.
	''' </summary>
	Private _sContinue As String = ""
	''' <summary>
	''' Shared map from product ID to the customer's own product code and description, rebuilt by
	''' LoadCustomerProductDescription.
	''' </summary>
	Private Shared _hstCustProdDesc As New Hashtable


#Region "Public Subroutines and Event Handlers"

	''' <summary>
	''' Shows a preview, or prints with pstPrinterSettings when they are given, if no PDF folder is
	''' passed; otherwise writes a PDF. The folder and file name are joined without adding a
	''' separator, so the folder must carry its own trailing separator. Errors go to the handler
	''' rather than to the caller.
	''' </summary>
	Public Shared Sub PrintQuote(ByVal lQuoteID As Long, typConnection As IConnectionVars, Optional ByVal typSalesOrderQuote As cls_SalesOrder = Nothing, Optional ByVal pstPrinterSettings As PrinterSettings = Nothing, Optional ByVal sPdfOutputFolder As String = "", Optional ByVal sFilename As String = "")
		Try
			Dim prnEngine As New clsSalesQuotePrint(lQuoteID, typConnection, typSalesOrderQuote)
			If sPdfOutputFolder = "" Then
                prnEngine.PrintDocument(True, typConnection, pstPrinterSettings, "")
            Else
                Dim sPDFPath As String = sPdfOutputFolder & sFilename
				prnEngine.PrintDocument(True, typConnection, Nothing, sPDFPath)
			End If
			' Dispose also clears the shared format cache, so the next quote printed reloads its
			' formats, messages and labels.
			prnEngine.Dispose()
            prnEngine = Nothing
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Renders each quote without output, concatenates all their pages and sends them to the
	''' printer as one job, updating the progress bar and label after each quote. Each quote keeps
	''' its own page numbering, because PrintDocument fills %PageNo% and %NumPages% per quote before
	''' returning.
	''' </summary>
	Public Shared Sub PrintBatchQuote(ByVal lQuoteIDs() As Long, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As IConnectionVars)
		Try
            Dim prnEngine As clsSalesQuotePrint = Nothing
            Dim hstImages As New Hashtable
            ' sPages(-1) declares an empty array, so the first quote's pages are copied in from
            ' index 0.
            Dim sPages(-1) As String
            prgProgress.Value = 0
            prgProgress.Maximum = lQuoteIDs.Length
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & lQuoteIDs.Length
            For i = 0 To lQuoteIDs.Length - 1
                prnEngine = New clsSalesQuotePrint(lQuoteIDs(i), typConnection)
                ' Passing False with no printer settings and no PDF path makes PrintDocument only
                ' build and return the pages; it still flags the quote as printed.
                Dim sNewPages() As String = prnEngine.PrintDocument(False, typConnection)
                ' Images from every quote are merged into one table; a key that appears in several
                ' quotes keeps the later quote's image.
                For Each objKey As Object In prnEngine.Images.Keys
                    hstImages(objKey) = prnEngine.Images(objKey)
                Next
                Dim iCount As Integer = sPages.Length
                ' The new upper bound is the old length plus the new count minus one. Example: 3
                ' pages held and 2 new ones give an upper bound of 4, a length of 5, and the new
                ' pages land at indexes 3 and 4. An empty sNewPages leaves the size unchanged.
                ReDim Preserve sPages(sPages.Length + (sNewPages.Length - 1))
                For j As Integer = 0 To sNewPages.Length - 1
                    sPages(iCount + j) = sNewPages(j)
                Next
                prgProgress.Increment(1)
                lblProgress.Text = (i + 1) & " / " & lQuoteIDs.Length
                ' Lets the form repaint the progress bar and label while this loop keeps the UI
                ' thread busy.
                Application.DoEvents()
            Next
            prgProgress.Value = prgProgress.Maximum
            ' Nothing is sent to the printer when no quote produced any page.
            If sPages.Length > 0 Then
                Dim pvwNewPreview As New PrintPreview(False)
                pvwNewPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, hstImages, True)
            End If
            If prnEngine IsNot Nothing Then prnEngine.Dispose()
            prnEngine = Nothing
        Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region

#Region "Public Functions"

	''' <summary>
	''' Writes the quote to sPdfOutputFolder &amp; sFilename and returns True only when at least one
	''' page came back; an exception that reaches this method leaves the result False.
	''' </summary>
	Public Shared Function PrintQuoteToPDF(ByVal lQuoteID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As IConnectionVars, Optional ByVal typSalesOrderQuote As cls_SalesOrder = Nothing) As Boolean
		Dim blnSuccess As Boolean
        Try
            Dim prnEngine As New clsSalesQuotePrint(lQuoteID, typConnection, typSalesOrderQuote)
            Dim sPages() As String = prnEngine.PrintDocument(True, typConnection, Nothing, sPdfOutputFolder & sFilename)
            If sPages.Length > 0 Then
                blnSuccess = True
            End If
            prnEngine.Dispose()
        Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return blnSuccess
	End Function

#End Region

#Region " Private Functions and Events "

	''' <summary>
	''' Reads every SALES_QUOTE_PRINT_FORMAT row into a new _hstPrintFormats keyed by Code and
	''' records the newest LastUpdated. An empty dataset replaces nothing, so an earlier cache
	''' stays; with no cache at all, GetReportXML returns empty templates.
	''' </summary>
	Private Sub LoadFormats(ByVal typConnection As IConnectionVars)
		Try
			Dim dtsPrintFormats As DataSet
			dtsPrintFormats = typConnection.prmParameters.GetParamDataset("SALES_QUOTE_PRINT_FORMAT", True, False)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPrintFormats)
				Case TrueFalseErrorType.Error_Occured : typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.IsFalse
					' A new table replaces the old one, so codes removed from the parameters also
					' disappear from the cache.
					_hstPrintFormats = New Hashtable
					Dim prmFormat As cls_Param
					For i As Integer = 0 To dtsPrintFormats.Tables(0).Rows.Count - 1
						prmFormat = typConnection.prmParameters.PopulateParam(dtsPrintFormats, i)
						' Rows with a repeated Code overwrite the earlier entry, so the last row
						' read wins.
						_hstPrintFormats(dtsPrintFormats.Tables(0).Rows(i)("Code")) = prmFormat
					Next
					Dim dvwList As DataView = New DataView(dtsPrintFormats.Tables(0))
					' Sorting descending puts the most recent change in the first row; with rows
					' stamped T1 earlier than T2 the cache records T2, and a later edit to any row
					' makes IsUpdatedSince report a change.
					dvwList.Sort = "LastUpdated DESC"
					_dteLastUpdated = CDate(dvwList(0)("LastUpdated"))
					dvwList = Nothing
			End Select
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region

#Region "Constructors and Destructors"

    ''' <summary>
    ''' Loads the quote, or uses the supplied order's Clone, together with its employee, company,
    ''' addresses, debtor and trading terms, and refreshes the shared caches so PrintDocument can
    ''' run with no further setup. A failure is reported through the handler and leaves the fields
    ''' after it unset.
    ''' </summary>
    Public Sub New(ByVal lQuoteID As Long, typConnection As IConnectionVars, Optional ByVal typSalesOrderQuote As cls_SalesOrder = Nothing)
        Try
            If typSalesOrderQuote Is Nothing Then
                ' Without a supplied order, the header, its lines and its extra charges are read
                ' from the quote tables; GetSalesOrderExtraCharges fills the charges onto
                ' _typSalesOrder itself.
                _typSalesOrder = clsSalesOrder_Quote.GetSalesOrder(lQuoteID, typConnection, False)
                _typSalesOrder.SalesOrderLines = clsSalesOrderLine_Quote.GetSalesOrderLines(lQuoteID, typConnection)
                clsSalesOrderExtraCharge_Quote.GetSalesOrderExtraCharges(_typSalesOrder, typConnection)
            Else
                _typSalesOrder = typSalesOrderQuote.Clone
            End If

            _typEmployee = clsEmployee.GetEmployee(_typSalesOrder.EmployeeID, typConnection)
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            clsAddress.GetAddress(typConnection, _typSalesOrder.Customer.PostalAddressID, _typCustAddress)
            clsAddress.GetAddress(typConnection, _typSalesOrder.DestinationAddressID, _typDestAddress)

            _typDebtor = clsDebtor.GetDebtor(_typSalesOrder.CustomerID, typConnection, True, False)
            ' Trading terms text for the debtor's TermsID, written later to %Terms% in the footer.
            _sTerms = typConnection.prmParameters.GetParamID("TRADING_TERMS", SearchParam_Types.ID, _typDebtor.TermsID, SearchParam_SortByTypes.Code)
            _dteDateWanted = _typSalesOrder.DeliveryDate
            ' A Date whose Year is 1 is the default value, meaning no delivery date was set.
            If _dteDateWanted.Year = 1 Then _dteDateWanted = _typSalesOrder.DespatchDate

            ' Full reload when no formats are cached yet or the cached language differs from the
            ' current one; this path also refreshes the messages, the translated labels and the
            ' tax cache.
            If _hstPrintFormats Is Nothing Or _lCurrentLanguageID <> sysInfo.CurrentLanguageID Then
                LoadFormats(typConnection)

                ' Errors from the message lookups are reported but not thrown; GetFooter tests the
                ' datasets again and writes blank messages when they are empty.
                _dtsMessages = typConnection.prmParameters.GetParamDataset("INVOICE_MESSAGE", True, True)
                If typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = TrueFalseErrorType.Error_Occured Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _dtsGenericMessages = typConnection.prmParameters.GetParamDataset("GENERIC_LINE_MESSAGE", True, True)
                If typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = TrueFalseErrorType.Error_Occured Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _sReprint = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "Reprint", SearchParam_SortByTypes.Description)
                _sDocumentTitle = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "Quotation", SearchParam_SortByTypes.Description)
                _sCreditNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "Credit No", SearchParam_SortByTypes.Description)
                _sSalesQuote = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "SALES_QUOTE", SearchParam_SortByTypes.Description)
                _sIntOrderNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "Int. Order No", SearchParam_SortByTypes.Description)
                _sInvoiceRef = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "Invoice Ref", SearchParam_SortByTypes.Description)
                _sContinue = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "(Cont.)", SearchParam_SortByTypes.Description)
                _hstTax = New Hashtable
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "SALES_QUOTE_PRINT_FORMAT", typConnection) Then
                LoadFormats(typConnection)
            End If

            ' Val turns a non-numeric parameter value into 0, in which case the lookup runs again
            ' for the next instance.
            If _lCreditNoteTypeID = Nothing Then _lCreditNoteTypeID = CLng(Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.Key, 2, SearchParam_SortByTypes.TRANSTYPE)))

        Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
    End Sub

#End Region

	''' <summary>
	''' Builds all pages, numbers them, gathers images, flags the quote printed and sends the pages
	''' to one output: a PDF when sPDFPath is set, the preview when bPreview is True and no printer
	''' settings are given, or the printer when settings are given. With none of these the pages are
	''' only returned, which is how the batch print collects them. The array is returned even after
	''' an error, holding whatever was built.
	''' </summary>
	Private Function PrintDocument(ByVal bPreview As Boolean, typConnection As IConnectionVars, Optional ByVal pstPrinterSettings As PrinterSettings = Nothing, Optional ByVal sPDFPath As String = "") As String()
		Dim iBodyHeight As Integer
		Dim iHeaderHeight As Integer
		Dim iFooterHeight As Integer
		Try
			Dim sHeader As String = ""
			_sPages = New String() {}
            ' The header is built once and reused on every page; its %PageNo% and %NumPages%
            ' tokens are left for the final pass. GetHeader may also replace the shared page
            ' height.
            sHeader = GetHeader(iHeaderHeight, typConnection)
            ' This first call only obtains the footer height; its text is discarded, and the real
            ' footer is built per page once _bMoreToCome is known.
            GetFooter(iFooterHeight, typConnection)

            _bMoreToCome = True
			' Each pass builds one page. Sections set _bMoreToCome when they run out of room,
			' which both makes the footer show the continuation label and brings another pass.
			Do While _bMoreToCome = True
				_bMoreToCome = False
                ' From the second page on, the previous page is stored and the builder and height
                ' are reset before the header is added again.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight
                iBodyHeight = 0
                ' Room for lines is the page height less the height used so far and the footer.
                ' Example: height 297, header 80 and footer 40 leave 177 for lines; if the lines
                ' use 150, extra charges get 297 - 230 - 40 = 27.
                _stbCurrentPage.Append(GetLines(CInt(_dPageHeight - _iCurrPageHeight - iFooterHeight), iBodyHeight, typConnection))
                _iCurrPageHeight += iBodyHeight
                iBodyHeight = 0
                ' Extra charges are tried on every page, even one the lines overflowed, using
                ' whatever room the lines left.
                _stbCurrentPage.Append(GetExtraCharges(CInt(_dPageHeight - _iCurrPageHeight - iFooterHeight), iBodyHeight, typConnection))
                _iCurrPageHeight += iBodyHeight
                iBodyHeight = 0
                ' The footer is rebuilt for each page so it reflects _bMoreToCome as set by this
                ' page's sections.
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))
            Loop

			' The last page, still in the builder when the loop ends, is stored here.
			ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            ' Page tokens are filled only now, when the page count is known; with 3 pages the
            ' second reads page 2 of 3.
            For i = 0 To _sPages.Length - 1
				_stbCurrentPage = New StringBuilder(_sPages(i))
				_stbCurrentPage.Replace("%PageNo%", CStr(i + 1))
				_stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length))
				_sPages(i) = _stbCurrentPage.ToString
			Next

			' Images referenced anywhere in the pages are collected into _hstImages for the output
			' and for the Images property.
			clsPrinting.GetPrintingImages(String.Join("", _sPages), _hstImages, typConnection)

            ' Flagged before output, so the next print of this quote shows the reprint label from
            ' GetHeader.
            clsSalesOrder_Quote.UpdateOrderPrintedFlag(_typSalesOrder.ID, YesNoType.True, typConnection)

			Dim pvwNewPreview As New PrintPreview(False)
			' SuppressErrors is shared on PrintPreview, and this code only ever sets it True.
			If typConnection.chlHandler.SuppressMessages = True Then PrintPreview.SuppressErrors = True
			If sPDFPath <> "" Then
				Call pvwNewPreview.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			ElseIf bPreview And pstPrinterSettings Is Nothing Then
				' Super users get an editable preview.
				If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then pvwNewPreview.EditingMode = True

                Dim typPrintOpt As PrintingOptions = clsPrintingOption.GetSalesOrderQuotePrintingOption(_typSalesOrder.ID, typConnection, Nothing)
                pvwNewPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, typPrintOpt)
            ElseIf pstPrinterSettings IsNot Nothing Then
                pvwNewPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
            End If
			' PrintPreview reports failures through its shared ErrorException; clearing it after
			' reporting stops a later print from reporting it again.
			If Not PrintPreview.ErrorException Is Nothing Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
				PrintPreview.ErrorException = Nothing
			End If
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
		Return _sPages
	End Function

	''' <summary>
	''' Fills the DocumentHeader template with company, customer or prospect, delivery and quote
	''' details and returns it, with iSectionHeight set to the template's height. Every value except
	''' the reprint label is HTML-encoded before substitution.
	''' </summary>
	Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
		GetHeader = ""
		Try
			Dim stbHeader As New StringBuilder
			Dim sCustAddress As String = ""
			Dim sDestAddress As String = ""
			Dim sSupplierAddress As String = ""
			Dim sCompanyAddress As String = ""
			Dim typWarehouse As New cls_WMS_Warehouse
			Dim typEmail As New cls_Email
			Dim iPageHeight As Integer = 0

			stbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection, iPageHeight))
			' A zero or missing page height in the format row keeps the current shared value.
			If iPageHeight > 0 Then _dPageHeight = iPageHeight

            stbHeader.Replace("%DocumentTitle%", System.Web.HttpUtility.HtmlEncode(_sDocumentTitle))
			' OrderPrinted is 1 once an earlier print has set the flag, which gives the reprint
			' label.
			If _typSalesOrder.OrderPrinted = 1 Then
				stbHeader.Replace("%Reprint%", _sReprint)
			Else
				stbHeader.Replace("%Reprint%", "")
			End If

			With _typCompanyInfo
				With .PostalAddress
                    ' Each address becomes two lines: the street address, then suburb, state code
                    ' and postcode separated by spaces.
                    sCompanyAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
                With .OperationAddress
                    sSupplierAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
			End With
			With _typCustAddress
                sCustAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
			End With
			With _typDestAddress
				sDestAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
			End With

            stbHeader.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbHeader.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stbHeader.Replace("%CompanyDetails%", System.Web.HttpUtility.HtmlEncode(sCompanyAddress))
            stbHeader.Replace("%OperationalAddress%", System.Web.HttpUtility.HtmlEncode(sSupplierAddress))
            ' %CompanyDetails% and %PostalAddress% both receive the company postal address.
            stbHeader.Replace("%PostalAddress%", System.Web.HttpUtility.HtmlEncode(sCompanyAddress))
            stbHeader.Replace("%CompanyPhone%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbHeader.Replace("%CompanyFax%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stbHeader.Replace("%WebAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            stbHeader.Replace("%EmailAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))

            ' A quote for a prospect reloads _typCustAddress from the prospect's postal address,
            ' replacing the customer address loaded by the constructor, and takes number, name and
            ' contact from the prospect.
            If _typSalesOrder.ProspectID > 0 Then
                clsAddress.GetAddress(typConnection, _typSalesOrder.Prospect.PostalAddressID, _typCustAddress)
                With _typCustAddress
                    sCustAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
                stbHeader.Replace("%CustNo%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.Prospect.ProspectNo))
                stbHeader.Replace("%CustName%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.Prospect.ProspectName))
                stbHeader.Replace("%CustDetails%", System.Web.HttpUtility.HtmlEncode(sCustAddress))
                stbHeader.Replace("%Contact%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.Prospect.PostalContactPerson))
            Else
                stbHeader.Replace("%CustNo%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorNo))
                stbHeader.Replace("%CustName%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorName))
                stbHeader.Replace("%CustDetails%", System.Web.HttpUtility.HtmlEncode(sCustAddress))
                stbHeader.Replace("%Contact%", System.Web.HttpUtility.HtmlEncode(_typDebtor.PostalContactPerson))
            End If

			stbHeader.Replace("%InvoiceLabel%", System.Web.HttpUtility.HtmlEncode(_sSalesQuote))
            stbHeader.Replace("%OrderLabel%", System.Web.HttpUtility.HtmlEncode(_sIntOrderNo))
            stbHeader.Replace("%QuoteNo%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.OrderNo))
            stbHeader.Replace("%DelName%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.DestinationName))
            stbHeader.Replace("%DelDetails%", System.Web.HttpUtility.HtmlEncode(sDestAddress))
            ' %PrintDate% shows the order date, not the current date.
            stbHeader.Replace("%PrintDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.OrderDate, "DATE_Short")))

			' %Reference% and %CustRef% both carry the customer reference, so either token works
			' in a template.
			stbHeader.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.CustomerReference))

			stbHeader.Replace("%CustRef%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.CustomerReference))
			stbHeader.Replace("%ConsignRef%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.ConsignmentReference))
            stbHeader.Replace("%OrderDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.OrderDate, "DATE_Short")))
            stbHeader.Replace("%DelDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.DeliveryDate, "DATE_Short")))
            stbHeader.Replace("%DateWanted%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_dteDateWanted, "DATE_Short")))
            stbHeader.Replace("%DeliveryContact%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.DestinationContactName))
            stbHeader.Replace("%DeliveryPhone%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.DestinationTelephoneNo))
            ' %DeliveryEmail% takes the debtor's default email, not an address of the destination.
            typEmail = clsEmail.GetDefaultEmail(ReferenceType.Debtor, _typDebtor.ID, typConnection)
            stbHeader.Replace("%DeliveryEmail%", System.Web.HttpUtility.HtmlEncode(typEmail.EmailAddress))
			typWarehouse = clsWarehouse.GetWarehouse(typConnection, _typSalesOrder.WarehouseID, False, False)
            stbHeader.Replace("%WarehouseCode%", System.Web.HttpUtility.HtmlEncode(typWarehouse.Code))
            stbHeader.Replace("%WarehouseDesc%", System.Web.HttpUtility.HtmlEncode(typWarehouse.Description))
            stbHeader.Replace("%Instructions%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.Instructions))
            stbHeader.Replace("%AccountCode%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorNo))

			Dim dteTime As DateTime
			dteTime = _typSalesOrder.LastUpdated
            ' %PrintTime% shows the order's LastUpdated time in 12-hour form, such as 02:05 PM.
            stbHeader.Replace("%PrintTime%", System.Web.HttpUtility.HtmlEncode(Format(dteTime, "hh:mm tt")))

			GetHeader = stbHeader.ToString
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Fills the DocumentFooter template with messages, terms, totals and staff names and returns
	''' it, setting iSectionHeight to the footer's height. While _bMoreToCome is True every total
	''' token shows the continuation label, so only the last page shows amounts.
	''' </summary>
	Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
		GetFooter = ""
		Try
			Dim stbFooter As New StringBuilder
			Dim sSalesmanName As String = ""
            Dim typUser As cls_User

            ' Both branches load the same template; only the substitutions below depend on
            ' _bMoreToCome.
            If _bMoreToCome Then
                stbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection, Nothing))
            Else
                stbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection, Nothing))
            End If

            If typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = TrueFalseErrorType.IsFalse Then
                ' Only the first message row is used.
                stbFooter.Replace("%InvMessage%", System.Web.HttpUtility.HtmlEncode(_dtsMessages.Tables(0).Rows(0).Item("TextField4").ToString))
            Else
                stbFooter.Replace("%InvMessage%", "")
            End If
            stbFooter.Replace("%Terms%", System.Web.HttpUtility.HtmlEncode(_sTerms))


            If _bMoreToCome = True Then
                stbFooter.Replace("%SubTotal%", System.Web.HttpUtility.HtmlEncode(_sContinue))
                stbFooter.Replace("%SubTotalIncExtras%", System.Web.HttpUtility.HtmlEncode(_sContinue))
                stbFooter.Replace("%TotalExtras%", System.Web.HttpUtility.HtmlEncode(_sContinue))
                stbFooter.Replace("%TotalTax%", System.Web.HttpUtility.HtmlEncode(_sContinue))
                stbFooter.Replace("%TotalAmount%", System.Web.HttpUtility.HtmlEncode(_sContinue))
            Else
                stbFooter.Replace("%SubTotal%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.SubTotal, "Currency")))
                ' Example: SubTotal 100 and TotalExtraCharges 15 print 115 for
                ' %SubTotalIncExtras%.
                stbFooter.Replace("%SubTotalIncExtras%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.SubTotal + _typSalesOrder.TotalExtraCharges, "Currency")))
                stbFooter.Replace("%TotalExtras%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalExtraCharges, "Currency")))
                stbFooter.Replace("%TotalTax%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.Tax, "Currency")))
                stbFooter.Replace("%TotalAmount%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalAmount, "Currency")))
            End If

            stbFooter.Replace("%Instructions%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.Instructions))
            stbFooter.Replace("%QuoteNo%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.OrderNo))
			stbFooter.Replace("%AccountCode%", System.Web.HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorNo))

			' Salesman and user are looked up on every call: once for the height probe and once
			' per page.
			sSalesmanName = typConnection.prmParameters.GetParamID("SALESMAN", SearchParam_Types.ID, _typSalesOrder.SalesmanID, SearchParam_SortByTypes.Description)
			stbFooter.Replace("%SalesmanName%", System.Web.HttpUtility.HtmlEncode(sSalesmanName))
            stbFooter.Replace("%CounterStaff%", System.Web.HttpUtility.HtmlEncode(_typEmployee.Name))

			typUser = clsUser.GetUser(_typSalesOrder.EnteredByID, typConnection)
            stbFooter.Replace("%EnteredBy%", System.Web.HttpUtility.HtmlEncode(typUser.Name))

            If typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = TrueFalseErrorType.IsFalse Then
                stbFooter.Replace("%GenericLineMessage%", System.Web.HttpUtility.HtmlEncode(_dtsGenericMessages.Tables(0).Rows(0).Item("TextField4").ToString))
            Else
                stbFooter.Replace("%GenericLineMessage%", "")
            End If
			GetFooter = stbFooter.ToString
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Appends sales order lines from _iLineCounter on, each with its detail row, optional customer
	''' product description, notes and batch rows, until iAvailable runs out. iSectionHeight
	''' collects the height used, and iAvailable is a local copy reduced as rows are added. When
	''' space runs out it sets _bMoreToCome, and for a partly printed line also _bLineContinued and
	''' _sRemainingNotes, so the next call resumes mid-line.
	''' </summary>
	Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
		Dim iLineHeight As Integer
		Dim iNoteHeight As Integer
		GetLines = ""
		Try
			Dim iHeight As Integer
			Dim stbDetail As New StringBuilder
			Dim sLineXML As String = ""
			Dim sNotesXML As String = ""
			Dim prmTax As cls_Param
			Dim sProduct As String = ""
			Dim dblNextHeight As Double
			Dim sNotes As String = ""
			Dim dblNoteHeight As Double
			Dim dblY2 As Double
			Dim lCount As Integer
			Dim szNote As New SizeF
			Dim typProduct As New cls_Product

			' The first row's Y position is the current page height, just below the header.
			iHeight = _iCurrPageHeight

			sLineXML = GetReportXML("LineDetail", iLineHeight, typConnection, Nothing)
            sNotesXML = GetReportXML("LineNotes", iNoteHeight, typConnection, Nothing)
			' A DevExpress printing system is created only to measure note text in millimetres
			' with a 10 point Arial font, and is disposed at the end.
			Dim prsNotes As New DevExpress.XtraPrinting.PrintingSystem()
			Dim bdg As DevExpress.XtraPrinting.BrickGraphics = prsNotes.Graph
			bdg.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter
			Dim fntNotes As Font = New Font("Arial", 10, FontStyle.Regular)

			' Using the field as loop variable keeps the position: Exit For leaves it on the
			' unfinished line, and a completed loop leaves it at the line count, so later pages
			' add no more lines.
			For _iLineCounter = _iLineCounter To _typSalesOrder.SalesOrderLines.Length - 1
				' A whole detail row must fit; otherwise the line starts on the next page with
				' _bLineContinued left as it was.
				If iAvailable < iLineHeight Then
					_bMoreToCome = True
					Exit For
                End If
                ' A continued line already printed its detail row on the previous page.
                If Not _bLineContinued Then
                    stbDetail.Append(sLineXML)
					With _typSalesOrder.SalesOrderLines(_iLineCounter)
						' Tax parameters are cached by TaxID in the shared _hstTax, so each TaxID
						' is fetched once per cache.
						If _hstTax(.TaxID) Is Nothing Then
							prmTax = typConnection.prmParameters.GetParamClass("TAX", .TaxID)
							_hstTax(.TaxID) = prmTax
						Else
							prmTax = CType(_hstTax(.TaxID), cls_Param)
						End If

						typProduct = clsProduct.GetProduct(typConnection, .ProductID, False, True)
						stbDetail.Replace("%LineY1%", CStr(iHeight))
                        stbDetail.Replace("%LineNo%", System.Web.HttpUtility.HtmlEncode(.LineNumber))
                        stbDetail.Replace("%Product%", System.Web.HttpUtility.HtmlEncode(._ProductCode))
                        stbDetail.Replace("%Description%", System.Web.HttpUtility.HtmlEncode(._ProductDesc))
                        stbDetail.Replace("%ProductShortDesc%", System.Web.HttpUtility.HtmlEncode(typProduct.ShortDescription))
                        stbDetail.Replace("%UOM%", System.Web.HttpUtility.HtmlEncode(._ProductUOMCode))
                        stbDetail.Replace("%QtyOrd%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.QtyOrdered, clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                        stbDetail.Replace("%PackQty%", System.Web.HttpUtility.HtmlEncode(CObj(._PackSize)))
                        stbDetail.Replace("%QtySupplied%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.QtyShipped, clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                        stbDetail.Replace("%QtyBackOrd%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.BackOrderQty, clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                        'Line FIGURES
                        stbDetail.Replace("%UnitPrice%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(.UnitPrice, Double), "Currency")))
                        'Unit Price after line discount
                        If .QtyOrdered <> 0 Then
                            ' Unit price after discount is the line extension divided by quantity
                            ' ordered; an extension of 90 for 3 units gives 30. A zero quantity
                            ' leaves the token blank instead of dividing by zero.
                            stbDetail.Replace("%UnitDiscPrice%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.LineExtension / .QtyOrdered, "Currency")))
                        Else
                            stbDetail.Replace("%UnitDiscPrice%", "")
                        End If
                        ' A zero discount prints blank rather than a zero amount.
                        If .DiscountAmount = 0.0 Then
                            stbDetail.Replace("%Discount%", "")
                        Else
                            stbDetail.Replace("%Discount%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.DiscountAmount, "Currency")))
                        End If
                        stbDetail.Replace("%SystemPrice%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(.SystemPrice, Double), "Currency")))
                        ' The percentage is rounded to two places before the zero test, so a value
                        ' that rounds to 0 prints blank.
                        Dim decDiscountPercent As Decimal = gcmlFunction.RoundNumber(.UnitPriceDiscPerc, 2)
                        If decDiscountPercent = 0 Then
                            stbDetail.Replace("%DiscountPct%", "")
                        Else
                            stbDetail.Replace("%DiscountPct%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decDiscountPercent), "Decimal")))
                        End If
                        Dim decPricePreDiscount As Decimal = gcmlFunction.RoundNumber(.SystemPrice, 2)
                        If decPricePreDiscount = 0 Then
                            stbDetail.Replace("%PricePreDiscount%", "")
                        Else
                            stbDetail.Replace("%PricePreDiscount%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decPricePreDiscount), clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", typConnection, "Currency"))))
                        End If
                        stbDetail.Replace("%Tax%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Tax, "Currency")))
						Dim decUnitTax As Decimal
						If .QtyOrdered <> 0 Then
							' Example: tax 10 on 3 units gives 3.333 at three places, which is
							' then formatted with the DecimalTwo format.
							decUnitTax = gcmlFunction.RoundNumber(.Tax / .QtyOrdered, 3)
						Else
							decUnitTax = 0
						End If
						stbDetail.Replace("%UnitTax%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(decUnitTax), "DecimalTwo")))

                        sProduct = ""
                        ' The tax code is prefixed with the excise code and a space when there is
                        ' one, so excise code EX and tax code T read EX T.
                        If ._ExciseCode <> "" Then sProduct = ._ExciseCode & " "
                        sProduct &= prmTax.Code
                        stbDetail.Replace("%TaxCode%", System.Web.HttpUtility.HtmlEncode(sProduct))
                        stbDetail.Replace("%Extension%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.LineExtension, "Currency")))
                        stbDetail.Replace("%LineTotal%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.LineTotal, "Currency")))
                    End With
					' The same line height moves the Y position down, shrinks iAvailable and grows
					' iSectionHeight.
					iSectionHeight += iLineHeight
					iHeight += iLineHeight
					iAvailable -= iLineHeight

                End If
                ' The customer product description row goes under the detail row; its height comes
                ' back ByRef and is added here, since GetCustProdDescLines only changes its own
                ' copies of the position and space.
                Dim iCustProdDescHt As Integer = 0
                stbDetail.Append(GetCustProdDescLines(iAvailable, iHeight, iCustProdDescHt, typConnection))
                iSectionHeight += iCustProdDescHt
                iHeight += iCustProdDescHt
                iAvailable -= iCustProdDescHt

				' A continued line takes its leftover note text and a new line takes its Comment.
				' A continued line with no leftover text keeps sNotes empty, since it is only
				' reached on the first pass of a call.
				If _bLineContinued And _sRemainingNotes <> "" Then
					sNotes = _sRemainingNotes
					_sRemainingNotes = ""
				ElseIf Not _bLineContinued Then
					sNotes = _typSalesOrder.SalesOrderLines(_iLineCounter).Comment
				End If

				If sNotes <> "" Then
					' If not even one note row fits, the whole note moves to the next page.
					If iAvailable < iNoteHeight Then
						_sRemainingNotes = sNotes
						_bLineContinued = True
						_bMoreToCome = True
						Exit For
					Else
                        'get the total height of the note
                        dblNextHeight = 180
						dblNoteHeight = 0
						lCount = 0
						Do While lCount < sNotes.Length And Not _bMoreToCome = True
							' Height grows by the note template height on the first pass and by 3
							' on each later pass; with a template height of 5 the passes give 5,
							' 8, 11.
							If dblNoteHeight = 0 Then
								dblNoteHeight += iNoteHeight
							Else
								dblNoteHeight += 3
							End If
							dblY2 = dblNoteHeight
                            Print_Preview.PrintPreview_CommonFunction.GetWrapText(szNote, sNotes, dblNextHeight, dblY2, bdg, fntNotes, lCount)
                            ' A count of 0 means nothing could be placed, and leaving here stops
                            ' an endless loop.
                            If lCount = 0 Then Exit Do

                            ' When text remains and less than a line height would be left after
                            ' this height, the text up to lCount is written as a note row, the
                            ' rest is saved for the next page and the page is closed.
                            If ((lCount < sNotes.Length) AndAlso (iAvailable - dblNoteHeight < iLineHeight)) Then
                                stbDetail.Append(sNotesXML)
                                stbDetail.Replace("%LineY1%", CStr(iHeight))
                                stbDetail.Replace("%LineHeight%", CStr(dblNoteHeight))
                                stbDetail.Replace("%LineNotes%", System.Web.HttpUtility.HtmlEncode(sNotes.Substring(0, lCount)))
                                iSectionHeight = CInt(iSectionHeight + dblNoteHeight)
                                _sRemainingNotes = sNotes.Substring(lCount)
                                _bLineContinued = True
                                _bMoreToCome = True
                                Exit For
                            End If
                        Loop
                        ' A note that fits in full is written as one row whose height is the total
                        ' found above.
                        stbDetail.Append(sNotesXML)
                        stbDetail.Replace("%LineY1%", CStr(iHeight))
                        stbDetail.Replace("%LineHeight%", CStr(dblNoteHeight))
                        stbDetail.Replace("%LineNotes%", System.Web.HttpUtility.HtmlEncode(sNotes))
						iSectionHeight = CInt(iSectionHeight + dblNoteHeight)
						iHeight = CInt(iHeight + dblNoteHeight)
						iAvailable = CInt(iAvailable - dblNoteHeight)
					End If
				End If
				Dim iBatchHt As Integer = 0
                ' Batch rows follow the notes; GetBatchLines sets _bMoreToCome itself when they do
                ' not all fit.
                stbDetail.Append(GetBatchLines(iAvailable, iHeight, iBatchHt, typConnection))
                iSectionHeight += iBatchHt
                iHeight += iBatchHt
                iAvailable -= iBatchHt

				' Cleared after every line so the next line starts with its detail row.
				_bLineContinued = False

				If _bMoreToCome Then
					Exit For
				End If
			Next
			fntNotes.Dispose()
			prsNotes.Dispose()
			GetLines = stbDetail.ToString
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

    ''' <summary>
    ''' Returns one LineDetail_CustProdDesc row for the current line when the customer has its own
    ''' code or description for the product, or an empty string otherwise. The description table is
    ''' reloaded from the database on each call whenever the template exists. iHeight and iAvailable
    ''' are copies, so only iSectionHeight reports the height used back to the caller.
    ''' </summary>
    Private Function GetCustProdDescLines(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim iLineHeight As Integer
        GetCustProdDescLines = ""
        Try
            Dim stbDetail As New StringBuilder
            Dim sLineXML As String = ""
            Dim sCustProdDesc As String = ""
            sLineXML = GetReportXML("LineDetail_CustProdDesc", iLineHeight, typConnection, Nothing)
            If sLineXML.Trim <> "" Then LoadCustomerProductDescription(_typSalesOrder.ID, _typSalesOrder.CustomerID, typConnection)
            ' Products without a customer entry produce no row; Exit Function returns the empty
            ' string set above.
            If IsNothing(_hstCustProdDesc(_typSalesOrder.SalesOrderLines(_iLineCounter).ProductID)) Then Exit Function
            Dim typCustProd As cls_WMS_CustomerProduct = CType(_hstCustProdDesc(_typSalesOrder.SalesOrderLines(_iLineCounter).ProductID), cls_WMS_CustomerProduct)
            sCustProdDesc = typCustProd.ProductCode
            ' Code A1 with description Widget prints as (A1 - Widget); with no code only (Widget)
            ' is shown.
            If sCustProdDesc <> "" Then sCustProdDesc &= " - "
            sCustProdDesc &= typCustProd.ProductDescription
            If sCustProdDesc <> "" Then
                ' When the row does not fit, the line is marked continued and the page is closed.
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit Function
                End If
                sCustProdDesc = "(" & sCustProdDesc & ")"
                stbDetail.Append(sLineXML)
                stbDetail.Replace("%LineY1%", CStr(iHeight))
                stbDetail.Replace("%CustProdDesc%", System.Web.HttpUtility.HtmlEncode(sCustProdDesc))
                iSectionHeight += iLineHeight
                iHeight += iLineHeight
                iAvailable -= iLineHeight
            End If
            GetCustProdDescLines = stbDetail.ToString
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Appends extra charge rows from _iExtraChargesLineCounter on into the room the lines left,
    ''' adding each row's height to iSectionHeight. Charges with neither code nor description take
    ''' no space. When all remaining charges fit, the counter goes back to 0; otherwise _bMoreToCome
    ''' brings another page that resumes from the counter.
    ''' </summary>
    Private Function GetExtraCharges(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
		Dim iMaxHeight As Integer
		GetExtraCharges = ""
		Try
			Dim stbDetail As New StringBuilder
			Dim sLineXML As String = ""
			Dim iHeight As Integer

			' Rows start below the lines already placed on this page.
			iHeight = _iCurrPageHeight
			sLineXML = GetReportXML("ExtraChargesDetail", iMaxHeight, typConnection, Nothing)

			For _iExtraChargesLineCounter = _iExtraChargesLineCounter To _typSalesOrder.SalesOrderExtraCharges.Count - 1
				If iAvailable < iMaxHeight Then
					_bMoreToCome = True
					_bLineContinued = True
					Exit For
				End If
				With _typSalesOrder.SalesOrderExtraCharges(_iExtraChargesLineCounter)
					If ._ChargeCode <> "" Or ._ChargeDesc <> "" Then
						stbDetail.Append(sLineXML)
						stbDetail.Replace("%LineY1%", CStr(iHeight))
						stbDetail.Replace("%ChargeCode%", System.Web.HttpUtility.HtmlEncode(._ChargeCode))
						stbDetail.Replace("%ChargeDesc%", System.Web.HttpUtility.HtmlEncode(._ChargeDesc))
						stbDetail.Replace("%ChargeTax%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Tax, "Currency")))
						stbDetail.Replace("%ChargeTotal%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.ChargeTotal, "Currency")))
						stbDetail.Replace("%ChargeDiscount%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.DiscAmount, "Currency")))
                        ' Extension is total less discount plus tax; total 50, discount 5 and tax
                        ' 4.5 give 49.5.
                        stbDetail.Replace("%ChargeExtension%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.ChargeTotal - .DiscAmount + .Tax, "Currency")))
						iSectionHeight += iMaxHeight
                        iHeight += iMaxHeight
                        iAvailable -= iMaxHeight
					End If
				End With
                ' This is reached with _bMoreToCome set only when GetLines set it before this
                ' call. The counter is moved past the row just handled, because Exit For skips the
                ' loop's own increment, so the next page resumes after it.
                If _bMoreToCome Then
                    _iExtraChargesLineCounter += 1
                    Exit For
                End If
			Next
            If Not _bMoreToCome Then
                _iExtraChargesLineCounter = 0
            End If
			GetExtraCharges = stbDetail.ToString
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

    ''' <summary>
    ''' Appends batch detail rows for the current line from _iBatchLineCounter on and returns their
    ''' text, adding their height to iSectionHeight. Rows with no batch, grade or dates are skipped
    ''' without using space. The counter goes back to 0 once the line's batches are finished, ready
    ''' for the next line; if space runs out it keeps its place and the line is marked continued.
    ''' </summary>
    Private Function GetBatchLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim iLineHeight As Integer
        GetBatchLines = ""
        Try
            Dim stbDetail As New StringBuilder
            Dim sLineXML As String = ""
            sLineXML = GetReportXML("Line Batch Detail", iLineHeight, typConnection, Nothing)
            For _iBatchLineCounter = _iBatchLineCounter To _typSalesOrder.SalesOrderLines(_iLineCounter).BatchDetailLines.Count - 1
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If
                With _typSalesOrder.SalesOrderLines(_iLineCounter).BatchDetailLines(_iBatchLineCounter)
                    ' A Year above 1 means the date is set, since an unset Date has year 1.
                    If .SerialBatch <> "" Or ._GradeCode <> "" Or .MfgDate.Year > 1 Or .UseByDate.Year > 1 Then
                        stbDetail.Append(sLineXML)
                        stbDetail.Replace("%LineY1%", CStr(iHeight))
                        stbDetail.Replace("%Batch%", System.Web.HttpUtility.HtmlEncode(.SerialBatch))
                        stbDetail.Replace("%UseBy%", typConnection.mlpProcessor.FormatDate(.UseByDate, "DATE_Short"))
                        stbDetail.Replace("%MfgDate%", typConnection.mlpProcessor.FormatDate(.MfgDate, "DATE_Short"))
                        stbDetail.Replace("%Grade%", System.Web.HttpUtility.HtmlEncode(._GradeCode))
                        stbDetail.Replace("%BatchQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.QtyShipped, "Currency")))
                        iSectionHeight += iLineHeight
                        iHeight += iLineHeight
                        iAvailable -= iLineHeight
                    End If
                End With
                ' If _bMoreToCome was already set before this call, the loop stops after the first
                ' batch row it handles and keeps the counter on that row.
                If _bMoreToCome Then
                    Exit For
                End If
            Next
            If Not _bMoreToCome Then
                _iBatchLineCounter = 0
            End If
            GetBatchLines = stbDetail.ToString
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a format row by code and returns its TextField4 template, setting iSectionHeight
    ''' from NumField1 and iPageHeight from NumField2. An unknown code returns an empty string and
    ''' leaves both heights as the caller had them. Callers that pass Nothing for iPageHeight
    ''' discard that value.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, typConnection As IConnectionVars, Optional ByRef iPageHeight As Integer = 0) As String
		GetReportXML = ""
		Try
			Dim prmTemp As New cls_Param
			If Not _hstPrintFormats Is Nothing Then
				prmTemp = CType(_hstPrintFormats(sReportName), cls_Param)
			End If
			If Not prmTemp Is Nothing Then
				GetReportXML = prmTemp.TextField4
				iSectionHeight = CInt(prmTemp.NumField1)
				iPageHeight = CInt(prmTemp.NumField2)
			End If
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Rebuilds _hstCustProdDesc with the customer's own code and description for each product on
	''' the quote's lines, keyed by product ID. GROUP BY returns each product once even when it
	''' appears on several lines. An empty result leaves the table empty, and a query error is
	''' reported and also leaves it empty.
	''' </summary>
	Private Function LoadCustomerProductDescription(ByVal lQuoteID As Long, ByVal lCustomerID As Long, typConnection As IConnectionVars)
		Try
			' A new table is made on each call, so entries from an earlier quote or customer are
			' dropped.
			_hstCustProdDesc = New Hashtable
            Dim typCustProd As cls_WMS_CustomerProduct
            Dim dtsCustProd As DataSet
            Dim sSQL As String = ""

            sSQL = " SELECT "
            sSQL &= "  CP.ProductID "
            sSQL &= " ,CP.ProductCode "
            sSQL &= " ,CP.ProductDescription "
            sSQL &= " FROM "
            sSQL &= "  [SalesOrderLine_Quote] AS [Q] "
            sSQL &= "  INNER JOIN "
            sSQL &= "  [WMS_CustomerProduct] [CP] ON (Q.ProductID = CP.ProductID AND CP.CustomerID = " & lCustomerID & ") "
            sSQL &= " WHERE "
            sSQL &= "  Q.SalesOrderID = " & lQuoteID
            sSQL &= " GROUP BY "
            sSQL &= "  CP.ProductID "
            sSQL &= " ,CP.ProductCode "
            sSQL &= " ,CP.ProductDescription "

            With typConnection.dbcConnector
                dtsCustProd = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsCustProd)
                    Case TrueFalseErrorType.IsFalse
                        With dtsCustProd.Tables(0)
                            For i As Integer = 0 To .Rows.Count - 1
                                typCustProd = New cls_WMS_CustomerProduct
                                typCustProd.ProductID = CLng(Val(.Rows(i)("ProductID").ToString))
                                typCustProd.ProductCode = .Rows(i)("ProductCode").ToString
                                typCustProd.ProductDescription = .Rows(i)("ProductDescription").ToString
                                _hstCustProdDesc(typCustProd.ProductID) = typCustProd
                            Next
                        End With
                    Case TrueFalseErrorType.Error_Occured
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function


#Region " IDisposable Support "

	' Put cleanup code in Dispose(ByVal disposing As Boolean).
	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
		' Only the first call clears references. The shared format cache is cleared too, forcing
		' the next instance to reload formats, messages and labels.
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

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

#End Region

    ''' <summary>
    ''' Guards Dispose(Boolean) so the clearing happens once.
    ''' </summary>
    Private disposedValue As Boolean

#Region " Properties "

    ''' <summary>
    ''' Images collected by the last PrintDocument call, which PrintBatchQuote merges across quotes;
    ''' Nothing after Dispose.
    ''' </summary>
    Public ReadOnly Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

#End Region

End Class
