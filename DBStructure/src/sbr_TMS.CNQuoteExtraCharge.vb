' Builds and reads the SQL for the extra charge lines of a consignment quote, converting between
' database rows and the consignment's ExtraChargeLines array. On the read path,
' GetCNQuoteExtraCharges runs the SELECT from GetSQL_TMS_CNQuoteExtraCharge, falls back to the
' empty schema from InitialiseCNQuoteExtraChargesDataset on a database error, and hands the rows
' to PopulateExtraChargeLines, which maps each one through Populate_TMS_CNQuoteExtraCharge. On the
' save path, SaveCNQuoteExtraChargeLines returns a DELETE followed by one INSERT per line, and the
' caller must bind @ConsignmentID before running it. Errors go to chlHandler.Err_Handler, and the
' function then returns an empty or default result instead of throwing.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports CommonLibrary

Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Imports LANTAVIA.Entities

''' <summary>
''' Every member is Shared and the class holds no state, so all data arrives through the consignment
''' object, the dataset and the connection arguments.
''' </summary>
Public Class clsCNQuoteExtraCharge

	''' <summary>
	''' Generates the SQL to save quote extra charges
	''' </summary>
	Public Shared Function SaveCNQuoteExtraChargeLines(
		ByVal typConsignment As cls_TMS_Consignment,
		ByVal typConnection As IConnectionVars
	) As String

		Try

			Dim sSQL As String = ""

			' A Nothing array yields no SQL, so existing rows survive. An empty array on a saved
			' consignment yields only the DELETE, which clears every line.
			If IsNothing(typConsignment.ExtraChargeLines) Then Return ""

			' A zero or negative ID has no stored lines to remove, so only the INSERTs are
			' produced.
			If typConsignment.ID > 0 Then
				' Deleting first makes a resave replace the full set of lines instead of adding
				' duplicates. For example, ID 42 with two lines gives one DELETE and two INSERTs.
				sSQL &= " DELETE FROM TMS_CNQuoteExtraCharge WHERE ConsignmentID = " & typConsignment.ID & vbNewLine
			End If

			For i As Integer = 0 To typConsignment.ExtraChargeLines.Length - 1
				sSQL &= GetSQL_Insert_TMS_CNQuoteExtraCharge(typConsignment.ExtraChargeLines(i), typConnection) & vbNewLine
			Next

			Return sSQL

		Catch ex As Exception
			' Any partly built batch is discarded, and the caller receives an empty string from
			' the Return below.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return ""

	End Function

	''' <summary>
	''' Fills the consignment's extra charge lines from the supplied dataset.
	''' </summary>
	Public Shared Function PopulateExtraChargeLines(
		ByVal dtsDataset As DataSet,
		ByVal typTMS_Consignment As cls_TMS_Consignment,
		ByVal typConnection As IConnectionVars
	) As Boolean

		Try
			Dim lRow As Integer
			' The array is reset first, so lines from an earlier load never remain and callers get
			' an empty array rather than Nothing.
			typTMS_Consignment.ExtraChargeLines = New cls_TMS_ConsignmentExtraCharges() {}
			With dtsDataset
				' A dataset with no table or no rows counts as a successful load of zero lines.
				If .Tables.Count < 1 Then Return True
				If .Tables(0).Rows.Count = 0 Then Return True

				For Each mRow As DataRow In dtsDataset.Tables(0).Rows

					' lRow is both the dataset row that is read and the array slot that is filled,
					' and it advances only when a line is kept.
					Dim typLine As cls_TMS_ConsignmentExtraCharges = Populate_TMS_CNQuoteExtraCharge(dtsDataset, typConnection, lRow)

					' A row is kept if it has a positive ID or ChargeID, so the all-zero object
					' returned by a failed or empty read is dropped.
					If typLine.ID > 0 OrElse typLine.ChargeID > 0 Then
						' The new upper bound equals the old length, so the array grows by one.
						' For example, length 2 becomes 3 elements, and index 2 equals lRow.
						ReDim Preserve typTMS_Consignment.ExtraChargeLines(typTMS_Consignment.ExtraChargeLines.Length)
						typTMS_Consignment.ExtraChargeLines(lRow) = typLine
						lRow = lRow + 1
					End If

				Next

				' Commits pending changes, including any made by SetDefault in the caller, so
				' later grid edits are tracked against the loaded state.
				dtsDataset.AcceptChanges()

			End With

			Return True

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' False is returned only when an exception was raised.
		Return False

	End Function

	''' <summary>
	''' Populates a Dataset object with Quote ExtraCharges.
	''' 
	''' * GenerateMLFieldStatement call is for the ExtraCharge table, which is
	''' a multi-lingual TMS setup table.
	''' </summary>
	''' <returns>Dataset</returns>
	Public Shared Function GetCNQuoteExtraCharges(ByVal typTMS_Consignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As DataSet

		Dim sSQL As String = ""

		Try

			' The filter is the consignment ID as a number, so an unsaved consignment with ID 0
			' selects rows whose ConsignmentID is 0.
			sSQL = GetSQL_TMS_CNQuoteExtraCharge(typConnection, " WHERE ConsignmentID = " & typTMS_Consignment.ID)

			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			' Only DB_ERROR is replaced. A query that succeeds with no rows keeps its own dataset.
			If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.DB_ERROR Then
				'Create an empty dataSet
				dtsDataset = InitialiseCNQuoteExtraChargesDataset(typConnection)
				' The error is reported after the fallback dataset exists, so the caller still
				' gets columns to bind.
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

			gcmlFunction.SetDefault(dtsDataset, "")

			' The Boolean result is not checked. Filling ExtraChargeLines is a side effect, and
			' the dataset is returned for display.
			PopulateExtraChargeLines(dtsDataset, typTMS_Consignment, typConnection)

			Return dtsDataset

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			' The exception path returns a DataSet with no tables, unlike the DB_ERROR path, which
			' returns the full column schema.
			GetCNQuoteExtraCharges = New DataSet
		End Try

	End Function

	''' <summary>
	''' Adds columns to dataset so it can be used on the grid and save data.
	''' </summary>
	Public Shared Function InitialiseCNQuoteExtraChargesDataset(ByVal typConnection As IConnectionVars) As DataSet

		Try

			Dim datasetCharges As DataSet
			'Create an empty dataSet
			datasetCharges = New DataSet
			' The table is named "Table", the name a data adapter gives the first table it fills,
			' so code indexing Tables(0) treats both datasets alike.
			datasetCharges.Tables.Add(New DataTable("Table"))

			' The column names and order match the SELECT output, including Code and ApplyFuelLevy
			' from the joined ExtraCharge table, so Populate_TMS_CNQuoteExtraCharge can read
			' either dataset.
			datasetCharges.Tables(0).Columns.Add(New DataColumn("ID", GetType(Long)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("ConsignmentID", GetType(Long)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("ChargeID", GetType(Long)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("Description", GetType(String)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("Priority", GetType(Integer)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("Quantity", GetType(Double)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("FixedAmount", GetType(Double)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("Rate", GetType(Double)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("TaxID", GetType(Long)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("TaxAmount", GetType(Double)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("Total", GetType(Double)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("Comment", GetType(String)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("Override", GetType(Integer)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("ApplyFuelLevy", GetType(Integer)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("Code", GetType(String)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("GLAccountID", GetType(Long)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("AutoPopulated", GetType(Integer)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("AutoPopulatedByContext", GetType(Integer)))
			datasetCharges.Tables(0).Columns.Add(New DataColumn("AutoPopulatedLinkID", GetType(Long)))

			Return datasetCharges

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			' Nothing is returned on failure, so callers that use the result as a dataset depend
			' on this never failing.
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Populate an extra charge line with the dataset provided
	''' </summary>
	Public Shared Function Populate_TMS_CNQuoteExtraCharge(
		ByVal dtsDataset As DataSet,
		ByVal typConnection As IConnectionVars,
		Optional ByVal lRow As Long = 0
	) As cls_TMS_ConsignmentExtraCharges

		' The object is created before the Try, so empty data, database errors and exceptions all
		' return a default instance with zero IDs rather than Nothing.
		Populate_TMS_CNQuoteExtraCharge = New cls_TMS_ConsignmentExtraCharges

		Try

			' A True (empty) result matches no Case and falls through, leaving the defaults.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.DB_ERROR : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

				Case TrueFalseErrorType.[False]

					' lRow must be a valid row index. An out-of-range index throws, the exception
					' is caught, and the object comes back with its defaults.
					With dtsDataset.Tables(0).Rows(CInt(lRow))

						' CLng, CInt and CDbl throw on DBNull, so every numeric column must hold a
						' value. Text columns use ToString, which turns null into an empty string.
						Populate_TMS_CNQuoteExtraCharge.ID = CLng(.Item("ID"))
						Populate_TMS_CNQuoteExtraCharge.ConsignmentID = CLng(.Item("ConsignmentID"))
						Populate_TMS_CNQuoteExtraCharge.ChargeID = CLng(.Item("ChargeID"))
						Populate_TMS_CNQuoteExtraCharge.Description = .Item("Description").ToString()
						Populate_TMS_CNQuoteExtraCharge.Priority = CInt(.Item("Priority"))
						Populate_TMS_CNQuoteExtraCharge.Quantity = CDbl(.Item("Quantity"))
						Populate_TMS_CNQuoteExtraCharge.FixedAmount = CDbl(.Item("FixedAmount"))
						Populate_TMS_CNQuoteExtraCharge.Rate = CDbl(.Item("Rate"))
						Populate_TMS_CNQuoteExtraCharge.TaxID = CLng(.Item("TaxID"))
						Populate_TMS_CNQuoteExtraCharge.TaxAmount = CDbl(.Item("TaxAmount"))
						Populate_TMS_CNQuoteExtraCharge.Total = CDbl(.Item("Total"))
						Populate_TMS_CNQuoteExtraCharge.Comment = .Item("Comment").ToString
						Populate_TMS_CNQuoteExtraCharge.Override = CType(.Item("Override"), YesNoType)
						' Code and ApplyFuelLevy are written to underscore-prefixed members rather
						' than properties. The INSERT does not write either of them back.
						Populate_TMS_CNQuoteExtraCharge._ChargeCode = .Item("Code").ToString
						Populate_TMS_CNQuoteExtraCharge.GLAccountID = CLng(.Item("GLAccountID"))
						Populate_TMS_CNQuoteExtraCharge._ApplyFuelLevy = CType(.Item("ApplyFuelLevy"), YesNoType)
						Populate_TMS_CNQuoteExtraCharge.AutoPopulated = CType(.Item("AutoPopulated"), YesNoType)
						Populate_TMS_CNQuoteExtraCharge.AutoPopulatedByContext = CInt(.Item("AutoPopulatedByContext"))
						Populate_TMS_CNQuoteExtraCharge.AutoPopulatedLinkID = CLng(.Item("AutoPopulatedLinkID"))

					End With

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function


	''' <summary>
	''' Generates the SQL to select CNQuoteExtraCharge(s)
	''' </summary>
	''' <returns>String</returns>
	Public Shared Function GetSQL_TMS_CNQuoteExtraCharge(
		ByVal typConnection As IConnectionVars,
		Optional ByVal sCondition As String = ""
	) As String

		GetSQL_TMS_CNQuoteExtraCharge = ""

		Try

			' Each output column name must match a column read in Populate_TMS_CNQuoteExtraCharge
			' and created in InitialiseCNQuoteExtraChargesDataset.
			GetSQL_TMS_CNQuoteExtraCharge = " SELECT " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= "  E.[ID] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[ConsignmentID] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[ChargeID] " & vbNewLine
			' The next line starts without a comma, so this generated Code expression must end
			' with its own separator.
			GetSQL_TMS_CNQuoteExtraCharge &= ", " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "CHRG", "CHRG_ML", "Code")
			GetSQL_TMS_CNQuoteExtraCharge &= "  E.[Description] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[Priority] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[Quantity] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[FixedAmount] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[Rate] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[TaxAmount] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[TaxID] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[Total] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[Comment] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[Override] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[GLAccountID] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[AutoPopulated] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[AutoPopulatedByContext] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", E.[AutoPopulatedLinkID] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= ", CHRG.[ApplyFuelLevy] " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= " FROM [TMS_CNQuoteExtraCharge] AS E "
			' INNER JOIN drops any quote line whose ChargeID has no ExtraCharge row, so such lines
			' are never loaded.
			GetSQL_TMS_CNQuoteExtraCharge &= "   INNER JOIN " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= "   ( " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= "       [ExtraCharge] AS [CHRG] " & vbNewLine
			' LEFT JOIN keeps the charge when no translation exists for the current language, and
			' only that language's row is joined.
			GetSQL_TMS_CNQuoteExtraCharge &= "       LEFT JOIN " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= "       [ExtraCharge_ML] AS [CHRG_ML]" & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= "       ON (CHRG.ID = CHRG_ML.ExtraChargeID AND CHRG_ML.LanguageID = " & sysInfo.CurrentLanguageID & ") " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= "   ) " & vbNewLine
			GetSQL_TMS_CNQuoteExtraCharge &= "   ON E.ChargeID = CHRG.ID" & vbNewLine
			' The condition is appended as raw text, so it must begin with its own keyword, such
			' as WHERE.
			GetSQL_TMS_CNQuoteExtraCharge &= sCondition

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Function to generate insert SQL for the TMS_CNQuoteExtraCharge table.
	''' </summary>
	Public Shared Function GetSQL_Insert_TMS_CNQuoteExtraCharge(
		ByVal typTMS_CNQuoteExtraCharge As cls_TMS_ConsignmentExtraCharges,
		ByVal typConnection As IConnectionVars
	) As String

		Try

			GetSQL_Insert_TMS_CNQuoteExtraCharge = ""

			With typTMS_CNQuoteExtraCharge

				' ID is not in the column list, so its value comes from the database.
				GetSQL_Insert_TMS_CNQuoteExtraCharge = " INSERT INTO [TMS_CNQuoteExtraCharge] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= " ( "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= "  [ConsignmentID] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [ChargeID] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [Description] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [Priority] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [Quantity] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [FixedAmount] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [Rate] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [TaxID] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [TaxAmount] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [Total] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [Comment] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [Override] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [GLAccountID] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [AutoPopulated] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [AutoPopulatedByContext] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", [AutoPopulatedLinkID] "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= " ) "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= " VALUES "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= " ( "
				' A placeholder is used instead of the line's ConsignmentID, so the executor must
				' bind @ConsignmentID, and every INSERT in one batch shares that value.
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= "  @ConsignmentID "
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .ChargeID
				' Text fields pass through Str2SQL before concatenation, while numeric fields are
				' appended as their default string form.
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .Priority
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .Quantity
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .FixedAmount
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .Rate
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .TaxID
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .TaxAmount
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .Total
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
				' CInt writes the numeric value of the YesNoType enum rather than a name.
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & CInt(.Override)
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .GLAccountID
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & CInt(.AutoPopulated)
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .AutoPopulatedByContext
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= ", " & .AutoPopulatedLinkID
				GetSQL_Insert_TMS_CNQuoteExtraCharge &= " ) "

			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

End Class
