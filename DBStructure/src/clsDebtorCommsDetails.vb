' Loads, edits and saves a debtor's communication settings rows, each holding an export mailing
' type, delivery method, email type and attachment file type as [Param] IDs. Shared SELECT
' builders join each ID to [Param] for its code, and GetDebtorCommsDetails_Grid and SetGrid bind
' the result to a grid as table "Table". SetTableStyle, run on an instance, lays out the columns
' and hooks the grid events that turn typed codes or browse picks into IDs in the current row. The
' instance Populate_DebtorCommsDetails turns grid rows back into entities, flagging rows with no
' IDs as deleted, and GetSQL_SaveDebtorCommsDetails turns each entity into a DELETE, UPDATE or
' INSERT statement. Errors go to the connection's handler and yield an empty entity, False, or a
' LogCriticalError call in place of SQL.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsDebtorCommsDetails

#Region "Class Members"

	''' <summary>
	''' Grid and its main view, captured by SetTableStyle. Every event handler below reads and
	''' writes cells through these, so they are only usable after SetTableStyle has run on this
	''' instance.
	''' </summary>
	Private _grdGrid As LANTAVIAGrid.XtraDBGrid
	Private _grdGridView As LANTAVIAGrid.XtraDBGridView
	''' <summary>
	''' Re-entrancy guard for gdvDelivery_CellValueChanged. The column handlers write cells
	''' themselves, and while this is True those nested change events return at once instead of
	''' starting another lookup.
	''' </summary>
	Private _bIsLoading As Boolean
	''' <summary>
	''' Connection captured by SetTableStyle, because the grid event handlers receive no connection
	''' of their own. Used for parameter lookups, module checks and error reporting.
	''' </summary>
	Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
	''' <summary>
	''' Grid column positions looked up by field name once the table style is added. Cell writes in
	''' the column handlers use these indexes rather than names, so they must match the style built
	''' in SetTableStyle.
	''' </summary>
	Private _iExportMailingTypeIDColumnIndex As Integer
	Private _iExportMailingTypeColumnIndex As Integer
	Private _iDeliveryMethodIDColumnIndex As Integer
	Private _iDeliveryMethodColumnIndex As Integer
	Private _iDeliveryMethodDescColumnIndex As Integer
	Private _iEmailTypeIDColumnIndex As Integer
	Private _iEmailTypeColumnIndex As Integer
	Private _iAttachFileFormatTypeIDColumnIndex As Integer
	Private _iAttachFileFormatTypeColumnIndex As Integer
#End Region

#Region "Populate_DebtorCommsDetails"

	''' <summary>
	''' Builds one entity from row lRow (default 0) of the first table. An empty dataset, an error
	''' from DatasetIsEmpty or an exception all return the blank entity created below, so callers
	''' cannot tell "no row" from "failed" by the result alone.
	''' </summary>
	Public Shared Function Populate_DebtorCommsDetails(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_DebtorCommsDetails

		Dim dtrDataRow As System.Data.DataRow

		' Assigned before the Try so that every Exit Function path still returns a non-Nothing
		' entity.
		Populate_DebtorCommsDetails = New LANTAVIA.Entities.cls_DebtorCommsDetails

		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case LANTAVIA.Enums.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Function
				' Empty dataset: nothing to copy, the blank entity is returned.
				Case LANTAVIA.Enums.TrueFalseErrorType.TrueValue

				Case LANTAVIA.Enums.TrueFalseErrorType.FalseValue
					dtrDataRow = dtsDataset.Tables(0).Rows(lRow)

					With Populate_DebtorCommsDetails
						' IIf evaluates both branches, but only the chosen value is kept; a DBNull
						' column becomes 0. For example a row with DeliveryMethodID DBNull and
						' EmailTypeID 4 gives DeliveryMethodID 0 and EmailTypeID 4.
						.ID = IIf(IsDBNull(dtrDataRow("ID")), 0, dtrDataRow("ID"))
						.DebtorID = IIf(IsDBNull(dtrDataRow("DebtorID")), 0, dtrDataRow("DebtorID"))
						.ExportMailingTypeID = IIf(IsDBNull(dtrDataRow("ExportMailingTypeID")), 0, dtrDataRow("ExportMailingTypeID"))
						.DeliveryMethodID = IIf(IsDBNull(dtrDataRow("DeliveryMethodID")), 0, dtrDataRow("DeliveryMethodID"))
						.EmailTypeID = IIf(IsDBNull(dtrDataRow("EmailTypeID")), 0, dtrDataRow("EmailTypeID"))
						.AttachFileFormatTypeID = IIf(IsDBNull(dtrDataRow("AttachFileFormatTypeID")), 0, dtrDataRow("AttachFileFormatTypeID"))
					End With
					dtrDataRow = Nothing
				Case Else
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Function
		End Try

	End Function

	''' <summary>
	''' Rebuilds the entity array from every row currently bound to the grid, so it reflects the
	''' user's edits. Returns True for an empty grid (leaving the array empty) and False only when
	''' DatasetIsEmpty reports an error or an exception is raised.
	''' </summary>
	Public Function Populate_DebtorCommsDetails(ByVal grdDataGrid As LANTAVIAGrid.XtraDBGrid, ByRef typDebtorCommsDetails() As LANTAVIA.Entities.cls_DebtorCommsDetails, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Dim lRowCount As Long
		Dim dtsDataSet As System.Data.DataSet
		Dim dtrDataRow As System.Data.DataRow

		Try
			' ReDim to -1 gives a zero-length array, so the caller never sees entries left over
			' from a previous call.
			ReDim typDebtorCommsDetails(-1)
			' The grid's DataSource must be a DataSet, as SetGrid binds it; any other source makes
			' this cast throw and the method return False.
			dtsDataSet = CType(grdDataGrid.DataSource, System.Data.DataSet)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
				Case LANTAVIA.Enums.TrueFalseErrorType.TrueValue

				Case LANTAVIA.Enums.TrueFalseErrorType.FalseValue
					For lRowCount = 0 To dtsDataSet.Tables(0).Rows.Count - 1
						dtrDataRow = dtsDataSet.Tables(0).Rows(lRowCount)
						' The array grows by one per row, keeping array index equal to row index.
						ReDim Preserve typDebtorCommsDetails(lRowCount)
						' The shared overload is reused with the row index, so field mapping and
						' DBNull handling stay in one place.
						typDebtorCommsDetails(lRowCount) = Populate_DebtorCommsDetails(dtsDataSet, typConnection, lRowCount)
						' A row whose four type IDs are all 0 carries no setting, such as the
						' blank line added by AddNewDeliveryLine or a row whose codes were
						' cleared. It is flagged deleted so GetSQL_SaveDebtorCommsDetails emits a
						' DELETE for a stored row or nothing for a new one.
						If dtrDataRow("ExportMailingTypeID") = 0 And dtrDataRow("DeliveryMethodID") = 0 And dtrDataRow("EmailTypeID") = 0 And dtrDataRow("AttachFileFormatTypeID") = 0 Then
							typDebtorCommsDetails(lRowCount)._IsDeleted = True
						End If
						dtrDataRow = Nothing
					Next

				Case LANTAVIA.Enums.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
			End Select

			Return True
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

#End Region

#Region "DebtorCommsDetails Update, Insert, Misc SQL"

	''' <summary>
	''' Builds the UPDATE text for one entity and runs it straight away. Returns ExecSQL's result;
	''' on False the connector's last exception is reported before returning.
	''' </summary>
	Public Shared Function UpdateDebtorCommsDetails(ByVal typDebtorCommsDetails As LANTAVIA.Entities.cls_DebtorCommsDetails, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Dim sSQL As String
		Dim blnResult As Boolean = False

		Try
			sSQL = ""

			sSQL = GetSQL_Update_DebtorCommsDetails(typDebtorCommsDetails, typConnection)

			blnResult = typConnection.dbcConnector.ExecSQL(sSQL)
			If blnResult = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return blnResult

	End Function

	''' <summary>
	''' Builds the INSERT text for one entity and runs it straight away, with the same result and
	''' error reporting as UpdateDebtorCommsDetails.
	''' </summary>
	Public Shared Function InsertDebtorCommsDetails(ByVal typDebtorCommsDetails As LANTAVIA.Entities.cls_DebtorCommsDetails, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Dim sSQL As String
		Dim blnResult As Boolean = False

		Try
			sSQL = ""

			sSQL = GetSQL_Insert_DebtorCommsDetails(typDebtorCommsDetails, typConnection)

			blnResult = typConnection.dbcConnector.ExecSQL(sSQL)
			If blnResult = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return blnResult

	End Function

	''' <summary>
	''' Returns an INSERT listing DebtorID and the four type IDs; ID is not supplied, so the
	''' database must generate it. Values are joined as bare text, unquoted.
	''' </summary>
	Public Shared Function GetSQL_Insert_DebtorCommsDetails(ByVal typDebtorCommsDetails As LANTAVIA.Entities.cls_DebtorCommsDetails, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

		GetSQL_Insert_DebtorCommsDetails = ""

		Try
			With typDebtorCommsDetails
				GetSQL_Insert_DebtorCommsDetails = " INSERT INTO [DebtorCommsDetails] "
				GetSQL_Insert_DebtorCommsDetails += " ( "
				GetSQL_Insert_DebtorCommsDetails += "  [DebtorID] "
				GetSQL_Insert_DebtorCommsDetails += ", [ExportMailingTypeID] "
				GetSQL_Insert_DebtorCommsDetails += ", [DeliveryMethodID] "
				GetSQL_Insert_DebtorCommsDetails += ", [EmailTypeID] "
				GetSQL_Insert_DebtorCommsDetails += ", [AttachFileFormatTypeID] "
				GetSQL_Insert_DebtorCommsDetails += " ) "
				GetSQL_Insert_DebtorCommsDetails += " VALUES "
				GetSQL_Insert_DebtorCommsDetails += " ( "

				' A positive DebtorID is written as a number; otherwise the text held in
				' _SQL_DebtorID is spliced in as it stands, so it must already be a valid SQL
				' expression.
				If .DebtorID > 0 Then
					GetSQL_Insert_DebtorCommsDetails += "  " & .DebtorID
				Else
					GetSQL_Insert_DebtorCommsDetails += "  " & ._SQL_DebtorID
				End If

				' Example: DebtorID 42, ExportMailingTypeID 3, DeliveryMethodID 5, EmailTypeID 0,
				' AttachFileFormatTypeID 0 and empty _SQL_ fields produce VALUES (  42, 3, 5, 0, 0
				' ).
				GetSQL_Insert_DebtorCommsDetails += ", " & .ExportMailingTypeID
				' Unlike DebtorID, the choice here rests on whether the _SQL_ text is non-empty,
				' not on the numeric value. Any non-empty _SQL_DeliveryMethodID wins even if
				' DeliveryMethodID is set.
				If Not ._SQL_DeliveryMethodID = "" Then
					GetSQL_Insert_DebtorCommsDetails += ", " & ._SQL_DeliveryMethodID
				Else
					GetSQL_Insert_DebtorCommsDetails += ", " & .DeliveryMethodID
				End If

				If Not ._SQL_EmailTypeID = "" Then
					GetSQL_Insert_DebtorCommsDetails += ", " & ._SQL_EmailTypeID
				Else
					GetSQL_Insert_DebtorCommsDetails += ", " & .EmailTypeID
				End If

				GetSQL_Insert_DebtorCommsDetails += ", " & .AttachFileFormatTypeID
				GetSQL_Insert_DebtorCommsDetails += " ) "
			End With
		Catch ex As Exception
			' On failure the statement is replaced by a call to LogCriticalError naming this
			' method, so a caller that executes the text logs the failure instead of running
			' partial SQL.
			GetSQL_Insert_DebtorCommsDetails = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns an UPDATE that rewrites all five columns of the row whose [ID] equals the entity's
	''' ID. For ID 7 the text ends in WHERE [ID] = 7, and an ID of 0 matches no stored row.
	''' </summary>
	Public Shared Function GetSQL_Update_DebtorCommsDetails(ByVal typDebtorCommsDetails As LANTAVIA.Entities.cls_DebtorCommsDetails, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

		GetSQL_Update_DebtorCommsDetails = ""

		Try
			With typDebtorCommsDetails
				GetSQL_Update_DebtorCommsDetails = " UPDATE [DebtorCommsDetails] "
				GetSQL_Update_DebtorCommsDetails += " SET "
				GetSQL_Update_DebtorCommsDetails += "  [DebtorID] = " & .DebtorID
				GetSQL_Update_DebtorCommsDetails += ", [ExportMailingTypeID] = " & .ExportMailingTypeID
				GetSQL_Update_DebtorCommsDetails += ", [DeliveryMethodID] = " & .DeliveryMethodID
				GetSQL_Update_DebtorCommsDetails += ", [EmailTypeID] = " & .EmailTypeID
				GetSQL_Update_DebtorCommsDetails += ", [AttachFileFormatTypeID] = " & .AttachFileFormatTypeID
				GetSQL_Update_DebtorCommsDetails += " WHERE "
				GetSQL_Update_DebtorCommsDetails += " [ID] "
				GetSQL_Update_DebtorCommsDetails += " = "
				GetSQL_Update_DebtorCommsDetails += CStr(typDebtorCommsDetails.ID)
			End With
		Catch ex As Exception
			GetSQL_Update_DebtorCommsDetails = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns a DELETE for the row with the entity's ID only, for example DELETE
	''' [DebtorCommsDetails] WHERE [ID] = 7.
	''' </summary>
	Public Shared Function GetSQL_Delete_DebtorCommsDetails(ByVal typDebtorCommsDetails As LANTAVIA.Entities.cls_DebtorCommsDetails, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

		GetSQL_Delete_DebtorCommsDetails = ""

		Try

			GetSQL_Delete_DebtorCommsDetails = " DELETE [DebtorCommsDetails] "
			GetSQL_Delete_DebtorCommsDetails += " WHERE "
			GetSQL_Delete_DebtorCommsDetails += " [ID] = " & typDebtorCommsDetails.ID

		Catch ex As Exception
			GetSQL_Delete_DebtorCommsDetails = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns the SELECT used for both the grid and single-entity reads. Each type ID is LEFT
	''' JOINed to its own alias of [Param], so a row whose ID has no Param match still appears with
	''' a null code. The column aliases are the field names the grid columns, InitialiseDataset and
	''' both Populate overloads rely on.
	''' </summary>
	Public Shared Function GetSQL_DebtorCommsDetails(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

		GetSQL_DebtorCommsDetails = ""

		Try
			GetSQL_DebtorCommsDetails = " SELECT "
			GetSQL_DebtorCommsDetails += "  [DebtorCommsDetails].[ID] "
			GetSQL_DebtorCommsDetails += ", [DebtorID] "
			GetSQL_DebtorCommsDetails += ", [ExportMailingTypeID] as [ExportMailingTypeID]"
			GetSQL_DebtorCommsDetails += ", [Param_ExportMailing].[Code] as [ExportMailingType]"
			GetSQL_DebtorCommsDetails += ", [DeliveryMethodID] as [DeliveryMethodID]"
			GetSQL_DebtorCommsDetails += ", [Param_DeliveryMethod].[Code]  as [DeliveryMethod]"
			GetSQL_DebtorCommsDetails += ", [Param_DeliveryMethod].[Description] as [DeliveryMethodDesc]"
			GetSQL_DebtorCommsDetails += ", [EmailTypeID] as [EmailTypeID]"
			GetSQL_DebtorCommsDetails += ", [Param_Email].[Code] as [EmailType]"
			GetSQL_DebtorCommsDetails += ", [AttachFileFormatTypeID] as [AttachFileFormatTypeID]"
			GetSQL_DebtorCommsDetails += ", [Param_AttachFileFormatType].[Code] as [AttachFileFormatType]"

			GetSQL_DebtorCommsDetails += " FROM [DebtorCommsDetails] "
			GetSQL_DebtorCommsDetails += " LEFT JOIN [Param] AS [Param_Email] ON [Param_Email].[ID] = [DebtorCommsDetails].[EmailTypeID] "
			GetSQL_DebtorCommsDetails += " LEFT JOIN [Param] AS [Param_ExportMailing] ON [Param_ExportMailing].[ID] = [DebtorCommsDetails].[ExportMailingTypeID] "
			GetSQL_DebtorCommsDetails += " LEFT JOIN [Param] AS [Param_DeliveryMethod] ON [Param_DeliveryMethod].[ID] = [DebtorCommsDetails].[DeliveryMethodID] "
			GetSQL_DebtorCommsDetails += " LEFT JOIN [Param] AS [Param_AttachFileFormatType] ON [Param_AttachFileFormatType].[ID] = [DebtorCommsDetails].[AttachFileFormatTypeID] "

			' sCondition is appended verbatim after the last join, which already ends in a space,
			' so it must carry its own WHERE or ORDER BY keyword; an empty string returns every
			' row.
			GetSQL_DebtorCommsDetails += sCondition

		Catch ex As Exception
			GetSQL_DebtorCommsDetails = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Same columns and joins as GetSQL_DebtorCommsDetails, but TOP 1 limits the result to a single
	''' row. Which row that is depends on any ORDER BY the caller puts in sCondition.
	''' </summary>
	Public Shared Function GetSQL_DebtorCommsDetailsForInvoice(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

		GetSQL_DebtorCommsDetailsForInvoice = ""

		Try
			GetSQL_DebtorCommsDetailsForInvoice = " SELECT top 1"
			GetSQL_DebtorCommsDetailsForInvoice += "  [DebtorCommsDetails].[ID] "
			GetSQL_DebtorCommsDetailsForInvoice += ", [DebtorID] "
			GetSQL_DebtorCommsDetailsForInvoice += ", [ExportMailingTypeID] as [ExportMailingTypeID]"
			GetSQL_DebtorCommsDetailsForInvoice += ", [Param_ExportMailing].[Code] as [ExportMailingType]"
			GetSQL_DebtorCommsDetailsForInvoice += ", [DeliveryMethodID] as [DeliveryMethodID]"
			GetSQL_DebtorCommsDetailsForInvoice += ", [Param_DeliveryMethod].[Code]  as [DeliveryMethod]"
			GetSQL_DebtorCommsDetailsForInvoice += ", [Param_DeliveryMethod].[Description] as [DeliveryMethodDesc]"
			GetSQL_DebtorCommsDetailsForInvoice += ", [EmailTypeID] as [EmailTypeID]"
			GetSQL_DebtorCommsDetailsForInvoice += ", [Param_Email].[Code] as [EmailType]"
			GetSQL_DebtorCommsDetailsForInvoice += ", [AttachFileFormatTypeID] as [AttachFileFormatTypeID]"
			GetSQL_DebtorCommsDetailsForInvoice += ", [Param_AttachFileFormatType].[Code] as [AttachFileFormatType]"

			GetSQL_DebtorCommsDetailsForInvoice += " FROM [DebtorCommsDetails] "
			GetSQL_DebtorCommsDetailsForInvoice += " LEFT JOIN [Param] AS [Param_Email] ON [Param_Email].[ID] = [DebtorCommsDetails].[EmailTypeID] "
			GetSQL_DebtorCommsDetailsForInvoice += " LEFT JOIN [Param] AS [Param_ExportMailing] ON [Param_ExportMailing].[ID] = [DebtorCommsDetails].[ExportMailingTypeID] "
			GetSQL_DebtorCommsDetailsForInvoice += " LEFT JOIN [Param] AS [Param_DeliveryMethod] ON [Param_DeliveryMethod].[ID] = [DebtorCommsDetails].[DeliveryMethodID] "
			GetSQL_DebtorCommsDetailsForInvoice += " LEFT JOIN [Param] AS [Param_AttachFileFormatType] ON [Param_AttachFileFormatType].[ID] = [DebtorCommsDetails].[AttachFileFormatTypeID] "

			GetSQL_DebtorCommsDetailsForInvoice += sCondition

		Catch ex As Exception
			GetSQL_DebtorCommsDetailsForInvoice = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Chooses the statement for one entity. Deleted with ID &gt; 0 gives a DELETE, deleted with ID
	''' 0 gives an empty string, and not deleted gives an UPDATE when ID &gt; 0 or an INSERT
	''' otherwise. An empty result means nothing to run.
	''' </summary>
	Public Shared Function GetSQL_SaveDebtorCommsDetails(ByVal typTDebtorCommsDetails As LANTAVIA.Entities.cls_DebtorCommsDetails, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

		GetSQL_SaveDebtorCommsDetails = ""
		Try
			With typTDebtorCommsDetails
				'Do we delete or insert/update
				If ._IsDeleted Then
					If .ID > 0 Then
						GetSQL_SaveDebtorCommsDetails = GetSQL_SaveDebtorCommsDetails & GetSQL_Delete_DebtorCommsDetails(typTDebtorCommsDetails, typConnection)
					End If
				Else
					'Is this insert or update
					If .ID > 0 Then
						GetSQL_SaveDebtorCommsDetails = GetSQL_SaveDebtorCommsDetails & GetSQL_Update_DebtorCommsDetails(typTDebtorCommsDetails, typConnection)
					Else
						GetSQL_SaveDebtorCommsDetails = GetSQL_SaveDebtorCommsDetails & GetSQL_Insert_DebtorCommsDetails(typTDebtorCommsDetails, typConnection)
					End If
				End If
			End With
		Catch ex As Exception
			GetSQL_SaveDebtorCommsDetails = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Runs the full SELECT with the caller's clause and maps only the first returned row; further
	''' matches are ignored. No match gives a blank entity with ID 0.
	''' </summary>
	Public Shared Function GetDebtorCommsDetails(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_DebtorCommsDetails

		GetDebtorCommsDetails = New LANTAVIA.Entities.cls_DebtorCommsDetails

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_DebtorCommsDetails(typConnection, sSearchClause)
			GetDebtorCommsDetails = Populate_DebtorCommsDetails(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Function
		End Try

	End Function

	''' <summary>
	''' As GetDebtorCommsDetails, but through the TOP 1 query, so at most one row is fetched.
	''' </summary>
	Public Shared Function GetDebtorCommsDetailsForInvoice(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_DebtorCommsDetails

		GetDebtorCommsDetailsForInvoice = New LANTAVIA.Entities.cls_DebtorCommsDetails

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_DebtorCommsDetailsForInvoice(typConnection, sSearchClause)
			GetDebtorCommsDetailsForInvoice = Populate_DebtorCommsDetails(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Function
		End Try

	End Function

#End Region

#Region "Grids Handling Routines"

	''' <summary>
	''' Must run once per grid before editing. It records the grid, view and connection for the
	''' event handlers, builds the nine columns, caches their indexes and attaches the key,
	''' cell-change and editor-shown handlers.
	''' </summary>
	Public Sub SetTableStyle(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

		Dim clsTableStyle As LANTAVIAGrid.clsXtraDBGridTableStyle
		Dim gdcExportMailingTypeID As New LANTAVIAGrid.DataGridTextColumn
		Dim gdcExportMailingType As New LANTAVIAGrid.DataGridTextColumn
		Dim gdcDeliveryMethodID As New LANTAVIAGrid.DataGridTextColumn
		Dim gdcDeliveryMethod As New LANTAVIAGrid.DataGridTextColumn
		Dim gdcDeliveryMethodDesc As New LANTAVIAGrid.DataGridTextColumn
		Dim gdcEmailTypeID As New LANTAVIAGrid.DataGridTextColumn
		Dim gdcEmailType As New LANTAVIAGrid.DataGridTextColumn
		Dim gdcAttachFileFormatTypeID As New LANTAVIAGrid.DataGridTextColumn
		Dim gdcAttachFileFormatType As New LANTAVIAGrid.DataGridTextColumn

		Try
			' A grid that already has a table style is left alone, so a second call neither adds a
			' duplicate style nor attaches the handlers twice. It also does not replace the grid
			' and connection held by this instance.
			If grdGrid.TableStyles.Count > 0 Then Exit Sub
			_grdGrid = grdGrid
			_grdGridView = CType(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView)
			_typConnection = typConnection

			' ID columns get width 0 and no caption, while the code columns beside them are shown;
			' the handlers keep each ID and its code in step.
			gcmlFunction.SetGridCol(gdcExportMailingTypeID, "ExportMailingTypeID", "", 0, HorizontalAlignment.Left, "", 1)
			gcmlFunction.SetGridCol(gdcExportMailingType, "ExportMailingType", "Type", 100, HorizontalAlignment.Left, "", 1)
			gcmlFunction.SetGridCol(gdcDeliveryMethodID, "DeliveryMethodID", "", 0, HorizontalAlignment.Left, "", 1)
			gcmlFunction.SetGridCol(gdcDeliveryMethod, "DeliveryMethod", "Method", 100, HorizontalAlignment.Left, "", 1)
			gcmlFunction.SetGridCol(gdcDeliveryMethodDesc, "DeliveryMethodDesc", "Description", 100, HorizontalAlignment.Left, "", 1)
			gcmlFunction.SetGridCol(gdcEmailTypeID, "EmailTypeID", "", 0, HorizontalAlignment.Left, "", 1)
			gcmlFunction.SetGridCol(gdcEmailType, "EmailType", "Email Type", 100, HorizontalAlignment.Left, "", 1)
			gcmlFunction.SetGridCol(gdcAttachFileFormatTypeID, "AttachFileFormatTypeID", "", 0, HorizontalAlignment.Left, "", 1)
			gcmlFunction.SetGridCol(gdcAttachFileFormatType, "AttachFileFormatType", "File Type", 100, HorizontalAlignment.Left, "", 1)

			clsTableStyle = New LANTAVIAGrid.clsXtraDBGridTableStyle(grdGrid)
			With clsTableStyle
				' "Table" matches the DataMember set by SetGrid and the table name in
				' InitialiseDataset, so the style binds to the loaded data.
				.MappingName = "Table"
				.RowHeadersVisible = False
				.AllowSorting = True

				.GridColumnStyles.Add(gdcExportMailingTypeID)
				.GridColumnStyles.Add(gdcExportMailingType)
				.GridColumnStyles.Add(gdcDeliveryMethodID)
				.GridColumnStyles.Add(gdcDeliveryMethod)
				.GridColumnStyles.Add(gdcDeliveryMethodDesc)
				.GridColumnStyles.Add(gdcEmailTypeID)
				.GridColumnStyles.Add(gdcEmailType)
				.GridColumnStyles.Add(gdcAttachFileFormatTypeID)
				.GridColumnStyles.Add(gdcAttachFileFormatType)
			End With

			grdGrid.TableStyles.Add(clsTableStyle)
			With grdGrid.TableStyles(0).GridColumnStyles
			End With
			' Indexes are read only after the style is added, because ColIndex resolves names
			' against the grid's columns.
			_iExportMailingTypeIDColumnIndex = grdGrid.ColIndex("ExportMailingTypeID")
			_iExportMailingTypeColumnIndex = grdGrid.ColIndex("ExportMailingType")
			_iDeliveryMethodIDColumnIndex = grdGrid.ColIndex("DeliveryMethodID")
			_iDeliveryMethodColumnIndex = grdGrid.ColIndex("DeliveryMethod")
			_iDeliveryMethodDescColumnIndex = grdGrid.ColIndex("DeliveryMethodDesc")
			_iEmailTypeIDColumnIndex = grdGrid.ColIndex("EmailTypeID")
			_iEmailTypeColumnIndex = grdGrid.ColIndex("EmailType")
			_iAttachFileFormatTypeIDColumnIndex = grdGrid.ColIndex("AttachFileFormatTypeID")
			_iAttachFileFormatTypeColumnIndex = grdGrid.ColIndex("AttachFileFormatType")

			AddHandler grdGrid.ProcessGridKey, New KeyEventHandler(AddressOf gdvDelivery_ProcessGridKey)
			AddHandler CType(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView).CellValueChanged, New DevExpress.XtraGrid.Views.Base.CellValueChangedEventHandler(AddressOf gdvDelivery_CellValueChanged)
			AddHandler CType(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView).ShownEditor, AddressOf gdvDelivery_ShownEditor

			' Without the EBS module the delivery method and email type cannot be typed into. The
			' delivery method is then filled from the export mailing type handlers instead.
			If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Mod_EBS, typConnection, False) = False Then
				gdcDeliveryMethod.ReadOnly = True
				gdcEmailType.ReadOnly = True
			End If
			' The description is always read-only because it is only ever copied from the chosen
			' delivery method parameter.
			gdcDeliveryMethodDesc.ReadOnly = True
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Keeps a blank entry line at the bottom of the grid. A new row is added when the table is
	''' empty or its last row already has an export mailing type code, so repeated calls never stack
	''' up more than one blank row.
	''' </summary>
	Public Shared Sub AddNewDeliveryLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal grdDelivery As LANTAVIAGrid.XtraDBGrid)

		Dim dtsDelivery As DataSet
		Dim drwNewRow As DataRow

		Try
			dtsDelivery = grdDelivery.DataSource
			If IsNothing(dtsDelivery) Then Exit Sub

			' Example: with three rows and the last row's ExportMailingType "X", a fourth blank
			' row is added; if the last row's code is blank, no row is added.
			If typConnection.dbcConnector.DatasetIsEmpty(dtsDelivery) = TrueFalseErrorType.True OrElse dtsDelivery.Tables(0).Rows(dtsDelivery.Tables(0).Rows.Count - 1).Item("ExportMailingType").ToString <> "" Then
				drwNewRow = dtsDelivery.Tables(0).NewRow
				dtsDelivery.Tables(0).Rows.Add(drwNewRow)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Runs after the user changes a cell, sends the edit to the lookup for that column, then makes
	''' sure a blank line follows.
	''' </summary>
	Private Sub gdvDelivery_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs)

		Try

			' Returning while _bIsLoading is set stops the cell writes made below from re-entering
			' this handler.
			If _bIsLoading Or _grdGrid.DataSource Is Nothing Then Exit Sub

			_bIsLoading = True
			If Not _grdGridView.ActiveEditor Is Nothing Then
				' Closing an open editor commits its value, so the column handlers read the typed
				' text from the cell rather than the value before the edit.
				_grdGridView.CloseEditor()
			End If

			Select Case e.Column.FieldName
				Case "ExportMailingType"
					colExportMailingType_ValueChanged(sender, New System.EventArgs)
				Case "DeliveryMethod"
					colDeliveryMethod_ValueChanged(sender, New System.EventArgs)
				Case "EmailType"
					colEmailType_ValueChanged(sender, New System.EventArgs)
				Case "AttachFileFormatType"
					colAttachFileFormatType_ValueChanged(sender, New System.EventArgs)
			End Select

			AddNewDeliveryLine(_typConnection, _grdGrid)
			_bIsLoading = False
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			' The flag is also cleared on error; otherwise every later edit would be ignored by
			' the guard above.
			_bIsLoading = False
		End Try

	End Sub

	''' <summary>
	''' Intercepts the browse key on the four lookup columns and opens the matching parameter
	''' browse. Nothing happens while the view is not editable or is read-only.
	''' </summary>
	Private Sub gdvDelivery_ProcessGridKey(sender As Object, e As KeyEventArgs)

		Try
			If Not _grdGridView.OptionsBehavior.Editable Or _grdGridView.OptionsBehavior.ReadOnly Then Exit Sub

			If gcmlFunction.IsBrowseKeyPressed(e) Then
				' Marking the key handled keeps the grid from also acting on it.
				e.Handled = True
				Select Case _grdGridView.FocusedColumn.FieldName
					Case "ExportMailingType"
						colExportMailingType_Keydown(sender, e)
					Case "DeliveryMethod"
						colDeliveryMethod_Keydown(sender, e)
					Case "EmailType"
						colEmailType_Keydown(sender, e)
					Case "AttachFileFormatType"
						colAttachFileFormatType_Keydown(sender, e)
				End Select
				AddNewDeliveryLine(_typConnection, _grdGrid)
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Colours the open editor so the four lookup columns, which accept the browse key, look
	''' different from the others; any other column gets the standard window colour.
	''' </summary>
	Private Sub gdvDelivery_ShownEditor(sender As Object, e As EventArgs)

		Try
			If _grdGridView.OptionsBehavior.ReadOnly Then Exit Sub

			Select Case _grdGridView.FocusedColumn.FieldName
				Case "ExportMailingType"
					_grdGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
				Case "DeliveryMethod"
					_grdGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
				Case "EmailType"
					_grdGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
				Case "AttachFileFormatType"
					_grdGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
				Case Else
					_grdGridView.ActiveEditor.BackColor = System.Drawing.SystemColors.Window
			End Select

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Builds an empty table named "Table" with the same column names as the SELECT aliases, so the
	''' grid still has columns to bind to when the query fails.
	''' </summary>
	Private Shared Function InitialiseDataset(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As System.Data.DataSet

		Dim dtsDataSet As System.Data.DataSet
		Dim drcDataColumnCollection As DataColumnCollection

		dtsDataSet = New System.Data.DataSet
		dtsDataSet.Tables.Add(New System.Data.DataTable("Table"))
		drcDataColumnCollection = dtsDataSet.Tables(0).Columns

		drcDataColumnCollection.Add(New DataColumn("ID", GetType(Long)))
		drcDataColumnCollection.Add(New DataColumn("DebtorID", GetType(Long)))
		drcDataColumnCollection.Add(New DataColumn("ExportMailingTypeID", GetType(Long)))
		drcDataColumnCollection.Add(New DataColumn("ExportMailingType", GetType(String)))
		drcDataColumnCollection.Add(New DataColumn("DeliveryMethodID", GetType(Long)))
		drcDataColumnCollection.Add(New DataColumn("DeliveryMethod", GetType(String)))
		drcDataColumnCollection.Add(New DataColumn("DeliveryMethodDesc", GetType(String)))
		drcDataColumnCollection.Add(New DataColumn("EmailTypeID", GetType(Long)))
		drcDataColumnCollection.Add(New DataColumn("EmailType", GetType(String)))
		drcDataColumnCollection.Add(New DataColumn("AttachFileFormatTypeID", GetType(Long)))
		drcDataColumnCollection.Add(New DataColumn("AttachFileFormatType", GetType(String)))

		Return dtsDataSet

	End Function

	''' <summary>
	''' Loads every row for one debtor as a DataSet for the grid. A query error is replaced by the
	''' empty schema from InitialiseDataset. If an exception is raised first, the DataSet created at
	''' the top, with no tables, is returned.
	''' </summary>
	Public Shared Function GetDebtorCommsDetails_Grid(ByVal lDebtorID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet

		Dim dtsDataset As DataSet = New DataSet()
		Dim sSQL As String = ""
		Dim sSearchClause As String = ""

		Try

			sSearchClause = " WHERE "
			' The debtor ID is appended as a plain number, for example WHERE [DebtorID] = 42.
			sSearchClause = sSearchClause & " [DebtorID] = " & lDebtorID
			sSQL = GetSQL_DebtorCommsDetails(typConnection, sSearchClause)

			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
				dtsDataset = InitialiseDataset(typConnection)
			End If

			' SetDefault is applied to whichever dataset will be returned, loaded or initialised.
			gcmlFunction.SetDefault(dtsDataset, "")
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return dtsDataset

	End Function

	''' <summary>
	''' Binds the debtor's rows to the grid. DataMember must be "Table" to match the table style
	''' mapping and the table name in InitialiseDataset.
	''' </summary>
	Public Shared Sub SetGrid(ByRef grdDelivery As LANTAVIAGrid.XtraDBGrid, ByVal lDebtorID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

		Try
			With grdDelivery
				.DataSource = GetDebtorCommsDetails_Grid(lDebtorID, typConnection)
				.DataMember = "Table"
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Browse-key handler for the export mailing type. A pick with an ID above zero is written to
	''' the current row with its text; an ID of zero leaves the row unchanged.
	''' </summary>
	Private Sub colExportMailingType_Keydown(sender As Object, e As KeyEventArgs)

		Dim lID As Long
		Dim ablParameter As AdvancedTextBox.AdvancedTextBox

		Try
			If gcmlFunction.IsBrowseKeyPressed(e) Then
				ablParameter = New AdvancedTextBox.AdvancedTextBox
				_typConnection.prmParameters.BrowseParameter("EXPORT_MAILING_TYPE", ablParameter, Nothing, lID, "", Nothing)

				If lID > 0 Then
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lID
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = ablParameter.Text
					' Without the EBS module the delivery columns are read-only, so picking a
					' mailing type also sets the delivery method to the INVOICE_METHOD parameter
					' whose code is "PRINTED". If that code is not found, the delivery columns are
					' left as they were.
					If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Mod_EBS, _typConnection, False) = False Then
						Dim sSearchCode As String = ""
						Dim lInvoiceMethodID As Long
						sSearchCode = "PRINTED"
						If _typConnection.prmParameters.SearchParamID("INVOICE_METHOD", SearchParam_Types.SearchParam_Types_Code, sSearchCode, lInvoiceMethodID, Nothing) = RecordsFound.Found Then
							Dim invoicemethod As LANTAVIA.Entities.cls_Param
							invoicemethod = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lInvoiceMethodID)
							_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lInvoiceMethodID
							_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = invoicemethod.Code
							_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = invoicemethod.Description
						End If
					End If
				End If
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Resolves a typed export mailing type code in the current row. The ID is cleared first, so it
	''' ends up 0 unless the code is found or a browse pick is made. A row left with all four IDs at
	''' 0 is later flagged deleted by the instance Populate_DebtorCommsDetails.
	''' </summary>
	Private Sub colExportMailingType_ValueChanged(sender As Object, e As EventArgs)

		Dim sSearchCode As String
		Dim lID As Long
		Dim invoicemethod As LANTAVIA.Entities.cls_Param
		Dim lBrowseID As Long

		Try
			sSearchCode = ""
			Dim ablParameter As New AdvancedTextBox.AdvancedTextBox

			_grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = 0
			sSearchCode = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex).ToString
			' Without EBS the delivery method depends only on the mailing type, so its three cells
			' are cleared and refilled only if a mailing type is resolved below.
			If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Mod_EBS, _typConnection, False) = False Then
				_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = 0
				_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = ""
				_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = ""
			End If
			If Not sSearchCode.Trim = "" Then
				' A code found as typed is rewritten with the stored Code, so the cell shows the
				' parameter's own code.
				If _typConnection.prmParameters.SearchParamID("EXPORT_MAILING_TYPE", SearchParam_Types.SearchParam_Types_Code, sSearchCode, lID, Nothing) = RecordsFound.Found Then
					invoicemethod = _typConnection.prmParameters.GetParamClass("EXPORT_MAILING_TYPE", lID)
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lID
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = invoicemethod.Code
					If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Mod_EBS, _typConnection, False) = False Then
						sSearchCode = "PRINTED"
						If _typConnection.prmParameters.SearchParamID("INVOICE_METHOD", SearchParam_Types.SearchParam_Types_Code, sSearchCode, lID, Nothing) = RecordsFound.Found Then
							invoicemethod = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lID)
							_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lID
							_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = invoicemethod.Code
							_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = invoicemethod.Description
						End If
					End If
				Else
					' No exact match opens the browse seeded with the typed text; cancelling
					' leaves the ID at 0 while the typed text stays in the cell.
					_typConnection.prmParameters.BrowseParameter("EXPORT_MAILING_TYPE", ablParameter, Nothing, lBrowseID, sSearchCode, Nothing)
					If lBrowseID > 0 Then
						_grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lBrowseID
						_grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = ablParameter.Text
						If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Mod_EBS, _typConnection, False) = False Then
							sSearchCode = "PRINTED"
							If _typConnection.prmParameters.SearchParamID("INVOICE_METHOD", SearchParam_Types.SearchParam_Types_Code, sSearchCode, lID, Nothing) = RecordsFound.Found Then
								invoicemethod = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lID)
								_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lID
								_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = invoicemethod.Code
								_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = invoicemethod.Description
							End If
						End If
					End If
				End If
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Browse-key handler for the delivery method, active only when the EBS module is installed,
	''' which is also when the column can be edited.
	''' </summary>
	Private Sub colDeliveryMethod_Keydown(sender As Object, e As KeyEventArgs)

		Dim lID As Long

		Try
			If Not clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Mod_EBS, _typConnection, False) = True Then Exit Sub
			If gcmlFunction.IsBrowseKeyPressed(e) Then
				Dim ablParameter As AdvancedTextBox.AdvancedTextBox
				ablParameter = New AdvancedTextBox.AdvancedTextBox
				_typConnection.prmParameters.BrowseParameter("INVOICE_METHOD", ablParameter, Nothing, lID, "", Nothing)
				Dim invoicemethod As LANTAVIA.Entities.cls_Param
				' The parameter is fetched before the ID is checked, but only used when a pick
				' above zero was made; its Description fills the read-only description column.
				invoicemethod = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lID)
				If lID > 0 Then
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lID
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = ablParameter.Text
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = invoicemethod.Description
				End If
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Resolves a typed delivery method code. ID and description are cleared first, so both stay
	''' empty unless the code is found or a browse pick is made; a found code is rewritten with its
	''' stored Code and description.
	''' </summary>
	Private Sub colDeliveryMethod_ValueChanged(sender As Object, e As EventArgs)

		Dim sSearchCode As String
		Dim lID As Long
		Dim invoicemethod As LANTAVIA.Entities.cls_Param
		Dim lBrowseID As Long

		Try
			sSearchCode = ""
			Dim ablParameter As New AdvancedTextBox.AdvancedTextBox
			_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = 0
			_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = ""
			sSearchCode = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex).ToString
			If Not sSearchCode.Trim = "" Then
				If _typConnection.prmParameters.SearchParamID("INVOICE_METHOD", SearchParam_Types.SearchParam_Types_Code, sSearchCode, lID, Nothing) = RecordsFound.Found Then
					invoicemethod = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lID)
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lID
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = invoicemethod.Code
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = invoicemethod.Description
				Else
					_typConnection.prmParameters.BrowseParameter("INVOICE_METHOD", ablParameter, Nothing, lBrowseID, sSearchCode, Nothing)
					invoicemethod = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lBrowseID)
					If lBrowseID > 0 Then
						_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lBrowseID
						_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = ablParameter.Text
						_grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = invoicemethod.Description
					End If
				End If
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Browse-key handler for the email type, active only with the EBS module installed, matching
	''' the column being read-only otherwise.
	''' </summary>
	Private Sub colEmailType_Keydown(sender As Object, e As KeyEventArgs)

		Dim lID As Long

		Try
			If Not clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Mod_EBS, _typConnection, False) = True Then Exit Sub
			If gcmlFunction.IsBrowseKeyPressed(e) Then
				Dim ablParameter As AdvancedTextBox.AdvancedTextBox
				ablParameter = New AdvancedTextBox.AdvancedTextBox
				_typConnection.prmParameters.BrowseParameter("EMAIL_TYPE", ablParameter, Nothing, lID, "", Nothing)

				If lID > 0 Then
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lID
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = ablParameter.Text
				End If
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Resolves a typed email type code against EMAIL_TYPE parameters. The ID is cleared first and
	''' set only by an exact code match or a browse pick above zero.
	''' </summary>
	Private Sub colEmailType_ValueChanged(sender As Object, e As EventArgs)

		Dim sSearchCode As String
		Dim lID As Long
		Dim invoicemethod As LANTAVIA.Entities.cls_Param
		Dim lBrowseID As Long

		Try
			sSearchCode = ""
			Dim ablParameter As New AdvancedTextBox.AdvancedTextBox
			_grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = 0
			sSearchCode = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex).ToString
			If Not sSearchCode.Trim = "" Then
				If _typConnection.prmParameters.SearchParamID("EMAIL_TYPE", SearchParam_Types.SearchParam_Types_Code, sSearchCode, lID, Nothing) = RecordsFound.Found Then
					invoicemethod = _typConnection.prmParameters.GetParamClass("EMAIL_TYPE", lID)
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lID
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = invoicemethod.Code
				Else
					_typConnection.prmParameters.BrowseParameter("EMAIL_TYPE", ablParameter, Nothing, lBrowseID, sSearchCode, Nothing)
					If lBrowseID > 0 Then
						_grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lBrowseID
						_grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = ablParameter.Text
					End If
				End If
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Browse-key handler for the attachment file type. Unlike delivery method and email type it
	''' has no module check, so it works with or without EBS.
	''' </summary>
	Private Sub colAttachFileFormatType_Keydown(sender As Object, e As KeyEventArgs)

		Dim lID As Long

		Try
			If gcmlFunction.IsBrowseKeyPressed(e) Then
				Dim ablParameter As AdvancedTextBox.AdvancedTextBox
				ablParameter = New AdvancedTextBox.AdvancedTextBox
				_typConnection.prmParameters.BrowseParameter("EMAIL_ATTACH_FILE_TYPE", ablParameter, Nothing, lID, "", Nothing)

				If lID > 0 Then
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lID
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = ablParameter.Text
				End If
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Resolves a typed attachment file type code against EMAIL_ATTACH_FILE_TYPE parameters. The ID
	''' is cleared first, then set from an exact match or from the browse seeded with the typed
	''' text; a blank cell leaves it at 0.
	''' </summary>
	Private Sub colAttachFileFormatType_ValueChanged(sender As Object, e As EventArgs)

		Dim sSearchCode As String
		Dim lID As Long
		Dim invoicemethod As LANTAVIA.Entities.cls_Param
		Dim lBrowseID As Long

		Try
			sSearchCode = ""
			Dim ablParameter As New AdvancedTextBox.AdvancedTextBox
			_grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = 0
			sSearchCode = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex).ToString
			If Not sSearchCode.Trim = "" Then
				If _typConnection.prmParameters.SearchParamID("EMAIL_ATTACH_FILE_TYPE", SearchParam_Types.SearchParam_Types_Code, sSearchCode, lID, Nothing) = RecordsFound.Found Then
					invoicemethod = _typConnection.prmParameters.GetParamClass("EMAIL_ATTACH_FILE_TYPE", lID)
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lID
					_grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = invoicemethod.Code
				Else
					_typConnection.prmParameters.BrowseParameter("EMAIL_ATTACH_FILE_TYPE", ablParameter, Nothing, lBrowseID, sSearchCode, Nothing)
					If lBrowseID > 0 Then
						_grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lBrowseID
						_grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = ablParameter.Text
					End If
				End If
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

#End Region

End Class
