' Maps MFG_PickJobBatchBin rows between the database and cls_MFG_PickJobBatchBin objects, and
' builds the SQL that reads, inserts, updates and releases them. GetMFG_PickJobBatchBin runs the
' select from GetSQL_MFG_PickJobBatchBin. It then rewrites each row's AvailQty so that rows
' sharing one stock record (ProdWHBatchBinID) show the free stock plus what this pick job already
' holds, converted to each line's unit of measure. SavePickJobBatchBins inserts rows one by one
' and writes the new identity back. GetSQL_UpdateReservations sets each row's base SOHQuantity,
' which GetSQL_RollbackReservations later subtracts from ReservedQty. Failures go to
' typConnection.chlHandler.Err_Handler instead of being thrown, and the SQL builders return an
' EXEC LogCriticalError statement in place of the failed SQL.
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.BusinessLogic
Imports LANTAVIA.Entities

Public Class clsPickJobBatchBin

#Region "Populate the structure"
	''' <summary>
	''' Copies row iRow of the view into a new object, which is always returned. If the view or its
	''' table is missing, or iRow is past the last row, the object keeps its default values.
	''' </summary>
	Public Shared Function Populate_MFG_PickJobBatchBin(
		ByVal dtvView As System.Data.DataView, 
		ByVal typConnection As IConnectionVars,  
		Optional iRow As Int32 = 0
	) As cls_MFG_PickJobBatchBin
		Dim typMFG_PickJobBatchBin As cls_MFG_PickJobBatchBin = New cls_MFG_PickJobBatchBin()
  
		Try
			If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
			Else
				' An out-of-range iRow is not reported as an error; the caller just gets an empty
				' object.
				If dtvView.Count > iRow Then
					With dtvView(iRow)

						'Client view - populate business class from dataview
						typMFG_PickJobBatchBin.ID=CLng(.Item("ID"))
						typMFG_PickJobBatchBin.PickJobID=CLng(.Item("PickJobID"))
						typMFG_PickJobBatchBin.PickJobLineID=CLng(.Item("PickJobLineID"))
						'MASTER IN THE BUSINRESS CLASS
						typMFG_PickJobBatchBin.ProductID=CLng(.Item("ProductID"))
						' SerialBatch goes through ToString, so a NULL becomes an empty string
						' instead of failing.
						typMFG_PickJobBatchBin.SerialBatch=.Item("SerialBatch").ToString
						typMFG_PickJobBatchBin.GradeID=CLng(.Item("GradeID"))
						' Only the two dates are checked for DBNull. A NULL in any CLng or CDbl
						' column throws, and the catch returns the object with only the fields set
						' before that column.
						If Not IsDBNull(.Item("UseByDate")) Then
							typMFG_PickJobBatchBin.UseByDate=CDate(.Item("UseByDate"))
						End If
						If Not IsDBNull(.Item("MfgDate")) Then
							typMFG_PickJobBatchBin.MfgDate=CDate(.Item("MfgDate"))
						End If
						'MASTER IN THE BUSINRESS CLASS
						typMFG_PickJobBatchBin.BinLocationID=CLng(.Item("BinLocationID"))
						typMFG_PickJobBatchBin.Quantity=CDbl(.Item("Quantity"))
						typMFG_PickJobBatchBin.SOHQuantity=CDbl(.Item("SOHQuantity"))
						typMFG_PickJobBatchBin.ProdWHBatchBinID=CLng(.Item("ProdWHBatchBinID"))

					End With
				End If
			End If
		Catch exError As Exception
			'Call error handler, because an unexpected error occurred.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
		End Try

		Return typMFG_PickJobBatchBin
	End Function

#End Region

