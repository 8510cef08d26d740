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
            Return typConnection.dbcConnector.GetDataSet(GetSQL_CustomerOrderLine(typConnection, " WHERE [CustomerOrderID] = " & typCustomerOrder.ID & " ORDER BY [ID] ", bIncludeProductImage))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ' Copies each column of the row into the same-named property or field of objTarget (a
    ' leading underscore on the member also matches, for looked-up values such as _ProductCode);
    ' NULLs and columns with no member are skipped.
    Friend Shared Sub FillFromRow(ByVal objTarget As Object, ByVal row As DataRow)
        Dim typType As Type = objTarget.GetType
        For Each dc As DataColumn In row.Table.Columns
            If IsDBNull(row(dc)) Then Continue For
            For Each sName As String In {dc.ColumnName, "_" & dc.ColumnName}
                Dim prp As PropertyInfo = typType.GetProperty(sName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                Dim fld As FieldInfo = typType.GetField(sName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                Dim typTarget As Type = If(prp IsNot Nothing AndAlso prp.CanWrite, prp.PropertyType, If(fld IsNot Nothing, fld.FieldType, Nothing))
                If typTarget Is Nothing OrElse (typTarget IsNot GetType(String) AndAlso Not typTarget.IsValueType) Then Continue For
                Dim objValue As Object
                If typTarget.IsEnum Then
                    objValue = [Enum].ToObject(typTarget, CLng(Val(row(dc).ToString)))
                Else
                    objValue = Convert.ChangeType(row(dc), typTarget)
                End If
                If prp IsNot Nothing AndAlso prp.CanWrite Then prp.SetValue(objTarget, objValue) Else fld.SetValue(objTarget, objValue)
                Exit For
            Next
        Next
    End Sub

    ''' <summary>
    ''' The line of row iRow of the first table; a blank line when there is no such row.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderLine(ByVal dtsLines As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_CustomerOrderLine
        Dim typLine As New cls_CustomerOrderLine
        Try
            If dtsLines Is Nothing OrElse dtsLines.Tables.Count = 0 OrElse dtsLines.Tables(0).Rows.Count <= iRow Then Return typLine
            FillFromRow(typLine, dtsLines.Tables(0).Rows(iRow))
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
    ''' Writes objSource's stored members (readable and writable, of a value type or String, not
    ''' ID and not named with a leading underscore) as the same-named columns of sTable, as
    ''' parameters, the entries of dicFixed taking their columns' values: an INSERT when lID is 0,
    ''' else the UPDATE of row lID. In the open transaction when bWithinTxn. The row's ID (the new
    ''' one for an insert), or -1 on a failure.
    ''' </summary>
    Friend Shared Function SaveMembers(ByVal objSource As Object, ByVal sTable As String, ByVal lID As Long, ByVal dicFixed As Dictionary(Of String, Object),
                                       ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = True) As Long
        Dim htParameters As New Hashtable
        Dim lstColumns As New List(Of String)
        For Each prp As PropertyInfo In objSource.GetType.GetProperties()
            If prp.Name = "ID" OrElse prp.Name.StartsWith("_") OrElse Not prp.CanRead OrElse Not prp.CanWrite OrElse prp.GetIndexParameters.Length > 0 Then Continue For
            If prp.PropertyType IsNot GetType(String) AndAlso Not prp.PropertyType.IsValueType Then Continue For
            Dim objValue As Object = prp.GetValue(objSource)
            If prp.PropertyType.IsEnum Then objValue = CInt(objValue)
            If TypeOf objValue Is Date AndAlso CDate(objValue) = Date.MinValue Then objValue = DBNull.Value
            htParameters("@" & prp.Name) = If(objValue, "")
            lstColumns.Add(prp.Name)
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
                Dim lID As Long = SaveMembers(typLine, "CustomerOrderLine", typLine.ID, New Dictionary(Of String, Object) From {{"CustomerOrderID", typCustomerOrder.ID}}, typConnection)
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
    ''' shipped stock taken out (STOCKDESPATCH) of where it stands: the order's dispatch bin once it
    ''' was picked there, else the batch line's own bin. With bMovingStock (an order already
    ''' despatched) the stock is only moved, so the transactions are STOCKMOVEMENT.
    ''' </summary>
    Public Shared Function PopulateStockTransactions(ByVal typCustomerOrder As cls_CustomerOrder, ByVal bMovingStock As Boolean, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_StockTransaction)
        Dim lstTransactions As New List(Of cls_WMS_StockTransaction)
        Try
            Dim bFromDispatchBin As Boolean = (typCustomerOrder.WasPicked = YesNoType.Yes AndAlso typCustomerOrder.DispatchBinID > 0)
            For Each typLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                If typLine.BatchDetailLines Is Nothing Then Continue For
                For Each typBatch As cls_CustomerOrderBatchDetail In typLine.BatchDetailLines
                    If typBatch.SOHQtyShipped = 0 OrElse typBatch.ProdWHBatchBinID <= 0 Then Continue For
                    Dim typBatchBin As cls_WMS_ProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(typBatch.ProdWHBatchBinID, typConnection)
                    If typBatchBin Is Nothing OrElse typBatchBin.ID = 0 Then Continue For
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
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstTransactions
    End Function

End Class
