Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The lines of a purchase order ([PurchaseOrderLine]): read with their product and unit details
''' for the order's PurchaseOrderLines and its printed documents, and saved with the order.
''' </summary>
Public Class clsPurchaseOrderLine

    ''' <summary>
    ''' The SELECT of the lines with product and unit columns, as a derived table named
    ''' PurchaseOrderLine, so sCondition (its own WHERE / ORDER BY) can name its columns.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = " SELECT * FROM ( SELECT [PurchaseOrderLine].* "
        sSQL &= ", [Product].[Code] AS [ProductCode], [Product].[LongDescription] AS [ProductDescription] "
        sSQL &= ", [Product].[TraceabilityID], [Product].[ProductGroupID], [Product].[NonInventoryItem] AS [NonInventory] "
        sSQL &= ", [Product].[COARequired], [Product].[MandQARelease] "
        sSQL &= ", [ProductUOM].[UOMID], [ProductUOM].[ConversionQty] AS [UOMConvQty], [P_UOM].[Code] AS [ProductUOMCode] "
        sSQL &= " FROM [PurchaseOrderLine] "
        sSQL &= " LEFT JOIN [Product] ON [Product].[ID] = [PurchaseOrderLine].[ProductID] "
        sSQL &= " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [PurchaseOrderLine].[ProductUOMID] "
        sSQL &= " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [ProductUOM].[UOMID] "
        sSQL &= " ) AS [PurchaseOrderLine] " & sCondition
        Return sSQL
    End Function

    ''' <summary>
    ''' The lines of the order in line order, for the grid or document sGridName names; a sundry
    ''' order's lines (bIsSundryOrder) need not name a product. Nothing when the query fails.
    ''' </summary>
    Public Shared Function GetPurchaseOrderLines(ByVal lPurchaseOrderID As Long, ByVal bIsSundryOrder As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal sGridName As String = "") As DataView
        Try
            Dim sCondition As String = " WHERE [PurchaseOrderID] = " & lPurchaseOrderID
            If Not bIsSundryOrder Then sCondition &= " AND [ProductID] > 0 "
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_PurchaseOrderLine(typConnection, sCondition & " ORDER BY [ID] "))
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) = TrueFalseErrorType._Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If
            Return New DataView(dtsLines.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The line of row iRow of the view (a blank line when there is none); looked-up columns fill
    ''' the members of the same name with a leading underscore.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderLine(ByVal dtvLines As DataView, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PurchaseOrderLine
        Dim typLine As New cls_PurchaseOrderLine
        Try
            If dtvLines IsNot Nothing AndAlso dtvLines.Count > iRow Then
                clsCustomerOrderLine.FillFromRow(typLine, dtvLines(iRow).Row)
                typLine._OrigQtyReceived = CDec(typLine.QtyReceived)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>The line with this ID (a blank line when there is none); bIncludeBatchDetails adds its batch lines.</summary>
    Public Shared Function GetPurchaseOrderLine(ByVal lPurchaseOrderLineID As Long, ByVal bIncludeBatchDetails As Boolean, ByVal typConnection As IConnectionVars) As cls_PurchaseOrderLine
        Dim typLine As New cls_PurchaseOrderLine
        Try
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_PurchaseOrderLine(typConnection, " WHERE [ID] = " & lPurchaseOrderLineID))
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) <> TrueFalseErrorType._False Then Return typLine
            typLine = Populate_PurchaseOrderLine(New DataView(dtsLines.Tables(0)), typConnection, 0)
            If bIncludeBatchDetails Then
                Dim dtvBatches As DataView = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typLine.PurchaseOrderID, typConnection)
                If dtvBatches IsNot Nothing Then
                    dtvBatches.RowFilter = "PurchaseOrderLineID = " & typLine.ID
                    For iBatch As Integer = 0 To dtvBatches.Count - 1
                        typLine.BatchDetailLines.Add(clsPurchaseOrderBatchDetail.Populate_PurchaseOrderBatchDetail(dtvBatches, typConnection, iBatch))
                    Next
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>
    ''' Replaces the order's PurchaseOrderLines with its stored lines, each with its batch lines
    ''' unless bLinesOnly. False when the lines could not be read.
    ''' </summary>
    Public Shared Function PopulatePurchaseOrderLines(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As IConnectionVars, Optional ByVal bLinesOnly As Boolean = False) As Boolean
        Try
            Dim dtvLines As DataView = GetPurchaseOrderLines(typPurchaseOrder.ID, True, typConnection)
            If dtvLines Is Nothing Then Return False
            Dim dtvBatches As DataView = Nothing
            If Not bLinesOnly Then dtvBatches = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typPurchaseOrder.ID, typConnection)
            typPurchaseOrder.PurchaseOrderLines = New List(Of cls_PurchaseOrderLine)
            For iRow As Integer = 0 To dtvLines.Count - 1
                Dim typLine As cls_PurchaseOrderLine = Populate_PurchaseOrderLine(dtvLines, typConnection, iRow)
                If dtvBatches IsNot Nothing Then
                    dtvBatches.RowFilter = "PurchaseOrderLineID = " & typLine.ID
                    For iBatch As Integer = 0 To dtvBatches.Count - 1
                        typLine.BatchDetailLines.Add(clsPurchaseOrderBatchDetail.Populate_PurchaseOrderBatchDetail(dtvBatches, typConnection, iBatch))
                    Next
                End If
                typPurchaseOrder.PurchaseOrderLines.Add(typLine)
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Saves the order's lines and their batch lines in the caller's open transaction: a line
    ''' marked _IsDeleted is deleted with its batch lines, a new one is inserted (taking its new
    ''' ID), the others are updated. False on the first failure.
    ''' </summary>
    Public Shared Function SavePurchaseOrderLines(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If typPurchaseOrder.PurchaseOrderLines Is Nothing Then Return True
            For Each typLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                If typLine._IsDeleted Then
                    If typLine.ID > 0 Then
                        If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM PurchaseOrderBatchDetail WHERE PurchaseOrderLineID = " & typLine.ID) Then Return False
                        If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM PurchaseOrderLine WHERE ID = " & typLine.ID) Then Return False
                    End If
                    Continue For
                End If
                Dim lID As Long = clsCustomerOrderLine.SaveMembers(typLine, "PurchaseOrderLine", typLine.ID, New Dictionary(Of String, Object) From {{"PurchaseOrderID", typPurchaseOrder.ID}}, typConnection)
                If lID < 0 Then Return False
                typLine.ID = lID
                If Not clsPurchaseOrderBatchDetail.SavePurchaseOrderBatchDetails(typLine, typConnection) Then Return False
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
