' Reads and writes rows of the EventFieldAvailable table, each linking an event type ID to a table
' name and a field name, as cls_EventFieldAvailable objects. The GetSQL_ functions build SQL text
' by string concatenation. The Insert, Update and Delete functions run that text through the
' connector held in IConnectionVars, and the Get functions run the shared SELECT and map its rows
' with Populate_EventFieldAvailableList. Failures go to the connection's handler and come back as
' False, empty or Nothing results instead of exceptions. UpdateAvailableFieldsFromGridConfigData
' combines these to bring the stored field names for one event type in line with the columns of
' that event type's notification data, inside a single transaction.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces


''' <summary>
''' Every member is Shared, so no instance is needed. All state is in the IConnectionVars passed in
''' (connector, handler, current user) and in the database.
''' </summary>
Public Class clsEventFieldAvailable
#Region " Public Properties, Enumerations and Variables "

#End Region

#Region " Public Methods and Functions "

	''' ----------------------------------------------------------------------------
	''' Public Function Populate_EventFieldAvailableList loads result set data into a list of classes
	''' ----------------------------------------------------------------------------
	Public Shared Function Populate_EventFieldAvailableList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_EventFieldAvailable)
		' Created before the Try so that the caller always gets a list. It may be partly filled if
		' a row fails to map.
		Dim lstEventFieldAvailable As New List(Of cls_EventFieldAvailable)

		Try
			' An empty dataset (True) returns an empty list without reporting anything.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				' The connector could not judge the dataset. Its stored error is reported and the
				' empty list is returned.
				Case TrueFalseErrorType.Others
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					' Only the first table of the dataset is read. Column names must match those
					' selected by GetSQL_EventFieldAvailable.
					For Each dtrDataRow As DataRow In dtsDataset.Tables(0).Rows
						Dim EventFieldAvailable As New cls_EventFieldAvailable
						' ID, EventTypeID and LastUserID are assigned without a DBNull check. A
						' null in any of them throws, which lands in the Catch and stops mapping
						' at that row.
						EventFieldAvailable.ID = dtrDataRow.Item("ID")
						EventFieldAvailable.EventTypeID = dtrDataRow.Item("EventTypeID")
						' ToString turns a DBNull in TableName or FieldName into an empty string
						' rather than an exception.
						EventFieldAvailable.TableName = dtrDataRow.Item("TableName").ToString
						EventFieldAvailable.FieldName = dtrDataRow.Item("FieldName").ToString
						' A null LastUpdated leaves the object's own default value in place.
						If Not IsDBNull(dtrDataRow.Item("LastUpdated")) Then EventFieldAvailable.LastUpdated = dtrDataRow.Item("LastUpdated")
						EventFieldAvailable.LastUserID = dtrDataRow.Item("LastUserID")
						lstEventFieldAvailable.Add(EventFieldAvailable)
					Next
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lstEventFieldAvailable
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Function UpdateEventFieldAvailable updates cls_EventFieldAvailable -- returns Boolean
	''' ----------------------------------------------------------------------------
	Public Shared Function UpdateEventFieldAvailable(ByVal typEventFieldAvailable As cls_EventFieldAvailable, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
		' When bWithinTransaction is False, this method owns the transaction: it begins, commits,
		' or rolls back by itself. When True, the caller owns it, and this method only executes
		' and reports, so the caller must commit or roll back.
		Dim bOK As Boolean = False

		Try
			If Not bWithinTransaction Then typConnection.dbcConnector.BeginTransaction()
			Dim sSQL As String = GetSQL_Update_EventFieldAvailable(typEventFieldAvailable,typConnection)
			bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
			' The commit result replaces bOK, so a failed commit is handled like a failed
			' statement just below.
			If bOK AndAlso Not bWithinTransaction Then bOK = typConnection.dbcConnector.CommitTransaction()
			If Not bOK Then
				' Inside a caller's transaction there is no rollback here. The caller sees False
				' and decides.
				If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			' An exception from building or running the SQL is handled like a False result:
			' rollback when owned, then report.
			If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bOK
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Function InsertEventFieldAvailable inserts cls_EventFieldAvailable -- returns Boolean
	''' ----------------------------------------------------------------------------
	Public Shared Function InsertEventFieldAvailable(ByVal typEventFieldAvailable As cls_EventFieldAvailable, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
		' Same transaction ownership as UpdateEventFieldAvailable, controlled by
		' bWithinTransaction.
		Dim bOK As Boolean = False

		Try
			If Not bWithinTransaction Then typConnection.dbcConnector.BeginTransaction()
			Dim sSQL As String = GetSQL_Insert_EventFieldAvailable(typEventFieldAvailable,typConnection)
			bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bOK AndAlso Not bWithinTransaction Then bOK = typConnection.dbcConnector.CommitTransaction()
			If Not bOK Then
				If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' Clearing the connector's stored error after reporting it keeps the same error
				' from being reported again by a later GetErrorException call.
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bOK
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Function SaveEventFieldAvailable inserts or updates cls_EventFieldAvailable -- returns Boolean
	''' ----------------------------------------------------------------------------
	Public Shared Function SaveEventFieldAvailable(ByVal typEventFieldAvailable As cls_EventFieldAvailable, ByVal typConnection As IConnectionVars) As Boolean
		' Always runs the insert or update in its own transaction, because bWithinTransaction is
		' not passed and defaults to False.
		Dim bOK As Boolean = False

		Try
			' If the lookup fails with an exception, the string overload returns Nothing. Reading
			' .ID on the next line then throws, the Catch reports it, and False is returned.
			Dim typExisting As cls_EventFieldAvailable = GetEventFieldAvailable(typEventFieldAvailable.ID, typConnection)
			' A looked-up record with ID 0 counts as not found, so the object is inserted. Any
			' other ID leads to an update by the incoming object's ID.
			If typExisting.ID = 0 Then bOK = InsertEventFieldAvailable(typEventFieldAvailable, typConnection) Else bOK = UpdateEventFieldAvailable(typEventFieldAvailable, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bOK
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Function DeleteEventFieldAvailable deletes cls_EventFieldAvailable -- returns Boolean
	''' ----------------------------------------------------------------------------
	Public Shared Function DeleteEventFieldAvailable(ByVal typEventFieldAvailable As cls_EventFieldAvailable, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
		' Same transaction ownership as UpdateEventFieldAvailable, controlled by
		' bWithinTransaction.
		Dim bOK As Boolean = False

		Try
			If Not bWithinTransaction Then typConnection.dbcConnector.BeginTransaction()
			Dim sSQL As String = GetSQL_Delete_EventFieldAvailable(typEventFieldAvailable,typConnection)
			bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bOK AndAlso Not bWithinTransaction Then bOK = typConnection.dbcConnector.CommitTransaction()
			If Not bOK Then
				If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bOK
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Function GetSQL_Insert_EventFieldAvailable returns a string containing SQL insert statements
	''' ----------------------------------------------------------------------------
	Public Shared Function GetSQL_Insert_EventFieldAvailable(ByVal typEventFieldAvailable As cls_EventFieldAvailable, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typEventFieldAvailable
				' Only FieldName is required for an insert. An empty TableName is accepted here,
				' although the update path rejects it.
				If .FieldName = "" Then
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[FieldName] cannot be empty.", MsgBoxStyle.Critical)
					Return sSQL
				End If

				' [ID] is left out of the column list, so the new row's ID comes from the table
				' rather than from the object.
				sSQL = " INSERT INTO [EventFieldAvailable] "
				sSQL &= " ( "
				sSQL &= "  [EventTypeID] "
				sSQL &= ", [TableName] "
				sSQL &= ", [FieldName] "
				sSQL &= ", [LastUpdated] "
				sSQL &= ", [LastUserID] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				' Numeric values are concatenated directly. Strings go through the connector's
				' Str2SQL.
				sSQL &= "  " & .EventTypeID
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TableName)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FieldName)
				' LastUpdated and LastUserID come from the server clock and the handler's current
				' user. The values stored on the object are ignored.
				sSQL &= ", GetDate() "
				sSQL &= ", " & typConnection.chlHandler.UserID
				sSQL &= " ) "
			End With
		Catch ex As Exception
			' On an exception the text becomes a call to the LogCriticalError procedure with this
			' method's name. A caller that executes the result therefore runs that procedure
			' instead of a partial statement.
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Function GetSQL_Update_EventFieldAvailable returns a string containing SQL update statements
	''' ----------------------------------------------------------------------------
	Public Shared Function GetSQL_Update_EventFieldAvailable(ByVal typEventFieldAvailable As cls_EventFieldAvailable, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typEventFieldAvailable
				' Both names must be non-empty before an update is built. If not, the empty string
				' is returned after reporting.
				If .TableName = "" Then
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[TableName] cannot be empty.", MsgBoxStyle.Critical)
					Return sSQL
				End If
				If .FieldName = "" Then
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[FieldName] cannot be empty.", MsgBoxStyle.Critical)
					Return sSQL
				End If

				sSQL = " UPDATE [EventFieldAvailable] "
				sSQL &= " SET "
				sSQL &= " [EventTypeID] = " & .EventTypeID
				sSQL &= ", [TableName] = " & typConnection.dbcConnector.Str2SQL(.TableName)
				sSQL &= ", [FieldName] = " & typConnection.dbcConnector.Str2SQL(.FieldName)
				sSQL &= ", [LastUpdated] = GetDate() "
				sSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
				sSQL &= " WHERE "
				' Only the row whose ID matches the object is changed. An object with ID 0 matches
				' whatever row, if any, has ID 0.
				sSQL &= " [ID] = " & .ID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Function GetSQL_Delete_EventFieldAvailable returns a string containing SQL delete statements
	''' ----------------------------------------------------------------------------
	Public Shared Function GetSQL_Delete_EventFieldAvailable(ByVal typEventFieldAvailable As cls_EventFieldAvailable, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String

		Try
			' For an object with ID 42 this yields " DELETE [EventFieldAvailable]  WHERE  [ID] =
			' 42". No other field is checked.
			sSQL = " DELETE [EventFieldAvailable] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typEventFieldAvailable.ID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Function GetSQL_EventFieldAvailable returns a string containing SQL select statement
	''' ----------------------------------------------------------------------------
	Public Shared Function GetSQL_EventFieldAvailable(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		' The column list here is the one Populate_EventFieldAvailableList reads by name, so the
		' two must change together.
		Dim sSQL As String

		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [EventTypeID] "
			sSQL &= ", [TableName] "
			sSQL &= ", [FieldName] "
			sSQL &= ", [LastUpdated] "
			sSQL &= ", [LastUserID] "
			sSQL &= " FROM [EventFieldAvailable] "
			' sCondition is appended verbatim, so it must start with a space and a keyword such as
			' WHERE or ORDER BY. The default empty string selects every row.
			sSQL &= sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Function GetEventFieldAvailable returns a class of the given cls_EventFieldAvailable ID
	''' ----------------------------------------------------------------------------
	Public Shared Overloads Function GetEventFieldAvailable(ByVal lEventFieldAvailableID As Long, ByVal typConnection As IConnectionVars) As cls_EventFieldAvailable
		Dim typEventFieldAvailable As New cls_EventFieldAvailable

		Try
			' For an ID of 7 the clause passed on is " WHERE [ID] = 7".
			typEventFieldAvailable = GetEventFieldAvailable(" WHERE [ID] = " & lEventFieldAvailableID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typEventFieldAvailable
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Overload Function GetEventFieldAvailable returns a class of the given cls_EventFieldAvailable condition
	''' ----------------------------------------------------------------------------
	Public Shared Overloads Function GetEventFieldAvailable(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_EventFieldAvailable
		Dim lstEventFieldAvailable As List(Of cls_EventFieldAvailable)
		Dim sSQL As String

		Try
			sSQL = GetSQL_EventFieldAvailable(typConnection, sSearchClause)
			lstEventFieldAvailable = Populate_EventFieldAvailableList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
			' With several matching rows only the first is returned. Which row comes first depends
			' on any ORDER BY in the search clause.
			If lstEventFieldAvailable.Count > 0 Then
				Return lstEventFieldAvailable.Item(0)
			Else
				' No match gives a fresh object rather than Nothing. SaveEventFieldAvailable
				' relies on that object's ID being 0.
				Return New cls_EventFieldAvailable
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' Reached only after an exception, so callers get Nothing in that case and an object
		' otherwise.
		Return Nothing
	End Function

	''' ----------------------------------------------------------------------------
	''' Public Overload Function GetEventFieldAvailableList returns the list defined by the search clause condition
	''' ----------------------------------------------------------------------------
	Public Shared Overloads Function GetEventFieldAvailableList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_EventFieldAvailable)
		Dim lstEventFieldAvailable As New List(Of cls_EventFieldAvailable)
		Dim sSQL As String

		Try
			sSQL = GetSQL_EventFieldAvailable(typConnection, sSearchClause)
			' On an exception, the list from the last successful step is returned: empty if the
			' query or mapping failed before assignment.
			lstEventFieldAvailable = Populate_EventFieldAvailableList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lstEventFieldAvailable
	End Function

	Public Shared Function IsExist_EventFieldAvailable(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
		Dim bYes As Boolean = False

		Try
			' The sCode argument is matched against [TableName]. lExceptID excludes one row by ID,
			' so the record being edited does not match itself.
			Dim sSQL As String = GetSQL_EventFieldAvailable(typConnection, " WHERE [TableName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
			Dim dtsAvaiDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsAvaiDataset)
				Case TrueFalseErrorType.Others
					' If the connector cannot judge the dataset, the error is reported and False
					' is returned.
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case TrueFalseErrorType.True
					Return True
				Case TrueFalseErrorType.False
					Return False
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bYes
	End Function

	Public Shared Sub UpdateAvailableFieldsFromGridConfigData(ByVal lEventTypeID As Long, _
	 ByVal typConnection As IConnectionVars)
		Dim bOK As Boolean = True

		Try
			Dim evt As New cls_Event
			evt.ID = 0
			evt.EventTypeID = lEventTypeID
			' The rows currently stored for the event type, which the steps below mark for
			' deletion or extend with new entries.
			Dim lstAvailables = clsEventFieldAvailable.GetEventFieldAvailableList(String.Format(" WHERE EventTypeID = {0}", lEventTypeID), typConnection)
			Dim lstEventDataViews = clsEvent.GetNotificationDataForEvent(evt, typConnection)
			' With no views there is nothing to compare against, so the method leaves without
			' changing any stored rows.
			If lstEventDataViews Is Nothing OrElse lstEventDataViews.Count = 0 Then Exit Sub
			Dim lstAvailableFields = New List(Of String)
			' Collects each distinct column name across all views. A column that appears in
			' several views is kept once.
			For Each dtvView In lstEventDataViews
				For Each d As DataColumn In dtvView.Table.Columns
					If Not lstAvailableFields.Contains(d.ColumnName) Then
						lstAvailableFields.Add(d.ColumnName)
					End If
				Next
			Next
			' A stored field with no matching column is flagged for deletion. For example, stored
			' A and B against columns B and C flags A.
			For Each x In lstAvailables
				' List.Contains compares strings exactly, so a change in letter case counts as a
				' different field.
				If Not lstAvailableFields.Contains(x.FieldName) Then
					x._Deleted = True
				End If
			Next

			' Each column not yet stored becomes a new flagged row. In the example above, C is
			' added and B is left untouched.
			For Each x In lstAvailableFields
				If Not lstAvailables.Exists(Function(m) m.EventTypeID = lEventTypeID And m.FieldName = x) Then
					Dim avfield As New cls_EventFieldAvailable
					avfield.EventTypeID = lEventTypeID
					avfield.FieldName = x
					' An empty TableName passes the insert check, which only requires FieldName.
					' LastUpdated and LastUserID set here are replaced by GetDate() and the
					' handler's user in the insert SQL.
					avfield.TableName = ""
					avfield.LastUpdated = Date.Now
					avfield.LastUserID = 0
					avfield._Inserted = True
					lstAvailables.Add(avfield)
				End If
			Next

			' A single transaction covers all inserts and deletes, which run with
			' bWithinTransaction True so they neither commit nor roll back on their own.
			typConnection.dbcConnector.BeginTransaction()
			For Each x In lstAvailables
				If x._Inserted Then
					' After the first failure bOK stays False, so the remaining rows are skipped
					' rather than executed.
					If bOK Then
						bOK = clsEventFieldAvailable.InsertEventFieldAvailable(x, typConnection, True)
					End If
				End If
				If x._Deleted Then
					If bOK Then
						bOK = clsEventFieldAvailable.DeleteEventFieldAvailable(x, typConnection, True)
					End If
				End If
			Next
			' Commit happens only if every insert and delete succeeded. Its result decides whether
			' the rollback below runs.
			If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
			If Not bOK Then
				' Undoes every insert and delete made in this run, so the stored list is either
				' fully updated or left as it was.
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If
			
		Catch ex As Exception
			' The transaction may not have started yet when the exception occurs, so rollback is
			' attempted only if one is open.
			If typConnection.dbcConnector.IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region

#Region " Private Methods and Functions "


#End Region
End Class
