' Builds the printed receipt sheet for a purchase order as a list of page markup strings and sends
' them to a printer through the print preview component. Page layout comes from named template
' snippets, each with a height. These are held in a shared cache that is reloaded when the
' language changes or the format parameters are updated. PrintDocument fills one page per pass:
' the header, then as many order lines as fit, then the footer. Each line is followed by its batch
' rows from GetBatchLines and any QA questions from GetQAQuestions. Line, batch and question
' counters and the continuation flags live in fields, so each pass resumes where the previous page
' stopped; when any level runs out of room it sets _bMoreToCome and another page starts.
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsPrintPurchaseOrderReceipt
    Implements IDisposable

    ''' <summary>
    ''' Page height used when the DocumentHeader format gives none. A positive page height from that
    ''' format replaces it in GetHeader, and PrintDocument subtracts the header and footer heights
    ''' from it to get the room for lines.
    ''' </summary>
    Private _decPageHeight As Double = 210
    ''' <summary>
    ''' Markup of the page being built; it is moved into _sPages when the next page starts.
    ''' </summary>
    Private _stbCurrentPage As New StringBuilder
    ''' <summary>
    ''' Finished pages in order, with index 0 as page 1.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Only tested for being above zero, to tell whether a previous page must be stored before the
    ''' next one starts.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index in _dtvLines of the next order line to print. It survives between pages, so a new page
    ''' picks up at the line that did not fit.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Next batch of the current line. GetLines resets it to 0 once all of a line's batches fit,
    ''' and leaves it as is when the page ran out partway through the line.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Next QA question of the current batch; it is reset to 0 only after all of a batch's
    ''' questions fit.
    ''' </summary>
    Private _iQuestionCounter As Integer
    ''' <summary>
    ''' Set when a line's batch rows or questions spilled onto the next page, so the repeated line
    ''' shows the continued text instead of its quantity.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set by GetLines, GetBatchLines or GetQAQuestions when something did not fit. PrintDocument
    ''' clears it at the start of each page and keeps looping while it is set.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height used so far on the current page; GetLines also uses it as the Y of its first row.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _typPurchaseOrder As cls_PurchaseOrder
    ''' <summary>
    ''' Images referenced by the page markup, filled before printing.
    ''' </summary>
    Private _hstImages As New Hashtable
    ''' <summary>
    ''' Shared by all instances: print format parameters keyed by their Code, so every receipt
    ''' reuses one load until LoadFormats runs again.
    ''' </summary>
    Private Shared _hstPrintFormats As Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    Private _dtvLines As DataView
    Private _dtvQAQuestions As DataView
    Private _bUseQA As Boolean
    ''' <summary>
    ''' Number of batch rows to print for each purchase order line, keyed by line ID; a line with no
    ''' entry gets no batch rows.
    ''' </summary>
    Private _dicNumBatches As Dictionary(Of Long, Integer)
    ''' <summary>
    ''' Set when a batch's questions overflowed the page, so the next page restarts that batch with
    ''' the BatchLineContinued template.
    ''' </summary>
    Private _bBatchContinuedOverPage As Boolean
    Private _dteReceiptDate As Date

    ''' <summary>
    ''' Newest LastUpdated of the loaded formats, checked against the database to decide when the
    ''' cache is stale.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    Private Shared _lLastLanguageID As Int64
    ''' <summary>
    ''' Translated text printed in place of the quantity on a continued line. It is only refreshed
    ''' when the formats load because of a language change or an empty cache.
    ''' </summary>
    Private Shared _sContinued As String
    ''' <summary>
    ''' Created once for all instances and reused to read the UseQA setting.
    ''' </summary>
    Private Shared _typDefaultValueVar As clsDefaultValueVar

    ''' <summary>
    ''' Rebuilds the shared format cache. An error result goes to the error handler, and an empty
    ''' result changes nothing, so the previous cache and language stay. Otherwise each row becomes
    ''' a cls_Param stored under its Code in a new table. The newest LastUpdated is kept by sorting
    ''' a view in descending order and taking its first row.
    ''' </summary>
    Private Sub LoadFormats(typConnection As IConnectionVars)
        Try
            Dim dtsPrintFormats As DataSet
            Dim iCount As Integer
            Dim typPrintFormat As cls_Param

            dtsPrintFormats = typConnection.prmParameters.GetParamDataset("PURCHASE_ORDER_RECEIPT_PRINT_FORMAT", True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPrintFormats)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Recording the language here lets the constructor detect a language switch
                    ' and reload.
                    _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                    _hstPrintFormats = New Hashtable
                    For iCount = 0 To dtsPrintFormats.Tables(0).Rows.Count - 1
                        typPrintFormat = typConnection.prmParameters.PopulateParam(dtsPrintFormats, iCount)
                        _hstPrintFormats(dtsPrintFormats.Tables(0).Rows(iCount)("Code")) = typPrintFormat
                    Next
                    _dteLastUpdated = CDate((New DataView(dtsPrintFormats.Tables(0)) With {.Sort = "LastUpdated DESC"}).Item(0).Item("LastUpdated"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shared entry point that builds an instance for the order and prints it in one call.
    ''' </summary>
    Public Shared Sub PrintReceiptDocument(typPurchaseOrder As cls_PurchaseOrder, dicNumBatches As Dictionary(Of Long, Integer), sPrinterName As String, dteReceiptDate As Date, typConnection As IConnectionVars)
        Try
            Dim typPrintDocument As New clsPrintPurchaseOrderReceipt(typPurchaseOrder, dicNumBatches, dteReceiptDate, typConnection)
            typPrintDocument.PrintDocument(sPrinterName, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Gathers what the page builder needs: company details, the QA setting, the shared formats and
    ''' the order lines. Formats reload on first use or a language change, which also refreshes the
    ''' continued text. Otherwise they reload only when the parameters changed after the cached
    ''' LastUpdated.
    ''' </summary>
    Public Sub New(typPurchaseOrder As cls_PurchaseOrder, dicNumBatches As Dictionary(Of Long, Integer), dteReceiptDate As Date, typConnection As IConnectionVars)
        Try
            _typPurchaseOrder = typPurchaseOrder
            _dicNumBatches = dicNumBatches
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            _dteReceiptDate = dteReceiptDate

            If _typDefaultValueVar Is Nothing Then
                _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            End If
            ' QA questions print only when the UseQA default matches the ID of the Yes value.
            If CLng(Val(_typDefaultValueVar.GetValue("UseQA", EnumReturnValue.Value))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                _bUseQA = True
            End If

            If _hstPrintFormats Is Nothing Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats(typConnection)
                _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Value, "(Cont.)", SearchParam_SortByTypes.Value)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PURCHASE_ORDER_RECEIPT_PRINT_FORMAT", typConnection) Then
                LoadFormats(typConnection)
            End If

            ' Loaded after the formats; GetLines walks this view by index.
            _dtvLines = clsPurchaseOrderLine.GetPurchaseOrderLines(typPurchaseOrder.ID, False, typConnection, "grdPurchaseOrderProduct")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Produces every page before printing so the page count is known. The header text is built
    ''' once and reused on every page, and the first GetFooter call only supplies the footer height.
    ''' Each pass stores the previous page and starts a new one with the header. GetLines then gets
    ''' the room left after the header and footer, e.g. 210 - 40 - 20 = 150.
    ''' </summary>
    Private Sub PrintDocument(sPrinterName As String, typConnection As IConnectionVars)
        Dim iFooterHeight As Integer
        Dim iHeaderHeight As Integer
        Dim sSnippet As String = ""
        Dim iIssue As Integer
        Try
            Dim typPrinterSettings As New System.Drawing.Printing.PrinterSettings
            typPrinterSettings.PrinterName = sPrinterName
            ' Starts with an empty array, so each stored page grows it by one.
            ReDim _sPages(-1)

            sSnippet = GetHeader(iHeaderHeight, typConnection)
            GetFooter(iFooterHeight, typConnection)

            _bMoreToCome = True

            While _bMoreToCome
                _bMoreToCome = False
                'Add the header to the page.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1
                _stbCurrentPage.Append(sSnippet)
                _iCurrPageHeight += iHeaderHeight

                iIssue = 0
                ' iIssue collects the height GetLines used, which then advances _iCurrPageHeight.
                _stbCurrentPage.Append(GetLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iIssue, typConnection))
                _iCurrPageHeight += iIssue
                iIssue = 0

                'Add the footer to the page
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))
            End While
            ' The last page is still in the builder when the loop ends.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            ' Page numbers can only be filled once all pages exist. For example, with three pages
            ' the second gets 2 for %PageNo% and 3 for %NumPages%.
            For iIssue = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iIssue))
                _stbCurrentPage.Replace("%PageNo%", CStr(iIssue + 1))
                _stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length))
                _sPages(iIssue) = _stbCurrentPage.ToString
            Next


            ' Only the first page is scanned for images.
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)

            Dim PrintPreview As New Print_Preview.PrintPreview(False)
            ' Super users open the preview in editing mode.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                PrintPreview.EditingMode = True
            End If
            PrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, typPrinterSettings, _hstImages)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the DocumentHeader template with order, supplier and company values and returns it,
    ''' with its height in iSectionHeight. The supplier code and name and the entering user's name
    ''' are looked up by ID first. Values are HTML encoded because they go into markup.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim sSnippet As String = ""
        Try
            Dim stbHeader As New StringBuilder
            Dim typSupplier As New clsCreditor
            Dim sSupCode As String = ""
            Dim sSupName As String = ""
            Dim typEnteredBy As New clsUser
            Dim sEnteredByName As String = ""
            ' Receives the format's page height; zero keeps the current page height.
            Dim decPageHeight As Decimal = 0

            stbHeader.Append(GetReportXML("DocumentHeader", typConnection, iSectionHeight, decPageHeight))
            If decPageHeight > 0 Then
                _decPageHeight = CDbl(decPageHeight)
            End If

            With _typPurchaseOrder
                typSupplier.GetDetails(.SupplierID, sSupCode, sSupName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                typEnteredBy.GetDetails(.EnteredByID, "", sEnteredByName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
                ' Prints the order number and back order number joined by a dash, e.g. 1234-2.
                stbHeader.Replace("%OrderNo%", .OrderNo & "-" & .BackOrderNo)
                stbHeader.Replace("%OrderDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(.OrderDate, "DATE_Short")))
                stbHeader.Replace("%ReceiptDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_dteReceiptDate, "DATE_Short")))
                stbHeader.Replace("%ABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
                stbHeader.Replace("%SupplierNo%", HttpUtility.HtmlEncode(sSupCode))
                stbHeader.Replace("%SupplierName%", HttpUtility.HtmlEncode(sSupName))
                stbHeader.Replace("%EnteredByName%", HttpUtility.HtmlEncode(sEnteredByName))
                stbHeader.Replace("%OrderWantedBy%", typConnection.mlpProcessor.FormatDate(.DateWanted, "DATE_Short"))
                stbHeader.Replace("%Reference%", HttpUtility.HtmlEncode(.Reference))
                stbHeader.Replace("%DeliveryDocketNo%", HttpUtility.HtmlEncode(.DeliveryDocketNo))


                sSnippet = stbHeader.ToString
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSnippet
    End Function

    ''' <summary>
    ''' Returns the DocumentFooter markup and sets iSectionHeight to its height. PrintDocument calls
    ''' it once just for the height and again to append the footer.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim sSnippet As String = ""
        Try
            Dim stbHeader As New StringBuilder

            stbHeader.Append(GetReportXML("DocumentFooter", typConnection, iSectionHeight))

            sSnippet = stbHeader.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSnippet
    End Function

    ''' <summary>
    ''' Appends order lines from _iLineCounter while space remains, adding the height used to
    ''' iSectionHeight. A line starts only if the line template plus one BatchLine row fits; e.g.
    ''' with 30 available, a line of 8 and a batch row of 6 need 14, so it fits. If a line's batch
    ''' rows overflow, the line is marked continued and left at _iLineCounter, so the next page
    ''' repeats it.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As IConnectionVars) As String
        Dim sSnippet As String = ""
        Try
            Dim stbLines As New StringBuilder
            Dim sTemplate As String = ""
            Dim iLength As Integer
            Dim iHeaderLength As Integer

            ' Y of the next row on the page, starting just below what is already there.
            Dim iTempY1 As Integer = _iCurrPageHeight
            sTemplate = GetReportXML("LineDetails", typConnection, iLength)
            GetReportXML("BatchLine", typConnection, iHeaderLength)
            ' The field is the loop variable, so after Exit For it still points at the unfinished
            ' line. After a full run it equals Count, so later pages add no lines.
            For _iLineCounter = _iLineCounter To _dtvLines.Count - 1
                If iAvailable < iLength + iHeaderLength Then
                    _bMoreToCome = True
                    Exit For
                End If

                ' Replace works on the whole builder, so every placeholder of the new template
                ' must be filled before the next one is appended; earlier lines have none left.
                stbLines.Append(sTemplate)
                With _dtvLines(_iLineCounter)
                    If _bLineContinued Then
                        stbLines.Replace("%Quantity%", HttpUtility.HtmlEncode(_sContinued))
                        _bLineContinued = False
                    Else
                        stbLines.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("QtyOrdered")), "Decimal"))
                    End If
                    stbLines.Replace("%LineY1%", CStr(iTempY1))
                    stbLines.Replace("%LineNo%", HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                    stbLines.Replace("%ProductCode%", HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbLines.Replace("%ProductDescription%", HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                    stbLines.Replace("%ProductShortDescription%", HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString))
                    stbLines.Replace("%ProductUOMCode%", HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
                    stbLines.Replace("%Notes%", HttpUtility.HtmlEncode(.Item("Notes").ToString))
                    iTempY1 += iLength


                    iAvailable -= iLength
                    iSectionHeight += iLength
                    ' GetBatchLines overwrites iHeaderLength with the height it used. That height
                    ' is added to the running Y and the totals, then cleared and set back to the
                    ' BatchLine height for the next line's check.
                    stbLines.Append(GetBatchLines(iTempY1, iHeaderLength, iAvailable, typConnection))
                    iTempY1 += iHeaderLength
                    iSectionHeight += iHeaderLength
                    iAvailable -= iHeaderLength
                    iHeaderLength = 0
                    GetReportXML("BatchLine", typConnection, iHeaderLength)

                    ' Batch rows ran out of room: _iLineCounter and _iBatchLineCounter are kept so
                    ' the next page resumes this line at the same batch.
                    If _bMoreToCome Then
                        _bLineContinued = True
                        Exit For
                    End If

                End With

                ' Only reached when all batches of the line fit.
                _iBatchLineCounter = 0
            Next

            sSnippet = stbLines.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSnippet
    End Function

    ''' <summary>
    ''' Fills %BatchNumber% with the batch's number, plus a star when the field is required. With
    ''' one batch or none there is no number, only "*" or nothing. With several batches it is a
    ''' leading space and the number, e.g. batch 2 of 3, when required, gives " *2".
    ''' </summary>
    Private Function GetRequiredBatchLineNumber(sSnippetIn As String, bRequired As Boolean, iBatchNumber As Integer, iNumberOfBatches As Integer, typConnection As IConnectionVars) As String
        Try
            Dim sSnippet As String = ""
            If iNumberOfBatches <= 1 Then
                If bRequired Then
                    sSnippet = sSnippetIn.Replace("%BatchNumber%", "*")
                Else
                    sSnippet = sSnippetIn.Replace("%BatchNumber%", "")
                End If
            Else
                'We need the prefix for the batch number.
                If bRequired Then
                    sSnippet = sSnippetIn.Replace("%BatchNumber%", " *" & iBatchNumber.ToString)
                Else
                    sSnippet = sSnippetIn.Replace("%BatchNumber%", " " & iBatchNumber.ToString)
                End If
            End If
            Return sSnippet
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the batch rows of the current line, from _iBatchLineCounter up to the count in
    ''' _dicNumBatches. The height used is returned in iSectionHeight, which is reset to 0 here.
    ''' Each row holds one snippet per enterable traceability field, then the QA questions for that
    ''' batch. A row that does not fit stops the loop before it is added; questions that do not fit
    ''' leave the batch flagged to continue on the next page.
    ''' </summary>
    Private Function GetBatchLines(iHeight As Integer, ByRef iSectionHeight As Integer, iAvailable As Integer, typConnection As IConnectionVars) As String
        Dim stbLines As New StringBuilder
        Dim iNumBatches As Integer
        Dim sTemplate As String = ""
        Dim iLength As Integer
        Try
            'Does the product have batch Traceability?
            Dim typProductTraceability As cls_ProductTraceability = clsProductTraceability.GetProductTraceabilityRule(CLng(_dtvLines(_iLineCounter).Item("TraceabilityID")), typConnection)
            Dim bContinued As Boolean = False
            Dim iNumberOfQuestions As Integer
            ' After an overflow, the first row on a page uses BatchLineContinued and its height
            ' and skips the traceability snippets, because the previous page already holds them.
            If _bBatchContinuedOverPage Then
                sTemplate = GetReportXML("BatchLineContinued", typConnection, iLength)
                _bBatchContinuedOverPage = False
                bContinued = True
            Else
                sTemplate = GetReportXML("BatchLine", typConnection, iLength)
            End If

            ' A line with no entry keeps zero batches, so the loop is skipped and nothing is
            ' added.
            If _dicNumBatches.ContainsKey(CLng(_dtvLines(_iLineCounter)("ID"))) Then
                iNumBatches = _dicNumBatches.Item(CLng(_dtvLines(_iLineCounter)("ID")))
            End If
            iSectionHeight = 0

            For _iBatchLineCounter = _iBatchLineCounter To iNumBatches - 1
                If iAvailable < iLength Then
                    _bMoreToCome = True
                    Exit For
                End If

                stbLines.Append(sTemplate)

                If Not bContinued Then
                    If typProductTraceability.BatchSerialEnterable Then
                        sTemplate = GetReportXML("BatchLine_Serial", typConnection)
                        stbLines.Append(GetRequiredBatchLineNumber(sTemplate, typProductTraceability.BatchSerialRequired, _iBatchLineCounter + 1, iNumBatches, typConnection))
                    End If

                    If typProductTraceability.UseByDateEnterable Then
                        sTemplate = GetReportXML("BatchLine_UseBy", typConnection)
                        stbLines.Append(GetRequiredBatchLineNumber(sTemplate, typProductTraceability.UseByDateRequired, _iBatchLineCounter + 1, iNumBatches, typConnection))
                    End If

                    If typProductTraceability.ManufactureDateEnterable Then
                        sTemplate = GetReportXML("BatchLine_MfgDate", typConnection)
                        stbLines.Append(GetRequiredBatchLineNumber(sTemplate, typProductTraceability.ManufactureDateRequired, _iBatchLineCounter + 1, iNumBatches, typConnection))
                    End If

                    'It's all done through the Snippets, so that they are considered the part of the template that must fit on the page.
                    sTemplate = GetReportXML("BatchLine", typConnection, 0, 0)
                End If
                ' This also fills the Y placeholders in the snippets just appended; the second Y
                ' sits 4 below the first.
                stbLines.Replace("%LineY1%", CStr(iHeight))
                stbLines.Replace("%LineY2%", CStr(iHeight + 4))
                iSectionHeight += iLength
                iHeight += iLength
                iAvailable -= iLength
                ' Questions start below this row with the room left, and their height comes back
                ' in iNumberOfQuestions.
                stbLines.Append(GetQAQuestions(iHeight, iNumberOfQuestions, iAvailable, typConnection))
                iSectionHeight += iNumberOfQuestions
                iHeight += iNumberOfQuestions
                iAvailable -= iNumberOfQuestions
                iNumberOfQuestions = 0
                ' After the continued row, later batches use the normal BatchLine template and
                ' height.
                If bContinued Then
                    sTemplate = GetReportXML("BatchLine", typConnection, iLength)
                    bContinued = False
                End If

                ' If all questions fit, the next batch starts at its first question; otherwise the
                ' counters stay and the loop ends.
                If Not _bMoreToCome Then
                    _iQuestionCounter = 0
                Else
                    _bBatchContinuedOverPage = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return stbLines.ToString
    End Function

    ''' <summary>
    ''' Appends the QA questions of the current line's question set, from _iQuestionCounter, adding
    ''' their height to iSectionHeight. It returns nothing when QA is off or the set ID is zero.
    ''' Question text is measured in millimetres, with a 10 point Arial font in a box 140 wide, to
    ''' count wrapped lines; each line costs the template height. Finally disposes the font and
    ''' printing system on every path.
    ''' </summary>
    Private Function GetQAQuestions(iHeight As Integer, ByRef iSectionHeight As Integer, iAvailable As Integer, typConnection As IConnectionVars) As String
        Dim iLength As Integer
        Dim stbQuestion As New StringBuilder
        Dim fntQuestion As Font = Nothing
        Dim psPrintingSystem As DevExpress.XtraPrinting.PrintingSystem = Nothing
        Try
            Dim sQuestion As String = ""
            fntQuestion = New Font("Arial", 10, FontStyle.Regular)
            Dim dblWidth As Double = 140
            Dim szfBox As New Drawing.SizeF
            psPrintingSystem = New DevExpress.XtraPrinting.PrintingSystem
            Dim brkGraph As DevExpress.XtraPrinting.BrickGraphics
            Dim sSnippet As String = ""

            brkGraph = psPrintingSystem.Graph
            brkGraph.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter
            Dim lTraceabilityApplicationID As Long = CLng(_dtvLines(_iLineCounter)("QuestionSetID"))
            If Not _bUseQA Or lTraceabilityApplicationID = 0 Then
                Return ""
            End If

            ' The view caches questions across sets: it is filtered to this set first, and the set
            ' is loaded only when the filter shows no rows.
            If _dtvQAQuestions IsNot Nothing Then
                _dtvQAQuestions.RowFilter = "QuestionSetID = " & CStr(lTraceabilityApplicationID)
            End If
            If _dtvQAQuestions Is Nothing OrElse _dtvQAQuestions.Count = 0 Then
                Dim dtsQA_QuestionSet As DataSet = clsQA_QuestionSet.GetQA_QuestionSetQuestions(lTraceabilityApplicationID, typConnection)
                If _dtvQAQuestions Is Nothing Then
                    _dtvQAQuestions = New DataView(dtsQA_QuestionSet.Tables(0))
                Else
                    ' Merged rows fall under the filter already set, so the view then shows only
                    ' this set.
                    _dtvQAQuestions.Table.Merge(dtsQA_QuestionSet.Tables(0))
                    _dtvQAQuestions.Table.AcceptChanges()
                End If
            End If

            For _iQuestionCounter = _iQuestionCounter To _dtvQAQuestions.Count - 1
                ' The template and its height per line follow the answer type: numeric for Integer
                ' or Decimal, yes/no for Yes_No, and text otherwise.
                Select Case _dtvQAQuestions(_iQuestionCounter)("AnswerType")
                    Case eAnswerType.Integer, eAnswerType.Decimal
                        sSnippet = GetReportXML("NumericQuestion", typConnection, iLength)
                    Case eAnswerType.Yes_No
                        sSnippet = GetReportXML("YesNoQuestion", typConnection, iLength)
                    Case Else
                        sSnippet = GetReportXML("TextQuestion", typConnection, iLength)
                End Select
                ' A question starts only if at least one line of it fits.
                If iAvailable < iLength Then
                    _bMoreToCome = True
                    Exit For
                End If

                stbQuestion.Append(sSnippet)

                Dim iLineCount As Integer = 0
                Dim iChars As Integer = 0
                sQuestion = _dtvQAQuestions(_iQuestionCounter)("Question").ToString
                ' Each pass counts one more line height and relies on GetWrapText to move iChars
                ' past the text that fits.
                While iChars < sQuestion.Length And Not _bMoreToCome

                    iLineCount += iLength
                    Print_Preview.PrintPreview_CommonFunction.GetWrapText(szfBox, sQuestion, dblWidth, iLineCount, brkGraph, fntQuestion, iChars)

                    ' If text remains and another line will not fit, the question's snippet is
                    ' removed and the loop ends with _iQuestionCounter at this question, so the
                    ' whole question prints on the next page. E.g. with 12 available and 5 per
                    ' line, the second line makes 10 and leaves 2, so the question moves.
                    If iChars < sQuestion.Length AndAlso iAvailable - iLineCount < iLength Then
                        'Check we can fit the next line on the page
                        _bMoreToCome = True
                        stbQuestion.Length -= sSnippet.Length
                        Exit For
                    End If
                End While
                ' Empty question text still takes one line.
                If iLineCount = 0 Then
                    iLineCount = iLength
                End If
                With _dtvQAQuestions(_iQuestionCounter)
                    stbQuestion.Replace("%LineY1%", CStr(iHeight))
                    stbQuestion.Replace("%LineY2%", CStr(iHeight + 4))
                    ' The template gets the total wrapped height; e.g. three lines of 5 give 15.
                    stbQuestion.Replace("%LineHeight%", CStr(iLineCount))
                    stbQuestion.Replace("%QuestionText%", HttpUtility.HtmlEncode(.Item("Question").ToString))
                End With

                iHeight += iLineCount
                iSectionHeight += iLineCount
                iAvailable -= iLineCount
            Next
            ' Adds a gap of 3 after the questions to the reported height without taking it from
            ' iAvailable. It is added also when the loop stopped early.
            iSectionHeight += 3
            Return stbQuestion.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If fntQuestion IsNot Nothing Then
                fntQuestion.Dispose()
            End If
            If psPrintingSystem IsNot Nothing Then
                psPrintingSystem.Dispose()
            End If
        End Try
        Return stbQuestion.ToString
    End Function

    ''' <summary>
    ''' Looks up a named template in the shared cache: markup from TextField4, section height from
    ''' NumField1 and page height from NumField2. An unknown name returns an empty string and leaves
    ''' both heights as the caller set them. For this reason GetLines clears iHeaderLength before
    ''' looking up BatchLine again.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, typConnection As IConnectionVars, Optional ByRef iSectionHeight As Integer = 0, Optional ByRef iPageHeight As Integer = 0) As String
        Dim sPrintFormat As String = ""
        Try
            Dim typPrintForm As cls_Param = DirectCast(_hstPrintFormats.Item(sReportName), cls_Param)

            If typPrintForm IsNot Nothing Then
                sPrintFormat = typPrintForm.TextField4
                iSectionHeight = CInt(typPrintForm.NumField1)
                iPageHeight = CInt(typPrintForm.NumField2)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sPrintFormat
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Marks the object disposed, then releases the line and question views if they were created.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)

        If _dtvLines IsNot Nothing Then
            _dtvLines.Dispose()
        End If

        If _dtvQAQuestions IsNot Nothing Then
            _dtvQAQuestions.Dispose()
        End If
    End Sub

#End Region

End Class
