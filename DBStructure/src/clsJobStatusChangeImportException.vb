''' <summary>
''' Maps rows of the ManifestLineImportExceptions table to and from
''' cls_JobStatusChangeImportExceptions entities through the connection's dbcConnector. The GetSQL_
''' functions only build SQL text; the Insert and Update functions run that text with ExecSQL, and
''' the Get functions run a SELECT and turn a row into an entity with
''' Populate_ManifestLineImportExceptions. SaveManifestLineImportExceptions and
''' PopulateAllManifestLineImportExceptions move a manifest line's whole exception list out to the
''' table and back into the line. Errors are passed to typConnection.chlHandler.Err_Handler and not
''' rethrown, so callers get back False, a string or a new entity instead of an exception. The two
''' IsExist functions query CustomerOrderImportExceptions, a table separate from the rest.
''' </summary>
Public Class clsJobStatusChangeImportException

	Public Shared Function Populate_ManifestLineImportExceptions(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_JobStatusChangeImportExceptions
		' The return value starts as a new entity, so the empty, error and exception paths all
		' hand back an unfilled object rather than Nothing.
		Populate_ManifestLineImportExceptions = New LANTAVIA.Entities.cls_JobStatusChangeImportExceptions

		Try

			Dim dtrDataRow As DataRow
			Dim typTrueFalseErrorType As LANTAVIA.Enums.TrueFalseErrorType

			' DatasetIsEmpty gives three outcomes; only Dataset_IsNotEmpty reads a row, and the
			' empty case deliberately does nothing and leaves the new entity as it is.
			typTrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			Select Case typTrueFalseErrorType
				Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, (typConnection.dbcConnector.GetErrorException), MsgBoxStyle.Critical)
				Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_IsEmpty

				Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_IsNotEmpty
					' lRow selects which row of the first table to read; with the default 0, a
					' single-row lookup gets its one row, and
					' PopulateAllManifestLineImportExceptions passes each index in turn. An index
					' past the last row throws and lands in the Catch.
					dtrDataRow = dtsDataset.Tables(0).Rows(lRow)
					With Populate_ManifestLineImportExceptions
						' These four fields are assigned without a DBNull check, so a null in ID,
						' ManifestLineID, the type ID or IsExceptionCleared throws part way
						' through, and the entity comes back with only the fields set before the
						' failing one.
						.ID = dtrDataRow.Item("ID")
						.ManifestLineID = dtrDataRow.Item("ManifestLineID")
						' ToString turns a DBNull in these text columns into an empty string
						' instead of throwing.
						.RawDataLine = dtrDataRow.Item("RawDataLine").ToString
						.ErrorMessage = dtrDataRow.Item("ErrorMessage").ToString
						.FileName = dtrDataRow.Item("FileName").ToString
						.ManifestLineImportExceptionTypeID = dtrDataRow.Item("ManifestLineImportExceptionTypeID")
						' LogWhen may be null in the table; when it is, the entity keeps its own
						' default value for LogWhen.
						If IsDBNull(dtrDataRow.Item("LogWhen")) <> True Then
							.LogWhen = dtrDataRow.Item("LogWhen")
						End If
						.IsExceptionCleared = dtrDataRow.Item("IsExceptionCleared")
					End With
			End Select

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function UpdateManifestLineImportExceptions(typManifestLineImportException As LANTAVIA.Entities.cls_JobStatusChangeImportExceptions, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		' Starts as False so that an exception caught below still returns False.
		UpdateManifestLineImportExceptions = False

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_Update_ManifestLineImportExceptions(typManifestLineImportException, typConnection)
			' The Boolean from ExecSQL is the result; on False the connector's last error is
			' reported as well.
			UpdateManifestLineImportExceptions = typConnection.dbcConnector.ExecSQL(sSQL)
			If UpdateManifestLineImportExceptions = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, (typConnection.dbcConnector.GetErrorException()), MsgBoxStyle.Critical)
			End If

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function InsertManifestLineImportExceptions(ByVal typManifestLineImportExceptions As LANTAVIA.Entities.cls_JobStatusChangeImportExceptions, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		' Same pattern as UpdateManifestLineImportExceptions: False unless ExecSQL reports
		' success, with the connector's error reported on failure.
		InsertManifestLineImportExceptions = False

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_Insert_ManifestLineImportExceptions(typManifestLineImportExceptions, typConnection)
			InsertManifestLineImportExceptions = typConnection.dbcConnector.ExecSQL(sSQL)
			If InsertManifestLineImportExceptions = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, (typConnection.dbcConnector.GetErrorException()), MsgBoxStyle.Critical)
			End If

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function GetSQL_Insert_ManifestLineImportExceptions(ByVal typManifestLineImportExceptions As LANTAVIA.Entities.cls_JobStatusChangeImportExceptions, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		GetSQL_Insert_ManifestLineImportExceptions = ""

		Try
			With typManifestLineImportExceptions

				' ID is not in the column list, so the new row's ID comes from the table and not
				' from the entity. The column list and the VALUES list must stay in the same
				' order.
				GetSQL_Insert_ManifestLineImportExceptions = " INSERT INTO [ManifestLineImportExceptions] "
				GetSQL_Insert_ManifestLineImportExceptions += " ( "
				GetSQL_Insert_ManifestLineImportExceptions += "  [ManifestLineID] "
				GetSQL_Insert_ManifestLineImportExceptions += ", [RawDataLine] "
				GetSQL_Insert_ManifestLineImportExceptions += ", [ErrorMessage] "
				GetSQL_Insert_ManifestLineImportExceptions += ", [FileName] "
				GetSQL_Insert_ManifestLineImportExceptions += ", [LogWhen] "
				GetSQL_Insert_ManifestLineImportExceptions += ", [ManifestLineImportExceptionTypeID] "
				GetSQL_Insert_ManifestLineImportExceptions += ", [IsExceptionCleared] "
				GetSQL_Insert_ManifestLineImportExceptions += " ) "
				GetSQL_Insert_ManifestLineImportExceptions += " VALUES "
				GetSQL_Insert_ManifestLineImportExceptions += " ( "
				' Numeric fields are concatenated as they are, text goes through Str2SQL and the
				' date through Date2SQL. For ManifestLineID 15 the values start as "( 15, ...".
				GetSQL_Insert_ManifestLineImportExceptions += "  " & .ManifestLineID
				GetSQL_Insert_ManifestLineImportExceptions += ", " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
				GetSQL_Insert_ManifestLineImportExceptions += ", " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
				GetSQL_Insert_ManifestLineImportExceptions += ", " & typConnection.dbcConnector.Str2SQL(.FileName)
				GetSQL_Insert_ManifestLineImportExceptions += ", " & typConnection.dbcConnector.Date2SQL(.LogWhen)
				GetSQL_Insert_ManifestLineImportExceptions += ", " & .ManifestLineImportExceptionTypeID
				GetSQL_Insert_ManifestLineImportExceptions += ", " & .IsExceptionCleared
				GetSQL_Insert_ManifestLineImportExceptions += " ) "

			End With

		Catch exError As Exception
			' On failure the text returned is a call to LogCriticalError naming this method, e.g.
			' "EXEC LogCriticalError 'GetSQL_Insert_ManifestLineImportExceptions'", so a caller
			' that runs the result logs the error instead of executing a half-built statement.
			GetSQL_Insert_ManifestLineImportExceptions = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function GetSQL_Update_ManifestLineImportExceptions(ByVal typManifestLineImportExceptions As LANTAVIA.Entities.cls_JobStatusChangeImportExceptions, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		GetSQL_Update_ManifestLineImportExceptions = ""

		Try
			With typManifestLineImportExceptions

				' Every column except ID is rewritten from the entity, so the entity must be fully
				' populated first, not just the fields being changed.
				GetSQL_Update_ManifestLineImportExceptions = " UPDATE [ManifestLineImportExceptions] "
				GetSQL_Update_ManifestLineImportExceptions += " SET "
				GetSQL_Update_ManifestLineImportExceptions += "  [ManifestLineID] = " & .ManifestLineID
				GetSQL_Update_ManifestLineImportExceptions += ", [RawDataLine] = " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
				GetSQL_Update_ManifestLineImportExceptions += ", [ErrorMessage] = " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
				GetSQL_Update_ManifestLineImportExceptions += ", [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
				GetSQL_Update_ManifestLineImportExceptions += ", [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
				GetSQL_Update_ManifestLineImportExceptions += ", [ManifestLineImportExceptionTypeID] = " & .ManifestLineImportExceptionTypeID
				GetSQL_Update_ManifestLineImportExceptions += ", [IsExceptionCleared] = " & .IsExceptionCleared
				GetSQL_Update_ManifestLineImportExceptions += " WHERE "
				GetSQL_Update_ManifestLineImportExceptions += " [ID] "
				GetSQL_Update_ManifestLineImportExceptions += " = "
				' The row is chosen by ID alone; for ID 42 the text ends "WHERE  [ID]  = 42".
				GetSQL_Update_ManifestLineImportExceptions &= .ID

			End With

		Catch exError As Exception
			' Same fallback as the insert builder: the returned text names this method to
			' LogCriticalError.
			GetSQL_Update_ManifestLineImportExceptions = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function GetSQL_Delete_ManifestLineImportExceptions(ByVal typManifestLineImportExceptions As LANTAVIA.Entities.cls_JobStatusChangeImportExceptions, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		GetSQL_Delete_ManifestLineImportExceptions = ""

		Try
			' Only builds the statement; nothing in this class executes it. Only the entity's ID
			' is used.
			GetSQL_Delete_ManifestLineImportExceptions = " DELETE [ManifestLineImportExceptions] "
			GetSQL_Delete_ManifestLineImportExceptions += " WHERE "
			GetSQL_Delete_ManifestLineImportExceptions += " [ID] = " & typManifestLineImportExceptions.ID

		Catch exError As Exception
			GetSQL_Delete_ManifestLineImportExceptions = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function GetSQL_ManifestLineImportExceptions(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
																			Optional ByVal sCondition As String = "") As String
		GetSQL_ManifestLineImportExceptions = ""

		Try

			' The column names selected here are the ones Populate_ManifestLineImportExceptions
			' reads by name, so both lists must change together.
			GetSQL_ManifestLineImportExceptions = " SELECT "
			GetSQL_ManifestLineImportExceptions += "  [ID] "
			GetSQL_ManifestLineImportExceptions += ", [ManifestLineID] "
			GetSQL_ManifestLineImportExceptions += ", [RawDataLine] "
			GetSQL_ManifestLineImportExceptions += ", [ErrorMessage] "
			GetSQL_ManifestLineImportExceptions += ", [FileName] "
			GetSQL_ManifestLineImportExceptions += ", [LogWhen] "
			GetSQL_ManifestLineImportExceptions += ", [ManifestLineImportExceptionTypeID] "
			GetSQL_ManifestLineImportExceptions += ", [IsExceptionCleared] "
			GetSQL_ManifestLineImportExceptions += " FROM [ManifestLineImportExceptions] "
			' sCondition is appended as it stands after the FROM clause, so it must supply its own
			' leading space and keyword, e.g. " WHERE [ID] = 7". The default empty condition
			' selects every row.
			GetSQL_ManifestLineImportExceptions += sCondition

		Catch exError As Exception
			GetSQL_ManifestLineImportExceptions = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function GetSQL_Update_ManifestLineImportExceptions_ClearAllByManifestLineID(ByVal lManifestLineID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		GetSQL_Update_ManifestLineImportExceptions_ClearAllByManifestLineID = ""

		Try

			GetSQL_Update_ManifestLineImportExceptions_ClearAllByManifestLineID = " UPDATE [ManifestLineImportExceptions] "
			GetSQL_Update_ManifestLineImportExceptions_ClearAllByManifestLineID += " SET "
			' Marks every exception of one manifest line as cleared in one statement, using the
			' YesNoType.Yes value and not a value from an entity.
			GetSQL_Update_ManifestLineImportExceptions_ClearAllByManifestLineID += " [IsExceptionCleared] = " & LANTAVIA.Enums.YesNoType.Yes
			GetSQL_Update_ManifestLineImportExceptions_ClearAllByManifestLineID += " WHERE "
			GetSQL_Update_ManifestLineImportExceptions_ClearAllByManifestLineID += " [ManifestLineID] "
			GetSQL_Update_ManifestLineImportExceptions_ClearAllByManifestLineID += " = "
			' Like the delete builder, this only returns the text; the caller must run it.
			GetSQL_Update_ManifestLineImportExceptions_ClearAllByManifestLineID &= lManifestLineID

		Catch exError As Exception
			GetSQL_Update_ManifestLineImportExceptions_ClearAllByManifestLineID = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function GetManifestLineImportExceptions(ByVal lManifestLineImportExceptionsID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_JobStatusChangeImportExceptions
		GetManifestLineImportExceptions = New LANTAVIA.Entities.cls_JobStatusChangeImportExceptions

		Try
			' Builds the WHERE clause for one ID and passes it to the String overload; the String
			' argument is what selects that overload over this Long one.
			GetManifestLineImportExceptions = GetManifestLineImportExceptions(" WHERE [ID] = " & lManifestLineImportExceptionsID, typConnection)

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function GetManifestLineImportExceptions(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_JobStatusChangeImportExceptions
		GetManifestLineImportExceptions = New LANTAVIA.Entities.cls_JobStatusChangeImportExceptions

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_ManifestLineImportExceptions(typConnection, sSearchClause)
			' Populate is called with its default row 0, so when the clause matches several rows
			' only the first is returned, and a clause matching none returns a blank entity.
			GetManifestLineImportExceptions = Populate_ManifestLineImportExceptions(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Sub SaveManifestLineImportExceptions(ByVal typManifestLine As LANTAVIA.Entities.cls_TMS_ManifestLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

		Try
			Dim typManifestLineImportException As LANTAVIA.Entities.cls_JobStatusChangeImportExceptions

			' Each exception in the manifest line's list is inserted as a new row, whether or not
			' it came from the table.
			For Each typManifestLineImportException In typManifestLine.ManifestLineImportExceptions
				' The parent line's ID is copied in just before the insert, so this must run after
				' the manifest line has its database ID.
				typManifestLineImportException.ManifestLineID = typManifestLine.ID
				' The Boolean result is not checked; a failed insert is reported by
				' InsertManifestLineImportExceptions and the loop goes on to the next exception.
				InsertManifestLineImportExceptions(typManifestLineImportException, typConnection)
			Next

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Sub

	Public Shared Function IsExistExceptions(ByVal lCustomerOrderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Try
			Dim sSQL As String = ""
			Dim dtsDataset As DataSet

			' TOP 1 is enough because only existence is tested: any uncleared exception for the
			' customer order makes the result True.
			sSQL = "SELECT TOP 1 ID FROM CustomerOrderImportExceptions "
			sSQL += " WHERE CustomerOrderID = " & lCustomerOrderID
			sSQL += " AND IsExceptionCleared = " & LANTAVIA.Enums.YesNoType.No
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			' Only the empty and non-empty outcomes return from here; Dataset_Error is reported
			' and then drops through to the final Return True below, as does any exception caught.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, (typConnection.dbcConnector.GetErrorException), MsgBoxStyle.Critical)
				Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_IsEmpty
					Return False
				Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_IsNotEmpty
					Return True
			End Select

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
		'WHAT DO I TELL THEM CAUSE THE PROGRAM SHOULD NOT GET HERE? WHOOPS HELP DESK
		Return True
	End Function

	Public Shared Function IsExistAddressExceptions(ByVal lCustomerOrderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Try
			Dim sSQL As String = ""
			Dim dtsDataset As DataSet
			Dim lManifestLineImportExceptionTypeID As Long

			' The exception type ID is looked up by code through clsParamVar, and Val converts the
			' returned value to a number before it goes into the query.
			lManifestLineImportExceptionTypeID = Val(clsParamVar.GetValue(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", LANTAVIA.Enums.ReturnTypes.Code, "RECEIVER_ADDRESS_EXCEPTION", LANTAVIA.Enums.ReturnTypes.ID, False, False))
			sSQL = "SELECT TOP 1 ID FROM CustomerOrderImportExceptions "
			sSQL += " WHERE CustomerOrderID = " & lCustomerOrderID
			' Unlike IsExistExceptions, the match is narrowed to the one exception type found
			' above, so uncleared exceptions of other types do not count.
			sSQL += " AND CustomerOrderImportExceptionTypeID = " & lManifestLineImportExceptionTypeID
			sSQL += " AND IsExceptionCleared = " & LANTAVIA.Enums.YesNoType.No
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			' The outcomes map as in IsExistExceptions: empty gives False, non-empty gives True,
			' and an error or exception ends at Return True.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, (typConnection.dbcConnector.GetErrorException), MsgBoxStyle.Critical)
				Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_IsEmpty
					Return False
				Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_IsNotEmpty
					Return True
			End Select

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
		'WHAT DO I TELL THEM CAUSE THE PROGRAM SHOULD NOT GET HERE? WHOOPS HELP DESK
		Return True
	End Function

	Public Shared Sub PopulateAllManifestLineImportExceptions(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal typManifestLine As LANTAVIA.Entities.cls_TMS_ManifestLine)

		Try
			Dim sSQL As String = ""
			Dim dtsDataset As DataSet

			' Rows are matched on ManifestLineID using the manifest line's ID.
			sSQL = GetSQL_ManifestLineImportExceptions(typConnection, " WHERE ManifestLineID = " & typManifestLine.ID)
			' The dataset is fetched once and every row of it is then read by index.
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			Dim typTrueFalseErrorType As LANTAVIA.Enums.TrueFalseErrorType
			typTrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			Select Case typTrueFalseErrorType
				Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, (typConnection.dbcConnector.GetErrorException), MsgBoxStyle.Critical)
				' Case Else covers both empty and non-empty datasets; for an empty one Rows.Count
				' is 0 and the loop body never runs.
				Case Else
					For lRow As Integer = 0 To dtsDataset.Tables.Item(0).Rows.Count - 1
						' Entities are appended to the existing list without clearing it first, so
						' calling this twice on the same manifest line adds each exception twice.
						typManifestLine.ManifestLineImportExceptions.Add(Populate_ManifestLineImportExceptions(dtsDataset, typConnection, lRow))
					Next
			End Select

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
		End Try
	End Sub

End Class
