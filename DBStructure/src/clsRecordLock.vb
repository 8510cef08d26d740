' Manages edit locks kept as rows of the RecordLock table. Each lock is keyed by a type ID, up to
' five reference IDs and an optional reference date, and it records the holding user and session.
' The public LockRecord, CheckLock and UnLockRecord overloads build a cls_RecordLock through
' Populate and turn it into SQL text with the private GetSQL_ builders. They run that SQL through
' typConnection.dbcConnector and report problems through typConnection.chlHandler. Locking and
' unlocking each send one conditional batch that tests for a row and then inserts or deletes it,
' and they open and commit their own transaction only when the connector is not already in one.
' CheckLock can release a stale lock, using an auto-release limit that is read once and cached in
' a shared field.
Imports Microsoft.VisualBasic.CompilerServices
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

''' <summary>
''' All members are Shared, so callers pass an IConnectionVars on every call, and the class keeps no
''' state apart from the cached auto-release time.
''' </summary>
Public Class clsRecordLock
	''' <summary>
	''' The value -1 means the setting has not been read yet. CheckLock loads it on the first
	''' disconnected lock it meets and keeps it for the rest of the process. Any value of 0 or less
	''' turns off time-based release of disconnected locks.
	''' </summary>
	Private Shared _iDisconnectAutoReleaseTime As Integer = -1	'# Minutes before a record is automatically released if moved from the computer.

	''' <summary>
	''' Lock groups as the RECORD_LOCK_TYPE rows carry them (the eRecordLockType number of the
	''' group's header record).
	''' </summary>
	Public Enum RecordLockTypeEnum
		''' <summary>
		''' Each enum member takes its number from eRecordLockType, so it can be cast to that type
		''' when calling the eRecordLockType overloads.
		''' </summary>
		CustomerOrderHeader = eRecordLockType.CustomerOrder
	End Enum
#Region "Inbuilt Basic SQL Functions"
	''' <summary>
	''' Copies row lRow of the first table into a new cls_RecordLock. For an empty dataset it
	''' returns a blank object without reporting anything. If a non-nullable column holds DBNull,
	''' the cast throws, and the object comes back filled only up to that column.
	''' </summary>
	Friend Shared Function Populate_RecordLock(dtsDataset As DataSet, typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_RecordLock
		Dim typRecordLock As New cls_RecordLock
		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case Is = TrueFalseErrorType.Is_False
					With dtsDataset.Tables(0).Rows(lRow)
						typRecordLock.ID = CType(.Item("ID"), Long)
						typRecordLock.RefTypeID = CType(.Item("RefTypeID"), Long)
						typRecordLock.ReferenceID = CType(.Item("ReferenceID"), Long)
						typRecordLock.ReferenceCode = .Item("ReferenceCode").ToString
						' Nullable date columns are copied only when present, so a missing date
						' leaves the property at its default value. The key builders then read
						' that default as "no date".
						If Not IsDBNull(.Item("WhenSet")) Then
							typRecordLock.WhenSet = CType(.Item("WhenSet"), Date)
						End If
						typRecordLock.UserID = CType(.Item("UserID"), Long)
						typRecordLock.SessionName = .Item("SessionName").ToString
						typRecordLock.IsDisconnected = CType(.Item("IsDisconnected"), Integer)
						If Not IsDBNull(.Item("DisconnectedDate")) Then
							typRecordLock.DisconnectedDate = CType(.Item("DisconnectedDate"), Date)
						End If
						If Not IsDBNull(.Item("ReferenceDate")) Then
							typRecordLock.ReferenceDate = CType(.Item("ReferenceDate"), Date)
						End If
						typRecordLock.ReferenceID_2 = CType(.Item("ReferenceID_2"), Long)
						typRecordLock.ReferenceID_3 = CType(.Item("ReferenceID_3"), Long)
						typRecordLock.ReferenceID_4 = CType(.Item("ReferenceID_4"), Long)
						typRecordLock.ReferenceID_5 = CType(.Item("ReferenceID_5"), Long)
					End With
				Case Is = TrueFalseErrorType.Error_Encountered
					' When the emptiness check itself fails, the error is reported and a blank
					' lock object is still returned.
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case Else
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typRecordLock
	End Function

	''' <summary>
	''' Builds the INSERT for a new lock. Only the string columns go through Str2SQL and the dates
	''' through Date2SQL; the numeric IDs are written as plain text.
	''' </summary>
	Private Shared Function GetSQL_Insert_RecordLock(typRecordLock As cls_RecordLock, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typRecordLock
				sSQL = " INSERT INTO [RecordLock] "
				sSQL &= " ( "
				sSQL &= "  [RefTypeID] "
				sSQL &= ", [ReferenceID] "
				sSQL &= ", [ReferenceDate] "
				sSQL &= ", [ReferenceID_2] "
				sSQL &= ", [ReferenceID_3] "
				sSQL &= ", [ReferenceID_4] "
				sSQL &= ", [ReferenceID_5] "
				sSQL &= ", [ReferenceCode] "
				sSQL &= ", [WhenSet] "
				sSQL &= ", [UserID] "
				sSQL &= ", [SessionName] "
				sSQL &= ", [IsDisconnected] "
				sSQL &= ", [DisconnectedDate] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & CStr(.RefTypeID)
				sSQL &= ", " & CStr(.ReferenceID)
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ReferenceDate)
				sSQL &= ", " & CStr(.ReferenceID_2)
				sSQL &= ", " & CStr(.ReferenceID_3)
				sSQL &= ", " & CStr(.ReferenceID_4)
				sSQL &= ", " & CStr(.ReferenceID_5)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReferenceCode)
				' WhenSet is stamped with the server clock here rather than with the WhenSet value
				' that Populate set, so every stored time comes from the database server.
				sSQL &= ", GetDate() "
				sSQL &= ", " & CStr(.UserID)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SessionName)
				sSQL &= ", " & CStr(.IsDisconnected)
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DisconnectedDate)
				sSQL &= " ) "
			End With
		Catch ex As Exception
			' On failure each builder returns a call to LogCriticalError instead of its statement.
			' The batch that embeds it then logs the failure on the server instead of running a
			' half-built statement.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' The DELETE always filters on UserID as well as the full key. Because of that, UnLockRecord
	''' only removes a row held by typRecordLock.UserID, even when it skips the user check in its
	''' EXISTS test.
	''' </summary>
	Private Shared Function GetSQL_Delete_RecordLock(typRecordLock As cls_RecordLock, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [RecordLock] "
			sSQL &= " WHERE "
			sSQL &= " [UserID] = " & CStr(typRecordLock.UserID)
			sSQL &= " AND [RefTypeID] = " & CStr(typRecordLock.RefTypeID)
			sSQL &= " AND [ReferenceID] = " & CStr(typRecordLock.ReferenceID)
			sSQL &= " AND ReferenceID_2 = " & CStr(typRecordLock.ReferenceID_2)
			sSQL &= " AND ReferenceID_3 = " & CStr(typRecordLock.ReferenceID_3)
			sSQL &= " AND ReferenceID_4 = " & CStr(typRecordLock.ReferenceID_4)
			sSQL &= " AND ReferenceID_5 = " & CStr(typRecordLock.ReferenceID_5)
			' A date whose year is 1900 or earlier counts as no date. For example, the .NET
			' default Date (year 1) becomes "ReferenceDate IS NULL", which matches rows inserted
			' without a reference date.
			If typRecordLock.ReferenceDate.Year > 1900 Then
				sSQL &= " AND ReferenceDate = " & typConnection.dbcConnector.Date2SQL(typRecordLock.ReferenceDate)
			Else
				sSQL &= " AND ReferenceDate IS NULL "
			End If
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' The condition is appended as it is given, so the caller must supply its own leading " WHERE
	''' ". An empty condition selects every lock row.
	''' </summary>
	Private Shared Function GetSQL_RecordLock(typConnection As IConnectionVars, Optional sCondition As String = "") As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [RefTypeID] "
			sSQL &= ", [ReferenceID] "
			sSQL &= ", [ReferenceDate] "
			sSQL &= ", [ReferenceID_2] "
			sSQL &= ", [ReferenceID_3] "
			sSQL &= ", [ReferenceID_4] "
			sSQL &= ", [ReferenceID_5] "
			sSQL &= ", [ReferenceCode] "
			sSQL &= ", [WhenSet] "
			sSQL &= ", [UserID] "
			sSQL &= ", [SessionName] "
			sSQL &= ", [IsDisconnected] "
			sSQL &= ", [DisconnectedDate] "
			sSQL &= " FROM [RecordLock] "
			sSQL &= sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	Private Shared Function GetSQL_RecordLock(typRecordLock As cls_RecordLock, typConnection As IConnectionVars, Optional bCheckExistUserID As Boolean = False) As String
		Dim sSQL As String = ""
		Try
			Dim sCondition As String = ""
			sCondition = " WHERE "
			sCondition &= " RefTypeID = " & CStr(typRecordLock.RefTypeID)
			sCondition &= " AND ReferenceID = " & CStr(typRecordLock.ReferenceID)
			sCondition &= " AND ReferenceID_2 = " & CStr(typRecordLock.ReferenceID_2)
			sCondition &= " AND ReferenceID_3 = " & CStr(typRecordLock.ReferenceID_3)
			sCondition &= " AND ReferenceID_4 = " & CStr(typRecordLock.ReferenceID_4)
			sCondition &= " AND ReferenceID_5 = " & CStr(typRecordLock.ReferenceID_5)
			If typRecordLock.ReferenceDate.Year > 1900 Then
				sCondition &= " AND ReferenceDate = " & typConnection.dbcConnector.Date2SQL(typRecordLock.ReferenceDate)
			Else
				sCondition &= " AND ReferenceDate IS NULL "
			End If
			If bCheckExistUserID Then
				sCondition &= " AND UserID = " & CStr(typRecordLock.UserID)
				If typRecordLock.SessionName <> "" Then
					sCondition &= " AND SessionName = " & typConnection.dbcConnector.Str2SQL(typRecordLock.SessionName)
				End If
			End If
			sSQL = GetSQL_RecordLock(typConnection, sCondition)
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Returns only UserID, so the result can be used both as an EXISTS test and as a scalar
	''' subquery. Unlike GetSQL_RecordLock, this builder never filters on session.
	''' </summary>
	Private Shared Function GetSQL_IsRecordLockExist(typRecordLock As cls_RecordLock, typConnection As IConnectionVars, Optional bCheckExistUserID As Boolean = False) As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT [UserID] FROM RecordLock WHERE "
			sSQL &= " RefTypeID = " & CStr(typRecordLock.RefTypeID)
			sSQL &= " AND ReferenceID = " & CStr(typRecordLock.ReferenceID)
			sSQL &= " AND ReferenceID_2 = " & CStr(typRecordLock.ReferenceID_2)
			sSQL &= " AND ReferenceID_3 = " & CStr(typRecordLock.ReferenceID_3)
			sSQL &= " AND ReferenceID_4 = " & CStr(typRecordLock.ReferenceID_4)
			sSQL &= " AND ReferenceID_5 = " & CStr(typRecordLock.ReferenceID_5)
			If typRecordLock.ReferenceDate.Year > 1900 Then
				sSQL &= " AND ReferenceDate = " & typConnection.dbcConnector.Date2SQL(typRecordLock.ReferenceDate)
			Else
				sSQL &= " AND ReferenceDate IS NULL "
			End If
			If bCheckExistUserID Then
				sSQL &= " AND UserID = " & CStr(typRecordLock.UserID)
			End If
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Reads one lock by its row ID through the clause overload below.
	''' </summary>
	Private Shared Function GetRecordLock(lRecordLockID As Long, typConnection As IConnectionVars) As cls_RecordLock
		Dim typRecordLock As New cls_RecordLock
		Try
			typRecordLock = GetRecordLock((" WHERE [ID] = " & lRecordLockID), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typRecordLock
	End Function
	''' <summary>
	''' Only the first returned row is mapped, so a clause that matches several locks gives the
	''' first one the server returns.
	''' </summary>
	Private Shared Function GetRecordLock(sSearchClause As String, typConnection As IConnectionVars) As cls_RecordLock
		Dim typRecordLock As New cls_RecordLock
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_RecordLock(typConnection, sSearchClause)
			typRecordLock = Populate_RecordLock(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typRecordLock
	End Function
#End Region

#Region "Lock/UnLock Record"
	''' <summary>
	''' Takes the lock if no row with the same key exists. The check ignores the user, so a lock the
	''' same user already holds also makes this call fail. Returns True only when a new row was
	''' inserted, or when the batch ran inside a caller's transaction.
	''' </summary>
	Public Shared Function LockRecord(typRecordLock As cls_RecordLock, typConnection As IConnectionVars) As Boolean
		Dim bWithinExtTransaction As Boolean = typConnection.dbcConnector.IsInTransaction
		Try
			Dim bReturn As Boolean
			Dim sSQL As String = ""
			Dim dsData As DataSet
			Dim sExistingUser As String = ""
			' Stamps the current session onto the lock so that session-filtered checks in
			' CheckLock can match it later.
			If gwskClient IsNot Nothing Then
				typRecordLock.SessionName = gwskClient.SessionName
			End If
			' Check and insert run as one batch, so the server decides. The final SELECT always
			' yields one row: DoesRecordExist is set to the Yes or No number, and ExistUserID is
			' set only when a lock was found.
			sSQL &= " DECLARE @RecordExists as int " & vbCrLf
			sSQL &= " DECLARE @ExistUserID as bigint " & vbCrLf
			sSQL &= " IF EXISTS(" & GetSQL_IsRecordLockExist(typRecordLock, typConnection) & ") "
			sSQL &= " BEGIN " & vbCrLf
			sSQL &= "      SET @RecordExists = " & CStr(YesNoType.Yes) & vbCrLf
			sSQL &= "      SET @ExistUserID = ( " & GetSQL_IsRecordLockExist(typRecordLock, typConnection) & " ) " & vbCrLf
			sSQL &= "   END " & vbCrLf
			sSQL &= " ELSE BEGIN " & vbCrLf
			sSQL &= "    SET @RecordExists = " & CStr(YesNoType.No) & vbCrLf
			sSQL &= GetSQL_Insert_RecordLock(typRecordLock, typConnection) & vbCrLf
			sSQL &= " END" & vbCrLf
			sSQL &= " SELECT @RecordExists as DoesRecordExist, @ExistUserID AS ExistUserID " & vbCrLf

			' When the caller already has a transaction open, this method neither begins, commits
			' nor rolls back. It leaves the outcome to the caller.
			If Not bWithinExtTransaction Then
				bReturn = typConnection.dbcConnector.BeginTransaction()
			Else
				bReturn = True
			End If

			If Not bReturn Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Return False
			End If
			dsData = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
				Case Is = TrueFalseErrorType.Error_Encountered
					If Not bWithinExtTransaction Then
						typConnection.dbcConnector.RollbackTransaction()
					End If
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				' An empty result is not reported as an error; the method just rolls back its own
				' transaction and returns False.
				Case Is = TrueFalseErrorType.Is_True
					If Not bWithinExtTransaction Then
						typConnection.dbcConnector.RollbackTransaction()
					End If
					Return False
				Case Is = TrueFalseErrorType.Is_False
					' Another holder was found. The insert branch did not run, so the rollback
					' discards nothing. The holder's name is looked up afterwards for the
					' RecordLock_1 message.
					If dsData.Tables(0).Rows(0).Item("DoesRecordExist") = YesNoType.Yes Then 'Record Currenctly Exists.
						If Not bWithinExtTransaction Then
							typConnection.dbcConnector.RollbackTransaction()
						End If
						sExistingUser = GetUserName(CType(dsData.Tables(0).Rows(0)("ExistUserID"), Long), typConnection)
						typConnection.chlHandler.MLMsg_Handler("RecordLock_1", MsgBoxStyle.Exclamation, sExistingUser)
						Return False
					End If
			End Select

			If Not bWithinExtTransaction Then
				bReturn = typConnection.dbcConnector.CommitTransaction()
				If Not bReturn Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
					Return False
				End If
			Else
				' Inside a caller's transaction, bReturn is always True at this point, so reaching
				' here means the insert ran.
				Return bReturn
			End If

			Return True
		Catch ex As Exception
			If Not bWithinExtTransaction Then
				typConnection.dbcConnector.RollbackTransaction()
			End If
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function
	''' <summary>
	''' Returns Is_True when a matching lock exists and is kept, Is_False when none exists or one
	''' was just released, and Error_Encountered on failure. With bCheckForSave set, only the
	''' caller's own user and session lock is looked for. Otherwise any holder counts.
	''' </summary>
	Public Shared Function CheckLock(typRecordLock As cls_RecordLock, bCheckForSave As Boolean, typConnection As IConnectionVars, Optional ByRef sExistUser As String = "", Optional ByRef sReferenceCode As String = "", Optional ByRef ClosePop As Boolean = False, Optional ByRef bFromListing As Boolean = False, Optional lHowLongAutoRelease As Long = 0) As TrueFalseErrorType
		Dim bClose As Boolean = False
		' bClose is never changed, so ClosePop ends up False on every release or free path. On the
		' locked path ClosePop equals bFromListing.
		Dim bClosePop As Boolean = True
		Try
			Dim sSQL As String = ""

			' The session is filled only when the caller left it blank, so an explicit SessionName
			' is respected by the bCheckForSave filter.
			If gwskClient IsNot Nothing And typRecordLock.SessionName = "" Then
				typRecordLock.SessionName = gwskClient.SessionName
			End If

			sSQL = GetSQL_RecordLock(typRecordLock, typConnection, bCheckForSave)
			Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Dim lsaveuser As Long
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
				Case Is = TrueFalseErrorType.Error_Encountered
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return TrueFalseErrorType.Error_Encountered
				Case Is = TrueFalseErrorType.Is_False
					' The holder's name and reference code are passed back through the ByRef
					' parameters before any release decision is made, so callers see them even
					' when the lock is then released.
					Dim rLock As cls_RecordLock = Populate_RecordLock(dsData, typConnection)
					lsaveuser = rLock.UserID
					sExistUser = GetUserName(lsaveuser, typConnection)
					sReferenceCode = rLock.ReferenceCode

					If rLock.IsDisconnected = YesNoType.Yes Then
						' Whole minutes since disconnection, rounded down. For example,
						' disconnected at 10:00 and checked at 10:47:30 gives 47.5 minutes, which
						' becomes 47. A disconnect time in the future is clamped to 0.
						Dim iMinsSinceLastActive As Integer = CInt(Int(Now.Subtract(rLock.DisconnectedDate).TotalMinutes))
						If iMinsSinceLastActive < 0 Then
							iMinsSinceLastActive = 0
						End If
						If _iDisconnectAutoReleaseTime = -1 Then
							Dim _RecordLockDefValue As New clsDefaultValueVar(typConnection, "RECORD_LOCK")
							' Val reads the leading number of the stored code, so a non-numeric
							' setting becomes 0 and turns off automatic release. That 0 is cached
							' too and is not read again.
							_iDisconnectAutoReleaseTime = CInt(Val(_RecordLockDefValue.GetValue("AUTO_RELEASE_TIME", EnumReturnValue.Code)))
						End If
						' With a limit of 30 and 47 minutes elapsed, 47 >= 30, so the lock is
						' released silently. rLock came from the database row, so its UserID is
						' the holder's and the user-filtered DELETE matches it.
						If _iDisconnectAutoReleaseTime > 0 AndAlso iMinsSinceLastActive >= _iDisconnectAutoReleaseTime Then
							'# Disconnected from the session for longer than the default auto release time so release the lock.
							Call UnLockRecord(rLock, typConnection, False)
							ClosePop = bClose And bFromListing
							Return TrueFalseErrorType.Is_False
						End If
						' When messages are suppressed, a disconnected holder's lock is always
						' released without asking.
						If typConnection.chlHandler.SuppressMessages Then
							Call UnLockRecord(rLock, typConnection, False)
							ClosePop = bClose And bFromListing
							Return TrueFalseErrorType.Is_False
						Else
							' The user is offered to take over the lock, with the holder, minutes
							' and reference shown. Answering No falls through to the locked
							' result.
							If typConnection.chlHandler.MLMsg_Handler("RecordLock_2", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, sExistUser, iMinsSinceLastActive, rLock.ReferenceCode) = MsgBoxResult.Yes Then
								Call UnLockRecord(rLock, typConnection, False)
								ClosePop = bClose And bFromListing
								Return TrueFalseErrorType.Is_False
							End If
						End If
					ElseIf lHowLongAutoRelease <> 0 Then
						'Autorelease a record that has been locked for at least lHowLongAutoRelease minutes.
						If lHowLongAutoRelease <= Int(Now.Subtract(rLock.WhenSet).TotalMinutes) Then
							UnLockRecord(rLock, typConnection, False)
							Return TrueFalseErrorType.Is_False
						End If
					End If
					ClosePop = bClosePop And bFromListing
					Return TrueFalseErrorType.Is_True

				' No matching row means the record is free.
				Case Is = TrueFalseErrorType.Is_True
					ClosePop = bClose And bFromListing
					Return TrueFalseErrorType.Is_False
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return TrueFalseErrorType.Error_Encountered
	End Function

	''' <summary>
	''' Deletes the lock if it exists and returns True only when a row was found and the batch
	''' committed. By default the existence test also requires the lock's own UserID. With
	''' bCheckUserID False any holder passes that test, but the DELETE still filters on
	''' typRecordLock.UserID.
	''' </summary>
	Public Shared Function UnLockRecord(typRecordLock As cls_RecordLock, typConnection As IConnectionVars, Optional bCheckUserID As Boolean = True) As Boolean
		Dim bWithinTransaction As Boolean = typConnection.dbcConnector.IsInTransaction()

		Try
			Dim dbc As IDatabaseInterface = typConnection.dbcConnector
			Dim chl As Handler = CType(typConnection.chlHandler, Handler)

			Dim sqlStmt As String = ""
			' @DoesExist starts as No and becomes Yes only inside the IF. The trailing SELECT
			' therefore always returns one row telling whether the delete branch ran.
			sqlStmt &= " DECLARE @DoesExist as bigint "
			sqlStmt &= " SET @DoesExist = " & CStr(YesNoType.No)
			sqlStmt &= " IF EXISTS ("
			sqlStmt &= GetSQL_IsRecordLockExist(typRecordLock, typConnection, bCheckUserID)
			sqlStmt &= " ) "
			sqlStmt &= " BEGIN "
			sqlStmt &= GetSQL_Delete_RecordLock(typRecordLock, typConnection)
			sqlStmt &= " SET @DoesExist = " & CStr(YesNoType.Yes)
			sqlStmt &= " END "
			sqlStmt &= " SELECT @DoesExist AS DoesExist "

			Dim dsData As DataSet
			Dim bReturn As Boolean

			' As in LockRecord, a transaction is opened and closed here only when none is active
			' on the connector.
			If Not bWithinTransaction Then
				bReturn = dbc.BeginTransaction()
			Else
				bReturn = True
			End If

			If Not bReturn Then
				chl.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, dbc.GetErrorException(), MsgBoxStyle.Critical)
				Return False
			End If

			dsData = dbc.GetDataSet(sqlStmt)
			Select Case dbc.DatasetIsEmpty(dsData)
				Case Is = TrueFalseErrorType.Error_Encountered
					If Not bWithinTransaction Then
						dbc.RollbackTransaction()
					End If
					chl.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, dbc.GetErrorException(), MsgBoxStyle.Critical)
					Return False
				Case Is = TrueFalseErrorType.Is_True
					If Not bWithinTransaction Then
						dbc.RollbackTransaction()
					End If
					Return False
				Case Is = TrueFalseErrorType.Is_False
					' There was nothing to unlock. This gives False, the same result as a failure,
					' but nothing is reported to the handler.
					If dsData.Tables(0).Rows(0)("DoesExist") = YesNoType.No Then
						If Not bWithinTransaction Then
							dbc.RollbackTransaction()
						End If
						Return False
					End If
			End Select

			If Not bWithinTransaction Then
				bReturn = dbc.CommitTransaction()
				If Not bReturn Then
					dbc.RollbackTransaction()
					chl.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, dbc.GetErrorException(), MsgBoxStyle.Critical)
					Return False
				End If
			Else
				' Inside a caller's transaction the delete is left uncommitted and True is
				' returned.
				Return bReturn
			End If

			Return True

		Catch ex As Exception
			If Not bWithinTransaction Then
				typConnection.dbcConnector.RollbackTransaction()
			End If
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function
	''' <summary>
	''' Unlock multiple records.
	''' </summary>
	Public Shared Function UnLockRecords(lLockTypeID As Long, lstReferenceID As List(Of Long), typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
		' Removes every lock of one type for the listed reference IDs in one DELETE. It matches
		' neither user, extra IDs nor date, so other users' locks on those references go too.
		' Unlike the single-record methods, the caller states whether a transaction is already
		' open rather than the connector being asked.
		Try
			'# Delete the record locks of the given type for all the listed references.
			Dim sSQL As New Text.StringBuilder()
			sSQL.Append("DELETE FROM RecordLock WHERE RefTypeID = " & lLockTypeID)
			sSQL.Append("AND ReferenceID IN(")
			' String.Join over the Long list writes the IDs comma-separated. For example, {3, 7,
			' 9} gives "IN(3,7,9)".
			sSQL.Append(String.Join(",", lstReferenceID))
			sSQL.Append(")")
			Dim bReturn As Boolean
			If Not bWithinTxn Then
				bReturn = typConnection.dbcConnector.BeginTransaction()
			Else
				bReturn = True
			End If
			If bReturn Then
				bReturn = typConnection.dbcConnector.ExecTransaction(sSQL.ToString())
				' A failed DELETE is rolled back only in a transaction this method opened, and it
				' is not reported to the handler.
				If Not bReturn And Not bWithinTxn Then
					typConnection.dbcConnector.RollbackTransaction()
				End If
			End If
			If bReturn And Not bWithinTxn Then
				bReturn = typConnection.dbcConnector.CommitTransaction()
				If Not bReturn Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				End If
			End If
			Return bReturn
		Catch ex As Exception
			If Not bWithinTxn Then
				typConnection.dbcConnector.RollbackTransaction()
			End If
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

	''' <summary>
	''' Returns the display name of a user, falling back to Username when Name is blank, and an
	''' empty string when the user is not found or the lookup fails.
	''' </summary>
	Friend Shared Function GetUserName(lUserID As Long, typConnection As IConnectionVars) As String
		Dim sName As String = ""
		Try
			Dim sSQL As String = ""
			sSQL &= " SELECT "
			sSQL &= " [Name], [Username] "
			sSQL &= " FROM [User] "
			sSQL &= " WHERE ID = " & lUserID
			Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
				Case Is = TrueFalseErrorType.Error_Encountered
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case Is = TrueFalseErrorType.Is_False
					sName = dsData.Tables(0).Rows(0)("Name")
					If sName.Trim = "" Then
						sName = dsData.Tables(0).Rows(0)("Username")
					End If
				Case Else
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sName
	End Function

	''' <summary>
	''' Gets the description of a record lock type.
	''' RECORD_LOCK_TYPE params list the different Record Lock Types eg. Case Cost, Case File, etc.
	''' </summary>
	Public Shared Function GetRecordLockDescription(eType As eRecordLockType, typConnection As IConnectionVars) As String
		Dim sDescription As String = ""
		Try
			' Finds the RECORD_LOCK_TYPE parameter whose value equals the number of eType and
			' returns its Description.
			sDescription = typConnection.prmParameters.GetParamClass("RECORD_LOCK_TYPE", SearchParam_SortByTypes.Value_, Val(eType)).Description
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sDescription
	End Function
	''' <summary>
	''' Builds a lock for the current user with the given type ID used as-is as RefTypeID.
	''' ReferenceID_2 to _5, ReferenceDate and SessionName are not set here, so the key builders
	''' match rows whose extra keys hold the object's initial values and whose date is NULL.
	''' </summary>
	Public Shared Function Populate(lLockTypeID As Long, lReferenceID As Long, typConnection As IConnectionVars, Optional sReferenceCode As String = "") As cls_RecordLock
		Dim typRecordLock As New cls_RecordLock
		Try
			typRecordLock.RefTypeID = lLockTypeID
			typRecordLock.ReferenceID = lReferenceID
			typRecordLock.UserID = typConnection.chlHandler.UserID
			typRecordLock.WhenSet = Now()
			typRecordLock.ReferenceCode = sReferenceCode
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typRecordLock
	End Function
	''' <summary>
	''' Same as above, except that RefTypeID is the ID of the RECORD_LOCK_TYPE parameter row for
	''' eType, not the enum number.
	''' </summary>
	Public Shared Function Populate(eType As eRecordLockType, lReferenceID As Long, typConnection As IConnectionVars, Optional sReferenceCode As String = "") As cls_RecordLock
		Dim typRecordLock As New cls_RecordLock
		Try
			typRecordLock.RefTypeID = GetRecordLockTypeID(eType, typConnection)
			typRecordLock.ReferenceID = lReferenceID
			typRecordLock.UserID = typConnection.chlHandler.UserID
			typRecordLock.WhenSet = Now()
			typRecordLock.ReferenceCode = sReferenceCode
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typRecordLock
	End Function
	''' <summary>
	''' Looks up the parameter by its value, written as the enum's number in text. For example, a
	''' member numbered 3 is searched as "3". Returns 0 if the lookup throws.
	''' </summary>
	Public Shared Function GetRecordLockTypeID(eType As eRecordLockType, typConnection As IConnectionVars) As Long
		Dim lRLType As Long = 0
		Try
			lRLType = CType(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Value, CStr(CInt(eType)), SearchParam_SortByTypes.Value), Long)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lRLType
	End Function

	''' <summary>
	''' Passes the literals False for ClosePop and bFromListing, so the ByRef outputs for those are
	''' discarded and only the holder name and reference code reach the caller.
	''' </summary>
	Public Shared Function CheckLock(lLockTypeID As Long, lReferenceID As Long, bCheckForSave As Boolean, typConnection As IConnectionVars, Optional ByRef sLockedByUser As String = "", Optional ByRef sReferenceCode As String = "", Optional lHowLongAutoRelease As Long = 0) As TrueFalseErrorType
		Try
			Return clsRecordLock.CheckLock(Populate(lLockTypeID, lReferenceID, typConnection), bCheckForSave, typConnection, sLockedByUser, sReferenceCode, False, False, lHowLongAutoRelease)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Same as the type-ID overload, but the lock type is resolved from the enum through the
	''' parameter table.
	''' </summary>
	Public Shared Function CheckLock(eLockType As eRecordLockType, lReferenceID As Long, bCheckForSave As Boolean, typConnection As IConnectionVars, Optional ByRef sLockedByUser As String = "", Optional ByRef sReferenceCode As String = "", Optional lHowLongAutoRelease As Long = 0) As TrueFalseErrorType
		Try
			Return clsRecordLock.CheckLock(Populate(eLockType, lReferenceID, typConnection), bCheckForSave, typConnection, sLockedByUser, sReferenceCode, False, False, lHowLongAutoRelease)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Builds a lock for the current user and tries to take it, carrying the optional reference
	''' code into the inserted row.
	''' </summary>
	Public Shared Function LockRecord(lLockTypeID As Long, lReferenceID As Long, typConnection As IConnectionVars, Optional sReferenceCode As String = "") As Boolean
		Dim bReturn As Boolean = False
		Try
			bReturn = LockRecord(Populate(lLockTypeID, lReferenceID, typConnection, sReferenceCode), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bReturn
	End Function
	Public Shared Function LockRecord(eRecordType As eRecordLockType, lReferenceID As Long, typConnection As IConnectionVars, Optional sReferenceCode As String = "") As Boolean
		Dim bReturn As Boolean = False
		Try
			bReturn = LockRecord(Populate(eRecordType, lReferenceID, typConnection, sReferenceCode), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bReturn
	End Function
	''' <summary>
	''' Uses the default user check, so only a lock held by the current user is removed.
	''' </summary>
	Public Shared Function UnLockRecord(lLockTypeID As Long, lReferenceID As Long, typConnection As IConnectionVars) As Boolean
		Dim bReturn As Boolean = False
		Try
			bReturn = UnLockRecord(Populate(lLockTypeID, lReferenceID, typConnection), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bReturn
	End Function
	''' <summary>
	''' Resolves the type through the parameter table and then removes only the current user's lock.
	''' </summary>
	Public Shared Function UnLockRecord(eUnlockType As eRecordLockType, lReferenceID As Long, typConnection As IConnectionVars) As Boolean
		Dim bReturn As Boolean = False
		Try
			bReturn = UnLockRecord(Populate(eUnlockType, lReferenceID, typConnection), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bReturn
	End Function
#End Region

End Class
