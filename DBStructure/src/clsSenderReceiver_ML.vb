''' <summary>
''' Builds SQL text for the per-language SenderReceiver_ML table and uses it to save and look up one
''' sender/receiver's text for the current language. A row is identified by SenderReceiverID plus
''' LanguageID, and every write takes the language from the connection's current language.
''' Update_SenderReceiver_ML first calls CheckExist_SenderReceiver_ML, which runs a select built by
''' GetSQL_SenderReceiver_ML. It then picks the update or insert builder and runs the result through
''' ExecTransaction. Each builder, on an exception, reports it through Err_Handler and returns an
''' EXEC LogCriticalError statement naming the method instead of partial SQL.
''' </summary>
Public Class clsSenderReceiver_ML
	
	
#Region "INSERT, UPDATE"
	''' <summary>
	''' The column list and the VALUES list follow the same order, so a column added to one must be
	''' added at the same position in the other. The entity's ID fills SenderReceiverID, not the
	''' table's own ID column.
	''' </summary>
	Public Shared Function GetSQL_Insert_SenderReceiver_ML(ByVal typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typSenderReceiver
				sSQL = " INSERT INTO [SenderReceiver_ML] "
				sSQL += " ( "
				sSQL += "  [Code] "
				sSQL += ", [Name] "
				sSQL += ", [ContactPerson] "
				sSQL += ", [Notes] "
				sSQL += ", [UserDef1] "
				sSQL += ", [UserDef2] "
				sSQL += ", [UserDef3] "
				sSQL += ", [UserDef4] "
				sSQL += ", [SenderReceiverID] "
				sSQL += ", [LanguageID] "
				sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "
				' Each text field goes through Str2SQL, while the two numeric keys are
				' concatenated directly as numbers.
				sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
				sSQL += ", " & .ID
				' Taking the language from the connection makes the new row belong to whichever
				' language is current at save time, matching the language the existence check
				' used.
				sSQL += ", " & typConnection.chlHandler.Language.CurrentLanguageID
				sSQL += " ) "
			End With
		Catch ex As Exception
			' For example, a failure here returns "EXEC LogCriticalError
			' 'GetSQL_Insert_SenderReceiver_ML'", so a caller that executes the result logs the
			' failure rather than running a half-built insert.
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function


	''' <summary>
	''' Rewrites the eight text columns of exactly one row. For entity ID 42 with current language 2
	''' the filter is "[SenderReceiverID] = 42 AND [LanguageID] = 2". Neither key column is changed.
	''' </summary>
	Public Shared Function GetSQL_Update_SenderReceiver_ML(ByVal typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typSenderReceiver
				sSQL = " UPDATE [SenderReceiver_ML] "
				sSQL += " SET "
				sSQL += " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
				sSQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
				sSQL += " [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson) & ", "
				sSQL += " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
				sSQL += " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", "
				sSQL += " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", "
				sSQL += " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", "
				' The last SET item has no trailing comma, because WHERE follows it directly.
				sSQL += " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & " "
				sSQL += " WHERE "
				sSQL += " [SenderReceiverID] = " & .ID
				sSQL += " AND "
				sSQL += " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function


	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must start with a space and its
	''' own WHERE. An empty condition returns every row in every language.
	''' </summary>
	Public Shared Function GetSQL_SenderReceiver_ML(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL += "  [ID] "
			sSQL += ", [Code] "
			sSQL += ", [Name] "
			sSQL += ", [ContactPerson] "
			sSQL += ", [Notes] "
			sSQL += ", [UserDef1] "
			sSQL += ", [UserDef2] "
			sSQL += ", [UserDef3] "
			sSQL += ", [UserDef4] "
			sSQL += ", [SenderReceiverID] "
			sSQL += ", [LanguageID] "
			sSQL += " FROM [SenderReceiver_ML] "
			sSQL += sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function


	''' <summary>
	''' Updates the current-language row if it exists, otherwise inserts it. A failed existence
	''' check reports the error and writes nothing.
	''' </summary>
	Public Shared Function Update_SenderReceiver_ML(ByVal typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bUpdated As Boolean = False
		Dim sSQL As String = ""

		Try
			' The lookup uses the same ID and current language that the chosen insert or update
			' will use, so the check and the write target the same row.
			Dim eExist As DBConnector.clsDBConnector.eCheckValues = CheckExist_SenderReceiver_ML(typSenderReceiver.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection)
			' Invalid means the lookup itself failed. The error is taken from the connector, and
			' nothing is written.
			If eExist = DBConnector.clsDBConnector.eCheckValues.Invalid Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Return False
			End If
			If eExist = DBConnector.clsDBConnector.eCheckValues.Valid Then
				sSQL = GetSQL_Update_SenderReceiver_ML(typSenderReceiver, typConnection)
			Else
				sSQL = GetSQL_Insert_SenderReceiver_ML(typSenderReceiver, typConnection)
			End If

			' A False from ExecTransaction is reported with the connector's last error, and the
			' method returns False.
			If typConnection.dbcConnector.ExecTransaction(sSQL) = True Then
				bUpdated = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bUpdated
	End Function


	''' <summary>
	''' Collapses the three-way check into a Boolean. A failed lookup is reported but also returns
	''' False, so callers cannot tell "absent" from "lookup failed" by the result alone.
	''' </summary>
	Public Shared Function IsExist_SenderReceiver_ML(ByVal lSenderReceiverID As Long, ByVal iLanguageID As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Try
			Select Case CheckExist_SenderReceiver_ML(lSenderReceiverID, iLanguageID, typConnection)
				Case DBConnector.clsDBConnector.eCheckValues.Invalid
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
					Return False
				Case DBConnector.clsDBConnector.eCheckValues.Valid
					Return True
				Case DBConnector.clsDBConnector.eCheckValues.NotValid
					Return False
				' Any other enum value falls through to the final Return False.
				Case Else
					'do nothing
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return False
	End Function


	''' <summary>
	''' Has no Try of its own, so exceptions surface in the calling method's Catch. Callers treat
	''' Valid as a matching row present, NotValid as absent, and Invalid as a failed query.
	''' </summary>
	Private Shared Function CheckExist_SenderReceiver_ML(ByVal lSenderReceiverID As Long, ByVal iLanguageID As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DBConnector.clsDBConnector.eCheckValues
		Dim sSQL As String = GetSQL_SenderReceiver_ML(" WHERE " & "[SenderReceiverID] = " & lSenderReceiverID & " AND [LanguageID] = " & iLanguageID, typConnection)
		Return typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(sSQL))
	End Function

#End Region


End Class
