' Reads warehouse stock for one principal, product and warehouse, and records stock adjustments
' against it. GetStockHolding returns one row per batch/bin record, with blank adjustment columns
' for the grid to fill. When packages are in use, each package gets its own row, and
' SeparateLooseItems adds a row for any quantity held outside packages. SaveStockAdjustment writes
' a header and stamps its ID on every transaction. It then inserts the transactions, updates stock
' levels, package lines, optional advices and adjustment lines, in that order, all inside one
' database transaction unless the caller already holds one. The remaining methods build SQL for
' the header table, read it back into entities, and serve the text box lookup.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

Public Class clsStockAdjustment
	Implements AdvancedTextBox.iGetDetails

	''' <summary>
	''' Builds one query from the batch/bin table and runs it. Only non-zero stock rows are
	''' returned. If the query reports an error, the handler is told and the dataset is still
	''' returned. In package mode, the rows are then split into package rows and loose rows.
	''' </summary>
	Public Shared Function GetStockHolding(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal sBatchNo As String, ByVal bHavePackages As Boolean, ByVal typConnection As IConnectionVars) As DataSet
		Dim dtsStock As New DataSet
		Try

			Dim sSQL As String = ""
			sSQL = " SELECT " & vbNewLine
			sSQL &= " [WMS_ProdWHBatchBin].[ID] " & vbNewLine
			sSQL &= ", [WMS_ProdWHBatchBin].[BinLocationID] " & vbNewLine
			sSQL &= ", [WMS_ProdWHBatchBin].[Serial_Batch] " & vbNewLine
			sSQL &= ", [WMS_ProdWHBatchBin].[GradeID] " & vbNewLine
			sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "GradeCode") & vbNewLine
			sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode") & vbNewLine
			sSQL &= ", [WMS_ProdWHBatchBin].UseByDate " & vbNewLine
			sSQL &= ", [WMS_ProdWHBatchBin].MfgDate " & vbNewLine
			sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc") & vbNewLine
			' These columns start empty or zero so the grid has editable slots for the change
			' quantity, the reason and the reference on every row.
			sSQL &= ", CAST(0 AS Decimal(19,6)) AS [AlterQty] " & vbNewLine
			sSQL &= ", CAST(0 AS Bigint) AS [ReasonID] " & vbNewLine
			sSQL &= ", '' AS [ReasonCode] " & vbNewLine
			sSQL &= ", '' AS [ReasonDesc] " & vbNewLine
			sSQL &= ", 0  AS [IsManualReason] " & vbNewLine
			sSQL &= ", '' AS [Reference] " & vbNewLine
			sSQL &= ", [WMS_ProdWHBatchBin].[InStockTake] AS [InStockTake] " & vbNewLine
			' OrigSOHQty always holds the full batch/bin quantity, even when SOHQty below is
			' replaced by a package quantity. SeparateLooseItems relies on it to work out the
			' loose remainder.
			sSQL &= ", [WMS_ProdWHBatchBin].[SOHQty] AS OrigSOHQty " & vbNewLine
			sSQL &= ", [WMS_ProdWHBatchBin].[StockNotesID] " & vbNewLine
			' The notes text is read twice so edited notes can be compared with the value as
			' loaded.
			sSQL &= ", [WMS_StockNotes].[Notes] AS StockNotesText " & vbNewLine
			sSQL &= ", [WMS_StockNotes].[Notes] AS OrigStockNotes " & vbNewLine
			' The WIP bin type ID is looked up at run time and written into the SQL as a literal.
			' It flags rows held in WIP locations.
			sSQL &= ", CASE WHEN WMS_BinLocation.BinTypeID = " & clsBinLocationTypeVar.GetID(BinLocationType.enmWIP_Location, typConnection) & " THEN 1 ELSE 0 END AS IsWIPLocation" & vbNewLine

			' With packages, a batch/bin row that matches several packages comes back once per
			' package, each showing that package's line quantity. Rows with no match keep the bin
			' quantity and a null PackageID.
			If bHavePackages Then
				sSQL &= ", CASE WHEN PackageLines.PackageID IS NOT NULL THEN " & vbNewLine
				sSQL &= "       [PackageLines].[Quantity]" & vbNewLine
				sSQL &= "  ELSE " & vbNewLine
				sSQL &= "       [WMS_ProdWHBatchBin].[SOHQty] " & vbNewLine
				sSQL &= "  END AS [SOHQty] " & vbNewLine
				sSQL &= ", CASE WHEN PackageLines.PackageID IS NOT NULL THEN " & vbNewLine
				sSQL &= "       [PackageLines].[Quantity]" & vbNewLine
				sSQL &= "  ELSE " & vbNewLine
				sSQL &= "       [WMS_ProdWHBatchBin].[SOHQty] " & vbNewLine
				sSQL &= "  END AS [ResultQty] " & vbNewLine
				sSQL &= ", 0 AS PackageNumberID " & vbNewLine
				sSQL &= ", PackageLines.PackageID " & vbNewLine
				sSQL &= ", PackageLines.PalletNo " & vbNewLine
			Else
				' Without packages, every row is its own whole holding. PackageID is 0, so
				' SeparateLooseItems never runs on it.
				sSQL &= ", [WMS_ProdWHBatchBin].[SOHQty] " & vbNewLine
				sSQL &= ", [WMS_ProdWHBatchBin].[SOHQty] AS [ResultQty] " & vbNewLine
				sSQL &= ", 0 AS PackageNumberID " & vbNewLine
				sSQL &= ", 0 AS PackageID " & vbNewLine
				sSQL &= ", '' AS PalletNo " & vbNewLine
			End If
			sSQL &= " FROM [WMS_ProdWHBatchBin] " & vbNewLine
			sSQL &= " LEFT JOIN [Param] AS [GradeParam] ON [GradeParam].[ID] = [WMS_ProdWHBatchBin].[GradeID] " & vbNewLine
			sSQL &= " LEFT JOIN [Param_ML] AS [GradeParam_ML] ON ([GradeParam_ML].[ParamID] = [GradeParam].[ID] " & vbNewLine
			' The text joins filter on the session's current language, so the code and description
			' fields follow it.
			sSQL &= " AND [GradeParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & " ) " & vbNewLine
			sSQL &= " LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [WMS_ProdWHBatchBin].[BinLocationID] " & vbNewLine
			sSQL &= " LEFT JOIN [WMS_BinLocation_ML] ON ([WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] " & vbNewLine
			sSQL &= " AND [WMS_BinLocation_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & " ) " & vbNewLine
			sSQL &= " LEFT JOIN WMS_StockNotes ON WMS_StockNotes.ID = WMS_ProdWHBatchBin.StockNotesID "

			' The derived table holds the lines of undespatched packages for this principal,
			' warehouse and product. It is matched to a batch/bin row on bin, batch, grade, notes
			' and both dates.
			If bHavePackages Then
				sSQL &= " LEFT JOIN (" & vbNewLine
				sSQL &= "   SELECT WMS_PackageLine.Quantity" & vbNewLine
				sSQL &= "    , WMS_PackageLine.PackageID" & vbNewLine
				sSQL &= "    , WMS_Package.PalletNo" & vbNewLine
				sSQL &= "    , WMS_PackageLine.ProductID " & vbNewLine
				sSQL &= "    , WMS_PackageLine.SerialBatch" & vbNewLine
				sSQL &= "    , WMS_PackageLine.GradeID " & vbNewLine
				sSQL &= "    , WMS_Package.PrincipalID" & vbNewLine
				sSQL &= "    , WMS_Package.WarehouseID" & vbNewLine
				sSQL &= "    , WMS_PackageLine.UseByDate" & vbNewLine
				sSQL &= "    , WMS_PackageLine.MfgDate" & vbNewLine
				sSQL &= "    , WMS_Package.BinLocationID " & vbNewLine
				sSQL &= "    , WMS_PackageLine.StockNotesID " & vbNewLine
				sSQL &= "   FROM WMS_Package" & vbNewLine
				sSQL &= "   LEFT JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID" & vbNewLine
				sSQL &= "   WHERE WMS_Package.PrincipalID = " & lPrincipalID & " AND WMS_Package.WarehouseID = " & lWarehouseID & vbNewLine
				sSQL &= " AND WMS_Package.IsDespatched = 0 AND WMS_PackageLine.ProductID = " & lProductID & vbNewLine
				sSQL &= " ) AS PackageLines ON PackageLines.PrincipalID = WMS_ProdWHBatchBin.PrincipalID"
				sSQL &= " AND PackageLines.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
				sSQL &= " AND PackageLines.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
				sSQL &= " AND PackageLines.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
				sSQL &= " AND PackageLines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
				sSQL &= " AND PackageLines.GradeID = WMS_ProdWHBatchBin.GradeID " & vbNewLine
				' Dates compare as equal when both sides are NULL. A plain equality would drop
				' every row that has no use-by or manufacture date.
				sSQL &= " AND (PackageLines.UseByDate = WMS_ProdWHBatchBin.UseByDate OR"
				sSQL &= "  (PackageLines.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) " & vbNewLine
				sSQL &= " AND (PackageLines.MfgDate = WMS_ProdWHBatchBin.MfgDate "
				sSQL &= " OR (PackageLines.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL))" & vbNewLine
				sSQL &= " AND PackageLines.StockNotesID = WMS_ProdWHBatchBin.StockNotesID " & vbNewLine
			End If

			' Numeric IDs are concatenated straight into the SQL. Only the batch number goes
			' through Str2SQL.
			sSQL &= " WHERE [WMS_ProdWHBatchBin].[PrincipalID] = " & lPrincipalID & vbNewLine
			sSQL &= " AND [WMS_ProdWHBatchBin].[ProductID] = " & lProductID & vbNewLine
			sSQL &= " AND [WMS_ProdWHBatchBin].[WarehouseID] = " & lWarehouseID & vbNewLine
			' An empty batch number means all batches of the product.
			If sBatchNo <> "" Then sSQL &= " AND [WMS_ProdWHBatchBin].[Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sBatchNo) & vbNewLine

			' Users who are not super users never see WIP bins. Rows whose bin is missing drop out
			' as well, because a NULL bin type fails the comparison.
			If typConnection.chlHandler.SecurityObject.IsSuperUser = False Then
				sSQL &= " AND WMS_BinLocation.BinTypeID <> " & clsBinLocationTypeVar.GetID(BinLocationType.enmWIP_Location, typConnection) & vbNewLine
			End If
			' SOHQty here is the batch/bin column, since the package subquery exposes no column of
			' that name.
			sSQL &= " AND [SOHQty] <> 0 " & vbNewLine
			dtsStock = typConnection.dbcConnector.GetDataSet(sSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dtsStock) = TrueFalseErrorType.Error Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			Else
				gcmlFunction.SetDefault(dtsStock)
				' Only package mode needs the loose split. Otherwise every row already carries its
				' full quantity.
				If bHavePackages Then SeparateLooseItems(dtsStock, typConnection)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return dtsStock
	End Function
	''' <summary>
	''' Walks the rows in ID order. At the first row of each batch/bin ID that has a package, it
	''' sums every package row for that ID. Example: OrigSOHQty 100, packages of 30 and 50, total
	''' 80, so one loose row of 20 is queued.
	''' </summary>
	Private Shared Sub SeparateLooseItems(ByVal dtsStock As DataSet, ByVal typConnection As IConnectionVars)
		Dim iRowCount As Integer
		Dim dtvStock As DataView
		Dim lCurrentID As Long

		Try
			dtvStock = New DataView(dtsStock.Tables(0))
			Dim decPackageQty As Decimal
			Dim lstRowsToAdd As New List(Of DataRow)

			' Sorting by ID groups all package rows of one batch/bin together. This way lCurrentID
			' detects each new group. It starts at 0, so the first group always triggers.
			dtvStock.Sort = "ID"
			Dim drwNewRow As DataRow
			For iRowCount = 0 To dtvStock.Count - 1
				Dim drwStock = dtvStock(iRowCount)
				If drwStock("ID") <> lCurrentID Then
					lCurrentID = drwStock("ID")
					'the first row of each ID is every batch/bin combo so check the package quantity
					'for that batch/bin combo. The loose items will be on the first row 

					'see if there are packages on this row
					If Val(drwStock("PackageID").ToString) > 0 Then
						' A null PackageID gives an empty string, which Val turns into 0. A group
						' with no package match is therefore skipped and keeps its whole quantity.
						decPackageQty = GetTotalPackageQty(dtsStock, lCurrentID, typConnection)
						' When packages hold exactly the bin quantity, no loose row is needed.
						' When they hold more, the difference is negative and a negative loose row
						' is still added.
						If decPackageQty <> drwStock("OrigSOHQty") Then
							drwNewRow = GetLooseItemRow(dtvStock, iRowCount, (drwStock("OrigSOHQty") - decPackageQty), typConnection)
							lstRowsToAdd.Add(drwNewRow)
						End If
					End If
				End If
			Next

			' New rows are added only after the loop. The sorted view tracks its table, so adding
			' rows during the loop would shift the indexes being walked. Adding them later also
			' keeps loose rows out of later package totals.
			For iRowCount = 0 To lstRowsToAdd.Count - 1
				dtsStock.Tables(0).Rows.Add(lstRowsToAdd(iRowCount))
			Next
			' AcceptChanges leaves the added loose rows Unchanged, the same as the rows that were
			' loaded.
			dtsStock.AcceptChanges()
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub
	''' <summary>
	''' Copies every column of the view row, by position, into a detached new row of the same table.
	''' It then clears the package fields and sets both quantity columns to the loose quantity. The
	''' caller adds the row to the table.
	''' </summary>
	Private Shared Function GetLooseItemRow(ByVal dtvStock As DataView, ByVal iRow As Integer, ByVal decQuantity As Decimal, ByVal typConnection As IConnectionVars) As DataRow

		Try
			Dim drwNewRow As DataRow = dtvStock.Table.NewRow
			For iCount As Integer = 0 To dtvStock.Table.Columns.Count - 1
				drwNewRow(iCount) = dtvStock(iRow)(iCount)
			Next
			' PackageID 0 marks the row as loose stock, which UpdatePackages later skips.
			drwNewRow("PackageID") = 0
			drwNewRow("PalletNo") = ""
			drwNewRow("SOHQty") = decQuantity
			drwNewRow("ResultQty") = decQuantity
			Return drwNewRow
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function
	''' <summary>
	''' Sums SOHQty over every row with the given batch/bin ID. A separate view is used so the
	''' caller's sorted view and its position stay untouched. When an error is reported, the total
	''' gathered so far is returned.
	''' </summary>
	Private Shared Function GetTotalPackageQty(ByVal dtsStock As DataSet, ByVal lProdWHBatchBinID As Long, ByVal typConnection As IConnectionVars) As Decimal
		Try
			Dim dtvStock As New DataView(dtsStock.Tables(0))
			Dim iCount As Integer
			dtvStock.RowFilter = "ID = " & lProdWHBatchBinID
			For iCount = 0 To dtvStock.Count - 1
				GetTotalPackageQty += dtvStock(iCount)("SOHQty")
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function
	''' <summary>
	''' Returns total stock on hand across all batches and bins for the product in one warehouse. On
	''' a reported error, the result stays at 0.
	''' </summary>
	Public Shared Function GetProductSOHQty(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars) As Decimal
		Dim dtsStock As DataSet
		Try

			Dim sSQL As String = ""
			' SUM always yields one row. It is NULL when nothing matches, and that NULL reaches
			' GetValue as an empty string.
			sSQL = " SELECT SUM([SOHQty]) AS [SOHQty] "
			sSQL &= " FROM [WMS_ProdWHBatchBin] "
			sSQL &= " WHERE [PrincipalID] = " & lPrincipalID
			sSQL &= " AND [ProductID] = " & lProductID
			sSQL &= " AND [WarehouseID] = " & lWarehouseID
			dtsStock = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsStock)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case False
					GetProductSOHQty = gcmlFunction.GetValue(dtsStock.Tables(0).Rows(0).Item("SOHQty").ToString, 6)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function
	''' <summary>
	''' Builds an empty dataset whose single table mirrors the grid columns from GetStockHolding. It
	''' is used when no holding has been loaded.
	''' </summary>
	Public Shared Function GetDefaultDataset(ByVal typConnection As IConnectionVars) As DataSet
		Dim dtsDataset As New DataSet
		Try
			dtsDataset.Tables.Add(New DataTable("Table"))
			With dtsDataset.Tables.Item(0).Columns
				.Add("ID", GetType(Long))
				.Add("BinLocationID", GetType(Long))
				.Add("Serial_Batch", GetType(String))
				.Add("GradeID", GetType(Long))
				.Add("GradeCode", GetType(String))
				.Add("UseByDate", GetType(Date))
				.Add("MfgDate", GetType(Date))
				.Add("BinLocationCode", GetType(String))
				.Add("BinLocationDesc", GetType(String))
				.Add("SOHQty", GetType(Decimal))
				.Add("AlterQty", GetType(Decimal))
				.Add("ResultQty", GetType(Decimal))
				.Add("ReasonID", GetType(Long))
				.Add("ReasonCode", GetType(String))
				.Add("ReasonDesc", GetType(String))
				.Add("IsManualReason", GetType(Integer))
				.Add("Reference", GetType(String))
				.Add("InStockTake", GetType(Integer))
				.Add("PackageNumberID", GetType(Long))
				.Add("PackageID", GetType(Long))
				.Add("PalletNo", GetType(String))
				.Add("StockNotesID", GetType(Long))
				.Add("StockNotesText", GetType(String))
				.Add("OrigStockNotesText", GetType(String))
			End With
			gcmlFunction.SetDefault(dtsDataset)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return dtsDataset
	End Function
	''' <summary>
	''' Applies each transaction's quantity to its package line. Only transactions with a package
	''' are applied. The first failed statement returns False, and any earlier updates are left for
	''' the caller's transaction to roll back.
	''' </summary>
	Public Shared Function UpdatePackages(ByVal typTransactions As cls_WMS_StockTransaction(), ByVal typConnection As IConnectionVars) As Boolean
		Dim sSQL As String = ""
		Dim iRowCount As Integer

		Try

			For iRowCount = 0 To typTransactions.Count - 1
				If typTransactions(iRowCount).PackageID > 0 Then
					With typTransactions(iRowCount)
						sSQL = "UPDATE WMS_PackageLine "
						' Qty is added as a signed value, so an adjustment of -5 reduces the line
						' quantity by 5.
						sSQL &= " SET Quantity = Quantity + " & .Qty
						sSQL &= " WHERE PackageID = " & .PackageID
						sSQL &= " AND ProductID = " & .ProductID
						sSQL &= " AND GradeID = " & .GradeID
						sSQL &= " AND SerialBatch = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
						' A date with year 1 is the unset Date value. It is treated as a NULL
						' column, so lines without dates still match.
						If .UseByDate.Year > 1 Then
							sSQL &= " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
						Else
							sSQL &= " AND UseByDate IS NULL "
						End If
						If .MfgDate.Year > 1 Then
							sSQL &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
						Else
							sSQL &= " AND MfgDate IS NULL "
						End If

						If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
							Return False
						End If
					End With

				End If
			Next

			Return True

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function
	''' <summary>
	''' Control returns as soon as a step fails, and the later steps are skipped. With bWithinTxn
	''' set, this method never commits or rolls back. The caller must act on a False result.
	''' </summary>
	Public Shared Function SaveStockAdjustment(ByVal typStockTransaction() As cls_WMS_StockTransaction, ByVal typConnection As IConnectionVars, Optional ByVal bCreateJalnetroStockAdvice As Boolean = False, Optional ByVal dteAdjustmentDate As Date = #12:00:00 AM#, Optional ByVal sProductCode As String = "", Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bUpdatePackages As Boolean = True) As Boolean
		Dim blnSuccess As Boolean
		Dim bAllowNegative As Boolean = False

		Try

			Dim clsValues As clsDefaultValueVar = New clsDefaultValueVar(typConnection, "STOCK_ADJUSTMENTS")

			'*** Transaction  --- TRANSACTION ***
			Dim typStockAdjust As New cls_WMS_StockAdjustment

			'Do not begin a transaction if this occurs within another one
			If bWithinTxn = False Then
				' If the transaction cannot be opened, the method stops before any write.
				blnSuccess = typConnection.dbcConnector.BeginTransaction
				If blnSuccess = False Then Return blnSuccess
			End If

			' Negative stock is allowed only when the STOCK_ADJUSTMENTS default holds the Yes
			' value. This setting is passed on to the stock-level update.
			bAllowNegative = Val(clsValues.GetValue("STOCKADJ_ALLOW_NEGATIVE")) = clsYesNoVar.GetValue(typConnection, YesNoType.enmYes)


			'Populate the header
			typStockAdjust = PopulateAdjustmentHeader(typStockTransaction, typConnection)


			'Insert Stock Adjustment
			blnSuccess = InsertWMS_StockAdjustment(typStockAdjust, typConnection)

			If blnSuccess = True Then
				' The new header ID must be on every transaction before the transactions and lines
				' are inserted, because they use it as their reference.
				For Each theTransaction In typStockTransaction
					theTransaction.ReferenceID = typStockAdjust.ID
				Next
			End If

			' The transactions are stored first, then batch/bin levels are changed. Package lines
			' are updated last, and only when requested.
			If blnSuccess Then blnSuccess = clsStockTransaction.InsertStockTransactions(typStockTransaction.ToList, typConnection)
			If blnSuccess Then blnSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(typStockTransaction, typConnection, bAllowNegative)
			If blnSuccess And bUpdatePackages Then blnSuccess = UpdatePackages(typStockTransaction, typConnection)

			' One advice is added per transaction, using the given date and product code. The
			' first failure stops the loop.
			If blnSuccess AndAlso bCreateJalnetroStockAdvice Then
				For iCount As Integer = 0 To typStockTransaction.Length - 1
					With typStockTransaction(iCount)
						blnSuccess = clsGMStockTransactionAdvice.AddStockAdjustAdvice(dteAdjustmentDate, .TransactionQty, ._ReasonDesc, sProductCode, .Reference,
																					  typConnection)
						If blnSuccess = False Then Exit For
					End With
				Next
			End If

			'Add Lines
			If blnSuccess Then blnSuccess = clsStockAdjustmentLine.SaveStockAdjustmentLines(typStockTransaction.ToList, typStockAdjust.ID, typConnection)

			' Commit happens only when every step succeeded. A failed commit falls into the
			' rollback path, and the connector's error is reported when one was recorded.
			If bWithinTxn = False Then
				If blnSuccess Then blnSuccess = typConnection.dbcConnector.CommitTransaction
				If blnSuccess = False Then
					typConnection.dbcConnector.RollbackTransaction()
					If typConnection.dbcConnector.GetErrorException IsNot Nothing Then _
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If
			End If

			SaveStockAdjustment = blnSuccess

		Catch exError As Exception
			' An exception rolls back only a transaction this method opened itself.
			If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function
	''' <summary>
	''' Builds the header from the transactions. Product and warehouse are kept only when all lines
	''' agree and are otherwise 0: lines for products 7, 7 and 9 give ProductID 0. The date, user
	''' and principal come from the first line. An empty array throws, which is reported, and a
	''' blank header is returned.
	''' </summary>
	Private Shared Function PopulateAdjustmentHeader(ByVal typTransaction As cls_WMS_StockTransaction(),
												ByVal typConnection As IConnectionVars) As cls_WMS_StockAdjustment
		Dim typStockAdjustment As New cls_WMS_StockAdjustment
		Try
			'Populate the header
			Dim lProductID As Long = typTransaction(0).ProductID
			Dim lWarehouseID As Long = typTransaction(0).WarehouseID
			For Each theTransaction In typTransaction
				If theTransaction.ProductID <> lProductID Then lProductID = 0
				If theTransaction.WarehouseID <> lWarehouseID Then lWarehouseID = 0
			Next

			typStockAdjustment.WarehouseID = lWarehouseID
			typStockAdjustment.AdjustmentDate = typTransaction(0).DocumentDate
			typStockAdjustment.CreatedByID = typTransaction(0).UserID
			typStockAdjustment.PrincipalID = typTransaction(0).PrincipalID
			typStockAdjustment.DateCreated = Now()
			typStockAdjustment.ProductID = lProductID

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typStockAdjustment
	End Function
	''' <summary>
	''' Maps each result row to an entity. Only the three date columns are checked for DBNull, so a
	''' NULL in any other column throws. The error is reported, and the list built so far is
	''' returned.
	''' </summary>
	Public Shared Function Populate_WMS_StockAdjustmentList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_StockAdjustment)
		Dim lstWMS_StockAdjustment As New List(Of cls_WMS_StockAdjustment)
		Dim iResult As TrueFalseErrorType
		Try
			iResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			Select Case iResult
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
						Dim typWMS_StockAdjustment As New cls_WMS_StockAdjustment
						With typWMS_StockAdjustment
							.ID = drwRow.Item("ID")
							.AdjustmentNo = drwRow.Item("AdjustmentNo").ToString
							.WarehouseID = drwRow.Item("WarehouseID")
							If IsDBNull(drwRow.Item("AdjustmentDate")) = False Then .AdjustmentDate = drwRow.Item("AdjustmentDate")
							If IsDBNull(drwRow.Item("DateCreated")) = False Then .DateCreated = drwRow.Item("DateCreated")
							.CreatedByID = drwRow.Item("CreatedByID")
							.PrincipalID = drwRow.Item("PrincipalID")
							.ProductID = drwRow.Item("ProductID")
							If IsDBNull(drwRow.Item("ActualAdjustmentDate")) = False Then .ActualAdjustmentDate = drwRow.Item("ActualAdjustmentDate")
						End With
						lstWMS_StockAdjustment.Add(typWMS_StockAdjustment)
					Next
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lstWMS_StockAdjustment
	End Function
	Public Shared Function InsertWMS_StockAdjustment(ByVal typWMS_StockAdjustment As cls_WMS_StockAdjustment, ByVal typConnection As IConnectionVars) As Boolean
		Dim blnSuccess As Boolean = False
		Try
			Dim sSQL As String = ""
			' The number prefix depends on the warehouse. A mixed-warehouse header passes
			' WarehouseID 0.
			Dim sOrderNumberPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(typWMS_StockAdjustment.WarehouseID, typConnection)

			sSQL &= "DECLARE @AdjustmentNo as nvarchar(20)" & vbNewLine
			sSQL &= "SET @AdjustmentNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "STOCK_ADJUSTMENT", sOrderNumberPrefix) & ")" & vbNewLine

			sSQL &= GetSQL_Insert_WMS_StockAdjustment(typWMS_StockAdjustment, typConnection)
			blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			If blnSuccess = True Then typWMS_StockAdjustment.ID = typConnection.dbcConnector.Identity
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return blnSuccess
	End Function

	Public Shared Function GetSQL_Insert_WMS_StockAdjustment(ByVal typWMS_StockAdjustment As cls_WMS_StockAdjustment, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typWMS_StockAdjustment
				sSQL = " INSERT INTO [WMS_StockAdjustment] "
				sSQL &= " ( "
				sSQL &= "  [AdjustmentNo] "
				sSQL &= ", [WarehouseID] "
				sSQL &= ", [AdjustmentDate] "
				sSQL &= ", [DateCreated] "
				sSQL &= ", [CreatedByID] "
				sSQL &= ", [PrincipalID] "
				sSQL &= ", [ProductID] "
				sSQL &= ", [ActualAdjustmentDate] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  @AdjustmentNo "
				sSQL &= ", " & .WarehouseID
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.AdjustmentDate)
				' DateCreated always takes the server's clock, not the value set on the entity.
				sSQL &= ", GetDate() "
				sSQL &= ", " & .CreatedByID
				sSQL &= ", " & .PrincipalID
				sSQL &= ", " & .ProductID
				' For an adjustment dated today on the local clock, the actual date is the
				' server's current time. For any other date it is the end of that day: an
				' adjustment dated yesterday records yesterday's end of day.
				If .AdjustmentDate.Date = Today Then
					sSQL &= ",  GetDate()"
				Else
					sSQL &= ",  " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(.AdjustmentDate, typConnection))
				End If
				sSQL &= " ) "
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' sCondition is appended verbatim after the FROM clause. It must therefore supply its own
	''' WHERE or ORDER BY keyword.
	''' </summary>
	Public Shared Function GetSQL_WMS_StockAdjustment(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Try
			Dim sSQL As String = ""
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [AdjustmentNo] "
			sSQL &= ", [WarehouseID] "
			sSQL &= ", [AdjustmentDate] "
			sSQL &= ", [DateCreated] "
			sSQL &= ", [CreatedByID] "
			sSQL &= ", [PrincipalID] "
			sSQL &= ", [ProductID] "
			sSQL &= ", [ActualAdjustmentDate] "
			sSQL &= " FROM [WMS_StockAdjustment] "
			sSQL &= sCondition
			Return sSQL
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
		End Try
	End Function
	''' <summary>
	''' Looks a header up by ID through the clause overload. A missing ID yields a new, empty
	''' entity.
	''' </summary>
	Public Shared Function GetWMS_StockAdjustment(ByVal lWMS_StockAdjustmentID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_StockAdjustment
		Dim typWMS_StockAdjustment As New cls_WMS_StockAdjustment
		Try
			typWMS_StockAdjustment = GetWMS_StockAdjustment(" WHERE [ID] = " & lWMS_StockAdjustmentID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typWMS_StockAdjustment
	End Function
	''' <summary>
	''' Only the first matching row is returned. When nothing matches, or on an error, a new entity
	''' comes back, so callers can tell a missing header only by its default ID.
	''' </summary>
	Public Shared Function GetWMS_StockAdjustment(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WMS_StockAdjustment
		Try
			Dim sSQL As String = GetSQL_WMS_StockAdjustment(typConnection, sSearchClause)
			Dim lstWMS_StockAdjustment As List(Of cls_WMS_StockAdjustment) = Populate_WMS_StockAdjustmentList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
			If lstWMS_StockAdjustment.Count > 0 Then
				Return lstWMS_StockAdjustment(0)
			Else
				Return New cls_WMS_StockAdjustment
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return New cls_WMS_StockAdjustment
		End Try
	End Function

	''' <summary>
	''' Serves the lookup text box by searching the header table, with AdjustmentNo as both the code
	''' and the description.
	''' </summary>
	Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
		Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "WMS_StockAdjustment", "AdjustmentNo", "AdjustmentNo", False, "", chlHandler, "")
	End Function
End Class
