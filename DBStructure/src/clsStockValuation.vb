' Builds stock valuation snapshots. A header row is written, then one multi-statement SQL batch
' fills WMS_StockValuationDetail, all inside one connector transaction. When PrincipalID is above
' zero, GetSQL_PopulateValuations_ByReceiptDate is used: it works through batch/bin receipt
' records in a scratch table and costs lines by receipt date. Otherwise GetSQL_PopulateValuations
' is used: it copies current product/warehouse quantities, subtracts later movements to roll them
' back to the cut-off, then sets cost and optionally list price. Both builders embed the header's
' ID as a literal, so the header ID must be known before either is called. The shared
' _lListPriceID caches a price level ID across calls.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsStockValuation

	''' <summary>
	''' Shared by every caller in the process. It is filled on the first GetSQL_PopulateValuations
	''' call and looked up again only while it is still zero.
	''' </summary>
	Private Shared _lListPriceID As Long
	Private _bAbort As Boolean

	''' <summary>
	''' Returns the new header ID, or -1 on failure. The steps run in order: stamp the user, open
	''' the transaction, insert the header, read its identity, build and run the population batch,
	''' then commit. Any failed step rolls the whole transaction back.
	''' </summary>
	Public Shared Function GenerateStockValuation(dteDate As Date, typStockValuation As cls_WMS_StockValuation, bUseCostPlusPricing As Boolean,
		typConnection As IConnectionVars) As Long
		Try
			Dim bSuccess As Boolean
			Dim sSQL As String = ""

			' This sets the value only on the object; the insert SQL writes getdate() for
			' Lastupdated.
			typStockValuation.Lastupdated = Now()
			typStockValuation.UpdatedByID = typConnection.chlHandler.UserID

			'Begin Transaction
			If Not typConnection.dbcConnector.BeginTransaction() Then Return -1

			sSQL = GetSQL_Insert_WMS_StockValuation(typStockValuation, typConnection)
			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bSuccess Then
				' Identity() is read inside the same transaction right after the insert. Both SQL
				' builders embed this ID, so it must be assigned before they are called.
				typStockValuation.ID = typConnection.dbcConnector.Identity()

				If typStockValuation.PrincipalID > 0 Then
					sSQL = GetSQL_PopulateValuations_ByReceiptDate(typStockValuation, typConnection)
				Else
					sSQL = GetSQL_PopulateValuations(typStockValuation, bUseCostPlusPricing, typConnection)
				End If
				' The builders return "" when they fail. AndAlso then skips execution and turns
				' the empty batch into a failure, so the header insert is rolled back.
				bSuccess = sSQL <> "" AndAlso typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			If bSuccess Then
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If
			' Also reached when the commit itself fails, so a failed commit is rolled back and
			' reported through the connector's stored exception.
			If Not bSuccess Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException,
					MsgBoxStyle.Critical)
			End If
			If bSuccess Then
				Return typStockValuation.ID
			Else
				Return -1
			End If

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return -1

	End Function

	''' <summary>
	''' Reworks an existing valuation in place. The header is updated, all its detail lines are
	''' deleted, and they are rebuilt with the same builder choice as GenerateStockValuation, all in
	''' one transaction. Returns True only when the commit succeeds and the header has a non-zero
	''' ID.
	''' </summary>
	Public Shared Function RegenerateStockValuation(typStockValuation As cls_WMS_StockValuation, bUseCostPlusPricing As Boolean, typConnection As IConnectionVars) As Boolean
		Try
			Dim bSuccess As Boolean
			Dim sSQL As String = ""

			typStockValuation.UpdatedByID = typConnection.chlHandler.UserID
			typStockValuation.Lastupdated = Now()


			'Begin Transaction
			If Not typConnection.dbcConnector.BeginTransaction() Then Return False

			sSQL = GetSQL_Update_WMS_StockValuation(typStockValuation, typConnection)
			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bSuccess Then
				' Old lines are removed before the rebuild. Without this step, the population
				' INSERT would add a second set of lines for the same StockValuationID.
				sSQL = "DELETE FROM WMS_StockValuationDetail WHERE StockValuationID =" & typStockValuation.ID
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			If bSuccess Then
				If typStockValuation.PrincipalID > 0 Then
					sSQL = GetSQL_PopulateValuations_ByReceiptDate(typStockValuation, typConnection)
				Else
					sSQL = GetSQL_PopulateValuations(typStockValuation, bUseCostPlusPricing, typConnection)
				End If
				bSuccess = sSQL <> "" AndAlso typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			If bSuccess Then
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If

			If Not bSuccess Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException,
					MsgBoxStyle.Critical)
			End If

			If bSuccess Then
				Return typStockValuation.ID <> 0
			Else
				Return False
			End If

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return False

	End Function

	''' <summary>
	''' Builds a batch of statements separated by blank lines, in this order: copy SOH/WIP from
	''' WMS_ProdWH, subtract movements after the cut-off, delete zero lines, set UnitCost, then set
	''' ListPrice unless cost-plus pricing is used. Returns "" on error.
	''' </summary>
	Private Shared Function GetSQL_PopulateValuations(typStockValuation As cls_WMS_StockValuation, bUseCostPlusPricing As Boolean, typConnection As IConnectionVars) As String

		Dim sSQL As String = ""
		Dim dteDate As Date
		Dim lStockTransWIPBinLocationID As Long

		Try
			With typStockValuation
				' The cut-off is the last second of the valuation day, so movements dated any time
				' on that day count as already in the valuation. For example, a valuation at 10:30
				' uses 23:59:59 of the same day.
				dteDate = New Date(.ValuationDate.Year, .ValuationDate.Month, .ValuationDate.Day, 23, 59, 59)

				'Get the Price Level ID once only
				If _lListPriceID = 0 Then
					' A price level with DiscountLevel 0 is treated as the list price level. Its
					' ID is embedded in the ListPrice update below.
					_lListPriceID = clsPriceLevel.GetPriceLevel("WHERE DiscountLevel = 0", typConnection).ID
				End If

				' Transactions posted to this warehouse bin are counted as WIP quantity instead of
				' SOH in the roll-back step.
				lStockTransWIPBinLocationID = clsWarehouse.GetWarehouse(typConnection, .WarehouseID, True, False).WIPBinLocationID

				'SOH WIP Values
				sSQL = " INSERT INTO WMS_StockValuationDetail ("
				sSQL &= " WarehouseID "
				sSQL &= ", ProductID "
				sSQL &= ", SOHQty "
				sSQL &= ", WIPQty "
				sSQL &= ", StockValuationID "
				sSQL &= " ) "
				sSQL &= " SELECT "
				sSQL &= "  WarehouseID"
				sSQL &= ", ProductID"
				sSQL &= ", SOHQty "
				sSQL &= ", WIPQty "
				sSQL &= ", " & .ID & " AS StockValuationID "
				sSQL &= " FROM WMS_ProdWH "
				sSQL &= " WHERE PrincipalID = " & .PrincipalID
				' A WarehouseID of zero or less drops the warehouse filter, so every warehouse of
				' the principal is valued.
				If .WarehouseID > 0 Then sSQL &= " AND WarehouseID = " & .WarehouseID

				sSQL &= vbNewLine & vbNewLine

				'UPDATE all Transactions from link to receipt date
				sSQL &= " UPDATE WMS_StockValuationDetail " & vbNewLine
				' Subtracting the net quantity moved after the cut-off rolls today's balance back
				' to it. For example, SOH 100 now, with +30 received and -10 issued afterwards,
				' nets 20 and leaves 80 at the cut-off.
				sSQL &= " SET SOHQty = WMS_StockValuationDetail.SOHQty - Transactions.SOHQty"
				sSQL &= " , WMS_StockValuationDetail.WIPQty = WMS_StockValuationDetail.WIPQty - Transactions.WIPQty " & vbNewLine
				sSQL &= " FROM WMS_StockValuationDetail " & vbNewLine
				sSQL &= " INNER JOIN ( " & vbNewLine
				sSQL &= " SELECT " & vbNewLine
				' Each transaction's Qty goes to WIPQty when its bin is the WIP bin, otherwise to
				' SOHQty. For example, +5 in the WIP bin and -3 elsewhere give WIPQty 5 and SOHQty
				' -3.
				If lStockTransWIPBinLocationID <> 0 Then
					sSQL &= " SUM(CASE WHEN BinLocationID = " & lStockTransWIPBinLocationID & " THEN " & vbNewLine
					sSQL &= "   0 " & vbNewLine
					sSQL &= " ELSE " & vbNewLine
					sSQL &= "   Qty " & vbNewLine
					sSQL &= " END) AS SOHQty  "

					sSQL &= ", SUM(CASE WHEN BinLocationID = " & lStockTransWIPBinLocationID & " THEN " & vbNewLine
					sSQL &= "   Qty " & vbNewLine
					sSQL &= " ELSE " & vbNewLine
					sSQL &= "   0 " & vbNewLine
					sSQL &= " END) AS WIPQty  "

				Else
					' With no WIP bin configured, all movement is charged to SOH and WIP is left
					' unchanged.
					sSQL &= " SUM(Qty) AS SOHQty " & vbNewLine
					sSQL &= ", 0 AS WIPQty "
				End If
				sSQL &= " , ProductID " & vbNewLine
				sSQL &= " , WarehouseID " & vbNewLine
				sSQL &= " FROM WMS_StockTransaction " & vbNewLine
				sSQL &= " WHERE "
				' With a stocktake, the cut-off is the highest-ID STOCKTAKE transaction for that
				' stocktake instead of a date. Only transactions with a greater ID are reversed.
				If .StocktakeID > 0 Then
					sSQL &= " WMS_StockTransaction.ID > (SELECT TOP 1 ID FROM WMS_StockTransaction WHERE TransactionType = " & CInt(StockTransType.STOCKTAKE)
					sSQL &= " AND ReferenceID = " & .StocktakeID & "ORDER BY ID DESC) "
				Else
					sSQL &= " DocumentDate > " & typConnection.dbcConnector.Date2SQL(dteDate)
				End If
				sSQL &= " AND PrincipalID = " & .PrincipalID
				If .WarehouseID > 0 Then sSQL &= " AND WarehouseID = " & .WarehouseID
				sSQL &= " GROUP BY ProductID, WarehouseID " & vbNewLine
				sSQL &= " ) AS Transactions ON Transactions.ProductID = WMS_StockValuationDetail.ProductID " & vbNewLine
				sSQL &= " AND Transactions.WarehouseID = WMS_StockValuationDetail.WarehouseID " & vbNewLine
				' Limiting the join to this valuation's lines stops the update from touching the
				' detail rows of other valuations.
				sSQL &= " AND WMS_StockValuationDetail.StockValuationID = " & .ID & vbNewLine & vbNewLine

				'DELETE zero qty records
				sSQL &= " DELETE FROM WMS_StockValuationDetail WHERE SOHQty = 0 AND WIPQty = 0 "
				sSQL &= " AND StockValuationID = " & .ID

				'Require the ability to include zero values
				If clsClientPreferences.GetClientPrefDefaultID("INCLUDE_ZERO_STOCK_PRODUCTS", typConnection) = clsYesNoVar.Yes(typConnection) Then
					Dim typNextCalendar As New cls_FMS_GL_Calendar
					Call clsGL_CalendarFunction.GetGLPeriodID(.ValuationDate, typNextCalendar, False, typConnection, eGLPeriodStatusField.InventoryStatus)
					' This filter compares TransactionDate, while the roll-back step above
					' compares DocumentDate.
					sSQL &= " AND ProductID NOT IN (SELECT DISTINCT ProductID FROM WMS_StockTransaction WHERE TransactionDate BETWEEN " & typConnection.dbcConnector.Date2SQL(typNextCalendar.PeriodStartDate) & " AND " & typConnection.dbcConnector.Date2SQL(typNextCalendar.PeriodEndDate) & ")"
				End If

				sSQL &= vbNewLine & vbNewLine
				sSQL &= " UPDATE WMS_StockValuationDetail "
				' UnitCost is the most recent ProductCost effective on or before the cut-off.
				' ISNULL gives 0 when no cost row qualifies.
				sSQL &= " SET UnitCost = ISNULL((SELECT TOP 1 CostPrice FROM [ProductCost] WHERE [ProductID] = WMS_StockValuationDetail.ProductID"
				sSQL &= " AND EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(dteDate) & " ORDER BY EffectiveDate DESC), 0)"
				sSQL &= " FROM WMS_StockValuationDetail "
				sSQL &= " WHERE WMS_StockValuationDetail.StockValuationID = " & .ID & vbNewLine

				' With cost-plus pricing the ListPrice column is not set by this batch at all.
				If Not bUseCostPlusPricing Then

					'Get List Price
					sSQL &= " UPDATE WMS_StockValuationDetail "
					sSQL &= " SET ListPrice = ISNULL((SELECT TOP 1 "
					sSQL &= "	      Price "
					sSQL &= "    FROM [ProductPriceLevel] "
					sSQL &= "    WHERE [ProductID] = WMS_StockValuationDetail.ProductID "
					sSQL &= "    AND PriceLevelID = " & _lListPriceID
					sSQL &= "    AND EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(dteDate)
					sSQL &= "    ORDER BY EffectiveDate DESC),0) "
					sSQL &= " FROM WMS_StockValuationDetail "
					sSQL &= " WHERE WMS_StockValuationDetail.StockValuationID = " & .ID & vbNewLine

				End If

			End With

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			' Clearing the text makes the callers' sSQL <> "" test fail, so a partly built batch
			' is never executed.
			sSQL = ""
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Values stock by receipt using the WMS_StockValuationBatchBin scratch table. The batch
	''' snapshots current receipt quantities per bin, product, grade, batch, dates and receipt date,
	''' then subtracts receipt-level movements dated after the valuation date. It rolls the results
	''' up into detail lines per warehouse, product and receipt date, clears the scratch table,
	''' drops zero lines and costs each line by its receipt date. Returns "" on error.
	''' </summary>
	Public Shared Function GetSQL_PopulateValuations_ByReceiptDate(typStockValuation As cls_WMS_StockValuation, typConnection As IConnectionVars) As String

		Try
			Dim strSQL As New System.Text.StringBuilder

			'SOH WIP Values
			strSQL.AppendLine("INSERT INTO WMS_StockValuationBatchBin(StockValuationID, BinLocationID, ProductID, GradeID, Serial_Batch")
			strSQL.AppendLine(", UseByDate, MfgDate, SOHQty, ReceiptDate, WarehouseID)")
			strSQL.AppendLine(" SELECT ")
			strSQL.AppendLine(typStockValuation.ID & " AS StockValuationID ")
			strSQL.AppendLine("	 , WMS_ProdWHBatchBin.BinLocationID ")
			strSQL.AppendLine("	 , WMS_ProdWHBatchBin.ProductID ")
			strSQL.AppendLine("	 , WMS_ProdWHBatchBin.GradeID ")
			strSQL.AppendLine("	 , WMS_ProdWHBatchBin.Serial_Batch ")
			strSQL.AppendLine("  , WMS_ProdWHBatchBin.UseByDate ")
			strSQL.AppendLine("  , WMS_ProdWHBatchBin.MfgDate ")
			' Several receipt rows sharing the same bin, batch, dates and receipt date are summed
			' into one scratch row.
			strSQL.AppendLine("	 , SUM(WMS_ProdWHBatchBinReceipt.SOHQty) AS SOHQty ")
			strSQL.AppendLine("  , WMS_ProdWHBatchBinReceipt.ReceiptDate ")
			strSQL.AppendLine("  , WMS_ProdWHBatchBin.WarehouseID ")
			strSQL.AppendLine(" FROM WMS_ProdWHBatchBin ")
			strSQL.AppendLine(" INNER JOIN WMS_ProdwHBatchBinReceipt ON WMS_ProdwHBatchBinReceipt.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID ")
			strSQL.AppendLine(" LEFT JOIN Product ON Product.ID = WMS_ProdWHBatchBin.ProductID ")
			strSQL.AppendLine(" WHERE WMS_ProdWHBatchBin.PrincipalID = " & typStockValuation.PrincipalID)
			If typStockValuation.WarehouseID > 0 Then
				strSQL.AppendLine(" AND WMS_ProdWHBatchBin.WarehouseID = " & typStockValuation.WarehouseID)
			End If
			strSQL.AppendLine(" GROUP BY WMS_ProdWHBatchBin.BinLocationID, WMS_ProdWHBatchBin.ProductID, WMS_ProdWHBatchBin.GradeID, WMS_ProdWHBatchBin.Serial_Batch ")
			strSQL.AppendLine("  , WMS_ProdWHBatchBin.UseByDate, WMS_ProdWHBatchBin.MfgDate, Product.SOH_UOMID, Product.Storage_UOMID, Product.DGClassID ")
			strSQL.AppendLine("  , WMS_ProdWHBatchBin.PrincipalID, Product.ProductGroupID, Product.StorageProdGroupID ")
			strSQL.AppendLine("  , WMS_ProdWHBatchBinReceipt.ReceiptDate, WMS_ProdWHBatchBin.WarehouseID ")

			strSQL.AppendLine("UPDATE WMS_StockValuationBatchBin ")
			strSQL.AppendLine("	SET SOHQty = SOHQty - ReceiptTransaction.Qty ")
			strSQL.AppendLine(" FROM WMS_StockValuationBatchBin")
			strSQL.AppendLine(" INNER JOIN (")
			strSQL.AppendLine("       SELECT SUM(WMS_ProdWHBatchBinReceiptTransaction.SOHQty) AS Qty ")
			strSQL.AppendLine("		    , WMS_StockTransaction.BinLocationID ")
			strSQL.AppendLine("		    , WMS_StockTransaction.ProductID ")
			strSQL.AppendLine("		    , WMS_StockTransaction.GradeID ")
			strSQL.AppendLine("		     , WMS_StockTransaction.Serial_Batch ")
			strSQL.AppendLine("          , WMS_StockTransaction.UseByDate ")
			strSQL.AppendLine("          , WMS_StockTransaction.MfgDate ")
			strSQL.AppendLine("          , WMS_ProdWHBatchBinReceipt.ReceiptDate ")
			strSQL.AppendLine("          , WMS_StockTransaction.PrincipalID ")
			strSQL.AppendLine("       FROM WMS_StockTransaction")
			strSQL.AppendLine("       INNER JOIN WMS_ProdWHBatchBinReceiptTransaction ON WMS_StockTransaction.ID = WMS_ProdWHBatchBinReceiptTransaction.StockTransactionID")
			strSQL.AppendLine("       INNER JOIN WMS_ProdWHBatchBinReceipt ON WMS_ProdWHBatchBinReceipt.ID = WMS_ProdWHBatchBinReceiptTransaction.ProdWHBatchBinReceiptID ")
			strSQL.AppendLine("       WHERE ")
			' Casting to Date compares whole days, so transactions on the valuation date itself
			' stay in the snapshot and only later days are reversed.
			strSQL.AppendLine("	       CAST(WMS_StockTransaction.DocumentDate AS Date) > " & typConnection.dbcConnector.Date2SQL(typStockValuation.ValuationDate))
			strSQL.AppendLine("        AND WMS_StockTransaction.PrincipalID = " & typStockValuation.PrincipalID)
			If typStockValuation.WarehouseID > 0 Then
				strSQL.AppendLine("    AND WMS_StockTransaction.WarehouseID = " & typStockValuation.WarehouseID)
			End If
			strSQL.AppendLine("       GROUP BY ")
			strSQL.AppendLine("		     WMS_StockTransaction.BinLocationID ")
			strSQL.AppendLine("		   , WMS_StockTransaction.ProductID ")
			strSQL.AppendLine("		   , WMS_StockTransaction.GradeID ")
			strSQL.AppendLine("	 	   , WMS_StockTransaction.Serial_Batch ")
			strSQL.AppendLine("        , WMS_StockTransaction.UseByDate ")
			strSQL.AppendLine("        , WMS_StockTransaction.MfgDate ")
			strSQL.AppendLine("        , WMS_ProdWHBatchBinReceipt.ReceiptDate ")
			strSQL.AppendLine("        , WMS_StockTransaction.PrincipalID ")
			strSQL.AppendLine("	) AS ReceiptTransaction ON ")
			strSQL.AppendLine("		ReceiptTransaction.BinLocationID = WMS_StockValuationBatchBin.BinLocationID")
			strSQL.AppendLine("		AND ReceiptTransaction.ProductID = WMS_StockValuationBatchBin.ProductID")
			strSQL.AppendLine("		AND ReceiptTransaction.GradeID = WMS_StockValuationBatchBin.GradeID")
			strSQL.AppendLine("		AND ReceiptTransaction.Serial_Batch = WMS_StockValuationBatchBin.Serial_Batch")
			' SQL never treats NULL = NULL as true, so both sides map NULL to the same sentinel
			' date and rows without these dates can still match.
			strSQL.AppendLine("     AND ISNULL(ReceiptTransaction.UseByDate, '1900-01-01') = ISNULL(WMS_StockValuationBatchBin.UseByDate, '1900-01-01') ")
			strSQL.AppendLine("     AND ISNULL(ReceiptTransaction.MfgDate, '1900-01-01') = ISNULL(WMS_StockValuationBatchBin.MfgDate, '1900-01-01') ")
			strSQL.AppendLine("     AND ISNULL(ReceiptTransaction.ReceiptDate, '1900-01-01') = ISNULL(WMS_StockValuationBatchBin.ReceiptDate, '1900-01-01')")
			strSQL.AppendLine("     AND ReceiptTransaction.PrincipalID = " & typStockValuation.PrincipalID)
			strSQL.AppendLine(" WHERE StockValuationID = " & typStockValuation.ID)

			strSQL.AppendLine(" INSERT INTO WMS_StockValuationDetail (")
			strSQL.AppendLine("  WarehouseID ")
			strSQL.AppendLine(", ProductID ")
			strSQL.AppendLine(", SOHQty ")
			strSQL.AppendLine(", StockValuationID ")
			strSQL.AppendLine(", ReceiptDate ")
			strSQL.AppendLine(" ) ")
			strSQL.AppendLine(" SELECT ")
			strSQL.AppendLine("  WarehouseID")
			strSQL.AppendLine(", ProductID")
			' Bins, grades and batches collapse here, so each detail line keeps only warehouse,
			' product and receipt date. For example, two bins holding 4 and 6 of one product
			' received on the same day make one line of 10.
			strSQL.AppendLine(", SUM(SOHQty) AS SOHQty ")
			strSQL.AppendLine(", StockValuationID ")
			strSQL.AppendLine(", ReceiptDate ")
			strSQL.AppendLine(" FROM WMS_StockValuationBatchBin ")
			strSQL.AppendLine(" WHERE WMS_StockValuationBatchBin.StockValuationID = " & typStockValuation.ID)
			strSQL.AppendLine(" GROUP BY WarehouseID, ProductID, ReceiptDate, StockValuationID")
			strSQL.AppendLine(vbNewLine)

			' This statement has no WHERE clause and clears the whole scratch table once its rows
			' have been rolled into detail lines.
			strSQL.AppendLine("DELETE FROM WMS_StockValuationBatchBin")

			'Delete zero qty records
			strSQL.AppendLine("DELETE FROM WMS_StockValuationDetail WHERE SOHQty = 0 AND WIPQty = 0 ")
			strSQL.AppendLine(" AND StockValuationID = " & typStockValuation.ID)

			strSQL.AppendLine(" UPDATE WMS_StockValuationDetail ")
			strSQL.AppendLine(" SET UnitCost = ISNULL((SELECT TOP 1 CostPrice FROM [ProductCost] WHERE [ProductID] = WMS_StockValuationDetail.ProductID")
			' Cost is taken as of each line's own receipt date. A line with no ReceiptDate falls
			' back to the valuation date.
			strSQL.AppendLine(" AND EffectiveDate <= ISNULL(ReceiptDate, " & typConnection.dbcConnector.Date2SQL(typStockValuation.ValuationDate) & ") ORDER BY EffectiveDate DESC), 0)")
			strSQL.AppendLine(" FROM WMS_StockValuationDetail ")
			strSQL.AppendLine(" WHERE WMS_StockValuationDetail.StockValuationID = " & typStockValuation.ID)

			Return strSQL.ToString

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Builds an empty in-memory table named "Table" with ID, reference and quantity/cost/price
	''' columns for a valuation summary, and returns a DataView over it. Returns Nothing if
	''' construction throws.
	''' </summary>
	Public Shared Function InitialiseSummaryDataView(typConnection As IConnectionVars) As DataView
		'Declarations
		Dim dtsWMS_StockValuation As System.Data.DataSet
		Dim dtbWMS_StockValuation As System.Data.DataTable
		Dim dtcWMS_StockValuation As System.Data.DataColumn

		Try

			' Create a new dataset to house the columns 
			dtsWMS_StockValuation = New System.Data.DataSet

			' Create the base of the table
			dtbWMS_StockValuation = New System.Data.DataTable("Table")

			' ID
			dtcWMS_StockValuation = New System.Data.DataColumn("ID",
				GetType(System.Int64))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' ReferenceID
			dtcWMS_StockValuation = New System.Data.DataColumn("ReferenceID",
			 GetType(System.Int64))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' ReferenceCode
			dtcWMS_StockValuation = New System.Data.DataColumn("ReferenceCode",
			 GetType(System.String))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' ReferenceDesc
			dtcWMS_StockValuation = New System.Data.DataColumn("ReferenceDesc",
			 GetType(System.String))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' SOHQty
			dtcWMS_StockValuation = New System.Data.DataColumn("SOHQty",
			 GetType(System.Decimal))
			' The quantity, cost and price columns are all Decimal, while ID and ReferenceID are
			' Int64.
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' WIPQty
			dtcWMS_StockValuation = New System.Data.DataColumn("WIPQty",
			 GetType(System.Decimal))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' TotalQty
			dtcWMS_StockValuation = New System.Data.DataColumn("TotalQty",
			 GetType(System.Decimal))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' UnitCost
			dtcWMS_StockValuation = New System.Data.DataColumn("UnitCost",
			 GetType(System.Decimal))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' SOHCost
			dtcWMS_StockValuation = New System.Data.DataColumn("SOHCost",
			 GetType(System.Decimal))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' WIPCost
			dtcWMS_StockValuation = New System.Data.DataColumn("WIPCost",
			 GetType(System.Decimal))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' TotalCost
			dtcWMS_StockValuation = New System.Data.DataColumn("TotalCost",
			 GetType(System.Decimal))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' TotalPrice
			dtcWMS_StockValuation = New System.Data.DataColumn("TotalPrice",
			 GetType(System.Decimal))
			dtbWMS_StockValuation.Columns.Add(dtcWMS_StockValuation)

			' The table is added to the dataset before SetDefault receives the dataset, so its
			' columns are included in that call.
			dtsWMS_StockValuation.Tables.Add(dtbWMS_StockValuation)

			' Set any defaults in the dataset
			Call gcmlFunction.SetDefault(dtsWMS_StockValuation, "")

			' Now for the dataview
			Return New System.Data.DataView(dtbWMS_StockValuation)

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return Nothing

	End Function
End Class
