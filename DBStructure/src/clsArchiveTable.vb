' Maps rows of the ArchiveTable configuration table to cls_ArchiveTable objects, builds the SQL
' that reads, inserts, updates and deletes those rows, and checks that a configured table and its
' columns can be queried. GetArchiveTableList runs the SELECT from GetSQL_ArchiveTable, fills each
' object through Populate_ArchiveTable and links every child to its parent by TableName.
' SaveArchiveTables picks insert, update or deactivate for each table in a group, and
' CheckTableSetup probes the database with bracket-quoted names from QuoteName. Failures go to the
' connection's handler instead of propagating.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsArchiveTable
	''' <summary>
	''' Returns a default cls_ArchiveTable, not Nothing, when the view is missing or iRow is past
	''' the last row, so callers get an object whose fields were never filled.
	''' </summary>
	Public Shared Function Populate_ArchiveTable(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As IConnectionVars) As cls_ArchiveTable
		Dim thecls_ArchiveTable As New cls_ArchiveTable
		Try
			If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
				' With no view to read, the exception reported is the connector's last stored
				' error, not a local one.
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			ElseIf dtvLines.Count > iRow Then
				With dtvLines.Item(iRow)
					thecls_ArchiveTable.ID = CLng(.Item("ID"))
					thecls_ArchiveTable.ArchiveTableGroupID = CLng(.Item("ArchiveTableGroupID"))
					thecls_ArchiveTable.GroupMasterFlag = CInt(.Item("GroupMasterFlag"))
					thecls_ArchiveTable.TableName = .Item("TableName").ToString()
					thecls_ArchiveTable.ParentTableName = .Item("ParentTableName").ToString()
					thecls_ArchiveTable.ParentFieldName = .Item("ParentFieldName").ToString()
					thecls_ArchiveTable.ChildFieldName = .Item("ChildFieldName").ToString()
					thecls_ArchiveTable.ArchiveDateFieldName = .Item("ArchiveDateFieldName").ToString()
					thecls_ArchiveTable.IsModified = CInt(.Item("IsModified"))
					' Active and ArchiveInActiveOnlyFlag are stored as integers and cast to
					' YesNoType, so the column values must match that enum's numbering.
					thecls_ArchiveTable.Active = CType(CInt(.Item("Active")), YesNoType)
					thecls_ArchiveTable.ArchiveInActiveOnlyFlag = CType(CInt(.Item("ArchiveInActiveOnlyFlag")), YesNoType)
				End With
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return thecls_ArchiveTable
	End Function
	Public Shared Function GetArchiveTableList(ByVal sSearchCondition As String, ByVal typConnection As IConnectionVars) As List(Of cls_ArchiveTable)
		Dim lstArchiveTables As New List(Of cls_ArchiveTable)
		Try
			Dim dictTables As New Dictionary(Of String, cls_ArchiveTable)
			' A condition with no ORDER BY is sorted by ID, so "WHERE Active = 1" becomes "WHERE
			' Active = 1 ORDER BY ID"; the parent lookup below relies on this row order.
			If Not sSearchCondition.ToUpper.Contains("ORDER BY") Then sSearchCondition &= " ORDER BY ID"
			Dim sSQL As String = GetSQL_ArchiveTable(typConnection, sSearchCondition)
			Dim thendtvListTables As DataView = typConnection.dbcConnector.GetDataView(sSQL)

			If thendtvListTables Is Nothing OrElse thendtvListTables.Table Is Nothing Then
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
				Return lstArchiveTables
			End If
			' Each table is added to dictTables only after it has been linked, so a parent row
			' must come before its children in the result. Otherwise the parent lookup throws, and
			' the catch returns only the tables read before it.
			For iRow As Integer = 0 To thendtvListTables.Count - 1
				Dim thecls_ArchiveTable As cls_ArchiveTable = Populate_ArchiveTable(thendtvListTables, iRow, typConnection)
				If thecls_ArchiveTable.ParentTableName <> "" Then
					' Only the child's TableName is added to the parent's ChildTables, not the
					' object itself.
					dictTables.Item(thecls_ArchiveTable.ParentTableName).ChildTables.Add(thecls_ArchiveTable.TableName)
				End If
				' Dictionary.Add throws on a repeated TableName, which also ends the loop through
				' the catch.
				dictTables.Add(thecls_ArchiveTable.TableName, thecls_ArchiveTable)
				lstArchiveTables.Add(thecls_ArchiveTable)

			Next iRow
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return lstArchiveTables
	End Function

	''' <summary>
	''' Returns False at the first statement the connector rejects; statements already run for
	''' earlier tables are not undone here.
	''' </summary>
	Public Shared Function SaveArchiveTables(ByVal typArchiveTableGroup As cls_ArchiveTableGroup, ByVal typConnection As IConnectionVars) As Boolean
		Try

			For Each ArchiveTable As cls_ArchiveTable In typArchiveTableGroup.ArchiveTables
				' Every table is stamped with the group's ID first, so the tables of a new group
				' get its ID as well.
				ArchiveTable.ArchiveTableGroupID = typArchiveTableGroup.ID
				Dim sSQL As String
				' A saved table (ID > 0) marked inactive only has its Active flag cleared, and its
				' other edited fields are not written. A new table (ID <= 0) is inserted whatever
				' its Active value.
				If ArchiveTable.Active = YesNoType.No AndAlso ArchiveTable.ID > 0 Then
					sSQL = "UPDATE ArchiveTable SET Active = " & 0 & " WHERE ID = " & ArchiveTable.ID
				ElseIf ArchiveTable.ID > 0 Then
					sSQL = GetSQL_Update_ArchiveTable(ArchiveTable, typConnection)
				Else
					sSQL = GetSQL_Insert_ArchiveTable(ArchiveTable, typConnection)
				End If
				If Not (typConnection.dbcConnector.ExecTransaction(sSQL)) Then Return False
			Next
			Return True
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
			Return False
		End Try
	End Function

	''' <summary>
	''' ID is left out of the column list, so the database must assign it. Numbers go in unquoted,
	''' and text goes through Str2SQL for quoting.
	''' </summary>
	Public Shared Function GetSQL_Insert_ArchiveTable(ByVal typArchiveTable As cls_ArchiveTable, ByVal typConnection As IConnectionVars) As String
		Dim sReturn As String = ""
		Try
			With typArchiveTable
				sReturn = " INSERT INTO [ArchiveTable] "
				sReturn &= " ( "
				sReturn &= "  [ArchiveTableGroupID] "
				sReturn &= ", [GroupMasterFlag] "
				sReturn &= ", [TableName] "
				sReturn &= ", [ParentTableName] "
				sReturn &= ", [ParentFieldName] "
				sReturn &= ", [ChildFieldName] "
				sReturn &= ", [ArchiveDateFieldName] "
				sReturn &= ", [IsModified] "
				sReturn &= ", [Active] "
				sReturn &= ", [ArchiveInActiveOnlyFlag] "
				sReturn &= " ) "
				sReturn &= " VALUES "
				sReturn &= " ( "
				sReturn &= "  " & .ArchiveTableGroupID
				sReturn &= ", " & .GroupMasterFlag
				sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.TableName)
				sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.ParentTableName)
				sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.ParentFieldName)
				sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.ChildFieldName)
				sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.ArchiveDateFieldName)
				sReturn &= ", " & .IsModified
				sReturn &= ", " & CInt(.Active)
				sReturn &= ", " & CInt(.ArchiveInActiveOnlyFlag)
				sReturn &= " ) "
			End With
		Catch ex As Exception
			' If building the statement fails, the caller gets an EXEC LogCriticalError call
			' naming this method. That call is then executed in place of the broken statement.
			sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sReturn
	End Function
	Public Shared Function GetSQL_Update_ArchiveTable(ByVal typArchiveTable As cls_ArchiveTable, ByVal typConnection As IConnectionVars) As String
		Dim sReturn As String = ""
		Try
			With typArchiveTable
				sReturn = " UPDATE [ArchiveTable] "
				sReturn &= " SET "
				' Every column except ID is overwritten from the object, so fields left at their
				' defaults replace the stored values.
				sReturn &= " [ArchiveTableGroupID] = " & .ArchiveTableGroupID
				sReturn &= ", [GroupMasterFlag] = " & .GroupMasterFlag
				sReturn &= ", [TableName] = " & typConnection.dbcConnector.Str2SQL(.TableName)
				sReturn &= ", [ParentTableName] = " & typConnection.dbcConnector.Str2SQL(.ParentTableName)
				sReturn &= ", [ParentFieldName] = " & typConnection.dbcConnector.Str2SQL(.ParentFieldName)
				sReturn &= ", [ChildFieldName] = " & typConnection.dbcConnector.Str2SQL(.ChildFieldName)
				sReturn &= ", [ArchiveDateFieldName] = " & typConnection.dbcConnector.Str2SQL(.ArchiveDateFieldName)
				sReturn &= ", [IsModified] = " & .IsModified
				sReturn &= ", [Active] = " & CInt(.Active)
				sReturn &= ", [ArchiveInActiveOnlyFlag] = " & CInt(.ArchiveInActiveOnlyFlag)
				sReturn &= " WHERE "
				sReturn &= " [ID] "
				sReturn &= " = "
				sReturn &= .ID
			End With
		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sReturn
	End Function

	''' <summary>
	''' Deletes by ID only; an object with ID 0 yields "WHERE [ID] = 0".
	''' </summary>
	Public Shared Function GetSQL_Delete_ArchiveTable(ByVal typArchiveTable As cls_ArchiveTable, ByVal typConnection As IConnectionVars) As String
		Dim sReturn As String
		Try
			sReturn = " DELETE [ArchiveTable] "
			sReturn &= " WHERE "
			sReturn &= " [ID] = " & typArchiveTable.ID
		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sReturn
	End Function


	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must be a complete WHERE and/or
	''' ORDER BY text. An empty condition selects every row.
	''' </summary>
	Public Shared Function GetSQL_ArchiveTable(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sReturn As String
		Try
			sReturn = " SELECT "
			sReturn &= "  [ID] "
			sReturn &= ", [ArchiveTableGroupID] "
			sReturn &= ", [GroupMasterFlag] "
			sReturn &= ", [TableName] "
			sReturn &= ", [ParentTableName] "
			sReturn &= ", [ParentFieldName] "
			sReturn &= ", [ChildFieldName] "
			sReturn &= ", [ArchiveDateFieldName] "
			sReturn &= ", [IsModified] "
			sReturn &= ", [Active] "
			sReturn &= ", [ArchiveInActiveOnlyFlag] "
			sReturn &= " FROM [ArchiveTable] "
			sReturn &= sCondition
		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sReturn
	End Function
	Public Shared Function CheckTableSetup(ByVal typArchiveTable As cls_ArchiveTable, ByVal typConnection As IConnectionVars) As Boolean
		Try
			' The probe fails when the table or any listed column does not exist. An empty table
			' still passes, because only a DatasetIsEmpty result of Error is treated as failure.
			Dim sSQL As String = "SELECT TOP 1 ID "
			If typArchiveTable.ArchiveDateFieldName <> "" Then
				sSQL &= " , " & QuoteName(typArchiveTable.ArchiveDateFieldName)
			End If
			' The child key column is checked only when a parent table is set, because it is used
			' only for linking to the parent.
			If typArchiveTable.ParentTableName <> "" Then
				sSQL &= ", " & QuoteName(typArchiveTable.ChildFieldName)
			End If
			sSQL &= " FROM " & QuoteName(typArchiveTable.TableName)
			Dim thedsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(thedsData) = TrueFalseErrorType.Error Then
				' The message key, the table name and the connector's error text are passed to the
				' handler, and the check stops before the parent is probed.
				typConnection.chlHandler.MLMsg_Handler("clsArchiveTable_1", vbExclamation, {typArchiveTable.TableName, typConnection.dbcConnector.GetErrorException.Message})
				Return False
			End If


			' A second probe confirms that ParentFieldName exists in ParentTableName. Errors here
			' are reported under the child's TableName.
			If typArchiveTable.ParentTableName <> "" Then
				sSQL = "SELECT TOP 1 " & QuoteName(typArchiveTable.ParentFieldName) & " FROM " & QuoteName(typArchiveTable.ParentTableName)
				thedsData = typConnection.dbcConnector.GetDataSet(sSQL)
				If typConnection.dbcConnector.DatasetIsEmpty(thedsData) = TrueFalseErrorType.Error Then
					typConnection.chlHandler.MLMsg_Handler("clsArchiveTable_2", vbExclamation, {typArchiveTable.TableName, typConnection.dbcConnector.GetErrorException.Message})
					Return False
				End If
			End If
			Return True
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
			Return False
		End Try
	End Function

	''' <summary>
	''' Quotes each dot-separated part separately and undoes existing brackets first, so names are
	''' not wrapped twice. For example, "dbo.Orders" gives "[dbo].[Orders]", and "[My]]T]" is
	''' unwrapped to "My]T" and then re-escaped to "[My]]T]".
	''' </summary>
	Private Shared Function QuoteName(ByVal sName As String) As String
		Dim sParts As String() = sName.Split("."c)
		For i As Integer = 0 To sParts.Length - 1
			Dim sPart As String = sParts(i).Trim()
			If sPart.Length >= 2 AndAlso sPart.StartsWith("[") AndAlso sPart.EndsWith("]") Then
				sPart = sPart.Substring(1, sPart.Length - 2).Replace("]]", "]")
			End If
			sParts(i) = "[" & sPart.Replace("]", "]]") & "]"
		Next
		Return String.Join(".", sParts)
	End Function
End Class
