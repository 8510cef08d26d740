' Builds SQL text for inserting, updating and deleting rows of the Function_FunctionGroup link
' table, taking values from a cls_Function_FunctionGroup object or from plain IDs. Each builder
' concatenates the numbers straight into the statement and only returns the text, so the caller
' must execute it. On an exception each one reports through gchlHandler.Err_Handler and returns an
' empty string.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Module Mod_Function_FunctionGroup

#Region " ----- Required SQL Code Generating functions ----- "
	Public Function GetSQL_Insert_Function_FunctionGroup(ByVal typFunction_FunctionGroup As cls_Function_FunctionGroup) As String
		Dim strSQLStatement As String = ""

		Try

			With typFunction_FunctionGroup

				strSQLStatement = " INSERT INTO [Function_FunctionGroup] "
				strSQLStatement += " ( "
				strSQLStatement += "  [FunctionID] "
				strSQLStatement += ", [FunctionGroupID] "
				strSQLStatement += " ) "
				strSQLStatement += " VALUES "
				strSQLStatement += " ( "
				strSQLStatement += "  " & .FunctionID
				' A zero FunctionGroupID means the group ID comes from a SQL variable: FunctionID
				' 5 with FunctionGroupID 0 gives "VALUES ( 5, @AutoFunctionGroupID )", so the
				' batch that runs this must declare and set @AutoFunctionGroupID first.
				If .FunctionGroupID = 0 Then
					strSQLStatement += ", @AutoFunctionGroupID "
				Else
					strSQLStatement += ", " & .FunctionGroupID
				End If

				strSQLStatement += " ) "


			End With

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

			' On error this returns an empty string, not the LogCriticalError call that the class
			' versions return.
			Return ""
		End Try

		Return strSQLStatement

	End Function

	Public Function GetSQL_Update_Function_FunctionGroup(ByVal typFunction_FunctionGroup As cls_Function_FunctionGroup) As String
		Dim strSQLStatement As String = ""

		Try

			With typFunction_FunctionGroup

				strSQLStatement = " UPDATE [Function_FunctionGroup] "
				strSQLStatement += " SET "
				' Both columns are always rewritten, so the object must carry the current value of
				' each, not just the one being changed.
				strSQLStatement += " [FunctionID] = " & .FunctionID
				strSQLStatement += ", [FunctionGroupID] = " & .FunctionGroupID
				strSQLStatement += " WHERE "
				strSQLStatement += " [ID] "
				strSQLStatement += " = "
				' The row is chosen only by ID: ID 7 ends the statement with "[ID] = 7", while an
				' unset ID of 0 targets ID = 0.
				strSQLStatement &= .ID
			End With
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

			Return ""
		End Try

		Return strSQLStatement
	End Function

	''' <summary>
	''' Only one filter applies, in the order FunctionID, then FunctionGroupID, then ID. Example:
	''' _ID 4 with _FunctionID 9 deletes every link of function 9, not row 4. With all three at zero
	''' it matches ID = 0.
	''' </summary>
	Public Function GetSQL_Delete_Function_FunctionGroup(Optional ByVal _ID As Long = 0, _
														 Optional ByVal _FunctionID As Long = 0, _
														 Optional ByVal _FunctionGroupID As Long = 0 _
														 ) As String
		Try
			Dim strSQL As String = " DELETE [Function_FunctionGroup] "
			strSQL += " WHERE "
			' The checks are "> 0", so a negative ID is treated as not given and falls through to
			' the next filter.
			If _FunctionID > 0 Then
				strSQL += " [FunctionID] "
				strSQL += " = "
				strSQL &= _FunctionID
			ElseIf _FunctionGroupID > 0 Then
				strSQL += " [FunctionGroupID] "
				strSQL += " = "
				strSQL &= _FunctionGroupID
			Else
				strSQL += " [ID] "
				strSQL += " = "
				strSQL &= _ID
			End If


			Return strSQL
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

			Return ""
		End Try
	End Function
#End Region

End Module
