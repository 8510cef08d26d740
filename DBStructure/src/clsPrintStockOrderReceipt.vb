Imports Microsoft.VisualBasic.FileIO
Imports Print_Preview
Imports System.Drawing.Printing
Imports System.Reflection
Imports System.Web
Imports System.Text
Imports CommonLibrary
Imports CommonLibrary.LogSystem
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports ManageParameters


''' <summary>
''' Use this class to Print Supplier Purchase Orders that have already been receipted.
'''Clicking the Receive Stock button on the Purchase Order screen in MAINTAIN/OrderProcessingSales  
''' </summary>
''' <remarks></remarks>
Public Class clsPrintStockOrderReceipt

#Region " -------------  Variables and objects ---------------------"

    Private _decPageHeight As Double = 210  'Height of print preview page
    Private _stbCurrentPage As New StringBuilder()
    Private _sPages() As String
    Private _iPageNumber As Integer
    Private _iLineCounter As Integer
    Private _iBatchLineCounter As Integer
    Private _iQuestionCounter As Integer
    Private _bLineContinued As Boolean
    Private _bMoreToCome As Boolean
    Private _iCurrPageHeight As Integer
    Private _typStockOrder As cls_StockOrder
    Private _hstImages As New Hashtable()
    Private _typCompanyInfo As cls_CompanyInfo
    Private _dtvLines As DataView
    Private _dicNumBatches As Dictionary(Of Long, Integer)
    Private _dteReceiptDate As Date
    Private _typConnection As IConnectionVars
    Private _mlpProcessor As Multilingual.Processor
    Private _dbcConnector As SQLServer

    Private _hstPrintFormats As Hashtable
    Private _dteLastUpdated As Date
    Private _lLastLanguageID As Long
    Private _sContinued As String   'used for Continued lines

    Private _typDefaultValueVar As clsDefaultValueVar
    Private _prmParam As New ManageParameters.clsManageParameters

#End Region

    ''' <summary>
    ''' A separate instance is built for each print, because the page, line and batch counters live
    ''' in fields and are never reset. This instance needs only a connection.
    ''' </summary>
    Public Sub PrintReceiptDocument(ByVal typStockOrder As cls_StockOrder, ByVal dicNumBatches As Dictionary(Of Long, Integer), ByVal sPrinterName As String, ByVal dteReceiptDate As Date)
        Try
            Dim cls As New clsPrintStockOrderReceipt(typStockOrder, dicNumBatches, dteReceiptDate, _typConnection)
            cls.PrintDocument(sPrinterName)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadFormats()
        Try
            ' These formats are the XML templates and heights for the header, footer, line and
            ' batch sections.
            Dim dtsFormats As DataSet = _prmParam.GetParamDataset("PURCHASE_ORDER_RECEIPT_PRINT_FORMAT", True, False)
            Dim lCount As Integer
            Dim prmParam As cls_Param
            Dim dtvFormats As DataView
            Dim eResult As TrueFalseErrorType = _dbcConnector.DatasetIsEmpty(dtsFormats)

            ' Only an Ok result loads the formats. An error is reported, and either way any
            ' formats already loaded stay in place.
            Select Case eResult
                Case TrueFalseErrorType.Ok

                Case TrueFalseErrorType.[Error]
                    _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Sub
                Case Else
                    Exit Sub
            End Select
            ' The language is recorded so that a language change forces the formats to load again.
            _lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID
            _hstPrintFormats = New Hashtable
            For lCount = 0 To dtsFormats.Tables(0).Rows.Count - 1
                prmParam = _prmParam.PopulateParam(dtsFormats, lCount)
                ' Formats are keyed by Code; when a code appears twice, the later row wins.
                _hstPrintFormats.Item(dtsFormats.Tables(0).Rows(lCount).Item("Code")) = prmParam
            Next
            'Find the last changed entry date
            dtvFormats = New DataView(dtsFormats.Tables(0))
            ' Newest first, so row 0 holds the latest change date, which IsUpdatedSince compares
            ' later.
            dtvFormats.Sort = "LastUpdated DESC"

            _dteLastUpdated = CDate(dtvFormats(0).Item("LastUpdated"))
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' create an instance of this class then call; PrintDocument
    ''' </summary>
    ''' <param name="typConnection">contains current connection info</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub New(ByVal typStockOrder As cls_StockOrder, ByVal dicNumBatches As Dictionary(Of Long, Integer), ByVal dteReceiptDate As Date, ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            _typStockOrder = typStockOrder
            _dicNumBatches = dicNumBatches
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(_typConnection)
            _dteReceiptDate = dteReceiptDate

            _mlpProcessor = _typConnection.chlHandler.MultiLingualObject
            _dbcConnector = _typConnection.chlHandler.DatabaseObject
            _prmParam.CentralHandler = _typConnection.chlHandler
            If _typDefaultValueVar Is Nothing Then
                _typDefaultValueVar = New clsDefaultValueVar(_typConnection, "STOCK_ORDER")
            End If
            ' _hstPrintFormats is an instance field and starts as Nothing, so a new instance
            ' always loads the formats and the "(Cont.)" text here.
            If _hstPrintFormats Is Nothing Or _typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats()
                _sContinued = _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.SPT_STRING, "(Cont.)", SearchParam_SortByTypes.SPT_DESCBYNAME)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PURCHASE_ORDER_RECEIPT_PRINT_FORMAT", _typConnection) = True Then
                LoadFormats()
            End If

            _dtvLines = clsStockOrderLine.GetStockOrderLines(typStockOrder.ID, _typConnection, "grdStockOrderProduct")
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region " -------------  Print The Documents -----------------------"

    ''' <summary>
    ''' prepare and display/print page data from XML data
    ''' </summary>
    ''' <param name="sPrinterName">name of the printer to use</param>
    ''' <remarks></remarks>
    Private Sub PrintDocument(ByVal sPrinterName As String)

        Dim iSectionHeight As Integer       'Length of current section
        Dim iHeaderHeight As Integer        'height of page header
        Dim iFooterHeight As Integer        'Height of page footer
        Dim sHeader As String               'Page Header XML
        Dim pstSettings As PrinterSettings = New PrinterSettings
        Dim iPage As Integer
        Dim ppvPreview As PrintPreview

        Try
            sHeader = ""
            pstSettings.PrinterName = sPrinterName

            ' An empty array (Length 0) so the first page is stored at index 0.
            ReDim _sPages(-1)

            sHeader = GetHeader(iHeaderHeight)

            ' The footer height is needed before any lines are laid out, so it is read here and
            ' the text is discarded.
            GetFooter(iFooterHeight)

            'Now build up each page to be printed
            _bMoreToCome = True
            While _bMoreToCome
                _bMoreToCome = False
                ' Nothing is stored on the first pass. Each later pass stores the finished page
                ' before starting a new one, and the last page is stored after the loop.
                If _iPageNumber > 0 Then
                    'Starting a new page so add the current page to the array
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()
                    'create a new current page
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight

                iSectionHeight = 0
                ' Space for lines is the page height less the header and footer; for example 210 -
                ' 40 - 20 = 150. The header can override the 210 default.
                _stbCurrentPage.Append(GetLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iSectionHeight))
                _iCurrPageHeight += iSectionHeight

                iSectionHeight = 0
                _stbCurrentPage.Append(GetFooter(iFooterHeight))
            End While

            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()

            ' The page total is known only after every page is built, so the page placeholders are
            ' filled last; with 3 pages, the second page gets "2" and "3".
            For iPage = 0 To _sPages.Length - 1
                'update the page numbers in each page
                _stbCurrentPage = New StringBuilder(_sPages(iPage))
                _stbCurrentPage.Replace("%PageNo%", CStr(iPage + 1))
                _stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length))
                _sPages(iPage) = _stbCurrentPage.ToString()
            Next


            ' Images are looked up from the first page's XML only.
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, _typConnection)

            ppvPreview = New PrintPreview(False)
            ' Only super users may edit in the preview.
            If _typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                ppvPreview.EditingMode = True
            End If

            ppvPreview.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Get the page Header info
    ''' </summary>
    ''' <param name="iSectionHeight">Height of this section</param>
    ''' <returns>string containing the built up header</returns>
    ''' <remarks></remarks>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim stbHeader As StringBuilder      'string containing the Output header
        Dim createCreditor As clsCreditor   'get details of the supplier
        Dim sSupplierCode As String         'supplier code
        Dim sSupplierName As String         'supplier name
        Dim sEnteredByName As String
        Dim createEnteredBy As New clsUser
        Dim iPageHeight As Decimal

        GetHeader = ""

        Try
            createCreditor = New clsCreditor
            sSupplierCode = ""
            sSupplierName = ""

            stbHeader = New StringBuilder

            sEnteredByName = ""
            iPageHeight = 0
            stbHeader.Append(GetReportXML("DocumentHeaderStock", iSectionHeight, iPageHeight))
            ' Only a positive page height from the header format replaces the default page height.
            If iPageHeight > 0 Then
                _decPageHeight = iPageHeight
            End If

            With _typStockOrder
                createCreditor.GetDetails(.SupplierID, sSupplierCode, sSupplierName, "", "", AdvancedTextBox.eSearchField.SF_CODE, _typConnection.chlHandler)
                createEnteredBy.GetDetails(.EnteredByID, "", sEnteredByName, "", "", AdvancedTextBox.eSearchField.SF_CODE, _typConnection.chlHandler)

                ' Values are HTML-encoded because they are placed inside the XML markup.
                stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
                ' Order and back order numbers are joined, for example 1234 and 2 give "1234-2".
                stbHeader.Replace("%OrderNo%", .OrderNo & "-" & .BackOrderNo)
                stbHeader.Replace("%OrderDate%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(.OrderDate, "DATE_Short")))
                stbHeader.Replace("%ReceiptDate%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(_dteReceiptDate, "DATE_Short")))
                stbHeader.Replace("%ABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
                stbHeader.Replace("%SupplierNo%", HttpUtility.HtmlEncode(sSupplierCode))
                stbHeader.Replace("%SupplierName%", HttpUtility.HtmlEncode(sSupplierName))
                stbHeader.Replace("%EnteredByName%", HttpUtility.HtmlEncode(sEnteredByName))
                stbHeader.Replace("%OrderWantedBy%", _mlpProcessor.FormatDate(.DateWanted, "DATE_Short"))
                stbHeader.Replace("%Reference%", HttpUtility.HtmlEncode(.Reference))
                stbHeader.Replace("%DeliveryDocketNo%", HttpUtility.HtmlEncode(.DeliveryDocketNo))
            End With

            GetHeader = stbHeader.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Get the Page Footer
    ''' </summary>
    ''' <param name="iSectionHeight">height of this section</param>
    ''' <returns>string containing footer XML</returns>
    ''' <remarks></remarks>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Dim stbFooter As StringBuilder          'contains the built up footer

        GetFooter = ""

        Try

            stbFooter = New StringBuilder
            stbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight))
            GetFooter = stbFooter.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Get the lines for this page
    ''' </summary>
    ''' <param name="iAvailable">Amount of space remaining on the page</param>
    ''' <returns>string containing line XML</returns>
    ''' <remarks></remarks>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        GetLines = ""

        Dim stbLines As StringBuilder           'Output string of lines
        Dim sLineDetails As String              'string containing line information
        Dim iHeight As Integer                  'height of current line
        Dim iLineHeight As Integer              ' height of the standard line
        Dim iBatchHeight As Integer             'height of one standard batch line
        Dim rowSORow As DataRowView             'contains the current row of data


        Try
            stbLines = New StringBuilder
            sLineDetails = ""

            iHeight = _iCurrPageHeight
            sLineDetails = GetReportXML("LineDetails", iLineHeight)
            GetReportXML("BatchLine", iBatchHeight)

            ' The loop starts from the field's current value, so each page resumes at the product
            ' line where the previous page stopped.
            For _iLineCounter = _iLineCounter To (_dtvLines.Count - 1)
                ' A product line is only started when it and one batch row fit; otherwise the rest
                ' of the lines go to the next page.
                If iAvailable < iLineHeight + iBatchHeight Then
                    'Not enough room for this line so set it to be done in the next page
                    _bMoreToCome = True
                    Exit For
                End If

                stbLines.Append(sLineDetails)
                rowSORow = _dtvLines(_iLineCounter)
                ' The previous page broke inside this line's batches, so the quantity shows the
                ' continued text instead of being printed a second time.
                If _bLineContinued = True Then
                    stbLines.Replace("%Quantity%", HttpUtility.HtmlEncode(_sContinued))
                    _bLineContinued = False
                Else
                    stbLines.Replace("%Quantity%", _mlpProcessor.FormatNumber(CDbl(rowSORow.Item("QtyOrdered")), "Decimal"))
                End If
                ' Replace runs on the whole builder, so each snippet's placeholders must be filled
                ' before the next snippet is appended; earlier snippets no longer hold them.
                stbLines.Replace("%LineY1%", CStr(iHeight))
                stbLines.Replace("%LineNo%", HttpUtility.HtmlEncode(rowSORow.Item("LineNumber").ToString))
                stbLines.Replace("%ProductCode%", HttpUtility.HtmlEncode(rowSORow.Item("ProductCode").ToString))
                stbLines.Replace("%ProductDescription%", HttpUtility.HtmlEncode(rowSORow.Item("ProductDesc").ToString))
                stbLines.Replace("%ProductUOMCode%", HttpUtility.HtmlEncode(rowSORow.Item("ProductUOMCode").ToString))
                stbLines.Replace("%Notes%", HttpUtility.HtmlEncode(rowSORow.Item("Notes").ToString))

                iHeight += iLineHeight
                iAvailable -= iLineHeight
                iSectionHeight += iLineHeight
                ' iBatchHeight goes in by reference and comes back as the total height of the
                ' batch rows actually written; the next steps add that total to the position, the
                ' section height and the used space.
                stbLines.Append(GetBatchLines(iHeight, iBatchHeight, iAvailable))

                iHeight += iBatchHeight
                iSectionHeight += iBatchHeight

                iAvailable -= iBatchHeight
                iBatchHeight = 0
                GetReportXML("BatchLine", iBatchHeight)
                ' GetBatchLines ran out of room part way through this line's batches. Exit For
                ' skips Next, so _iLineCounter stays on this line and _iBatchLineCounter keeps its
                ' place; the next page repeats the line with the continued text and prints the
                ' remaining batches.
                If _bMoreToCome = True Then
                    _bLineContinued = True
                    Exit For
                End If

                rowSORow = Nothing
                ' The batch counter returns to zero only after a line has printed all of its
                ' batches.
                _iBatchLineCounter = 0

            Next

            GetLines = stbLines.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Create the line 
    ''' </summary>
    ''' <param name="sSnippetIn">the needed line XML for Batch Line Required, Batch/Serial Line Required, Use By Line Required or Mfg Date Line Required</param>
    ''' <param name="bRequired">Indicates if lot has batch/serial details or not</param>
    ''' <param name="iBatchNumber">Line number for Batch</param>
    ''' <param name="iNumberOfBatches">Total number of Batch lines</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRequiredBatchLineNumber(ByVal sSnippetIn As String, ByVal bRequired As Boolean, ByVal iBatchNumber As Integer, ByVal iNumberOfBatches As Integer) As String
        Dim sBatchLineNumber As String
        Try
            sBatchLineNumber = ""
            'Adds the Batch number(If the same is required)
            If iNumberOfBatches <= 1 Then
                'Adding non printing space in the line number even if the Batch Number isn't required
                If bRequired = True Then
                    sBatchLineNumber = ((sSnippetIn.Replace("%BatchNumber%", "*")))
                Else
                    sBatchLineNumber = ((sSnippetIn.Replace("%BatchNumber%", "")))
                End If
            Else
                If bRequired = True Then
                    sBatchLineNumber = (sSnippetIn.Replace("%BatchNumber%", ((" *" & iBatchNumber.ToString))))
                Else
                    sBatchLineNumber = (sSnippetIn.Replace("%BatchNumber%", ((" " & iBatchNumber.ToString))))
                End If
            End If
            Return sBatchLineNumber
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an error, and the caller then appends nothing for this row.
        Return Nothing
    End Function


    ''' <summary>
    ''' get the multiple detail lines
    ''' </summary>
    ''' <param name="iHeight">current height of the string</param>
    ''' <param name="iAvailable">space available</param>
    ''' <returns>details lines</returns>
    ''' <remarks></remarks>
    Private Function GetBatchLines(ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal iAvailable As Integer) As String
        Dim stbLines As New StringBuilder    'running string
        Dim sBatchLine As String             ' containing the XML for multiple lines
        Dim bIsContinued As Boolean          'if true line is being continued
        Dim trbBatchTraceability As cls_ProductTraceability   'the traceability rule details
        Dim iNumberOfBatches As Integer                       'Number of Batch lines
        Dim iRawHeight As Integer                             'height of a single detail line
        Try
            sBatchLine = ""
            trbBatchTraceability = clsProductTraceability.GetProductTraceabilityRule(CLng(_dtvLines(_iLineCounter)("TraceabilityID")) _
                , _typConnection)
            bIsContinued = False

            sBatchLine = GetReportXML("BatchLine", iRawHeight)
            If _dicNumBatches.ContainsKey(CLng(_dtvLines(_iLineCounter)("ID"))) Then
                iNumberOfBatches = _dicNumBatches(CLng(_dtvLines(_iLineCounter)("ID")))
            End If

            ' The caller's batch height is rebuilt here from zero, from the rows this call writes.
            iSectionHeight = 0
            ' The loop resumes from _iBatchLineCounter. A line whose ID is not in _dicNumBatches
            ' has zero batches and prints no batch rows.
            For _iBatchLineCounter = _iBatchLineCounter To (iNumberOfBatches - 1)
                'is there enough room left to print the line
                If iAvailable < iRawHeight Then
                    'no so set it to be printed next page
                    _bMoreToCome = True
                    Exit For
                End If
                stbLines.Append(sBatchLine)
                'If it is coming from the next page then the Batch details are not repeated
                If bIsContinued = False Then
                    'Checks which line numbers are to be replaced(For Batch Lines)
                    If trbBatchTraceability.BatchSerialEnterable = True Then

                        sBatchLine = GetReportXML("BatchLine_Serial", 0, 0)
                        stbLines.Append(GetRequiredBatchLineNumber(sBatchLine, trbBatchTraceability.BatchSerialRequired, (_iBatchLineCounter + 1), iNumberOfBatches))
                    End If
                    If trbBatchTraceability.UseByDateEnterable = True Then

                        sBatchLine = GetReportXML("BatchLine_UseBy", 0, 0)
                        stbLines.Append(GetRequiredBatchLineNumber(sBatchLine, trbBatchTraceability.UseByDateRequired, (_iBatchLineCounter + 1), iNumberOfBatches))
                    End If
                    If trbBatchTraceability.ManufactureDateEnterable = True Then

                        sBatchLine = GetReportXML("BatchLine_MfgDate", 0, 0)
                        stbLines.Append(GetRequiredBatchLineNumber(sBatchLine, trbBatchTraceability.ManufactureDateRequired, (_iBatchLineCounter + 1), iNumberOfBatches))
                    End If
                    ' The template is switched back to BatchLine, so every batch appends one
                    ' BatchLine followed by the serial, use-by and manufacture rows its
                    ' traceability rule allows.
                    sBatchLine = GetReportXML("BatchLine", 0, 0)
                End If
                'If there is a Use By or Serial or Batch, the heights for the lines are added up
                'otherwise the line only holds the batch quantity and their default height
                'add in the running height, remove the available height as the line heights are added
                stbLines.Replace("%LineY1%", CStr(iHeight))
                ' Each batch moves down by iRawHeight, the BatchLine height, whatever sub-rows
                ' were appended. With iHeight 100, Y1 is 100 and Y2 is 104.
                stbLines.Replace("%LineY2%", CStr(iHeight + 4))
                iSectionHeight = iSectionHeight + iRawHeight
                iHeight = iHeight + iRawHeight
                iAvailable = iAvailable - iRawHeight
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return stbLines.ToString
    End Function

    ''' <summary>
    ''' gets an item of report xml from the specified hashtable
    ''' </summary>
    ''' <param name="sReportName">name of the xml piece to be extracted</param>
    ''' <param name="iSectionHeight">height of this element</param>
    ''' <param name="iPageHeight">height of the next/previous page</param>
    ''' <returns>xml for a page element</returns>
    ''' <remarks></remarks>
    Private Function GetReportXML(ByVal sReportName As String, Optional ByRef iSectionHeight As Integer = 0, Optional ByRef iPageHeight As Integer = 0) As String
        Dim prmTemp As cls_Param


        GetReportXML = ""
        Try
            ' A code missing from the formats returns an empty string and leaves both heights
            ' unchanged. TextField4 holds the XML, NumField1 the section height and NumField2 the
            ' page height.
            prmTemp = DirectCast(_hstPrintFormats(sReportName), cls_Param)
            If prmTemp Is Nothing = False Then
                GetReportXML = prmTemp.TextField4
                iSectionHeight = CInt(prmTemp.NumField1)
                iPageHeight = CInt(prmTemp.NumField2)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Print New Doc Format"



    'new report format

    Public Function PrintNew(ByVal lStockOrderID As Long, Optional ByVal pstSettings As PrinterSettings = Nothing) As Boolean
        Dim bResult As Boolean = False
        Try
            If _typDefaultValueVar Is Nothing Then
                _typDefaultValueVar = New clsDefaultValueVar(_typConnection, "STOCK_ORDER")
            End If
            ' When receipt printing is not switched on, this returns True without printing, so
            ' True means either printed or nothing to do.
            If _typDefaultValueVar.GetValue_DefaultValue("PRINT_LABELS_WHEN_RECEIPTED") = clsYesNoVar.Yes(_typConnection) Then
            Else
                Return True
            End If

            ' An ID of zero or less prints nothing and returns False.
            If lStockOrderID > 0 Then
                Dim lstSearch As New List(Of cls_MELNEREX_Replacement)
                ' The %LANTAVIA_REPLACE% marker in the form is removed by replacing it with an empty
                ' string.
                lstSearch.Add(New cls_MELNEREX_Replacement With {.OldText = "%LANTAVIA_REPLACE%", .NewText = ""})
                bResult = clsCommonFunctions.GenericPrintLANTAVIAForm(_typConnection, enumLANTAVIAFormsReportItem.PURCHASE_ORDER_RECEIPT_FORMAT, "ID", lStockOrderID, pstSettings, enumLANTAVIAFormsOutputDestination.SCREEN, 1, 0, lstSearch)
            End If

            Return bResult
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region
End Class
