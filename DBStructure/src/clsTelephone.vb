' Builds SQL text to read, insert, update and delete telephone rows that belong to a reference (a
' reference ID plus a reference type), turns result rows into cls_Telephone objects, and drives an
' editable grid where users type numbers and pick a telephone type by code.
' InitialiseTelephoneGrid stores the grid, its view and the connection in instance fields. The
' key, cell-change and editor handlers and ValidateTelephone all read those fields, so it must run
' first. _bIsLoading stops the handlers from re-entering while they write to the grid themselves.
' A save usually runs in this order: SetGrid fills the grid, the grid overload of
' Populate_Telephone reads it back and validates it, and GetSQL_SaveTelephone then gives one
' statement per row. The other shared functions pick a default telephone or fax number. For
' creditor references they let creditor communication settings win over the IsDefault flag.
Imports AdvancedTextBox
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports DevExpress.XtraEditors.DXErrorProvider

Public Class clsTelephone

	''' <summary>
	''' Set only by InitialiseTelephoneGrid. ValidateTelephone uses it to place cell errors, and the
	''' handlers use it to reach the bound DataView.
	''' </summary>
	Private _grdXtraGrid As LANTAVIAGrid.XtraDBGrid
	Private _gdvGridView As LANTAVIAGrid.XtraDBGridView
	Private _typConnection As IConnectionVars
	''' <summary>
	''' One browse box is reused for every telephone type lookup. After LookupCode, its ID and Code
	''' hold the chosen type, and an ID of 0 or less means nothing was chosen.
	''' </summary>
	Private _txtBrowseTextBox As New AdvancedTextBox.AdvancedTextBox
	''' <summary>
	''' Re-entry guard. It is true while a handler is browsing or writing cells, so CellValueChanged
	''' events raised by those writes, and browse keys pressed during a lookup, return at once.
	''' </summary>
	Private _bIsLoading As Boolean

	Private _iTelephoneTypeIDColumnIndex As Integer
	Private _iTelephoneTypeCodeColumnIndex As Integer

	Private _iDefaultColumnIndex As Integer
	Private _iTelephoneNoColumnIndex As Integer

	''' <summary>
	''' Builds an UPDATE keyed on ID. Text values go through Str2SQL, and numeric and enum values
	''' are joined in as literals, so an object with ID 15 ends in "WHERE [ID] = 15". If building
	''' fails, the result is an EXEC LogCriticalError call carrying this method's name, and the
	''' exception is reported.
	''' </summary>
	Public Shared Function GetSQL_Update_Telephone(typTelephone As cls_Telephone, typConnection As IConnectionVars) As String
		Dim strSQLQuery As String = ""
		Try
			With typTelephone
				strSQLQuery = " UPDATE [Telephone] "
				strSQLQuery += " SET "
				strSQLQuery += " [TelephoneTypeID] = " & .TelephoneTypeID & ", "
				strSQLQuery += " [ReferenceID] = " & .ReferenceID & ", "
				strSQLQuery += " [ReferenceType] = " & .ReferenceType & ", "
				strSQLQuery += " [TelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.TelephoneNo) & ", "
				strSQLQuery += " [IsDefault] = " & .IsDefault & ", "
				strSQLQuery += " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & " "
				strSQLQuery += " WHERE "
				strSQLQuery += " [ID] "
				strSQLQuery += " = "
				strSQLQuery += CStr(.ID)
			End With
		Catch exError As Exception
			strSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return strSQLQuery
	End Function

	''' <summary>
	''' The column list and the VALUES list must stay in the same order, because the values are
	''' matched by position.
	''' </summary>
	Public Shared Function GetSQL_Insert_Telephone(typTelephone As cls_Telephone, typConnection As IConnectionVars) As String
		Dim strSQLQuery As String = ""
		Try
			With typTelephone
				strSQLQuery = " INSERT INTO [Telephone] "
				strSQLQuery += " ( "
				strSQLQuery += "  [TelephoneTypeID] "
				strSQLQuery += ", [ReferenceID] "
				strSQLQuery += ", [ReferenceType] "
				strSQLQuery += ", [TelephoneNo] "
				strSQLQuery += ", [IsDefault] "
				strSQLQuery += ", [Description] "
				strSQLQuery += " ) "
				strSQLQuery += " VALUES "
				strSQLQuery += " ( "
				strSQLQuery += "  " & .TelephoneTypeID
				' A positive ReferenceID is written as a number. Otherwise the text in
				' _SQL_ReferenceID is spliced in unchanged, so the caller must set it to a valid
				' SQL expression before saving.
				If .ReferenceID > 0 Then
					strSQLQuery += ", " & .ReferenceID
				Else
					strSQLQuery += ", " & ._SQL_ReferenceID
				End If
				strSQLQuery += ", " & .ReferenceType
				strSQLQuery += ", " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
				strSQLQuery += ", " & .IsDefault
				strSQLQuery += ", " & typConnection.dbcConnector.Str2SQL(.Description)
				strSQLQuery += " ) "
			End With
		Catch exError As Exception
			strSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return strSQLQuery
	End Function

	''' <summary>
	''' Deletes by ID alone. The reference fields are not checked, so the ID must belong to the
	''' intended row.
	''' </summary>
	Public Shared Function GetSQL_Delete_Telephone(typTelephone As cls_Telephone, typConnection As IConnectionVars) As String
		Dim strSQLQuery As String = ""
		Try
			strSQLQuery = " DELETE [Telephone] "
			strSQLQuery += " WHERE "
			strSQLQuery += " [ID] = " & typTelephone.ID
		Catch exError As Exception
			strSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return strSQLQuery
	End Function

	''' <summary>
	''' Wraps the joined SELECT in a derived table aliased Telephone. This lets sCondition (a WHERE
	''' clause with a leading space, like the one GetTelephone builds) filter on output columns such
	''' as TelephoneTypeCode. An empty sCondition returns every telephone row.
	''' </summary>
	Public Shared Function GetSQL_Telephone(typConnection As IConnectionVars, Optional sCondition As String = "") As String
		Dim strSQLQuery As String = ""
		Try
			strSQLQuery += "SELECT * FROM ("
			strSQLQuery += " SELECT "
			strSQLQuery += "  [Telephone].[ID] "
			strSQLQuery += ", [TelephoneTypeID], "
			' No comma is written before [ReferenceID], so the fragments produced here must end
			' with their own separator for the statement to be valid.
			strSQLQuery += typConnection.chlHandler.GenerateMLFieldStatement("Code", "Param", "Param_ML", "TelephoneTypeCode")
			strSQLQuery += typConnection.chlHandler.GenerateMLFieldStatement("Description", "Param", "Param_ML", "TelephoneTypeDesc")
			strSQLQuery += " [ReferenceID] "
			strSQLQuery += ", [ReferenceType] "
			strSQLQuery += ", [TelephoneNo] "
			strSQLQuery += ", [IsDefault] "
			strSQLQuery += ", [Telephone].[Description] "
			strSQLQuery += " FROM [Telephone] "
			strSQLQuery += " LEFT JOIN [Param] ON [Param].[ID] = [Telephone].[TelephoneTypeID] "
			' The language test sits inside the ON clause rather than in a WHERE. Because of that,
			' the LEFT JOIN still returns a telephone whose type has no translation in the current
			' language, with null code and description.
			strSQLQuery += " LEFT JOIN [Param_ML] ON [Param_ML].[ParamID] = [Param].[ID] "
			strSQLQuery += " AND Param_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
			strSQLQuery += " ) AS Telephone "
			strSQLQuery += sCondition
		Catch exError As Exception
			strSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return strSQLQuery
	End Function

	''' <summary>
	''' Copies one DataView row, picked by lRow, into a new object. TelephoneTypeDesc is read only
	''' when that column exists. If a conversion throws, the error is reported and the object is
	''' returned with whatever fields were already set.
	''' </summary>
	Public Shared Function Populate_Telephone(typConnection As IConnectionVars, dtvLines As DataView, Optional lRow As Long = 0) As cls_Telephone
		Dim typReturnedTelephone As New cls_Telephone
		Try
			With dtvLines(CInt(lRow))
				typReturnedTelephone.ID = CLng(.Item("ID"))
				typReturnedTelephone.TelephoneTypeID = CLng(.Item("TelephoneTypeID"))
				typReturnedTelephone.ReferenceID = CLng(.Item("ReferenceID"))
				typReturnedTelephone.ReferenceType = CType(CInt(.Item("ReferenceType")), ReferenceType)
				typReturnedTelephone.TelephoneNo = .Item("TelephoneNo").ToString
				typReturnedTelephone.IsDefault = CInt(.Item("IsDefault"))
				typReturnedTelephone.Description = .Item("Description").ToString
				typReturnedTelephone._TelephoneTypeCode = .Item("TelephoneTypeCode").ToString
				If dtvLines.Table.Columns.Contains("TelephoneTypeDesc") Then
					typReturnedTelephone._TelephoneTypeDesc = .Item("TelephoneTypeDesc").ToString
				End If
			End With
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return typReturnedTelephone
	End Function

	''' <summary>
	''' Rebuilds the ByRef array from the grid's DataView, one element per view row, then returns
	''' ValidateTelephone's result. The array stays filled even when validation fails, so the caller
	''' can still inspect it.
	''' </summary>
	Public Function Populate_Telephone(grdDataGrid As LANTAVIAGrid.XtraDBGrid, ByRef typTelephone() As cls_Telephone, typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean
		Try
			' Starts from an empty array, so a missing or empty view produces zero elements, and
			' validation then passes.
			typTelephone = New cls_Telephone() {}
			Dim iRow As Integer
			Dim dtvLines As DataView = grdDataGrid.DataSource
			If Not dtvLines Is Nothing AndAlso dtvLines.Count > 0 Then
				For iRow = 0 To dtvLines.Count - 1
					ReDim Preserve typTelephone(iRow)
					typTelephone(iRow) = Populate_Telephone(typConnection, dtvLines, iRow)
					' The blank entry row that AddNewTelephoneLine keeps, or any row the user
					' cleared, has type 0 and no number. Marking it deleted makes validation skip
					' it, and GetSQL_SaveTelephone emits a DELETE only when that row already has
					' an ID.
					If dtvLines(iRow)("TelephoneTypeID") = 0 And dtvLines(iRow)("TelephoneNo").ToString.Trim = "" Then
						typTelephone(iRow)._IsDeleted = True
					End If
				Next
			End If
			bResult = ValidateTelephone(typTelephone, typConnection)
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
			bResult = False
		End Try
		Return bResult
	End Function

	''' <summary>
	''' Checks rows in array order and stops at the first failure. The array index is passed as the
	''' grid row for the cell error, which lines up only when the array was built from the grid in
	''' view order, as the grid overload does. It needs InitialiseTelephoneGrid to have set
	''' _grdXtraGrid and _typConnection.
	''' </summary>
	Public Function ValidateTelephone(typTelephone() As cls_Telephone, typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean
		Dim bValid As Boolean
		Dim iRow As Integer
		Dim bDefaultTelephoneFound As Boolean
		Dim bDefaultFaxFound As Boolean
		Try
			bValid = True
			For iRow = 0 To typTelephone.Length - 1
				With typTelephone(iRow)
					If Not ._IsDeleted Then
						' A code that was typed but never resolved to a type ID gets Telephone_2.
						' Only if that check passes does a missing type get Telephone_3.
						If ._TelephoneTypeCode.Length > 0 And .TelephoneTypeID = 0 Then
							clsCommonFunctions.ShowCellError("Telephone_2", _grdXtraGrid, "TelephoneTypeCode", iRow, _typConnection)
							bValid = False
						End If
						If bValid AndAlso .TelephoneTypeID = 0 Then
							clsCommonFunctions.ShowCellError("Telephone_3", _grdXtraGrid, "TelephoneTypeCode", iRow, _typConnection)
							bValid = False
						End If
						If bValid AndAlso .TelephoneNo.Length = 0 Then
							clsCommonFunctions.ShowCellError("stdEmptyInvalid", _grdXtraGrid, "TelephoneNo", iRow, _typConnection)
							bValid = False
						End If
						If bValid Then
							Dim bIsFax As Boolean
							' A type whose FlagField1 is 1 is counted as a fax, and any other
							' value as a telephone. Each kind may have one default. For example,
							' default phone, default fax and then a second default phone fails on
							' the third row with Telephone_1.
							If clsParamVar.GetClass(_typConnection, "TELEPHONE_TYPE", .TelephoneTypeID, False).FlagField1 = 1 Then
								bIsFax = True
							Else
								bIsFax = False
							End If
							If .IsDefault Then
								If Not bIsFax Then
									If bDefaultTelephoneFound Then
										typConnection.chlHandler.MLMsg_Handler("Telephone_1", MsgBoxStyle.Exclamation)
										bValid = False
									End If
									bDefaultTelephoneFound = True
								Else
									If bDefaultFaxFound Then
										typConnection.chlHandler.MLMsg_Handler("Telephone_4", MsgBoxStyle.Exclamation)
										bValid = False
									End If
									bDefaultFaxFound = True
								End If
							End If
						End If
					End If
				End With
				If Not bValid Then Exit For
			Next
			bResult = bValid
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
			bResult = False
		End Try
		Return bResult
	End Function

	''' <summary>
	''' Returns an empty array (declared with upper bound -1), not Nothing, when the query finds no
	''' rows or throws. DatasetIsEmpty returning False means at least one row came back.
	''' </summary>
	Public Shared Function Populate_Telephone(typConnection As IConnectionVars, eReferenceType As ReferenceType, lReferenceID As Long) As cls_Telephone()
		Dim typReturnedTelephone(-1) As cls_Telephone
		Try
			Dim dbcConnector As IDatabaseInterface = typConnection.dbcConnector
			Dim dtsTelephone As DataSet = GetTelephone(typConnection, eReferenceType, lReferenceID)
			Dim dtvLines As DataView
			' ErrorCondition and True both leave the array empty. Only False leads to building
			' objects.
			Dim eDatasetCheckResult As LANTAVIA.Enums.TrueFalseErrorType = dbcConnector.DatasetIsEmpty(dtsTelephone)
			If eDatasetCheckResult = LANTAVIA.Enums.TrueFalseErrorType.False Then
				dtvLines = New DataView(dtsTelephone.Tables(0))
				For iRow As Integer = 0 To dtvLines.Count - 1
					ReDim Preserve typReturnedTelephone(iRow)
					typReturnedTelephone(iRow) = Populate_Telephone(typConnection, dtvLines, iRow)
				Next
			End If
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return typReturnedTelephone
	End Function

	Private Shared Function GetTelephoneType(typConnection As IConnectionVars) As DataView
		Dim dtvReturnedLines As DataView = Nothing
		Try
			dtvReturnedLines = typConnection.prmParameters.GetParamDataView("TELEPHONE_TYPE", True)

			If IsNothing(dtvReturnedLines) = True Then
				dtvReturnedLines = New DataView
			End If
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return dtvReturnedLines
	End Function

	''' <summary>
	''' A grid that already has more than one column is treated as initialised and left alone. This
	''' stops the handlers from being attached a second time.
	''' </summary>
	Public Sub InitialiseTelephoneGrid(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, typConnection As IConnectionVars)
		Try
			If grdGrid.Columns_Count > 1 Then
				Exit Sub
			End If

			' These fields have to be assigned before the AddHandler calls, because the handlers
			' read them as soon as events start firing.
			_grdXtraGrid = grdGrid

			_gdvGridView = grdGrid.MainView

			_typConnection = typConnection
			grdGrid.InitialiseGrid("grdTelephone", typConnection.dbcConnector, typConnection.chlHandler)

			AddHandler grdGrid.ProcessGridKey, AddressOf grdGrid_ProcessGridKey
			AddHandler CType(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView).CellValueChanged, AddressOf gdvGrid_CellValueChanged
			AddHandler CType(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView).ShownEditor, AddressOf gdvGrid_ShownEditor

			_txtBrowseTextBox.CentralHandler = typConnection.chlHandler

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
	End Sub

	''' <summary>
	''' Empty fallback dataset with the base telephone columns, used when the telephone query
	''' reports an error. It has no TelephoneTypeCode or TelephoneTypeDesc columns.
	''' </summary>
	Private Shared Function InitialiseDataset() As DataSet
		Dim dtsReturnedDataset As New DataSet
		dtsReturnedDataset.Tables.Add(New DataTable("Table"))

		With dtsReturnedDataset.Tables(0).Columns
			.Add(New DataColumn("ID", GetType(Long)))
			.Add(New DataColumn("TelephoneTypeID", GetType(Long)))
			.Add(New DataColumn("ReferenceID", GetType(Long)))
			.Add(New DataColumn("ReferenceType", GetType(Long)))
			.Add(New DataColumn("TelephoneNo", GetType(String)))
			.Add(New DataColumn("IsDefault", GetType(Integer)))
			.Add(New DataColumn("Description", GetType(String)))
		End With

		Return dtsReturnedDataset
	End Function

	''' <summary>
	''' Loads every telephone for one reference. A query error is replaced by the empty fallback
	''' schema, so callers always get a table, and gcmlFunction.SetDefault is applied in both cases.
	''' </summary>
	Public Shared Function GetTelephone(typConnection As IConnectionVars, eReferenceType As ReferenceType, ByVal lReferenceID As Long) As DataSet
		Dim dtsReturnedDataSet As New DataSet
		Try

			With typConnection
				Dim strSQLQuery As String = ""
				Dim strCondition As String = ""

				strCondition = " WHERE "
				strCondition += " [ReferenceID] = " & lReferenceID
				strCondition += " AND "
				strCondition += " [ReferenceType] = " & eReferenceType

				strSQLQuery = GetSQL_Telephone(typConnection, strCondition)

				dtsReturnedDataSet = .dbcConnector.GetDataSet(strSQLQuery)

				If .dbcConnector.DatasetIsEmpty(dtsReturnedDataSet) = LANTAVIA.Enums.TrueFalseErrorType.ErrorCondition Then
					dtsReturnedDataSet = InitialiseDataset()
				End If


				gcmlFunction.SetDefault(dtsReturnedDataSet)

			End With

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return dtsReturnedDataSet
	End Function

	''' <summary>
	''' Same filter as GetTelephone, narrowed to one TelephoneTypeID. On a query error the error is
	''' reported and an empty list is returned instead of the fallback schema.
	''' </summary>
	Public Shared Function GetTelephoneByType(typConnection As IConnectionVars, eReferenceType As ReferenceType, lReferenceID As Long, lTypeID As Long) As List(Of cls_Telephone)
		Dim clsReturnedTelephone As New List(Of cls_Telephone)
		Try

			With typConnection
				Dim strSQLQuery As String = ""
				Dim strCondition As String = ""
				Dim dtsReturnedTelephone As DataSet

				strCondition = " WHERE "
				strCondition += " [ReferenceID] = " & lReferenceID
				strCondition += " AND [ReferenceType] = " & eReferenceType
				strCondition += " AND TelephoneTypeID = " & lTypeID

				strSQLQuery = GetSQL_Telephone(typConnection, strCondition)
				dtsReturnedTelephone = .dbcConnector.GetDataSet(strSQLQuery)

				If .dbcConnector.DatasetIsEmpty(dtsReturnedTelephone) = LANTAVIA.Enums.TrueFalseErrorType.ErrorCondition Then
					.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .dbcConnector.GetErrorException)
				Else
					gcmlFunction.SetDefault(dtsReturnedTelephone)
					Dim dtvTeams As New DataView(dtsReturnedTelephone.Tables(0))

					For index = 0 To dtvTeams.Count - 1
						clsReturnedTelephone.Add(Populate_Telephone(typConnection, dtvTeams, index))
					Next
				End If

			End With

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return clsReturnedTelephone
	End Function


	''' <summary>
	''' Returns the number of the first row flagged IsDefault, or an empty string when none is
	''' found. For Fax, the row's type must also equal the ID from clsTelephoneVar, with Val turning
	''' text that isn't numeric into 0. For any other eType, the first default row is returned
	''' whatever its type.
	''' </summary>
	Public Shared Function GetDefaultPhoneFax(typPhoneFax() As cls_Telephone, eType As TelephoneType, typConnection As IConnectionVars) As String
		Dim strReturnedNo As String = ""

		Try

			Dim lTelephoneTypeID As Long = Val(clsTelephoneVar.GetValue(eType, typConnection))

			For index = 0 To typPhoneFax.Length - 1
				With typPhoneFax(index)
					If .IsDefault Then
						If eType = TelephoneType.Fax Then
							If .TelephoneTypeID = lTelephoneTypeID Then
								strReturnedNo = .TelephoneNo
								Exit For
							End If
						Else
							strReturnedNo = .TelephoneNo
							Exit For
						End If
					End If
				End With
			Next

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return strReturnedNo
	End Function

	''' <summary>
	''' Reads one number directly from the database. The join keeps only active types whose
	''' FlagField1 equals the numeric eTelephoneType. ORDER BY IsDefault DESC puts a default row
	''' first, and if none is flagged, some other matching row is returned. No match, or an error,
	''' gives an empty string.
	''' </summary>
	Public Shared Function GetDefaultPhoneNoOrFaxNo(eReferenceType As ReferenceType, lReferenceID As Long, eTelephoneType As TelephoneType, typConnection As IConnectionVars) As String
		Dim strReturnedTelephoneNo As String = ""

		Try
			Dim strSQLQuery As String = ""
			Dim dtsReturnedDataSet As DataSet
			Dim eDatasetCheckResult As LANTAVIA.Enums.TrueFalseErrorType

			strSQLQuery = "SELECT TOP 1 T.TelephoneNo FROM Telephone T"
			strSQLQuery += " INNER JOIN [Param] As [Type] ON "
			strSQLQuery += " ("
			strSQLQuery += "   T.TelephoneTypeID = Type.ID "
			strSQLQuery += "   AND Type.Active = " & 1
			strSQLQuery += "   AND Type.FlagField1 = " & Val(eTelephoneType)
			strSQLQuery += "   AND T.ReferenceType = " & eReferenceType
			strSQLQuery += " )"
			strSQLQuery += " WHERE T.ReferenceID = " & lReferenceID
			strSQLQuery += " ORDER BY IsDefault DESC"
			dtsReturnedDataSet = typConnection.dbcConnector.GetDataSet(strSQLQuery)
			eDatasetCheckResult = typConnection.dbcConnector.DatasetIsEmpty(dtsReturnedDataSet)
			' ErrorCondition is reported through the handler. True, meaning no rows, quietly
			' leaves the result empty.
			If eDatasetCheckResult = LANTAVIA.Enums.TrueFalseErrorType.ErrorCondition Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
			ElseIf eDatasetCheckResult = LANTAVIA.Enums.TrueFalseErrorType.False Then
				strReturnedTelephoneNo = dtsReturnedDataSet.Tables(0).Rows(0)("TelephoneNo").ToString
			End If

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try

		Return strReturnedTelephoneNo
	End Function

	''' <summary>
	''' The grid runs its own stored query, and these SQLVariables fill its %ReferenceType% and
	''' %ReferenceID% placeholders before RefreshData. Defaults are then applied to the backing
	''' DataSet, and the blank entry row is added last.
	''' </summary>
	Public Shared Sub SetGrid(ByRef grdTelephone As LANTAVIAGrid.XtraDBGrid, eReferenceType As ReferenceType, lReferenceID As Long, typConnection As IConnectionVars)
		Try

			grdTelephone.SQLVariables("%ReferenceType%") = eReferenceType
			grdTelephone.SQLVariables("%ReferenceID%") = lReferenceID

			grdTelephone.RefreshData()

			If Not grdTelephone.DataSource Is Nothing Then
				If Not DirectCast(grdTelephone.DataSource, DataView).Table Is Nothing Then
					gcmlFunction.SetDefault(DirectCast(grdTelephone.DataSource, DataView).Table.DataSet)
				End If
			End If

			AddNewTelephoneLine(grdTelephone, typConnection)

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
	End Sub

	''' <summary>
	''' Picks the statement from two fields. Deleted with ID &gt; 0 gives DELETE, deleted with ID 0
	''' gives an empty string, ID &gt; 0 gives UPDATE, and anything else gives INSERT. For example,
	''' a new row cleared by the user (ID 0, _IsDeleted True) contributes nothing.
	''' </summary>
	Public Shared Function GetSQL_SaveTelephone(typTelephone As cls_Telephone, typConnection As IConnectionVars) As String
		Dim strSQLQuery As String = ""
		Try
			With typTelephone
				If ._IsDeleted = True Then
					If .ID > 0 Then
						strSQLQuery += GetSQL_Delete_Telephone(typTelephone, typConnection)
					End If
				ElseIf .ID > 0 Then
					strSQLQuery += GetSQL_Update_Telephone(typTelephone, typConnection)
				Else
					strSQLQuery += GetSQL_Insert_Telephone(typTelephone, typConnection)
				End If
			End With
		Catch exError As Exception
			strSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return strSQLQuery
	End Function

	Private Sub grdGrid_ProcessGridKey(sender As Object, e As System.Windows.Forms.KeyEventArgs)
		'Now show the browse
		Try
			' Does nothing while a lookup is running or the view can't be edited, so read-only
			' grids never open the browse.
			If _bIsLoading Or Not _gdvGridView.OptionsBehavior.Editable Or _gdvGridView.OptionsBehavior.ReadOnly Then Exit Sub

			If gcmlFunction.IsBrowseKeyPressed(e) Then
				_bIsLoading = True

				' Marks the key as handled so the grid does not also act on it.
				e.Handled = True

				Select Case _gdvGridView.FocusedColumn.FieldName
					Case "TelephoneTypeCode"
						' Always browses, because a browse key means the user asked for the list
						' even when the typed code would resolve by itself.
						LoadTelephoneType(True)

				End Select
				_bIsLoading = False
			End If
		Catch exError As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
			_bIsLoading = False
		End Try
	End Sub


	''' <summary>
	''' Runs after a user edit. It closes the editor so the typed value is committed, re-resolves
	''' the type when the code changes, and makes sure a blank entry row still trails the grid.
	''' </summary>
	Private Sub gdvGrid_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs)
		Try

			If _bIsLoading Or _grdXtraGrid.DataSource Is Nothing Then Exit Sub

			_bIsLoading = True

			If Not _gdvGridView.ActiveEditor Is Nothing Then _gdvGridView.CloseEditor()

			Dim strCode As String = _gdvGridView.GetFocusedRowCellValue(e.Column).ToString
			Select Case e.Column.FieldName
				Case "TelephoneTypeCode"
					' Clears the type ID before the lookup. A code that resolves to nothing then
					' leaves ID 0 while the code text stays, which ValidateTelephone reports as
					' Telephone_2.
					DirectCast(_grdXtraGrid.DataSource, DataView)(_grdXtraGrid.CurrentRowIndex)("TelephoneTypeID") = 0
					If Not strCode = "" Then
						LoadTelephoneType(False)
					End If

			End Select


			AddNewTelephoneLine(_grdXtraGrid, _typConnection)

			_bIsLoading = False

		Catch exError As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
			_bIsLoading = False
		End Try
	End Sub

	''' <summary>
	''' Colours the code column's editor with the browse colour so users can see that it accepts a
	''' lookup. Every other column gets the normal window colour.
	''' </summary>
	Private Sub gdvGrid_ShownEditor(sender As Object, e As EventArgs)
		Try
			If _gdvGridView.OptionsBehavior.ReadOnly Then Exit Sub

			Select Case _gdvGridView.FocusedColumn.FieldName
				Case "TelephoneTypeCode"
					_gdvGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)

				Case Else
					_gdvGridView.ActiveEditor.BackColor = System.Drawing.SystemColors.Window
			End Select
		Catch exError As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
	End Sub

	''' <summary>
	''' Adds a row only when the view is empty or the last row has a number or a type code, so one
	''' blank row stays at the end. For example, a last row holding "555" adds a row, and an already
	''' blank last row adds nothing.
	''' </summary>
	Public Shared Sub AddNewTelephoneLine(grdGrid As LANTAVIAGrid.XtraDBGrid, typConnection As IConnectionVars)

		Try
			Dim dtvTelephoneLines As DataView = grdGrid.DataSource

			If dtvTelephoneLines.Count = 0 OrElse dtvTelephoneLines(dtvTelephoneLines.Count - 1)("TelephoneNo").ToString <> "" OrElse dtvTelephoneLines(dtvTelephoneLines.Count - 1)("TelephoneTypeCode").ToString <> "" Then
				dtvTelephoneLines.Table.Rows.Add(dtvTelephoneLines.Table.NewRow)
			End If

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try

	End Sub

	''' <summary>
	''' bAlwaysBrowse is True from the browse key and False after a code is typed, when LookupCode
	''' may resolve the code without showing the list. If the code column is read-only, it exits
	''' without looking anything up.
	''' </summary>
	Private Sub LoadTelephoneType(bAlwaysBrowse As Boolean)
		Try
			' Will show TelephoneType for current grid row
			If _gdvGridView.Columns("TelephoneTypeCode").ReadOnly Then Exit Sub

			_txtBrowseTextBox.ParamName = "TELEPHONE_TYPE"
			_txtBrowseTextBox.MenuName = ""
			_txtBrowseTextBox.Text = _gdvGridView.GetFocusedRowCellValue("TelephoneTypeCode").ToString

			_txtBrowseTextBox.LookupCode(bAlwaysBrowse)

			If _txtBrowseTextBox.ID > 0 Then
				' The focused row handle is mapped to its data source index, so the write reaches
				' the right DataRow even when the view is sorted or filtered.
				Dim drvSelectedRow As DataRowView = DirectCast(_gdvGridView.DataSource, DataView)(_gdvGridView.GetDataSourceRowIndex(_gdvGridView.FocusedRowHandle))

				drvSelectedRow("TelephoneTypeID") = _txtBrowseTextBox.ID

				' Writes back the code returned by the lookup, so the cell shows the stored form
				' of the code rather than the typed text.
				drvSelectedRow("TelephoneTypeCode") = _txtBrowseTextBox.Code

				If Not _gdvGridView.ActiveEditor Is Nothing Then _gdvGridView.CloseEditor()

				AddNewTelephoneLine(_grdXtraGrid, _typConnection)

				_grdXtraGrid.RefreshDataSource()
			End If
		Catch exError As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
	End Sub

	''' <summary>
	''' Returns False when the combo box or the array is Nothing; the combo box is cleared
	''' before the array is checked. When several listed rows have IsDefault = 1, the last one
	''' sets the text.
	''' </summary>
	Public Shared Function PopulateTelephoneToComboBox(ByRef typTelephoneArray() As cls_Telephone, ByRef cmbComboBox As StdComboBox, typConnection As IConnectionVars, Optional bIsTelephone As Boolean = True) As Boolean
		Dim blnResult As Boolean = False
		Try
			If cmbComboBox Is Nothing Then Exit Function

			cmbComboBox.Text = ""
			cmbComboBox.Items.Clear()

			If typTelephoneArray Is Nothing Then Exit Function

			cmbComboBox.Items.Clear()

			' A FlagField1 of 0 puts a number in the telephone list and 1 puts it in the fax list.
			' Numbers of the other kind are skipped before the default check, so they can never
			' set the text.
			For index = 0 To UBound(typTelephoneArray)
				With typTelephoneArray(index)
					Dim typTelephoneType = typConnection.prmParameters.GetParamClass("TELEPHONE_TYPE", .TelephoneTypeID)
					If bIsTelephone AndAlso typTelephoneType.FlagField1 = 0 Then
						cmbComboBox.Items.Add(.TelephoneNo)
					ElseIf Not bIsTelephone AndAlso typTelephoneType.FlagField1 = 1 Then
						cmbComboBox.Items.Add(.TelephoneNo)
					Else
						Continue For
					End If
					If .IsDefault = YesNoType.Yes Then
						cmbComboBox.Text = .TelephoneNo
					End If
				End With
			Next

			blnResult = True
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return blnResult
	End Function

	''' <summary>
	''' Same behaviour as the StdComboBox overload above, for the other combo box type.
	''' </summary>
	Public Shared Function PopulateTelephoneToComboBox(ByRef typTelephoneArray() As cls_Telephone, ByRef cmbComboBox As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox, typConnection As IConnectionVars, Optional bIsTelephone As Boolean = True) As Boolean
		Dim blnResult As Boolean = False
		Try
			If cmbComboBox Is Nothing Then Exit Function

			cmbComboBox.Text = ""
			cmbComboBox.Items.Clear()

			If typTelephoneArray Is Nothing Then Exit Function

			cmbComboBox.Items.Clear()

			For index = 0 To UBound(typTelephoneArray)
				With typTelephoneArray(index)
					Dim typTelephoneType = typConnection.prmParameters.GetParamClass("TELEPHONE_TYPE", .TelephoneTypeID)
					If bIsTelephone AndAlso typTelephoneType.FlagField1 = 0 Then
						cmbComboBox.Items.Add(.TelephoneNo)
					ElseIf Not bIsTelephone AndAlso typTelephoneType.FlagField1 = 1 Then
						cmbComboBox.Items.Add(.TelephoneNo)
					Else
						Continue For
					End If
					If .IsDefault = YesNoType.Yes Then
						cmbComboBox.Text = .TelephoneNo
					End If
				End With
			Next

			blnResult = True
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return blnResult
	End Function

	''' <summary>
	''' Fills the combo with numbers of the requested kind for the reference type. For a creditor,
	''' the first comms-detail row with the matching export mailing type picks the selection through
	''' its FaxTypeID or TelephoneTypeID. Otherwise the IsDefault number is selected. The combo is
	''' returned only when a creditor match is found; every other path returns Nothing.
	''' </summary>
	Public Shared Function PopulateTelephoneComboBox(cmbComboBox As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox, clsTelephoneNumbers() As cls_Telephone, bIsFax As Boolean, iExportMailTypeID As Integer, iReferenceType As Integer, lTypID As Long, typConnection As IConnectionVars) As Object
		Dim objTelephoneDA As Object = Nothing
		Try
			If clsTelephoneNumbers Is Nothing Then
				cmbComboBox.Items.Clear()
				Exit Function
			End If
			' iExportMailTypeID is searched as a parameter code, and the matching parameter ID is
			' what gets compared with each comms-detail ExportMailingTypeID.
			Dim lExportMailTypeId As Long = typConnection.prmParameters.GetParamID("EXPORT_MAILING_TYPE", SearchParam_Types.Search_By_Code, iExportMailTypeID)
			Dim lstTelephones As New List(Of cls_Telephone)
			Dim lstTypeIDs As New List(Of Integer)
			Dim typTelephone As cls_Telephone
			Dim dtsTypes As DataSet
			If bIsFax Then
				dtsTypes = typConnection.prmParameters.GetParamDataset("TELEPHONE_TYPE", True, False, "FlagField1 = " & 1)
			Else
				dtsTypes = typConnection.prmParameters.GetParamDataset("TELEPHONE_TYPE", True, False, "FlagField1 = " & 0)
			End If
			For Each drwRow As DataRow In dtsTypes.Tables(0).Rows
				lstTypeIDs.Add(drwRow("ID"))
			Next
			' Keeps only numbers of this reference type whose type ID is in the allowed fax or
			' telephone type list.
			lstTelephones = clsTelephoneNumbers.Where(Function(value) value.ReferenceType = iReferenceType And lstTypeIDs.Any(Function(id) id = value.TelephoneTypeID)).ToList
			If iReferenceType = ReferenceType.CREDITOR Then
				Dim dtsCreditorCommsDetails As DataSet = clsCreditorCommsDetails.GetCreditorCommsDetails_Dataset(lTypID, typConnection)
				For Each RowItem As DataRow In dtsCreditorCommsDetails.Tables(0).Rows
					If RowItem("ExportMailingTypeID") = lExportMailTypeId Then
						If bIsFax Then
							typTelephone = lstTelephones.Find(Function(value) value.TelephoneTypeID = RowItem("FaxTypeID"))
						Else
							typTelephone = lstTelephones.Find(Function(value) value.TelephoneTypeID = RowItem("TelephoneTypeID"))
						End If
						' A comms-detail row whose type has no matching number is passed over, and
						' the search moves on to the next row.
						If Not typTelephone Is Nothing Then			' If Not telephone code found then go to next record in list
							clsCommonFunctions.PopulateList(cmbComboBox, lstTelephones, "TelephoneAndDesc", "TelephoneAndDesc", typConnection)
							cmbComboBox.SelectedItem = typTelephone
							Return cmbComboBox
						End If
					End If
				Next
			End If
			If lstTelephones.Count > 0 Then
				clsCommonFunctions.PopulateList(cmbComboBox, lstTelephones, "TelephoneAndDesc", "TelephoneAndDesc", typConnection)
				typTelephone = lstTelephones.Find(Function(value) value.IsDefault = YesNoType.Yes And value.ReferenceType = iReferenceType)
				If typTelephone Is Nothing Then
					cmbComboBox.Text = ""
				Else
					cmbComboBox.SelectedItem = typTelephone
				End If
			Else
				cmbComboBox.Items.Clear()
			End If
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return objTelephoneDA
	End Function

	''' <summary>
	''' Same precedence as PopulateTelephoneComboBox, returning the chosen object instead of filling
	''' a control. When nothing matches, or an error is caught, it returns a new empty cls_Telephone
	''' rather than Nothing, so callers can read its fields without a null check.
	''' </summary>
	Public Shared Function GetDefaultTelephoneFax(iReferenceType As Integer, lTypeID As Long, iExportMailTypeID As Integer, bIsFax As Boolean, typConnection As IConnectionVars) As cls_Telephone
		Dim typTelephone As New cls_Telephone
		Try
			' 1 - Get list of default fax (or telephone) for reference type
			Dim clsTelephoneNumbers() As cls_Telephone = Populate_Telephone(typConnection, CType(iReferenceType, ReferenceType), lTypeID)
			If clsTelephoneNumbers Is Nothing Then
				Return typTelephone
			End If
			Dim lExportMailTypeId As Long = typConnection.prmParameters.GetParamID("EXPORT_MAILING_TYPE", SearchParam_Types.Search_By_Code, iExportMailTypeID)
			Dim lstTelephones As New List(Of cls_Telephone)
			Dim lstTypeIDs As New List(Of Integer)
			Dim clsFoundTelephone As cls_Telephone
			Dim dtsTypes As DataSet
			If bIsFax Then
				dtsTypes = typConnection.prmParameters.GetParamDataset("TELEPHONE_TYPE", True, False, "FlagField1 = " & 1)
			Else
				dtsTypes = typConnection.prmParameters.GetParamDataset("TELEPHONE_TYPE", True, False, "FlagField1 = " & 0)
			End If
			For Each drwRow As DataRow In dtsTypes.Tables(0).Rows
				lstTypeIDs.Add(drwRow("ID"))
			Next
			' The filter and type list are built exactly as in PopulateTelephoneComboBox, so both
			' methods pick the same number for the same inputs.
			lstTelephones = clsTelephoneNumbers.Where(Function(value) value.ReferenceType = iReferenceType And lstTypeIDs.Any(Function(id) id = value.TelephoneTypeID)).ToList
			If iReferenceType = ReferenceType.CREDITOR Then
				' 2 -  Get list of referenced telephones (or faxes) for creditor office(i.e. Creditor Comms Details)
				Dim dtsCreditorCommsDetails As DataSet = clsCreditorCommsDetails.GetCreditorCommsDetails_Dataset(lTypeID, typConnection)
				' Go through until I get a match on the export mail type
				' (i.e. check whether creditor office is set up with a default fax or default telephone number 
				'		i.e. if telephone then get specified telephone number (they may have up to two telephone numbers) 
				'   if fax then get specified fax number (again up to two) 
				' 3 - then use the telephone (or fax) specified in the creditor office. Otherwise use default telephone number 
				For Each RowItem As DataRow In dtsCreditorCommsDetails.Tables(0).Rows
					If RowItem("ExportMailingTypeID") = lExportMailTypeId Then
						If bIsFax Then
							clsFoundTelephone = lstTelephones.Find(Function(value) value.TelephoneTypeID = RowItem("FaxTypeID"))
						Else
							clsFoundTelephone = lstTelephones.Find(Function(value) value.TelephoneTypeID = RowItem("TelephoneTypeID"))
						End If
						If Not clsFoundTelephone Is Nothing Then			' If Not telephone code found then go to next record in list
							Return clsFoundTelephone
						End If
					End If
				Next
			End If
			' 4 - OK and if all else fails then use the default fax(or telephone)
			If lstTelephones.Count > 0 Then
				' If no creditor setting matched, this falls back to the first number in the
				' filtered list that is flagged IsDefault.
				clsFoundTelephone = lstTelephones.Find(Function(value) value.IsDefault = YesNoType.Yes And value.ReferenceType = iReferenceType)
				If Not clsFoundTelephone Is Nothing Then
					Return clsFoundTelephone
				End If
			End If
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return typTelephone
	End Function

End Class
