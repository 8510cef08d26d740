Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The batch / bin lines of a purchase order's lines ([PurchaseOrderBatchDetail]): the batch,
''' dates, grade and bin each quantity is received into.
''' </summary>
Public Class clsPurchaseOrderBatchDetail

    ''' <summary>
    ''' The batch lines of the order in line order, for the grid or document sGridName names.
    ''' Nothing when the query fails.
    ''' </summary>
    Public Shared Function GetPurchaseOrderBatchDetails(ByVal lPurchaseOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal sGridName As String = "") As DataView
        Try
            Dim dtsBatches As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [PurchaseOrderBatchDetail].* FROM [PurchaseOrderBatchDetail] " &
                                                                              " WHERE [PurchaseOrderID] = " & lPurchaseOrderID & " ORDER BY [PurchaseOrderLineID], [ID] ")
            If typConnection.dbcConnector.DatasetIsEmpty(dtsBatches) = TrueFalseErrorType._Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If
            Return New DataView(dtsBatches.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>The batch line of row iRow of the view (a blank one when there is none).</summary>
    Public Shared Function Populate_PurchaseOrderBatchDetail(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PurchaseOrderBatchDetail
        Dim typBatch As New cls_PurchaseOrderBatchDetail
        Try
            If dtvView IsNot Nothing AndAlso dtvView.Count > iRow Then
                clsCustomerOrderLine.FillFromRow(typBatch, dtvView(iRow).Row)
                typBatch._OrigQtyReceived = typBatch.QtyReceived
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBatch
    End Function

    ''' <summary>
    ''' Saves the line's batch lines in the caller's open transaction (insert when new, else
    ''' update). False on the first failure.
    ''' </summary>
    Public Shared Function SavePurchaseOrderBatchDetails(ByVal typLine As cls_PurchaseOrderLine, ByVal typConnection As IConnectionVars) As Boolean
        If typLine.BatchDetailLines Is Nothing Then Return True
        For Each typBatch As cls_PurchaseOrderBatchDetail In typLine.BatchDetailLines
            Dim lID As Long = clsCustomerOrderLine.SaveMembers(typBatch, "PurchaseOrderBatchDetail", typBatch.ID,
                                                                New Dictionary(Of String, Object) From {{"PurchaseOrderID", typLine.PurchaseOrderID}, {"PurchaseOrderLineID", typLine.ID},
                                                                                                        {"SOHQtyReceived", typBatch.SOHQtyReceived}}, typConnection)
            If lID < 0 Then Return False
            typBatch.ID = lID
        Next
        Return True
    End Function

End Class
