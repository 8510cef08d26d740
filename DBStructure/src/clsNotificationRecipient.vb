' Maps rows of the NotificationRecipient table to cls_NotificationRecipient entities and back. For
' reads, GetNotificationRecipient and GetNotificationRecipientList build a SELECT with
' GetSQL_NotificationRecipient and the caller's clause, run it through GetDataSet, and convert the
' rows with Populate_NotificationRecipientList. For writes, SaveNotificationRecipient reads by ID
' to choose between insert and update. Each writer builds SQL text and runs it with
' ExecTransaction. It opens and commits its own transaction unless bWithinTransaction says the
' caller already holds one. Errors go to chlHandler.Err_Handler, and callers get False, an empty
' entity or an empty list.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsNotificationRecipient
#Region "Instance Variables"       
#End Region

#Region "Properties"
#End Region

#Region "Public Methods"
#Region "Locate"
	''' <summary>
	''' Only a dataset that DatasetIsEmpty reports as not empty (False) is read, and only its first
	''' table. An Error result is logged, while an empty dataset or any other result gives an empty
	''' list.
	''' </summary>
	Public Shared Function Populate_NotificationRecipientList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_NotificationRecipient)
		Dim lstNotificationRecipient As New List(Of cls_NotificationRecipient) ' Mar 10 2020

		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) ' Mar 10 2020
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

				Case TrueFalseErrorType.False
					' Rows are converted in order. If one row throws, the rows added before it are
					' still returned after the Catch logs the error.
					For Each drwDatarow As DataRow In dtsDataset.Tables(0).Rows
						Dim typNotificationRecipient As New cls_NotificationRecipient

						' These column names must match the SELECT list in
						' GetSQL_NotificationRecipient. The numeric and Sent columns are assigned
						' directly, so a DBNull in any of them throws and ends the scan.
						typNotificationRecipient.ID = drwDatarow.Item("ID") ' Mar 13 2012
						typNotificationRecipient.NotificationID = drwDatarow.Item("NotificationID") 'Jun 9 2020
						typNotificationRecipient.SenderReceiverID = drwDatarow.Item("SenderReceiverID") 'Jun 9 2020
						typNotificationRecipient.DebtorID = drwDatarow.Item("DebtorID") 'Jun 9 2020
						' ToString turns a DBNull text column into an empty string.
						typNotificationRecipient.Url = drwDatarow.Item("Url").ToString 'Jun 9 2020
						typNotificationRecipient.FileLocation = drwDatarow.Item("FileLocation").ToString 'Jun 9 2020
						typNotificationRecipient.Email = drwDatarow.Item("Email").ToString 'Jun 9 2020
						typNotificationRecipient.Phone = drwDatarow.Item("Phone").ToString 'Jun 9 2020
						typNotificationRecipient.Sent = drwDatarow.Item("Sent") 'Jun 9 2020

						lstNotificationRecipient.Add(typNotificationRecipient)
						drwDatarow = Nothing
					Next
			End Select
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError)
		End Try

		' The list is created before the Try, so callers get a list, never Nothing.
		Return lstNotificationRecipient
	End Function
#End Region

#Region "Save Notification Recipient"
	''' <summary>
	''' When bWithinTransaction is False, the method begins, commits or rolls back its own
	''' transaction. When it is True, the caller must already have begun one and remains responsible
	''' for committing or rolling it back.
	''' </summary>
	Public Shared Function UpdateNotificationRecipient(ByVal typNotificationRecipient As cls_NotificationRecipient, typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
		Dim bResult As Boolean = False
		Try
			If Not bWithinTransaction Then typConnection.dbcConnector.BeginTransaction()

			Dim sSQL As String = GetSQL_Update_NotificationRecipient(typNotificationRecipient, typConnection)

			' The statement is keyed on the entity's ID, so the entity must already carry the ID
			' of a stored row.
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL) ' Mar 10 2020

			If bResult Then
				' A failed commit sets bResult to False and takes the same rollback and logging
				' path as a failed statement.
				If Not bWithinTransaction Then bResult = typConnection.dbcConnector.CommitTransaction() ' Apr 29 2020 
			End If

			If Not bResult Then
				If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction() ' Apr 29 2020 
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
		End Try

		Return bResult
	End Function

	''' <summary>
	''' Follows the same transaction rules as UpdateNotificationRecipient. On success, it also
	''' writes the new key back into the entity.
	''' </summary>
	Public Shared Function InsertNotificationRecipient(ByVal typNotificationRecipient As cls_NotificationRecipient, typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
		Dim bResult As Boolean = False

		Try
			If Not bWithinTransaction Then typConnection.dbcConnector.BeginTransaction()

			Dim sSQL As String = GetSQL_Insert_NotificationRecipient(typNotificationRecipient, typConnection)

			bResult = typConnection.dbcConnector.ExecTransaction(sSQL) ' Mar 10 2020
			If bResult Then
				If Not bWithinTransaction Then bResult = typConnection.dbcConnector.CommitTransaction()
				' The key is read from the connector's Identity(), so later saves of the same
				' entity take the update path.
				typNotificationRecipient.ID = typConnection.dbcConnector.Identity() 'Jun 9 2020
			End If

			If Not bResult Then
				If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' After logging, the connector's stored error is cleared, which
				' UpdateNotificationRecipient does not do.
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
		End Try

		Return bResult
	End Function

	''' <summary>
	''' Existence is decided by reading the row with the entity's ID. A lookup that finds nothing
	''' returns a new entity, and ID 0 means insert. For example, an entity with ID 0 finds no row
	''' and is inserted. An entity with ID 15 whose row exists is updated. An entity with ID 15
	''' whose row is gone is inserted and gets a new ID.
	''' </summary>
	Public Shared Function SaveNotificationRecipient(ByVal typNotificationRecipient As cls_NotificationRecipient, typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
		Dim bResult As Boolean = False

		Try
			Select Case GetNotificationRecipient(typNotificationRecipient.ID, typConnection).ID
				Case 0
					bResult = InsertNotificationRecipient(typNotificationRecipient, typConnection, bWithinTransaction)
				Case Else
					bResult = UpdateNotificationRecipient(typNotificationRecipient, typConnection, bWithinTransaction)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
		End Try

		Return bResult
	End Function

	''' <summary>
	''' Inserts every entity in the list and never updates, all within one transaction. Each
	''' successful insert writes its new identity back into its entity.
	''' </summary>
	Public Shared Function SaveNotificationRecipients(ByVal lstNotificationRecipient As List(Of cls_NotificationRecipient), typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
		Dim bResult As Boolean = False

		Dim strSQLText As String
		Try
			If Not bWithinTransaction Then typConnection.dbcConnector.BeginTransaction()

			For Each typNotificationRecipient As cls_NotificationRecipient In lstNotificationRecipient
				strSQLText = GetSQL_Insert_NotificationRecipient(typNotificationRecipient, typConnection)

				bResult = typConnection.dbcConnector.ExecTransaction(strSQLText)
				' The first failed insert stops the loop, so the entities after it are not sent.
				If Not bResult Then Exit For

				typNotificationRecipient.ID = typConnection.dbcConnector.Identity()

			Next
			If Not bWithinTransaction Then
				' bResult starts False, so the Count = 0 test is what lets an empty list commit
				' and return True. With bWithinTransaction True, an empty list returns False.
				If bResult OrElse lstNotificationRecipient.Count = 0 Then bResult = typConnection.dbcConnector.CommitTransaction()
				' Rollback and logging happen only for a transaction this method opened. Inside
				' the caller's transaction, a failure is just returned as False.
				If Not bResult Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					typConnection.dbcConnector.ClearErrorException()
				End If
			End If
		Catch ex As Exception
			If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
		End Try

		Return bResult
	End Function
#End Region

#Region "SQL Statements"
	''' <summary>
	''' ID is not in the column list, and callers read it back through Identity(). The text fields
	''' go through Str2SQL, while the numeric values and Sent are concatenated as their string form.
	''' </summary>
	Shared Function GetSQL_Insert_NotificationRecipient(ByVal typNotificationRecipient As cls_NotificationRecipient, typConnection As IConnectionVars) As String
		Dim strSQLText As String = ""

		Try
			With typNotificationRecipient

				strSQLText = "" & _
					" INSERT INTO [NotificationRecipient] " & _
					" ( " & _
					"  [NotificationID] " & _
					", [SenderReceiverID] " & _
					", [DebtorID] " & _
					", [Url] " & _
					", [FileLocation] " & _
					", [Email] " & _
					", [Phone] " & _
					", [Sent] " & _
					" ) " & _
					" VALUES " & _
					" ( "

				strSQLText &= "" & _
					"  " & .NotificationID & _
					", " & .SenderReceiverID & _
					", " & .DebtorID & _
					", " & typConnection.dbcConnector.Str2SQL(.Url) & _
					", " & typConnection.dbcConnector.Str2SQL(.FileLocation) & _
					", " & typConnection.dbcConnector.Str2SQL(.Email) & _
					", " & typConnection.dbcConnector.Str2SQL(.Phone) & _
					", " & .Sent & _
					" ) "

			End With
		Catch exError As Exception
			' On an exception, the caller gets a statement instead of a half-built insert, here
			' "EXEC LogCriticalError 'GetSQL_Insert_NotificationRecipient'".
			strSQLText = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try

		Return strSQLText
	End Function
	''' <summary>
	''' Every column is overwritten, so the entity must hold all intended values, not only the
	''' changed ones. For example, ID 15 ends the statement with " WHERE  [ID] = 15".
	''' </summary>
	Shared Function GetSQL_Update_NotificationRecipient(ByVal typNotificationRecipient As cls_NotificationRecipient, typConnection As IConnectionVars) As String
		Dim strSQLText As String = ""

		Try
			With typNotificationRecipient

				strSQLText = "" & _
					" UPDATE [NotificationRecipient] " & _
					" SET "

				strSQLText &= "" & _
					" [NotificationID] = " & .NotificationID & _
					", [SenderReceiverID] = " & .SenderReceiverID & _
					", [DebtorID] = " & .DebtorID & _
					", [Url] = " & typConnection.dbcConnector.Str2SQL(.Url) & _
					", [FileLocation] = " & typConnection.dbcConnector.Str2SQL(.FileLocation) & _
					", [Email] = " & typConnection.dbcConnector.Str2SQL(.Email) & _
					", [Phone] = " & typConnection.dbcConnector.Str2SQL(.Phone) & _
					", [Sent] = " & .Sent & _
					"" & _
					" WHERE " & _
					" [ID] = " & .ID & ""

			End With
		Catch exError As Exception
			strSQLText = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try

		Return strSQLText
	End Function
	''' <summary>
	''' The row is identified by ID alone, and no fields are checked.
	''' </summary>
	Shared Function GetSQL_Delete_NotificationRecipient(ByVal typNotificationRecipient As cls_NotificationRecipient, typConnection As IConnectionVars) As String
		Dim strSQLText As String

		Try
			strSQLText = "" & _
				" DELETE [NotificationRecipient] " & _
				" WHERE " & _
				" [ID] = " & typNotificationRecipient.ID & ""
		Catch exError As Exception
			strSQLText = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try

		Return strSQLText
	End Function

	''' <summary>
	''' sCondition is appended verbatim after FROM, so it must begin with a space and a keyword such
	''' as WHERE. An empty condition selects every row. The column list is exactly what
	''' Populate_NotificationRecipientList reads.
	''' </summary>
	Public Shared Function GetSQL_NotificationRecipient(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim strSQLText As String
		Try
			strSQLText = " SELECT " & _
				"  [ID] " & _
				", [NotificationID] " & _
				", [SenderReceiverID] " & _
				", [DebtorID] " & _
				", [Url] " & _
				", [FileLocation] " & _
				", [Email] " & _
				", [Phone] " & _
				", [Sent] " & _
				" FROM [NotificationRecipient] "

			strSQLText &= sCondition

		Catch exError As Exception
			strSQLText = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try

		Return strSQLText
	End Function
#End Region

#Region "Locate Functions"
	''' <summary>
	''' Builds the clause from the ID and delegates. For example, 15 becomes " WHERE [ID] = 15".
	''' </summary>
	Public Shared Function GetNotificationRecipient(ByVal lNotificationRecipientID As Long, typConnection As IConnectionVars) As cls_NotificationRecipient
		Dim typNotificationRecipient As New cls_NotificationRecipient
		Try
			typNotificationRecipient = GetNotificationRecipient(" WHERE [ID] = " & lNotificationRecipientID, typConnection)
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError)
		End Try
		Return typNotificationRecipient
	End Function

	''' <summary>
	''' Only the first row in query order is used. With no match, or after an error that was logged
	''' in Populate_NotificationRecipientList or here, a new empty entity is returned.
	''' </summary>
	Public Shared Function GetNotificationRecipient(ByVal sSearchClause As String, typConnection As IConnectionVars) As cls_NotificationRecipient
		Dim lstNotification As List(Of cls_NotificationRecipient)
		Try
			Dim sSql As String = GetSQL_NotificationRecipient(typConnection, sSearchClause)
			lstNotification = Populate_NotificationRecipientList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
			If lstNotification.Count > 0 Then
				Return lstNotification.Item(0)
			End If
			Return New cls_NotificationRecipient
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError)
		End Try
		Return New cls_NotificationRecipient
	End Function

	''' <summary>
	''' Returns an empty list when nothing matches or an error was logged.
	''' </summary>
	Public Shared Function GetNotificationRecipientList(ByVal sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_NotificationRecipient)
		Dim lstNotificationRecipient As New List(Of cls_NotificationRecipient)
		Try
			Dim sSQLText As String = GetSQL_NotificationRecipient(typConnection, sSearchClause)
			lstNotificationRecipient = Populate_NotificationRecipientList(typConnection.dbcConnector.GetDataSet(sSQLText), typConnection)
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError)
		End Try
		Return lstNotificationRecipient
	End Function
#End Region

#End Region

#Region "Private Methods"
#End Region

End Class
