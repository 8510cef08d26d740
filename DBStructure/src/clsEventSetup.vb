' Loads EventSetup rows, joined with three Param lookups, into cls_EventSetup objects, and builds
' and runs the INSERT, UPDATE and DELETE statements that write them back. Reads go from
' GetEventSetup or GetEventSetupList to GetSQL_EventSetup for the query, then through
' typConnection.dbcConnector for a DataSet, and finally to Populate_EventSetupList for the
' objects. Writes go through SaveEventSetup or the Insert/Update/Delete methods. Each of these
' opens, commits and rolls back its own transaction only when the caller says none is already
' open. Caught exceptions are passed to typConnection.chlHandler.Err_Handler instead of being
' rethrown, so callers get empty objects, empty lists, False or a LogCriticalError statement back.
' The two UpdateDefaultFileLocation methods repoint file-delivery setups from an old default
' folder to a new one.
Imports System.Reflection.MethodBase
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEventSetup
	''' <summary>
	''' Turns the first table of a query result into a list, in row order. The list is returned even
	''' after a caught exception, so a failure part-way through leaves only the rows converted
	''' before it.
	''' </summary>
	Public Shared Function Populate_EventSetupList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_EventSetup)
		Dim TypeList As New List(Of cls_EventSetup)
		Try
			' DatasetIsEmpty is three-valued: T returns the empty list quietly, E reports the
			' connector's stored error and returns the empty list, and any other value goes on to
			' the row loop.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.T
					Exit Try
				Case TrueFalseErrorType.E
					typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Try
			End Select

			For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
				With dtrRow
					Dim typType As New cls_EventSetup
					' Columns converted with CLng, CInt or CStr and no IsDBNull check must not be
					' null, because a DBNull here raises a cast error that ends the loop in the
					' Catch below.
					typType.ID = CLng(.Item("ID"))
					typType.DebtorID = CLng(.Item("DebtorID"))
					typType.SenderReceiverID = CLng(.Item("SenderReceiverID"))
					typType.EventTypeID = CLng(.Item("EventTypeID"))
					typType.DataTypeID = CLng(.Item("DataTypeID"))
					typType.DeliveryTypeID = CLng(.Item("DeliveryTypeID"))
					' A null LastUpdated leaves the object's own default in place instead of
					' failing the cast.
					If Not IsDBNull(.Item("LastUpdated")) Then typType.LastUpdated = CDate(.Item("LastUpdated"))
					typType.LastUserID = CLng(.Item("LastUserID"))
					typType.Url = CStr(.Item("Url"))
					typType.FileName = CStr(.Item("FileName"))
					typType.FileExtension = CStr(.Item("FileExtension"))
					typType.FileLocation = CStr(.Item("FileLocation"))
					typType.FieldSeparator = CStr(.Item("FieldSeparator"))
					typType.FileIncludesHeaders = CInt(.Item("FileIncludesHeaders"))
					typType.Active = CInt(.Item("Active"))
					typType.TemplateID = CLng(.Item("TemplateID"))
					typType.EmailTemplateID = CLng(.Item("EmailTemplateID"))
					typType.SMSTemplateID = CLng(.Item("SMSTemplateID"))
					' DBNull.ToString yields an empty string, so null API keys, tokens, user names
					' and passwords load as "" rather than raising an error.
					typType.APIKey = .Item("APIKey").ToString()
					typType.APIToken = .Item("APIToken").ToString()
					typType.APIAuthorisationTypeID = CLng(.Item("APIAuthorisationTypeID"))
					typType.UserName = .Item("UserName").ToString()
					typType.Password = .Item("Password").ToString()
					typType.ImageFormatID = CLng(.Item("ImageFormatID"))
					typType.ImageSourceField = .Item("ImageSourceField").ToString()
					typType.FTPSecureFlag = CInt(.Item("FTPSecureFlag"))
					typType.UseSFTPFlag = CInt(.Item("UseSFTPFlag"))
					' The three SFTP text fields keep the object's default when null, rather than
					' becoming "" as the ToString fields above do.
					If Not IsDBNull(.Item("SFTPPrivateKey")) Then
						typType.SFTPPrivateKey = .Item("SFTPPrivateKey").ToString()
					End If
					If Not IsDBNull(.Item("SFTPPrivateKeyPassphrase")) Then
						typType.SFTPPrivateKeyPassphrase = .Item("SFTPPrivateKeyPassphrase").ToString()
					End If
					If Not IsDBNull(.Item("SFTPServerFingerprint")) Then
						typType.SFTPServerFingerprint = .Item("SFTPServerFingerprint").ToString()
					End If
					typType.SFTPAuthorisationTypeID = CLng(.Item("SFTPAuthorisationTypeID"))

					' The joined Param columns are optional: a dataset from a query without them
					' still loads, and the LEFT JOINs in GetSQL_EventSetup give nulls when no
					' Param row matches, which also leaves these fields unset.
					If dtrRow.Table.Columns.Contains("NotificationDeliveryTypeEnum") AndAlso IsDBNull(.Item("NotificationDeliveryTypeEnum")) = False Then
						' The raw column value is assigned without an explicit conversion, so the
						' field's declared type decides how it is converted.
						typType._NotificationDeliveryTypeEnum = .Item("NotificationDeliveryTypeEnum")
					End If

					If dtrRow.Table.Columns.Contains("NotificationDataTypeEnum") AndAlso IsDBNull(.Item("NotificationDataTypeEnum")) = False Then
						typType._NotificationDataTypeEnum = .Item("NotificationDataTypeEnum")
					End If

					If dtrRow.Table.Columns.Contains("EventTypeEnum") AndAlso IsDBNull(.Item("EventTypeEnum")) = False Then
						typType._EventTypeEnum = .Item("EventTypeEnum")
					End If
					If dtrRow.Table.Columns.Contains("EventTypeDesc") AndAlso IsDBNull(.Item("EventTypeDesc")) = False Then
						typType._EventTypeDesc = .Item("EventTypeDesc")
					End If

					TypeList.Add(typType)
				End With
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return TypeList
	End Function

	''' <summary>
	''' With bInTransaction False this method owns the transaction: it begins, commits on success,
	''' and rolls back and reports on failure. With True it only executes the statement, and on
	''' failure it returns False without reporting or clearing the connector error, leaving those to
	''' the caller's transaction.
	''' </summary>
	Public Shared Function UpdateEventSetup(ByVal typEventSetup As cls_EventSetup, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
		Dim bSuccess As Boolean = False
		Try
			If bInTransaction = False Then
				typConnection.dbcConnector.BeginTransaction()
			End If

			Dim sSQL As String = GetSQL_Update_EventSetup(typEventSetup, typConnection)

			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bSuccess AndAlso bInTransaction = False Then
				' A failed commit sets bSuccess to False, so it also falls into the rollback and
				' report branch below.
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If
			If bSuccess = False AndAlso bInTransaction = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' Clearing the stored error after reporting it keeps a later caller from reporting
				' the same error again.
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			' Only a transaction begun by this method is rolled back here; a caller's transaction
			' is left for the caller to end.
			If bInTransaction = False Then
				typConnection.dbcConnector.RollbackTransaction()
			End If
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess
	End Function
	''' <summary>
	''' Same transaction handling as UpdateEventSetup, but running the INSERT from
	''' GetSQL_Insert_EventSetup.
	''' </summary>
	Public Shared Function InsertEventSetup(ByVal typEventSetup As cls_EventSetup, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
		Dim bSuccess As Boolean = False
		Try
			If bInTransaction = False Then
				typConnection.dbcConnector.BeginTransaction()
			End If

			Dim sSQL As String = GetSQL_Insert_EventSetup(typEventSetup, typConnection)

			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bSuccess AndAlso bInTransaction = False Then
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If
			If bSuccess = False AndAlso bInTransaction = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			If bInTransaction = False Then
				typConnection.dbcConnector.RollbackTransaction()
			End If
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess
	End Function
	''' <summary>
	''' Same transaction handling as UpdateEventSetup, but running the DELETE built from the
	''' object's ID alone.
	''' </summary>
	Public Shared Function DeleteEventSetup(ByVal typEventSetup As cls_EventSetup, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
		Dim bSuccess As Boolean = False
		Try
			If bInTransaction = False Then
				typConnection.dbcConnector.BeginTransaction()
			End If

			Dim sSQL As String = GetSQL_Delete_EventSetup(typEventSetup, typConnection)

			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bSuccess AndAlso bInTransaction = False Then
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If
			If bSuccess = False AndAlso bInTransaction = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			If bInTransaction = False Then
				typConnection.dbcConnector.RollbackTransaction()
			End If
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess
	End Function
	''' <summary>
	''' Chooses insert or update by reading the row back from the database, not by trusting the
	''' object's ID. A fetched object with ID 0 is treated as not found, so an object whose ID has
	''' no row is inserted, and the INSERT does not list [ID], so that ID is not written.
	''' </summary>
	Public Shared Function SaveEventSetup(ByVal typEventSetup As cls_EventSetup, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
		Dim bSuccess As Boolean = False
		Try
			Dim typCurrent_EventSetup As cls_EventSetup = GetEventSetup(typEventSetup.ID, typConnection)
			If typCurrent_EventSetup.ID = 0 Then
				bSuccess = InsertEventSetup(typEventSetup, typConnection, bInTransaction)
			Else
				bSuccess = UpdateEventSetup(typEventSetup, typConnection, bInTransaction)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess
	End Function

	''' <summary>
	''' Returns a DataView whose columns are those of the grid query configured for the event type,
	''' and which has no rows. When the EVENTTYPE parameter gives no name, the empty DataView
	''' created above is returned with no query run.
	''' </summary>
	Public Shared Function GetEventFileNameFields(eEventType As eEventType, typConnection As IConnectionVars) As DataView
		Dim dtvDataView As New DataView

		Try
			Dim TempLetterName As String = clsParamVar.GetValue(typConnection, "EVENTTYPE", ReturnTypes.NumField1, eEventType, ReturnTypes.TextField1, False, False)
			Dim sSQL As String = ""
			If TempLetterName <> "" Then
				' The grid statement is looked up by its Name, with the name quoted through
				' Str2SQL.
				sSQL = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(TempLetterName), typConnection).SQL_Statement
				' WHERE 1 = 0 makes the query return its column schema and no rows. This assumes
				' the grid's statement ends without a WHERE clause of its own.
				sSQL = sSQL & " WHERE 1 = 0"
				' The grid SQL carries placeholders that must be filled before it can run: the
				' current language, and -1 for both document IDs, so no real document is
				' referenced.
				sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
				sSQL = sSQL.Replace("%DocumentID%", -1)
				sSQL = sSQL.Replace("%DocumentID_2%", -1)
				dtvDataView = typConnection.dbcConnector.GetDataView(sSQL)
				' GetDataView signals failure by returning Nothing or a view without a table, and
				' in that case the connector's stored error is reported; the failed view is still
				' returned.
				If dtvDataView Is Nothing OrElse dtvDataView.Table Is Nothing Then
					typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return dtvDataView
	End Function

	''' <summary>
	''' Builds, but does not run, an INSERT for every column except [ID]. The column list and the
	''' VALUES list must stay in the same order; for example, FileIncludesHeaders comes before
	''' FieldSeparator in both.
	''' </summary>
	Public Shared Function GetSQL_Insert_EventSetup(ByVal typEventSetup As cls_EventSetup, ByVal typConnection As IConnectionVars) As String
		GetSQL_Insert_EventSetup = ""

		Try
			With typEventSetup
				GetSQL_Insert_EventSetup = " INSERT INTO [EventSetup] "
				GetSQL_Insert_EventSetup += " ( "
				GetSQL_Insert_EventSetup += "  [DebtorID] "
				GetSQL_Insert_EventSetup += ", [SenderReceiverID] "
				GetSQL_Insert_EventSetup += ", [EventTypeID] "
				GetSQL_Insert_EventSetup += ", [DataTypeID] "
				GetSQL_Insert_EventSetup += ", [DeliveryTypeID] "
				GetSQL_Insert_EventSetup += ", [LastUpdated] "
				GetSQL_Insert_EventSetup += ", [LastUserID] "
				GetSQL_Insert_EventSetup += ", [Url] "
				GetSQL_Insert_EventSetup += ", [FileName] "
				GetSQL_Insert_EventSetup += ", [FileExtension] "
				GetSQL_Insert_EventSetup += ", [FileLocation] "
				GetSQL_Insert_EventSetup += ", [FileIncludesHeaders] "
				GetSQL_Insert_EventSetup += ", [FieldSeparator] "
				GetSQL_Insert_EventSetup += ", [Active] "
				GetSQL_Insert_EventSetup += ", [TemplateID] "
				GetSQL_Insert_EventSetup += ", [EmailTemplateID] "
				GetSQL_Insert_EventSetup += ", [SMSTemplateID] "
				GetSQL_Insert_EventSetup += ", [APIKey]"
				GetSQL_Insert_EventSetup += ", [APIToken]"
				GetSQL_Insert_EventSetup += ", [APIAuthorisationTypeID]"
				GetSQL_Insert_EventSetup += ", [UserName]"
				GetSQL_Insert_EventSetup += ", [Password]"
				GetSQL_Insert_EventSetup += ", [ImageFormatID] "
				GetSQL_Insert_EventSetup += ", [ImageSourceField] "
				GetSQL_Insert_EventSetup += ", [FTPSecureFlag] "
				GetSQL_Insert_EventSetup += ", [UseSFTPFlag] "
				GetSQL_Insert_EventSetup += ", [SFTPPrivateKey] "
				GetSQL_Insert_EventSetup += ", [SFTPPrivateKeyPassphrase] "
				GetSQL_Insert_EventSetup += ", [SFTPServerFingerprint] "
				GetSQL_Insert_EventSetup += ", [SFTPAuthorisationTypeID] "
				GetSQL_Insert_EventSetup += " ) "
				GetSQL_Insert_EventSetup += " VALUES "
				GetSQL_Insert_EventSetup += " ( "
				GetSQL_Insert_EventSetup += "  " & CStr(.DebtorID)
				GetSQL_Insert_EventSetup += ", " & CStr(.SenderReceiverID)
				GetSQL_Insert_EventSetup += ", " & CStr(.EventTypeID)
				GetSQL_Insert_EventSetup += ", " & CStr(.DataTypeID)
				GetSQL_Insert_EventSetup += ", " & CStr(.DeliveryTypeID)
				' LastUpdated is taken from the server clock by GetDate(), so the object's own
				' LastUpdated value is not stored.
				GetSQL_Insert_EventSetup += ", GetDate() "
				GetSQL_Insert_EventSetup += ", " & CStr(.LastUserID)
				' Text values go through Str2SQL for quoting, while numeric IDs and flags are
				' added directly with CStr.
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.Url)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.FileName)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.FileExtension)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.FileLocation)
				GetSQL_Insert_EventSetup += ", " & CStr(.FileIncludesHeaders)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.FieldSeparator)
				GetSQL_Insert_EventSetup += ", " & CStr(.Active)
				GetSQL_Insert_EventSetup += ", " & CStr(.TemplateID)
				GetSQL_Insert_EventSetup += ", " & CStr(.EmailTemplateID)
				GetSQL_Insert_EventSetup += ", " & CStr(.SMSTemplateID)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.APIKey)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.APIToken)
				GetSQL_Insert_EventSetup += ", " & CStr(.APIAuthorisationTypeID)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.UserName)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.Password)
				GetSQL_Insert_EventSetup += ", " & CStr(.ImageFormatID)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.ImageSourceField)
				GetSQL_Insert_EventSetup += ", " & CStr(.FTPSecureFlag)
				GetSQL_Insert_EventSetup += ", " & CStr(.UseSFTPFlag)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.SFTPPrivateKey)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.SFTPPrivateKeyPassphrase)
				GetSQL_Insert_EventSetup += ", " & typConnection.dbcConnector.Str2SQL(.SFTPServerFingerprint)
				GetSQL_Insert_EventSetup += ", " & CStr(.SFTPAuthorisationTypeID)
				GetSQL_Insert_EventSetup += " ) "
			End With
		Catch ex As Exception
			' On failure the caller gets a statement that calls LogCriticalError with this
			' method's name, not a partly built INSERT, so executing the result still runs valid
			' SQL.
			GetSQL_Insert_EventSetup = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function
	''' <summary>
	''' Builds an UPDATE that overwrites every column except [ID] from the object, matching the row
	''' by [ID]. LastUpdated is again set by the server clock rather than from the object.
	''' </summary>
	Public Shared Function GetSQL_Update_EventSetup(ByVal typEventSetup As cls_EventSetup, ByVal typConnection As IConnectionVars) As String
		GetSQL_Update_EventSetup = ""

		Try
			With typEventSetup
				GetSQL_Update_EventSetup = " UPDATE [EventSetup] "
				GetSQL_Update_EventSetup += " SET "
				GetSQL_Update_EventSetup += " [DebtorID] = " & CStr(.DebtorID)
				GetSQL_Update_EventSetup += ", [SenderReceiverID] = " & CStr(.SenderReceiverID)
				GetSQL_Update_EventSetup += ", [EventTypeID] = " & CStr(.EventTypeID)
				GetSQL_Update_EventSetup += ", [DataTypeID] = " & CStr(.DataTypeID)
				GetSQL_Update_EventSetup += ", [DeliveryTypeID] = " & CStr(.DeliveryTypeID)
				GetSQL_Update_EventSetup += ", [LastUpdated] = GetDate() "
				GetSQL_Update_EventSetup += ", [LastUserID] = " & CStr(.LastUserID)
				GetSQL_Update_EventSetup += ", [Url] = " & typConnection.dbcConnector.Str2SQL(.Url)
				GetSQL_Update_EventSetup += ", [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
				GetSQL_Update_EventSetup += ", [FileExtension] = " & typConnection.dbcConnector.Str2SQL(.FileExtension)
				GetSQL_Update_EventSetup += ", [FileLocation] = " & typConnection.dbcConnector.Str2SQL(.FileLocation)
				GetSQL_Update_EventSetup += ", [FileIncludesHeaders] = " & CStr(.FileIncludesHeaders)
				GetSQL_Update_EventSetup += ", [FieldSeparator] = " & typConnection.dbcConnector.Str2SQL(.FieldSeparator)
				GetSQL_Update_EventSetup += ", [Active] = " & CStr(.Active)
				GetSQL_Update_EventSetup += ", [TemplateID] = " & CStr(.TemplateID)
				GetSQL_Update_EventSetup += ", [EmailTemplateID] = " & CStr(.EmailTemplateID)
				GetSQL_Update_EventSetup += ", [SMSTemplateID] = " & CStr(.SMSTemplateID)
				GetSQL_Update_EventSetup += ", [APIKey] = " & typConnection.dbcConnector.Str2SQL(.APIKey)
				GetSQL_Update_EventSetup += ", [APIToken] = " & typConnection.dbcConnector.Str2SQL(.APIToken)
				GetSQL_Update_EventSetup += ", [APIAuthorisationTypeID] = " & CStr(.APIAuthorisationTypeID)
				GetSQL_Update_EventSetup += ", [UserName] = " & typConnection.dbcConnector.Str2SQL(.UserName)
				GetSQL_Update_EventSetup += ", [Password] = " & typConnection.dbcConnector.Str2SQL(.Password)
				GetSQL_Update_EventSetup += ", [ImageFormatID] = " & CStr(.ImageFormatID)
				GetSQL_Update_EventSetup += ", [ImageSourceField] = " & typConnection.dbcConnector.Str2SQL(.ImageSourceField)
				GetSQL_Update_EventSetup += ", [FTPSecureFlag] = " & CStr(.FTPSecureFlag)
				GetSQL_Update_EventSetup += ", [UseSFTPFlag] = " & CStr(.UseSFTPFlag)
				GetSQL_Update_EventSetup += ", [SFTPPrivateKey] = " & typConnection.dbcConnector.Str2SQL(.SFTPPrivateKey)
				GetSQL_Update_EventSetup += ", [SFTPPrivateKeyPassphrase] = " & typConnection.dbcConnector.Str2SQL(.SFTPPrivateKeyPassphrase)
				GetSQL_Update_EventSetup += ", [SFTPServerFingerprint] = " & typConnection.dbcConnector.Str2SQL(.SFTPServerFingerprint)
				GetSQL_Update_EventSetup += ", [SFTPAuthorisationTypeID] = " & CStr(.SFTPAuthorisationTypeID)
				GetSQL_Update_EventSetup += " WHERE "
				GetSQL_Update_EventSetup += " [ID] = " & CStr(.ID)
			End With
		Catch ex As Exception
			' Same fallback as the insert builder: on failure a LogCriticalError call naming this
			' method is returned instead of the statement.
			GetSQL_Update_EventSetup = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function
	''' <summary>
	''' Builds a DELETE matched only on the object's ID; no other field is used.
	''' </summary>
	Public Shared Function GetSQL_Delete_EventSetup(ByVal typEventSetup As cls_EventSetup, ByVal typConnection As IConnectionVars) As String

		Try
			GetSQL_Delete_EventSetup = " DELETE [EventSetup] "
			GetSQL_Delete_EventSetup += " WHERE "
			GetSQL_Delete_EventSetup += " [ID] = " & CStr(typEventSetup.ID)
		Catch ex As Exception
			GetSQL_Delete_EventSetup = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function
	''' <summary>
	''' Builds the SELECT used by every read in this class. The joined query is wrapped as a derived
	''' table named EventSetup, so sCondition can filter on the computed aliases, such as
	''' EventTypeEnum, as plainly as on the base columns. sCondition is appended verbatim and must
	''' be a complete clause with its leading keyword, such as " WHERE DebtorID = 5"; an empty
	''' condition returns all rows.
	''' </summary>
	Public Shared Function GetSQL_EventSetup(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

		Try
			GetSQL_EventSetup = " SELECT * FROM ("
			GetSQL_EventSetup += "  SELECT "
			GetSQL_EventSetup += "  [EventSetup].[ID] "
			GetSQL_EventSetup += ", [EventSetup].[DebtorID] "
			GetSQL_EventSetup += ", [EventSetup].[SenderReceiverID] "
			GetSQL_EventSetup += ", [EventSetup].[EventTypeID] "
			GetSQL_EventSetup += ", [EventSetup].[DataTypeID] "
			GetSQL_EventSetup += ", [EventSetup].[DeliveryTypeID] "
			GetSQL_EventSetup += ", [EventSetup].[LastUpdated] "
			GetSQL_EventSetup += ", [EventSetup].[LastUserID] "
			GetSQL_EventSetup += ", [EventSetup].[Url] "
			GetSQL_EventSetup += ", [EventSetup].[FileName]"
			GetSQL_EventSetup += ", [EventSetup].[FileExtension]"
			GetSQL_EventSetup += ", [EventSetup].[FileLocation] "
			GetSQL_EventSetup += ", [EventSetup].[FileIncludesHeaders] "
			GetSQL_EventSetup += ", [EventSetup].[FieldSeparator] "
			GetSQL_EventSetup += ", [EventSetup].[Active] "
			GetSQL_EventSetup += ", [EventSetup].[TemplateID] "
			GetSQL_EventSetup += ", [EventSetup].[EmailTemplateID] "
			GetSQL_EventSetup += ", [EventSetup].[SMSTemplateID] "
			GetSQL_EventSetup += ", [EventSetup].[APIKey] "
			GetSQL_EventSetup += ", [EventSetup].[APIToken] "
			GetSQL_EventSetup += ", [EventSetup].[APIAuthorisationTypeID] "
			GetSQL_EventSetup += ", [EventSetup].[UserName] "
			GetSQL_EventSetup += ", [EventSetup].[Password] "
			GetSQL_EventSetup += ", [EventSetup].[ImageFormatID] "
			GetSQL_EventSetup += ", [EventSetup].[ImageSourceField] "
			GetSQL_EventSetup += ", [EventSetup].[FTPSecureFlag] "
			GetSQL_EventSetup += ", [EventSetup].[UseSFTPFlag] "
			GetSQL_EventSetup += ", [EventSetup].[SFTPPrivateKey] "
			GetSQL_EventSetup += ", [EventSetup].[SFTPPrivateKeyPassphrase] "
			GetSQL_EventSetup += ", [EventSetup].[SFTPServerFingerprint] "
			GetSQL_EventSetup += ", [EventSetup].[SFTPAuthorisationTypeID] "

			' NumField1 of each joined Param row is exposed under a fixed alias, and
			' Populate_EventSetupList looks these aliases up by name, so renaming one here stops
			' that field from loading.
			GetSQL_EventSetup += ", P_DeliveryType.NumField1 AS NotificationDeliveryTypeEnum "
			GetSQL_EventSetup += ", P_DataType.NumField1 AS NotificationDataTypeEnum "
			GetSQL_EventSetup += ", P_EventType.NumField1 AS EventTypeEnum "
			GetSQL_EventSetup += ", P_EventType.Description AS EventTypeDesc "

			GetSQL_EventSetup += " FROM [EventSetup] "

			' LEFT JOINs keep EventSetup rows that have no matching Param row, with nulls in the
			' alias columns, instead of dropping them.
			GetSQL_EventSetup += " LEFT JOIN Param AS P_DeliveryType ON P_DeliveryType.ID = EventSetup.DeliveryTypeID "
			GetSQL_EventSetup += " LEFT JOIN Param AS P_DataType ON P_DataType.ID = EventSetup.DataTypeID "
			GetSQL_EventSetup += " LEFT JOIN Param AS P_EventType ON P_EventType.ID = EventSetup.EventTypeID "

			GetSQL_EventSetup += " ) AS EventSetup "
			GetSQL_EventSetup += sCondition

		Catch ex As Exception
			GetSQL_EventSetup = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function
	''' <summary>
	''' Returns SQL without running it, and decides from the object alone, with no database lookup.
	''' A deleted object with ID &gt; 0 gives a DELETE, and a deleted object that was never saved
	''' (ID &lt;= 0) gives "". Otherwise ID &gt; 0 gives an UPDATE, and 0 or a negative ID gives an
	''' INSERT.
	''' </summary>
	Public Shared Function GetSQL_SaveEventSetup(ByVal typEventSetup As cls_EventSetup, ByVal typConnection As IConnectionVars) As String
		GetSQL_SaveEventSetup = ""
		Try
			With typEventSetup
				If ._Deleted Then
					If .ID > 0 Then
						GetSQL_SaveEventSetup += GetSQL_Delete_EventSetup(typEventSetup, typConnection)
					End If
				Else
					If .ID > 0 Then
						GetSQL_SaveEventSetup += GetSQL_Update_EventSetup(typEventSetup, typConnection)
					Else
						GetSQL_SaveEventSetup += GetSQL_Insert_EventSetup(typEventSetup, typConnection)
					End If
				End If
			End With
		Catch ex As Exception
			GetSQL_SaveEventSetup = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	'----- GETS -----
	Public Shared Function GetEventSetup(ByVal lEventSetupID As Long, ByVal typConnection As IConnectionVars) As cls_EventSetup
		' The new object is the result if the lookup below throws. The WHERE text is a String, so
		' the call resolves to the search-clause overload, not to this one.
		GetEventSetup = New cls_EventSetup

		Try
			GetEventSetup = GetEventSetup(" WHERE [ID] = " & lEventSetupID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Only the first matching row is returned and any further matches are ignored. No match gives
	''' a new empty object. An exception raised before either assignment leaves the function
	''' returning Nothing.
	''' </summary>
	Public Shared Function GetEventSetup(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_EventSetup
		Dim TypeList As New List(Of cls_EventSetup)
		Try
			Dim sSQL As String = GetSQL_EventSetup(typConnection, sSearchClause)
			TypeList = Populate_EventSetupList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
			If TypeList.Count > 0 Then
				GetEventSetup = TypeList(0)
			Else
				GetEventSetup = New cls_EventSetup
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Starts from an empty list, so a failure before the assignment below returns an empty list
	''' rather than Nothing.
	''' </summary>
	Public Shared Function GetEventSetupList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_EventSetup)
		GetEventSetupList = New List(Of cls_EventSetup)
		Try
			Dim sSQL As String = GetSQL_EventSetup(typConnection, sSearchClause)
			GetEventSetupList = Populate_EventSetupList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Repoints a debtor's file-delivery setups from sOrigDefaultFileLocation to
	''' sDefaultFileLocation. Setups with any other location keep it. For example, moving from "Out"
	''' to "Export" changes a setup stored at "Out" and leaves one at "Custom" as it is. A debtor ID
	''' of 0 or an empty new location does nothing and counts as success.
	''' </summary>
	Public Shared Function UpdateDefaultFileLocationForDebtor(ByVal lDebtorID As Long, ByVal sDefaultFileLocation As String, ByVal sOrigDefaultFileLocation As String, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
		If lDebtorID = 0 OrElse String.IsNullOrEmpty(sDefaultFileLocation) Then
			Return True
		End If

		' Resolves the Param row ID for the File delivery type, because DeliveryTypeID in
		' EventSetup stores that row ID rather than the enum value.
		Dim lDeliveryTypeID As Long = ManageParameters.clsParam.GetParam("WHERE [param]='NOTIFICATION_DELIVERYTYPE' AND NumField1 = " & eNotificationDeliveryType.File, typConnection.chlHandler).ID

		Dim bSuccess As Boolean = True

		' Setups come from the database, so SaveEventSetup will find each one and update it.
		For Each EventSetup In clsEventSetup.GetEventSetupList(" WHERE DebtorID = " & lDebtorID.ToString & " AND DeliveryTypeID = " & lDeliveryTypeID, typConnection)
			If EventSetup.FileLocation = sOrigDefaultFileLocation Then
				EventSetup.FileLocation = sDefaultFileLocation
				' The in-memory LastUpdated is not what gets stored, because the UPDATE takes its
				' value from GetDate().
				EventSetup.LastUpdated = Date.Now
				EventSetup.LastUserID = typConnection.chlHandler.UserID
			End If
			' Every setup in the list is saved, including those left unchanged. After the first
			' failed save the rest are skipped and False is returned. When bInTransaction is
			' False, each earlier save has already committed in its own transaction.
			If bSuccess Then
				bSuccess = SaveEventSetup(EventSetup, typConnection, bInTransaction)
			End If
		Next

		Return bSuccess
	End Function

	''' <summary>
	''' Same as UpdateDefaultFileLocationForDebtor, but selecting setups by SenderReceiverID. An ID
	''' of 0 or an empty new location returns True without any change.
	''' </summary>
	Public Shared Function UpdateDefaultFileLocationForSenderReceiver(ByVal lSenderReceiverID As Long, ByVal sDefaultFileLocation As String, ByVal sOrigDefaultFileLocation As String, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
		If lSenderReceiverID = 0 OrElse String.IsNullOrEmpty(sDefaultFileLocation) Then
			Return True
		End If

		Dim lDeliveryTypeID As Long = ManageParameters.clsParam.GetParam("WHERE [param]='NOTIFICATION_DELIVERYTYPE' AND NumField1 = " & eNotificationDeliveryType.File, typConnection.chlHandler).ID

		Dim bSuccess As Boolean = True

		' Filters on the File delivery type's Param ID resolved above, so only setups delivered as
		' files are considered.
		For Each EventSetup In clsEventSetup.GetEventSetupList(" WHERE SenderReceiverID = " & lSenderReceiverID.ToString & " AND DeliveryTypeID = " & lDeliveryTypeID, typConnection)
			If EventSetup.FileLocation = sOrigDefaultFileLocation Then
				EventSetup.FileLocation = sDefaultFileLocation
				EventSetup.LastUpdated = Date.Now
				EventSetup.LastUserID = typConnection.chlHandler.UserID
			End If
			If bSuccess Then
				bSuccess = SaveEventSetup(EventSetup, typConnection, bInTransaction)
			End If
		Next

		Return bSuccess
	End Function
End Class
