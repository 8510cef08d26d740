' Renders a stock order, return authority or put-away plan as an array of page strings by filling
' markup templates stored as print-format parameters. It then previews, prints or writes those
' pages to PDF. The constructor loads the order, its product lines, batch details, pre-planning
' rows, templates and translated texts. PrintDocument then builds one page at a time: the header,
' as many rows as fit, and the footer. GetLines and GetPrePlanLines keep their row positions in
' instance counters so each new page resumes where the last one stopped, and they raise
' _bMoreToCome to ask for another page. Barcode and logo images go into a hashtable keyed by order
' ID, which batch printing passes from one instance to the next.
Imports CommonLibrary
Imports System.Drawing.Printing
Imports Multilingual
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Web

Public Class clsStockOrderPrint

    ''' <summary>
    ''' The space for rows is carved out of this value, and template heights from NumField1 are
    ''' subtracted from it, so those heights must use the same unit.
    ''' </summary>
    Private Const dPageHeight As Double = 297 'A4 Height

    ''' <summary>
    ''' Builder for the page being filled; PrintDocument moves its text into _sPages and starts a
    ''' new builder when a further page begins.
    ''' </summary>
    Private _stbCurrentPage As New Text.StringBuilder
    ''' <summary>
    ''' Finished pages in print order; emptied at the start of PrintDocument and returned by it.
    ''' </summary>
    Private _sPages() As String

    ''' <summary>
    ''' Counts pages begun; zero means the first page is being built, so there is nothing yet to
    ''' move into _sPages.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index of the next row of _dtvLines to print; it survives across pages, so a product that did
    ''' not fit becomes the first line on the next page.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Index into _dtvBatches as filtered to the current product line; kept when a page fills so
    ''' batch rows resume on the next page, and reset to 0 only once a product is complete.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Plays the same resume role as the batch counter, for the filtered _dtvPrePlanLines.
    ''' </summary>
    Private _iPlanLineCounter As Integer
    ''' <summary>
    ''' Set when a product's batch rows spilled past a page, so the repeated product line on the
    ''' next page shows the continued text in place of its quantities.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Raised by GetLines or GetPrePlanLines when a row did not fit; PrintDocument keeps adding
    ''' pages while it is set.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Decides whether %Reprint% in the header receives the translated reprint text or is blanked.
    ''' </summary>
    Private _bReprinted As Boolean
    ''' <summary>
    ''' Selects the return authority header and title, and moves the principal address into the
    ''' pickup block.
    ''' </summary>
    Private _bStockReturnMode As Boolean

    ''' <summary>
    ''' Height used so far on the current page; right after the header it is also the Y position at
    ''' which GetLines places the first row.
    ''' </summary>
    Private _iCurrPageHeight As Integer

    Private _typStockorder As cls_StockOrder
    ''' <summary>
    ''' Images named by the page markup, keyed by name plus order ID; it can be swapped through
    ''' Images so several orders share one table.
    ''' </summary>
    Private _hstImages As Hashtable = New Hashtable

    'Parameters
    Private _typCompanyInfo As cls_CompanyInfo

    ''' <summary>
    ''' These three views are loaded once per order by the constructor; GetLines and GetPrePlanLines
    ''' narrow the batch and plan views with RowFilter per product line, so their visible rows
    ''' change as printing proceeds.
    ''' </summary>
    Private _dtvLines As DataView
    Private _dtvBatches As DataView
    Private _dtvPrePlanLines As DataView

    ''' <summary>
    ''' Newest LastUpdated among the loaded formats; the constructor compares against it to decide
    ''' whether the formats need reloading.
    ''' </summary>
    Private _dteLastUpdated As Date

    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    Private _mlpProcessor As Processor
    Private _dbcConnector As DBConnector.SQLServer
    ''' <summary>
    ''' Shared by all instances; each constructor replaces it with one built from its own
    ''' connection, so it reflects the most recently constructed instance.
    ''' </summary>
    Private Shared _typStockDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Templates keyed by the parameter Code, such as DocumentHeader or LineDetail; each value
    ''' carries markup and a height, read through GetReportXML.
    ''' </summary>
    Private _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Language in effect when the formats were loaded; a different current language forces a
    ''' reload.
    ''' </summary>
    Private _lLastLanguageID As Long
    Private _sTelephoneNo As String
    Private _sFaxNumber As String
    Private _sRePrinted As String
    Private _sContinued As String
    ''' <summary>
    ''' Both constructors set its CentralHandler from the connection before any parameter lookup is
    ''' made through it.
    ''' </summary>
    Private _prmParam As New ManageParameters.clsManageParameters

    ''' <summary>
    ''' Lets PrintBatchStockOrder hand one image table from order to order and collect it afterwards
    ''' for the printer.
    ''' </summary>
    Public Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
        Set(value As Hashtable)
            _hstImages = value
        End Set
    End Property

    ''' <summary>
    ''' Shows a preview of one order. Reprint is taken from the order's printed flag and return mode
    ''' from its stock return flag. Returns True when at least one page was built; errors go to the
    ''' connection's handler and leave the result False.
    ''' </summary>
    Public Shared Function PrintStockReceipt(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                             ByVal lStockOrderID As Long) As Boolean
        Dim bRv As Boolean = False
        Try
            ' Defaults are created here only when missing, although the constructor called below
            ' builds them again.
            If _typStockDefaults Is Nothing Then
                _typStockDefaults = New clsDefaultValueVar(typConnection, "STOCK_DIRECT_RECEIPT")
            End If

            Dim typStockOrder As cls_StockOrder
            Dim bStockReturn As Boolean
            Dim bReprint As Boolean
            typStockOrder = clsStockOrder.GetStockOrder(lStockOrderID, typConnection, False)
            bStockReturn = typStockOrder.IsStockReturn = YesNoType.Yes
            bReprint = typStockOrder.PrintedFlag = YesNoType.Yes

            Dim objStockOrderPrint As New clsStockOrderPrint(typStockOrder, bReprint, typConnection, bStockReturn)
            Dim sDocPages() As String = objStockOrderPrint.PrintDocument(True, Nothing, "")
            If sDocPages.Length > 0 Then
                bRv = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRv
    End Function
    ''' <summary>
    ''' Prints several orders as one printer job. It uses this instance's connection, so the
    ''' instance must come from a constructor that set it, such as the connection-only one. Each
    ''' order gets its own instance, always as neither reprint nor return, and PrintDocument runs
    ''' without preview and without a PDF path, so it only returns pages.
    ''' </summary>
    Public Sub PrintBatchStockOrder(ByVal lStockOrderID() As Long)
        Try
            Dim sAllPages() As String
            Dim iPageCount As Integer
            Dim i As Integer
            Dim sDocPages() As String
            Dim j As Integer
            Dim typStockOrder As cls_StockOrder
            Dim objStockOrderPrint As clsStockOrderPrint

            Dim hstImages As Hashtable = Nothing

            If _typStockDefaults Is Nothing Then
                _typStockDefaults = New clsDefaultValueVar(_typConnection, "STOCK_DIRECT_RECEIPT")
            End If

            ' Start from an empty array so Length is 0 before the first order is appended.
            ReDim sAllPages(-1)

            For i = 0 To lStockOrderID.Length - 1
                typStockOrder = clsStockOrder.GetStockOrder(lStockOrderID(i), _typConnection, False)

                objStockOrderPrint = New clsStockOrderPrint(typStockOrder, False, _typConnection, False)

                ' From the second order on, the table filled by earlier orders is handed over;
                ' because keys include the order ID, images of different orders coexist in it.
                If Not hstImages Is Nothing Then
                    objStockOrderPrint.Images = hstImages
                End If

                sDocPages = objStockOrderPrint.PrintDocument(False, Nothing, "")
                hstImages = objStockOrderPrint.Images

                ' Grow by the new page count and append: with 3 pages held and 2 new ones, the
                ' upper bound becomes 3 + (2 - 1) = 4 and the new pages land at indexes 3 and 4;
                ' an order with no pages leaves the array unchanged.
                iPageCount = sAllPages.Length
                ReDim Preserve sAllPages(iPageCount + (sDocPages.Length - 1))

                For j = 0 To sDocPages.Length - 1
                    sAllPages(iPageCount + j) = sDocPages(j)
                Next
            Next

            ' Nothing is sent to the printer when no order produced a page.
            If sAllPages.Length > 0 Then
                Dim objPrintPreview As New Print_Preview.PrintPreview(False)
                objPrintPreview.PrintToPrinter(sAllPages, _typConnection.chlHandler.ApplicationObject, hstImages, True)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one order to PDF without a preview; the reprint flag is always False here. Folder and
    ''' file name are joined by plain concatenation, so the folder must end with its own separator.
    ''' Returns True when pages were built.
    ''' </summary>
    Public Shared Function PrintStockOrderToPDF(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                ByVal lStockOrderID As Long,
                                                ByVal sPdfOutputFolder As String, ByVal sFilename As String) As Boolean

        Dim bRv As Boolean = False
        Try
            If _typStockDefaults Is Nothing Then
                _typStockDefaults = New clsDefaultValueVar(typConnection, "STOCK_DIRECT_RECEIPT")
            End If

            Dim typStockOrder As cls_StockOrder
            Dim bStockReturn As Boolean
            typStockOrder = clsStockOrder.GetStockOrder(lStockOrderID, typConnection, False)
            bStockReturn = typStockOrder.IsStockReturn = YesNoType.Yes

            Dim objStockOrderPrint As New clsStockOrderPrint(typStockOrder, False, typConnection, bStockReturn)
            Dim sDocPages() As String = objStockOrderPrint.PrintDocument(False, Nothing, sPdfOutputFolder & sFilename)
            If sDocPages.Length > 0 Then
                bRv = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRv
    End Function
    ''' <summary>
    ''' Loads every STOCK_ORDER_PRINT_FORMAT row into a new _hstPrintFormats and records the current
    ''' language and the newest LastUpdated. An empty result changes nothing, so any earlier table
    ''' stays in place; a query error goes to the error handler.
    ''' </summary>
    Private Sub LoadFormats()
        Try
            Dim dtsFormats As DataSet = _prmParam.GetParamDataset("STOCK_ORDER_PRINT_FORMAT", True, False)
            Dim iRow As Integer
            Dim objParam As cls_Param
            Dim dtvFormats As DataView

            ' DatasetIsEmpty has three outcomes: False means rows exist, True means the result is
            ' empty, and anything else is an error.
            Select Case _dbcConnector.DatasetIsEmpty(dtsFormats)
                Case TrueFalseErrorType.[False] 'there is something...
                    _lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID
                    _hstPrintFormats = New Hashtable
                    For iRow = 0 To dtsFormats.Tables(0).Rows.Count - 1
                        objParam = _prmParam.PopulateParam(dtsFormats, iRow)
                        ' A later row with the same Code overwrites an earlier one.
                        _hstPrintFormats(dtsFormats.Tables(0).Rows(iRow)("Code")) = objParam
                    Next

                    ' Sorting descending puts the latest change in row 0; this branch runs only
                    ' when rows exist, so Item(0) is present.
                    dtvFormats = New DataView(dtsFormats.Tables(0))
                    dtvFormats.Sort = "LastUpdated DESC"
                    _dteLastUpdated = dtvFormats.Item(0)("LastUpdated")
                Case TrueFalseErrorType.[True] 'Empty
                Case Else 'Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Connection-only setup for calling PrintBatchStockOrder; no order, lines or formats are
    ''' loaded.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typConnection = typConnection
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(_typConnection)
            _mlpProcessor = _typConnection.chlHandler.MultiLingualObject
            _dbcConnector = _typConnection.chlHandler.DatabaseObject

            _prmParam.CentralHandler = _typConnection.chlHandler
            _typStockDefaults = New clsDefaultValueVar(_typConnection, "STOCK_DIRECT_RECEIPT")
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads everything one order needs for printing: company info, defaults, templates, translated
    ''' texts, product lines, batch details and pre-planning rows. An error is passed to the
    ''' connection's handler, leaving any later fields unset.
    ''' </summary>
    Public Sub New(ByVal typStockOrder As cls_StockOrder, ByVal bRePrint As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bStockReturnMode As Boolean = False) 'added to handle return authority option
        Try
            Dim bUseAltBatch As Boolean

            _typConnection = typConnection
            _typStockorder = typStockOrder
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(_typConnection)
            _bReprinted = bRePrint
            _bStockReturnMode = bStockReturnMode

            _mlpProcessor = _typConnection.chlHandler.MultiLingualObject
            _dbcConnector = _typConnection.chlHandler.DatabaseObject

            _prmParam.CentralHandler = _typConnection.chlHandler
            _typStockDefaults = New clsDefaultValueVar(_typConnection, "STOCK_DIRECT_RECEIPT")

            ' The Yes/No default holds an ID; Val turns it into a number so it can be compared
            ' with the ID of Yes.
            bUseAltBatch = (Val(_typStockDefaults.GetValue("SO_USE_ALTBATCH", EnumReturnValue.ID)) = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID))

            ' Formats reload when none are loaded on this instance or the language changed since
            ' loading, and that branch also fetches the translated Telephone, Fax, Reprint and
            ' (Cont.) texts. Otherwise formats reload only if the parameter table changed after
            ' _dteLastUpdated.
            If (_hstPrintFormats Is Nothing) Or (_typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID) Then
                LoadFormats()
                _sTelephoneNo = _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "Telephone", SearchParam_SortByTypes.Text)
                _sFaxNumber = _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "Fax", SearchParam_SortByTypes.Text)
                _sRePrinted = _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "Reprint", SearchParam_SortByTypes.Text)
                _sContinued = _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "(Cont.)", SearchParam_SortByTypes.Text)
            Else
                If (clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "STOCK_ORDER_PRINT_FORMAT", _typConnection)) Then
                    LoadFormats()
                End If
            End If
            _dtvLines = clsStockOrderLine.GetStockOrderLines(typStockOrder.ID, _typConnection, "grdStockOrderProduct")
            ' bUseAltBatch picks which definition name is passed for the batch view; GetLines and
            ' GetPrePlanLines read StockOrderLineID, QtyReceived, QtyOrdered, SerialBatch,
            ' UseByDate, MfgDate, GradeCode and BinLocationCode from it either way.
            If bUseAltBatch Then
                _dtvBatches = clsStockOrderBatchDetail.GetStockorderBatchDetails(typStockOrder.ID, _typConnection, "grdStockOrderBatches_Print")
            Else
                _dtvBatches = clsStockOrderBatchDetail.GetStockorderBatchDetails(typStockOrder.ID, _typConnection, "grdStockOrderBatches")
            End If

            ' Pre-planning rows drive both the Put Away Plan title and the plan rows printed under
            ' each product.
            _dtvPrePlanLines = clsStockOrderPrePlanning.GetStockOrderPrePlanningLines(typStockOrder.ID, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds all pages, then shows a preview, writes a PDF, or, with bPreview False and no path,
    ''' only returns the pages. After an error it returns whatever pages were stored by then.
    ''' </summary>
    Public Function PrintDocument(ByVal bPreview As Boolean,
                                  Optional ByVal pstPrinterSettings As PrinterSettings = Nothing,
                                  Optional ByVal sPDFPath As String = "") As String()
        Dim iHeight As Integer
        Dim iSectionHeight As Integer
        Dim iSectionHeight2 As Integer
        Try
            Dim sHeader As String = ""
            Dim objPrintPreview As New Print_Preview.PrintPreview(False)
            Dim iPageNo As Integer

            'get debtor with logo
            Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(_typStockorder._DebtorID, _typConnection, True, True)
            ' ReDim to -1 gives an empty array, so the page list starts with Length 0.
            ReDim _sPages(-1)

            ' The header is rendered once and reused on every page; this footer call only measures
            ' the footer's height, because the footer is rendered again on each page.
            sHeader = GetHeader(iSectionHeight2)
            GetFooter(iSectionHeight)

            ' Primed True so the loop runs at least once; each pass clears it, and GetLines sets
            ' it again when rows are left over.
            _bMoreToCome = True
            While _bMoreToCome
                _bMoreToCome = False

                ' From the second pass on, the page just completed is moved into _sPages and the
                ' height count restarts for the new page.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1

                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iSectionHeight2
                iHeight = 0
                ' Space for rows is page height minus header and footer: with a header of 80 and a
                ' footer of 20, _iCurrPageHeight is 80 here and GetLines gets 297 - 80 - 20 = 197.
                _stbCurrentPage.Append(GetLines(CInt(dPageHeight - _iCurrPageHeight - iSectionHeight), iHeight))
                ' GetLines reports the height it used through iHeight.
                _iCurrPageHeight += iHeight
                iHeight = 0
                ' Re-rendering the footer per page means %PrintedOn% holds the time that page was
                ' built.
                _stbCurrentPage.Append(GetFooter(iSectionHeight))
            End While
            ' The last page is still in the builder when the loop ends and is added here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            With _typStockorder
                ' The order barcode encodes OrderNo and BackOrderNo joined by "-", for example
                ' 1234-0. The images are keyed by the order's ID (BARCODE_NUMBER_42 for order 42),
                ' so orders printed in one batch keep their own images in the shared table.
                _hstImages("BARCODE_NUMBER_" & .ID) = clsBarCodeInfo.GetBarCodeImage("STOCKORDER_ORDERNO", .OrderNo & "-" & .BackOrderNo, _typConnection, False)
                _hstImages("BARCODE_REFERENCE_" & .ID) = clsBarCodeInfo.GetBarCodeImage("STOCKORDER_REFERENCE", .Reference, _typConnection, False)
                _hstImages("LABEL_LOGO_" & .ID) = typDebtor.Logo
                If _hstImages("LABEL_LOGO_" & .ID) Is Nothing Then
                    _hstImages("LABEL_LOGO_" & .ID) = clsImages.BytesToImage(clsImages.GetImages(" WHERE [Name] = " & _typConnection.dbcConnector.Str2SQL("CompanyLogo"), _typConnection).ImageContent, _typConnection)
                End If
            End With

            ' %PageNo% becomes, for example, "2 / 3"; this can be done only now, once the total
            ' page count is known.
            For iPageNo = 0 To _sPages.Length - 1
                _stbCurrentPage = New Text.StringBuilder(_sPages(iPageNo))
                _stbCurrentPage.Replace("%PageNo%", (iPageNo + 1) & " / " & _sPages.Length)
                _sPages(iPageNo) = _stbCurrentPage.ToString
                ' The pages name the images by the keys of this order.
                For Each sImage As String In {"BARCODE_NUMBER", "BARCODE_REFERENCE", "LABEL_LOGO"}
                    ' CompareMethod.Text matches case-insensitively and replaces every occurrence,
                    ' so the image name gets the order suffix however the template spells its
                    ' case.
                    _sPages(iPageNo) = Replace(_sPages(iPageNo), sImage, sImage & "_" & _typStockorder.ID, , , CompareMethod.Text)
                Next
                ' Runs after the names are rewritten, so it receives the page carrying this
                ' order's image keys.
                clsPrinting.GetPrintingImages(_sPages(iPageNo), _hstImages, _typConnection)
            Next

            ' Super users get the preview in editing mode.
            If bPreview Then
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    objPrintPreview.EditingMode = True
                End If
                objPrintPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            Else
                ' With no preview and an empty path nothing is output; the pages are still
                ' returned, which is how batch printing collects them.
                If sPDFPath <> "" Then
                    objPrintPreview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _sPages
    End Function

    ''' <summary>
    ''' Picks the header template by mode and status, fills in the title, reprint text, company,
    ''' principal, receiver and order fields, and returns the markup. The template's height comes
    ''' back through iSectionHeight.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim sRv As String = ""
        Try
            Dim stbHeader As New Text.StringBuilder
            Dim objPrincipal As clsPrincipal
            Dim sCompanyDetails As String = ""
            Dim sReceiverDetails As String = ""
            Dim sPrincipalDetails As String = ""
            Dim sPrincipalNo As String = ""
            Dim sPrincipalName As String = ""
            Dim sPrincipalPickup As String = ""
            Dim bPickPrintFlag As Boolean

            objPrincipal = New clsPrincipal
            ' Fills the principal number and name by looking up the order's PrincipalID.
            objPrincipal.GetDetails(_typStockorder.PrincipalID, sPrincipalNo, sPrincipalName, "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)


            If _bStockReturnMode Then
                stbHeader.Append(GetReportXML("DocumentHeaderRA", iSectionHeight))
            Else
                ' The status whose code is 2 selects the Received header; GetLines makes the same
                ' check to switch product templates and to allow bin rows.
                If _typStockorder.StatusID = clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 2, ReturnTypes.Code, False) Then
                    stbHeader.Append(GetReportXML("DocumentHeaderReceived", iSectionHeight))
                Else
                    stbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight))
                End If
            End If

            ' Blanking the placeholder when this is not a reprint keeps the raw token off the
            ' page.
            If _bReprinted Then
                stbHeader.Replace("%Reprint%", _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.Text, "Reprint", SearchParam_SortByTypes.Text))
            Else
                stbHeader.Replace("%Reprint%", "")
            End If

            Dim iStatus As Int32

            If _bStockReturnMode Then
                stbHeader.Replace("%Title%", "Return Authority")
            Else
                iStatus = clsParamVar.GetEnum(_typConnection, "STOCK_ORDER_STATUS", _typStockorder.StatusID, ReturnTypes.Code, False)

                ' Status enum 1 or 4 gives Put Away Plan when pre-planning rows exist and Stock
                ' Order Detail otherwise; any other status gives Put away confirmation. These
                ' titles are fixed text and are not translated.
                Select Case iStatus
                    Case 1, 4
                        If (Not _dtvPrePlanLines Is Nothing) AndAlso (_dtvPrePlanLines.Count > 0) Then
                            stbHeader.Replace("%Title%", "Put Away Plan")
                        Else
                            stbHeader.Replace("%Title%", "Stock Order Detail")
                        End If
                    Case Else
                        stbHeader.Replace("%Title%", "Put away confirmation")
                End Select
            End If

            'From Company Information
            With _typCompanyInfo.PostalAddress
                ' Address block layout: the street on the first line, then suburb, state code and
                ' postcode separated by spaces.
                sCompanyDetails = .Address & ControlChars.NewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            'From the Receiver on the Order
            With _typStockorder.ReceiverAddress
                sReceiverDetails = .Address & ControlChars.NewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            'pick print flag
            bPickPrintFlag = Val(_typStockDefaults.GetValue("INCLUDE_PICKUP_NAME", EnumReturnValue.ID)) = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)
            ' In return mode the principal address goes to the pickup block and the principal
            ' block keeps only number and name. Otherwise the address follows in the principal
            ' block and the pickup block stays empty, so %PickupDetails% prints blank.
            If _bStockReturnMode Then
                'From the Principal on the Order
                With _typStockorder.PrincipalAddress
                    sPrincipalDetails = sPrincipalNo & "-" & sPrincipalName & ControlChars.NewLine
                    If bPickPrintFlag Then sPrincipalPickup = sPrincipalPickup & _typStockorder.PrincipalName & ControlChars.NewLine
                    sPrincipalPickup = sPrincipalPickup & .Address & ControlChars.NewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
            Else
                'From the Principal on the Order
                With _typStockorder.PrincipalAddress
                    sPrincipalDetails = sPrincipalNo & "-" & sPrincipalName & ControlChars.NewLine
                    If bPickPrintFlag Then sPrincipalDetails = sPrincipalDetails & _typStockorder.PrincipalName & ControlChars.NewLine
                    sPrincipalDetails = sPrincipalDetails & .Address & ControlChars.NewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With

            End If
            With _typCompanyInfo
                'Company Details
                stbHeader.Replace("%CompanyABN%", HttpUtility.HtmlEncode(.ABN))
                stbHeader.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sCompanyDetails))
                stbHeader.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(.TelephoneNo))
                stbHeader.Replace("%CompanyFax%", HttpUtility.HtmlEncode(.FaxNo))

                'Principal Details
                stbHeader.Replace("%PrincipalNo%", HttpUtility.HtmlEncode(sPrincipalNo))
                stbHeader.Replace("%PrincipalName%", HttpUtility.HtmlEncode(sPrincipalName))
                stbHeader.Replace("%PrincipalDetails%", HttpUtility.HtmlEncode(sPrincipalDetails))
                stbHeader.Replace("%PickupDetails%", HttpUtility.HtmlEncode(sPrincipalPickup))

                'Receiver
                stbHeader.Replace("%ReceiverName%", HttpUtility.HtmlEncode(_typStockorder.ReceiverName))
                stbHeader.Replace("%ReceiverDetails%", HttpUtility.HtmlEncode(sReceiverDetails))

                stbHeader.Replace("%OrderNo%", HttpUtility.HtmlEncode(_typStockorder.OrderNo))
                stbHeader.Replace("%BackOrderNo%", HttpUtility.HtmlEncode(_typStockorder.BackOrderNo))
                ' Dates use the processor's DATE_Short format for the current language.
                stbHeader.Replace("%ReceiptDate%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(_typStockorder.ReceiptDate, "DATE_Short")))
                stbHeader.Replace("%OrderDate%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(_typStockorder.OrderDate, "DATE_Short")))
                stbHeader.Replace("%ETADate%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(_typStockorder.ETADate, "DATE_Short")))
                stbHeader.Replace("%Instructions%", HttpUtility.HtmlEncode(_typStockorder.Instructions))
                stbHeader.Replace("%Reference%", HttpUtility.HtmlEncode(_typStockorder.Reference))
                stbHeader.Replace("%CustReference%", HttpUtility.HtmlEncode(_typStockorder.CustomerReference))
                stbHeader.Replace("%JobReference%", HttpUtility.HtmlEncode(_typStockorder.JobReference))
            End With

            sRv = stbHeader.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRv
    End Function

    ''' <summary>
    ''' Renders DocumentFooter with the current user and the current date and time in DATE_AndTime
    ''' format; the template height returns through iSectionHeight.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Dim sRv As String = ""
        Try
            Dim stbFooter As New Text.StringBuilder

            stbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight))

            With stbFooter
                .Replace("%UserName%", _typConnection.chlHandler.UserName)
                .Replace("%PrintedOn%", _mlpProcessor.FormatDate(Now, "DATE_AndTime"))
            End With
            sRv = stbFooter.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRv
    End Function

    ''' <summary>
    ''' Appends product lines with their batch, grade or bin rows, plus pre-planning rows for status
    ''' code 1, until iAvailable runs out or all lines are done. It resumes from the instance
    ''' counters, adds the height it used to iSectionHeight, and sets _bMoreToCome when something is
    ''' left for the next page.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sRv As String = ""
        Try
            Dim stbLines As New Text.StringBuilder

            Dim sProductLines As String
            Dim sBatchLines As String
            Dim sGradeLines As String

            Dim iProductHeight As Integer
            Dim iBatchHeight As Integer
            Dim iGradeHeight As Integer
            Dim iAddHeight As Integer = 0
            Dim iAddHeight2 As Integer = 0
            Dim iY As Integer
            Dim bIsTrack As Boolean

            Dim bUseGradeLines As Boolean
            Dim bShowQtyOrdReceivedCartons As Boolean
            Dim bUseBinLines As Boolean
            Dim bUseMFGDate As Boolean

            Dim sBinLines As String
            Dim sTraceBinLines As String
            Dim iTraceBinHeight As Integer
            Dim iBinHeight As Integer

            sProductLines = ""
            sBatchLines = ""
            sGradeLines = ""

            sTraceBinLines = ""
            sBinLines = ""

            ' Each option is on when the default's value equals the ID of Yes.
            bUseGradeLines = _typStockDefaults.GetValue_DefaultValue("SO_SHOW_GRADELINES") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)
            bShowQtyOrdReceivedCartons = _typStockDefaults.GetValue_DefaultValue("SO_SHOW_ORDEREDRECEIPTEDQTY") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)
            bUseBinLines = (_typStockDefaults.GetValue_DefaultValue("SO_SHOW_BIN_LINES") = clsYesNoVar.Yes(_typConnection))
            bUseMFGDate = (_typStockDefaults.GetValue_DefaultValue("SHARE_USEBY_AND_MFGDATE_COLUMN") = clsYesNoVar.Yes(_typConnection))
            'change to the detail on the receipt status
            If _typStockorder.StatusID <> clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 2, ReturnTypes.Code, False) Then
                bUseBinLines = False
            End If

            ' Rows start just below the header, at the height used so far on this page.
            iY = _iCurrPageHeight
            If _typStockorder.StatusID <> clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 2, ReturnTypes.Code, False) Then
                sProductLines = GetReportXML("LineDetail", iProductHeight)
            Else
                sProductLines = GetReportXML("LineDetailReceived", iProductHeight)
            End If

            While _iLineCounter <= _dtvLines.Count - 1
                ' A product line that does not fit ends the page without moving the line counter,
                ' so it is printed first on the next page.
                If iAvailable < iProductHeight Then
                    _bMoreToCome = True
                    Exit While
                Else
                    stbLines.Append(sProductLines)
                    With _dtvLines.Item(_iLineCounter)
                        ' Replace works on the whole builder, but earlier rows already had their
                        ' placeholders filled, so only the row just appended changes; a template
                        ' token left unfilled would take a later row's value.
                        clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iY, _typConnection)
                        stbLines.Replace("%LineY1%", CStr(iY))


                        stbLines.Replace("%LineNo%", HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                        stbLines.Replace("%Product%", HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                        stbLines.Replace("%Description%", HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                        stbLines.Replace("%UOM%", HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
                        ' This product line is a repeat after its batch rows overflowed, so
                        ' quantities show the translated (Cont.) text, and the flag is cleared for
                        ' the lines that follow.
                        If _bLineContinued Then
                            stbLines.Replace("%QtyOrd%", HttpUtility.HtmlEncode(_sContinued))
                            stbLines.Replace("%QtyRec%", HttpUtility.HtmlEncode(_sContinued))
                            _bLineContinued = False
                        Else
                            If bShowQtyOrdReceivedCartons Then
                                'Cartons
                                stbLines.Replace("%QtyOrd%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Currency")))
                                stbLines.Replace("%QtyRec%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyReceived"), "Currency")))
                            Else
                                'Qty
                                stbLines.Replace("%QtyOrd%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Currency")))
                                stbLines.Replace("%QtyRec%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyReceived"), "Currency")))

                            End If
                        End If
                        'Do not hide Cubic for Grade Lines or Bin Locations feature
                        stbLines.Replace("%Cubic%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber((.Item("QtyReceived") * .Item("ProductVolume")), "Currency").ToString))
                        bIsTrack = clsProductTraceability.GetProductTraceabilityRule(.Item("TraceabilityID"), _typConnection).IsTraceable
                    End With

                    iSectionHeight += iProductHeight
                    iY += iProductHeight
                    iAvailable -= iProductHeight

                    ' Detail rows are printed for traceable products, or whenever grade or bin
                    ' lines are enabled.
                    If bIsTrack Or bUseGradeLines Or bUseBinLines Then
                        ' Narrow the batch view to this product; _iBatchLineCounter indexes this
                        ' filtered view.
                        _dtvBatches.RowFilter = " StockOrderLineID = " & _dtvLines.Item(_iLineCounter)("ID")
                        While _iBatchLineCounter <= _dtvBatches.Count - 1
                            'Qty received = 0 should not appear on the summary line
                            If Not (bUseBinLines And _dtvBatches.Item(_iBatchLineCounter)("QtyReceived") = 0) Then
                                ' The detail templates are fetched when the first row is printed
                                ' and then reused.
                                If sBatchLines = "" Then
                                    sBatchLines = GetReportXML("BatchDetail", iBatchHeight)
                                    If bUseGradeLines Then
                                        sGradeLines = GetReportXML("GradeDetail", iGradeHeight)
                                    End If

                                    sBinLines = GetReportXML("BinDetail", iBinHeight)
                                    sTraceBinLines = GetReportXML("BinDetailTraceable", iTraceBinHeight)
                                End If
                                ' Row layout: with bins on, traceable products use the traceable
                                ' bin layout and others the plain bin layout. With bins off,
                                ' traceable products use the batch layout and others the grade
                                ' layout, which grade lines must be enabled to reach.
                                If bUseBinLines Then
                                    If bIsTrack Then
                                        iAddHeight2 = iTraceBinHeight
                                    Else
                                        iAddHeight2 = iBinHeight
                                    End If
                                Else
                                    If bIsTrack Then
                                        iAddHeight2 = iBatchHeight
                                    Else
                                        iAddHeight2 = iGradeHeight
                                    End If
                                End If

                                ' When a row does not fit, only this inner loop ends. The batch
                                ' counter stays on this row, and _bLineContinued makes the product
                                ' line repeat on the next page. The outer loop then stops below
                                ' because _bMoreToCome is set.
                                If iAvailable < iAddHeight2 Then
                                    _bLineContinued = True
                                    _bMoreToCome = True
                                    Exit While
                                Else
                                    If bUseBinLines Then
                                        If bIsTrack Then
                                            stbLines.Append(sTraceBinLines)
                                        Else
                                            stbLines.Append(sBinLines)
                                        End If
                                    Else
                                        If bIsTrack Then
                                            stbLines.Append(sBatchLines)
                                        Else
                                            stbLines.Append(sGradeLines)
                                        End If
                                    End If
                                    With _dtvBatches.Item(_iBatchLineCounter)
                                        stbLines.Replace("%LineY1%", CStr(iY))
                                        stbLines.Replace("%Batch%", HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))

                                        ' The UseBy column shows the use-by date; failing that,
                                        ' the manufacturing date when
                                        ' SHARE_USEBY_AND_MFGDATE_COLUMN is on; otherwise nothing.
                                        If IsDBNull(.Item("UseByDate")) Then
                                            If (IsDBNull(.Item("MfgDate"))) Or (Not bUseMFGDate) Then
                                                stbLines.Replace("%UseBy%", "")
                                            Else
                                                stbLines.Replace("%UseBy%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(.Item("MfgDate"), "DATE_Short")))
                                            End If
                                        Else
                                            stbLines.Replace("%UseBy%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(.Item("UseByDate"), "DATE_Short")))
                                        End If

                                        stbLines.Replace("%Grade%", HttpUtility.HtmlEncode(.Item("GradeCode").ToString))
                                        stbLines.Replace("%QtyOrd%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Currency")))
                                        stbLines.Replace("%QtyRec%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyReceived"), "Currency")))

                                        ' For status code 1 the batch quantity shows the ordered
                                        ' amount, otherwise the received amount.
                                        If _typStockorder.StatusID = clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 1, ReturnTypes.Code, False) Then
                                            stbLines.Replace("%BatchQty%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Currency")))
                                        Else
                                            stbLines.Replace("%BatchQty%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyReceived"), "Currency")))
                                        End If
                                        stbLines.Replace("%BinCode%", HttpUtility.HtmlEncode(.Item("BinLocationCode").ToString))
                                    End With

                                    iSectionHeight += iAddHeight2
                                    iY += iAddHeight2
                                    iAvailable -= iAddHeight2
                                End If
                            End If
                            _iBatchLineCounter += 1
                        End While
                    End If
                End If
                ' For status code 1, pre-planning rows follow this product's detail rows. This
                ' also runs after a batch overflow, when GetPrePlanLines gets whatever space
                ' remains.
                If _typStockorder.StatusID = clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 1, ReturnTypes.Code, False) Then
                    iAddHeight = 0
                    stbLines.Append(GetPrePlanLines(iAddHeight, iY, iAvailable))
                    iSectionHeight += iAddHeight
                    iY += iAddHeight
                    iAvailable -= iAddHeight
                End If
                ' The batch counter resets only after a product is complete. If the product
                ' overflowed in its plan rows instead, the counter stays at the batch count, so
                ' the repeated product line on the next page prints no batch rows again and plan
                ' rows resume.
                If Not _bMoreToCome Then
                    _iBatchLineCounter = 0
                End If
                If _bMoreToCome Then Exit While
                ' The counter moves on only when the whole product fitted.
                _iLineCounter += 1
            End While

            sRv = stbLines.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRv
    End Function

    ''' <summary>
    ''' Appends the current product's pre-planning rows, starting at _iPlanLineCounter, at Y
    ''' positions counted from iHeight. The height used returns through iSectionHeight. A row that
    ''' does not fit sets _bMoreToCome and waits for the next page.
    ''' </summary>
    Private Function GetPrePlanLines(ByRef iSectionHeight As Integer, ByVal iHeight As Integer, ByVal iAvailable As Integer) As String
        Dim stbPlanLines As New Text.StringBuilder
        Dim sPlanLine As String
        Dim iPlanHeight As Integer

        Try
            sPlanLine = ""

            ' The current product is the row _iLineCounter points at in _dtvLines.
            _dtvPrePlanLines.RowFilter = "StockOrderLineID = " & _dtvLines.Item(_iLineCounter)("ID")

            While _iPlanLineCounter <= _dtvPrePlanLines.Count - 1
                If sPlanLine = "" Then
                    ' The plan template is fetched once, on the first row, and reused.
                    sPlanLine = GetReportXML("PrePlanLine", iPlanHeight)
                End If

                If iPlanHeight > iAvailable Then
                    _bMoreToCome = True
                    Exit While

                Else
                    stbPlanLines.Append(sPlanLine)
                    clsCommonFunctions.SetXMLPosition(stbPlanLines, "LineYPlus", iHeight, _typConnection)

                    With _dtvPrePlanLines.Item(_iPlanLineCounter)
                        ' The grade comes from the first batch row of the same product; reapplying
                        ' the filter keeps the batch view on this product.
                        _dtvBatches.RowFilter = " StockOrderLineID = " & _dtvLines.Item(_iLineCounter)("ID")

                        If _dtvBatches.Count > 0 Then
                            stbPlanLines.Replace("%Grade%", _dtvBatches.Item(0)("GradeCode").ToString)
                        Else
                            stbPlanLines.Replace("%Grade%", "")
                        End If
                        stbPlanLines.Replace("%BinCode%", .Item("BinLocationCode").ToString)
                        ' QtyPreBooked is converted to Decimal before formatting with the Currency
                        ' number format.
                        stbPlanLines.Replace("%Quantity%", _mlpProcessor.FormatNumber(CType(.Item("QtyPreBooked"), Decimal), "Currency"))

                    End With

                    iSectionHeight += iPlanHeight
                    iHeight += iPlanHeight
                    iAvailable -= iPlanHeight
                    _iPlanLineCounter += 1
                End If
            End While
            ' The counter resets only when no overflow is pending. It also stays put when a batch
            ' overflow already raised _bMoreToCome, so these plan rows are not printed again on
            ' the next page.
            If Not _bMoreToCome Then
                _iPlanLineCounter = 0
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return stbPlanLines.ToString
    End Function

    ''' <summary>
    ''' Returns a template's markup from TextField4 and sets its height from NumField1. For a Code
    ''' not in the table it returns an empty string and leaves iSectionHeight as the caller had it,
    ''' for example 0 for a fresh local.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer) As String
        Dim sRv As String = ""
        Dim objParam As cls_Param
        Try
            objParam = _hstPrintFormats(sReportName)
            If Not objParam Is Nothing Then
                sRv = objParam.TextField4
                iSectionHeight = CInt(objParam.NumField1)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRv
    End Function


End Class
