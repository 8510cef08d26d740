' Maps rows of the PurchaseOrderInstruction table to cls_PurchaseOrderInstruction objects and
' back, building SQL text by string concatenation and running it through the connector held in an
' IConnectionVars. Reads flow from GetPurchaseOrderInstruction into
' GetSQL_PurchaseOrderInstruction with the caller's clause, then GetDataSet, then
' Populate_PurchaseOrderInstruction, which fills one object from one row. Writes flow from Insert
' or Update into the matching GetSQL builder and then ExecSQL. Failures are passed to
' chlHandler.Err_Handler instead of being thrown, so callers get an unfilled object, False, or a
' logging statement in place of SQL. GetDetails serves the iGetDetails lookup and reports success
' only when exactly one row matches.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsPurchaseOrderInstruction
	Implements iGetDetails

	#Region "Public Functions"

	''' <summary>
	''' Copies row lRow of the first table into a new object. When the set is empty or an error
	''' occurs, the object keeps its default values, so callers test ID &gt; 0 to see whether a row
	''' was found. An lRow outside the row count throws, and the Catch reports it.
	''' </summary>
	Public Shared Function Populate_PurchaseOrderInstruction(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_PurchaseOrderInstruction

		Dim typPurchaseOrderInstruction As New cls_PurchaseOrderInstruction

		Try
			' DatasetIsEmpty gives a three-way answer: False means rows exist, Error means the
			' query failed, and any other value means no rows.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

				Case TrueFalseErrorType.[False]
					Dim Tbl As DataRow = dtsDataset.Tables(0).Rows(lRow)

					' ID and the other columns read without an IsDBNull test are assumed non-NULL.
					' A NULL there raises a cast exception, which the Catch reports, and every
					' field after it keeps its default.
					typPurchaseOrderInstruction.ID = Tbl.Item("ID")

					If Not IsDBNull(Tbl.Item("Code")) Then
						typPurchaseOrderInstruction.Code = Tbl.Item("Code").ToString()
					End If

					If Not IsDBNull(Tbl.Item("Description")) Then
						typPurchaseOrderInstruction.Description = Tbl.Item("Description").ToString()
					End If

					typPurchaseOrderInstruction.Sorting = Tbl.Item("Sorting")
					typPurchaseOrderInstruction.IsDefault = Tbl.Item("IsDefault")
					' The column holds the enum's numeric value. Insert and update write it back
					' the same way by casting to Integer.
					typPurchaseOrderInstruction.IsAutoPrint = CType(Tbl.Item("IsAutoPrint"), LANTAVIA.Enums.YesNoType)
					typPurchaseOrderInstruction.WarehouseID = Tbl.Item("WarehouseID")
					typPurchaseOrderInstruction.PrintPosition = Tbl.Item("PrintPosition")
					typPurchaseOrderInstruction.Active = Tbl.Item("Active")
					typPurchaseOrderInstruction.CreatedBy = Tbl.Item("CreatedBy")

					If Not IsDBNull(Tbl.Item("CreateDate")) Then
						typPurchaseOrderInstruction.CreateDate = Tbl.Item("CreateDate")
					End If

					If Not IsDBNull(Tbl.Item("Instruction")) Then
						typPurchaseOrderInstruction.Instruction = Tbl.Item("Instruction").ToString()
					End If

					If Not IsDBNull(Tbl.Item("UpdatedBy")) Then
						typPurchaseOrderInstruction.UpdatedBy = Tbl.Item("UpdatedBy")
					End If


					If Not IsDBNull(Tbl.Item("LastUpdated")) Then
						typPurchaseOrderInstruction.LastUpdated = Tbl.Item("LastUpdated")
					End If

					Tbl = Nothing

				Case TrueFalseErrorType.[Error]
					' The query failed, so the connector's stored exception is reported and the
					' object is returned unfilled.
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

				Case Else
					'	do nothing - empty result set

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPurchaseOrderInstruction

	End Function

	''' <summary>
	''' Builds the UPDATE text and executes it, returning ExecSQL's result. If the builder failed,
	''' the string it returns is the LogCriticalError call, and that call is what gets executed.
	''' </summary>
	Public Shared Function UpdatePurchaseOrderInstruction(ByVal typPurchaseOrderInstruction As cls_PurchaseOrderInstruction, ByVal typConnection As IConnectionVars) As Boolean

		Dim bDone As Boolean = False

		Try

			Dim sSQL As String = ""
			sSQL = clsPurchaseOrderInstruction.GetSQL_Update_PurchaseOrderInstruction(typPurchaseOrderInstruction, typConnection)
			bDone = typConnection.dbcConnector.ExecSQL(sSQL)

			If Not bDone Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bDone

	End Function

	''' <summary>
	''' Same flow as the update, but with the INSERT builder. It returns only a success flag, not
	''' the ID of the new row.
	''' </summary>
	Public Shared Function InsertPurchaseOrderInstruction(ByVal typPurchaseOrderInstruction As cls_PurchaseOrderInstruction, ByVal typConnection As IConnectionVars) As Boolean

		Dim bDone As Boolean = False

		Try

			Dim sSQL As String = ""
			sSQL = clsPurchaseOrderInstruction.GetSQL_Insert_PurchaseOrderInstruction(typPurchaseOrderInstruction, typConnection)
			bDone = typConnection.dbcConnector.ExecSQL(sSQL)

			If Not bDone Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bDone

	End Function

	#End Region

	#Region "Private Functions"

	#Region "SQL"

	''' <summary>
	''' Text fields are quoted through Str2SQL. Numeric fields are appended using VB's string
	''' conversion. UpdatedBy and LastUpdated are left out of the column list, so the table supplies
	''' their values.
	''' </summary>
	Public Shared Function GetSQL_Insert_PurchaseOrderInstruction(ByVal typPurchaseOrderInstruction As cls_PurchaseOrderInstruction, ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typPurchaseOrderInstruction

				sSQL = " INSERT INTO [PurchaseOrderInstruction] "
				sSQL &= " ( "
				sSQL &= "  [Code] "
				sSQL &= ", [Description] "
				sSQL &= ", [Sorting] "
				sSQL &= ", [IsDefault] "
				sSQL &= ", [IsAutoPrint] "
				sSQL &= ", [WarehouseID] "
				sSQL &= ", [PrintPosition] "
				sSQL &= ", [Active] "
				sSQL &= ", [CreatedBy] "
				sSQL &= ", [CreateDate] "
				sSQL &= ", [Instruction] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL &= ", " & .Sorting
				sSQL &= ", " & .IsDefault
				' Casting to Integer writes the enum's number rather than its name. For example, a
				' member with value 1 is written as 1.
				sSQL &= ", " & CType(.IsAutoPrint, Integer)
				sSQL &= ", " & .WarehouseID
				sSQL &= ", " & .PrintPosition
				sSQL &= ", " & .Active
				sSQL &= ", " & .CreatedBy
				' GETDATE() is evaluated by the server, so CreateDate comes from the database
				' clock and the object's CreateDate is ignored.
				sSQL &= ", " & "GETDATE()"
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Instruction)
				sSQL &= " ) "

			End With

		Catch ex As Exception
			' On failure the caller receives a call to the LogCriticalError procedure, tagged with
			' this method's name, in place of a half-built statement. Any caller that executes the
			' result therefore runs the logging call.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Overwrites every editable column except CreatedBy and CreateDate, which keep their inserted
	''' values. LastUpdated is taken from the object through Date2SQL, not from the server clock, so
	''' the caller must set it before calling.
	''' </summary>
	Public Shared Function GetSQL_Update_PurchaseOrderInstruction(ByVal typPurchaseOrderInstruction As cls_PurchaseOrderInstruction, ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typPurchaseOrderInstruction

				sSQL = " UPDATE [PurchaseOrderInstruction] "
				sSQL &= " SET "
				sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
				sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL &= ", [Sorting] = " & .Sorting
				sSQL &= ", [IsDefault] = " & .IsDefault
				sSQL &= ", [IsAutoPrint] = " & CType(.IsAutoPrint, Integer)
				sSQL &= ", [WarehouseID] = " & .WarehouseID
				sSQL &= ", [PrintPosition] = " & .PrintPosition
				sSQL &= ", [Active] = " & .Active
				sSQL &= ", [Instruction] = " & typConnection.dbcConnector.Str2SQL(.Instruction)
				sSQL &= ", [UpdatedBy] = " & .UpdatedBy
				sSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				' The row is chosen only by the object's ID.
				sSQL &= .ID

			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Builds a DELETE for the object's ID. No other field of the object is used.
	''' </summary>
	Public Shared Function GetSQL_Delete_PurchaseOrderInstruction(ByVal typPurchaseOrderInstruction As cls_PurchaseOrderInstruction, ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try

			sSQL = " DELETE [PurchaseOrderInstruction] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typPurchaseOrderInstruction.ID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' The column list matches the columns Populate_PurchaseOrderInstruction reads. sCondition is
	''' appended verbatim after FROM, so it must begin with a space and a keyword, for example "
	''' WHERE [ID] = 5 ORDER BY [Sorting]". An empty condition selects every row.
	''' </summary>
	Public Shared Function GetSQL_PurchaseOrderInstruction(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""
		Try

			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [Code] "
			sSQL &= ", [Description] "
			sSQL &= ", [Sorting] "
			sSQL &= ", [IsDefault] "
			sSQL &= ", [IsAutoPrint] "
			sSQL &= ", [WarehouseID] "
			sSQL &= ", [PrintPosition] "
			sSQL &= ", [Active] "
			sSQL &= ", [CreatedBy] "
			sSQL &= ", [CreateDate] "
			sSQL &= ", [Instruction] "
			sSQL &= ", [UpdatedBy] "
			sSQL &= ", [LastUpdated] "
			sSQL &= " FROM [PurchaseOrderInstruction] "
			sSQL &= sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	#End Region

	#End Region

	#Region "Get"

	''' <summary>
	''' Turns the ID into a clause and delegates to the string overload. For example, ID 42 becomes
	''' " WHERE [ID] = 42 ORDER BY [Sorting]".
	''' </summary>
	Public Shared Function GetPurchaseOrderInstruction(ByVal lPurchaseOrderInstructionID As Long, ByVal typConnection As IConnectionVars) As cls_PurchaseOrderInstruction

		Dim typPurchaseOrderInstruction As New CLS_PurchaseOrderInstruction

		Try

			typPurchaseOrderInstruction = GetPurchaseOrderInstruction(" WHERE [ID] = " & lPurchaseOrderInstructionID & " ORDER BY [Sorting]", typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPurchaseOrderInstruction

	End Function

	''' <summary>
	''' Only row 0 of the result is populated. When several rows match an ordered clause, the one
	''' with the lowest Sorting value is returned.
	''' </summary>
	Public Shared Function GetPurchaseOrderInstruction(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_PurchaseOrderInstruction

		Dim typPurchaseOrderInstruction As New cls_PurchaseOrderInstruction

		Try

			Dim sSQL As String = ""
			sSQL = clsPurchaseOrderInstruction.GetSQL_PurchaseOrderInstruction(typConnection, sSearchClause)
			typPurchaseOrderInstruction = Populate_PurchaseOrderInstruction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPurchaseOrderInstruction

	End Function

	#End Region

	#Region "Is Exist"

	''' <summary>
	''' Tells whether any row other than lExceptID already uses sCode. When editing, pass the row's
	''' own ID so the row does not match itself. For example, if code "A" belongs to ID 7, passing 7
	''' gives False and passing 0 gives True.
	''' </summary>
	Public Shared Function IsExist_Instruction(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

		Dim bIsExist As Boolean = False
		Try

			' Relies on the found object's ID being greater than zero. An empty result leaves ID
			' at its default, which gives False.
			If GetPurchaseOrderInstruction(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID & " ORDER BY [Sorting]", typConnection).ID > 0 Then bIsExist = True

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bIsExist

	End Function

	#End Region

	''' <summary>
	''' Returns the raw DataSet for an optional clause. Callers get an empty set when no rows match.
	''' On failure the error is reported, but the set is still returned.
	''' </summary>
	Public Shared Function GetInstructionDetails(ByVal typConnection As IConnectionVars, Optional sWhere As String = "") As DataSet

		Dim retrieve As New DataSet

		Try

			Dim sSQL As String = GetSQL_PurchaseOrderInstruction(typConnection, sWhere)
			retrieve = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(retrieve)

				Case TrueFalseErrorType.[Error]
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return retrieve

	End Function

	''' <summary>
	''' lID, sCode and sDescription are both search inputs and outputs. The method uses
	''' chlHandler.DatabaseObject rather than an IConnectionVars.
	''' </summary>
	Public Function GetDetails(ByRef lID As Long,
							   ByRef sCode As String,
							   ByRef sDescription As String,
							   ByVal sSearch1 As String,
							   ByVal sSearch2 As String,
							   ByVal eSearch As eSearchField,
							   chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
		Try
			Dim sSQL As String = ""

			Select Case eSearch
				Case eSearchField.ID
					sSQL = " SELECT * FROM [dbo].[PurchaseOrderInstruction] WHERE [ID] = " & lID

				Case eSearchField.Code
					' TOP 2 is enough to tell a single match from several without fetching every
					' matching row.
					sSQL = " SELECT TOP 2 * FROM [dbo].[PurchaseOrderInstruction] WHERE [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

				Case eSearchField.Description
					sSQL = " SELECT TOP 2 * FROM [dbo].[PurchaseOrderInstruction] WHERE [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)

				' With no filter, the lookup succeeds only when the table holds exactly one row.
				Case Else
					'default
					sSQL = " SELECT TOP 2 * FROM [dbo].[PurchaseOrderInstruction] "

			End Select

			Dim dtsCheck As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsCheck)

				Case TrueFalseErrorType.[Error]
					chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
					Return False

				Case TrueFalseErrorType.[True]
					Return False

				Case TrueFalseErrorType.[False]
					' Several matches count as ambiguous, so False is returned and the ByRef
					' values are left as they were passed in.
					If dtsCheck.Tables(0).Rows.Count > 1 Then
						Return False
					Else
						' Copies the single row's values back into the caller's variables.
						sCode = dtsCheck.Tables(0).Rows(0).Item("Code")
						sDescription = dtsCheck.Tables(0).Rows(0).Item("Description").ToString()
						lID = dtsCheck.Tables(0).Rows(0).Item("ID")
						Return True
					End If

			End Select

		Catch ex As Exception
			chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' Reached only after an exception, because every branch of the Select returns.
		Return False

	End Function

End Class
