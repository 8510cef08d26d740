Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Bulk changes to purchase order lines (the stock forecast's clearing of forecast orders):
''' each runs in the caller's open transaction.
''' </summary>
Public Class clsPurchaseOrderBulk

    ''' <summary>
    ''' Deletes the line typOrderLine names (ID, PurchaseOrderID) from its order: its quantity
    ''' comes off the warehouse's on-order quantities under the order's status (the caller passes
    ''' that status in _UOMID), with its batch lines; an order left without lines is deleted too.
    ''' False on a failure.
    ''' </summary>
    Public Shared Function DeleteOrderLine(ByVal typOrderLine As cls_PurchaseOrderLine, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim dtsOrder As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [OrderTypeID] FROM [PurchaseOrder] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", typOrderLine.PurchaseOrderID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsOrder) <> TrueFalseErrorType._False Then Return False
            Dim lOrderTypeID As Long = CLng(Val(dtsOrder.Tables(0).Rows(0)("OrderTypeID").ToString))
            ' The on-order rollback of the whole order, limited to this line.
            Dim sSQL As String = clsPurchaseOrderLine.GetSQL_RollbackPurchaseOrderLines(typOrderLine.PurchaseOrderID, typOrderLine._UOMID, lOrderTypeID, typConnection)
            sSQL = sSQL.Replace(" AND [PurchaseOrderLine].[ProductID] > 0 ", " AND [PurchaseOrderLine].[ProductID] > 0 AND [PurchaseOrderLine].[ID] = @LineID ") & vbNewLine
            sSQL &= " DELETE FROM [PurchaseOrderBatchDetail] WHERE [PurchaseOrderLineID] = @LineID " & vbNewLine
            sSQL &= " DELETE FROM [PurchaseOrderLine] WHERE [ID] = @LineID " & vbNewLine
            sSQL &= " IF NOT EXISTS (SELECT [ID] FROM [PurchaseOrderLine] WHERE [PurchaseOrderID] = @PurchaseOrderID) DELETE FROM [PurchaseOrder] WHERE [ID] = @PurchaseOrderID "
            Return typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {{"@LineID", typOrderLine.ID}, {"@PurchaseOrderID", typOrderLine.PurchaseOrderID}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
