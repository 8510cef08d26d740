' Builds and runs SQL for the links between user groups and function groups. The lookup turns a
' search option into a SELECT that joins the link table to the language-aware detail query of the
' other side, and returns a DataSet. The other methods only return DELETE, INSERT or UPDATE text
' for a caller to run. Each method reports exceptions through gchlHandler and returns Nothing or
' an empty string instead of throwing.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Module Mod_UserGroup_FunctionGroup
	Public Function GetUserGroup_FunctionGroupDetail(ByRef _SearchOption As SearchUserGroup_FunctionGroup_OptionTypes) As DataSet
		Try
			Dim strSQL_FilterClause As String = ""
			Dim strSQL_SortClause As String = ""

			' The search type picks the direction. FunctionGroupID lists the function groups
			' linked to the user group whose ID is in SearchKey. UsergroupID lists the user groups
			' linked to the function group whose ID is in SearchKey.
			Select Case _SearchOption.SearchType
				Case SearchUserGroup_FunctionGroup_Types.FunctionGroupID
					strSQL_FilterClause += " SELECT "
					strSQL_FilterClause += " FG.[ID], "
					strSQL_FilterClause += " FG.[Code] "
					strSQL_FilterClause += " FROM "
					strSQL_FilterClause += "   [UserGroup_FunctionGroup] AS [UGFG] "
					strSQL_FilterClause += "   INNER JOIN "
					strSQL_FilterClause += "   ( "
					strSQL_FilterClause += "     " & GetSQL_GetFunctionGroupDetail_ML & ""
					strSQL_FilterClause += "   ) AS [FG] "
					strSQL_FilterClause += "   ON UGFG.FunctionGroupID = FG.ID "
					strSQL_FilterClause += " WHERE "
					' Val then CLng turns the key into a number, so a key that is not numeric,
					' such as "abc", becomes 0.
					strSQL_FilterClause += " UGFG.[UserGroupID] = " & CLng(Val(_SearchOption.SearchKey))
					strSQL_FilterClause += " ORDER BY [Code] "
				Case SearchUserGroup_FunctionGroup_Types.UsergroupID
					strSQL_FilterClause += " SELECT "
					strSQL_FilterClause += " UG.[ID], "
					strSQL_FilterClause += " UG.[Code] "
					strSQL_FilterClause += " FROM "
					strSQL_FilterClause += "   [UserGroup_FunctionGroup] AS [UGFG] "
					strSQL_FilterClause += "   INNER JOIN "
					strSQL_FilterClause += "   ( "
					strSQL_FilterClause += "     " & GetSQL_GetUserGroupDetail_ML & ""
					strSQL_FilterClause += "   ) AS [UG] "
					strSQL_FilterClause += "   ON UGFG.UserGroupID = UG.ID "
					strSQL_FilterClause += " WHERE "
					strSQL_FilterClause += " UGFG.[FunctionGroupID] = " & CLng(Val(_SearchOption.SearchKey))
					strSQL_FilterClause += " ORDER BY UG.[Code] "
			End Select
			' For a search type with no Case, the statement stays empty and that empty text is
			' passed to GetDataSet.
			GetUserGroup_FunctionGroupDetail = gdbcConnector.GetDataSet(strSQL_FilterClause)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

			Return Nothing
		End Try
	End Function
	Public Function GetSQL_Delete_UserGroup_FunctionGroup(Optional ByVal _UserGroupID As Long = 0, Optional ByVal _FunctionGroupID As Long = 0) As String
		Try
			Dim strSQL As String = " DELETE [UserGroup_FunctionGroup] "
			strSQL += " WHERE "
			' A positive user group ID takes precedence; otherwise the delete is by function
			' group. With both IDs left at 0, the statement deletes rows whose FunctionGroupID is
			' 0.
			If _UserGroupID > 0 Then
				strSQL += " [UserGroupID] "
				strSQL += " = "
				strSQL &= _UserGroupID
			Else
				strSQL += " [FunctionGroupID] "
				strSQL += " = "
				strSQL &= _FunctionGroupID
			End If

			Return strSQL
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

			Return ""
		End Try
	End Function
	Public Function GetSQL_Insert_UserGroup_FunctionGroup(ByVal typUserGroup_FunctionGroup As cls_UserGroup_FunctionGroup) As String
		Dim strSQLStatement As String = ""

		Try

			With typUserGroup_FunctionGroup

				strSQLStatement = " INSERT INTO [UserGroup_FunctionGroup] "
				strSQLStatement += " ( "
				strSQLStatement += "  [UserGroupID] "
				strSQLStatement += ", [FunctionGroupID] "
				strSQLStatement += " ) "
				strSQLStatement += " VALUES "
				strSQLStatement += " ( "
				' A zero ID is written as the SQL variable @AutoGroupUserID (or
				' @AutoFunctionGroupID) instead of a number. The statement then only runs where
				' that variable is declared.
				If .UserGroupID = 0 Then
					strSQLStatement += "@AutoGroupUserID "
				Else
					strSQLStatement += "" & .UserGroupID
				End If
				If .FunctionGroupID = 0 Then
					strSQLStatement += ", @AutoFunctionGroupID "
				Else
					strSQLStatement += ", " & .FunctionGroupID
				End If

				strSQLStatement += " ) "

			End With

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

			Return ""
		End Try

		Return strSQLStatement
	End Function

	Public Function GetSQL_Update_UserGroup_FunctionGroup(ByVal typUserGroup_FunctionGroup As cls_UserGroup_FunctionGroup) As String
		Dim strSQLStatement As String = ""

		Try

			With typUserGroup_FunctionGroup

				strSQLStatement = " UPDATE [UserGroup_FunctionGroup] "
				strSQLStatement += " SET "
				' Both foreign keys are rewritten from the object, and the row is chosen by its
				' ID. For example, ID 7 gives WHERE [ID] = 7.
				strSQLStatement += " [UserGroupID] = " & .UserGroupID
				strSQLStatement += ", [FunctionGroupID] = " & .FunctionGroupID
				strSQLStatement += " WHERE "
				strSQLStatement += " [ID] "
				strSQLStatement += " = "
				strSQLStatement &= .ID
			End With
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

			Return ""
		End Try

		Return strSQLStatement
	End Function

End Module
