' Loads, saves and builds SQL for manufacturing pick job lines, and keeps warehouse commitment
' figures in step with them. SavePickJobLines is the write path. It rolls back the job's existing
' reservations and lines, reinserts every line with its batch-bin lines, then either updates
' reservations or, on despatch, reduces the MFG committed quantity. PopulatePickJobLines and
' GetMFG_PickJobLines read lines back through the same SELECT from GetSQL_MFG_PickJobLine: the
' first fills objects, and the second returns a DataSet whose stock figures are recomputed per
' unit of measure. PopulateStockTransactions turns batch-bin lines into paired stock movements
' into a WIP bin, and every method catches exceptions and passes them to the connection's error
' handler.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Pickers
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary

Imports ClientSpecificInterface

''' <summary>
''' Holds only shared functions, so all state arrives through the pick job objects and the
''' IConnectionVars passed to each call.
''' </summary>
Public Class clsPickJobLine

    ''' <summary>
    ''' Builds one line object from row lRow of the first table of a dataset shaped like
    ''' GetSQL_MFG_PickJobLine's SELECT. If the dataset is empty, or an exception is raised, the
    ''' returned object is blank or only partly filled rather than Nothing.
    ''' </summary>
    Public Shared Function Populate_MFG_PickJobLine(dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_MFG_PickJobLine
        Dim typMFG_PickJobLine As New cls_MFG_PickJobLine
        Try
            ' Only the False result, meaning the dataset is not empty, reads the row. An Error
            ' result is reported, and True falls through, leaving the new object untouched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typMFG_PickJobLine.ID = .Item("ID")
                        typMFG_PickJobLine.PickJobID = .Item("PickJobID")
                        ' ToString turns a DBNull line number into an empty string instead of
                        ' failing the assignment.
                        typMFG_PickJobLine.LineNumber = .Item("LineNumber").ToString()
                        typMFG_PickJobLine.ProductID = .Item("ProductID")
                        typMFG_PickJobLine.ProductUOMID = .Item("ProductUOMID")
                        typMFG_PickJobLine.Quantity = .Item("Quantity")
                        typMFG_PickJobLine.SOHQuantity = .Item("SOHQuantity")
                        ' The underscore fields come from joined columns that may be null on a
                        ' LEFT JOIN, so they go through ToString and then Val or GetValue. A null
                        ' becomes 0 or an empty string rather than an exception.
                        typMFG_PickJobLine._UOMConvQty = gcmlFunction.GetValue(.Item("UOMConvQty").ToString(), 6)
                        typMFG_PickJobLine._ProductCode = .Item("ProductCode").ToString()
                        typMFG_PickJobLine._ProductDesc = .Item("ProductDesc").ToString()
                        typMFG_PickJobLine._ProductNonInv = Val(.Item("ProductNonInv").ToString())
                        ' BinLocationID here is the warehouse stock row's bin from the WMS_ProdWH
                        ' join, not a column of the line table.
                        typMFG_PickJobLine._BinLocationID = Val(.Item("BinLocationID").ToString())
                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_PickJobLine
    End Function

    ''' <summary>
    ''' Rewrites every line of a job. Lines are not updated in place: the old rows and reservations
    ''' are removed and each line is inserted again, so each line receives a new ID. Returns False
    ''' at the first failing step, and this method does not undo steps that already ran.
    ''' </summary>
    Public Shared Function SavePickJobLines(ByVal typPickJob As cls_MFG_PickJob, ByVal typConnection As IConnectionVars, Optional ByVal bDespatch As Boolean = False) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bResult As Boolean

            ' This must run before the inserts. The rollback SQL deletes every MFG_PickJobLine row
            ' for the job, so running it afterwards would remove the lines just written.
            sSQL = GetSQL_RollbackCommitments(typPickJob.ID, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = False Then
                Return False
            End If

            For i As Integer = 0 To typPickJob.PickJobLines.Count - 1

                With typPickJob.PickJobLines(i)

                    .PickJobID = typPickJob.ID
                    ' Converts the line quantity into stock-on-hand units from its product UOM,
                    ' and the INSERT below stores this converted value in SOHQuantity.
                    .SOHQuantity = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, .Quantity, typConnection)

                    sSQL = GetSQL_Insert_MFG_PickJobLine(typPickJob.PickJobLines(i), typConnection)

                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If bResult = False Then
                        Return False
                    End If

                    ' Identity is read straight after this line's INSERT so it picks up that row's
                    ' key. The batch-bin lines below need this ID as their PickJobLineID, so the
                    ' order cannot change.
                    .ID = typConnection.dbcConnector.Identity

                    For j As Integer = 0 To .BatchBinLines.Count - 1
                        Dim decQty As Decimal = .BatchBinLines(j).Quantity
                        ' Each batch-bin quantity is converted with the parent line's
                        ' ProductUOMID, so batch-bin quantities are taken to be in the same unit
                        ' as the line.
                        decQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, decQty, typConnection)
                        .BatchBinLines(j).SOHQuantity = decQty

                        .BatchBinLines(j).PickJobLineID = .ID
                        .BatchBinLines(j).PickJobID = .PickJobID
                    Next

                    ' Batch-bin lines are saved per line, after the keys above are stamped on
                    ' them. An empty BatchBinLines list still calls SavePickJobBatchBins with that
                    ' empty list.
                    bResult = clsPickJobBatchBin.SavePickJobBatchBins(.BatchBinLines, typConnection)
                    If Not bResult Then
                        Return False
                    End If

                End With
            Next

            ' The despatch flag picks the last step. A normal save recreates reservations from the
            ' lines, while despatch instead subtracts the picked quantities from MFGCommittedQty.
            If Not bDespatch Then
                bResult = UpdateReservations(typPickJob.PickJobLines, typConnection)
            Else
                bResult = ReduceCommittments(typPickJob, typConnection)
            End If

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds an INSERT for one line that sets every column except ID. PickJobID, ProductID and
    ''' ProductUOMID are written as bare numbers, and LineNumber is passed through Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_PickJobLine(ByVal typMFG_PickJobLine As cls_MFG_PickJobLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_PickJobLine
                sSQL = " INSERT INTO [MFG_PickJobLine] "
                sSQL += " ( "
                sSQL += "  [LineNumber] "
                sSQL += ", [PickJobID] "
                sSQL += ", [ProductID] "
                sSQL += ", [ProductUOMID] "
                sSQL += ", [Quantity] "
                sSQL += ", [SOHQuantity] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL += ", " & .PickJobID
                sSQL += ", " & .ProductID
                sSQL += ", " & .ProductUOMID
                ' Invariant culture keeps the decimal point a dot whatever the machine's locale.
                ' For example, 2.5 stays "2.5" instead of becoming "2,5", which would split into
                ' two SQL values.
                sSQL += ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .SOHQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' Log the Error
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            ' Display the Error
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites all stored columns of the row matching .ID. On an exception
    ''' it returns a LogCriticalError call instead, so a caller that executes the result runs that
    ''' call rather than the update.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_PickJobLine(ByVal typMFG_PickJobLine As cls_MFG_PickJobLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_PickJobLine
                sSQL = " UPDATE [MFG_PickJobLine] "
                sSQL += " SET "
                sSQL += "  [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL += ", [PickJobID] = " & .PickJobID
                sSQL += ", [ProductID] = " & .ProductID
                sSQL += ", [ProductUOMID] = " & .ProductUOMID
                sSQL += ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [SOHQuantity] = " & .SOHQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' Log the Error
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            ' Display the Error
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the single row whose ID matches the line. On an exception the returned
    ''' text is the LogCriticalError call instead.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_PickJobLine(ByVal typMFG_PickJobLine As cls_MFG_PickJobLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [MFG_PickJobLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typMFG_PickJobLine.ID
        Catch ex As Exception
            ' Log the Error
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            ' Display the Error
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the line SELECT shared by both loaders. sCondition is appended verbatim after the
    ''' last join, so it must carry its own WHERE or ORDER BY keywords.
    ''' </summary>
    Public Shared Function GetSQL_MFG_PickJobLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [MFG_PickJobLine].[ID] "
            sSQL += ", [MFG_PickJobLine].[PickJobID] "
            sSQL += ", [MFG_PickJobLine].[LineNumber] "
            sSQL += ", [MFG_PickJobLine].[ProductID] "
            sSQL += ", [MFG_PickJobLine].[ProductUOMID] "
            sSQL += ", [MFG_PickJobLine].[Quantity] "
            sSQL += ", [MFG_PickJobLine].[SOHQuantity] "
            ' GetSQL_MLField supplies the product and UOM code and description columns under the
            ' aliases given. These rely on the Product_ML and P_UOM_ML joins further down, which
            ' are limited to the current language.
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_UOM", "P_UOM_ML", "ProductUOMCode")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_UOM", "P_UOM_ML", "ProductUOMDesc")
            sSQL += ", [ProductUOM].[ConversionQty] AS UOMConvQty "
            sSQL += ", [Product].[TraceabilityID] "
            sSQL += ", [Product].[NonInventoryItem] AS ProductNonInv "
            ' A second copy of SOHQuantity under another name, so later edits to SOHQuantity in
            ' the returned table leave this column as loaded.
            sSQL += ", [MFG_PickJobLine].[SOHQuantity] AS [OrigSOHQuantity] "
            ' AvailQty here is stock on hand minus both committed figures and the stocktake
            ' quantity. GetMFG_PickJobLines later overwrites it with its own formula.
            sSQL += ", [WMS_ProdWH].[SOHQty] - [WMS_ProdWH].[CommittedQty] - [WMS_ProdWH].[MFGCommittedQty] - [WMS_ProdWH].[StocktakeQty] AS AvailQty"
            sSQL += ", [WMS_ProdWH].[SOHQty] AS StockSOHQty "
            sSQL += ", [WMS_ProdWH].[OnOrderQty] + [WMS_ProdWH].[MFGOnOrderQty] AS StockOnOrderQty "
            sSQL += ", [WMS_ProdWH].[CommittedQty] + [WMS_ProdWH].[MFGCommittedQty] AS StockCommittedQty "
            sSQL += ", [WMS_ProdWH].[StocktakeQty] "
            sSQL += ", [WMS_ProdWH].[BinLocationID] "
            ' These two fixed-type zero columns put ProdWHBatchBinID and VariationNotApplied into
            ' the result table; the query never reads them from a table.
            sSQL += ", CAST(0 AS BigInt) AS ProdWHBatchBinID "
            sSQL += ", CAST(0 AS Int) AS VariationNotApplied "
            sSQL += " FROM [MFG_PickJobLine] "
            sSQL += " LEFT JOIN [MFG_PickJob] ON MFG_PickJob.[ID] = MFG_PickJobLine.PickJobID "
            ' The stock row is matched on the job's warehouse, the line's product and principal
            ' -1. Being a LEFT JOIN, a line with no such row still appears, but with null stock
            ' columns.
            sSQL += " LEFT JOIN [WMS_ProdWH] ON (WMS_ProdWH.WarehouseID = MFG_PickJob.WarehouseID "
            sSQL += " AND WMS_ProdWH.ProductID = MFG_PickJobLine.ProductID AND WMS_ProdWH.PrincipalID = "
            sSQL &= -1 & ")"
            sSQL += " LEFT JOIN [Product] ON [Product].[ID] = [MFG_PickJobLine].[ProductID] "
            sSQL += " LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] "
            sSQL += " AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL += " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [MFG_PickJobLine].[ProductUOMID]"
            sSQL += " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [ProductUOM].[UOMID] "
            sSQL += " LEFT JOIN [Param_ML] AS [P_UOM_ML] ON ([P_UOM_ML].[ParamID] = [P_UOM].[ID]"
            sSQL += " AND [P_UOM_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL += sCondition
        Catch ex As Exception
            ' Log the Error
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            ' Display the Error
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns a batch of SQL rather than running it. The batch first holds the batch-bin
    ''' reservation rollback for the job, then, unless bDoNotDelete is True, a DELETE of all the
    ''' job's lines.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCommitments(ByVal lPickJobID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bDoNotDelete As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            ' Statements are joined with CrLf so the caller can run the whole batch in one
            ' ExecTransaction call.
            sSQL &= clsPickJobBatchBin.GetSQL_RollbackReservations(lPickJobID, bDoNotDelete, typConnection) & vbCrLf
            If Not bDoNotDelete Then
                'Delete any Pick Job Lines
                sSQL &= " DELETE FROM [MFG_PickJobLine] WHERE [PickJobID] = " & lPickJobID & vbCrLf & vbCrLf
            End If

        Catch ex As Exception
            ' Log the Error
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            ' Display the Error
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Gathers the per-line reservation SQL from clsPickJobBatchBin and runs it as one batch.
    ''' </summary>
    Public Shared Function UpdateReservations(lstPickJobLines As List(Of cls_MFG_PickJobLine), ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            For i As Integer = 0 To lstPickJobLines.Count - 1
                sSQL &= clsPickJobBatchBin.GetSQL_UpdateReservations(lstPickJobLines(i), typConnection) & vbCrLf
            Next

            Dim bSuccess As Boolean

            ' With an empty list the string stays empty and no call is made, so True is returned.
            ' Any line adds at least a CrLf, so a non-empty list always runs the batch.
            If sSQL.Length > 0 Then
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bSuccess = True
            End If

            Return bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' On despatch, lowers MFGCommittedQty in the job's warehouse for each line's product, running
    ''' one UPDATE per line. _dtvOutstanding is left filtered on the last line's product when this
    ''' returns.
    ''' </summary>
    Public Shared Function ReduceCommittments(typPickJob As cls_MFG_PickJob, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim sSQL As String = ""
            Dim decQty As Decimal

            For i As Integer = 0 To typPickJob.PickJobLines.Count - 1
                With typPickJob.PickJobLines(i)
                    typPickJob._dtvOutstanding.RowFilter = "ProductID = " & typPickJob.PickJobLines(i).ProductID
                    ' The reduction is capped by the first outstanding row for the product. For
                    ' example, a line Quantity of 10 against an outstanding Quantity of 6
                    ' subtracts 6. Otherwise the line's SOHQuantity is used.
                    If typPickJob._dtvOutstanding.Count > 0 AndAlso .Quantity > typPickJob._dtvOutstanding(0)("Quantity") Then
                        decQty = typPickJob._dtvOutstanding(0)("Quantity")
                    Else
                        ' A product missing from the outstanding view is only warned about and
                        ' logged. Its SOHQuantity is still subtracted.
                        If typPickJob._dtvOutstanding.Count = 0 Then
                            Dim sMessage As String = "An item in this Job does not seem to currently be in the underlying Bill of Material, ID: " & typPickJob.PickJobLines(i).ProductID.ToString
                            typConnection.chlHandler.Msg_Handler(sMessage, MsgBoxStyle.Exclamation, 0)
                            typConnection.chlHandler.LogError("clsPickJobLine.ReduceCommittments", sMessage)
                        End If
                        decQty = .SOHQuantity
                    End If
                    sSQL = "UPDATE WMS_ProdWH SET MFGCommittedQty = MFGCommittedQty - " & decQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL &= " FROM WMS_ProdWH "
                    sSQL &= " WHERE WarehouseID = " & typPickJob.WarehouseID
                    sSQL &= " AND ProductID = " & .ProductID
                    sSQL &= " AND PrincipalID = " & -1

                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If bResult = False Then
                        Return False
                    End If
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        ' With no lines, bResult stays False and the job reports failure. After an exception,
        ' False is returned.
        Return bResult
    End Function

    ''' <summary>
    ''' Loads a job's lines into a DataSet for display or editing. For each product, it rewrites the
    ''' stock columns as that product's warehouse figures, less the quantities in dtvCommittments,
    ''' expressed in each line's unit of measure. Returns Nothing if an exception is raised.
    ''' </summary>
    Public Shared Function GetMFG_PickJobLines(ByVal lPickJobID As Long, dtvCommittments As DataView, ByVal typConnection As IConnectionVars) As DataSet
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            sSQL = GetSQL_MFG_PickJobLine(typConnection, "WHERE MFG_PickJobLine.PickJobID = " & lPickJobID & "ORDER BY MFG_PickJobLine.ID")
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    gcmlFunction.SetDefault(dtsDataset, "")
                    gcmlFunction.MakeDefault(dtsDataset, "")
                    ' Both views sit on the same table, so values written through dtvUOM change
                    ' the rows that dtvRepeater walks.
                    Dim dtvRepeater As New DataView(dtsDataset.Tables(0))
                    dtvRepeater.Sort = "ProductID"
                    Dim dtvUOM As New DataView(dtsDataset.Tables(0))
                    dtvUOM.Sort = "ProductUOMID"
                    Dim lProductID As Long
                    Dim decAvailQty, decStockCommittedQty, decStockSOHQty, decStockOnOrderQty, decStocktakeQty As Decimal
                    Dim lProductUOMID As Long
                    Dim decUOMConvQty, decAvailQtyPUOM, decStockCommittedQtyPUOM, decStockSOHQtyPUOM, decStockOnOrderQtyPUOM, decStocktakeQtyPUOM As Decimal

                    For i As Integer = 0 To dtvRepeater.Count - 1
                        ' Sorting by ProductID lets this test catch the first row of each product.
                        ' The stock figures are read from that row before the dtvUOM loop
                        ' overwrites them with per-UOM values, and the later rows of the same
                        ' product are skipped.
                        If dtvRepeater(i)("ProductID") <> lProductID Then
                            lProductID = dtvRepeater(i)("ProductID")
                            decAvailQty = dtvRepeater(i)("AvailQty")
                            decStockCommittedQty = dtvRepeater(i)("StockCommittedQty")
                            decStockSOHQty = dtvRepeater(i)("StockSOHQty")
                            decStockOnOrderQty = dtvRepeater(i)("StockOnOrderQty")
                            decStocktakeQty = dtvRepeater(i)("StocktakeQty")

                            dtvUOM.RowFilter = "ProductID = " & lProductID

                            If Not dtvCommittments Is Nothing Then
                                dtvCommittments.RowFilter = "ProductID = " & lProductID

                                For j As Integer = 0 To dtvCommittments.Count - 1
                                    ' Subtracts the SOHQuantity of each committment row for this
                                    ' product, so quantities already committed to this job are not
                                    ' counted against it.
                                    decStockCommittedQty -= dtvCommittments(j)("SOHQuantity")
                                Next
                            End If

                            ' AvailQty is recomputed as SOH minus adjusted committed only, so the
                            ' stocktake term in the SQL figure is dropped. For example, SOH 100,
                            ' committed 40 and committments of 10 give committed 30 and available
                            ' 70.
                            decAvailQty = decStockSOHQty - decStockCommittedQty
                            lProductUOMID = 0

                            For j As Integer = 0 To dtvUOM.Count - 1
                                ' Rows are sorted by ProductUOMID, so the division runs once per
                                ' distinct UOM and the results are reused for later rows with the
                                ' same UOM. For example, with a conversion of 12, available 70
                                ' becomes 70/12, about 5.83.
                                If dtvUOM(j)("ProductUOMID") <> lProductUOMID Then
                                    lProductUOMID = dtvUOM(j)("ProductUOMID")
                                    decUOMConvQty = dtvUOM(j)("UOMConvQty")

                                    ' When ConversionQty is zero the division is skipped, and the
                                    ' row's per-UOM figures are set to zero.
                                    If decUOMConvQty <> 0 Then
                                        decAvailQtyPUOM = decAvailQty / decUOMConvQty
                                        decStockCommittedQtyPUOM = decStockCommittedQty / decUOMConvQty
                                        decStockSOHQtyPUOM = decStockSOHQty / decUOMConvQty
                                        decStockOnOrderQtyPUOM = decStockOnOrderQty / decUOMConvQty
                                        decStocktakeQtyPUOM = decStocktakeQty / decUOMConvQty
                                    Else
                                        decAvailQtyPUOM = 0
                                        decStockCommittedQtyPUOM = 0
                                        decStockSOHQtyPUOM = 0
                                        decStockOnOrderQtyPUOM = 0
                                        decStocktakeQtyPUOM = 0
                                    End If
                                End If
                                dtvUOM(j)("AvailQty") = decAvailQtyPUOM
                                dtvUOM(j)("StockCommittedQty") = decStockCommittedQtyPUOM
                                dtvUOM(j)("StockSOHQty") = decStockSOHQtyPUOM
                                dtvUOM(j)("StockOnOrderQty") = decStockOnOrderQtyPUOM
                                dtvUOM(j)("StocktakeQty") = decStocktakeQtyPUOM
                            Next
                        End If
                    Next
                    ' Accepting changes leaves the rows with no pending changes from these
                    ' computed values.
                    dtsDataset.AcceptChanges()
            End Select
            ' After this, new rows added to the table get generated IDs that start from the
            ' current tick count rather than from the loaded IDs.
            dtsDataset.Tables(0).Columns("ID").DefaultValue = Nothing
            dtsDataset.Tables(0).Columns("ID").AutoIncrement = True
            dtsDataset.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks

            Return dtsDataset
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills the job's PickJobLines list from the database and attaches each line's batch-bin
    ''' lines. Lines are appended to whatever the list already holds, and True is returned unless an
    ''' exception is raised.
    ''' </summary>
    Public Shared Function PopulatePickJobLines(typMfgPickJob As cls_MFG_PickJob, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim i As Integer

            sSQL = GetSQL_MFG_PickJobLine(typConnection, "WHERE MFG_PickJobLine.PickJobID = " & typMfgPickJob.ID & "ORDER BY MFG_PickJobLine.ID")
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' All batch-bin rows for the job are fetched in one call and then filtered per
                    ' line by PickJobLineID, rather than queried once per line.
                    Dim mfgBatchBinLines As DataSet = clsPickJobBatchBin.GetMFG_PickJobBatchBin(typMfgPickJob.ID, typMfgPickJob.StatusID, typConnection)
                    Dim dtvBatchBinLines As New DataView(mfgBatchBinLines.Tables(0))
                    For i = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' Populate_MFG_PickJobLine reads row i of the same dataset, and the ORDER
                        ' BY on ID in the SQL keeps lines in insert order.
                        Dim typPickJobLine As cls_MFG_PickJobLine = Populate_MFG_PickJobLine(dtsDataset, typConnection, i)
                        typMfgPickJob.PickJobLines.Add(typPickJobLine)
                        dtvBatchBinLines.RowFilter = "PickJobLineID = " & typPickJobLine.ID
                        For k As Integer = 0 To dtvBatchBinLines.Count - 1
                            typPickJobLine.BatchBinLines.Add(clsPickJobBatchBin.Populate_MFG_PickJobBatchBin(dtvBatchBinLines, typConnection, k))
                        Next
                    Next
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds two stock transactions for each batch-bin line. The first removes the quantity from
    ''' the batch bin's location, and the second adds it to lWIPBinLocationID. A line with no
    ''' batch-bin lines produces none, and after an exception the list built so far is returned.
    ''' </summary>
    Public Shared Function PopulateStockTransactions(typPickJob As cls_MFG_PickJob, ByVal lWIPBinLocationID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_StockTransaction)
        Dim lstStockTrans As New List(Of cls_WMS_StockTransaction)
        Try
            For i As Integer = 0 To typPickJob.PickJobLines.Count - 1
                With typPickJob.PickJobLines(i)
                    For j As Integer = 0 To .BatchBinLines.Count - 1
                        ' Create a Stock transaction to remove the stock
                        Dim typStockTrans As New cls_WMS_StockTransaction
                        typStockTrans.PrincipalID = -1
                        typStockTrans.WarehouseID = typPickJob.WarehouseID
                        typStockTrans.ProductID = .ProductID
                        typStockTrans.GradeID = .BatchBinLines(j).GradeID
                        typStockTrans.BinLocationID = .BatchBinLines(j).BinLocationID
                        typStockTrans.ReferenceID = typPickJob.ID
                        typStockTrans.UOMID = .ProductUOMID
                        typStockTrans.UseByDate = .BatchBinLines(j).UseByDate
                        typStockTrans.MfgDate = .BatchBinLines(j).MfgDate
                        ' Qty carries the stock-on-hand quantity and TransactionQty carries the
                        ' quantity in the line's UOM, both negated for the pick out. For example,
                        ' SOHQuantity 24 and Quantity 2 give -24 and -2.
                        typStockTrans.Qty = (.BatchBinLines(j).SOHQuantity) * (-1)
                        typStockTrans.TransactionQty = (.BatchBinLines(j).Quantity) * (-1)
                        typStockTrans.Serial_Batch = .BatchBinLines(j).SerialBatch
                        typStockTrans.TransactionDate = Now
                        typStockTrans.DocumentDate = typPickJob.PickDate
                        typStockTrans.TransactionType = StockTransType.Pick_Out
                        typStockTrans.UserID = typConnection.chlHandler.UserID

                        lstStockTrans.Add(typStockTrans)

                        ' The clone is flipped to positive quantities and pointed at the WIP bin,
                        ' so the pair nets to zero for the product across the two locations.
                        typStockTrans = typStockTrans.Clone
                        typStockTrans.Qty *= -1
                        typStockTrans.TransactionQty *= -1
                        typStockTrans.BinLocationID = lWIPBinLocationID
                        typStockTrans._IsWIPLocation = True
                        lstStockTrans.Add(typStockTrans)
                    Next
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstStockTrans

    End Function

End Class
