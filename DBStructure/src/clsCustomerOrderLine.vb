Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The product lines of a customer order ([CustomerOrderLine]): the line rows with their product,
''' unit and stock figures (for the pick slips, allocation, cancelling and reversing), the
''' order's CustomerOrderLines with their batch lines, and saving them with the order.
''' </summary>
Public Class clsCustomerOrderLine

    ''' <summary>
    ''' The SELECT of the lines with product, unit and warehouse stock columns, as a derived table
    ''' named CustomerOrderLine, so sCondition (its own WHERE / ORDER BY) can name its columns,
    ''' e.g. " WHERE CustomerOrderID = 5 ORDER BY ProductCode". With bIncludeProductImage the
    ''' product's image comes as ImageContent (pick slips).
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bIncludeProductImage As Boolean = False) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT * FROM ( SELECT [CustomerOrderLine].* "
            sSQL &= ", [Product].[Code] AS [ProductCode] "
            sSQL &= ", [Product].[LongDescription] AS [ProductDesc] "
            sSQL &= ", [Product].[ShortDescription] AS [ShortDesc] "
            sSQL &= ", [Product].[ProductGroupID] "
            sSQL &= ", [Product].[TraceabilityID] "
            If bIncludeProductImage Then sSQL &= ", [Product].[ProductImage] AS [ImageContent] "
            sSQL &= ", [P_UOM].[Code] AS [ProductUOMCode] "
            sSQL &= ", [ProductUOM].[ConversionQty] AS [UOMConvQty] "
            sSQL &= ", [ProductUOM].[Volume] AS [ProductVolume] "
            sSQL &= ", [ProductUOM].[Weight] AS [ProductWeight] "
            sSQL &= ", [ProductUOM].[MinFillWeight] AS [ProductMinFillWeight] "
            sSQL &= ", ISNULL([WMS_ProdWH].[SOHQty], 0) - ISNULL([WMS_ProdWH].[CommittedQty], 0) - ISNULL([WMS_ProdWH].[MFGCommittedQty], 0) - ISNULL([WMS_ProdWH].[StocktakeQty], 0) AS [AvailQty] "
            sSQL &= " FROM [CustomerOrderLine] "
            sSQL &= " LEFT JOIN [CustomerOrder] AS [CO] ON [CO].[ID] = [CustomerOrderLine].[CustomerOrderID] "
            sSQL &= " LEFT JOIN [Product] ON [Product].[ID] = [CustomerOrderLine].[ProductID] "
            sSQL &= " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [CustomerOrderLine].[ProductUOMID] "
            sSQL &= " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [ProductUOM].[UOMID] "
            sSQL &= " LEFT JOIN [WMS_ProdWH] ON ([WMS_ProdWH].[WarehouseID] = [CO].[WarehouseID] AND [WMS_ProdWH].[ProductID] = [CustomerOrderLine].[ProductID] AND [WMS_ProdWH].[PrincipalID] = [CO].[PrincipalID]) "
            sSQL &= " ) AS [CustomerOrderLine] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The line rows of the order in line order (Nothing when the query fails, which
    ''' DatasetIsEmpty reports as an error).
    ''' </summary>
    Public Shared Function GetCustomerLines(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars, Optional ByVal bIncludeProductImage As Boolean = True) As DataSet
        Try
            Return typConnection.dbcConnector.GetDataSet(GetSQL_CustomerOrderLine(typConnection, " WHERE [CustomerOrderID] = @CustomerOrderID ORDER BY [ID] ", bIncludeProductImage), "Table", New Hashtable From {{"@CustomerOrderID", typCustomerOrder.ID}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>Whether the row holds the column and it is not empty (NULL); the entity fills read a column only then.</summary>
    Friend Shared Function HasValue(ByVal row As DataRow, ByVal sColumn As String) As Boolean
        Return row.Table.Columns.Contains(sColumn) AndAlso Not IsDBNull(row(sColumn))
    End Function

    ''' <summary>
    ''' The line of row iRow of the first table; a blank line when there is no such row.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderLine(ByVal dtsLines As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_CustomerOrderLine
        Dim typLine As New cls_CustomerOrderLine
        Try
            If dtsLines Is Nothing OrElse dtsLines.Tables.Count = 0 OrElse dtsLines.Tables(0).Rows.Count <= iRow Then Return typLine
            Fill_CustomerOrderLine(typLine, dtsLines.Tables(0).Rows(iRow))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>
    ''' Replaces the order's CustomerOrderLines with the lines of dtsLines, each with the rows of
    ''' dtsBatchLines (CustomerOrderLineID) as its BatchDetailLines. False when either query
    ''' failed.
    ''' </summary>
    Public Shared Function PopulateOrderLines(ByVal typCustomerOrder As cls_CustomerOrder, ByVal dtsLines As DataSet, ByVal dtsBatchLines As DataSet, ByVal typConnection As IConnectionVars) As Boolean
        Try
            typCustomerOrder.CustomerOrderLines = New List(Of cls_CustomerOrderLine)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) = TrueFalseErrorType._Error OrElse
               (dtsBatchLines IsNot Nothing AndAlso typConnection.dbcConnector.DatasetIsEmpty(dtsBatchLines) = TrueFalseErrorType._Error) Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            Dim dtvBatches As DataView = Nothing
            If dtsBatchLines IsNot Nothing AndAlso dtsBatchLines.Tables.Count > 0 Then dtvBatches = New DataView(dtsBatchLines.Tables(0))
            For iRow As Integer = 0 To dtsLines.Tables(0).Rows.Count - 1
                Dim typLine As cls_CustomerOrderLine = Populate_CustomerOrderLine(dtsLines, typConnection, iRow)
                If dtvBatches IsNot Nothing Then
                    dtvBatches.RowFilter = "CustomerOrderLineID = " & typLine.ID
                    For iBatch As Integer = 0 To dtvBatches.Count - 1
                        typLine.BatchDetailLines.Add(clsCustomerOrderBatchDetail.Populate_CustomerOrderBatchDetail(dtvBatches, typConnection, iBatch))
                    Next
                End If
                typCustomerOrder.CustomerOrderLines.Add(typLine)
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads the order's lines (without batch lines) into CustomerOrderLines. False when the
    ''' query fails.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderLines(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars) As Boolean
        Return PopulateOrderLines(typCustomerOrder, GetCustomerLines(typCustomerOrder, typConnection, False), Nothing, typConnection)
    End Function

    ''' <summary>
    ''' Writes the columns dicColumns names (an entity's Columns_ list) with their values to sTable,
    ''' as parameters (an unset date as NULL), the entries of dicFixed taking their columns'
    ''' values: an INSERT when lID is 0, else the UPDATE of row lID. In the open transaction when
    ''' bWithinTxn. The row's ID (the new one for an insert), or -1 on a failure.
    ''' </summary>
    Friend Shared Function SaveColumns(ByVal dicColumns As Dictionary(Of String, Object), ByVal sTable As String, ByVal lID As Long, ByVal dicFixed As Dictionary(Of String, Object),
                                       ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = True) As Long
        Dim htParameters As New Hashtable
        Dim lstColumns As New List(Of String)
        For Each kvp As KeyValuePair(Of String, Object) In dicColumns
            Dim objValue As Object = kvp.Value
            If TypeOf objValue Is Date AndAlso CDate(objValue) = Date.MinValue Then objValue = DBNull.Value
            htParameters("@" & kvp.Key) = If(objValue, "")
            lstColumns.Add(kvp.Key)
        Next
        If dicFixed IsNot Nothing Then
            For Each kvp As KeyValuePair(Of String, Object) In dicFixed
                If Not lstColumns.Contains(kvp.Key) Then lstColumns.Add(kvp.Key)
                htParameters("@" & kvp.Key) = kvp.Value
            Next
        End If
        Dim sSQL As String
        If lID = 0 Then
            sSQL = " INSERT INTO [" & sTable & "] ([" & String.Join("], [", lstColumns) & "]) VALUES (@" & String.Join(", @", lstColumns) & ") "
        Else
            htParameters("@ID") = lID
            sSQL = " UPDATE [" & sTable & "] SET " & String.Join(", ", lstColumns.Select(Function(s) "[" & s & "] = @" & s)) & " WHERE [ID] = @ID "
        End If
        Dim bOK As Boolean = If(bWithinTxn, typConnection.dbcConnector.ExecTransaction(sSQL, htParameters), typConnection.dbcConnector.ExecSQL(sSQL, htParameters))
        If Not bOK Then Return -1
        If lID = 0 Then Return typConnection.dbcConnector.Identity()
        Return lID
    End Function

    ''' <summary>
    ''' Saves the order's lines in the caller's open transaction: a line with no ID is inserted
    ''' (and takes its new ID), the others are updated. False on the first failure.
    ''' </summary>
    Public Shared Function SaveCustomerOrderLines(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If typCustomerOrder.CustomerOrderLines Is Nothing Then Return True
            For Each typLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                Dim lID As Long = SaveColumns(Columns_CustomerOrderLine(typLine), "CustomerOrderLine", typLine.ID, New Dictionary(Of String, Object) From {{"CustomerOrderID", typCustomerOrder.ID}}, typConnection)
                If lID < 0 Then Return False
                typLine.ID = lID
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Takes the order's commitments (WMS_ProdWHBatch.CommittedQty) and reservations
    ''' (WMS_ProdWHBatchBin.ReservedQty: in lDispatchBinID when bWasPicked, else each line's own bin)
    ''' back off the stock; with bReservationsOnly the commitments stay. In the caller's open
    ''' transaction when bWithinTxn. lOrigStatusID is the status the order had before its change.
    ''' </summary>
    Public Shared Function RollbackCommitments(ByVal lCustomerOrderID As Long, ByVal bWasPicked As Boolean, ByVal lDispatchBinID As Long, ByVal typConnection As IConnectionVars,
                                               Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bDoNotDelete As Boolean = False,
                                               Optional ByVal bReservationsOnly As Boolean = False, Optional ByVal lOrigStatusID As Long = 0) As Boolean
        Try
            Dim sSQL As String = ""
            If Not bReservationsOnly Then sSQL = clsCustomerOrderBatchDetail.GetSQL_RollbackCommitmentsBatch(lCustomerOrderID, typConnection) & vbNewLine
            sSQL &= clsCustomerOrderBatchDetail.GetSQL_RollbackReservations(lCustomerOrderID, bWasPicked, lDispatchBinID, bDoNotDelete, typConnection)
            If sSQL.Trim = "" Then Return True
            If bWithinTxn Then Return typConnection.dbcConnector.ExecTransaction(sSQL)
            Return typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The SQL that puts the order's commitments (with bApplyCommitments, from its batch lines) and
    ''' its reservations (in lDispatchBinID when bIsPicked, else each line's own bin) back onto the
    ''' stock: the counterpart of RollbackCommitments. lNewStatusID is the status the order moves to.
    ''' </summary>
    Public Shared Function GetSQL_ReApplyCommittments(ByVal lCustomerOrderID As Long, ByVal typConnection As IConnectionVars, ByVal bApplyCommitments As Boolean,
                                                      ByVal bIsPicked As Boolean, ByVal lDispatchBinID As Long, Optional ByVal bReservationsOnly As Boolean = False,
                                                      Optional ByVal lNewStatusID As Long = 0) As String
        Dim sSQL As String = ""
        Try
            If bApplyCommitments AndAlso Not bReservationsOnly Then sSQL = clsCustomerOrderBatchDetail.GetSQL_ReApplyCommitmentsBatch(lCustomerOrderID, typConnection) & vbNewLine
            sSQL &= clsCustomerOrderBatchDetail.GetSQL_ReApplyReservations(lCustomerOrderID, bIsPicked, lDispatchBinID, typConnection)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The stock transactions of the order's despatch: for each batch line with stock shipped, the
    ''' shipped stock taken out (STOCKDESPATCH) of where it stands: the order's dispatch bin where a
    ''' pick moved the stock there (WasPicked, and a dispatch bin that none of its batch lines was
    ''' picked from), else the bin each batch line was picked from. With bMovingStock (an order
    ''' already despatched) the stock is only moved, so the transactions are STOCKMOVEMENT.
    ''' </summary>
    Public Shared Function PopulateStockTransactions(ByVal typCustomerOrder As cls_CustomerOrder, ByVal bMovingStock As Boolean, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_StockTransaction)
        Dim lstTransactions As New List(Of cls_WMS_StockTransaction)
        Try
            Dim lstShipped As New List(Of Tuple(Of cls_CustomerOrderLine, cls_CustomerOrderBatchDetail, cls_WMS_ProdWHBatchBin))
            For Each typLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                If typLine.BatchDetailLines Is Nothing Then Continue For
                For Each typBatch As cls_CustomerOrderBatchDetail In typLine.BatchDetailLines
                    If typBatch.SOHQtyShipped = 0 OrElse typBatch.ProdWHBatchBinID <= 0 Then Continue For
                    Dim typBatchBin As cls_WMS_ProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(typBatch.ProdWHBatchBinID, typConnection)
                    If typBatchBin IsNot Nothing AndAlso typBatchBin.ID <> 0 Then lstShipped.Add(Tuple.Create(typLine, typBatch, typBatchBin))
                Next
            Next
            Dim bFromDispatchBin As Boolean = (typCustomerOrder.WasPicked = YesNoType.Yes AndAlso typCustomerOrder.DispatchBinID > 0 AndAlso
                                               Not lstShipped.Exists(Function(typShipped) typShipped.Item3.BinLocationID = typCustomerOrder.DispatchBinID))
            For Each typShipped In lstShipped
                Dim typLine As cls_CustomerOrderLine = typShipped.Item1, typBatch As cls_CustomerOrderBatchDetail = typShipped.Item2, typBatchBin As cls_WMS_ProdWHBatchBin = typShipped.Item3
                lstTransactions.Add(New cls_WMS_StockTransaction With {
                    .PrincipalID = typCustomerOrder.PrincipalID, .WarehouseID = typCustomerOrder.WarehouseID, .ProductID = typBatchBin.ProductID,
                    .BinLocationID = If(bFromDispatchBin, typCustomerOrder.DispatchBinID, typBatchBin.BinLocationID), .Serial_Batch = typBatchBin.Serial_Batch,
                    .GradeID = typBatchBin.GradeID, .UseByDate = typBatchBin.UseByDate, .MfgDate = typBatchBin.MfgDate, .PackageID = typBatch.PackageID,
                    .TransactionType = If(bMovingStock, StockTransType.STOCKMOVEMENT, StockTransType.STOCKDESPATCH), .TransactionDate = Now,
                    .DocumentDate = If(typCustomerOrder.DespatchDate = Date.MinValue, Today, typCustomerOrder.DespatchDate), .ReferenceID = typCustomerOrder.ID,
                    .ReferenceDetailLineID = typLine.ID, .UserID = typConnection.chlHandler.UserID, .UOMID = typLine.ProductUOMID,
                    .Reference = typCustomerOrder.OrderNo, .StockNotesID = typBatch._StockNotesID,
                    .Qty = -typBatch.SOHQtyShipped, .TransactionQty = -CDbl(typBatch.QtyShipped)})
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstTransactions
    End Function

    ''' <summary>
    ''' Fills the cls_CustomerOrderLine from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_CustomerOrderLine(ByVal typLine As cls_CustomerOrderLine, ByVal row As DataRow)
        With typLine
            If clsCustomerOrderLine.HasValue(row, "ID") Then .ID = CLng(row("ID"))
            If clsCustomerOrderLine.HasValue(row, "ChargingMethodID") Then .ChargingMethodID = CLng(row("ChargingMethodID"))
            If clsCustomerOrderLine.HasValue(row, "ChargingUOMID") Then .ChargingUOMID = CLng(row("ChargingUOMID"))
            If clsCustomerOrderLine.HasValue(row, "Comment") Then .Comment = row("Comment").ToString
            If clsCustomerOrderLine.HasValue(row, "LineNumber") Then .LineNumber = row("LineNumber").ToString
            If clsCustomerOrderLine.HasValue(row, "ProductID") Then .ProductID = CLng(row("ProductID"))
            If clsCustomerOrderLine.HasValue(row, "ProductUOMID") Then .ProductUOMID = CLng(row("ProductUOMID"))
            If clsCustomerOrderLine.HasValue(row, "QtyOrdered") Then .QtyOrdered = CDbl(row("QtyOrdered"))
            If clsCustomerOrderLine.HasValue(row, "QtyShipped") Then .QtyShipped = CDbl(row("QtyShipped"))
            If clsCustomerOrderLine.HasValue(row, "ShortStockFlag") Then .ShortStockFlag = CType(CInt(Val(row("ShortStockFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "SOHQtyAllocated") Then .SOHQtyAllocated = CDbl(row("SOHQtyAllocated"))
            If clsCustomerOrderLine.HasValue(row, "SOHQuantity") Then .SOHQuantity = CDbl(row("SOHQuantity"))
            If clsCustomerOrderLine.HasValue(row, "ProductCode") Then ._ProductCode = row("ProductCode").ToString
            If clsCustomerOrderLine.HasValue(row, "ProductDesc") Then ._ProductDesc = row("ProductDesc").ToString
            If clsCustomerOrderLine.HasValue(row, "ProductGroupID") Then ._ProductGroupID = CLng(row("ProductGroupID"))
        End With
    End Sub

    ''' <summary>
    ''' The columns the cls_CustomerOrderLine is saved to, column by column: each stored member (not ID, not the
    ''' looked-up ones with a leading underscore) under its own name.
    ''' </summary>
    Private Shared Function Columns_CustomerOrderLine(ByVal typLine As cls_CustomerOrderLine) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"ChargingMethodID", typLine.ChargingMethodID},
            {"ChargingUOMID", typLine.ChargingUOMID},
            {"Comment", typLine.Comment},
            {"LineNumber", typLine.LineNumber},
            {"ProductID", typLine.ProductID},
            {"ProductUOMID", typLine.ProductUOMID},
            {"QtyOrdered", typLine.QtyOrdered},
            {"QtyShipped", typLine.QtyShipped},
            {"ShortStockFlag", CInt(typLine.ShortStockFlag)},
            {"SOHQtyAllocated", typLine.SOHQtyAllocated},
            {"SOHQuantity", typLine.SOHQuantity}}
    End Function

End Class
