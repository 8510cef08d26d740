Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The stock of a product per warehouse, principal, bin, batch, grade, dates and stock notes
''' ([WMS_ProdWHBatchBin]): its stock on hand (SOHQty) and the part reserved for orders
''' (ReservedQty). Stock transactions move it (UpdateStockLevels), together with the batch level
''' (clsProductWarehouseBatch) and the product's warehouse level ([WMS_ProdWH]).
''' </summary>
Public Class clsProductWarehouseBatchBin

    Public Shared Function GetSQL_WMS_ProdWHBatchBin(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Return " SELECT [WMS_ProdWHBatchBin].* FROM [WMS_ProdWHBatchBin] " & sCondition
    End Function

    Public Shared Function Populate_WMS_ProdWHBatchBin(ByVal row As DataRow, ByVal typConnection As IConnectionVars) As cls_WMS_ProdWHBatchBin
        Dim typBatchBin As New cls_WMS_ProdWHBatchBin
        Try
            Fill_WMS_ProdWHBatchBin(typBatchBin, row)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBatchBin
    End Function

    ' The first row sCondition selects, or a blank one (ID 0).
    Private Shared Function GetFirst(ByVal sCondition As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As cls_WMS_ProdWHBatchBin
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_WMS_ProdWHBatchBin(typConnection, sCondition & " ORDER BY [ID] "), "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    Return Populate_WMS_ProdWHBatchBin(dtsDataset.Tables(0).Rows(0), typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_WMS_ProdWHBatchBin
    End Function

    ' The WHERE of the row holding one key; a date of year 1900 or before means none (NULL), as
    ' Date2SQL has it. Given htParameters, the key's values go into it as parameters; else they
    ' stand in the text.
    Private Shared Function GetSQL_KeyCondition(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lBinLocationID As Long,
                                                ByVal sSerialBatch As String, ByVal lGradeID As Long, ByVal dteUseByDate As Date, ByVal dteMfgDate As Date,
                                                ByVal lStockNotesID As Long, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As String
        If htParameters IsNot Nothing Then
            htParameters("@ProductID") = lProductID
            htParameters("@WarehouseID") = lWarehouseID
            htParameters("@BinLocationID") = lBinLocationID
            htParameters("@PrincipalID") = lPrincipalID
            htParameters("@Serial_Batch") = If(sSerialBatch, "")
            htParameters("@GradeID") = lGradeID
            htParameters("@UseByDate") = If(dteUseByDate.Year > 1900, CObj(dteUseByDate), DBNull.Value)
            htParameters("@MfgDate") = If(dteMfgDate.Year > 1900, CObj(dteMfgDate), DBNull.Value)
            htParameters("@StockNotesID") = lStockNotesID
            Dim sCondition As String = " WHERE [ProductID] = @ProductID AND [WarehouseID] = @WarehouseID AND [BinLocationID] = @BinLocationID"
            sCondition &= " AND [PrincipalID] = @PrincipalID AND [Serial_Batch] = @Serial_Batch AND [GradeID] = @GradeID"
            sCondition &= If(dteUseByDate.Year > 1900, " AND [UseByDate] = @UseByDate", " AND [UseByDate] IS NULL ")
            sCondition &= If(dteMfgDate.Year > 1900, " AND [MfgDate] = @MfgDate", " AND [MfgDate] IS NULL ")
            If lStockNotesID >= 0 Then sCondition &= " AND [StockNotesID] = @StockNotesID"
            Return sCondition
        End If
        Dim sSQL As String = " WHERE [ProductID] = " & lProductID & " AND [WarehouseID] = " & lWarehouseID & " AND [BinLocationID] = " & lBinLocationID
        sSQL &= " AND [PrincipalID] = " & lPrincipalID
        sSQL &= " AND [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(If(sSerialBatch, ""))
        sSQL &= " AND [GradeID] = " & lGradeID
        sSQL &= If(dteUseByDate.Year > 1900, " AND [UseByDate] = " & typConnection.dbcConnector.Date2SQL(dteUseByDate), " AND [UseByDate] IS NULL ")
        sSQL &= If(dteMfgDate.Year > 1900, " AND [MfgDate] = " & typConnection.dbcConnector.Date2SQL(dteMfgDate), " AND [MfgDate] IS NULL ")
        If lStockNotesID >= 0 Then sSQL &= " AND [StockNotesID] = " & lStockNotesID
        Return sSQL
    End Function

    ''' <summary>The row with this ID (blank when there is none).</summary>
    Public Shared Function GetWMS_ProdWHBatchBin(ByVal lProdWHBatchBinID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_ProdWHBatchBin
        Return GetFirst(" WHERE [ID] = @ID", typConnection, New Hashtable From {{"@ID", lProdWHBatchBinID}})
    End Function

    ''' <summary>The row a stock transaction moves (blank when there is none yet).</summary>
    Public Shared Function GetWMS_ProdWHBatchBin(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typConnection As IConnectionVars) As cls_WMS_ProdWHBatchBin
        Dim htParameters As New Hashtable
        With typTransaction
            Return GetFirst(GetSQL_KeyCondition(.PrincipalID, .ProductID, .WarehouseID, .BinLocationID, .Serial_Batch, .GradeID, .UseByDate, .MfgDate, .StockNotesID, typConnection, htParameters), typConnection, htParameters)
        End With
    End Function

    ''' <summary>
    ''' The first row of the product in the bin with this batch, grade and dates, whatever its
    ''' principal and stock notes (blank when there is none).
    ''' </summary>
    Public Shared Function GetProdWHBatchBin(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lBinLocationID As Long, ByVal lGradeID As Long, ByVal sSerialBatch As String,
                                             ByVal dteMfgDate As Date, ByVal dteUseByDate As Date, ByVal typConnection As IConnectionVars) As cls_WMS_ProdWHBatchBin
        Dim sCondition As String = " WHERE [ProductID] = @ProductID AND [WarehouseID] = @WarehouseID AND [BinLocationID] = @BinLocationID" &
                                   " AND [GradeID] = @GradeID AND [Serial_Batch] = @Serial_Batch"
        sCondition &= If(dteUseByDate.Year > 1900, " AND [UseByDate] = @UseByDate", " AND [UseByDate] IS NULL ")
        sCondition &= If(dteMfgDate.Year > 1900, " AND [MfgDate] = @MfgDate", " AND [MfgDate] IS NULL ")
        Return GetFirst(sCondition, typConnection, New Hashtable From {{"@ProductID", lProductID}, {"@WarehouseID", lWarehouseID}, {"@BinLocationID", lBinLocationID}, {"@GradeID", lGradeID}, {"@Serial_Batch", If(sSerialBatch, "")},
                                                                    {"@UseByDate", If(dteUseByDate.Year > 1900, CObj(dteUseByDate), DBNull.Value)}, {"@MfgDate", If(dteMfgDate.Year > 1900, CObj(dteMfgDate), DBNull.Value)}})
    End Function

    ''' <summary>The first row of the product in the bin (blank when there is none).</summary>
    Public Shared Function GetProdWHBatchBin(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lBinLocationID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_ProdWHBatchBin
        Return GetFirst(" WHERE [ProductID] = @ProductID AND [WarehouseID] = @WarehouseID AND [BinLocationID] = @BinLocationID", typConnection,
                        New Hashtable From {{"@ProductID", lProductID}, {"@WarehouseID", lWarehouseID}, {"@BinLocationID", lBinLocationID}})
    End Function

    ' Inserts an empty row (no stock) for the key of typBatchBin, in the caller's transaction if
    ' one is open; its new ID, or -1 on a failure.
    Private Shared Function InsertEmptyRow(ByVal typBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As IConnectionVars) As Long
        Dim htParameters As New Hashtable
        With typBatchBin
            htParameters("@PrincipalID") = .PrincipalID
            htParameters("@ProductID") = .ProductID
            htParameters("@WarehouseID") = .WarehouseID
            htParameters("@BinLocationID") = .BinLocationID
            htParameters("@GradeID") = .GradeID
            htParameters("@Serial_Batch") = If(.Serial_Batch, "")
            htParameters("@UseByDate") = If(.UseByDate.Year > 1900, CObj(.UseByDate), DBNull.Value)
            htParameters("@MfgDate") = If(.MfgDate.Year > 1900, CObj(.MfgDate), DBNull.Value)
            htParameters("@StockNotesID") = .StockNotesID
        End With
        Dim sSQL As String = " INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [GradeID], [Serial_Batch], [UseByDate], [MfgDate], " &
                             " [StockNotesID], [SOHQty], [ReservedQty], [Active], [InStockTake]) " &
                             " VALUES (@PrincipalID, @ProductID, @WarehouseID, @BinLocationID, @GradeID, @Serial_Batch, @UseByDate, @MfgDate, @StockNotesID, 0, 0, 1, 0) "
        Dim bOK As Boolean
        If typConnection.dbcConnector.IsInTransaction Then
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
        Else
            bOK = typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
        End If
        If Not bOK Then Return -1
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>
    ''' Adds an empty row for the product in the bin (no batch, grade 0, no dates) unless one is
    ''' there; the row's ID, or -1 on a failure.
    ''' </summary>
    Public Shared Function CreateDefaultEntry(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lBinLocationID As Long, ByVal lPrincipalID As Long, ByVal typConnection As IConnectionVars) As Long
        Try
            Dim typBatchBin As New cls_WMS_ProdWHBatchBin With {.ProductID = lProductID, .WarehouseID = lWarehouseID, .BinLocationID = lBinLocationID, .PrincipalID = lPrincipalID}
            Dim htParameters As New Hashtable
            Dim typExisting As cls_WMS_ProdWHBatchBin = GetFirst(GetSQL_KeyCondition(lPrincipalID, lProductID, lWarehouseID, lBinLocationID, "", 0, Date.MinValue, Date.MinValue, 0, typConnection, htParameters), typConnection, htParameters)
            If typExisting.ID > 0 Then Return typExisting.ID
            Return InsertEmptyRow(typBatchBin, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Adds an empty row for the key of typBatchBin when there is none: 0 when the row was there,
    ''' the new row's ID when it was added, -1 on a failure.
    ''' </summary>
    Public Shared Function CreateDefaultEntryIfMissing(ByVal typBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As IConnectionVars) As Long
        Try
            Dim htParameters As New Hashtable
            With typBatchBin
                If GetFirst(GetSQL_KeyCondition(.PrincipalID, .ProductID, .WarehouseID, .BinLocationID, .Serial_Batch, .GradeID, .UseByDate, .MfgDate, .StockNotesID, typConnection, htParameters), typConnection, htParameters).ID > 0 Then Return 0
            End With
            Return InsertEmptyRow(typBatchBin, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' The UPDATE that adds dReservedAmt to ReservedQty and dSOHAmt to SOHQty of the row with this
    ''' ID; "" when both are 0.
    ''' </summary>
    Public Shared Function GetSQL_IncreaseAmounts(ByVal dReservedAmt As Double, ByVal dSOHAmt As Double, ByVal lProdWHBatchBinID As Long, ByVal typConnection As IConnectionVars) As String
        Dim lstAmounts As New List(Of String)
        If dReservedAmt <> 0 Then lstAmounts.Add(" [ReservedQty] = [ReservedQty] + " & Str(dReservedAmt).Trim)
        If dSOHAmt <> 0 Then lstAmounts.Add(" [SOHQty] = [SOHQty] + " & Str(dSOHAmt).Trim)
        If lstAmounts.Count = 0 Then Return ""
        Return " UPDATE [WMS_ProdWHBatchBin] SET " & String.Join(", ", lstAmounts) & " WHERE [ID] = " & lProdWHBatchBinID & vbNewLine
    End Function

    ''' <summary>
    ''' The UPDATE that adds the transaction's quantity to the ReservedQty (bReserved) or the
    ''' SOHQty of the row holding its key, whatever its stock notes.
    ''' </summary>
    Public Shared Function GetSQL_IncreaseAmounts(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typConnection As IConnectionVars, ByVal bReserved As Boolean) As String
        With typTransaction
            Return " UPDATE [WMS_ProdWHBatchBin] SET " & If(bReserved, "[ReservedQty] = [ReservedQty] + ", "[SOHQty] = [SOHQty] + ") & Str(CDbl(.Qty)).Trim &
                   GetSQL_KeyCondition(.PrincipalID, .ProductID, .WarehouseID, .BinLocationID, .Serial_Batch, .GradeID, .UseByDate, .MfgDate, -1, typConnection).Replace(" AND [PrincipalID] = " & .PrincipalID, "") & vbNewLine
        End With
    End Function

    ''' <summary>
    ''' Applies stock transactions (signed quantities, already stored) to the stock levels, in the
    ''' caller's open transaction: each moves the SOHQty of its bin row (created when missing) and
    ''' stamps LastMovement (and LastReceiptDate for a receipt), the batch level
    ''' (clsProductWarehouseBatch) and the product's [WMS_ProdWH] row. Unless bAllowNegative, a bin
    ''' whose stock would fall below 0 fails the lot. A reversed pick's transactions carry the
    ''' reversal's sign already (bReversePick). Failures are logged, and from the server
    ''' (bFromServer) only logged, not shown. False on the first failure.
    ''' </summary>
    Public Shared Function UpdateStockLevels(ByVal lstTransactions As IEnumerable(Of cls_WMS_StockTransaction), ByVal typConnection As IConnectionVars,
                                             Optional ByVal bAllowNegative As Boolean = False, Optional ByVal bReversePick As Boolean = False,
                                             Optional ByVal bFromServer As Boolean = False) As Boolean
        Try
            If lstTransactions Is Nothing Then Return True
            For Each typTransaction As cls_WMS_StockTransaction In lstTransactions
                If typTransaction.Qty = 0 Then Continue For
                Dim typBatchBin As cls_WMS_ProdWHBatchBin = GetWMS_ProdWHBatchBin(typTransaction, typConnection)
                If typBatchBin.ID = 0 Then
                    With typTransaction
                        typBatchBin = New cls_WMS_ProdWHBatchBin With {.PrincipalID = typTransaction.PrincipalID, .ProductID = typTransaction.ProductID, .WarehouseID = typTransaction.WarehouseID,
                                                                       .BinLocationID = typTransaction.BinLocationID, .GradeID = typTransaction.GradeID, .Serial_Batch = typTransaction.Serial_Batch,
                                                                       .UseByDate = typTransaction.UseByDate, .MfgDate = typTransaction.MfgDate, .StockNotesID = typTransaction.StockNotesID}
                    End With
                    typBatchBin.ID = InsertEmptyRow(typBatchBin, typConnection)
                    If typBatchBin.ID <= 0 Then Return Failed("UpdateStockLevels: the stock row of product " & typTransaction.ProductID & " could not be created.", bFromServer, typConnection)
                End If
                If Not bAllowNegative AndAlso typTransaction.Qty < 0 AndAlso CDec(typBatchBin.SOHQty) + typTransaction.Qty < 0 Then
                    Return Failed("UpdateStockLevels: product " & typTransaction.ProductID & " in bin " & typTransaction.BinLocationID & " holds " & typBatchBin.SOHQty &
                                  ", less than the " & -typTransaction.Qty & " taken.", bFromServer, typConnection)
                End If

                Dim sSQL As String = " UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [SOHQty] + @Qty, [LastMovement] = GETDATE() "
                If typTransaction.Qty > 0 Then sSQL &= ", [LastReceiptDate] = GETDATE() "
                sSQL &= " WHERE [ID] = @ID"
                If Not typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {{"@Qty", typTransaction.Qty}, {"@ID", typBatchBin.ID}}) Then Return Failed("UpdateStockLevels: " & sSQL, bFromServer, typConnection)

                If Not clsProductWarehouseBatch.UpdateWMS_ProdWHBatch(typTransaction, typConnection) Then Return Failed("UpdateStockLevels: the batch level of product " & typTransaction.ProductID & " was not updated.", bFromServer, typConnection)

                sSQL = " UPDATE [WMS_ProdWH] SET [SOHQty] = [SOHQty] + @Qty" &
                       " WHERE [WarehouseID] = @WarehouseID AND [ProductID] = @ProductID AND [PrincipalID] = @PrincipalID"
                If Not typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {{"@Qty", typTransaction.Qty}, {"@WarehouseID", typTransaction.WarehouseID}, {"@ProductID", typTransaction.ProductID}, {"@PrincipalID", typTransaction.PrincipalID}}) Then Return Failed("UpdateStockLevels: " & sSQL, bFromServer, typConnection)
            Next
            Return True
        Catch ex As Exception
            If bFromServer Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, ex.ToString)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End If
        End Try
        Return False
    End Function

    ' Logs why a stock update failed (and shows it unless from the server); always False.
    Private Shared Function Failed(ByVal sReason As String, ByVal bFromServer As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Dim exError As Exception = If(typConnection.dbcConnector.GetErrorException, New Exception(sReason))
        If bFromServer Then
            typConnection.chlHandler.LogError("UpdateStockLevels", sReason & " " & exError.Message)
        Else
            typConnection.chlHandler.Err_Handler("UpdateStockLevels", exError, MsgBoxStyle.Critical)
        End If
        Return False
    End Function

    ' Sets a column of a new batch line when the table has it.
    Private Shared Sub SetColumn(ByVal rowBatch As DataRow, ByVal sColumn As String, ByVal objValue As Object)
        If rowBatch.Table.Columns.Contains(sColumn) Then rowBatch.Item(sColumn) = If(objValue, DBNull.Value)
    End Sub

    ' Adds a batch line for line iLine taking dSOHQty (stock units) from the stock row.
    Private Shared Sub AddBatchLine(ByVal dtsLines As DataSet, ByVal dtsBatchDetails As DataSet, ByVal iLine As Integer, ByVal sLineIDField As String, ByVal sQtyField As String,
                                    ByVal rowStock As DataRow, ByVal dSOHQty As Decimal, ByVal decConv As Decimal)
        Dim rowLine As DataRow = dtsLines.Tables(0).Rows(iLine)
        Dim rowBatch As DataRow = dtsBatchDetails.Tables(0).NewRow
        SetColumn(rowBatch, sLineIDField, rowLine.Item("ID"))
        For Each sOrderColumn As String In {"CustomerOrderID", "SalesOrderID"}
            If rowLine.Table.Columns.Contains(sOrderColumn) Then SetColumn(rowBatch, sOrderColumn, rowLine.Item(sOrderColumn))
        Next
        SetColumn(rowBatch, "ProductID", rowLine.Item("ProductID"))
        SetColumn(rowBatch, "ProductUOMID", If(rowLine.Table.Columns.Contains("ProductUOMID"), rowLine.Item("ProductUOMID"), Nothing))
        SetColumn(rowBatch, "ProdWHBatchBinID", rowStock.Item("ID"))
        SetColumn(rowBatch, "BinLocationID", rowStock.Item("BinLocationID"))
        SetColumn(rowBatch, "SerialBatch", rowStock.Item("Serial_Batch"))
        SetColumn(rowBatch, "GradeID", rowStock.Item("GradeID"))
        SetColumn(rowBatch, "UseByDate", rowStock.Item("UseByDate"))
        SetColumn(rowBatch, "MfgDate", rowStock.Item("MfgDate"))
        SetColumn(rowBatch, "StockNotesID", rowStock.Item("StockNotesID"))
        SetColumn(rowBatch, "SOHQtyShipped", dSOHQty)
        SetColumn(rowBatch, "SOHQtyOrdered", dSOHQty)
        SetColumn(rowBatch, sQtyField, dSOHQty / decConv)
        SetColumn(rowBatch, "QtyOrdered", dSOHQty / decConv)
        dtsBatchDetails.Tables(0).Rows.Add(rowBatch)
    End Sub

    ' The unit conversion of line iLine (stock units per line unit), 1 when unknown.
    Private Shared Function GetLineConversion(ByVal rowLine As DataRow) As Decimal
        If rowLine.Table.Columns.Contains("UOMConvQty") AndAlso Not IsDBNull(rowLine.Item("UOMConvQty")) AndAlso CDec(rowLine.Item("UOMConvQty")) > 0 Then Return CDec(rowLine.Item("UOMConvQty"))
        Return 1
    End Function

    ''' <summary>
    ''' Allocates decQty (in the line's unit) of line iLine of dtsLines to the principal's stock of
    ''' the product in the warehouse: first expiring, then oldest stock first (FEFO / FIFO), from rows
    ''' with free stock (SOHQty less ReservedQty, less what batch lines not yet saved already take),
    ''' in real bins, of grade lGradeID when one is given (any grade but 0 when bGradedStockOnly), not
    ''' past its use-by date on dteDate unless bIncludeExpired, and not in lstExcludeBinIDs. Each
    ''' allocation is added to dtsBatchDetails as a new batch line of the line (sLineIDField; its
    ''' quantity in sQtyField and SOHQtyShipped); the line's earlier batch lines with a stock row
    ''' count as allocated already. With bReserve the rows' ReservedQty is raised at once. Returns
    ''' what could not be allocated, in the line's unit (0 when all was).
    ''' </summary>
    Public Shared Function AutoPopulateBins(ByVal dtsLines As DataSet, ByVal dtsBatchDetails As DataSet, ByVal iLine As Integer, ByVal decQty As Decimal, ByVal lWarehouseID As Long,
                                            ByVal dteDate As Date, ByVal sLineIDField As String, ByVal sQtyField As String, ByVal lPrincipalID As Long, ByVal typConnection As IConnectionVars,
                                            Optional ByVal bIncludeExpired As Boolean = False, Optional ByVal bReserve As Boolean = False, Optional ByVal lGradeID As Long = 0,
                                            Optional ByVal bGradedStockOnly As Boolean = False, Optional ByVal lstExcludeBinIDs As List(Of Long) = Nothing) As Decimal
        Dim decRemainSOH As Decimal = 0
        Dim decConv As Decimal = 1
        Try
            Dim rowLine As DataRow = dtsLines.Tables(0).Rows(iLine)
            decConv = GetLineConversion(rowLine)
            decRemainSOH = decQty * decConv
            Dim lLineID As Long = CLng(rowLine.Item("ID"))
            Dim dicTaken As New Dictionary(Of Long, Decimal)
            For Each rowBatch As DataRow In dtsBatchDetails.Tables(0).Rows
                If rowBatch.RowState = DataRowState.Deleted OrElse IsDBNull(rowBatch.Item("ProdWHBatchBinID")) OrElse CLng(rowBatch.Item("ProdWHBatchBinID")) <= 0 Then Continue For
                Dim decBatchSOH As Decimal = CDec(Val(rowBatch.Item("SOHQtyShipped").ToString))
                If CLng(rowBatch.Item(sLineIDField)) = lLineID Then decRemainSOH -= decBatchSOH
                If rowBatch.RowState = DataRowState.Added Then
                    Dim lBinRowID As Long = CLng(rowBatch.Item("ProdWHBatchBinID"))
                    dicTaken(lBinRowID) = If(dicTaken.ContainsKey(lBinRowID), dicTaken(lBinRowID), 0) + decBatchSOH
                End If
            Next
            If decRemainSOH <= 0 Then Return 0

            Dim htParameters As New Hashtable From {{"@PrincipalID", lPrincipalID}, {"@ProductID", CLng(rowLine.Item("ProductID"))}, {"@WarehouseID", lWarehouseID}, {"@GradeID", lGradeID},
                                                    {"@Date", If(dteDate.Year > 1900, CObj(dteDate.Date), DBNull.Value)}}
            Dim sSQL As String = " SELECT *, [SOHQty] - [ReservedQty] AS [FreeQty] FROM [WMS_ProdWHBatchBin] " &
                                 " WHERE [PrincipalID] = @PrincipalID AND [ProductID] = @ProductID AND [WarehouseID] = @WarehouseID" &
                                 " AND [BinLocationID] > 0 AND [SOHQty] - [ReservedQty] > 0 "
            If lGradeID > 0 Then
                sSQL &= " AND [GradeID] = @GradeID"
            ElseIf bGradedStockOnly Then
                sSQL &= " AND [GradeID] > 0 "
            End If
            If Not bIncludeExpired Then sSQL &= " AND ([UseByDate] IS NULL OR [UseByDate] >= @Date) "
            If lstExcludeBinIDs IsNot Nothing AndAlso lstExcludeBinIDs.Count > 0 Then
                sSQL &= " AND [BinLocationID] NOT IN (" & String.Join(", ", lstExcludeBinIDs.Select(Function(lBinID, iIndex) "@ExcludeBinID" & iIndex)) & ") "
                For iIndex As Integer = 0 To lstExcludeBinIDs.Count - 1
                    htParameters.Add("@ExcludeBinID" & iIndex, lstExcludeBinIDs(iIndex))
                Next
            End If
            sSQL &= " ORDER BY CASE WHEN [UseByDate] IS NULL THEN 1 ELSE 0 END, [UseByDate], [MfgDate], [LastReceiptDate], [ID] "
            Dim dtsStock As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsStock)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return decRemainSOH / decConv
                Case TrueFalseErrorType.True
                    Return decRemainSOH / decConv
            End Select

            For Each rowStock As DataRow In dtsStock.Tables(0).Rows
                If decRemainSOH <= 0 Then Exit For
                Dim lBinRowID As Long = CLng(rowStock.Item("ID"))
                Dim decFree As Decimal = CDec(rowStock.Item("FreeQty")) - If(dicTaken.ContainsKey(lBinRowID), dicTaken(lBinRowID), 0)
                If decFree <= 0 Then Continue For
                Dim decTake As Decimal = Math.Min(decFree, decRemainSOH)
                AddBatchLine(dtsLines, dtsBatchDetails, iLine, sLineIDField, sQtyField, rowStock, decTake, decConv)
                If bReserve Then
                    Dim sReserve As String = " UPDATE [WMS_ProdWHBatchBin] SET [ReservedQty] = [ReservedQty] + @ReservedQty WHERE [ID] = @ID "
                    Dim htReserve As New Hashtable From {{"@ReservedQty", decTake}, {"@ID", lBinRowID}}
                    If Not If(typConnection.dbcConnector.IsInTransaction, typConnection.dbcConnector.ExecTransaction(sReserve, htReserve), typConnection.dbcConnector.ExecSQL(sReserve, htReserve)) Then Exit For
                End If
                decRemainSOH -= decTake
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Math.Max(decRemainSOH, 0) / decConv
    End Function

    ''' <summary>
    ''' Books decQty (in the line's unit) of line iLine that no stock covers to the warehouse's
    ''' short-stock location (bin -99, its stock row created when missing), as a batch line of the
    ''' line in dtsBatchDetails, so a pick slip can be printed without the stock.
    ''' </summary>
    Public Shared Sub PopulateShortStockBinLine(ByVal dtsLines As DataSet, ByVal dtsBatchDetails As DataSet, ByVal iLine As Integer, ByVal decQty As Decimal, ByVal lWarehouseID As Long,
                                                ByVal dteDate As Date, ByVal sLineIDField As String, ByVal sQtyField As String, ByVal lPrincipalID As Long, ByVal typConnection As IConnectionVars)
        Try
            If decQty <= 0 Then Exit Sub
            Dim rowLine As DataRow = dtsLines.Tables(0).Rows(iLine)
            Dim lShortRowID As Long = CreateDefaultEntry(CLng(rowLine.Item("ProductID")), lWarehouseID, -99, lPrincipalID, typConnection)
            If lShortRowID <= 0 Then Exit Sub
            Dim dtsStock As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_WMS_ProdWHBatchBin(typConnection, " WHERE [ID] = @ID"), "Table", New Hashtable From {{"@ID", lShortRowID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsStock) <> TrueFalseErrorType.False Then Exit Sub
            Dim decConv As Decimal = GetLineConversion(rowLine)
            AddBatchLine(dtsLines, dtsBatchDetails, iLine, sLineIDField, sQtyField, dtsStock.Tables(0).Rows(0), decQty * decConv, decConv)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the cls_WMS_ProdWHBatchBin from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_WMS_ProdWHBatchBin(ByVal typBatchBin As cls_WMS_ProdWHBatchBin, ByVal row As DataRow)
        With typBatchBin
            If clsCustomerOrderLine.HasValue(row, "ID") Then .ID = CLng(row("ID"))
            If clsCustomerOrderLine.HasValue(row, "PrincipalID") Then .PrincipalID = CLng(row("PrincipalID"))
            If clsCustomerOrderLine.HasValue(row, "ProductID") Then .ProductID = CLng(row("ProductID"))
            If clsCustomerOrderLine.HasValue(row, "WarehouseID") Then .WarehouseID = CLng(row("WarehouseID"))
            If clsCustomerOrderLine.HasValue(row, "BinLocationID") Then .BinLocationID = CLng(row("BinLocationID"))
            If clsCustomerOrderLine.HasValue(row, "GradeID") Then .GradeID = CLng(row("GradeID"))
            If clsCustomerOrderLine.HasValue(row, "Serial_Batch") Then .Serial_Batch = row("Serial_Batch").ToString
            If clsCustomerOrderLine.HasValue(row, "SOHQty") Then .SOHQty = CDbl(row("SOHQty"))
            If clsCustomerOrderLine.HasValue(row, "ReservedQty") Then .ReservedQty = CDbl(row("ReservedQty"))
            If clsCustomerOrderLine.HasValue(row, "LastMovement") Then .LastMovement = CDate(row("LastMovement"))
            If clsCustomerOrderLine.HasValue(row, "LastStocktake") Then .LastStocktake = CDate(row("LastStocktake"))
            If clsCustomerOrderLine.HasValue(row, "UseByDate") Then .UseByDate = CDate(row("UseByDate"))
            If clsCustomerOrderLine.HasValue(row, "MfgDate") Then .MfgDate = CDate(row("MfgDate"))
            If clsCustomerOrderLine.HasValue(row, "Active") Then .Active = CInt(row("Active"))
            If clsCustomerOrderLine.HasValue(row, "InStockTake") Then .InStockTake = CType(CInt(Val(row("InStockTake").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "LastReceiptDate") Then .LastReceiptDate = CDate(row("LastReceiptDate"))
            If clsCustomerOrderLine.HasValue(row, "StockNotesID") Then .StockNotesID = CLng(row("StockNotesID"))
            If clsCustomerOrderLine.HasValue(row, "PackageID") Then ._PackageID = CLng(row("PackageID"))
            If clsCustomerOrderLine.HasValue(row, "OrderUOMID") Then ._OrderUOMID = CLng(row("OrderUOMID"))
            If clsCustomerOrderLine.HasValue(row, "OrderUOMQuantity") Then ._OrderUOMQuantity = CDec(row("OrderUOMQuantity"))
            If clsCustomerOrderLine.HasValue(row, "StockNotesText") Then ._StockNotesText = row("StockNotesText").ToString
        End With
    End Sub

End Class
