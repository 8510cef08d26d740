#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

#Region " Imports "

Imports LANTAVIA.Entities
Imports CentralHandlerLibrary.IHandler
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

#End Region

''' <summary>
''' Shared helpers for the TaskActions table. Each save is a single statement run with ExecSQL, with
''' no transaction and no child rows. Failures go to chlHandler.Err_Handler instead of being thrown.
''' </summary>
Public Class clsTaskActions

#Region "cls_TaskActions Functions"

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Populate the attributes of 'TaskActions' class with the first row of the inputted dataset.
	''' </summary>
	''' <param name="dtsDataset">The dataset holding the data.</param>
	''' <param name="typConnection">Connection Variable to pass into Stored Procedure.</param>
	''' <param name="lRow">The row to fill from.</param>
	''' <returns>A cls_TaskActions with data matching the first row of the dataset that's passed in.</returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overloads Shared Function Populate_TaskActions( _
	  ByVal dtsDataset As DataSet, _
	  ByVal typConnection As IConnectionVars, _
	  Optional ByVal lRow As Long = 0) As cls_TaskActions

		Dim typTaskActions As New cls_TaskActions

		Try
			' An empty dataset or an error returns a new, unfilled object, and only an error is
			' reported.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.True
				Case TrueFalseErrorType.False
					' lRow is a Long but the row index is an Integer. A value above
					' Integer.MaxValue, such as 3000000000, throws OverflowException, which is
					' caught and reported.
					Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(CType(lRow, Integer))
					With typTaskActions
						.ID = CType(dtrRow("ID"), Long)
						' The enum casts do not check the stored number. A value not defined in
						' eTaskActionType, ReferenceType or eTaskActionStatus is carried through
						' as it is.
						.ActionType = CType(dtrRow("ActionType"), eTaskActionType)
						.ReferenceType = CType(dtrRow("ReferenceType"), ReferenceType)
						.ReferenceID = CType(dtrRow("ReferenceID"), Long)
						.Status = CType(dtrRow("Status"), eTaskActionStatus)
						' NULL dates keep the object's default. Notes uses ToString, so a NULL
						' becomes an empty string.
						If Not IsDBNull(dtrRow("EnteredDate")) Then
							.EnteredDate = CType(dtrRow("EnteredDate"), Date)
						End If

						If Not IsDBNull(dtrRow("ProcessedDate")) Then
							.ProcessedDate = CType(dtrRow("ProcessedDate"), Date)
						End If

						.Notes = dtrRow("Notes").ToString


					End With
					dtrRow = Nothing
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return typTaskActions
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' This routine updates details of cls_TaskActions object passed into database
	''' defined in typConnection.
	''' </summary>
	''' <param name="typTaskActions">A 'TaskActions' object to be updated.</param>
	''' <param name="typConnection">Connection Variable to pass into Stored Procedure.</param>
	''' <returns>Boolean value representing if the update was successful.</returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overloads Shared Function UpdateTaskActions( _
	  ByVal typTaskActions As cls_TaskActions, _
	  ByVal typConnection As IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String = ""
			sSQL = clsTaskActions.GetSQL_Update_TaskActions(typTaskActions, typConnection)
			' A False result is reported with the connector's stored error, which is not cleared
			' here.
			bResult = typConnection.dbcConnector.ExecSQL(sSQL)
			If bResult = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return bResult
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' This routine inserts details of cls_TaskActions object passed into database
	''' defined in typConnection.
	''' </summary>
	''' <param name="typTaskActions">A 'TaskActions' object to be added.</param>
	''' <param name="typConnection">Connection Variable to pass into Stored Procedure.</param>
	''' <returns>Boolean value representing if the insert was successful.</returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overloads Shared Function InsertTaskActions( _
	  ByVal typTaskActions As cls_TaskActions, _
	  ByVal typConnection As IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String = ""

			sSQL = clsTaskActions.GetSQL_Insert_TaskActions(typTaskActions, typConnection)
			' The new row's ID is not read back, so typTaskActions.ID keeps its value after the
			' insert.
			bResult = typConnection.dbcConnector.ExecSQL(sSQL)
			If bResult = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return bResult
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' This routine creates the Insert SQL for a TaskActions object passed in.
	''' </summary>
	''' <param name="typTaskActions">A 'TaskActions' object to be converted to an Insert SQL Statement.</param>
	''' <param name="typConnection">Connection Variable to pass into Stored Procedure.</param>
	''' <returns>A string representing the SQL Insert Statement for the inputted TaskActions.</returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overloads Shared Function GetSQL_Insert_TaskActions( _
	  ByVal typTaskActions As cls_TaskActions, _
	  ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typTaskActions
				sSQL = " INSERT INTO [TaskActions] "
				sSQL &= " ( "
				sSQL &= "  [ActionType] "
				sSQL &= ", [ReferenceType] "
				sSQL &= ", [ReferenceID] "
				sSQL &= ", [Status] "
				sSQL &= ", [EnteredDate] "
				sSQL &= ", [ProcessedDate] "
				sSQL &= ", [Notes] "


				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & CType(.ActionType, Integer).ToString
				sSQL &= ", " & CType(.ReferenceType, Integer).ToString
				sSQL &= ", " & .ReferenceID
				sSQL &= ", " & CType(.Status, Integer).ToString
				' EnteredDate is always taken from the client clock at build time through
				' Date2SQL, so the object's EnteredDate is not used. The header class uses the
				' server's getdate() instead.
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(Now())
				' ProcessedDate is written as the object holds it, including its default when it
				' was never set.
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ProcessedDate)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)


				sSQL &= " ) "
			End With
		Catch exExcept As Exception
			' On failure, a LogCriticalError call naming this method is returned in place of the
			' insert. InsertTaskActions then executes that call, and its result reflects that
			' call.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' This routine creates the Update SQL for a TaskActions object passed in.
	''' </summary>
	''' <param name="typTaskActions">A 'TaskActions' object to be converted to an Update SQL Statement.</param>
	''' <param name="typConnection">Connection Variable to pass into Stored Procedure.</param>
	''' <returns>A string representing the SQL Update Statement for the inputted TaskActions.</returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overloads Shared Function GetSQL_Update_TaskActions( _
	  ByVal typTaskActions As cls_TaskActions, _
	  ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typTaskActions
				sSQL = " UPDATE [TaskActions] "
				sSQL &= " SET "
				sSQL &= "  [ActionType] = " & CType(.ActionType, Integer).ToString
				sSQL &= ", [ReferenceType] = " & CType(.ReferenceType, Integer).ToString
				sSQL &= ", [ReferenceID] = " & CType(.ReferenceID, Long)
				sSQL &= ", [Status] = " & CType(.Status, Integer).ToString
				' Every column is overwritten from the object, EnteredDate included. The object
				' should therefore come from a load of the same row, or stored values are replaced
				' with its defaults.
				sSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
				sSQL &= ", [ProcessedDate] = " & typConnection.dbcConnector.Date2SQL(.ProcessedDate)
				sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)

				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				' The row is picked by the object's ID, so ID 12 gives " WHERE [ID] = 12".
				sSQL &= CType(.ID, Long)


			End With
		Catch exExcept As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Builds the statement only, and nothing here runs it. The row is chosen by typTaskActions.ID.
	''' </summary>
	Public Overloads Shared Function GetSQL_Delete_TaskActions(ByVal typTaskActions As cls_TaskActions, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [TaskActions] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typTaskActions.ID
		Catch exExcept As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' This routine generates the SQL needed to retrieve the required details of
	''' the TaskActions Table.
	''' </summary>
	''' <param name="typConnection">Connection Variable to pass into Stored Procedure.</param>
	''' <param name="sCondition">Optional parameter holding the SQL conditions to add to the Statement.</param>
	''' <returns>A string representing the SQL Select Statement for all TaskActions data.</returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overloads Shared Function GetSQL_TaskActions( _
	  ByVal typConnection As IConnectionVars, _
	  Optional ByVal sCondition As String = "") As String


		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [ActionType] "
			sSQL &= ", [ReferenceType] "
			sSQL &= ", [ReferenceID] "
			sSQL &= ", [Status] "
			sSQL &= ", [EnteredDate] "
			sSQL &= ", [ProcessedDate] "
			sSQL &= ", [Notes] "

			sSQL &= " FROM [TaskActions] "
			' sCondition is appended after FROM as it stands and must begin with a space, e.g. "
			' WHERE [Status] = 1". An empty condition selects all rows.
			sSQL &= sCondition
		Catch exExcept As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Retrieve a single instance of a 'TaskActions' class object based on
	''' the passed in ID.
	''' </summary>
	''' <param name="lTaskActionsID">The ID of the 'TaskActions' class object to be retrieved.</param>
	''' <param name="typConnection">Connection Variable to pass into Stored Procedure.</param>
	''' <returns>A cls_TaskActions representing the given information passed in.</returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overloads Shared Function GetTaskActions( _
	  ByVal lTaskActionsID As Long, _
	  ByVal typConnection As IConnectionVars) As cls_TaskActions
		Dim typTaskActions As New cls_TaskActions
		Try
			typTaskActions = clsTaskActions.GetTaskActions(" WHERE [ID] = " & lTaskActionsID, typConnection)
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try
		Return typTaskActions
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Retrieve a single instance of a 'TaskActions' class object based on
	''' the passed in Seach String.
	''' </summary>
	''' <param name="sSearchClause">The Search String.</param>
	''' <param name="typConnection">Connection Variable to pass into Stored Procedure.</param>
	''' <returns>A cls_TaskActions representing the first instance of the Search String passed in.</returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overloads Shared Function GetTaskActions( _
	  ByVal sSearchClause As String, _
	  ByVal typConnection As IConnectionVars) As cls_TaskActions

		Dim typTaskActions As New cls_TaskActions

		Try
			Dim sSQL As String = ""
			sSQL = clsTaskActions.GetSQL_TaskActions(typConnection, sSearchClause)
			' Only row 0 of the result is loaded, and further matches are ignored.
			typTaskActions = clsTaskActions.Populate_TaskActions(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return typTaskActions
	End Function

#End Region

End Class