#Region "Common Functions"
	'Function written to cater for Add function under the BO interface
	Public Shared Function GetSQL_Insert_MFG_PickJobBatchBin(typMFG_PickJobBatchBin As cls_MFG_PickJobBatchBin, ByVal typConnection As IConnectionVars) As String
		Dim l_typMFG_PickJobBatchBin As cls_MFG_PickJobBatchBin
		Dim sSQLCommand As String = ""

		Try
			l_typMFG_PickJobBatchBin = typMFG_PickJobBatchBin
			With l_typMFG_PickJobBatchBin
				' ID is left out of the column list; the database assigns it, and
				' SavePickJobBatchBins reads it back through Identity().
				sSQLCommand = " INSERT INTO [MFG_PickJobBatchBin] "
				sSQLCommand += " ( "
				sSQLCommand += "  [PickJobID] " 
				sSQLCommand += ", [PickJobLineID] " 
				sSQLCommand += ", [ProductID] " 
				sSQLCommand += ", [SerialBatch] " 
				sSQLCommand += ", [GradeID] " 
				sSQLCommand += ", [UseByDate] " 
				sSQLCommand += ", [MfgDate] " 
				sSQLCommand += ", [BinLocationID] " 
				sSQLCommand += ", [Quantity] " 
				sSQLCommand += ", [SOHQuantity] " 
				sSQLCommand += ", [ProdWHBatchBinID] " 
				sSQLCommand += " ) "
				sSQLCommand += " VALUES "
				sSQLCommand += " ( "
				sSQLCommand += "  " & .PickJobID 
				sSQLCommand += ", " & .PickJobLineID 
				sSQLCommand += ", " & .ProductID 
				' Text and dates go through the connector's SQL formatters. Numeric fields are
				' concatenated, the quantities in invariant culture.
				sSQLCommand += ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
				sSQLCommand += ", " & .GradeID 
				sSQLCommand += ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
				sSQLCommand += ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
				sSQLCommand += ", " & .BinLocationID 
				' In a culture with comma decimals, 2.5 would otherwise render as "2,5" and add an
				' extra value to the VALUES list.
				sSQLCommand += ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQLCommand += ", " & .SOHQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQLCommand += ", " & .ProdWHBatchBinID 
				sSQLCommand += " ) "
			End With
		Catch exError As Exception
			' Replacing the whole string means a caller that executes the result logs the failure
			' instead of running a half-built INSERT.
			sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			'Call error handler, because an unexpected error occurred.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
		End Try

		Return sSQLCommand
	End Function

	'Function Written to cater for Update and Delete functions under the BO interface
	Public Shared Function GetSQL_Update_MFG_PickJobBatchBin(typMFG_PickJobBatchBin As cls_MFG_PickJobBatchBin, ByVal typConnection As IConnectionVars) As String
		Dim l_typMFG_PickJobBatchBin As cls_MFG_PickJobBatchBin
		Dim sSQLCommand As String = ""

		Try
			l_typMFG_PickJobBatchBin = typMFG_PickJobBatchBin
			With l_typMFG_PickJobBatchBin
				' Every column is overwritten and the row is chosen only by ID, so the object must
				' carry the ID from an earlier load or insert.
				sSQLCommand = " UPDATE [MFG_PickJobBatchBin] "
				sSQLCommand += " SET "
				sSQLCommand += "  [PickJobID] = " & .PickJobID 
				sSQLCommand += ", [PickJobLineID] = " & .PickJobLineID 
				sSQLCommand += ", [ProductID] = " & .ProductID 
				sSQLCommand += ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
				sSQLCommand += ", [GradeID] = " & .GradeID 
				sSQLCommand += ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
				sSQLCommand += ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
				sSQLCommand += ", [BinLocationID] = " & .BinLocationID 
				sSQLCommand += ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQLCommand += ", [SOHQuantity] = " & .SOHQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQLCommand += ", [ProdWHBatchBinID] = " & .ProdWHBatchBinID 
				sSQLCommand += " WHERE "
				sSQLCommand += " [ID] "
				sSQLCommand += " = "
				sSQLCommand &= .ID 
			End With
		Catch exError As Exception
			sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			'Call error handler, because an unexpected error occurred.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
		End Try

		Return sSQLCommand
	End Function

	'SQL Function written for GetMFG_PickJobBatchBin
	Public Shared Function GetSQL_MFG_PickJobBatchBin(
		ByVal lPickJobID As Int64,
		ByVal lStatusID As Int64,
		ByVal typConnection As IConnectionVars
	) As String
		Dim sSQLCommand As String = ""

		Try

			' Builds the read used by GetMFG_PickJobBatchBin. The extra columns PrevReservedQty,
			' AvailQty and ProductUOMID are the inputs to the AvailQty rewrite done there.
			sSQLCommand = " SELECT "
			sSQLCommand += "  [MFG_PickJobBatchBin].[ID] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[PickJobID] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[PickJobLineID] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[ProductID] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[SerialBatch] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[GradeID] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[UseByDate] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[MfgDate] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[BinLocationID] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[Quantity] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[SOHQuantity] " 
			sSQLCommand += ", [MFG_PickJobBatchBin].[ProdWHBatchBinID] " 
			'If(when picklist is printed or a move to reserve, reserve the SOHQuantity and don't change it) copy SOHQuantity to PrevReservedQty (we'll add this to the available quantity so it can be released in our logic)
			If lStatusID = clsPickJobStatusVar.GetValue(ePickJobStatus.PrintSaveDone, typConnection, LANTAVIA.Enums.ReturnTypes.ID) Then
				sSQLCommand += ", [MFG_PickJobBatchBin].[SOHQuantity] AS PrevReservedQty "
			Else
				' Typed as a decimal so the column has the same numeric shape in both branches
				' when it is added to a Decimal total later.
				sSQLCommand += ", CAST(0 AS Decimal(18,6)) AS PrevReservedQty "
			End If
			'(copy the prodwhbatchbinid into orig field so we can compare it later)
			sSQLCommand += ", [MFG_PickJobBatchBin].[ProdWHBatchBinID] AS [OrigProdWHBatchBinID] "
			' The four ML fields rely on the BinLocation and Grade ML joins below, which are
			' filtered to the current language.
			sSQLCommand += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode") 
			sSQLCommand += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc") 
			sSQLCommand += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_Grade", "P_Grade_ML", "GradeCode") 
			sSQLCommand += "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_Grade", "P_Grade_ML", "GradeDesc") 
			' Bin location data comes through the stock record, not the row's own BinLocationID,
			' and is NULL when ProdWHBatchBinID matches no stock record.
			sSQLCommand += ", [WMS_BinLocation].[ID] AS [BinLocationID] "
			' Free stock across all reservations of every pick job; GetMFG_PickJobBatchBin
			' replaces this with a per-line figure.
			sSQLCommand += ", [WMS_ProdWHBatchBin].[SOHQty] - [WMS_ProdWHBatchBin].[ReservedQty] AS [AvailQty] "
			sSQLCommand += ", [WMS_ProdWHBatchBin].[LastReceiptDate] "
			sSQLCommand += ", [MFG_PickJobLine].[ProductUOMID] "
			sSQLCommand += " FROM [MFG_PickJobBatchBin] "
			sSQLCommand += " LEFT JOIN MFG_PickJobLine ON MFG_PickJobLine.ID = MFG_PickJobBatchBin.PickJobLineID "
			sSQLCommand += " LEFT JOIN [Param] AS [P_Grade] ON [P_Grade].[ID] = [MFG_PickJobBatchBin].[GradeID] "
			sSQLCommand += " LEFT JOIN [Param_ML] AS [P_Grade_ML] ON [P_Grade_ML].[ParamID] = [P_Grade].[ID] "
			' The language test sits in the join condition rather than in WHERE, so a grade with
			' no translation still keeps its row, with NULL text.
			sSQLCommand += " AND [P_Grade_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
			sSQLCommand += " LEFT JOIN [WMS_ProdWHBatchBin] ON [WMS_ProdWHBatchBin].[ID] = [MFG_PickJobBatchBin].[ProdWHBatchBinID] "
			sSQLCommand += " LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [WMS_ProdWHBatchBin].[BinLocationID] "
			sSQLCommand += " LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = "
			sSQLCommand += " [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
			sSQLCommand += "WHERE MFG_PickJobBatchBin.PickJobID = " & lPickJobID
			' Rows come back in ID order, which is insertion order for an identity key.
			sSQLCommand += "ORDER BY MFG_PickJobBatchBin.ID "

		Catch exError As Exception
			sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			'Call error handler, because an unexpected error occurred.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
		End Try

		Return sSQLCommand
	End Function

	'clear any reservations for any lines that have been picked
	Public Shared Function GetSQL_RollbackReservations(
		ByVal lPickJobID As Int64, 
		ByVal bDoNotDelete As Boolean,
		ByVal typConnection As IConnectionVars
	) As String
		' Releases this pick job's holds on stock. The derived table sums SOHQuantity per stock
		' record, so each WMS_ProdWHBatchBin row is reduced once by the job's total. For example,
		' two rows of 3 and 5 on the same record lower ReservedQty by 8; without the grouping, the
		' joined UPDATE would apply only one of them.
		Dim sSQLCommand As String = ""

		Try
			sSQLCommand += "           UPDATE " & vbNewLine
			sSQLCommand += "              [WMS_ProdWHBatchBin] " & vbNewLine
			sSQLCommand += "           SET " & vbNewLine
			sSQLCommand += "              [ReservedQty] = [ReservedQty] - [MFG_PickJobBatchBin].[SOHQuantity] " & vbNewLine
			sSQLCommand += "           FROM " & vbNewLine
			sSQLCommand += "            ( " & vbNewLine
			sSQLCommand += "               [WMS_ProdWHBatchBin] " & vbNewLine
			sSQLCommand += "             	INNER JOIN " & vbNewLine
			sSQLCommand += "                  ( SELECT " & vbNewLine
			sSQLCommand += "                      SUM([MFG_PickJobBatchBin].[SOHQuantity]) as SOHQuantity, " & vbNewLine
			sSQLCommand += "                      [MFG_PickJobBatchBin].[ProdWHBatchBinID] " & vbNewLine
			sSQLCommand += "                    FROM " & vbNewLine
			sSQLCommand += "                       [MFG_PickJobBatchBin] " & vbNewLine
			' Rows with no stock record (ProdWHBatchBinID 0 or below) are left out of the
			' subtraction.
			sSQLCommand += "             	     WHERE  [MFG_PickJobBatchBin].[PickJobID] = " & lPickJobID & " AND ProdWHBatchBinID > 0 " & vbNewLine
			sSQLCommand += "             	     GROUP BY [ProdWHBatchBinID] " & vbNewLine
			sSQLCommand += "             	   ) AS MFG_PickJobBatchBin " & vbNewLine
			sSQLCommand += "              	   ON " & vbNewLine
			sSQLCommand += "              	   ( " & vbNewLine
			sSQLCommand += "                      [WMS_ProdWHBatchBin].[ID] = [MFG_PickJobBatchBin].[ProdWHBatchBinID] " & vbNewLine
			sSQLCommand += "                  ) " & vbNewLine
			sSQLCommand += "            ) " & vbNewLine
			' The DELETE is appended after the UPDATE because the UPDATE reads these rows.
			' Deleting first would leave nothing to subtract. bDoNotDelete keeps the rows while
			' still releasing their reservations.
			If Not bDoNotDelete Then
				sSQLCommand += " DELETE FROM [MFG_PickJobBatchBin] WHERE [PickJobID] = " & lPickJobID & vbNewLine
			End If
		Catch exError As Exception
			sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			'Call error handler, because an unexpected error occurred.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
		End Try

		Return sSQLCommand
	End Function

