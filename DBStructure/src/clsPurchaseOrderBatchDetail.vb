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
                                                                              " WHERE [PurchaseOrderID] = @PurchaseOrderID ORDER BY [PurchaseOrderLineID], [ID] ", "Table", New Hashtable From {{"@PurchaseOrderID", lPurchaseOrderID}})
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
                Fill_PurchaseOrderBatchDetail(typBatch, dtvView(iRow).Row)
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
            Dim lID As Long = clsCustomerOrderLine.SaveColumns(Columns_PurchaseOrderBatchDetail(typBatch), "PurchaseOrderBatchDetail", typBatch.ID,
                                                                New Dictionary(Of String, Object) From {{"PurchaseOrderID", typLine.PurchaseOrderID}, {"PurchaseOrderLineID", typLine.ID},
                                                                                                        {"SOHQtyReceived", typBatch.SOHQtyReceived}}, typConnection)
            If lID < 0 Then Return False
            typBatch.ID = lID
        Next
        Return True
    End Function

    ''' <summary>
    ''' Fills the cls_PurchaseOrderBatchDetail from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_PurchaseOrderBatchDetail(ByVal typBatch As cls_PurchaseOrderBatchDetail, ByVal row As DataRow)
        With typBatch
            If clsCustomerOrderLine.HasValue(row, "ID") Then .ID = CLng(row("ID"))
            If clsCustomerOrderLine.HasValue(row, "PurchaseOrderID") Then .PurchaseOrderID = CLng(row("PurchaseOrderID"))
            If clsCustomerOrderLine.HasValue(row, "PurchaseOrderLineID") Then .PurchaseOrderLineID = CLng(row("PurchaseOrderLineID"))
            If clsCustomerOrderLine.HasValue(row, "QtyOrdered") Then .QtyOrdered = CDbl(row("QtyOrdered"))
            If clsCustomerOrderLine.HasValue(row, "SOHQtyOrdered") Then .SOHQtyOrdered = CDbl(row("SOHQtyOrdered"))
            If clsCustomerOrderLine.HasValue(row, "QtyReceived") Then .QtyReceived = CDbl(row("QtyReceived"))
            If clsCustomerOrderLine.HasValue(row, "SerialBatch") Then .SerialBatch = row("SerialBatch").ToString
            If clsCustomerOrderLine.HasValue(row, "UseByDate") Then .UseByDate = CDate(row("UseByDate"))
            If clsCustomerOrderLine.HasValue(row, "MfgDate") Then .MfgDate = CDate(row("MfgDate"))
            If clsCustomerOrderLine.HasValue(row, "GradeID") Then .GradeID = CLng(row("GradeID"))
            If clsCustomerOrderLine.HasValue(row, "BinLocationID") Then .BinLocationID = CLng(row("BinLocationID"))
            If clsCustomerOrderLine.HasValue(row, "QtyBackOrder") Then .QtyBackOrder = CDbl(row("QtyBackOrder"))
            If clsCustomerOrderLine.HasValue(row, "QtyConfirmed") Then .QtyConfirmed = CDbl(row("QtyConfirmed"))
            If clsCustomerOrderLine.HasValue(row, "SOHQtyConfirmed") Then .SOHQtyConfirmed = CDbl(row("SOHQtyConfirmed"))
            If clsCustomerOrderLine.HasValue(row, "Notes") Then .Notes = row("Notes").ToString
            If clsCustomerOrderLine.HasValue(row, "UnitCost") Then .UnitCost = CDbl(row("UnitCost"))
            If clsCustomerOrderLine.HasValue(row, "PDAQtyReceived") Then .PDAQtyReceived = CDbl(row("PDAQtyReceived"))
            If clsCustomerOrderLine.HasValue(row, "OrigQtyReceived") Then ._OrigQtyReceived = CDbl(row("OrigQtyReceived"))
            If clsCustomerOrderLine.HasValue(row, "COARequired") Then ._COARequired = CType(CInt(Val(row("COARequired").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "MandQARelease") Then ._MandQARelease = CType(CInt(Val(row("MandQARelease").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "SOHQtyReceived") Then .SOHQtyReceived = CDbl(row("SOHQtyReceived"))
            If clsCustomerOrderLine.HasValue(row, "GUID") Then .GUID = If(TypeOf row("GUID") Is Guid, DirectCast(row("GUID"), Guid), New Guid(row("GUID").ToString))
            If clsCustomerOrderLine.HasValue(row, "VersionNo") Then .VersionNo = CLng(row("VersionNo"))
        End With
    End Sub

    ''' <summary>
    ''' The columns the cls_PurchaseOrderBatchDetail is saved to, column by column: each stored member (not ID, not the
    ''' looked-up ones with a leading underscore) under its own name.
    ''' </summary>
    Private Shared Function Columns_PurchaseOrderBatchDetail(ByVal typBatch As cls_PurchaseOrderBatchDetail) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"PurchaseOrderID", typBatch.PurchaseOrderID},
            {"PurchaseOrderLineID", typBatch.PurchaseOrderLineID},
            {"QtyOrdered", typBatch.QtyOrdered},
            {"SOHQtyOrdered", typBatch.SOHQtyOrdered},
            {"QtyReceived", typBatch.QtyReceived},
            {"SerialBatch", typBatch.SerialBatch},
            {"UseByDate", typBatch.UseByDate},
            {"MfgDate", typBatch.MfgDate},
            {"GradeID", typBatch.GradeID},
            {"BinLocationID", typBatch.BinLocationID},
            {"QtyBackOrder", typBatch.QtyBackOrder},
            {"QtyConfirmed", typBatch.QtyConfirmed},
            {"SOHQtyConfirmed", typBatch.SOHQtyConfirmed},
            {"Notes", typBatch.Notes},
            {"UnitCost", typBatch.UnitCost},
            {"PDAQtyReceived", typBatch.PDAQtyReceived}}
    End Function

End Class
