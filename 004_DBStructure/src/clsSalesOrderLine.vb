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

    ' The template lines' SQL for the order lines: [SalesOrderLine_Template] / [SalesOrder_Template]
    ' become [SalesOrderLine] / [SalesOrder].
    Private Shared Function ForOrderTables(ByVal sTemplateSQL As String) As String
        Return sTemplateSQL.Replace("SalesOrderLine_Template", "SalesOrderLine").Replace("SalesOrder_Template", "SalesOrder")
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
    Private Shared Function GetLines(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_SalesOrderLine()
        Dim lstLines As New List(Of cls_SalesOrderLine)
        Try
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_SalesOrderLine(typConnection, sCondition & " ORDER BY [SalesOrderLine].[ID] ", False))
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
        Dim typLines As cls_SalesOrderLine() = GetLines(" WHERE [SalesOrderLine].[SalesOrderID] = " & lSalesOrderID, typConnection)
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
        Dim sCondition As String = " WHERE [SalesOrderLine].[SalesOrderID] = " & lSalesOrderID
        If bOutstandingOnly Then sCondition &= " AND [SalesOrderLine].[QtyShipped] < [SalesOrderLine].[QtyOrdered] "
        If bShippedOnly Then sCondition &= " AND [SalesOrderLine].[QtyShipped] <> 0 "
        Return typConnection.dbcConnector.GetDataSet(GetSQL_SalesOrderLine(typConnection, sCondition & " ORDER BY [SalesOrderLine].[LineNumber], [SalesOrderLine].[ID] ", bIncludeProductImage))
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
        Dim typLines As cls_SalesOrderLine() = GetLines(" WHERE [SalesOrderLine].[ID] IN (" & String.Join(", ", lstLineIDs) & ") ", typConnection)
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
                    If typLine.ID > 0 Then bResult = typConnection.dbcConnector.ExecTransaction("DELETE FROM SalesOrderLine WHERE ID = " & typLine.ID)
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

End Class