#End Region

#Region "Get the recordset"

	''' <summary>
	''' Returns the job's rows with AvailQty recalculated per stock record. On an Error result the
	''' dataset from GetDataSet is returned as is; on an empty result SetDefault is applied and no
	''' recalculation is done.
	''' </summary>
	Public Shared Function GetMFG_PickJobBatchBin(
		ByVal lPickJobID As Int64,
		ByVal lStatusID As Int64,
		typConnection As IConnectionVars
	) As System.Data.DataSet
		Dim rsData As System.Data.DataSet = Nothing
		Dim sSQL As String = ""

		Try
			'Get ALL the records
			sSQL = GetSQL_MFG_PickJobBatchBin(lPickJobID, lStatusID, typConnection)

			Dim dsData As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL, )
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
				Case LANTAVIA.Enums.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
				Case LANTAVIA.Enums.TrueFalseErrorType.True
					gcmlFunction.SetDefault(dsData, "")
				Case Else
					'======================================================================================================
					'now re-sort the records in ProdWHBatchBinID, so we can add up all the available 
					'		quantity for each ProdWHBatchBinID (+ previously reserved qty for this picklist)
					'	then convert from the stock on hand uom to each line's uom
					'======================================================================================================
					Dim dtvPickJobLines As System.Data.DataView
					Dim dtvPickJobBatchBins As System.Data.DataView
					' Two views share one table. dtvPickJobBatchBins is sorted by ProdWHBatchBinID
					' so each stock record is met as one run. dtvPickJobLines is later filtered to
					' one record and sorted by ProductUOMID, so lines with the same unit sit
					' together.
					dtvPickJobLines = New DataView(dsData.Tables(0))
					dtvPickJobLines.Sort = "ProductUOMID"
					dtvPickJobBatchBins = New DataView(dsData.Tables(0))
					dtvPickJobBatchBins.Sort = "ProdWHBatchBinID"
					'=========================================================================================================
					Dim lCurrentProdWHBinID As Int64 = 0
					Dim lPrevProdWHBinID As Int64 = 0
					Dim newAvailQty As Decimal
					Dim convAvailQty As Decimal
					Dim lPrevUOMID As Int64
					Dim r As Int32
					Dim l As Int32
					' Worked case: a stock record with AvailQty 10 is shared by two rows holding
					' PrevReservedQty 4 and 6, so the total is 20. Each row then gets 20 converted
					' into its own unit. PrevReservedQty is non-zero only when the status was
					' PrintSaveDone.
					For r = 0 To dtvPickJobBatchBins.Count - 1
						With dtvPickJobBatchBins(r)
							lCurrentProdWHBinID = .Item("ProdWHBatchBinID")
							' Processing happens only on the first row of each ProdWHBatchBinID
							' run. lPrevProdWHBinID starts at 0, so rows with ProdWHBatchBinID 0
							' are never recalculated and keep the AvailQty from the query.
							If lCurrentProdWHBinID <> lPrevProdWHBinID Then 
								lPrevProdWHBinID = lCurrentProdWHBinID
								'lines with this product / warehouse / batchID / binID
								dtvPickJobLines.RowFilter = "ProdWHBatchBinID = " & lCurrentProdWHBinID
								newAvailQty = gcmlFunction.GetValue(.Item("AvailQty").ToString(), 6)
								'add the available qty to this total accumulated sum of previous suggested qty
								For l = 0 To dtvPickJobLines.Count - 1
									newAvailQty += dtvPickJobLines.Item(l).Item("PrevReservedQty")
								Next
								' The reset makes the first line of each stock record trigger a
								' conversion. Later lines with the same unit reuse convAvailQty,
								' which the ProductUOMID sort makes adjacent.
								lPrevUOMID = 0
								For l = 0 To dtvPickJobLines.Count - 1
									If lPrevUOMID <> dtvPickJobLines.Item(l).Item("ProductUOMID") Then
										lPrevUOMID = dtvPickJobLines.Item(l).Item("ProductUOMID")
										'convert the adjusted available qty from stock on hand uom to this line's uom
										convAvailQty = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lPrevUOMID, newAvailQty, typConnection)	
									End If
									' Writing through the filtered view changes the shared table
									' row. AvailQty is not a sort or filter column, so neither
									' view reorders during the loops.
									dtvPickJobLines.Item(l).Item("AvailQty") = convAvailQty
								Next
							End If
						End With
					Next
					'(ensure this recordset cannot be updated)
					dsData.AcceptChanges()
					gcmlFunction.SetDefault(dsData, "")
			End Select
			' The dataset is handed back in every non-exception case, including after an Error
			' result.
			rsData = dsData
		'--------------------------------------------------------------------------------------
		Catch exError As Exception
			'Call error handler, because an unexpected error occurred.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
		End Try

		Return rsData
	End Function

#End Region

#Region "Update the recordset"
''' <summary>
''' An empty list returns True without touching the database. Each object gets its own
''' ExecTransaction call, and the loop stops at the first failure without undoing earlier inserts.
''' The return value reflects the last insert attempted.
''' </summary>
Public Shared Function SavePickJobBatchBins(
	typBatchBins As List(Of cls_MFG_PickJobBatchBin),
	typConnection As IConnectionVars
) As Boolean
	Dim bReturn As Boolean
	Dim sSQL As String = ""

	Try
		If typBatchBins.Count = 0 Then
			Return True
		End If
		Dim i As Int32
		For i = 0 To typBatchBins.Count-1
			sSQL = GetSQL_Insert_MFG_PickJobBatchBin(typBatchBins(i), typConnection) & vbNewLine
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
			If Not bReturn Then Exit For
			' Identity() is read right after each insert so the ID matches that row; it is written
			' into the caller's objects.
			typBatchBins(i).ID = typConnection.dbcConnector.Identity()
			If Not bReturn Then Exit For
		Next
	Catch exError As Exception
		'Call error handler, because an unexpected error occurred.
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
		bReturn = False
	End Try
	Return bReturn
