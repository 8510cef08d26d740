' Builds and prints receipt labels for stock order lines, either from a query over an order's
' lines and batch details or for a single warehouse batch bin. GetReceiptLabelCountData runs the
' SQL from GetSQL_ReceiptLabelCount. Print turns each result row into a LabelDetails through
' GetLabelDetails, fills a copy of the label template with GetLabel, and repeats that copy
' NoLabels times before handing the whole array to PrintPreview. PrintLabelsForStock takes the
' same GetLabel path for one label built by GetLabelDetailsForStock. GetLabel also writes product
' and batch barcode images into the shared hstImages table, using GetBatchBarcode for the batch
' text. Every method catches its exceptions and reports them through
' typConnection.chlHandler.Err_Handler.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports Print_Preview
Imports System.Drawing.Printing
''' <summary>
''' All members are Shared, so the class holds no state of its own; only the hstImages table and the
''' LabelDetails values pass between calls.
''' </summary>
Public Class clsStockOrderReceiptLabels

#Region " Structures "
    ''' <summary>
    ''' One label's field values. A Date field left at its default (year 1) means no date. BatchID
    ''' is the row index in Print and 1 for stock labels, and it keys the batch barcode image.
    ''' </summary>
    Public Structure LabelDetails
        Public LineNo As Integer
        Public OrderNo As String
        Public Reference As String
        Public CustomerReference As String
        Public PrincipalCode As String
        Public PrincipalName As String
        Public SupplierName As String
        Public ReceiptDate As Date
        Public ProductCode As String
        Public ProductDesc As String
        ''' <summary>
        ''' Number of copies of this label that Print emits; 0 or less means the row prints nothing.
        ''' </summary>
        Public NoLabels As Integer
        ''' <summary>
        ''' Holds either the batch text or a dotted write-in line. BatchDataExists tells the two
        ''' apart, so the placeholder never reaches the batch barcode.
        ''' </summary>
        Public Batch As String
        Public UseByDate As Date
        Public MfgDate As Date
        Public GradeCode As String
        Public GradeDesc As String
        Public BatchDataExists As Boolean
        Public TraceabilityID As Long
        Public Allergens As String
        Public BatchID As Integer
        ''' <summary>
        ''' Pallet conversion quantity; 0 when the product has no pallet UOM, which leaves the
        ''' %PalletQty% field blank.
        ''' </summary>
        Public PalletQty As Integer
    End Structure
#End Region


#Region " Functions Processor Properties and Methods "

#Region " Other Functions "
    ''' <summary>
    ''' Runs the receipt label query for one order, or for one line of it, and returns the DataSet
    ''' that Print expects. A DatasetIsEmpty result of -1 is reported, but the DataSet is still
    ''' returned, so callers must check for rows themselves.
    ''' </summary>
    Public Shared Function GetReceiptLabelCountData(ByVal lStockOrderID As Long,
                                                    ByVal lStockOrderLineID As Long,
                                                    ByVal lReceiptedID As Long,
                                                    ByVal iDefaultBatches As Integer,
                                                    ByVal lDefaultStorageUOM As Long,
                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
        Dim dtsTemp As DataSet = New DataSet
        Dim sSQLCriteria As String = ""

        Try
            'Add Where SQL Criteria
            sSQLCriteria = GetSQL_ReceiptLabelCount(lStockOrderID, lStockOrderLineID, lReceiptedID, iDefaultBatches, lDefaultStorageUOM, typConnection)

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQLCriteria)
            ' -1 means the connector recorded an error; an empty but successful result is not
            ' reported here.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsTemp) = -1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsTemp
    End Function


    ''' <summary>
    ''' Builds one row per order line and batch detail. StockOrderBatchDetail is LEFT JOINed, so a
    ''' line with three batch details yields three rows and a line with none yields one row with
    ''' NULL batch columns. When the order's StatusID equals lReceiptedID, quantities, receipt date
    ''' and label counts come from the batch detail rows; otherwise they come from the order line
    ''' and the current date.
    ''' </summary>
    Private Shared Function GetSQL_ReceiptLabelCount(ByVal lStockOrderID As Long,
                                                    ByVal lStockOrderLineID As Long,
                                                    ByVal lReceiptedID As Long,
                                                    ByVal iDefaultBatches As Integer,
                                                    ByVal lDefaultStorageUOM As Long,
                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL &= "  SELECT " & vbNewLine
            sSQL &= "    SOL.ID AS StockOrderLineID " & vbNewLine
            sSQL &= "  , SOL.LineNumber " & vbNewLine
            sSQL &= "  , SOL.StockOrderID " & vbNewLine
            sSQL &= "  , SOL.ProductID " & vbNewLine
            sSQL &= "  , SOL.ProductDesc " & vbNewLine
            sSQL &= "  , PR.ProductGroupID" & vbNewLine
            sSQL &= "  , PR.TraceabilityID" & vbNewLine
            ' Receipted orders report each batch's own quantities; open orders repeat the line
            ' totals on every row.
            sSQL &= "  , CASE WHEN SO.StatusID = " & lReceiptedID & " THEN SOBD.SOHQtyOrdered ELSE SOL.SOHQtyOrdered END AS SOHQtyOrdered " & vbNewLine
            sSQL &= "  , CASE WHEN SO.StatusID = " & lReceiptedID & " THEN SOBD.SOHQtyReceived ELSE SOL.SOHQtyReceived END AS SOHQtyReceived " & vbNewLine
            ' For a receipted order this column carries the batch's received quantity even though
            ' it is aliased QtyOrdered.
            sSQL &= "  , CASE WHEN SO.StatusID = " & lReceiptedID & " THEN SOBD.QtyReceived ELSE SOL.QtyOrdered END AS QtyOrdered " & vbNewLine
            sSQL &= "  , SO.OrderNo " & vbNewLine
            sSQL &= "  , SO.BackOrderNo " & vbNewLine
            sSQL &= "  , SO.Reference " & vbNewLine
            sSQL &= "  , SO.CustomerReference " & vbNewLine
            sSQL &= "  , SO.StatusID " & vbNewLine
            sSQL &= "  , SO.SupplierName " & vbNewLine
            sSQL &= "  , CASE WHEN SO.StatusID = " & lReceiptedID & " THEN SO.ReceiptDate ELSE GETDATE() END AS ReceiptDate " & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "PR", "PR_ML", "ProductCode") & vbNewLine
            sSQL &= "  , StorageUOM.UOMID AS St_UOMID " & vbNewLine
            sSQL &= "  , StorageUOM.ConversionQty AS St_ConvQty " & vbNewLine
            ' NoLabels is the quantity divided by the storage UOM conversion, rounded up by adding
            ' 0.499 before rounding to whole units. 250 units with a conversion of 100 gives 2.5 +
            ' 0.499 = 2.999, so 3 labels, while 200 gives 2.499, so 2. Lines with ProductID 0 use
            ' their quantity undivided.
            sSQL &= "  , CASE WHEN SOL.ProductID = 0 THEN  " & vbNewLine
            sSQL &= "        CASE WHEN SO.StatusID = " & lReceiptedID & " THEN  " & vbNewLine
            sSQL &= "            ROUND(SOBD.SOHQtyReceived + 0.499, 0) " & vbNewLine
            sSQL &= "        ELSE " & vbNewLine
            sSQL &= "            ROUND(SOL.SOHQtyOrdered + 0.499, 0) " & vbNewLine
            sSQL &= "        END " & vbNewLine
            sSQL &= "    ELSE " & vbNewLine
            sSQL &= "        CASE WHEN SO.StatusID = " & lReceiptedID & " THEN  " & vbNewLine
            sSQL &= "            ROUND(SOBD.SOHQtyReceived / StorageUOM.ConversionQty + 0.499, 0) " & vbNewLine
            sSQL &= "        ELSE " & vbNewLine
            sSQL &= "            ROUND(SOL.SOHQtyOrdered / StorageUOM.ConversionQty + 0.499, 0) " & vbNewLine
            sSQL &= "        END " & vbNewLine
            sSQL &= "    END AS NoLabels " & vbNewLine
            ' Receipted orders already have batch rows, so NoBatches is 0; open orders get the
            ' caller's default batch count.
            sSQL &= "  , CASE WHEN SO.StatusID = " & lReceiptedID & " THEN 0 ELSE " & iDefaultBatches & " END AS NoBatches " & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_UOM", "P_UOM_ML", "UOMCode") & vbNewLine
            sSQL &= "  , [SOBD].[ID] AS [BatchDetailID] " & vbNewLine
            sSQL &= "  , [SOBD].[UseByDate] " & vbNewLine
            sSQL &= "  , [SOBD].[SerialBatch] " & vbNewLine
            sSQL &= "  , [SOBD].[MfgDate] " & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_GR", "P_GR_ML", "GradeCode") & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_GR", "P_GR_ML", "GradeDesc") & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "DR", "DR_ML", "PrincipalCode") & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "DR", "DR_ML", "PrincipalName") & vbNewLine
            ' Products with MakeItem = 1 take their allergens from their components through the
            ' database function; other products use their own allergens.
            sSQL &= "  , CASE WHEN PR.MakeItem = 1 THEN dbo.GetProductComponentAllergens(PR.ID) ELSE dbo.GetProductAllergens(PR.ID) END AS Allergens " & vbNewLine
            ' ISNULL turns a missing pallet UOM into 0, which GetLabelDetails can pass through
            ' CInt and GetLabel prints as blank.
            sSQL &= "  , ISNULL(PalletUOM.ConversionQty, 0) AS PalletQty " & vbNewLine
            sSQL &= "  FROM" & vbTab & "StockOrderLine AS SOL " & vbNewLine
            sSQL &= "  LEFT JOIN StockOrder AS SO ON SO.ID = SOL.StockOrderID " & vbNewLine
            sSQL &= "  LEFT JOIN Product AS PR ON PR.ID = SOL.ProductID " & vbNewLine
            sSQL &= "  LEFT JOIN Product_ML AS PR_ML ON PR_ML.ProductID = PR.ID AND PR_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            ' This join supplies the ConversionQty divisor for NoLabels. The branch below decides
            ' which alternative UOM row is matched.
            sSQL &= "  LEFT JOIN ProdAltUOM AS StorageUOM ON StorageUOM.PrincipalID = PR.PrincipalID "
            sSQL &= "           AND StorageUOM.ProductID = PR.ID "
            ' When the storage-UOM default equals the YESNO parameter ID looked up here, the
            ' product's own Storage_UOMID is used. Otherwise the alternative UOM with the largest
            ' ConversionQty is used, so labels count the biggest pack size.
            If lDefaultStorageUOM = clsParamVar.GetID(typConnection, "YESNO", 1, ReturnTypes.NumField1, False) Then
                sSQL &= "       AND StorageUOM.UOMID = PR.Storage_UOMID " & vbNewLine
            Else
                sSQL &= "       AND StorageUOM.UOMID = (SELECT TOP 1 UOMID " & vbNewLine
                sSQL &= "                               FROM  ProdAltUOM " & vbNewLine
                sSQL &= "                               WHERE ProductID = PR.ID " & vbNewLine
                sSQL &= "                               AND   PrincipalID = PR.PrincipalID " & vbNewLine
                sSQL &= "                               ORDER BY ConversionQty DESC ) " & vbNewLine
            End If
            ' ProductUOM is the line's ordered UOM and only feeds the UOMCode column.
            sSQL &= "  LEFT JOIN ProdAltUOM AS ProductUOM ON ProductUOM.ID = SOL.ProductUOMID " & vbNewLine
            sSQL &= "  LEFT JOIN Param AS P_UOM ON P_UOM.ID = ProductUOM.UOMID " & vbNewLine
            sSQL &= "  LEFT JOIN Param_ML AS P_UOM_ML ON P_UOM_ML.ParamID = P_UOM.ID AND P_UOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQL &= "  LEFT JOIN StockOrderBatchDetail SOBD  ON SOL.ID = SOBD.StockOrderLineID " & vbNewLine
            sSQL &= "  LEFT JOIN Param P_GR ON P_GR.ID = SOBD.GradeID " & vbNewLine
            sSQL &= "  LEFT JOIN Param_ML AS P_GR_ML ON P_GR_ML.ParamID = P_GR.ID AND P_GR_ML.LanguageID =  " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQL &= "  LEFT JOIN WMS_Principal AS PL ON PL.ID = SO.PrincipalID " & vbNewLine
            sSQL &= "  LEFT JOIN Debtor DR ON DR.ID = PL.CustomerID " & vbNewLine
            sSQL &= "  LEFT JOIN Debtor_ML AS DR_ML ON DR_ML.DebtorID = DR.ID AND DR_ML.LanguageID =  " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            ' The pallet UOM is the first UNIT_OF_MEASURE parameter with FlagField1 = 1.
            sSQL &= "  LEFT JOIN ProdAltUOM AS PalletUOM ON PalletUOM.ProductID = SOL.ProductID AND PalletUOM.UOMID = " & vbNewLine
            sSQL &= "              (SELECT TOP 1 ID FROM Param WHERE Param = 'UNIT_OF_MEASURE' AND FlagField1 = 1) " & vbNewLine
            ' This filter drops rows without a matching StockOrder, so the LEFT JOIN to StockOrder
            ' behaves as an inner join.
            sSQL &= "  WHERE SO.ID = " & lStockOrderID & vbNewLine
            ' A line ID of 0 or less returns every line of the order.
            If lStockOrderLineID > 0 Then
                sSQL &= "  AND SOL.ID = " & lStockOrderLineID & vbNewLine
            End If
        Catch ex As Exception
            ' On failure the returned SQL logs the error in the database instead of selecting
            ' label data, so the caller's query still runs.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Fills the label template once per result row and sends all copies together to a printer or
    ''' to the preview. The template is chosen from the first row's StatusID, so all rows are
    ''' expected to share one order status. Reading Rows(0) means an empty table raises an
    ''' exception, which is reported and makes the method return False. True is returned once
    ''' printing or preview has run, even if PrintPreview reported a suppressed error.
    ''' </summary>
    Public Shared Function Print(ByVal dtsLabelDataSet As DataSet,
                                 ByVal iTotalLabels As Integer,
                                 ByVal dteReceiptDate As Date,
                                 ByVal sPrinterName As String,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturn As Boolean
        bReturn = False
        Try
            Dim prnList As PrinterSettings
            Dim objPreview As New PrintPreview(False)
            Dim arlParameters As Hashtable = New Hashtable
            Dim idtsPrintData As DataSet = New DataSet
            Dim sReportXML As String = ""
            Dim hstImages As New Hashtable
            Dim arlProductData As New Hashtable
            Dim arrstrXML() As String
            Dim X As Integer
            Dim j As Integer
            Dim sLabel As String = ""
            Dim typLabelDetails As LabelDetails
            ' Looked up the same way as the receipted status in GetLabelDetailsForStock.
            Dim lReceiptedID As Long = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 2, ReturnTypes.NumField1, False)

            ' Receipted orders use the prod_receiptlabels_alt template; other statuses use
            ' prod_receiptlabels.
            If dtsLabelDataSet.Tables(0).Rows(0).Item("StatusID") = lReceiptedID Then
                clsPrinting.GetPrintingData("prod_receiptlabels_alt", idtsPrintData, sReportXML, hstImages, typConnection, arlParameters, 0)
            Else
                clsPrinting.GetPrintingData("prod_receiptlabels", idtsPrintData, sReportXML, hstImages, typConnection, arlParameters, 0)
            End If

            ' An empty template means no label format was loaded. Exit Try skips printing, and the
            ' method returns False.
            If sReportXML = "" Then
                Exit Try
            End If

            'Set Printer Name
            prnList = New PrinterSettings()
            prnList.PrinterName = sPrinterName

            ' ReDim to -1 creates an empty array, so UBound starts at -1 and the first copy lands
            ' at index 0.
            ReDim arrstrXML(-1)

            For X = 0 To dtsLabelDataSet.Tables(0).Rows.Count - 1
                Dim row As DataRow = dtsLabelDataSet.Tables(0).Rows(X)
                typLabelDetails = GetLabelDetails(dtsLabelDataSet, X, dteReceiptDate, typConnection)
                ' Rows without a line ID come back from GetLabelDetails with NoLabels 0 and are
                ' skipped here.
                If typLabelDetails.NoLabels > 0 Then
                    ' The template is filled once per row, and the same string is appended
                    ' NoLabels times. Rows with 3 and 2 labels give an array of 5 strings in row
                    ' order.
                    sLabel = GetLabel(sReportXML, typLabelDetails, hstImages, typConnection)
                    For j = 1 To typLabelDetails.NoLabels
                        ReDim Preserve arrstrXML(UBound(arrstrXML) + 1)
                        arrstrXML(UBound(arrstrXML)) = sLabel
                    Next
                End If
            Next

            ' Superusers get an editable preview. SuppressErrors is a shared flag on PrintPreview;
            ' when it is set, errors are read back afterwards from the shared
            ' PrintPreview.ErrorException.
            objPreview = New PrintPreview(False)
            If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                objPreview.EditingMode = True
            End If
            If typConnection.chlHandler.SuppressMessages = True Then
                PrintPreview.SuppressErrors = True
            End If

            ' A non-empty printer name prints directly; an empty name opens the on-screen preview.
            If prnList IsNot Nothing AndAlso prnList.PrinterName <> "" Then
                objPreview.PrintToPrinter(arrstrXML, typConnection.chlHandler.ApplicationObject, prnList, hstImages)
            Else
                objPreview.PrintPreview(arrstrXML, typConnection.chlHandler.ApplicationObject, hstImages, Nothing)
            End If

            ' ErrorException is cleared after reporting, so the same error is not reported again
            ' by the next print.
            If PrintPreview.SuppressErrors AndAlso PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
            End If

            bReturn = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Maps one query row to a LabelDetails. Rows whose StockOrderLineID is missing or 0 return the
    ''' default structure, whose NoLabels of 0 makes Print skip them. ReceiptDate comes from the
    ''' parameter, not from the row.
    ''' </summary>
    Friend Shared Function GetLabelDetails(ByVal dtsLabelDataset As DataSet, ByVal iCounter As Integer, ByVal dteReceiptDate As Date, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LabelDetails
        Dim typLabelDetails As LabelDetails = Nothing

        Try
            Dim row As DataRow = dtsLabelDataset.Tables(0).Rows(iCounter)
            ' Val of the text of a NULL column is 0, so NULL IDs fall into the skip case.
            If Val(row("StockOrderLineID").ToString) > 0 Then

                typLabelDetails.LineNo = Val(row("LineNumber").ToString)
                ' The printed order number is OrderNo and BackOrderNo joined by a hyphen, matching
                ' the OrderNo column built in GetLabelDetailsForStock.
                typLabelDetails.OrderNo = row("OrderNo") + "-" + row("BackOrderNo")
                typLabelDetails.SupplierName = row("SupplierName").ToString
                typLabelDetails.Reference = row("Reference").ToString
                typLabelDetails.CustomerReference = row("CustomerReference").ToString
                typLabelDetails.ReceiptDate = dteReceiptDate
                typLabelDetails.ProductCode = row("ProductCode").ToString
                typLabelDetails.ProductDesc = row("ProductDesc").ToString
                typLabelDetails.NoLabels = Val(row("NoLabels").ToString)
                typLabelDetails.PrincipalCode = row("PrincipalCode").ToString
                typLabelDetails.PrincipalName = row("PrincipalName").ToString
                typLabelDetails.Allergens = row("Allergens").ToString
                typLabelDetails.TraceabilityID = Val(row("TraceabilityID").ToString)

                ' A NULL or blank SerialBatch becomes a dotted write-in line with BatchDataExists
                ' set to False, which keeps GetBatchBarcode from encoding it.
                If Not IsDBNull(row("SerialBatch")) Then
                    If row("SerialBatch").ToString.Trim <> String.Empty Then
                        typLabelDetails.Batch = row("SerialBatch").ToString
                        typLabelDetails.BatchDataExists = True
                    Else
                        typLabelDetails.Batch = ".............................................."
                        typLabelDetails.BatchDataExists = False
                    End If
                Else
                    typLabelDetails.Batch = ".............................................."
                    typLabelDetails.BatchDataExists = False
                End If
                ' Missing dates leave the field at its default (year 1), which GetLabel and
                ' GetBatchBarcode treat as no date.
                If Not IsDBNull(row("UseByDate")) Then
                    typLabelDetails.UseByDate = row("UseByDate")
                End If
                If Not IsDBNull(row("MfgDate")) Then
                    typLabelDetails.MfgDate = row("MfgDate")
                End If
                typLabelDetails.GradeCode = row("GradeCode").ToString
                typLabelDetails.GradeDesc = row("GradeDesc").ToString
                typLabelDetails.PalletQty = CInt(row("PalletQty").ToString)
                ' This is the row index, not a database ID. It keeps the batch barcode images of
                ' different rows apart in hstImages.
                typLabelDetails.BatchID = iCounter
            End If
            row = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typLabelDetails
    End Function

    ''' <summary>
    ''' Returns a filled copy of the template and also stores this label's product and batch barcode
    ''' images in hstImages. Field values are HTML-encoded so that characters such as &amp; or &lt;
    ''' in names cannot break the template markup. If an exception occurs before the copy is taken,
    ''' the result is an empty string.
    ''' </summary>
    Friend Shared Function GetLabel(ByVal sReportXML As String, ByVal typLabelDetails As LabelDetails, ByRef hstImages As Hashtable, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sLabel As String = ""

        Try
            Dim sbReport As New Text.StringBuilder
            Dim sBatch As String = ""

            sbReport.Append(sReportXML)

            'Replace field information
            sBatch = GetBatchBarcode(typLabelDetails, typConnection)

            ' The order caption text is relabelled, and both order number placeholders receive the
            ' same combined OrderNo.
            sbReport.Replace("P/Ord:", Web.HttpUtility.HtmlEncode("Order:"))
            sbReport.Replace("%PurchaseOrderNo%", Web.HttpUtility.HtmlEncode(typLabelDetails.OrderNo))
            sbReport.Replace("%StockOrderNo%", Web.HttpUtility.HtmlEncode(typLabelDetails.OrderNo))

            sbReport.Replace("%Reference%", Web.HttpUtility.HtmlEncode(typLabelDetails.Reference))
            sbReport.Replace("%CustomerReference%", Web.HttpUtility.HtmlEncode(typLabelDetails.CustomerReference))
            sbReport.Replace("%PrincipalCode%", Web.HttpUtility.HtmlEncode(typLabelDetails.PrincipalCode))
            sbReport.Replace("%PrincipalName%", Web.HttpUtility.HtmlEncode(typLabelDetails.PrincipalName))
            sbReport.Replace("%SupplierName%", Web.HttpUtility.HtmlEncode(typLabelDetails.SupplierName))
            sbReport.Replace("%ReceiptDate%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(typLabelDetails.ReceiptDate, "DATE_Short")))
            sbReport.Replace("%ProductCode%", Web.HttpUtility.HtmlEncode(typLabelDetails.ProductCode))
            sbReport.Replace("%ProductDesc%", Web.HttpUtility.HtmlEncode(typLabelDetails.ProductDesc))
            sbReport.Replace("%Allergens%", Web.HttpUtility.HtmlEncode(typLabelDetails.Allergens))
            sbReport.Replace("%LineNo%", Web.HttpUtility.HtmlEncode(typLabelDetails.LineNo.ToString))
            sbReport.Replace("%Batch%", Web.HttpUtility.HtmlEncode(typLabelDetails.Batch.ToString))

            ' Date.Year is 1 only for an unset Date, so an unset use-by or manufacture date prints
            ' as a dotted line for handwriting.
            If typLabelDetails.UseByDate.Year > 1 Then
                sbReport.Replace("%UseByDate%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(typLabelDetails.UseByDate, "DATE_Short")))
            Else
                sbReport.Replace("%UseByDate%", Web.HttpUtility.HtmlEncode(".............................................."))
            End If
            If typLabelDetails.MfgDate.Year > 1 Then
                sbReport.Replace("%MfgDate%", Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(typLabelDetails.MfgDate, "DATE_Short")))
            Else
                sbReport.Replace("%MfgDate%", Web.HttpUtility.HtmlEncode(".............................................."))
            End If

            sbReport.Replace("%GradeCode%", Web.HttpUtility.HtmlEncode(typLabelDetails.GradeCode))
            sbReport.Replace("%GradeDesc%", Web.HttpUtility.HtmlEncode(typLabelDetails.GradeDesc))

            ' 0 means no pallet UOM (see the ISNULL in the SQL), so the field is left empty rather
            ' than showing 0.
            If typLabelDetails.PalletQty > 0 Then
                sbReport.Replace("%PalletQty%", Web.HttpUtility.HtmlEncode(typLabelDetails.PalletQty))
            Else
                sbReport.Replace("%PalletQty%", Web.HttpUtility.HtmlEncode(""))
            End If

            ' BatchID is an integer and is inserted unencoded. The same number forms the
            ' BATCH_BARCODE_ image key below, keeping template and image in step.
            sbReport.Replace("%BatchID%", typLabelDetails.BatchID)

            sLabel = sbReport.ToString()

            hstImages.Item("BARCODE" & typLabelDetails.LineNo.ToString & "_" & typLabelDetails.ProductCode.ToUpper) = clsBarCodeInfo.GetBarCodeImage("PO_RECEIPT", typLabelDetails.ProductCode, typConnection, False)
            ' When no batch barcode text could be built, the key is still written, with Nothing.
            ' This also replaces any image left from an earlier label with the same BatchID.
            If sBatch = "" Then
                hstImages.Item("BATCH_BARCODE_" & typLabelDetails.BatchID) = Nothing
            Else
                hstImages.Item("BATCH_BARCODE_" & typLabelDetails.BatchID) = clsBarCodeInfo.GetBarCodeImage("PO_RECEIPT_BATCH", sBatch, typConnection, True)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sLabel

    End Function

    ''' <summary>
    ''' Builds the batch barcode text by joining up to three segments in a fixed order: use-by date,
    ''' manufacture date, then batch. A segment is added only when the product's traceability rule
    ''' marks that field enterable, the value is present, and a GS1_PREFIX parameter exists for the
    ''' field. Dates are written as six digits in yyMMdd form. An empty result means GetLabel stores
    ''' no batch image.
    ''' </summary>
    Private Shared Function GetBatchBarcode(ByVal typLabelDetails As LabelDetails, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sBatch As String = ""

        Try
            Dim lCode As Long
            Dim strPrefix As String = ""
            Dim typProductTraceabilityRule As cls_ProductTraceability = clsProductTraceability.GetProductTraceabilityRule(typLabelDetails.TraceabilityID, typConnection)

            If typProductTraceabilityRule.UseByDateEnterable Then
                If typLabelDetails.UseByDate.Year > 1 Then
                    lCode = clsParamVar.GetID(typConnection, "LANTAVIA_FIELD", 3, ReturnTypes.NumField1, False)
                    ' The prefix is the Code of the GS1_PREFIX parameter whose NumField5 matches
                    ' the field ID; an empty prefix drops the segment.
                    strPrefix = clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField5, lCode, ReturnTypes.Code, False, False)
                    If strPrefix <> "" Then
                        sBatch &= strPrefix & typLabelDetails.UseByDate.ToString("yyMMdd")
                    End If
                End If
            End If
            If typProductTraceabilityRule.ManufactureDateEnterable Then
                If typLabelDetails.MfgDate.Year > 1 Then
                    lCode = clsParamVar.GetID(typConnection, "LANTAVIA_FIELD", 7, ReturnTypes.NumField1, False)
                    strPrefix = clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField5, lCode, ReturnTypes.Code, False, False)
                    If strPrefix <> "" Then
                        sBatch &= strPrefix & typLabelDetails.MfgDate.ToString("yyMMdd")
                    End If
                End If
            End If
            If typProductTraceabilityRule.BatchSerialEnterable Then
                ' BatchDataExists excludes the dotted placeholder that is set when no batch was
                ' recorded.
                If typLabelDetails.Batch <> "" AndAlso typLabelDetails.BatchDataExists Then
                    lCode = clsParamVar.GetID(typConnection, "LANTAVIA_FIELD", 2, ReturnTypes.NumField1, False)
                    strPrefix = clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField5, lCode, ReturnTypes.Code, False, False)
                    If strPrefix <> "" Then
                        ' Left keeps at most 30 characters, so a 40-character batch contributes
                        ' only its first 30.
                        sBatch &= strPrefix & Left(typLabelDetails.Batch, 30)
                    End If
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sBatch
    End Function

    ''' <summary>
    ''' Prints one label for an existing warehouse batch bin. It always uses the
    ''' prod_receiptlabels_alt template and always opens the on-screen preview. The bin record
    ''' supplies product, batch and dates, and GetLabelDetailsForStock adds order data from the
    ''' latest matching receipt.
    ''' </summary>
    Public Shared Sub PrintLabelsForStock(ByVal lProdWHBatchBinID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin
            Dim typLabelDetails As New LabelDetails
            Dim sBatchBarcode As String = ""
            Dim arrstrXML() As String
            Dim sReportXML As String = ""
            Dim dtsReportData As New DataSet
            Dim hstImages As New Hashtable
            Dim hstQueries As New Hashtable
            Dim objPreview As New PrintPreview(False)

            typProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(lProdWHBatchBinID, typConnection)

            'Get Stock Order Stuff
            clsPrinting.GetPrintingData("prod_receiptlabels_alt", dtsReportData, sReportXML, hstImages, typConnection, hstQueries, 0)
            ' Without a template there is nothing to print, and the Sub exits without reporting.
            If sReportXML = "" Then Exit Sub

            ReDim arrstrXML(-1)

            ' GetLabel adds this label's barcode images to hstImages before the single-element
            ' array is previewed.
            typLabelDetails = GetLabelDetailsForStock(typProdWHBatchBin, typConnection)
            sBatchBarcode = GetLabel(sReportXML, typLabelDetails, hstImages, typConnection)
            ReDim Preserve arrstrXML(0)
            arrstrXML(0) = sBatchBarcode
            objPreview = New PrintPreview(False)
            If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                objPreview.EditingMode = True
            End If
            If typConnection.chlHandler.SuppressMessages = True Then
                PrintPreview.SuppressErrors = True
            End If
            objPreview.PrintPreview(arrstrXML, typConnection.chlHandler.ApplicationObject, hstImages, Nothing)
            If PrintPreview.SuppressErrors AndAlso PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Finds the most recent stock order line in the status Print treats as receipted for the bin's
    ''' product and warehouse, with the same batch, use-by and manufacture dates. It then combines
    ''' that line with the bin's own batch values. Product is the outer table, so a product with no
    ''' matching receipt still returns one row with NULL order fields; that gives LineNo 0 and
    ''' today's date as ReceiptDate.
    ''' </summary>
    Private Shared Function GetLabelDetailsForStock(ByVal typProdWHBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LabelDetails
        Dim typLabelDetails As LabelDetails = Nothing
        Dim sSQL As String = ""

        Try
            Dim dtsTemp As DataSet
            Dim dteReceiptDate As Date
            Dim rowReceiptDate As DataRow
            Dim rowLineNo As DataRow

            Dim dfvSTOR_ORDER As New clsDefaultValueVar(typConnection, "STOCK_ORDER")
            Dim lOrderStatusReceipted As Long = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 2, ReturnTypes.NumField1, False)
            Dim lDefaultStorageUOM As Long = dfvSTOR_ORDER.GetValue_DefaultValue("LABEL_STORAGE_UOM")

            sSQL = "SELECT TOP 1 StockOrderLine.ID AS LineID, StockOrder.ID AS StockOrderID, ReceiptDate "
            sSQL &= " , StockOrderLine.LineNumber "
            sSQL &= " , StockOrder.OrderNo  + '-' + StockOrder.BackOrderNo AS OrderNo "
            sSQL &= " , CASE WHEN Product.MakeItem = 1 THEN "
            sSQL &= "      dbo.GetProductComponentAllergens(Product.ID) "
            sSQL &= " ELSE "
            sSQL &= "       dbo.GetProductAllergens(Product.ID) "
            sSQL &= " END AS Allergens " & vbNewLine
            sSQL &= " , ISNULL(Product_ML.Code, Product.Code) AS ProductCode "
            sSQL &= " , ISNULL(Product_ML.LongDescription, Product.LongDescription) AS ProductDesc "
            sSQL &= " , Product.TraceabilityID "
            sSQL &= " , Creditor.Name AS SupplierName "
            sSQL &= " FROM Product "
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            ' The parentheses make StockOrder, StockOrderLine and the batch detail one
            ' inner-joined group that is LEFT JOINed to Product as a whole, so all batch
            ' conditions must match together.
            sSQL &= " LEFT JOIN (StockOrder "
            sSQL &= " INNER JOIN StockOrderLine ON StockOrderLine.StockOrderID = StockOrder.ID "
            sSQL &= " AND StockOrderLine.ProductID = " & typProdWHBatchBin.ProductID
            sSQL &= " AND StockOrder.WarehouseID = " & typProdWHBatchBin.WarehouseID
            sSQL &= " AND StockOrder.StatusID = " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 2, ReturnTypes.NumField1, False)
            sSQL &= " INNER JOIN StockOrderBatchDetail AS StockOrderBatch ON StockOrderBatch.StockOrderLineID = StockOrderLine.ID  "
            sSQL &= " AND StockOrderBatch.SerialBatch = " & typConnection.dbcConnector.Str2SQL(typProdWHBatchBin.Serial_Batch)
            ' ISNULL with the same sentinel on both sides makes two missing dates compare equal,
            ' which a plain = on NULLs would not do.
            sSQL &= " AND ISNULL(StockOrderBatch.UseByDate, '1800-01-01') = ISNULL(" & typConnection.dbcConnector.Date2SQL(typProdWHBatchBin.UseByDate) & ", '1800-01-01')"
            sSQL &= " AND ISNULL(StockOrderBatch.MfgDate, '1800-01-01') = ISNULL(" & typConnection.dbcConnector.Date2SQL(typProdWHBatchBin.MfgDate) & ", '1800-01-01')"
            sSQL &= ") ON StockOrder.WarehouseID = " & typProdWHBatchBin.WarehouseID
            sSQL &= " LEFT JOIN Creditor ON Creditor.ID = StockOrder.SupplierID "
            sSQL &= " WHERE Product.ID = " & typProdWHBatchBin.ProductID
            ' With TOP 1 this picks the latest receipt. Rows without an order have a NULL
            ' ReceiptDate and sort last in descending order on SQL Server.
            sSQL &= " ORDER BY StockOrder.ReceiptDate DESC "

            clsCommonFunctions.DebugWriteline("clsStockOrderReceiptLabels(415)" & sSQL)

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
            ' 0 is a filled result and -1 an error. Any other result leaves the default
            ' LabelDetails, whose NoLabels is 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case 0 'Not Empty
                    'Process Here
                    rowReceiptDate = dtsTemp.Tables(0).Rows(0)
                    If Not IsDBNull(rowReceiptDate("ReceiptDate")) Then
                        dteReceiptDate = rowReceiptDate("ReceiptDate")
                    Else
                        dteReceiptDate = Now
                    End If

                    rowLineNo = dtsTemp.Tables(0).Rows(0)
                    typLabelDetails.LineNo = Val(rowLineNo("LineNumber").ToString)
                    typLabelDetails.OrderNo = rowLineNo("OrderNo").ToString
                    typLabelDetails.SupplierName = rowLineNo("SupplierName").ToString
                    ' The receipt date comes from the matched order; without one, the label shows
                    ' today's date.
                    If Not IsDBNull(rowLineNo("ReceiptDate")) Then
                        typLabelDetails.ReceiptDate = rowLineNo("ReceiptDate")
                    Else
                        typLabelDetails.ReceiptDate = Today
                    End If
                    typLabelDetails.ProductCode = rowLineNo("ProductCode").ToString
                    typLabelDetails.ProductDesc = rowLineNo("ProductDesc").ToString
                    ' Stock labels always print exactly one copy.
                    typLabelDetails.NoLabels = 1

                    ' Batch and dates come from the bin rather than from the order's batch detail.
                    ' BatchDataExists is set even for an empty batch, but GetBatchBarcode still
                    ' skips an empty Batch.
                    typLabelDetails.Batch = typProdWHBatchBin.Serial_Batch
                    typLabelDetails.BatchDataExists = True

                    typLabelDetails.UseByDate = typProdWHBatchBin.UseByDate
                    typLabelDetails.MfgDate = typProdWHBatchBin.MfgDate
                    typLabelDetails.Allergens = rowLineNo("Allergens").ToString
                    typLabelDetails.TraceabilityID = CLng(rowLineNo("TraceabilityID"))
                    ' A fixed BatchID of 1 makes the batch image key BATCH_BARCODE_1.
                    typLabelDetails.BatchID = 1

                    rowLineNo = Nothing
                    rowReceiptDate = Nothing
                    dteReceiptDate = Nothing

                Case -1 'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' The connector's error is cleared after reporting so it does not resurface on
                    ' the next query.
                    typConnection.dbcConnector.ClearErrorException()
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typLabelDetails
    End Function

#End Region

#End Region

End Class
