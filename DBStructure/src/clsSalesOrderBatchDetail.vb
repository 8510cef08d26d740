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
            sSQL &= " WHERE [SalesOrderBatchDetail].[SalesOrderID] = @SalesOrderID"
            If bPickedOnly Then sSQL &= " AND [SalesOrderBatchDetail].[PickedFlag] = " & CInt(YesNoType.Yes)
            sSQL &= " ORDER BY [SalesOrderBatchDetail].[SalesOrderLineID], [SalesOrderBatchDetail].[ID] "
            Return typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@SalesOrderID", typSalesOrder.ID}})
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
            If dtvView IsNot Nothing AndAlso dtvView.Count > iRow Then Fill_SalesOrderBatchDetail(typBatchDetail, dtvView(iRow).Row)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBatchDetail
    End Function

    ''' <summary>
    ''' Fills the cls_SalesOrderBatchDetail from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_SalesOrderBatchDetail(ByVal typBatchDetail As cls_SalesOrderBatchDetail, ByVal row As DataRow)
        With typBatchDetail
            If clsCustomerOrderLine.HasValue(row, "ID") Then .ID = CLng(row("ID"))
            If clsCustomerOrderLine.HasValue(row, "SalesOrderID") Then .SalesOrderID = CLng(row("SalesOrderID"))
            If clsCustomerOrderLine.HasValue(row, "SalesOrderLineID") Then .SalesOrderLineID = CLng(row("SalesOrderLineID"))
            If clsCustomerOrderLine.HasValue(row, "ProductID") Then .ProductID = CLng(row("ProductID"))
            If clsCustomerOrderLine.HasValue(row, "SerialBatchID") Then .SerialBatchID = CLng(row("SerialBatchID"))
            If clsCustomerOrderLine.HasValue(row, "SerialBatch") Then .SerialBatch = row("SerialBatch").ToString
            If clsCustomerOrderLine.HasValue(row, "QtyOrdered") Then .QtyOrdered = CDbl(row("QtyOrdered"))
            If clsCustomerOrderLine.HasValue(row, "QtyShipped") Then .QtyShipped = CDbl(row("QtyShipped"))
            If clsCustomerOrderLine.HasValue(row, "UseByDate") Then .UseByDate = CDate(row("UseByDate"))
            If clsCustomerOrderLine.HasValue(row, "GradeID") Then .GradeID = CLng(row("GradeID"))
            If clsCustomerOrderLine.HasValue(row, "MfgDate") Then .MfgDate = CDate(row("MfgDate"))
            If clsCustomerOrderLine.HasValue(row, "ProdWHBatchBinID") Then .ProdWHBatchBinID = CLng(row("ProdWHBatchBinID"))
            If clsCustomerOrderLine.HasValue(row, "SOHQtyOrdered") Then .SOHQtyOrdered = CDbl(row("SOHQtyOrdered"))
            If clsCustomerOrderLine.HasValue(row, "SOHQtyShipped") Then .SOHQtyShipped = CDbl(row("SOHQtyShipped"))
            If clsCustomerOrderLine.HasValue(row, "PackageID") Then .PackageID = CLng(row("PackageID"))
            If clsCustomerOrderLine.HasValue(row, "QtyPicked") Then .QtyPicked = CDbl(row("QtyPicked"))
            If clsCustomerOrderLine.HasValue(row, "PickedFlag") Then .PickedFlag = CType(CInt(Val(row("PickedFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "ScannedFlag") Then .ScannedFlag = CType(CInt(Val(row("ScannedFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "GradeCode") Then ._GradeCode = row("GradeCode").ToString
            If clsCustomerOrderLine.HasValue(row, "BinLocationID") Then ._BinLocationID = CLng(row("BinLocationID"))
            If clsCustomerOrderLine.HasValue(row, "OrigProdWHBatchBinID") Then ._OrigProdWHBatchBinID = CLng(row("OrigProdWHBatchBinID"))
            If clsCustomerOrderLine.HasValue(row, "OrigPackageID") Then ._OrigPackageID = CLng(row("OrigPackageID"))
            If clsCustomerOrderLine.HasValue(row, "OrigSOHQtyShipped") Then ._OrigSOHQtyShipped = CDec(row("OrigSOHQtyShipped"))
            If clsCustomerOrderLine.HasValue(row, "GUID") Then .GUID = If(TypeOf row("GUID") Is Guid, DirectCast(row("GUID"), Guid), New Guid(row("GUID").ToString))
            If clsCustomerOrderLine.HasValue(row, "VersionNo") Then .VersionNo = CLng(row("VersionNo"))
        End With
    End Sub

End Class