End Function

	'generate SQL to update the ProdWHBatchBin
	Public Shared Function GetSQL_UpdateReservations(typPickJobLine As cls_MFG_PickJobLine, typConnection As IConnectionVars) As String
		' For each batch bin line, the Quantity in the line's unit is scaled by _UOMConvQty into
		' the stock-on-hand unit. For example, Quantity 2 with _UOMConvQty 12 gives 24. That value
		' is stored in SOHQuantity and passed to GetSQL_IncreaseAmounts for the line's stock
		' record. GetSQL_RollbackReservations later subtracts this same SOHQuantity, so rows saved
		' before this runs carry a SOHQuantity that doesn't include it.
		Dim sSQL As String = ""
		Try
			Dim i As Int32
			Dim lProdWHBatchBinID As Int64
			Dim dUOMQuantity As Decimal
			Dim dBaseQuantity As Decimal
			With typPickJobLine
				For i = 0 To .BatchBinLines.Count -1
				With .BatchBinLines(i)
					lProdWHBatchBinID = .ProdWHBatchBinID
					' The multiplication is done in Decimal to avoid Double rounding; it is
					' converted back to Double only for storage and the SQL call.
					dUOMQuantity = CDec(.Quantity)
					dBaseQuantity = dUOMQuantity * typPickJobLine._UOMConvQty
					.SOHQuantity = CDbl(dBaseQuantity)
					sSQL += clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(CDbl(dBaseQuantity), 0, lProdWHBatchBinID, typConnection)
				End With
				Next
			End With 
		Catch exError As Exception
			' Any SQL already appended for earlier lines is discarded, so the caller gets only the
			' log statement.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			'Call error handler, because an unexpected error occurred.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
		End Try
		Return sSQL
	End Function 
#End Region

End Class
