Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The batch / bin lines of a sales order's product lines ([SalesOrderBatchDetail]): which
''' batch, grade and bin each quantity is picked from.
''' </summary>
Public Class clsSalesOrderBatchDetail

    ''' <summary>
    ''' The batch lines of the order with their bin location (BinLocationID) and grade code
    ''' (GradeCode); with bPickedOnly only those marked picked. Nothing on an exception.
    ''' </summary>
    Public Shared Function GetSalesOrderBatchDetails(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars, Optional ByVal bPickedOnly As Boolean = False) As DataSet
        Try
            Dim sSQL As String = " SELECT [SalesOrderBatchDetail].* "
            sSQL &= ", [WMS_ProdWHBatchBin].[BinLocationID] "
            sSQL &= ", [GradeParam].[Code] AS [GradeCode] "
            sSQL &= ", [SalesOrderBatchDetail].[ProdWHBatchBinID] AS [OrigProdWHBatchBinID] "
            sSQL &= ", [SalesOrderBatchDetail].[PackageID] AS [OrigPackageID] "
            sSQL &= ", [SalesOrderBatchDetail].[SOHQtyShipped] AS [OrigSOHQtyShipped] "
            sSQL &= " FROM [SalesOrderBatchDetail] "
            sSQL &= " LEFT JOIN [WMS_ProdWHBatchBin] ON [WMS_ProdWHBatchBin].[ID] = [SalesOrderBatchDetail].[ProdWHBatchBinID] "
            sSQL &= " LEFT JOIN [Param] AS [GradeParam] ON [GradeParam].[ID] = [SalesOrderBatchDetail].[GradeID] "
            sSQL &= " WHERE [SalesOrderBatchDetail].[SalesOrderID] = " & typSalesOrder.ID
            If bPickedOnly Then sSQL &= " AND [SalesOrderBatchDetail].[PickedFlag] = " & CInt(YesNoType.Yes)
            sSQL &= " ORDER BY [SalesOrderBatchDetail].[SalesOrderLineID], [SalesOrderBatchDetail].[ID] "
            Return typConnection.dbcConnector.GetDataSet(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The batch line of row iRow of the view (a blank one when there is none); looked-up columns
    ''' fill the members of the same name with a leading underscore.
    ''' </summary>
    Public Shared Function Populate_SalesOrderBatchDetail(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_SalesOrderBatchDetail
        Dim typBatchDetail As New cls_SalesOrderBatchDetail
        Try
            If dtvView IsNot Nothing AndAlso dtvView.Count > iRow Then clsCustomerOrderLine.FillFromRow(typBatchDetail, dtvView(iRow).Row)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBatchDetail
    End Function

End Class
