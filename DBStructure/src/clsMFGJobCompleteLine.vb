' Maps rows of the MFG_JobCompleteLine table to cls_MFG_JobCompleteLine entities and builds the
' SQL text that selects, inserts, updates and deletes them. Reads go from
' GetSQL_MFG_JobCompleteLine to the connector's GetDataSet and then to
' Populate_MFG_JobCompleteLine, which turns one row into an entity. PopulateCompleteLines repeats
' that for every row of a job and fills the job's CompletionLines array. All members use the
' handler and connector taken from the connection object in the constructor. Every method catches
' its own exceptions and passes them to the handler, so callers get an empty or partly filled
' result instead of an exception.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

Public Class clsMFGJobCompleteLine

	Private _chlHandler As CentralHandlerLibrary.Handler
	Private _dbcConnector As LANTAVIA.Interfaces.IDatabaseInterface
	Private _prmParam As New ManageParameters.clsManageParameters
	Private _mlpProcessor As Multilingual.Processor
	Private _typConnectionVars As LANTAVIA.Interfaces.IConnectionVars

	''' <summary>
	''' Takes the handler, connector, parameters and language processor from the shared connection
	''' object, so every instance works through the same collaborators as its caller.
	''' </summary>
	Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
		_typConnectionVars = typConnection
		_chlHandler = typConnection.chlHandler
		_dbcConnector = typConnection.dbcConnector
		_prmParam = typConnection.prmParameters
		_mlpProcessor = typConnection.mlpProcessor
		clsCommonFunctions.DebugWriteline(" ok " & System.Reflection.MethodBase.GetCurrentMethod().Name)
	End Sub


	''' <summary>
	''' lRow picks the row of the first table to read; the default of 0 suits single-record queries,
	''' and PopulateCompleteLines passes each row index in turn.
	''' </summary>
	Public Function Populate_MFG_JobCompleteLine(ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_MFG_JobCompleteLine
		Dim typMFG_JobCompleteLine As New LANTAVIA.Entities.cls_MFG_JobCompleteLine

		Try
			' Only a False result leads to a row being read. Unknown goes to the handler with the
			' connector's stored exception. Any other result returns the new, unfilled entity.
			Dim TrueFalseError As LANTAVIA.Enums.TrueFalseErrorType = _dbcConnector.DatasetIsEmpty(dtsDataset)
			If TrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.Unknown Then
				_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			ElseIf TrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.False Then
				With dtsDataset.Tables(0).Rows(CInt(lRow))
					typMFG_JobCompleteLine.ID = .Item("ID")
					' The three date columns are copied only when they are not DBNull, so a null
					' date leaves the entity's default value in place. The other columns are
					' assigned directly, apart from the two text columns read through ToString.
					If Not IsDBNull(.Item("CompleteDate")) Then typMFG_JobCompleteLine.CompleteDate = .Item("CompleteDate")
					typMFG_JobCompleteLine.WarehouseID = .Item("WarehouseID")
					typMFG_JobCompleteLine.Quantity = .Item("Quantity")
					' ToString turns a DBNull text column into an empty string instead of failing
					' the cast.
					typMFG_JobCompleteLine.SerialBatch = .Item("SerialBatch").ToString
					If Not IsDBNull(.Item("UseByDate")) Then typMFG_JobCompleteLine.UseByDate = .Item("UseByDate")
					typMFG_JobCompleteLine.BinLocationID = .Item("BinLocationID")
					typMFG_JobCompleteLine.Comment = .Item("Comment").ToString
					typMFG_JobCompleteLine.UserID = .Item("UserID")
					typMFG_JobCompleteLine.EmployeeID = .Item("EmployeeID")
					If Not IsDBNull(.Item("EnteredDate")) Then typMFG_JobCompleteLine.EnteredDate = .Item("EnteredDate")
					typMFG_JobCompleteLine.JobID = .Item("JobID")
				End With
			End If

		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typMFG_JobCompleteLine
	End Function


	''' <summary>
	''' The ID is not written. The eleven column names and the eleven values must stay in the same
	''' order, because SQL pairs them by position.
	''' </summary>
	Public Function GetSQL_Insert_MFG_JobCompleteLine(ByVal typMFG_JobCompleteLine As LANTAVIA.Entities.cls_MFG_JobCompleteLine) As String
		Dim sSQL As String = ""

		Try
			With typMFG_JobCompleteLine
				sSQL = " INSERT INTO [MFG_JobCompleteLine] "
				sSQL &= " ( "
				sSQL &= "  [CompleteDate] "
				sSQL &= ", [WarehouseID] "
				sSQL &= ", [Quantity] "
				sSQL &= ", [SerialBatch] "
				sSQL &= ", [UseByDate] "
				sSQL &= ", [BinLocationID] "
				sSQL &= ", [Comment] "
				sSQL &= ", [UserID] "
				sSQL &= ", [EmployeeID] "
				sSQL &= ", [EnteredDate] "
				sSQL &= ", [JobID] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				' Dates and text go through Date2SQL and Str2SQL for SQL formatting. Numeric
				' fields are concatenated as they are.
				sSQL &= "  " & _dbcConnector.Date2SQL(.CompleteDate)
				sSQL &= ", " & .WarehouseID
				sSQL &= ", " & .Quantity
				sSQL &= ", " & _dbcConnector.Str2SQL(.SerialBatch)
				sSQL &= ", " & _dbcConnector.Date2SQL(.UseByDate)
				sSQL &= ", " & .BinLocationID
				sSQL &= ", " & _dbcConnector.Str2SQL(.Comment)
				sSQL &= ", " & .UserID
				sSQL &= ", " & .EmployeeID
				sSQL &= ", " & _dbcConnector.Date2SQL(.EnteredDate)
				sSQL &= ", " & .JobID
				sSQL &= " ) "
			End With
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Writes the same eleven columns as the insert and selects the row by the entity's ID.
	''' </summary>
	Public Function GetSQL_Update_MFG_JobCompleteLine(ByVal typMFG_JobCompleteLine As LANTAVIA.Entities.cls_MFG_JobCompleteLine) As String
		Dim sSQL As String = ""

		Try
			With typMFG_JobCompleteLine
				sSQL = " UPDATE [MFG_JobCompleteLine] "
				sSQL &= " SET "
				sSQL &= "  [CompleteDate] = " & _dbcConnector.Date2SQL(.CompleteDate)
				sSQL &= ", [WarehouseID] = " & .WarehouseID
				sSQL &= ", [Quantity] = " & .Quantity
				sSQL &= ", [SerialBatch] = " & _dbcConnector.Str2SQL(.SerialBatch)
				sSQL &= ", [UseByDate] = " & _dbcConnector.Date2SQL(.UseByDate)
				sSQL &= ", [BinLocationID] = " & .BinLocationID
				sSQL &= ", [Comment] = " & _dbcConnector.Str2SQL(.Comment)
				sSQL &= ", [UserID] = " & .UserID
				sSQL &= ", [EmployeeID] = " & .EmployeeID
				sSQL &= ", [EnteredDate] = " & _dbcConnector.Date2SQL(.EnteredDate)
				sSQL &= ", [JobID] = " & .JobID
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				' With ID 42, the statement ends with " WHERE  [ID]  = 42".
				sSQL &= .ID
			End With
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function


	Public Function GetSQL_Delete_MFG_JobCompleteLine(ByVal typMFG_JobCompleteLine As LANTAVIA.Entities.cls_MFG_JobCompleteLine) As String
		Dim sSQL As String = ""

		Try
			' Only the entity's ID is used; none of its other fields affect the statement.
			sSQL = " DELETE [MFG_JobCompleteLine] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typMFG_JobCompleteLine.ID
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended right after the last join, so it must be a complete clause such as
	''' "WHERE ...". The last join ends with a space, so the condition needs no leading one.
	''' </summary>
	Public Function GetSQL_MFG_JobCompleteLine(Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL &= "  [MFG_JobCompleteLine].[ID] "
			sSQL &= ", [MFG_JobCompleteLine].[CompleteDate] "
			sSQL &= ", [MFG_JobCompleteLine].[WarehouseID] "
			sSQL &= ", [MFG_JobCompleteLine].[Quantity] "
			sSQL &= ", [MFG_JobCompleteLine].[SerialBatch] "
			sSQL &= ", [MFG_JobCompleteLine].[UseByDate] "
			sSQL &= ", [MFG_JobCompleteLine].[BinLocationID] "
			sSQL &= ", [MFG_JobCompleteLine].[Comment] "
			sSQL &= ", [MFG_JobCompleteLine].[UserID] "
			sSQL &= ", [MFG_JobCompleteLine].[EmployeeID] "
			sSQL &= ", [MFG_JobCompleteLine].[EnteredDate] "
			sSQL &= ", [MFG_JobCompleteLine].[JobID] "
			' Adds the warehouse, bin location and employee codes through the multilingual field
			' helper, plus the user's name as UserDesc.
			sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "WMS_Warehouse", "WMS_Warehouse_ML", "WarehouseCode")
			sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
			sSQL &= ", [User].[Name] AS UserDesc "
			sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "EmployeeNo", "Employee", "Employee_ML", "EmployeeNo")
			sSQL &= " FROM [MFG_JobCompleteLine] "
			' All joins are LEFT joins, so a line is still returned when a warehouse, bin,
			' employee or user row is missing. Each *_ML table is joined only for the handler's
			' current language.
			sSQL &= " LEFT JOIN WMS_Warehouse ON WMS_Warehouse.ID = MFG_JobCompleteLine.WarehouseID "
			sSQL &= " LEFT JOIN WMS_Warehouse_ML ON (WMS_Warehouse_ML.WMS_WarehouseID = WMS_Warehouse.ID "
			sSQL &= " AND WMS_Warehouse_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
			sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = MFG_JobCompleteLine.BinLocationID "
			sSQL &= " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
			sSQL &= " AND WMS_BinLocation_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
			sSQL &= " LEFT JOIN Employee ON Employee.ID = MFG_JobCompleteLine.EmployeeID "
			sSQL &= " LEFT JOIN Employee_ML ON (Employee_ML.EmployeeID = Employee.ID "
			sSQL &= " AND Employee_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
			sSQL &= " LEFT JOIN [User] ON [User].[ID] = [MFG_JobCompleteLine].[UserID] "
			sSQL &= sCondition
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function


	Public Function GetMFG_JobCompleteLine(ByVal lMFG_JobCompleteLineID As Long) As LANTAVIA.Entities.cls_MFG_JobCompleteLine
		Dim typMFG_JobCompleteLine As New LANTAVIA.Entities.cls_MFG_JobCompleteLine

		Try
			' The string argument selects the overload that takes a search clause. For example, ID
			' 7 becomes " WHERE [MFG_JobCompleteLine].[ID] = 7".
			typMFG_JobCompleteLine = GetMFG_JobCompleteLine(" WHERE [MFG_JobCompleteLine].[ID] = " & lMFG_JobCompleteLineID)

		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typMFG_JobCompleteLine
	End Function

	''' <summary>
	''' Reads only the first row of the result, so a clause that matches several lines returns just
	''' one of them.
	''' </summary>
	Public Function GetMFG_JobCompleteLine(ByVal sSearchClause As String) As LANTAVIA.Entities.cls_MFG_JobCompleteLine
		Dim typMFG_JobCompleteLine As New LANTAVIA.Entities.cls_MFG_JobCompleteLine

		Try
			Dim dtsDataset As DataSet
			Dim sSql As String = ""

			' ** build SQL
			sSql = GetSQL_MFG_JobCompleteLine(sSearchClause)
			dtsDataset = _dbcConnector.GetDataSet(sSql)

			typMFG_JobCompleteLine = Populate_MFG_JobCompleteLine(dtsDataset)

		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typMFG_JobCompleteLine
	End Function

	''' <summary>
	''' Returns the raw DataSet of every line of the job, including the joined code columns. When
	''' the emptiness check gives Unknown, the error goes to the handler and SetDefault is skipped.
	''' </summary>
	Public Function GetMFG_JobCompleteLines(ByVal lJobID As Long) As DataSet
		Dim dtsDataset As New DataSet

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_MFG_JobCompleteLine("WHERE MFG_JobCompleteLine.JobID = " & lJobID)
			dtsDataset = _dbcConnector.GetDataSet(sSQL)
			If _dbcConnector.DatasetIsEmpty(dtsDataset) = LANTAVIA.Enums.TrueFalseErrorType.Unknown Then
				_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			Else
				gcmlFunction.SetDefault(dtsDataset, "")
			End If
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return dtsDataset
	End Function


	''' <summary>
	''' Replaces typMFGJob.CompletionLines with one entity per row of the job's lines, in the order
	''' the query returns them.
	''' </summary>
	Public Sub PopulateCompleteLines(ByVal typMFGJob As LANTAVIA.Entities.cls_MFG_Job)
		Try
			Dim typMFGJobCompleteLine As LANTAVIA.Entities.cls_MFG_JobCompleteLine
			Dim dtsDataset As DataSet = GetMFG_JobCompleteLines(typMFGJob.ID)
			If _dbcConnector.DatasetIsEmpty(dtsDataset) = LANTAVIA.Enums.TrueFalseErrorType.Unknown Then
				' ReDim to -1 leaves an empty array, so callers can still read its length after a
				' failed query.
				ReDim typMFGJob.CompletionLines(-1)
				Exit Sub
			End If
			' The array is sized to Rows.Count - 1. With 3 rows it gets indexes 0 to 2; with no
			' rows the size is -1 and the loop does not run.
			ReDim typMFGJob.CompletionLines(dtsDataset.Tables(0).Rows.Count - 1)
			For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
				typMFGJobCompleteLine = Populate_MFG_JobCompleteLine(dtsDataset, i)
				typMFGJob.CompletionLines(i) = typMFGJobCompleteLine
			Next
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

End Class
