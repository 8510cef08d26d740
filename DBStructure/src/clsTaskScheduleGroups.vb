Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Reflection
Imports LANTAVIA.Interfaces

''' <summary>
''' Shared helpers that read, check and write the TaskScheduleGroups rows linking a task schedule to
''' its reporting groups. The groups are read from the Param table.
''' </summary>
Public Class clsTaskScheduleGroups


#Region "TaskScheduleGroups Existing Functions"


	''' <summary>Populates Task Schedule Group Entity</summary>
	''' <param name="dtsDataset">Database Source</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <param name="iRow">Row to be inserted</param>
	''' <returns>Task Schedule Group Entity</returns>
	Public Shared Function Populate_TaskScheduleGroups(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TaskScheduleGroups
		Dim typTaskScheduleGroups As New cls_TaskScheduleGroups

		Try
			' An empty dataset or an error leaves the entity blank, with its default values. An
			' iRow past the last row throws, is reported, and also returns the blank entity.
			Dim eErr As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			Select Case eErr
				Case TrueFalseErrorType.TrueDataExists
					With dtsDataset.Tables(0).Rows(iRow)

						typTaskScheduleGroups.ID = CLng(.Item("ID"))

						'Task Schedule ID
						typTaskScheduleGroups.TaskScheduleID = CLng(.Item("TaskScheduleID"))

						'Task Scheduled Group ID
						typTaskScheduleGroups.ScheduledTaskGroupID = CLng(.Item("ScheduledTaskGroupID"))

					End With
				Case TrueFalseErrorType.ErrorOccurred
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typTaskScheduleGroups
	End Function


	''' <summary>
	''' Saves task schedule reporting groups from grid to acctual entity
	''' </summary>
	''' <param name="grdReportGroup">Grid Control</param>
	''' <param name="typTaskSchedule">Task Schedule Entity</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>True/False</returns>
	''' <remarks>saves to typTaskSchedule.ReportingGroups</remarks>
	Public Shared Function SaveTaskScheduleGroupsToClass(grdReportGroup As LANTAVIAGrid.XtraDBGrid, ByVal typTaskSchedule As cls_TaskSchedule, ByVal typConnection As IConnectionVars) As Boolean
		Try

			Dim i As Integer
			Dim sGroupCodeHeader As String = ""

			With grdReportGroup
				' The column caption is read so the validation message names the column as the
				' user sees it.
				sGroupCodeHeader = CStr(.TableStyles(0).GridColumnStyles(.ColIndex("GroupCode")).HeaderText)
			End With

			' Resets the array to zero length rather than Nothing, so Length can be read below.
			' Groups collected by an earlier call are dropped. If a later row fails the check, the
			' array is left holding only the rows accepted before it.
			ReDim typTaskSchedule.ReportingGroups(-1)
			' The grid's DataSource must be a DataView, such as the one built by
			' GetTaskScheduleGroupsDTV. Otherwise the cast throws and the method returns False.
			' The loop walks the underlying table rather than the view, so any filter or sort on
			' the view does not change which rows are saved.
			Dim dtsGridTaskScheduleGroups As DataSet = CType(CType(grdReportGroup.DataSource, DataView).Table, DataTable).DataSet
			gcmlFunction.MakeDefault(dtsGridTaskScheduleGroups)

			If typConnection.dbcConnector.DatasetIsEmpty(dtsGridTaskScheduleGroups) = TrueFalseErrorType.ErrorOccurred Then
				Return False
			End If

			For i = 0 To dtsGridTaskScheduleGroups.Tables(0).Rows.Count - 1
				With dtsGridTaskScheduleGroups.Tables(0).Rows(i)
					If .RowState = DataRowState.Deleted Then Continue For

					' A row with a typed code but no selected group ID rejects the whole save. A
					' row with an empty code and an ID of 0 is skipped silently.
					If .Item("GroupCode").ToString <> "" And .Item("ScheduledTaskGroupID") = 0 Then
						' the group code has a value, however a group was not selected from the search/advanced screen
						typConnection.chlHandler.MLMsg_Handler("stdInvalid", MsgBoxStyle.Exclamation, sGroupCodeHeader)
						grdReportGroup.Focus()
						Return False
					ElseIf .Item("ScheduledTaskGroupID") > 0 Then

						Dim CurrentLength As Integer = typTaskSchedule.ReportingGroups.Length
						' Grows the array by one for each accepted row. For example, a length of 2
						' becomes ReDim Preserve (2), which gives 3 elements, and the new group
						' goes at index 2.
						ReDim Preserve typTaskSchedule.ReportingGroups(CurrentLength)
						' Builds the entity from the same grid row i, so ID, TaskScheduleID and
						' ScheduledTaskGroupID come from the grid's columns.
						typTaskSchedule.ReportingGroups(CurrentLength) = Populate_TaskScheduleGroups(dtsGridTaskScheduleGroups, typConnection, i)

					End If

				End With
			Next

			Return True

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function


	''' <summary>Updates a Task Schedule Groups</summary>
	''' <param name="typTaskScheduleGroups">Task Schedule Groups Entity</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>True/False</returns>
	Public Shared Function UpdateTaskScheduleGroups(ByVal typTaskScheduleGroups As cls_TaskScheduleGroups, ByVal typConnection As IConnectionVars) As Boolean

		Dim bSuccess As Boolean = False

		Try

			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Update_TaskScheduleGroups(typTaskScheduleGroups, typConnection)
			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bSuccess Then
				' A failed commit also falls through to the rollback below.
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If

			If Not bSuccess Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess

	End Function


	''' <summary>
	''' Designed to delete all children for the profile from the Database Depending on the string which is created through the command line
	''' It them proceeds to write the new children to the database.
	''' </summary>
	''' <param name="typTaskSchedule">Task Schedule Entity</param>
	''' <param name="typConnection">Summary of typConnection.</param>
	''' <returns>sSuccess As Boolean</returns>
	Public Shared Function SaveTaskScheduleGroups(ByVal typTaskSchedule As cls_TaskSchedule, ByVal typConnection As IConnectionVars) As Boolean

		Try

			Dim bSuccess As Boolean = False
			Dim sSQL As String = ""

			' Delete all Report Groups parameter list
			sSQL = GetSQL_Delete_TaskScheduleGroups(typTaskSchedule.ID, typConnection)
			' Old links are deleted before the new ones are inserted, so the saved set replaces
			' the old one rather than adding to it. This method neither begins nor commits a
			' transaction. The caller owns it and must roll back when False is returned.
			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

			If Not bSuccess Then
				Return False
			End If

			' With no groups, only the delete runs, so the task ends up with no group links.
			If typTaskSchedule.ReportingGroups Is Nothing Then
				Return True
			ElseIf typTaskSchedule.ReportingGroups.Length = 0 Then
				Return True
			End If

			Dim i As Integer

			For i = 0 To typTaskSchedule.ReportingGroups.Length - 1
				' Stamps the parent ID on each group, so a task whose ID was assigned after the
				' groups were collected is still linked correctly.
				typTaskSchedule.ReportingGroups(i).TaskScheduleID = typTaskSchedule.ID

				sSQL = GetSQL_Insert_TaskScheduleGroups(typTaskSchedule.ReportingGroups(i), typConnection)
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
				' Stops at the first failed insert and returns False. The rows written before it
				' are left for the caller's rollback to undo.
				If bSuccess = False Then Exit For
			Next

			Return bSuccess

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function


	''' <summary>Inserts a Task Schedule Groups</summary>
	''' <param name="typTaskScheduleGroups">Task Schedule Groups Entity</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>True/False</returns>
	Public Shared Function InsertTaskScheduleGroups(ByVal typTaskScheduleGroups As cls_TaskScheduleGroups, ByVal typConnection As IConnectionVars) As Boolean

		Dim bSuccess As Boolean = False

		Try

			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Insert_TaskScheduleGroups(typTaskScheduleGroups, typConnection)
			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bSuccess Then
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If

			If Not bSuccess Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess

	End Function


	''' <summary>Provides an insert command for the Task Schedule Groups per the values.</summary>
	''' <param name="typTaskScheduleGroups">Task Schedule Groups Entity</param>
	''' <param name="typConnection">Connection</param>
	''' <returns>SQL Statement</returns>
	Public Shared Function GetSQL_Insert_TaskScheduleGroups(ByVal typTaskScheduleGroups As cls_TaskScheduleGroups, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typTaskScheduleGroups

				sSQL = " INSERT INTO [TaskScheduleGroups] "
				sSQL &= " ( "
				sSQL &= "  [TaskScheduleID] "
				sSQL &= ", [ScheduledTaskGroupID] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				' Values are written as bare numbers. The ID column is not supplied.
				sSQL &= "  " & .TaskScheduleID
				sSQL &= ", " & .ScheduledTaskGroupID
				sSQL &= " ) "

			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			' An empty string is returned on failure, so callers get an empty statement rather
			' than an exception.
			sSQL = ""
		End Try

		Return sSQL

	End Function


	''' <summary>Provides an update string for the Task Schedule Groups values.</summary>
	''' <param name="typTaskScheduleGroups">Task Schedule Groups Entity</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>SQL String</returns>
	Public Shared Function GetSQL_Update_TaskScheduleGroups(ByVal typTaskScheduleGroups As cls_TaskScheduleGroups, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""

		Try

			With typTaskScheduleGroups

				sSQL = " UPDATE [TaskScheduleGroups] "
				sSQL &= " SET "
				sSQL &= "  [TaskScheduleID] = " & .TaskScheduleID
				sSQL &= ", [ScheduledTaskGroupID] = " & .ScheduledTaskGroupID
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				' Both columns are overwritten on the single row matching the entity's ID.
				sSQL &= .ID

			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			sSQL = ""
		End Try

		Return sSQL

	End Function


	''' <summary>Provides a delete string for the Task Schedule Groups values.</summary>
	''' <param name="lTaskScheduleID">Task Schedule ID</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>SQL String</returns>
	Public Shared Function GetSQL_Delete_TaskScheduleGroups(lTaskScheduleID As Long, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""

		Try

			sSQL = " DELETE [TaskScheduleGroups] "
			sSQL &= " WHERE "
			' Removes every group link of the task in one statement.
			sSQL &= " TaskScheduleID = " & lTaskScheduleID

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			sSQL = ""
		End Try

		Return sSQL

	End Function


	''' <summary>Provides an select command for the Task Schedule Groups per the values.</summary>
	''' <param name="typConnection">Connection Variables</param>
	''' <param name="sCondition">Condition</param>
	''' <returns>SQL Statement</returns>
	Public Shared Function GetSQL_TaskScheduleGroups(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL &= "  [TaskScheduleGroups].[ID] "
			sSQL &= ", [TaskScheduleGroups].[TaskScheduleID] "
			sSQL &= ", [TaskScheduleGroups].[ScheduledTaskGroupID] "
			' The GroupCode alias is the column name SaveTaskScheduleGroupsToClass reads from the
			' grid.
			sSQL &= ", P_Group.Code as GroupCode "
			sSQL &= ", P_Group.Description as GroupDesc "
			sSQL &= " FROM [TaskScheduleGroups] "
			' LEFT JOIN keeps links whose Param row is missing. In that case GroupCode and
			' GroupDesc come back null.
			sSQL &= " LEFT JOIN Param AS P_Group ON P_Group.ID = TaskScheduleGroups.ScheduledTaskGroupID "
			' The condition is appended as-is after the join. It must start with a space and
			' WHERE. An empty condition returns every row.
			sSQL &= sCondition

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			sSQL = ""
		End Try

		Return sSQL

	End Function


	''' <summary>
	''' Procedure populates task groups based on the task schedule group ID
	''' </summary>
	''' <param name="lTaskScheduleGroupsID">Task Schedule Group ID</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>Task Schedule Groups Entity</returns>
	Public Shared Function GetTaskScheduleGroups(lTaskScheduleGroupsID As Long, ByVal typConnection As IConnectionVars) As cls_TaskScheduleGroups
		Dim typTaskScheduleGroups As New cls_TaskScheduleGroups

		Try
			' [ID] is the link row's own key, not the task schedule ID.
			typTaskScheduleGroups = GetTaskScheduleGroups(" WHERE [TaskScheduleGroups].[ID] = " & lTaskScheduleGroupsID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typTaskScheduleGroups
	End Function

	''' <summary>
	''' Procedure populates task groups based on the search clause
	''' </summary>
	''' <param name="sSearchClause">Search Clause</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>Task Schedule Groups Entity</returns>
	Public Shared Function GetTaskScheduleGroups(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TaskScheduleGroups
		Dim typTaskScheduleGroups As New cls_TaskScheduleGroups

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_TaskScheduleGroups(typConnection, sSearchClause)

			' Only the first returned row is used. Further matches are ignored.
			typTaskScheduleGroups = Populate_TaskScheduleGroups(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typTaskScheduleGroups

	End Function


	''' <summary>Provides a select command for the Task Schedule Groups per the values.</summary>
	''' <param name="lTaskScheduleID">Task Schedule ID</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>Task Schedule Groups Data View</returns>
	Public Shared Function GetTaskScheduleGroupsDTV(lTaskScheduleID As Long, ByVal typConnection As IConnectionVars) As DataView
		Dim dtsDataset As New DataSet
		Dim dtvDataView As DataView = Nothing

		Try
			Dim sSQL As String = ""
			Dim sCondition As String = ""

			sCondition = " WHERE TaskScheduleID = " & lTaskScheduleID
			sSQL = GetSQL_TaskScheduleGroups(typConnection, sCondition)

			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			' An empty result is not an error here. It still yields an empty view the grid can add
			' rows to. Only an error returns Nothing.
			If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.ErrorOccurred Then
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			Else
				gcmlFunction.SetDefault(dtsDataset)
				dtvDataView = New DataView(dtsDataset.Tables(0))
			End If

			Return dtvDataView
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return Nothing

	End Function


#End Region


End Class
