' Reads and writes stock movement lines and the batch-and-bin rows that sit under each line.
' GetSQL_StockMovementLine builds one SELECT that serves both the dataset read and the object
' reads. The two Populate functions turn rows into objects, and GetBatchDetails fetches batch rows
' so they can be attached to their lines, either for one line or for a whole movement. Saving runs
' inside the caller's transaction: it deletes every batch row of the movement, then updates or
' inserts each line and inserts that line's batch rows again under the line's ID. Public methods
' report errors to the connection's handler instead of throwing them.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The lines of a stock movement ([StockMovementLine]) and the batches and bins each moves
''' ([StockMovementBatchDetail]).
''' </summary>
Public Class clsStockMovementLine

    ''' <summary>
    ''' The SELECT of movement lines with their product (ProductCode, ProductDesc, ProductShortDesc)
    ''' and unit (UOMCode, UOMDesc); sCondition (its own WHERE / ORDER BY) names the line's columns.
    ''' </summary>
    Public Shared Function GetSQL_StockMovementLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        ' Callers take the result and execute it, so on failure it is replaced with a call that
        ' logs the error rather than left empty.
        Dim sSQL As String = ""
        Try
            ' The query is wrapped in a derived table aliased [StockMovementLine]. This lets
            ' sCondition name columns such as [ID] or [StockMovementID] without a table prefix,
            ' and [ID] there means the line's ID.
            sSQL = " SELECT * FROM ( SELECT "
            sSQL &= "  [StockMovementLine].[ID] "
            sSQL &= ", [StockMovementLine].[StockMovementID] "
            sSQL &= ", [StockMovementLine].[ProductID] "
            sSQL &= ", [StockMovementLine].[UOMID] "
            sSQL &= ", [StockMovementLine].[TransferQty] "
            sSQL &= ", [StockMovementLine].[SOHQuantity] "
            sSQL &= ", [StockMovementLine].[ToProductID] "
            sSQL &= ", [StockMovementLine].[ProductCost] "
            sSQL &= ", [Product].[Code] AS [ProductCode] "
            sSQL &= ", [Product].[LongDescription] AS [ProductDesc] "
            sSQL &= ", [Product].[ShortDescription] AS [ProductShortDesc] "
            sSQL &= ", [UOM].[Code] AS [UOMCode] "
            sSQL &= ", [UOM].[Description] AS [UOMDesc] "
            sSQL &= " FROM [StockMovementLine] "
            ' Left joins keep a line even when its product or unit row is missing; the name and
            ' code columns then come back as NULL.
            sSQL &= " LEFT JOIN [Product] ON [Product].[ID] = [StockMovementLine].[ProductID] "
            ' UOMID points at a product's alternate unit, not at the unit itself. The unit's code
            ' and description come from the Param row that ProdAltUOM.UOMID names.
            sSQL &= " LEFT JOIN [ProdAltUOM] ON [ProdAltUOM].[ID] = [StockMovementLine].[UOMID] "
            sSQL &= " LEFT JOIN [Param] AS [UOM] ON [UOM].[ID] = [ProdAltUOM].[UOMID] "
            sSQL &= " ) AS [StockMovementLine] "
            sSQL &= sCondition
        Catch ex As Exception
            ' The method name is built into the statement, so running it records which builder
            ' failed.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>The movement's lines as a dataset (the columns of GetSQL_StockMovementLine), in ID order.</summary>
    Public Shared Function GetStockMovementLines(ByVal typStockMovement As cls_StockMovement, ByVal typConnection As IConnectionVars) As DataSet
        Try
            ' The movement ID is bound as a parameter, not concatenated. On an exception the
            ' handler is called and Nothing is returned, so callers must check for Nothing.
            Return typConnection.dbcConnector.GetDataSet(GetSQL_StockMovementLine(typConnection, " WHERE [StockMovementID] = @StockMovementID ORDER BY [ID] "), "Table", New Hashtable From {{"@StockMovementID", typStockMovement.ID}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>The line of a row of GetSQL_StockMovementLine, without its batch lines.</summary>
    Public Shared Function Populate_StockMovementLine(ByVal rowLine As DataRow, ByVal typConnection As IConnectionVars) As cls_StockMovementLine
        Dim typLine As New cls_StockMovementLine
        Try
            ' These required columns are converted directly, so a DBNull in any of them throws.
            ' The handler reports it, and the line is returned filled only up to that field.
            typLine.ID = CLng(rowLine.Item("ID"))
            typLine.StockMovementID = CLng(rowLine.Item("StockMovementID"))
            typLine.ProductID = CLng(rowLine.Item("ProductID"))
            typLine.UOMID = CLng(rowLine.Item("UOMID"))
            typLine.TransferQty = CDbl(rowLine.Item("TransferQty"))
            typLine.SOHQuantity = CDbl(rowLine.Item("SOHQuantity"))
            ' ToProductID and ProductCost may be NULL; the line's own defaults are kept in that
            ' case.
            If Not IsDBNull(rowLine.Item("ToProductID")) Then typLine.ToProductID = CLng(rowLine.Item("ToProductID"))
            If Not IsDBNull(rowLine.Item("ProductCost")) Then typLine.ProductCost = CDbl(rowLine.Item("ProductCost"))
            ' ToString turns a NULL product code (from the left join) into an empty string instead
            ' of failing.
            typLine._ProductCode = rowLine.Item("ProductCode").ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>The batch line of a [StockMovementBatchDetail] row.</summary>
    Public Shared Function Populate_StockMovementBatchDetail(ByVal rowDetail As DataRow, ByVal typConnection As IConnectionVars) As cls_StockMovementBatchDetail
        Dim typDetail As New cls_StockMovementBatchDetail
        Try
            With rowDetail
                typDetail.ID = CLng(.Item("ID"))
                typDetail.StockMovementLineID = CLng(.Item("StockMovementLineID"))
                typDetail.StockMovementID = CLng(.Item("StockMovementID"))
                typDetail.ProductID = CLng(.Item("ProductID"))
                typDetail.GradeID = CLng(.Item("GradeID"))
                typDetail.SerialBatch = .Item("SerialBatch").ToString
                If Not IsDBNull(.Item("MfgDate")) Then typDetail.MfgDate = CDate(.Item("MfgDate"))
                If Not IsDBNull(.Item("UseByDate")) Then typDetail.UseByDate = CDate(.Item("UseByDate"))
                typDetail.TransferQty = CDbl(.Item("TransferQty"))
                typDetail.SOHQuantity = CDbl(.Item("SOHQuantity"))
                ' FromProdWHBatchBinID, ToBinLocationID, NewGradeID and the other IDs down to
                ' PackageID are read without a NULL check, so the row must hold a value in each of
                ' them.
                typDetail.FromProdWHBatchBinID = CLng(.Item("FromProdWHBatchBinID"))
                typDetail.ToBinLocationID = CLng(.Item("ToBinLocationID"))
                typDetail.NewGradeID = CLng(.Item("NewGradeID"))
                typDetail.RegradeReasonID = CLng(.Item("RegradeReasonID"))
                typDetail.ManualReason = .Item("ManualReason").ToString
                typDetail.ToProductID = CLng(.Item("ToProductID"))
                typDetail.PackageID = CLng(.Item("PackageID"))
                If Not IsDBNull(.Item("FromSOHQtyPicked")) Then typDetail.FromSOHQtyPicked = CDbl(.Item("FromSOHQtyPicked"))
                If Not IsDBNull(.Item("ToSOHQtyPutAway")) Then typDetail.ToSOHQtyPutAway = CDbl(.Item("ToSOHQtyPutAway"))
                If Not IsDBNull(.Item("SOHQtyReserved")) Then typDetail.SOHQtyReserved = CDbl(.Item("SOHQtyReserved"))
                ' This column does not exist in [StockMovementBatchDetail] itself. GetBatchDetails
                ' adds it through its join, so only rows from that query can be passed here. It is
                ' NULL when the source batch-bin row is missing.
                If Not IsDBNull(.Item("FromBinLocationID")) Then typDetail._FromBinLocationID = CLng(.Item("FromBinLocationID"))
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDetail
    End Function

    ''' <summary>The batch lines of a line (lStockMovementLineID &gt; 0) or of a whole movement; htParameters holds sCondition's values.</summary>
    Private Shared Function GetBatchDetails(ByVal sCondition As String, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As List(Of cls_StockMovementBatchDetail)
        ' The list is created up front, so callers get an empty list, never Nothing, whether the
        ' query is empty or fails.
        Dim lstDetails As New List(Of cls_StockMovementBatchDetail)
        ' sCondition must be a WHERE clause whose parameters are all in htParameters. The ORDER BY
        ' is appended after it, so the condition must not carry its own ORDER BY.
        Dim dtsDetails As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [StockMovementBatchDetail].*, [WMS_ProdWHBatchBin].[BinLocationID] AS [FromBinLocationID] FROM [StockMovementBatchDetail] " &
                                                                          " LEFT JOIN [WMS_ProdWHBatchBin] ON [WMS_ProdWHBatchBin].[ID] = [StockMovementBatchDetail].[FromProdWHBatchBinID] " &
                                                                          sCondition & " ORDER BY [StockMovementBatchDetail].[ID] ", "Table", htParameters)
        ' An empty result adds nothing. An error is reported through the connector's last
        ' exception. This function has no Try of its own, so exceptions reach the caller's
        ' handler.
        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDetails)
            Case TrueFalseErrorType.Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Case TrueFalseErrorType.False
                For Each rowDetail As DataRow In dtsDetails.Tables(0).Rows
                    lstDetails.Add(Populate_StockMovementBatchDetail(rowDetail, typConnection))
                Next
        End Select
        Return lstDetails
    End Function

    ''' <summary>
    ''' The line with this ID and its batch lines (a blank line with no batch lines when there is none).
    ''' </summary>
    Public Shared Function GetStockMovementLine(ByVal lStockMovementLineID As Long, ByVal typConnection As IConnectionVars) As cls_StockMovementLine
        ' The blank line returned when nothing matches already has an empty batch list, so callers
        ' can loop over it without a null check.
        Dim typLine As New cls_StockMovementLine With {.BatchDetailLines = New List(Of cls_StockMovementBatchDetail)}
        Try
            Dim htParameters As New Hashtable From {{"@StockMovementLineID", lStockMovementLineID}}
            Dim dtsLine As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_StockMovementLine(typConnection, " WHERE [ID] = @StockMovementLineID"), "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLine)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Populate_StockMovementLine creates a new object, which replaces the blank
                    ' one. That is why the batch list is assigned again on the next line.
                    typLine = Populate_StockMovementLine(dtsLine.Tables(0).Rows(0), typConnection)
                    ' The same hashtable is reused because the batch condition names the same
                    ' @StockMovementLineID parameter as the line query.
                    typLine.BatchDetailLines = GetBatchDetails(" WHERE [StockMovementBatchDetail].[StockMovementLineID] = @StockMovementLineID", typConnection, htParameters)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>The movement's lines, each with its batch lines, in ID order.</summary>
    Public Shared Function GetStockMovementLineList(ByVal lStockMovementID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_StockMovementLine)
        Dim lstLines As New List(Of cls_StockMovementLine)
        Try
            Dim htParameters As New Hashtable From {{"@StockMovementID", lStockMovementID}}
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_StockMovementLine(typConnection, " WHERE [StockMovementID] = @StockMovementID ORDER BY [ID] "), "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLines)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' All batch rows of the movement are read in one query, so the read takes two
                    ' round trips however many lines there are.
                    Dim lstDetails As List(Of cls_StockMovementBatchDetail) = GetBatchDetails(" WHERE [StockMovementBatchDetail].[StockMovementID] = @StockMovementID", typConnection, htParameters)
                    For Each rowLine As DataRow In dtsLines.Tables(0).Rows
                        Dim typLine As cls_StockMovementLine = Populate_StockMovementLine(rowLine, typConnection)
                        typLine.BatchDetailLines = lstDetails.FindAll(Function(typDetail) typDetail.StockMovementLineID = typLine.ID)
                        lstLines.Add(typLine)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstLines
    End Function

    ''' <summary>
    ''' Saves the movement's lines in the caller's open transaction: a line with an ID is updated,
    ''' a new one inserted (taking its ID); the batch lines are written afresh. False on the first failure.
    ''' </summary>
    Public Shared Function SaveStockMovementLines(ByVal typStockMovement As cls_StockMovement, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Clearing every batch row first lets the loop below insert the batch rows without
            ' duplicating old ones. Line rows themselves are only updated or inserted here, never
            ' deleted.
            If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM [StockMovementBatchDetail] WHERE [StockMovementID] = @StockMovementID",
                                                              New Hashtable From {{"@StockMovementID", typStockMovement.ID}}) Then Return False
            ' With no lines in memory the method still succeeds, and the movement is left with no
            ' batch rows.
            If typStockMovement.StockMovementLines Is Nothing Then Return True
            For Each typLine As cls_StockMovementLine In typStockMovement.StockMovementLines
                ' The line is stamped with the movement ID, so new lines and lines moved from
                ' elsewhere are saved under this movement.
                typLine.StockMovementID = typStockMovement.ID
                Dim htParameters As New Hashtable From {
                    {"@StockMovementID", typLine.StockMovementID}, {"@ProductID", typLine.ProductID}, {"@UOMID", typLine.UOMID}, {"@TransferQty", typLine.TransferQty},
                    {"@SOHQuantity", typLine.SOHQuantity}, {"@ToProductID", typLine.ToProductID}, {"@ProductCost", typLine.ProductCost}}
                ' A line with an ID above zero is treated as already stored. Zero or less means it
                ' is inserted.
                If typLine.ID > 0 Then
                    htParameters("@ID") = typLine.ID
                    If Not typConnection.dbcConnector.ExecTransaction(" UPDATE [StockMovementLine] SET [StockMovementID] = @StockMovementID, [ProductID] = @ProductID, [UOMID] = @UOMID, " &
                                                                      " [TransferQty] = @TransferQty, [SOHQuantity] = @SOHQuantity, [ToProductID] = @ToProductID, [ProductCost] = @ProductCost WHERE [ID] = @ID ", htParameters) Then Return False
                Else
                    If Not typConnection.dbcConnector.ExecTransaction(" INSERT INTO [StockMovementLine] ([StockMovementID], [ProductID], [UOMID], [TransferQty], [SOHQuantity], [ToProductID], [ProductCost]) " &
                                                                      " VALUES (@StockMovementID, @ProductID, @UOMID, @TransferQty, @SOHQuantity, @ToProductID, @ProductCost) ", htParameters) Then Return False
                    ' The new identity must be read right after this insert, before any batch row
                    ' is inserted. The detail loop stamps it as StockMovementLineID.
                    typLine.ID = typConnection.dbcConnector.Identity
                End If
                ' A line with no batch list is still saved; only its batch rows are skipped.
                If typLine.BatchDetailLines Is Nothing Then Continue For
                For Each typDetail As cls_StockMovementBatchDetail In typLine.BatchDetailLines
                    typDetail.StockMovementLineID = typLine.ID
                    typDetail.StockMovementID = typStockMovement.ID
                    ' A batch row with no product of its own takes the line's product.
                    If typDetail.ProductID = 0 Then typDetail.ProductID = typLine.ProductID
                    ' If(…, "") stores a Nothing serial/batch or reason as an empty string. CObj
                    ' gives both date branches type Object so DBNull can be passed, and
                    ' Date.MinValue is treated as no date, stored as NULL.
                    Dim htDetail As New Hashtable From {
                        {"@StockMovementLineID", typDetail.StockMovementLineID}, {"@StockMovementID", typDetail.StockMovementID}, {"@ProductID", typDetail.ProductID},
                        {"@GradeID", typDetail.GradeID}, {"@SerialBatch", If(typDetail.SerialBatch, "")},
                        {"@MfgDate", If(typDetail.MfgDate = Date.MinValue, CObj(DBNull.Value), typDetail.MfgDate)},
                        {"@UseByDate", If(typDetail.UseByDate = Date.MinValue, CObj(DBNull.Value), typDetail.UseByDate)},
                        {"@TransferQty", typDetail.TransferQty}, {"@SOHQuantity", typDetail.SOHQuantity}, {"@FromProdWHBatchBinID", typDetail.FromProdWHBatchBinID},
                        {"@ToBinLocationID", typDetail.ToBinLocationID}, {"@NewGradeID", typDetail.NewGradeID}, {"@RegradeReasonID", typDetail.RegradeReasonID},
                        {"@ManualReason", If(typDetail.ManualReason, "")}, {"@ToProductID", typDetail.ToProductID}, {"@PackageID", typDetail.PackageID},
                        {"@FromSOHQtyPicked", typDetail.FromSOHQtyPicked}, {"@ToSOHQtyPutAway", typDetail.ToSOHQtyPutAway}, {"@SOHQtyReserved", typDetail.SOHQtyReserved}}
                    ' Every batch row is inserted because all of them were deleted above, so none
                    ' keeps its old database row.
                    If Not typConnection.dbcConnector.ExecTransaction(" INSERT INTO [StockMovementBatchDetail] ([StockMovementLineID], [StockMovementID], [ProductID], [GradeID], [SerialBatch], [MfgDate], [UseByDate], " &
                                                                      " [TransferQty], [SOHQuantity], [FromProdWHBatchBinID], [ToBinLocationID], [NewGradeID], [RegradeReasonID], [ManualReason], [ToProductID], [PackageID], " &
                                                                      " [FromSOHQtyPicked], [ToSOHQtyPutAway], [SOHQtyReserved]) " &
                                                                      " VALUES (@StockMovementLineID, @StockMovementID, @ProductID, @GradeID, @SerialBatch, @MfgDate, @UseByDate, @TransferQty, @SOHQuantity, " &
                                                                      " @FromProdWHBatchBinID, @ToBinLocationID, @NewGradeID, @RegradeReasonID, @ManualReason, @ToProductID, @PackageID, @FromSOHQtyPicked, @ToSOHQtyPutAway, @SOHQtyReserved) ", htDetail) Then Return False
                    ' Each detail takes the new identity, so its ID changes on every save: a row
                    ' stored as 40 before may come back as 57.
                    typDetail.ID = typConnection.dbcConnector.Identity
                Next
            Next
            ' The first failed statement returns False at once. Nothing here undoes statements
            ' that already ran in the transaction.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception has been reported to the handler.
        Return False
    End Function

End Class
