' Maps CustomerOrderBatchDetail rows to and from cls_CustomerOrderBatchDetail entities, and builds
' the SQL text that inserts, updates, deletes and reads them. It also builds the statements that
' shift warehouse committed, reserved and graded-reserved quantities for one customer order. Reads
' go through GetSQL_CustomerOrderBatchDetail, whose joined columns (availability, bin, grade,
' package, UOM, stock notes and Orig copies) feed the Populate methods and PostProcessBatchBins.
' The GetSQL_ methods only return text for the caller to run; if building fails, each returns an
' EXEC LogCriticalError call naming itself. The quantity builders come in rollback/reapply or
' decrease/increase pairs that compute identical sums, so rolling back before an order's lines
' change and reapplying afterwards moves stock figures by the net difference.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports System.Reflection.MethodBase

''' <summary>
''' Holds no state: every member is Shared and takes an IConnectionVars, whose dbcConnector fetches,
''' runs or formats SQL and whose chlHandler receives errors and supplies the current language.
''' Every Catch hands the exception to chlHandler.Err_Handler without rethrowing, so callers get
''' default or partial results instead of exceptions.
''' </summary>
Public Class clsCustomerOrderBatchDetail

#Region "Populate Functions"

    ''' <summary>
    ''' Copies row lRow of the view (default 0, the first row under the view's current sort and
    ''' filter) into a new entity. The view must carry the extra columns produced by
    ''' GetSQL_CustomerOrderBatchDetail, such as BinLocationID, OrigProdWHBatchBinID and
    ''' StockNotesText, or the column lookup throws.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderBatchDetail(dtvView As DataView, typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_CustomerOrderBatchDetail
        ' Created before the Try so the caller always receives an object: if a column read fails,
        ' the fields assigned so far are kept and the rest stay at their defaults.
        Dim typCustomerOrderBatchDetail As New cls_CustomerOrderBatchDetail

        Try
            ' An lRow beyond the view's row count throws here, so nothing is copied and a default
            ' entity is returned after the error is reported.
            With dtvView(lRow)
                typCustomerOrderBatchDetail.ID = .Item("ID")
                typCustomerOrderBatchDetail.CustomerOrderID = .Item("CustomerOrderID")
                typCustomerOrderBatchDetail.CustomerOrderLineID = .Item("CustomerOrderLineID")
                typCustomerOrderBatchDetail.ProductID = .Item("ProductID")
                typCustomerOrderBatchDetail.SerialBatchID = .Item("SerialBatchID")
                ' ToString turns a DBNull batch code into an empty string instead of failing the
                ' assignment.
                typCustomerOrderBatchDetail.SerialBatch = .Item("SerialBatch").ToString
                typCustomerOrderBatchDetail.QtyOrdered = .Item("QtyOrdered")
                typCustomerOrderBatchDetail.QtyShipped = .Item("QtyShipped")
                ' UseByDate and MfgDate may be NULL; skipping the assignment leaves the entity's
                ' default date rather than trying to convert DBNull, which would throw.
                If Not IsDBNull(.Item("UseByDate")) Then
                    typCustomerOrderBatchDetail.UseByDate = .Item("UseByDate")
                End If
                ' Columns assigned without a DBNull check, like GradeID here, must be non-NULL; a
                ' NULL throws and ends the copy at that column.
                typCustomerOrderBatchDetail.GradeID = .Item("GradeID")
                If Not IsDBNull(.Item("MfgDate")) Then
                    typCustomerOrderBatchDetail.MfgDate = .Item("MfgDate")
                End If
                typCustomerOrderBatchDetail.ProdWHBatchBinID = .Item("ProdWHBatchBinID")
                typCustomerOrderBatchDetail.SOHQtyOrdered = .Item("SOHQtyOrdered")
                typCustomerOrderBatchDetail.SOHQtyShipped = .Item("SOHQtyShipped")
                typCustomerOrderBatchDetail.PackageID = .Item("PackageID")
                typCustomerOrderBatchDetail.ChargeQuantity = .Item("ChargeQuantity")
                typCustomerOrderBatchDetail.ChargingUOMID = .Item("ChargingUOMID")
                typCustomerOrderBatchDetail.QtyPicked = .Item("QtyPicked")
                typCustomerOrderBatchDetail.PickedFlag = .Item("PickedFlag")
                typCustomerOrderBatchDetail.ScannedFlag = .Item("ScannedFlag")
                typCustomerOrderBatchDetail.SOHQtyAllocated = .Item("SOHQtyAllocated")
                typCustomerOrderBatchDetail.PickProdAltUOMID = .Item("PickProdAltUOMID")
                typCustomerOrderBatchDetail.PickUOMPickedQty = .Item("PickUOMPickedQty")
                typCustomerOrderBatchDetail.PickUOMShippedQty = .Item("PickUOMShippedQty")

                ' Both values come from the joined bin row or its Orig alias, so they are NULL
                ' when the line has no bin; ToString turns that into an empty string and Val("")
                ' gives 0.
                typCustomerOrderBatchDetail._BinLocationID = Val(.Item("BinLocationID").ToString)
                typCustomerOrderBatchDetail._OrigProdWHBatchBinID = Val(.Item("OrigProdWHBatchBinID").ToString)
                ' StockNotesID also comes from the bin join and keeps its default when the line
                ' has no bin or the bin carries no note.
                If Not IsDBNull(.Item("StockNotesID")) Then
                    typCustomerOrderBatchDetail._StockNotesID = .Item("StockNotesID")
                End If
                ' Read as text, so a line without a note gets an empty string.
                typCustomerOrderBatchDetail._StockNotesText = .Item("StockNotesText").ToString
            End With
        Catch err As Exception
            ' The error is reported and swallowed; the partly filled entity is still returned
            ' below.
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return typCustomerOrderBatchDetail
    End Function

    ''' <summary>
    ''' Builds one entity per row of the dataset's first table. Unlike the single-row version, it
    ''' does not read BinLocationID or OrigProdWHBatchBinID, so those stay at their defaults on list
    ''' items.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderBatchDetailList(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_CustomerOrderBatchDetail)
        Dim typCustomerOrderBatchDetailList As New List(Of cls_CustomerOrderBatchDetail)

        Try
            ' Only the False result leads to the rows being read. True yields the empty list, and
            ' Exception is reported using the connector's stored exception.
            Dim typResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typResult <> TrueFalseErrorType.Exception Then
                If typResult = TrueFalseErrorType.False Then
                    ' Only table 0 is read; any further tables in the dataset are ignored.
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typCustomerOrderBatchDetail As New cls_CustomerOrderBatchDetail

                        With dtrRow
                            typCustomerOrderBatchDetail.ID = .Item("ID")
                            typCustomerOrderBatchDetail.CustomerOrderID = .Item("CustomerOrderID")
                            typCustomerOrderBatchDetail.CustomerOrderLineID = .Item("CustomerOrderLineID")
                            typCustomerOrderBatchDetail.ProductID = .Item("ProductID")
                            typCustomerOrderBatchDetail.SerialBatchID = .Item("SerialBatchID")
                            typCustomerOrderBatchDetail.SerialBatch = .Item("SerialBatch").ToString
                            typCustomerOrderBatchDetail.QtyOrdered = .Item("QtyOrdered")
                            typCustomerOrderBatchDetail.QtyShipped = .Item("QtyShipped")
                            If Not IsDBNull(.Item("UseByDate")) Then
                                typCustomerOrderBatchDetail.UseByDate = .Item("UseByDate")
                            End If
                            typCustomerOrderBatchDetail.GradeID = .Item("GradeID")
                            If Not IsDBNull(.Item("MfgDate")) Then
                                typCustomerOrderBatchDetail.MfgDate = .Item("MfgDate")
                            End If
                            typCustomerOrderBatchDetail.ProdWHBatchBinID = .Item("ProdWHBatchBinID")
                            typCustomerOrderBatchDetail.SOHQtyOrdered = .Item("SOHQtyOrdered")
                            typCustomerOrderBatchDetail.SOHQtyShipped = .Item("SOHQtyShipped")
                            typCustomerOrderBatchDetail.PackageID = .Item("PackageID")
                            typCustomerOrderBatchDetail.ChargeQuantity = .Item("ChargeQuantity")
                            typCustomerOrderBatchDetail.ChargingUOMID = .Item("ChargingUOMID")
                            ' From here the row is addressed as dtrRow directly, the same object
                            ' the With block names.
                            typCustomerOrderBatchDetail.QtyPicked = dtrRow.Item("QtyPicked")
                            typCustomerOrderBatchDetail.PickedFlag = dtrRow.Item("PickedFlag")
                            typCustomerOrderBatchDetail.ScannedFlag = dtrRow.Item("ScannedFlag")
                            typCustomerOrderBatchDetail.SOHQtyAllocated = dtrRow.Item("SOHQtyAllocated")
                            typCustomerOrderBatchDetail.PickUOMShippedQty = dtrRow.Item("PickUOMShippedQty")
                            typCustomerOrderBatchDetail.PickUOMPickedQty = dtrRow.Item("PickUOMPickedQty")
                            typCustomerOrderBatchDetail.PickProdAltUOMID = dtrRow.Item("PickProdAltUOMID")
                            ' The same NULL rule as in the single-row method applies: only the two
                            ' dates and StockNotesID may be NULL. Any other NULL throws, and the
                            ' loop stops at that row, leaving the list with the rows already
                            ' added.
                            If Not IsDBNull(.Item("StockNotesID")) Then
                                typCustomerOrderBatchDetail._StockNotesID = .Item("StockNotesID")
                            End If
                            typCustomerOrderBatchDetail._StockNotesText = .Item("StockNotesText").ToString
                        End With

                        ' An entity is added only after all of its columns were copied, so a row
                        ' that fails partway is not in the list.
                        typCustomerOrderBatchDetailList.Add(typCustomerOrderBatchDetail)
                    Next
                End If
            Else
                ' Reported but not thrown: the caller still gets an empty list, which looks the
                ' same as a query with no rows.
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return typCustomerOrderBatchDetailList
    End Function

#End Region

#Region "Insert Functions"

    ''' <summary>
    ''' This will generate inserts to CustomerOrderBatchDetail
    ''' </summary>
    ''' <typCustomerOrderBatchDetail>The typCustomerOrderBatchDetail structure</typCustomerOrderBatchDetail>
    ''' <typConnection>An instance of the IConnectionVars structure that contains Data/Control/Logging variables information</typConnection>
    Public Shared Function GetSQL_Insert_CustomerOrderBatchDetail(typCustomerOrderBatchDetail As cls_CustomerOrderBatchDetail, typConnection As IConnectionVars) As String
        ' Lists every stored column except ID, so the database assigns the key;
        ' SaveCustomerOrderBatchDetais reads it back from dbcConnector.Identity after executing
        ' this text.
        Dim sSQL As String = ""

        Try

            With typCustomerOrderBatchDetail
                ' Numeric and flag values are concatenated directly, while the text field goes
                ' through Str2SQL and the two dates through Date2SQL. The column list and the
                ' VALUES list must keep the same order, 23 entries each.
                sSQL = _
                    " INSERT INTO [CustomerOrderBatchDetail] " & _
                    " ( " & _
                    "  [CustomerOrderID] " & _
                    ", [CustomerOrderLineID] " & _
                    ", [ProductID] " & _
                    ", [SerialBatchID] " & _
                    ", [SerialBatch] " & _
                    ", [QtyOrdered] " & _
                    ", [QtyShipped] " & _
                    ", [UseByDate] " & _
                    ", [GradeID] " & _
                    ", [MfgDate] " & _
                    ", [ProdWHBatchBinID] " & _
                    ", [SOHQtyOrdered] " & _
                    ", [SOHQtyShipped] " & _
                    ", [PackageID] " & _
                    ", [ChargeQuantity] " & _
                    ", [ChargingUOMID] " & _
                    ", [QtyPicked] " & _
                    ", [PickedFlag] " & _
                    ", [ScannedFlag] " & _
                    ", [SOHQtyAllocated] " & _
                    ", [PickProdAltUOMID] " & _
                    ", [PickUOMPickedQty] " & _
                    ", [PickUOMShippedQty] " & _
                    " ) " & _
                    " VALUES " & _
                    " ( " & _
                    "  " & .CustomerOrderID & _
                    ", " & .CustomerOrderLineID & _
                    ", " & .ProductID & _
                    ", " & .SerialBatchID & _
                    ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch) & _
                    ", " & .QtyOrdered & _
                    ", " & .QtyShipped & _
                    ", " & typConnection.dbcConnector.Date2SQL(.UseByDate) & _
                    ", " & .GradeID & _
                    ", " & typConnection.dbcConnector.Date2SQL(.MfgDate) & _
                    ", " & .ProdWHBatchBinID & _
                    ", " & .SOHQtyOrdered & _
                    ", " & .SOHQtyShipped & _
                    ", " & .PackageID & _
                    ", " & .ChargeQuantity & _
                    ", " & .ChargingUOMID & _
                    ", " & .QtyPicked & _
                    ", " & .PickedFlag & _
                    ", " & .ScannedFlag & _
                    ", " & .SOHQtyAllocated & _
                    ", " & .PickProdAltUOMID & _
                    ", " & .PickUOMPickedQty & _
                    ", " & .PickUOMShippedQty & _
                    " ) "

            End With
        Catch err As Exception
            ' On failure the caller receives an EXEC LogCriticalError call carrying this method's
            ' name in place of the insert statement.
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "Update Functions"

    ''' <summary>
    ''' This will generate updates to CustomerOrderBatchDetail
    ''' </summary>
    ''' <typCustomerOrderBatchDetail>The typCustomerOrderBatchDetail structure</typCustomerOrderBatchDetail>
    ''' <typConnection>An instance of the IConnectionVars structure that contains Data/Control/Logging variables information</typConnection>
    Public Shared Function GetSQL_Update_CustomerOrderBatchDetail(typCustomerOrderBatchDetail As cls_CustomerOrderBatchDetail, typConnection As IConnectionVars) As String
        ' Rewrites every stored column of one row from the entity, so any field the caller never
        ' loaded is written with the entity's default. Only the row whose ID equals the entity's
        ' ID is affected.
        Dim sSQL As String = ""

        Try
            With typCustomerOrderBatchDetail
                ' The SET list follows the insert's column order; ID appears only in the WHERE
                ' clause, so the key itself is not changed.
                sSQL = _
                    " UPDATE [CustomerOrderBatchDetail] " & _
                    " SET " & _
                    "  [CustomerOrderID] = " & .CustomerOrderID & _
                    ", [CustomerOrderLineID] = " & .CustomerOrderLineID & _
                    ", [ProductID] = " & .ProductID & _
                    ", [SerialBatchID] = " & .SerialBatchID & _
                    ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch) & _
                    ", [QtyOrdered] = " & .QtyOrdered & _
                    ", [QtyShipped] = " & .QtyShipped & _
                    ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate) & _
                    ", [GradeID] = " & .GradeID & _
                    ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate) & _
                    ", [ProdWHBatchBinID] = " & .ProdWHBatchBinID & _
                    ", [SOHQtyOrdered] = " & .SOHQtyOrdered & _
                    ", [SOHQtyShipped] = " & .SOHQtyShipped & _
                    ", [PackageID] = " & .PackageID & _
                    ", [ChargeQuantity] = " & .ChargeQuantity & _
                    ", [ChargingUOMID] = " & .ChargingUOMID & _
                    ", [QtyPicked] = " & .QtyPicked & _
                    ", [PickedFlag] = " & .PickedFlag & _
                    ", [ScannedFlag] = " & .ScannedFlag & _
                    ", [SOHQtyAllocated] = " & .SOHQtyAllocated & _
                    ", [PickProdAltUOMID] = " & .PickProdAltUOMID & _
                    ", [PickUOMPickedQty] = " & .PickUOMPickedQty & _
                    ", [PickUOMShippedQty] = " & .PickUOMShippedQty & _
                    " WHERE " & _
                    " [ID] " & _
                    " = " & .ID

            End With
        Catch err As Exception
            ' Same failure replacement as the insert builder: the EXEC LogCriticalError text is
            ' returned instead of the UPDATE.
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "Delete Functions"

    ''' <summary>
    ''' This will generate deletes from CustomerOrderBatchDetail
    ''' </summary>
    ''' <typCustomerOrderBatchDetail>The typCustomerOrderBatchDetail structure</typCustomerOrderBatchDetail>
    ''' <typConnection>An instance of the IConnectionVars structure that contains Data/Control/Logging variables information</typConnection>
    Public Shared Function GetSQL_Delete_CustomerOrderBatchDetail(typCustomerOrderBatchDetail As cls_CustomerOrderBatchDetail, typConnection As IConnectionVars) As String
        ' Deletes by ID alone; no other field of the entity is read, so an entity carrying only
        ' its ID is enough.
        Dim sSQL As String = ""

        Try
            sSQL = _
                " DELETE [CustomerOrderBatchDetail] " & _
                " WHERE " & _
                " [ID] = " & typCustomerOrderBatchDetail.ID

        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Get SQL Functions"

    ''' <summary>
    ''' This returns the SQL to get the records from CustomerOrderBatchDetail
    ''' </summary>
    ''' <typConnection>An instance of the IConnectionVars structure that contains Data/Control/Logging variables information</typConnection>
    Public Shared Function GetSQL_CustomerOrderBatchDetail(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        ' Returns the shared read query. Orig-prefixed columns repeat stored values under other
        ' names: the single-row populate reads OrigProdWHBatchBinID back from this query, and
        ' PrevReservedQty repeats SOHQtyShipped. Package type, charging UOM and pick UOM texts
        ' come from Param_ML rows joined on chlHandler.Language.CurrentLanguageID, with ISNULL
        ' falling back to the base Param text when no translated row exists.
        Dim sSQL As String = ""

        ' OrigSOHQuantity is the larger of SOHQtyShipped and SOHQtyOrdered: ordered 10 and shipped
        ' 12 gives 12, and ordered 10 and shipped 0 gives 10. PostProcessBatchBins adds it back
        ' onto AvailQty. Rows whose bin has BinLocationID -99 get a fixed question-mark code and
        ' the translated 'Short Stock location' parameter description instead of the bin's own
        ' code and description.
        Try
            ' AvailQty follows the line's stock source. With a bin, it is the bin's SOHQty minus
            ' ReservedQty (SOH 50, reserved 20 gives 30). With only a batch, it is the batch's
            ' SOHQty minus CommittedQty. Otherwise it is the grade's summed batch SOHQty in the
            ' order's warehouse, minus either WMS_ProdWH.ReservedQty when GradeID is 0, or the
            ' QtyOrdered of same-grade batch lines for that product, warehouse and principal on
            ' outstanding orders.
            sSQL = " SELECT " & _
                "  [CustomerOrderBatchDetail].[ID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[CustomerOrderID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[CustomerOrderLineID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[ProductID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[SerialBatchID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[SerialBatch] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[QtyOrdered] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[QtyShipped] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[UseByDate] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[GradeID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[MfgDate] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[SOHQtyOrdered] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[SOHQtyShipped] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[PackageID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[ChargeQuantity] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[ChargingUOMID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[QtyPicked] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[PickedFlag] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[ScannedFlag] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[SOHQtyAllocated] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[PickProdAltUOMID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[PickUOMPickedQty] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[PickUOMShippedQty] " & vbNewLine & _
                ", CASE WHEN [CustomerOrderBatchDetail].[SOHQtyShipped] > [CustomerOrderBatchDetail].[SOHQtyOrdered] THEN" & vbNewLine & _
                "      [CustomerOrderBatchDetail].[SOHQtyShipped] " & vbNewLine & _
                "  ELSE " & vbNewLine & _
                "      [CustomerOrderBatchDetail].[SOHQtyOrdered] " & vbNewLine & _
                "  END AS OrigSOHQuantity " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[GradeID] AS [OrigGradeID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].ProductID AS [OrigProductID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[SerialBatch] AS [OrigSerialBatch] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[ProdWHBatchBinID] AS [OrigProdWHBatchBinID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[PackageID] AS [OrigPackageID] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[SOHQtyOrdered] AS [OrigSOHQtyOrdered] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[SOHQtyShipped] AS [OrigSOHQtyShipped] " & vbNewLine & _
                ", [CustomerOrderBatchDetail].[SOHQtyShipped] AS [PrevReservedQty] " & _
                ", [CustomerOrderBatchDetail].[SerialBatchID] AS [OrigSerialBatchID] " & vbNewLine & _
                ", Product.Code AS BinProductCode " & vbNewLine & _
                ", Product.LongDescription AS BinProductDescription " & vbNewLine & _
                ", CASE WHEN WMS_ProdWHBatchBin.BinLocationID = -99 THEN " & vbNewLine & _
                "         '?????'" & vbNewLine & _
                "ELSE " & vbNewLine & _
                "         " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "") & _
                "END AS BinLocationCode " & _
                ", CASE WHEN WMS_ProdWHBatchBin.BinLocationID = -99 THEN " & vbNewLine & _
                "         " & typConnection.dbcConnector.Str2SQL(clsParamVar.GetValue(typConnection, "TRANSLATIONS", ReturnTypes.ID, "Short Stock location", ReturnTypes.Description, False, False)) & vbNewLine & _
                "ELSE " & vbNewLine & _
                "         " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "") & _
                "END AS BinLocationDesc " & _
                "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "GradeCode") & _
                "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "OrigGradeCode") & _
                "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "GradeParam", "GradeParam_ML", "GradeDesc") & _
                ", [WMS_ProdWHBatchBin].[BinLocationID] " & vbNewLine & _
                ", CASE WHEN CustomerOrderBatchDetail.ProdWHBatchBinID > 0 THEN " & vbNewLine & _
                "      [WMS_ProdWHBatchBin].[SOHQty] - [WMS_ProdWHBatchBin].[ReservedQty] " & vbNewLine & _
                "  WHEN CustomerOrderBatchDetail.SerialBatchID > 0 THEN " & vbNewLine & _
                "      [WMS_ProdWHBatch].[SOHQty] - [WMS_ProdWHBatch].[CommittedQty] " & vbNewLine & _
                "  ELSE " & vbNewLine & _
                "     (SELECT SUM(SOHQty) FROM WMS_ProdWHBatch WHERE WMS_ProdWHBatch.ProductID = CustomerOrderLine.ProductID " & vbNewLine & _
                "        AND WMS_ProdWHBatch.WarehouseID = CustomerOrder.WarehouseID AND WMS_ProdWHBatch.GradeID = CustomerOrderBatchDetail.GradeID) " & vbNewLine & _
                "       - " & vbNewLine & _
                "      CASE WHEN CustomerOrderBatchDetail.GradeID = 0 THEN " & vbNewLine & _
                "         WMS_ProdWH.ReservedQty " & vbNewLine & _
                "      ELSE " & vbNewLine & _
                "         (SELECT SUM(InnerBatch.QtyOrdered) FROM CustomerOrder AS InnerOrder" & vbNewLine & _
                "          INNER JOIN CustomerOrderLine AS InnerOrderLine ON InnerOrderLine.CustomerOrderID = InnerOrder.ID" & vbNewLine & _
                "          INNER JOIN CustomerOrderBatchDetail AS InnerBatch ON InnerBatch.CustomerOrderLineID = InnerOrderLine.ID" & vbNewLine & _
                "          WHERE InnerOrder.OperationalStatusID IN (" & GetOutstandingStatusIDs(typConnection) & ")" & vbNewLine & _
                "          AND InnerOrder.WarehouseID = [CustomerOrder].WarehouseID" & vbNewLine & _
                "          AND InnerOrder.PrincipalID = [CustomerOrder].PrincipalID" & vbNewLine & _
                "          AND InnerOrderLine.ProductID = [CustomerOrderLine].ProductID" & vbNewLine & _
                "          AND InnerBatch.GradeID = [CustomerOrderBatchDetail].GradeID) " & vbNewLine & _
                "      END" & _
                "  END AS [AvailQty] " & vbNewLine & _
                ", CustomerOrderLine.ProductUOMID " & vbNewLine & _
                ", CASE WHEN CustomerOrderBatchDetail.ProdWHBatchBinID > 0 THEN " & vbNewLine & _
                "      [WMS_ProdWHBatchBin].[ReservedQty] " & vbNewLine & _
                "  ELSE " & vbNewLine & _
                "      0 " & _
                "  END AS [ReservedQty] " & vbNewLine & _
                ", [WMS_ProdWHBatchBin].[LastReceiptDate] " & vbNewLine & _
                ", CASE WHEN WMS_Package.PalletNo IS NULL THEN '' ELSE WMS_Package.PalletNo END AS [PalletNo] " & vbNewLine & _
                ", ISNULL(P_PackageType_ML.Description, P_PackageType.Description) AS PackageType " & vbNewLine & _
                ", ISNULL(P_ChargeUOM_ML.Code, P_ChargeUOM.Code) AS ChargingUOMCode " & vbNewLine & _
                ", ISNULL(P_PickUOM_ML.Code, P_PickUOM.Code) AS PickProdAltUOMCode " & vbNewLine & _
                ", [P_IncludeSlipsheet].Code AS IncludeSlipsheetCode " & _
                ", WMS_ProdWHBatchBin.StockNotesID " & _
                ", WMS_StockNotes.Notes AS StockNotesText" & _
                " FROM [CustomerOrderBatchDetail] " & vbNewLine & _
                " LEFT JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID " & vbNewLine & _
                " LEFT JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID " & vbNewLine & _
                " LEFT JOIN [Param] AS [GradeParam] ON [GradeParam].[ID] = [CustomerOrderBatchDetail].[GradeID] " & vbNewLine & _
                " LEFT JOIN [Param_ML] AS [GradeParam_ML] ON [GradeParam_ML].[ParamID] = [GradeParam].[ID] AND [GradeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine & _
                " LEFT JOIN [WMS_ProdWHBatchBin] ON [WMS_ProdWHBatchBin].[ID] = [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine & _
                " LEFT JOIN Product ON Product.ID = CustomerOrderBatchDetail.ProductID " & vbNewLine & _
                " LEFT JOIN [WMS_ProdWHBatch] ON [WMS_ProdWHBatch].[ID] = [CustomerOrderBatchDetail].[SerialBatchID] " & vbNewLine & _
                " LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [WMS_ProdWHBatchBin].[BinLocationID] " & vbNewLine & _
                " LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine & _
                " LEFT JOIN WMS_Package ON CustomerOrderBatchDetail.PackageID = WMS_Package.ID " & vbNewLine & _
                " LEFT JOIN Param AS P_PackageType ON P_PackageType.ID = WMS_Package.PackageTypeID " & vbNewLine & _
                " LEFT JOIN Param_ML AS P_PackageType_ML ON P_PackageType_ML.ParamID = P_PackageType.ID AND P_PackageType_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine & _
                " LEFT JOIN Param AS P_ChargeUOM ON P_ChargeUOM.ID = CustomerOrderBatchDetail.ChargingUOMID " & vbNewLine & _
                " LEFT JOIN Param_ML AS P_ChargeUOM_ML ON P_ChargeUOM_ML.ParamID = P_ChargeUOM.ID AND P_ChargeUOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine & _
                " LEFT JOIN ProdAltUOM AS ProdUOM ON ProdUOM.ID = CustomerOrderBatchDetail.PickProdAltUOMID " & vbNewLine & _
                " LEFT JOIN Param AS P_PickUOM ON P_PickUOM.ID = ProdUOM.UOMID " & vbNewLine & _
                " LEFT JOIN Param_ML AS P_PickUOM_ML ON P_PickUOM_ML.ParamID = P_PickUOM.ID AND P_PickUOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine & _
                " LEFT JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = CustomerOrderLine.ProductID AND WMS_ProdWH.WarehouseID = CustomerOrder.WarehouseID AND WMS_ProdWH.PrincipalID = CustomerOrder.PrincipalID " & _
                " LEFT JOIN Param AS P_IncludeSlipsheet ON P_IncludeSlipsheet.Param = 'YESNO' AND P_IncludeSlipsheet.NumField1 = WMS_Package.Includeslipsheet " & _
                " LEFT JOIN WMS_StockNotes ON WMS_StockNotes.ID = WMS_ProdWHBatchBin.StockNotesID "

            ' Appended after the last JOIN, so the condition must start with a keyword such as
            ' WHERE and may use any table alias above; GetCustomerOrderBatchDetails passes a WHERE
            ' on CustomerOrderID.
            sSQL += sCondition

        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the comma-separated ID list placed inside the IN clauses that decide which orders are
    ''' outstanding: the clsParamVar.GetID results for the CUSTOMER_ORDER_PHYSICAL_STATUS parameter
    ''' with keys 1 to 5, looked up through NumField1, in that order.
    ''' </summary>
    Private Shared Function GetOutstandingStatusIDs(typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' Each result after the first is preceded by ", ", so IDs 41 to 45 would give "41, 42,
            ' 43, 44, 45".
            sSQL = sSQL &
                       clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 1, ReturnTypes.NumField1, False)
            sSQL = sSQL & ", " &
                       clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 2, ReturnTypes.NumField1, False)
            sSQL = sSQL & ", " &
                       clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 3, ReturnTypes.NumField1, False)
            sSQL = sSQL & ", " &
                       clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 4, ReturnTypes.NumField1, False)
            sSQL = sSQL & ", " &
                       clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 5, ReturnTypes.NumField1, False)
        Catch err As Exception
            ' If a lookup throws, the text built so far is returned, so the list can hold fewer
            ' than five IDs.
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' This returns the SQL to rollback commitments
    ''' </summary>
    ''' <typConnection>An instance of the IConnectionVars structure that contains Data/Control/Logging variables information</typConnection>
    Public Shared Function GetSQL_RollbackCommitmentsBatch(lCustomerOrderID As Long, typConnection As IConnectionVars) As String
        ' Subtracts from WMS_ProdWHBatch.CommittedQty what this order's batch lines hold, counting
        ' each line as the larger of SOHQtyShipped and SOHQtyOrdered. A line whose bin matches a
        ' batch on product, principal, serial/batch, grade, warehouse and both dates (two NULLs
        ' count as equal) uses that batch; otherwise its own SerialBatchID is used. For example,
        ' lines on batch 7 with ordered 5/shipped 0 and ordered 3/shipped 4 remove 5 + 4 = 9.
        Dim sSQL As String = ""

        Try
            ' The quantities are summed in a grouped subquery before the join, so each batch row
            ' meets one summed row; in an UPDATE ... FROM join, a target matched by several rows
            ' would take only one of them.
            sSQL = sSQL & "  UPDATE " & _
                          " [WMS_ProdWHBatch] " & vbNewLine & _
                          " SET " & vbNewLine & _
                          " [CommittedQty] = [CommittedQty] - [CustomerOrderBatchDetail].[SOHQuantity] " & vbNewLine & _
                          " FROM " & vbNewLine & _
                          "  ( " & vbNewLine & _
                          "       [WMS_ProdWHBatch] " & vbNewLine & _
                          "   	INNER JOIN " & vbNewLine & _
                          "        ( SELECT " & vbNewLine & _
                          "            Sum(CASE WHEN [CustomerOrderBatchDetail].[SOHQtyShipped] > [CustomerOrderBatchDetail].[SOHQtyOrdered] THEN" & vbNewLine & _
                          "               [CustomerOrderBatchDetail].[SOHQtyShipped] " & vbNewLine & _
                          "            ELSE " & vbNewLine & _
                          "               [CustomerOrderBatchDetail].[SOHQtyOrdered] " & vbNewLine & _
                          "            END) as SOHQuantity, " & vbNewLine & _
                          "            CASE WHEN Batch.ID IS NOT NULL THEN" & vbNewLine & _
                          "               Batch.ID " & vbNewLine & _
                          "            ELSE " & vbNewLine & _
                          "               [CustomerOrderBatchDetail].[SerialBatchID] " & _
                          "            END AS SerialBatchID " & _
                          "          FROM " & vbNewLine & _
                          "             [CustomerOrderBatchDetail] " & vbNewLine & _
                          "          LEFT JOIN WMS_ProdWHBatchBin AS [Bin] ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & vbNewLine & _
                          "          LEFT JOIN WMS_ProdWHBatch AS Batch ON Batch.ProductID = Bin.ProductID AND Batch.PrincipalID = Bin.PrincipalID " & vbNewLine & _
                          "          AND Batch.Serial_Batch = Bin.Serial_Batch AND Batch.GradeID = Bin.GradeID " & _
                          "          AND (Batch.UseByDate = Bin.UseByDate OR (Bin.UseByDate IS NULL AND Batch.UseByDate IS NULL)) " & _
                          "          AND (Batch.MfgDate = Bin.MfgDate OR (Bin.MfgDate IS NULL AND Batch.MfgDate IS NULL)) " & _
                          "          AND Batch.WarehouseID = Bin.WarehouseID " & _
                          " 		   WHERE [CustomerOrderBatchDetail].[CustomerOrderID] = " & lCustomerOrderID & vbNewLine & _
                          " 		   GROUP BY [SerialBatchID], Batch.ID " & vbNewLine & _
                          " 	     ) AS [CustomerOrderBatchDetail] " & vbNewLine & _
                          "  	    ON " & vbNewLine & _
                          "  	    ( " & vbNewLine & _
                          "  		   [WMS_ProdWHBatch].[ID] = [CustomerOrderBatchDetail].[SerialBatchID]" & _
                          "       ) " & vbNewLine & _
                          "  ) " & vbNewLine

        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' This returns the SQL to re-apply commitments
    ''' </summary>
    ''' <typConnection>An instance of the IConnectionVars structure that contains Data/Control/Logging variables information</typConnection>
    Public Shared Function GetSQL_ReApplyCommitmentsBatch(lCustomerOrderID As Long, typConnection As IConnectionVars) As String
        ' Mirrors GetSQL_RollbackCommitmentsBatch but adds the sum instead of subtracting it. Any
        ' change to how lines map to batches or how quantities are counted must be made in both,
        ' or a rollback followed by a reapply no longer cancels out.
        Dim sSQL As String = ""

        Try
            ' Run after the lines change, this re-adds their quantities. For example, a line
            ' raised from 5 to 8 ordered with 0 shipped takes 5 off CommittedQty in the rollback
            ' and adds 8 here, a net +3.
            sSQL = sSQL & "  UPDATE " & _
                          " [WMS_ProdWHBatch] " & vbNewLine & _
                          " SET " & vbNewLine & _
                          " [CommittedQty] = [CommittedQty] + [CustomerOrderBatchDetail].[SOHQuantity] " & vbNewLine & _
                          " FROM " & vbNewLine & _
                          "  ( " & vbNewLine & _
                          "       [WMS_ProdWHBatch] " & vbNewLine & _
                          "   	INNER JOIN " & vbNewLine & _
                          "        ( SELECT " & vbNewLine & _
                          "            Sum(CASE WHEN [CustomerOrderBatchDetail].[SOHQtyShipped] > [CustomerOrderBatchDetail].[SOHQtyOrdered] THEN" & vbNewLine & _
                          "               [CustomerOrderBatchDetail].[SOHQtyShipped] " & vbNewLine & _
                          "            ELSE " & vbNewLine & _
                          "               [CustomerOrderBatchDetail].[SOHQtyOrdered] " & vbNewLine & _
                          "            END) as SOHQuantity, " & vbNewLine & _
                          "            CASE WHEN Batch.ID IS NOT NULL THEN" & vbNewLine & _
                          "               Batch.ID " & vbNewLine & _
                          "            ELSE " & vbNewLine & _
                          "               [CustomerOrderBatchDetail].[SerialBatchID] " & _
                          "            END AS SerialBatchID " & _
                          "          FROM " & vbNewLine & _
                          "             [CustomerOrderBatchDetail] " & vbNewLine & _
                          "          LEFT JOIN WMS_ProdWHBatchBin AS [Bin] ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & vbNewLine & _
                          "          LEFT JOIN WMS_ProdWHBatch AS Batch ON Batch.ProductID = Bin.ProductID AND Batch.PrincipalID = Bin.PrincipalID " & vbNewLine & _
                          "          AND Batch.Serial_Batch = Bin.Serial_Batch AND Batch.GradeID = Bin.GradeID " & _
                          "          AND (Batch.UseByDate = Bin.UseByDate OR (Bin.UseByDate IS NULL AND Batch.UseByDate IS NULL)) " & _
                          "          AND (Batch.MfgDate = Bin.MfgDate OR (Bin.MfgDate IS NULL AND Batch.MfgDate IS NULL)) " & _
                          "          AND Batch.WarehouseID = Bin.WarehouseID " & _
                          " 		   WHERE [CustomerOrderBatchDetail].[CustomerOrderID] = " & lCustomerOrderID & vbNewLine & _
                          " 		   GROUP BY [SerialBatchID], Batch.ID " & vbNewLine & _
                          " 	     ) AS [CustomerOrderBatchDetail] " & vbNewLine & _
                          "  	    ON " & vbNewLine & _
                          "  	    ( " & vbNewLine & _
                          "  		   [WMS_ProdWHBatch].[ID] = [CustomerOrderBatchDetail].[SerialBatchID]" & _
                          "       ) " & vbNewLine & _
                          "  ) " & vbNewLine

        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Subtracts this order's quantities from WMS_ProdWHBatchBin.ReservedQty, counting each line by
    ''' SOHQtyShipped only, unlike the commitment builders, which use the larger of shipped and
    ''' ordered. Only lines with ProdWHBatchBinID &gt; 0 take part, and rows whose BinLocationID is
    ''' -99 are excluded by the WHERE clause. When bDoNotDelete is False, the order's detail rows
    ''' are then deleted in the same text.
    ''' </summary>
    Public Shared Function GetSQL_RollbackReservations(lCustomerOrderID As Long, bWasPicked As Boolean, lDispatchBinID As Long, bDoNotDelete As Boolean, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' When bWasPicked is True, the rows adjusted are the ones in bin location
            ' lDispatchBinID that match each source bin's product, Serial_Batch, grade, use-by
            ' date, manufacturing date and StockNotesID. NULL dates compare equal, through an IS
            ' NULL pair for use-by and a 1900-01-01 substitute for the manufacturing date.
            If bWasPicked Then
                ' Lines are summed per stock identity first. For example, two lines from different
                ' source bins with the same product, batch, grade, dates and note, shipping 4 and
                ' 6, take 10 from the single matching dispatch-bin row.
                sSQL = sSQL & "UPDATE " & vbNewLine & _
                    "	[WMS_ProdWHBatchBin] " & vbNewLine & _
                    "SET " & vbNewLine & _
                    "	[ReservedQty] = [ReservedQty] - [Lines].[SOHQuantity] " & vbNewLine & _
                    "FROM " & vbNewLine & _
                    " 	WMS_ProdWHBatchBin " & vbNewLine & _
                    "INNER JOIN ( " & vbNewLine & _
                    "	SELECT " & vbNewLine & _
                    "         Sum([CustomerOrderBatchDetail].[SOHQtyShipped]) as SOHQuantity " & vbNewLine & _
                    "		, WMS_ProdWHBatchBin.Serial_Batch AS SerialBatch " & vbNewLine & _
                    "		, WMS_ProdWHBatchBin.ProductID " & vbNewLine & _
                    "		, CustomerOrderBatchDetail.GradeID " & vbNewLine & _
                    "       , WMS_ProdWHBatchBin.UseByDate " & vbNewLine & _
                    "       , WMS_ProdWHBatchBin.MfgDate " & vbNewLine & _
                    "       , WMS_ProdWHBatchBin.StockNotesID " & vbNewLine & _
                    "	FROM " & vbNewLine & _
                    "		CustomerOrderBatchDetail " & vbNewLine & _
                    "		INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & vbNewLine & _
                    "	WHERE CustomerOrderBatchDetail.CustomerOrderID = " & lCustomerOrderID & " AND ProdWHBatchBinID > 0 " & vbNewLine & _
                    "	GROUP BY WMS_ProdWHBatchBin.ProductID, CustomerOrderBatchDetail.GradeID, WMS_ProdWHBatchBin.Serial_Batch, " & _
                    "   WMS_ProdWHBatchBin.UseByDate, WMS_ProdWHBatchBin.MfgDate, WMS_ProdWHBatchBin.StockNotesID  " & vbNewLine & _
                    ") AS Lines ON (Lines.ProductID = WMS_ProdWHBatchBin.ProductID AND Lines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch" & vbNewLine & _
                    " AND WMS_ProdWHBatchbin.GradeID = Lines.GradeID AND WMS_ProdWHBatchBin.BinLocationID = " & lDispatchBinID & vbNewLine & _
                    " AND (WMS_ProdWHBatchbin.UseByDate = Lines.UseByDate OR (WMS_ProdWHBatchbin.UseByDate IS NULL AND  Lines.UseByDate IS NULL)) " & vbNewLine & _
                    " AND (ISNULL(WMS_ProdWHBatchbin.MfgDate,'1900-01-01') = ISNULL(Lines.MfgDate,'1900-01-01')) " & vbNewLine & _
                    " AND WMS_ProdWHBatchBin.StockNotesID = Lines.StockNotesID " & vbNewLine & _
                    ")" & vbNewLine & _
                    " WHERE WMS_ProdWHBatchBin.BinLocationID <> -99 "
            Else
                ' When bWasPicked is False, the quantity is taken straight off each line's own
                ' bin, summed per ProdWHBatchBinID, so a bin used by two lines is reduced once by
                ' their total.
                sSQL = sSQL & "           UPDATE " & vbNewLine & _
                  "              [WMS_ProdWHBatchBin] " & vbNewLine & _
                  "           SET " & vbNewLine & _
                  "              [ReservedQty] = [ReservedQty] - [CustomerOrderBatchDetail].[SOHQuantity] " & vbNewLine & _
                  "           FROM " & vbNewLine & _
                  "            ( " & vbNewLine & _
                  "               [WMS_ProdWHBatchBin] " & vbNewLine & _
                  "             	INNER JOIN " & vbNewLine & _
                  "                  ( SELECT " & vbNewLine & _
                  "                      Sum([CustomerOrderBatchDetail].[SOHQtyShipped]) as SOHQuantity, " & vbNewLine & _
                  "                      [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine & _
                  "                    FROM " & vbNewLine & _
                  "                       [CustomerOrderBatchDetail] " & vbNewLine & _
                  "          		     INNER JOIN " & vbNewLine & _
                  "            	        [CustomerOrder] " & vbNewLine & _
                  "              	     ON [CustomerOrder].[ID] = [CustomerOrderBatchDetail].[CustomerOrderID] " & vbNewLine & _
                  "             	     WHERE  [CustomerOrder].[ID] = " & lCustomerOrderID & " AND ProdWHBatchBinID > 0 " & vbNewLine & _
                  "             	     GROUP BY [ProdWHBatchBinID] " & vbNewLine & _
                  "             	   ) AS CustomerOrderBatchDetail " & vbNewLine & _
                  "              	   ON " & vbNewLine & _
                  "              	   ( " & vbNewLine & _
                  "                      [WMS_ProdWHBatchBin].[ID] = [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine & _
                  "                  ) " & vbNewLine & _
                  "            ) " & vbNewLine & _
                  " WHERE WMS_ProdWHBatchBin.BinLocationID <> -99 "
            End If


            ' The delete is appended after the update because the update's subquery reads these
            ' detail rows; deleting first would leave nothing to subtract. Passing True keeps the
            ' rows in place.
            If Not bDoNotDelete Then
                sSQL = sSQL & " DELETE FROM [CustomerOrderBatchDetail] WHERE [CustomerOrderID] = " & lCustomerOrderID & vbNewLine
            End If


        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Mirrors GetSQL_RollbackReservations, adding the quantities back, with no delete step. The
    ''' bIsPicked branch matches dispatch-bin rows the same way as the rollback, so the same
    ''' lDispatchBinID must be passed for the two to cancel.
    ''' </summary>
    Public Shared Function GetSQL_ReApplyReservations(lCustomerOrderID As Long, bIsPicked As Boolean, lDispatchBinID As Long, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            ' Here the use-by date is compared through the 1900-01-01 substitute, which treats two
            ' NULLs as equal just as the rollback's IS NULL pair does.
            If bIsPicked Then
                sSQL = sSQL & "UPDATE " & vbNewLine & _
                "	[WMS_ProdWHBatchBin] " & vbNewLine & _
                "SET " & vbNewLine & _
                "	[ReservedQty] = [ReservedQty] + [Lines].[SOHQuantity] " & vbNewLine & _
                "FROM " & vbNewLine & _
                " 	WMS_ProdWHBatchBin " & vbNewLine & _
                "INNER JOIN ( " & vbNewLine & _
                "	SELECT " & vbNewLine & _
                "         Sum([CustomerOrderBatchDetail].[SOHQtyShipped]) as SOHQuantity " & vbNewLine & _
                "		, WMS_ProdWHBatchBin.Serial_Batch AS SerialBatch " & vbNewLine & _
                "		, WMS_ProdWHBatchBin.ProductID " & vbNewLine & _
                "		, CustomerOrderBatchDetail.GradeID " & vbNewLine & _
                "       , WMS_ProdWHBatchBin.UseByDate " & vbNewLine & _
                "       , WMS_ProdWHBatchBin.MfgDate " & vbNewLine & _
                "       , WMS_ProdWHBatchBin.StockNotesID " & vbNewLine & _
                "	FROM " & vbNewLine & _
                "		CustomerOrderBatchDetail " & vbNewLine & _
                "		INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & vbNewLine & _
                "	WHERE CustomerOrderBatchDetail.CustomerOrderID = " & lCustomerOrderID & " AND ProdWHBatchBinID > 0 " & vbNewLine & _
                 "	GROUP BY WMS_ProdWHBatchBin.ProductID, CustomerOrderBatchDetail.GradeID, WMS_ProdWHBatchBin.Serial_Batch, " & _
                    "   WMS_ProdWHBatchBin.UseByDate, WMS_ProdWHBatchBin.MfgDate, WMS_PRodWHBatchBin.StockNotesID " & vbNewLine & _
                ") AS Lines ON (Lines.ProductID = WMS_ProdWHBatchBin.ProductID AND Lines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch" & vbNewLine & _
                " AND WMS_ProdWHBatchbin.GradeID = Lines.GradeID AND WMS_ProdWHBatchBin.BinLocationID = " & lDispatchBinID & vbNewLine & _
                " AND (ISNULL(WMS_ProdWHBatchbin.UseByDate, '1900-01-01') = ISNULL(Lines.UseByDate, '1900-01-01')) " & vbNewLine & _
                " AND (ISNULL(WMS_ProdWHBatchbin.MfgDate,'1900-01-01') = ISNULL(Lines.MfgDate,'1900-01-01')) " & vbNewLine & _
                " AND WMS_ProdWHBatchBin.StockNotesID = Lines.StockNotesID " & vbNewLine & _
                ")" & vbNewLine & _
                    " WHERE WMS_ProdWHBatchBin.BinLocationID <> -99 "
            Else
                ' Adds each bin's summed SOHQtyShipped back onto the line's own bin, again leaving
                ' rows with BinLocationID -99 unchanged.
                sSQL = sSQL & "           UPDATE " & vbNewLine & _
                  "              [WMS_ProdWHBatchBin] " & vbNewLine & _
                  "           SET " & vbNewLine & _
                  "              [ReservedQty] = [ReservedQty] + [CustomerOrderBatchDetail].[SOHQuantity] " & vbNewLine & _
                  "           FROM " & vbNewLine & _
                  "            ( " & vbNewLine & _
                  "               [WMS_ProdWHBatchBin] " & vbNewLine & _
                  "             	INNER JOIN " & vbNewLine & _
                  "                  ( SELECT " & vbNewLine & _
                  "                      Sum([CustomerOrderBatchDetail].[SOHQtyShipped]) as SOHQuantity, " & vbNewLine & _
                  "                      [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine & _
                  "                    FROM " & vbNewLine & _
                  "                       [CustomerOrderBatchDetail] " & vbNewLine & _
                  "          		     INNER JOIN " & vbNewLine & _
                  "            	        [CustomerOrder] " & vbNewLine & _
                  "              	     ON [CustomerOrder].[ID] = [CustomerOrderBatchDetail].[CustomerOrderID] " & vbNewLine & _
                  "             	     WHERE  [CustomerOrder].[ID] = " & lCustomerOrderID & " AND ProdWHBatchBinID > 0 " & vbNewLine & _
                  "             	     GROUP BY [ProdWHBatchBinID] " & vbNewLine & _
                  "             	   ) AS CustomerOrderBatchDetail " & vbNewLine & _
                  "              	   ON " & vbNewLine & _
                  "              	   ( " & vbNewLine & _
                  "                      [WMS_ProdWHBatchBin].[ID] = [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine & _
                  "                  ) " & vbNewLine & _
                  "            ) " & vbNewLine & _
                  " WHERE WMS_ProdWHBatchBin.BinLocationID <> -99 "
            End If


        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' This returns the SQL to apply or rollback graded reservations
    ''' </summary>
    ''' <typConnection>An instance of the IConnectionVars structure that contains Data/Control/Logging variables information</typConnection>
    Public Shared Function GetSQL_AlterProdWHGradedReservations(lCustomerOrderID As Long, bIncrease As Boolean, typConnection As IConnectionVars) As String
        ' Adds to or subtracts from WMS_ProdWH.GradedReservedQty the SOHQtyAllocated of this
        ' order's graded lines, those with GradeID > 0 and an order-line product > 0. The amounts
        ' are summed per product, with warehouse and principal taken from the order header. For
        ' example, lines allocating 4 and 6 of one product change that product's row by 10.
        Dim sSQL As String = ""

        Try
            sSQL = sSQL & "  UPDATE " & _
                          " [WMS_ProdWH] " & vbNewLine & _
                          " SET " & vbNewLine & _
                          " [GradedReservedQty] = [GradedReservedQty] "
            ' The chosen sign is placed between the column and the summed term, giving
            ' GradedReservedQty + sum when bIncrease is True and GradedReservedQty - sum when it
            ' is False.
            If bIncrease Then
                sSQL = sSQL & " + "
            Else
                sSQL = sSQL & " - "
            End If

            ' The product comes from CustomerOrderLine, not the batch line's own ProductID, and
            ' lines without a grade are filtered out, so ungraded lines leave GradedReservedQty
            ' unchanged.
            sSQL = sSQL & "  [CustomerOrderBatchDetail].[SOHQtyAllocated] " & vbNewLine & _
                          " FROM " & vbNewLine & _
                          "       [WMS_ProdWH] " & vbNewLine & _
                          " INNER JOIN " & vbNewLine & _
                          "        ( SELECT " & vbNewLine & _
                          "            Sum(CustomerOrderBatchDetail.SOHQtyAllocated) as SOHQtyAllocated " & vbNewLine & _
                          "            , CustomerOrderLine.ProductID " & vbNewLine & _
                          "            , CustomerOrder.PrincipalID " & vbNewLine & _
                          "            , CustomerOrder.WarehouseID " & vbNewLine & _
                          "          FROM " & vbNewLine & _
                          "             [CustomerOrderBatchDetail] " & vbNewLine & _
                          "          INNER JOIN CustomerOrder on CustomerOrder.ID = CustomerOrderBatchDetail.CustomerorderID " & vbNewLine & _
                          "          INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID " & vbNewLine & _
                          " 		   WHERE [CustomerOrderBatchDetail].[CustomerOrderID] = " & lCustomerOrderID & vbNewLine & _
                          "          AND [CustomerOrderBatchDetail].GradeID > 0" & _
                            "          AND [CustomerOrderLine].[ProductID] > 0 " & _
                          " 		   GROUP BY CustomerOrderLine.ProductID, CustomerOrder.WarehouseID, CustomerOrder.PrincipalID " & vbNewLine & _
                          " 	     ) AS [CustomerOrderBatchDetail] " & vbNewLine & _
                          "  	    ON " & vbNewLine & _
                          "  	    ( " & vbNewLine & _
                          "  		   [WMS_ProdWH].[ProductID] = [CustomerOrderBatchDetail].[ProductID]" & _
                          "  		    AND [WMS_ProdWH].[WarehouseID] = [CustomerOrderBatchDetail].[WarehouseID]" & _
                          "  		    AND [WMS_ProdWH].[PrincipalID] = [CustomerOrderBatchDetail].[PrincipalID]" & _
                          "       ) " & vbNewLine

        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' This returns the SQL required to get the WMS_ProdWHBatch grade's available qty
    ''' </summary>
    ''' <typConnection>An instance of the IConnectionVars structure that contains Data/Control/Logging variables information</typConnection>
    Public Shared Function GetSQL_GradeAvailQty(lPrincipalID As Long, lProductID As Long, lGradeID As Long, lWarehouseID As Long, typConnection As IConnectionVars) As String
        ' Returns a one-row query with two figures. SOHQty is the batches' total for the product,
        ' principal, warehouse and grade. ReservedQty is the QtyOrdered summed over same-grade
        ' batch lines on outstanding orders. ISNULL turns "no matching rows" into 0 for each.
        Dim sSQL As String = ""

        Try
            ' A product ID of 0 or below gives a constant query with only an SOHQty column of 0;
            ' the ReservedQty column is absent in that case, so a reader must not expect it.
            If lProductID <= 0 Then
                sSQL = sSQL & "SELECT 0 AS SOHQty "
            Else
                sSQL = sSQL & " SELECT ISNULL(SUM(SOHQty), 0) AS SOHQty"
                ' The reserved figure uses the same outstanding-status and grade filters as the
                ' grade case of AvailQty in GetSQL_CustomerOrderBatchDetail, so the two agree on
                ' what a grade has reserved.
                sSQL = sSQL & "  , ISNULL((SELECT SUM(InnerBatch.QtyOrdered) FROM CustomerOrder AS InnerOrder" & vbNewLine & _
                              "      INNER JOIN CustomerOrderLine AS InnerOrderLine ON InnerOrderLine.CustomerOrderID = InnerOrder.ID" & vbNewLine & _
                              "      INNER JOIN CustomerOrderBatchDetail AS InnerBatch ON InnerBatch.CustomerOrderLineID = InnerOrderLine.ID" & vbNewLine & _
                              "      WHERE InnerOrder.OperationalStatusID IN (" & GetOutstandingStatusIDs(typConnection) & ")" & vbNewLine & _
                              "      AND InnerOrder.WarehouseID = " & lWarehouseID & vbNewLine & _
                              "      AND InnerOrder.PrincipalID = " & lPrincipalID & vbNewLine & _
                              "      AND InnerOrderLine.ProductID = " & lProductID & vbNewLine & _
                              "      AND InnerBatch.GradeID = " & lGradeID & ") " & vbNewLine & _
                              "  ,0) AS [ReservedQty] " & vbNewLine & _
                              " FROM WMS_ProdWHBatch "
                ' These filters apply only to the outer SOHQty sum; the subquery above carries its
                ' own matching filters on InnerOrder and InnerOrderLine.
                sSQL = sSQL & " WHERE WMS_ProdWHBatch.ProductID = " & lProductID & vbNewLine & _
                      " AND WMS_ProdWHBatch.PrincipalID = " & lPrincipalID
                sSQL = sSQL & " AND WMS_ProdWHBatch.WarehouseID = " & lWarehouseID
                sSQL = sSQL & " AND WMS_ProdWHBatch.GradeID = " & lGradeID & vbNewLine
            End If

        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "Get Table Functions"

    ''' <summary>
    ''' Loads the order's batch lines with the shared read query, recomputes AvailQty through
    ''' PostProcessBatchBins when rows exist, then applies gcmlFunction.SetDefault. It returns
    ''' Nothing only if an exception escapes before the final assignment.
    ''' </summary>
    Public Shared Function GetCustomerOrderBatchDetails(typCustomerOrder As cls_CustomerOrder, typConnection As IConnectionVars) As DataSet
        GetCustomerOrderBatchDetails = Nothing
        Try
            Dim dtsTemp As DataSet
            Dim sSQL As String = ""

            sSQL = GetSQL_CustomerOrderBatchDetail(typConnection, " WHERE CustomerOrderBatchDetail.CustomerOrderID = " & typCustomerOrder.ID)

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case TrueFalseErrorType.Exception
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    ' An empty result skips post-processing, which reads row 0 to choose its
                    ' grouping.
                    gcmlFunction.SetDefault(dtsTemp, "")
                Case TrueFalseErrorType.False
                    PostProcessBatchBins(dtsTemp.Tables(0), typConnection)
                    gcmlFunction.SetDefault(dtsTemp, "")
            End Select

            ' Reached after every Case, so an Exception result still returns the dataset as
            ' fetched, after the error was reported.
            GetCustomerOrderBatchDetails = dtsTemp
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites AvailQty so each line sees stock in its own unit of measure. Rows are grouped by
    ''' the first row's source type (bin, else batch, else grade), plus package when any row has
    ''' one. Each group's SQL AvailQty gets every member's OrigSOHQuantity added back, so quantity
    ''' the order's own lines already hold counts as available to them. The total is then converted
    ''' per ProductUOMID.
    ''' </summary>
    Public Shared Sub PostProcessBatchBins(tblBatchBins As DataTable, typConnection As IConnectionVars)
        Try
            ' This second view is the one filtered to a group and written through; sorting it by
            ' ProductUOMID keeps rows with the same unit adjacent, so each conversion runs once
            ' per run of equal units.
            Dim dtvBatchBins As New DataView(tblBatchBins)
            dtvBatchBins.Sort = "ProductUOMID"

            ' An empty or missing table leaves nothing to do; the grouping below reads row 0 and
            ' needs at least one row.
            If tblBatchBins Is Nothing OrElse tblBatchBins.Rows.Count = 0 Then
                Return
            End If

            Dim dtvBatchBinGrouping As New DataView(tblBatchBins)
            ' The key type is taken from the first row only: its bin ID if it has one, else its
            ' batch ID, else its grade. Sorting on that column brings rows with equal keys
            ' together so each group is handled once.
            If dtvBatchBinGrouping(0)("ProdWHBatchBinID") > 0 Then
                dtvBatchBinGrouping.Sort = "ProdWHBatchBinID"
            ElseIf dtvBatchBinGrouping(0)("SerialBatchID") > 0 Then
                dtvBatchBinGrouping.Sort = "SerialBatchID"
            Else
                dtvBatchBinGrouping.Sort = "GradeID"
            End If

            'we need to determine if this line has any batches which are scanned against a package
            'if so, we need to sort the DV appropriately because the calcualtion for AvailableQty adjusts it
            'if the product is serial controlled AND the qty available includes the qty that is reserved for the current line
            Dim bBatchesAreScanned As Boolean = False
            ' A single row with a package turns on package-aware grouping: PackageID becomes a
            ' secondary sort key, so each package forms its own group within a key.
            For Each dtrLine As DataRowView In dtvBatchBinGrouping
                If dtrLine("PackageID") > 0 Then
                    bBatchesAreScanned = True
                    dtvBatchBinGrouping.Sort &= ", PackageID"
                    Exit For
                End If
            Next

            ' lItem and lPacakgeItem hold the current group's key and package; bFirstLine makes
            ' the first row open a group even when its key equals their initial 0.
            Dim lID As Long
            Dim lItem As Long = Nothing
            Dim lPackageID As Long
            Dim lPacakgeItem As Long = Nothing
            Dim sFilter As String
            Dim decAvailQty As Decimal
            Dim lTempProductUOM As Long
            Dim decTempAvailQty As Decimal = Nothing
            Dim bFirstLine As Boolean = True

            ' Walks the sorted rows; only a change of key or package opens a new group, and all of
            ' that group's rows are rewritten at that moment, so the group's later rows do nothing
            ' here.
            For Each dtrLine As DataRowView In dtvBatchBinGrouping
                If dtrLine("ProdWHBatchBinID") > 0 Then
                    lID = dtrLine("ProdWHBatchBinID")
                ElseIf dtrLine("SerialBatchID") > 0 Then
                    lID = dtrLine("SerialBatchID")
                Else
                    lID = dtrLine("GradeID")
                End If
                lPackageID = dtrLine("PackageID")

                If bFirstLine OrElse lID <> lItem OrElse lPackageID <> lPacakgeItem Then
                    bFirstLine = False
                    lItem = lID
                    lPacakgeItem = lPackageID

                    ' The filter uses the key type of the row that opened the group; for example,
                    ' a row on bin 5 gives "ProdWHBatchBinID = 5".
                    sFilter = ""
                    If dtrLine("ProdWHBatchBinID") > 0 Then
                        sFilter = "ProdWHBatchBinID = " & lItem
                    ElseIf dtrLine("SerialBatchID") > 0 Then
                        sFilter = "SerialBatchID = " & lItem
                    Else
                        sFilter = "GradeID = " & lItem
                    End If

                    ' When packages are present, unpackaged rows are limited to PackageID = 0, so
                    ' they do not merge with packaged rows of the same key; for example,
                    ' "ProdWHBatchBinID = 5 AND PackageID = 0".
                    If lPackageID > 0 Then
                        sFilter &= " AND PackageID = " & lPacakgeItem
                    ElseIf bBatchesAreScanned AndAlso lPackageID <= 0 Then
                        sFilter &= " AND PackageID = 0 "
                    End If
                    dtvBatchBins.RowFilter = sFilter 'filter the batch bins to the sorted group

                    ' The starting figure is the SQL AvailQty of the group's opening row, still
                    ' unmodified because rows are only rewritten when their own group opens.
                    ' ToString hands a DBNull to gcmlFunction.GetValue as an empty string.
                    decAvailQty = gcmlFunction.GetValue(dtrLine("AvailQty").ToString, 6)

                    ' Adds back what the group's lines already hold; for example, AvailQty 30 on
                    ' bin 5 with two lines holding 4 and 6 gives 40.
                    For Each dtrBatchBin As DataRowView In dtvBatchBins
                        decAvailQty += dtrBatchBin("OrigSOHQuantity")
                    Next

                    ' Reset for each group; a new conversion then runs whenever a row's
                    ' ProductUOMID differs from the previous one.
                    lTempProductUOM = Nothing
                    For Each dtrBatchBins As DataRowView In dtvBatchBins
                        If lTempProductUOM <> dtrBatchBins("ProductUOMID") Then
                            lTempProductUOM = dtrBatchBins("ProductUOMID")
                            ' The stock-on-hand total is converted into the row's unit by
                            ' clsUnitOfMeasure.GetFromStockOnHandUOMQty, and the result is reused
                            ' for following rows with the same unit.
                            decTempAvailQty = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lTempProductUOM, decAvailQty, typConnection)
                        End If
                        ' Writing through the filtered view changes the underlying table row.
                        dtrBatchBins("AvailQty") = decTempAvailQty
                    Next
                End If
            Next
            ' Accepting the changes marks the recomputed AvailQty values as unchanged, so the
            ' table shows no pending edits from this calculation.
            tblBatchBins.AcceptChanges()
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' For each batch line of the order line, converts QtyOrdered and QtyShipped into stock units,
    ''' stores them on the entity as SOHQtyOrdered and SOHQtyShipped, and appends
    ''' clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts text for the shipped stock quantity. The
    ''' entities are changed even though only text is returned, so a later insert or update of them
    ''' writes the converted quantities.
    ''' </summary>
    Public Shared Function GetSQL_UpdateReservations(typCustomerOrderLine As cls_CustomerOrderLine, lWarehouseID As Long, lPrincipalID As Long, bWasPicked As Boolean, lDispatchBinID As Long, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' The stock transaction gets warehouse and principal only in the picked case; one
            ' instance is reused for every line, with its per-line fields overwritten each time.
            Dim typStockTransaction As New cls_WMS_StockTransaction
            Dim typProdAltUOM As New cls_ProdAltUOM

            If bWasPicked Then
                typStockTransaction.WarehouseID = lWarehouseID
                typStockTransaction.PrincipalID = lPrincipalID
            End If

            Dim lProductUOM As Long
            Dim lBinID As Long
            Dim decOrderedQty As Decimal
            Dim decOrderedUOMQty As Decimal

            ' An order line with no batch lines skips the loop and yields an empty string.
            For i = 0 To typCustomerOrderLine.BatchDetailLines.Count - 1
                ' The order line's ProdAltUOM is loaded once and reused while lProductUOM still
                ' equals the order line's ProductUOMID.
                If lProductUOM <> typCustomerOrderLine.ProductUOMID Then
                    lProductUOM = typCustomerOrderLine.ProductUOMID
                    typProdAltUOM = clsProdAltUOM.GetProdAltUOM(lProductUOM, typConnection)
                End If

                With typCustomerOrderLine.BatchDetailLines(i)
                    ' A batch line for a different, non-zero product is not converted:
                    ' ConversionQty is set to 1 on the cached object. Clearing lProductUOM then
                    ' forces the next line to reload the real conversion.
                    If .ProductID <> typCustomerOrderLine.ProductID And .ProductID > 0 Then
                        typProdAltUOM.ConversionQty = 1
                        lProductUOM = 0
                    End If
                    lBinID = .ProdWHBatchBinID
                    decOrderedQty = .QtyOrdered
                    ' For example, ConversionQty 12 and QtyOrdered 2 give SOHQtyOrdered 24.
                    decOrderedUOMQty = decOrderedQty * typProdAltUOM.ConversionQty
                    .SOHQtyOrdered = decOrderedUOMQty

                    ' The same variables are reused for the shipped quantity, so the amount passed
                    ' to GetSQL_IncreaseAmounts below is the shipped stock quantity, not the
                    ' ordered one.
                    decOrderedQty = .QtyShipped
                    decOrderedUOMQty = decOrderedQty * typProdAltUOM.ConversionQty

                    .SOHQtyShipped = decOrderedUOMQty

                    ' Picked lines go through the stock-transaction overload, describing the
                    ' dispatch bin plus the line's product, grade, serial/batch and dates.
                    ' Unpicked lines pass the quantity, 0 and the line's own bin ID to the other
                    ' overload.
                    If bWasPicked Then
                        typStockTransaction.ProductID = .ProductID
                        typStockTransaction.Qty = decOrderedUOMQty
                        typStockTransaction.BinLocationID = lDispatchBinID
                        typStockTransaction.GradeID = .GradeID
                        typStockTransaction.Serial_Batch = .SerialBatch
                        typStockTransaction.UseByDate = .UseByDate
                        typStockTransaction.MfgDate = .MfgDate

                        sSQL = sSQL &
                            clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(typStockTransaction, typConnection, True)
                    Else
                        sSQL = sSQL &
                            clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(decOrderedUOMQty, 0, lBinID, typConnection)
                    End If
                End With
            Next
        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Inserts each detail line through its own ExecTransaction call and writes the new key back
    ''' into the entity's ID; an empty list returns True without touching the database.
    ''' </summary>
    Public Shared Function SaveCustomerOrderBatchDetais(typBatchDetails As List(Of cls_CustomerOrderBatchDetail), typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean

        Try
            Dim sSQL As String = ""
            If typBatchDetails.Count = 0 Then Return True

            ' Stops at the first failed insert and returns False; lines before it were already
            ' executed in their own calls, and lines after it keep their previous IDs.
            For i = 0 To typBatchDetails.Count - 1
                sSQL = GetSQL_Insert_CustomerOrderBatchDetail(typBatchDetails(i), typConnection) & vbNewLine
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bResult = False Then Exit For

                ' The ID is assigned only after the line's insert succeeded, from the connector's
                ' Identity value.
                typBatchDetails(i).ID = typConnection.dbcConnector.Identity
                If bResult = False Then Exit For
            Next
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
            ' An exception also yields False, even if earlier lines were already inserted.
            bResult = False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' This returns a dataview of CustomerOrderBatchDetail records by calling Populate and passing the matching dataset
    ''' </summary>
    ''' <typConnection>An instance of the IConnectionVars structure that contains Data/Control/Logging variables information</typConnection>
    Public Shared Function GetCustomerOrderBatchDetails(lCustomerOrderID As Long, typConnection As IConnectionVars) As DataView
        ' Starts as an empty DataView, so a failure returns a view without rows rather than
        ' Nothing. Unlike the DataSet overload, it skips PostProcessBatchBins, so AvailQty stays
        ' as the SQL computed it.
        GetCustomerOrderBatchDetails = New DataView
        Try
            Dim sSQL As String = "", sCondition As String = ""

            sCondition = " WHERE CustomerOrderBatchDetail.CustomerOrderID = " & lCustomerOrderID
            sSQL = GetSQL_CustomerOrderBatchDetail(typConnection, sCondition)

            Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An Exception result is reported and the empty view is kept; True and False both wrap
            ' table 0, so an order with no lines gives a view over an empty table.
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
            If eResult = TrueFalseErrorType.Exception Then
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsTemp, "")
                GetCustomerOrderBatchDetails = New DataView(dtsTemp.Tables(0))
            End If
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get List Functions"

    ''' <summary>
    ''' This returns a List of CustomerOrderBatchDetail records by calling Populate and passing the matching dataset
    ''' </summary>
    ''' <typConnection>An instance of the IConnectionVars structure that contains Data/Control/Logging variables information</typConnection>
    Public Shared Function GetCustomerOrderBatchDetailList(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_CustomerOrderBatchDetail)
        ' sSearchClause is appended verbatim to the shared read query, like sCondition, so it must
        ' start with a keyword such as WHERE. Rows go through
        ' Populate_CustomerOrderBatchDetailList, so BinLocationID and OrigProdWHBatchBinID are not
        ' copied onto the items.
        Dim typCustomerOrderBatchDetailList As New List(Of cls_CustomerOrderBatchDetail)

        Try
            Dim sSQL As String = GetSQL_CustomerOrderBatchDetail(typConnection, sSearchClause)
            ' A failure inside the populate call returns whatever rows it copied; an exception
            ' here returns the empty list created above.
            typCustomerOrderBatchDetailList = Populate_CustomerOrderBatchDetailList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return typCustomerOrderBatchDetailList
    End Function

#End Region

End Class
