' Maps rows of the QA_QuestionSetLine table to cls_QA_QuestionSetLine objects and builds the SQL
' text to select, insert, update and delete them. Reads go through GetQA_QuestionSetLine, which
' builds a SELECT with a caller-supplied condition, fetches a DataView and passes its first row to
' Populate_QA_QuestionSetLine. Saving replaces a question set's lines wholesale: all rows for the
' set ID are deleted, then each line is stamped with that ID and inserted in list order. On an
' error the SQL builders return a LogCriticalError call instead of the intended statement.
Imports CentralHandlerLibrary
Imports LANTAVIA_DX_TreeList
Imports LANTAVIA.Enums.Process
Imports LANTAVIA.Enums.Database
Imports LANTAVIA.Entities
Imports DBConnector
Imports LANTAVIA.Interfaces

Public Class clsQA_QuestionSetLine
	
	''' <summary>
	''' Copies row lRow of the view into a new object. When the view has lRow rows or fewer, the
	''' object keeps its defaults, so an empty view with lRow 0 yields an unpopulated line rather
	''' than Nothing.
	''' </summary>
	Public Shared Function Populate_QA_QuestionSetLine(dtvView As DataView, typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_QA_QuestionSetLine
		Dim typQA_QuestionSetLine As cls_QA_QuestionSetLine = New cls_QA_QuestionSetLine()
		Try
			If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
				' No exception was thrown here, so the connector's last error is what gets
				' reported for a missing view or table.
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), Microsoft.VisualBasic.MsgBoxStyle.Critical)
			ElseIf dtvView.Count > lRow Then
				With dtvView(lRow)
					' Values are assigned straight from the row, so a DBNull raises and is caught
					' below, leaving the later fields unset.
					typQA_QuestionSetLine.ID = .Item("ID")
					typQA_QuestionSetLine.QuestionSetID = .Item("QuestionSetID")
					typQA_QuestionSetLine.LineNo = .Item("LineNo")
					typQA_QuestionSetLine.QuestionID = .Item("QuestionID")
				End With
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
		End Try
		' Returned even after an error, so callers always receive an object.
		Return typQA_QuestionSetLine
	End Function
	
	''' <summary>
	''' Returns True when the delete succeeds and the list is empty, since bSuccess is never changed
	''' by the loop.
	''' </summary>
	Public Shared Function SaveQuestionSetLines(ByVal typQuestionSet As cls_QA_QuestionSet, ByVal typConnection As IConnectionVars) As Boolean
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Delete_QA_QuestionSetLine(typQuestionSet.ID, typConnection)
			Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
			If Not bSuccess Then Return False
			For i As Integer = 0 To typQuestionSet.Lines.Count - 1
				' Stamps the parent ID onto each line so every inserted row belongs to this set,
				' whatever value the line held before.
				typQuestionSet.Lines(i).QuestionSetID = typQuestionSet.ID
				sSQL = GetSQL_Insert_QA_QuestionSetLine(typQuestionSet.Lines(i), typConnection)
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
				' Stops at the first failed insert and returns False. The remaining lines are not
				' attempted.
				If Not bSuccess Then Exit For
			Next
			Return bSuccess
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function
	
	''' <summary>
	''' ID is left out of the column list, so the database must supply it. The values are
	''' concatenated without quotes, which suits numeric properties.
	''' </summary>
	Public Shared Function GetSQL_Insert_QA_QuestionSetLine(typQA_QuestionSetLine As cls_QA_QuestionSetLine, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typQA_QuestionSetLine
				sSQL = " INSERT INTO [QA_QuestionSetLine] "
				sSQL += " ( "
				sSQL += "  [QuestionSetID] "
				sSQL += ", [LineNo] "
				sSQL += ", [QuestionID] "
				sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "
				sSQL += "  " & .QuestionSetID
				sSQL += ", " & .LineNo
				sSQL += ", " & .QuestionID
				sSQL += " ) "
			End With
		Catch ex As Exception
			' The caller receives this statement instead, so executing it logs the method name in
			' place of the failed build.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	
	''' <summary>
	''' Matches on ID alone, so the line's ID must be set; all three other columns are rewritten,
	''' QuestionSetID included.
	''' </summary>
	Public Shared Function GetSQL_Update_QA_QuestionSetLine(typQA_QuestionSetLine As cls_QA_QuestionSetLine, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typQA_QuestionSetLine
				sSQL = " UPDATE [QA_QuestionSetLine] "
				sSQL += " SET "
				sSQL += "  [QuestionSetID] = " & .QuestionSetID
				sSQL += ", [LineNo] = " & .LineNo
				sSQL += ", [QuestionID] = " & .QuestionID
				sSQL += " WHERE "
				sSQL += " [ID] "
				sSQL += " = "
				sSQL &= .ID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	
	Public Shared Function GetSQL_Delete_QA_QuestionSetLine(lQuestionSetID As Long, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			' Removes every line of the given set, not a single line, which is why
			' SaveQuestionSetLines reinserts the whole list afterwards.
			sSQL = " DELETE [QA_QuestionSetLine] "
			sSQL += " WHERE "
			sSQL += " [QuestionSetID] = " & lQuestionSetID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	
	Public Shared Function GetSQL_QA_QuestionSetLine(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL += "  [ID] "
			sSQL += ", [QuestionSetID] "
			sSQL += ", [LineNo] "
			sSQL += ", [QuestionID] "
			sSQL += " FROM [QA_QuestionSetLine] "
			' Appended verbatim, so the condition must carry its own leading space and WHERE
			' keyword, e.g. " WHERE [QuestionSetID] = 5".
			sSQL += sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	
	Public Shared Function GetQA_QuestionSetLine(ByVal sWhere As String, typConnection As IConnectionVars) As cls_QA_QuestionSetLine
		Dim typQA_QuestionSetLine As cls_QA_QuestionSetLine = New cls_QA_QuestionSetLine()
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_QA_QuestionSetLine(typConnection, sWhere)
			' Only row 0 is read: extra matches are ignored, and no match gives a default object.
			typQA_QuestionSetLine = Populate_QA_QuestionSetLine(typConnection.dbcConnector.GetDataView(sSQL), typConnection, 0)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
		End Try
		Return typQA_QuestionSetLine
	End Function
	
End Class
