' Builds consignment printouts in two ways and sends them to a preview, a printer or a PDF file.
' The standard path asks GetPrintingInfo for a "webconsignment" report and a "webconsignmentcopy"
' report, drops any whose template comes back empty, and adds barcode images. PrintConsign,
' PrintConsignmentToPDF and their callers stop when nothing is left. The quote path has
' SetPrintWebQuoteData fill placeholders in one page template from named tables, number that page
' and append terms-and-conditions pages. PrintWebQuote and PrintWebQuoteToPDF then preview or
' export the result. The only shared state is a client-preference object that is built once and
' reused by every call.
Imports System.Drawing.Printing
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports Print_Preview

Public Class clsConsignmentPrintWeb
    ''' <summary>
    ''' Cached preference object shared by all callers; it stays Nothing until typClientPref is
    ''' first read.
    ''' </summary>
    Private Shared _typClientPref As clsDefaultValueVar
    Public Shared ReadOnly Property typClientPref(ByVal typConnection As IConnectionVars) As clsDefaultValueVar
        Get
            ' The object is built on first access from whichever connection is passed then; later
            ' calls get the same instance whatever connection they supply.
            If _typClientPref Is Nothing Then
                _typClientPref = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If
            Return _typClientPref
        End Get
    End Property


#Region "Utilities"
    ''' <summary>
    ''' Builds a file name from a delimited string using its first and third items, e.g. "A|B|C"
    ''' split on "|" gives "A - C.PDF", before clsCommonFunctions.GetValidFilename adjusts it.
    ''' Returns an empty string when there are fewer than three items or an exception occurs.
    ''' </summary>
    Private Shared Function GetPdfFilename(ByVal sDelimitedContent As String, ByVal chrDelimiter As Char, ByVal typConnection As IConnectionVars) As String
        GetPdfFilename = ""
        Try
            Dim saItems() As String = sDelimitedContent.Split(chrDelimiter)
            If IsArray(saItems) = False Then Exit Function
            If saItems.Length <= 2 Then Exit Function

            GetPdfFilename = saItems(0) & " - " & saItems(2).ToString
            GetPdfFilename &= ".PDF"

            GetPdfFilename = clsCommonFunctions.GetValidFilename(GetPdfFilename, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' The return value starts as an empty instance, not Nothing, so callers can always test
    ''' ReportInfo.Count; any exception leaves that empty instance as the result.
    ''' </summary>
    Private Shared Function GetPrintingInfo(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As cls_PrintingInfo_Multiple
        GetPrintingInfo = New cls_PrintingInfo_Multiple()
        Try
            Dim pmiPrintingInfo As New cls_PrintingInfo_Multiple
            Dim prifInfoDetailed As cls_PrintingInfo_Multiple.cls_ReportInfo
            Dim liEmptyDatasets As New Generic.List(Of cls_PrintingInfo_Multiple.cls_ReportInfo)
            ' Val turns a missing or non-numeric preference id into 0, which is then passed as the
            ' operational-address condition.
            Dim Id As Long = Val(typClientPref(typConnection).GetValue("CLIENT_PREFERENCES_FIELDS", EnumReturnValue.Id))
            prifInfoDetailed = New cls_PrintingInfo_Multiple.cls_ReportInfo
            With prifInfoDetailed
                ' Both reports get identical conditions and differ only in report name.
                .Condition("%consignmentid%") = lConsignmentID
                .Condition("%PrintOperationalAddress%") = Id
                .ReportName = "webconsignment"
            End With
            pmiPrintingInfo.ReportInfo.Add(prifInfoDetailed)

            prifInfoDetailed = New cls_PrintingInfo_Multiple.cls_ReportInfo
            With prifInfoDetailed
                .Condition("%consignmentid%") = lConsignmentID
                .Condition("%PrintOperationalAddress%") = Id
                .ReportName = "webconsignmentcopy"
            End With
            pmiPrintingInfo.ReportInfo.Add(prifInfoDetailed)

            For Each prifInfo As cls_PrintingInfo_Multiple.cls_ReportInfo In pmiPrintingInfo.ReportInfo
                With prifInfo
                    ' Loads the template, dataset and images for each report using its name and
                    ' conditions; the template is checked straight afterwards to decide whether
                    ' the report is kept.
                    clsPrinting.GetPrintingData(.ReportName, .ReportDataset, ._ReportXML, .ReportImages, typConnection, .Condition, 0)
                    ' Reports with no template are only collected here and removed after the loop,
                    ' because changing the collection while it is being enumerated would break the
                    ' For Each.
                    If ._ReportXML = "" Then
                        liEmptyDatasets.Add(prifInfo)
                        Continue For
                    End If

                    ' Replacement is case-insensitive, so "%username%" in a template is filled as
                    ' well.
                    ._ReportXML = Replace(._ReportXML, "%UserName%", typConnection.chlHandler.UserName, Compare:=CompareMethod.Text)
                    ._ReportXML = Replace(._ReportXML, "%PrintedOn%", typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime"), Compare:=CompareMethod.Text)
                End With
            Next

            'remove empty datasets from printing instance
            For Each prifInfo As cls_PrintingInfo_Multiple.cls_ReportInfo In liEmptyDatasets
                pmiPrintingInfo.ReportInfo.Remove(prifInfo)
            Next
            liEmptyDatasets.Clear()

            'set printing info to return value
            If pmiPrintingInfo.ReportInfo.Count < 1 Then
                Exit Function
            End If

            pmiPrintingInfo.ParentObject_Optional = typConnection.chlHandler.ApplicationObject
            For Each prifInfo As cls_PrintingInfo_Multiple.cls_ReportInfo In pmiPrintingInfo.ReportInfo
                With prifInfo
                    ' Barcodes come from the first row of the first table; an empty table throws
                    ' here and is caught, so the caller receives the empty instance rather than a
                    ' half-built one.
                    .ReportImages("BARCODE_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT", CStr(.ReportDataset.Tables(0).Rows(0).Item("Consignment_Number")), typConnection, False)
                    .ReportImages("BARCODE_CONS_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT", CStr(.ReportDataset.Tables(0).Rows(0).Item("Consignment_Reference")), typConnection, False)
                End With
            Next

            ' Assigned only at the end, so a failure anywhere above never returns partially
            ' prepared reports.
            GetPrintingInfo = pmiPrintingInfo

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "1 Page, Barcoded"    'Standard
    'standard, combined print preview
    Public Shared Function PrintConsignment(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' No printer settings are passed, so PrintConsign shows a preview.
            PrintConsignment = PrintConsign(lConsignmentID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    'print to printer with specified settings
    Public Shared Function PrintConsignmentToPrinter(ByVal lConsignmentID As Long, ByVal pstSettings As PrinterSettings, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Passing settings makes PrintConsign print directly instead of previewing.
            PrintConsignmentToPrinter = PrintConsign(lConsignmentID, typConnection, pstSettings)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    'called from the other two print procedures
    'no printer settings means print preview
    Private Shared Function PrintConsign(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars, Optional ByVal pstSettings As PrinterSettings = Nothing) As Boolean
        Try
            Dim pprPrintPreview As New PrintPreview(False)
            Dim pmiPrintingInfo As New cls_PrintingInfo_Multiple
            pmiPrintingInfo = GetPrintingInfo(lConsignmentID, typConnection)
            ' With no reports to print, the function falls through and returns its default value,
            ' False.
            If pmiPrintingInfo.ReportInfo.Count < 1 Then Exit Function

            ' Super users get a preview they can edit.
            If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then pprPrintPreview.EditingMode = True
            ' SuppressErrors is set on the PrintPreview class rather than the instance, and this
            ' method never sets it back to False, so it stays in effect for later calls.
            If typConnection.chlHandler.SuppressMessages() = True Then PrintPreview.SuppressErrors = True
            If pstSettings Is Nothing = False Then
                pprPrintPreview.PrintToPrinter(pmiPrintingInfo, pstSettings)
            Else
                pprPrintPreview.PrintPreview(pmiPrintingInfo)
            End If
            ' While errors are suppressed, the preview stores its exception instead of showing it;
            ' it is reported here and then cleared so the next print does not report it again.
            If PrintPreview.SuppressErrors = True AndAlso PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
            End If
            ' True is returned even when an error was reported from ErrorException just above.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns False for an empty file name or when no report survives GetPrintingInfo. The output
    ''' path is simple concatenation, so the folder must end with a separator: "out\" &amp; "a.pdf"
    ''' gives "out\a.pdf", while "out" &amp; "a.pdf" gives "outa.pdf".
    ''' </summary>
    Public Shared Function PrintConsignmentToPDF(ByVal lConsignmentID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As IConnectionVars) As Boolean
        PrintConsignmentToPDF = False
        Try
            If sFilename = "" Then Exit Function
            Dim pmiPrintingInfo As New cls_PrintingInfo_Multiple
            pmiPrintingInfo = GetPrintingInfo(lConsignmentID, typConnection)
            If pmiPrintingInfo.ReportInfo.Count < 1 Then Exit Function

            ' The result of clsPrinting.PrintToPDF becomes this function's result.
            PrintConsignmentToPDF = clsPrinting.PrintToPDF(pmiPrintingInfo, sPdfOutputFolder & sFilename, typConnection)
            pmiPrintingInfo = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "PDF - Web Consignment Quote"                           'Web Consignment Quote

    ''' <summary>
    ''' Fills sPages (by reference) with one quote page followed by the terms-and-conditions pages,
    ''' and fills hstImages through GetPrintingData. Returns False when the data cannot be loaded,
    ''' the dataset has no tables, or an exception occurs, for example when CompanyInfo, LinesTotal
    ''' or ExtraCharges is missing or has no row.
    ''' </summary>
    Private Shared Function SetPrintWebQuoteData(ByVal lConsignmentID As Long, ByRef prnPreview As PrintPreview, ByRef sPages() As String, ByRef hstImages As Hashtable, ByVal typConnection As IConnectionVars) As Boolean
        SetPrintWebQuoteData = False
        Try
            Dim dsData As New DataSet
            Dim sReportXML As String = ""
            Dim hstParams As New Hashtable
            Dim sPage As String = ""
            ' A zero-length array gives UBound = -1, so the first append below lands at index 0.
            ReDim sPages(-1)

            hstParams("%connoteid%") = lConsignmentID
            If clsPrinting.GetPrintingData("WebConsignment_Quote", dsData, sReportXML, hstImages, typConnection, hstParams, 0) = False Then Exit Function
            ' When the dataset is Nothing, no quote page is added, but the terms pages are still
            ' appended and the function returns True.
            If IsNothing(dsData) = False Then
                With dsData
                    If .Tables.Count < 1 Then Exit Function
                    sPage = sReportXML

                    With .Tables("CompanyInfo")
                        ' Text fields are HTML-encoded so characters such as & or < cannot break
                        ' the template markup; numbers and dates go through the formatter and are
                        ' not encoded.
                        sPage = sPage.Replace("%CompanyInfo.CompanyInformation%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("CompanyInformation").ToString))
                        sPage = sPage.Replace("%CompanyInfo.ABN%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("Company_ABN").ToString))
                    End With

                    With .Tables("LinesTotal")
                        sPage = sPage.Replace("%LinesTotal.TotalWeight%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0).Item("TotalWeight").ToString), "Decimal"))
                        sPage = sPage.Replace("%LinesTotal.TotalCubic%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0).Item("TotalCubic").ToString), "Decimal"))
                    End With

                    ' The first table holds the quote lines; header values are taken from its
                    ' first row only.
                    With .Tables(0)
                        If .Rows.Count > 0 Then
                            sPage = sPage.Replace("%Consignment_Number%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("Consignment_Number").ToString()))
                            sPage = sPage.Replace("%Consignment_Date%", typConnection.mlpProcessor.FormatDate(CDate(.Rows(0).Item("Consignment_Date")), "Date_Short"))

                            sPage = sPage.Replace("%HeaderChargeTo%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("HeaderChargeTo").ToString()))
                            sPage = sPage.Replace("%Instructions%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("Instructions").ToString()))
                            sPage = sPage.Replace("%HeaderSender%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("HeaderSender").ToString()))
                            sPage = sPage.Replace("%HeaderReceiver%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("HeaderReceiver").ToString()))

                            sPage = sPage.Replace("%Consignment.SalesmanName%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("SalesmanName").ToString()))
                            sPage = sPage.Replace("%Consignment.SubTotal%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0).Item("Subtotal").ToString()), "Currency"))
                            sPage = sPage.Replace("%Consignment.ExtraCharges%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0).Item("ExtraCharges").ToString()), "Currency"))
                            sPage = sPage.Replace("%Consignment.Tax%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0).Item("Tax").ToString()), "Currency"))
                            sPage = sPage.Replace("%Consignment.Total%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0).Item("Total").ToString()), "Currency"))
                        End If

                        ' Exactly twelve line slots are processed (i runs from 0 to 11, giving
                        ' placeholders 1 to 12). With 3 rows, slots 1 to 3 are filled and 4 to 12
                        ' are blanked; rows past the twelfth are ignored. The closing % keeps
                        ' "%Reference1%" from matching inside "%Reference10%".
                        Dim i As Integer = 0
                        Dim iPos As Integer
                        Do
                            iPos = i + 1
                            If i > .Rows.Count - 1 Then
                                sPage = sPage.Replace("%Reference" & iPos & "%", "")
                                sPage = sPage.Replace("%Items" & iPos & "%", "")
                                sPage = sPage.Replace("%Pallets" & iPos & "%", "")
                                sPage = sPage.Replace("%Commodity" & iPos & "%", "")
                                sPage = sPage.Replace("%Description" & iPos & "%", "")
                                sPage = sPage.Replace("%Consignment.Weight" & iPos & "%", "")
                                sPage = sPage.Replace("%Consignment.Height" & iPos & "%", "")
                                sPage = sPage.Replace("%Consignment.Width" & iPos & "%", "")
                                sPage = sPage.Replace("%Consignment.Length" & iPos & "%", "")
                                sPage = sPage.Replace("%Consignment.Cubic" & iPos & "%", "")

                            Else
                                sPage = sPage.Replace("%Reference" & iPos & "%", System.Web.HttpUtility.HtmlEncode(.Rows(i).Item("Reference").ToString()))
                                sPage = sPage.Replace("%Items" & iPos & "%", System.Web.HttpUtility.HtmlEncode(.Rows(i).Item("Items").ToString()))
                                sPage = sPage.Replace("%Pallets" & iPos & "%", System.Web.HttpUtility.HtmlEncode(.Rows(i).Item("Pallets").ToString()))
                                sPage = sPage.Replace("%Commodity" & iPos & "%", System.Web.HttpUtility.HtmlEncode(.Rows(i).Item("CommodityCode").ToString()))
                                sPage = sPage.Replace("%Description" & iPos & "%", System.Web.HttpUtility.HtmlEncode(.Rows(i).Item("Description").ToString()))
                                sPage = sPage.Replace("%Consignment.Weight" & iPos & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(i).Item("Weight").ToString()), "Decimal"))
                                sPage = sPage.Replace("%Consignment.Height" & iPos & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(i).Item("Height").ToString()), "Decimal"))
                                sPage = sPage.Replace("%Consignment.Width" & iPos & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(i).Item("Width").ToString()), "Decimal"))
                                sPage = sPage.Replace("%Consignment.Length" & iPos & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(i).Item("Length").ToString()), "Decimal"))
                                sPage = sPage.Replace("%Consignment.Cubic" & iPos & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(i).Item("Cubic").ToString()), "Decimal"))
                            End If
                            i += 1
                        Loop While i <= 11
                    End With

                    'Extra Charges
                    With .Tables("ExtraCharges")
                        ' Same slot scheme for extra charges, but with nine slots (i from 0 to 8).
                        Dim i As Integer = 0
                        Dim iPos As Integer
                        Do
                            iPos = i + 1
                            If i > .Rows.Count - 1 Then
                                sPage = sPage.Replace("%ExtraCharges.Description" & iPos & "%", "")
                                sPage = sPage.Replace("%ExtraCharges.Total" & iPos & "%", "")
                            Else
                                sPage = sPage.Replace("%ExtraCharges.Description" & iPos & "%", System.Web.HttpUtility.HtmlEncode(.Rows(i).Item("Description").ToString()))
                                sPage = sPage.Replace("%ExtraCharges.Total" & iPos & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(i).Item("Total").ToString()), "Currency"))
                            End If

                            i += 1
                        Loop While i <= 8

                    End With
                    ' Appends the filled quote page; this is the only page built from the
                    ' template.
                    ReDim Preserve sPages(UBound(sPages) + 1)
                    sPages(UBound(sPages)) = sPage
                End With
            End If
            ' Page numbers are applied before the terms pages are appended, so only quote pages
            ' are counted; a single quote page is labelled "1 / 1".
            For i As Integer = 0 To UBound(sPages)
                sPages(i) = sPages(i).Replace("%PageNo%", (i + 1) & " / " & sPages.Length)
            Next
            ' Terms pages are appended unchanged and keep no %PageNo% substitution.
            Dim sTsAndCsPages() As String = clsTermsAndConditions.TermsAndConditionsPrintingPages(typConnection)
            For i As Integer = 0 To UBound(sTsAndCsPages)
                ReDim Preserve sPages(UBound(sPages) + 1)
                sPages(UBound(sPages)) = sTsAndCsPages(i)
            Next

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Builds the quote pages and shows them in a preview; returns False when SetPrintWebQuoteData
    ''' fails.
    ''' </summary>
    Public Shared Function PrintWebQuote(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As Boolean
        PrintWebQuote = False
        Try
            Dim prnPreview As New PrintPreview(False)
            Dim sPages() As String = Nothing
            Dim hstImages As New Hashtable

            PrintWebQuote = SetPrintWebQuoteData(lConsignmentID, prnPreview, sPages, hstImages, typConnection)
            ' SetPrintWebQuoteData has already reported any error, so this only stops before
            ' previewing.
            If PrintWebQuote = False Then Exit Function

            ' As with the consignment preview, super users get editing mode.
            If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then prnPreview.EditingMode = True
            prnPreview.PrintPreview(sPages, typConnection.chlHandler.ApplicationObject, hstImages, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same page building as PrintWebQuote, but writes a PDF without the super-user editing step.
    ''' The path is the folder and file name joined directly, so the folder needs a trailing
    ''' separator.
    ''' </summary>
    Public Shared Function PrintWebQuoteToPDF(ByVal lConsignmentID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As IConnectionVars) As Boolean
        PrintWebQuoteToPDF = False
        Try
            Dim prnPreview As New PrintPreview(False)
            Dim sPages() As String = Nothing
            Dim hstImages As New Hashtable

            PrintWebQuoteToPDF = SetPrintWebQuoteData(lConsignmentID, prnPreview, sPages, hstImages, typConnection)
            If PrintWebQuoteToPDF = False Then Exit Function

            ' The return value is still True from SetPrintWebQuoteData; a failure inside
            ' PrintToPDF only changes it if an exception reaches the Catch, which leaves it True
            ' after reporting.
            prnPreview.PrintToPDF(sPdfOutputFolder & sFilename, sPages, typConnection.chlHandler.ApplicationObject, hstImages, Nothing)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
