Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The product lines of a sales order ([SalesOrderLine]). The order lines have the columns of the
''' template lines ([SalesOrderLine_Template], clsSalesOrderLine_Template), so the SQL and the
''' reading of a row are those of the template lines on the order tables; saving keeps each line's
''' ID (batch lines and commitments refer to it).
''' </summary>
Public Class clsSalesOrderLine

    ' The template lines' SQL for the order lines: [SalesOrderLine_Template] (in either case) / [SalesOrder_Template]
    ' become [SalesOrderLine] / [SalesOrder].
    Private Shared Function ForOrderTables(ByVal sTemplateSQL As String) As String
        Return Replace(sTemplateSQL, "SalesOrderLine_Template", "SalesOrderLine", Compare:=CompareMethod.Text).Replace("SalesOrder_Template", "SalesOrder")
    End Function

    Public Shared Function GetSQL_SalesOrderLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bInclProductImage As Boolean = False) As String
        Return ForOrderTables(clsSalesOrderLine_Template.GetSQL_SalesOrderLine(typConnection, "", bInclProductImage)) & sCondition
    End Function

    Public Shared Function GetSQL_Insert_SalesOrderLine(ByVal typSalesOrderLine As cls_SalesOrderLine, ByVal typConnection As IConnectionVars) As String
        Return ForOrderTables(clsSalesOrderLine_Template.GetSQL_Insert_SalesOrderLine(typSalesOrderLine, typConnection))
    End Function

    Public Shared Function GetSQL_Update_SalesOrderLine(ByVal typSalesOrderLine As cls_SalesOrderLine, ByVal typConnection As IConnectionVars) As String
        Return ForOrderTables(clsSalesOrderLine_Template.GetSQL_Update_SalesOrderLine(typSalesOrderLine, typConnection))
    End Function

    ''' <summary>The line of row iRow of the first table (a blank line when there is none).</summary>
    Public Shared Function Populate_SalesOrderLine(ByVal dtsDataset As DataSet, ByVal iRow As Integer, ByVal typConnection As IConnectionVars, Optional ByVal bIncludeBatchDetails As Boolean = False) As cls_SalesOrderLine
        Dim typLine As cls_SalesOrderLine = clsSalesOrderLine_Template.Populate_SalesOrderLine(dtsDataset, typConnection, iRow)
        If bIncludeBatchDetails AndAlso typLine.ID > 0 Then PopulateBatchDetails({typLine}, typLine.SalesOrderID, typConnection)
        Return typLine
    End Function

    ' Adds to each line the rows of [SalesOrderBatchDetail] that belong to it.
    Private Shared Sub PopulateBatchDetails(ByVal typLines As cls_SalesOrderLine(), ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars)
        Dim dtsBatches As DataSet = clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(New cls_SalesOrder With {.ID = lSalesOrderID}, typConnection, False)
        If typConnection.dbcConnector.DatasetIsEmpty(dtsBatches) <> TrueFalseErrorType._False Then Exit Sub
        Dim dtvBatches As New DataView(dtsBatches.Tables(0))
        For Each typLine As cls_SalesOrderLine In typLines
            dtvBatches.RowFilter = "SalesOrderLineID = " & typLine.ID
            For iBatch As Integer = 0 To dtvBatches.Count - 1
                typLine.BatchDetailLines.Add(clsSalesOrderBatchDetail.Populate_SalesOrderBatchDetail(dtvBatches, typConnection, iBatch))
            Next
        Next
    End Sub

    ' The lines sCondition selects, in line order; empty when none or on an error.
    Private Shared Function GetLines(ByVal sCondition As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As cls_SalesOrderLine()
        Dim lstLines As New List(Of cls_SalesOrderLine)
        Try
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_SalesOrderLine(typConnection, sCondition & " ORDER BY [SalesOrderLine].[ID] ", False), "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLines)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    For iRow As Integer = 0 To dtsLines.Tables(0).Rows.Count - 1
                        lstLines.Add(clsSalesOrderLine_Template.Populate_SalesOrderLine(dtsLines, typConnection, iRow))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstLines.ToArray
    End Function

    ''' <summary>
    ''' The order's lines; with bIncludeBatchDetails each with its batch lines.
    ''' </summary>
    Public Shared Function GetSalesOrderLines(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bIncludeBatchDetails As Boolean = False) As cls_SalesOrderLine()
        Dim typLines As cls_SalesOrderLine() = GetLines(" WHERE [SalesOrderLine].[SalesOrderID] = @SalesOrderID", typConnection, New Hashtable From {{"@SalesOrderID", lSalesOrderID}})
        If bIncludeBatchDetails AndAlso typLines.Length > 0 Then PopulateBatchDetails(typLines, lSalesOrderID, typConnection)
        Return typLines
    End Function

    ''' <summary>
    ''' The order's line rows (the columns of GetSQL_SalesOrderLine) in line order, with the product's
    ''' image when bIncludeProductImage; bOutstandingOnly keeps the lines not fully shipped,
    ''' bShippedOnly those with a quantity shipped. The query's dataset as it comes (an error shows
    ''' through DatasetIsEmpty).
    ''' </summary>
    Public Shared Function GetSalesOrderLinesDataset(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bIncludeProductImage As Boolean = False,
                                                     Optional ByVal bOutstandingOnly As Boolean = False, Optional ByVal bShippedOnly As Boolean = False) As DataSet
        Dim sCondition As String = " WHERE [SalesOrderLine].[SalesOrderID] = @SalesOrderID"
        If bOutstandingOnly Then sCondition &= " AND [SalesOrderLine].[QtyShipped] < [SalesOrderLine].[QtyOrdered] "
        If bShippedOnly Then sCondition &= " AND [SalesOrderLine].[QtyShipped] <> 0 "
        Return typConnection.dbcConnector.GetDataSet(GetSQL_SalesOrderLine(typConnection, sCondition & " ORDER BY [SalesOrderLine].[LineNumber], [SalesOrderLine].[ID] ", bIncludeProductImage), "Table", New Hashtable From {{"@SalesOrderID", lSalesOrderID}})
    End Function

    ''' <summary>
    ''' Keeps the warehouse's recently ordered products ([WMS_RecentOrderedProd]) in step with its sales
    ''' order lines for this product: listed while any line other than lExcludeLineID (-1 for none, the
    ''' line being deleted otherwise) orders it, taken off when none does. In the open transaction when
    ''' there is one. False on a failure.
    ''' </summary>
    Public Shared Function AddRecentProduct(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars, ByVal lExcludeLineID As Long) As Boolean
        Try
            If lProductID <= 0 Then Return True
            Dim sSQL As String = " IF EXISTS (SELECT [SalesOrderLine].[ID] FROM [SalesOrderLine] INNER JOIN [SalesOrder] ON [SalesOrder].[ID] = [SalesOrderLine].[SalesOrderID] " &
                                 "            WHERE [SalesOrderLine].[ProductID] = @ProductID AND [SalesOrder].[WarehouseID] = @WarehouseID AND [SalesOrderLine].[ID] <> @ExcludeLineID) " & vbNewLine &
                                 " BEGIN " & vbNewLine &
                                 "   IF NOT EXISTS (SELECT [ID] FROM [WMS_RecentOrderedProd] WHERE [ProductID] = @ProductID AND [WarehouseID] = @WarehouseID) " & vbNewLine &
                                 "     INSERT INTO [WMS_RecentOrderedProd] ([ProductID], [WarehouseID]) VALUES (@ProductID, @WarehouseID) " & vbNewLine &
                                 " END " & vbNewLine &
                                 " ELSE " & vbNewLine &
                                 "   DELETE FROM [WMS_RecentOrderedProd] WHERE [ProductID] = @ProductID AND [WarehouseID] = @WarehouseID "
            Dim htParameters As New Hashtable From {{"@ProductID", lProductID}, {"@WarehouseID", lWarehouseID}, {"@ExcludeLineID", lExcludeLineID}}
            If typConnection.dbcConnector.IsInTransaction Then Return typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Return typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>The lines with these IDs, each with its batch lines.</summary>
    Public Shared Function GetSalesOrderLines(ByVal lstLineIDs As List(Of Long), ByVal typConnection As IConnectionVars) As cls_SalesOrderLine()
        If lstLineIDs Is Nothing OrElse lstLineIDs.Count = 0 Then Return New cls_SalesOrderLine() {}
        Dim htParameters As New Hashtable
        For iLine As Integer = 0 To lstLineIDs.Count - 1
            htParameters.Add("@ID" & iLine, lstLineIDs(iLine))
        Next
        Dim typLines As cls_SalesOrderLine() = GetLines(" WHERE [SalesOrderLine].[ID] IN (" & String.Join(", ", htParameters.Keys.Cast(Of String)) & ") ", typConnection, htParameters)
        If typLines.Length > 0 Then PopulateBatchDetails(typLines, typLines(0).SalesOrderID, typConnection)
        Return typLines
    End Function

    ''' <summary>
    ''' Saves the order's lines in the caller's open transaction: a line marked _IsDeleted (or
    ''' with no product) is deleted, a new line (ID 0) is inserted and takes its new ID, the others
    ''' are updated; the stock quantities are worked out from the line's unit as the template lines
    ''' do. False on the first failure.
    ''' </summary>
    Public Shared Function SaveSalesOrderLines(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = True
        Try
            If typSalesOrder.SalesOrderLines Is Nothing Then Return True
            For Each typLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                If typLine.ProductID = 0 Then typLine._IsDeleted = True
                If typLine._IsDeleted Then
                    If typLine.ID > 0 Then bResult = typConnection.dbcConnector.ExecTransaction("DELETE FROM SalesOrderLine WHERE ID = @ID", New Hashtable From {{"@ID", typLine.ID}})
                Else
                    typLine.SalesOrderID = typSalesOrder.ID
                    typLine.SOHQtyOrdered = typLine.QtyOrdered * typLine._UOMConvQty
                    typLine.SOHQtyShipped = typLine.QtyShipped * typLine._UOMConvQty
                    If typSalesOrder.IsCreditNote = YesNoType.Yes OrElse typLine.QtyShipped >= typLine.QtyOrdered Then
                        typLine.SOHQuantity = typLine.SOHQtyShipped
                    Else
                        typLine.SOHQuantity = typLine.SOHQtyOrdered
                    End If
                    If typLine.ID = 0 Then
                        bResult = typConnection.dbcConnector.ExecTransaction(GetSQL_Insert_SalesOrderLine(typLine, typConnection))
                        If bResult Then typLine.ID = typConnection.dbcConnector.Identity
                    Else
                        bResult = typConnection.dbcConnector.ExecTransaction(GetSQL_Update_SalesOrderLine(typLine, typConnection))
                    End If
                End If
                If Not bResult Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Whether an order in this operational status holds stock against its lines, and on which
    ''' quantity of [WMS_ProdWH]: a forecast order on FcstCommittedQty, a quote, a cancelled,
    ''' despatched, delivered or invoiced order on none, any other on CommittedQty ("" when none).
    ''' The code holds no rule for this: it is the plainest reading of the callers (commitments
    ''' rolled back under the old status and re-applied under the new one).
    ''' </summary>
    Private Shared Function CommittedColumn(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As String
        Select Case clsSalesOrderPhysicalStatusVariables.GetEnumValue(lStatusID, typConnection)
            Case eSalesOrdPhysicalStatus.Forecast
                Return "FcstCommittedQty"
            Case eSalesOrdPhysicalStatus.Quote, eSalesOrdPhysicalStatus.Cancelled, eSalesOrdPhysicalStatus.Despatched,
                 eSalesOrdPhysicalStatus.Delivered, eSalesOrdPhysicalStatus.Invoiced
                Return ""
            Case Else
                Return "CommittedQty"
        End Select
    End Function

    ' The SQL that adds (sSign "+") or takes off (sSign "-") the outstanding stock quantity of the
    ' order's lines (one line when lSalesOrderLineID > 0) on the product warehouse's committed
    ' quantity and, with bBatches, on the batches' [WMS_ProdWHBatch].[CommittedQty].
    Private Shared Function GetSQL_Commitments(ByVal sSign As String, ByVal lSalesOrderID As Long, ByVal lSalesOrderLineID As Long, ByVal lStatusID As Long,
                                               ByVal typConnection As IConnectionVars, ByVal bProductWarehouse As Boolean, ByVal bBatches As Boolean) As String
        Dim sColumn As String = CommittedColumn(lStatusID, typConnection)
        If sColumn = "" Then Return ""
        Dim sLineCondition As String = " WHERE [SalesOrderLine].[SalesOrderID] = " & lSalesOrderID & " AND [SalesOrder].[IsCreditNote] <> " & CInt(YesNoType.Yes)
        If lSalesOrderLineID > 0 Then sLineCondition &= " AND [SalesOrderLine].[ID] = " & lSalesOrderLineID
        Dim sSQL As String = ""
        If bProductWarehouse Then
            sSQL &= " UPDATE [WMS_ProdWH] SET [" & sColumn & "] = [WMS_ProdWH].[" & sColumn & "] " & sSign & " [Lines].[SOHQty] " & vbNewLine
            sSQL &= " FROM [WMS_ProdWH] INNER JOIN ( SELECT [SalesOrderLine].[ProductID], [SalesOrderLine].[WarehouseID] " & vbNewLine
            sSQL &= "      , SUM(CASE WHEN [SalesOrderLine].[SOHQtyOrdered] > [SalesOrderLine].[SOHQtyShipped] THEN [SalesOrderLine].[SOHQtyOrdered] - [SalesOrderLine].[SOHQtyShipped] ELSE 0 END) AS [SOHQty] " & vbNewLine
            sSQL &= "      FROM [SalesOrderLine] INNER JOIN [SalesOrder] ON [SalesOrder].[ID] = [SalesOrderLine].[SalesOrderID] " & sLineCondition & vbNewLine
            sSQL &= "      GROUP BY [SalesOrderLine].[ProductID], [SalesOrderLine].[WarehouseID] ) AS [Lines] " & vbNewLine
            sSQL &= "   ON [Lines].[ProductID] = [WMS_ProdWH].[ProductID] AND [Lines].[WarehouseID] = [WMS_ProdWH].[WarehouseID] " & vbNewLine
        End If
        If bBatches Then
            sSQL &= " UPDATE [WMS_ProdWHBatch] SET [CommittedQty] = [WMS_ProdWHBatch].[CommittedQty] " & sSign & " [Batches].[SOHQty] " & vbNewLine
            sSQL &= " FROM [WMS_ProdWHBatch] INNER JOIN ( SELECT [SalesOrderBatchDetail].[SerialBatchID] " & vbNewLine
            sSQL &= "      , SUM(CASE WHEN [SalesOrderBatchDetail].[SOHQtyOrdered] > [SalesOrderBatchDetail].[SOHQtyShipped] THEN [SalesOrderBatchDetail].[SOHQtyOrdered] - [SalesOrderBatchDetail].[SOHQtyShipped] ELSE 0 END) AS [SOHQty] " & vbNewLine
            sSQL &= "      FROM [SalesOrderBatchDetail] INNER JOIN [SalesOrderLine] ON [SalesOrderLine].[ID] = [SalesOrderBatchDetail].[SalesOrderLineID] " & vbNewLine
            sSQL &= "      INNER JOIN [SalesOrder] ON [SalesOrder].[ID] = [SalesOrderLine].[SalesOrderID] " & sLineCondition & vbNewLine
            sSQL &= "      GROUP BY [SalesOrderBatchDetail].[SerialBatchID] ) AS [Batches] ON [Batches].[SerialBatchID] = [WMS_ProdWHBatch].[ID] " & vbNewLine
        End If
        Return sSQL
    End Function

    ''' <summary>
    ''' The SQL that takes the order's commitments (one line's when lSalesOrderLineID > 0) off
    ''' stock for an order in status lStatusID: on [WMS_ProdWH] with bProductWarehouse, on the
    ''' batches with bBatches. "" when that status commits nothing; a LogCriticalError call on an error.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCommitments(ByVal lSalesOrderID As Long, ByVal lSalesOrderLineID As Long, ByVal lStatusID As Long, ByVal typConnection As IConnectionVars,
                                                      Optional ByVal bProductWarehouse As Boolean = True, Optional ByVal bBatches As Boolean = False) As String
        Try
            Return GetSQL_Commitments("-", lSalesOrderID, lSalesOrderLineID, lStatusID, typConnection, bProductWarehouse, bBatches)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
        End Try
    End Function

    ''' <summary>
    ''' Puts the order's commitments back on stock for status lStatusID from its lines as saved now
    ''' (the counterpart of GetSQL_RollbackCommitments), in the open transaction when there is one.
    ''' False on a failure.
    ''' </summary>
    Public Shared Function ReApplyCommittments(ByVal lSalesOrderID As Long, ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = GetSQL_Commitments("+", lSalesOrderID, 0, lStatusID, typConnection, True, False)
            If sSQL = "" Then Return True
            If typConnection.dbcConnector.IsInTransaction Then Return typConnection.dbcConnector.ExecTransaction(sSQL)
            Return typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Moves the lines typSalesOrder holds to warehouse lNewWarehouseID in the caller's open
    ''' transaction: their commitments come off the old warehouse, the lines take the new one, their
    ''' batch / bin lines (bins of the old warehouse) are removed, and the commitments go on the new
    ''' warehouse. False on the first failure.
    ''' </summary>
    Public Shared Function MoveSalesOrderLines(ByVal typSalesOrder As cls_SalesOrder, ByVal lNewWarehouseID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = True
        Try
            For Each typLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                Dim sSQL As String = GetSQL_Commitments("-", typSalesOrder.ID, typLine.ID, typSalesOrder.OperationalStatusID, typConnection, True, False) & vbNewLine
                sSQL &= " DELETE FROM [SalesOrderBatchDetail] WHERE [SalesOrderLineID] = @LineID " & vbNewLine
                sSQL &= " UPDATE [SalesOrderLine] SET [WarehouseID] = @WarehouseID WHERE [ID] = @LineID " & vbNewLine
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {{"@LineID", typLine.ID}, {"@WarehouseID", lNewWarehouseID}})
                If bResult Then
                    sSQL = GetSQL_Commitments("+", typSalesOrder.ID, typLine.ID, typSalesOrder.OperationalStatusID, typConnection, True, False)
                    If sSQL <> "" Then bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
                If Not bResult Then Exit For
                typLine.WarehouseID = lNewWarehouseID
                typLine.BatchDetailLines.Clear()
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

End Class
