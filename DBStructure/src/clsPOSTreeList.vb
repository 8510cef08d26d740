' Loads and saves tree-list records of the POSTreeList table as cls_POSTreeList objects, using SQL
' text built by string concatenation and run through typConnection.dbcConnector. The read path
' builds a SELECT with GetSQL_POSTreeList, fetches a DataSet and maps it with Populate_POSTreeList
' or Populate_POSTreeLists. The write paths open a transaction, run the main statement, then write
' or remove linked attribute, data-binding and click-function records on the same connection. They
' commit only if the main statement succeeded and otherwise roll back. Errors are never rethrown:
' they go to chlHandler.Err_Handler, and callers get a blank object, an empty list, False or an
' empty SQL string.
#Region "Option"
Option Explicit On
Option Strict On
Option Infer Off
#End Region

#Region "Imports"
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
#End Region

Public Class clsPOSTreeList

#Region "Population"

	''' <summary>
	''' Fill POSTreeList Class 
	''' </summary>
	Public Shared Function Populate_POSTreeList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSTreeList
		' A new instance is returned even when the DataSet is empty or in error, so callers get
		' default field values rather than Nothing.
		Dim objPOSTreeList As New cls_POSTreeList

		Try
			' DatasetIsEmpty gives three states: Error, True meaning no rows, and False meaning
			' rows exist, so only False fills the object.
			Dim eDBState As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If eDBState <> TrueFalseErrorType.Error Then
				If eDBState = TrueFalseErrorType.False Then
					' iRow picks the row, the first by default; an index past the last row throws,
					' and the Catch reports it and returns the blank object.
					With dtsDataset.Tables(0).Rows(iRow)
						' The Long casts throw on a DBNull column, while ToString turns a DBNull
						' Name or Description into an empty string.
						objPOSTreeList.ID = CType(.Item("ID"), Long)
						objPOSTreeList.POSGroupID = CType(.Item("POSGroupID"), Long)
						objPOSTreeList.Name = .Item("Name").ToString()
						objPOSTreeList.Description = .Item("Description").ToString()

						' ReferenceTypeID is not a table column; it is the ID that
						' clsParamVar.GetClass returns for the POS_ATTRIBUTE_REFERENCE entry of
						' ePOSAttributeReference.POSTreeList.
						Dim lReference As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POSTreeList, False).ID
						objPOSTreeList.ReferenceTypeID = lReference
					End With
				End If
			Else
				' The connector's stored exception describes why DatasetIsEmpty reported Error.
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return objPOSTreeList
	End Function

	''' <summary>
	''' Fill a list of POSTreeList 
	''' </summary>
	Public Shared Function Populate_POSTreeLists(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_POSTreeList)
		' Stays empty when the DataSet has no rows or reports an error.
		Dim lstPOSTreeList As New List(Of cls_POSTreeList)

		Try
			Dim eDBState As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If eDBState <> TrueFalseErrorType.Error Then
				If eDBState = TrueFalseErrorType.False Then
					' One object is added per row, in the order the rows come back.
					For Each dtrRows As DataRow In dtsDataset.Tables(0).Rows
						Dim objPOSTreeList As New cls_POSTreeList With {
											  .ID = CType(dtrRows.Item("ID"), Long)
											  }

						With objPOSTreeList
							.ID = CType(dtrRows.Item("ID"), Long)
							.POSGroupID = CType(dtrRows.Item("POSGroupID"), Long)
							.Name = dtrRows.Item("Name").ToString()
							.Description = dtrRows.Item("Description").ToString()

							' The lookup runs once per row and yields the same value for every
							' row.
							Dim lReference As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POSTreeList, False).ID
							.ReferenceTypeID = lReference
						End With

						lstPOSTreeList.Add(objPOSTreeList)
					Next
				End If
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lstPOSTreeList
	End Function

#End Region

#Region "Update"

	''' <summary>
	''' Update POSTreeList 
	''' </summary>
	Public Shared Function UpdatePOSTreeList(ByVal typPOSTreeList As cls_POSTreeList, ByVal typConnection As IConnectionVars) As Boolean
		Dim bReturnValue As Boolean = False
		Dim sSQL As String

		Try
			'Put into transaction mode
			typConnection.dbcConnector.BeginTransaction()

			'Update POSTreeList
			sSQL = GetSQL_Update_POSTreeList(typPOSTreeList, typConnection)
			'Execute query
			bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

			' The bindings are saved inside the open transaction, so a later rollback also undoes
			' them; only the UPDATE's result decides the commit.
			clsPOSDataBinding.SavePOSDataBindings(typPOSTreeList.ID, typPOSTreeList.ReferenceTypeID, typConnection, typPOSTreeList.DataBindingList)

			'Commit/rollback changes
			If bReturnValue Then
				' A failed commit sets bReturnValue to False, which sends control into the
				' rollback branch below.
				bReturnValue = typConnection.dbcConnector.CommitTransaction
			End If
			If Not bReturnValue Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			' Any exception after BeginTransaction rolls back the UPDATE and the binding changes
			' together.
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bReturnValue
	End Function

#End Region

#Region "Insert"

	''' <summary>
	''' Insert POSTreeList 
	''' </summary>
	Public Shared Function InsertPOSTreeList(ByVal typPOSTreeList As cls_POSTreeList, ByVal typConnection As IConnectionVars) As Boolean
		Dim bReturnValue As Boolean = False

		Try
			'Put into transaction mode
			typConnection.dbcConnector.BeginTransaction()

			'Insert POSTreeList
			Dim strSQLInsertPOSTreeList As String = GetSQL_Insert_POSTreeList(typPOSTreeList, typConnection)
			bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQLInsertPOSTreeList)

			' The new row's identity has to be read right after the INSERT, because both loops
			' below stamp it on every child record as ReferenceID.
			typPOSTreeList.ID = typConnection.dbcConnector.Identity
			' ReferenceTypeID is filled here as well, so the caller's object comes back with both
			' its ID and its reference type set.
			Dim lReference As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POSTreeList, False).ID
			typPOSTreeList.ReferenceTypeID = lReference

			' Each attribute and data binding is inserted inside the same transaction as the tree
			' list, so a rollback discards them with it.
			For Each atrAttributes As cls_POSAttribute In typPOSTreeList.AttributeList
				atrAttributes.ReferenceID = typPOSTreeList.ID
				atrAttributes.ReferenceTypeID = typPOSTreeList.ReferenceTypeID
				clsPOSAttribute.InsertPOSAttribute(atrAttributes, typConnection)
			Next

			For Each dbDataBinding As cls_POSDataBinding In typPOSTreeList.DataBindingList
				dbDataBinding.ReferenceID = typPOSTreeList.ID
				dbDataBinding.ReferenceTypeID = typPOSTreeList.ReferenceTypeID
				clsPOSDataBinding.InsertPOSDataBinding(dbDataBinding, typConnection)
			Next


			'Commit/rollback changes
			If bReturnValue Then
				bReturnValue = typConnection.dbcConnector.CommitTransaction
			End If
			If Not bReturnValue Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' Clears the connector's stored error once it has been reported.
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bReturnValue
	End Function
#End Region

#Region "Delete"

	''' <summary>
	''' Delete POSTreeList
	''' </summary>
	Public Shared Function DeletePOSTreeList(ByVal typPOSTreeList As cls_POSTreeList, ByVal typConnection As IConnectionVars) As Boolean
		Dim bReturnValue As Boolean = False

		Try
			'Put into transaction mode
			typConnection.dbcConnector.BeginTransaction()

			' The row is kept; setting POSGroupID to 0 and running the UPDATE statement only
			' detaches it from its group, and the caller's object is changed too.
			typPOSTreeList.POSGroupID = 0


			'Delete POSTreeList
			Dim strSQLDeletePOSTreeList As String = GetSQL_Update_POSTreeList(typPOSTreeList, typConnection)
			bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQLDeletePOSTreeList)

			' Links are removed by ID and ReferenceTypeID, so the object must carry its
			' ReferenceTypeID, as Populate and Insert set it, or these calls match reference type
			' 0.
			clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSTreeList.ID, typPOSTreeList.ReferenceTypeID, typConnection)
			clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSTreeList.ID, typPOSTreeList.ReferenceTypeID, typConnection)


			'Commit/rollback changes
			If bReturnValue Then
				bReturnValue = typConnection.dbcConnector.CommitTransaction
			End If
			If Not bReturnValue Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bReturnValue
	End Function

#End Region

#Region "SQL"

	''' <summary>
	''' Get the SQL statement to Insert a new POSTreeList 
	''' </summary>
	''' <returns>String containing the SQL statement</returns>
	Public Shared Function GetSQL_Insert_POSTreeList(ByVal typPOSTreeList As cls_POSTreeList, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typPOSTreeList
				sSQL = " INSERT INTO [POSTreeList] "
				sSQL &= " ( "
				sSQL &= "  [POSGroupID] "
				sSQL &= ", [Name] "
				sSQL &= ", [Description] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				' POSGroupID is written as an unquoted number, while Name and Description go
				' through Str2SQL before being concatenated.
				sSQL &= "  " & .POSGroupID
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL &= " ) "
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			' Callers receive an empty string on failure, which ExecTransaction then has to
			' handle.
			sSQL = ""
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Get the SQL statement to Update an POSTreeList 
	''' </summary>
	''' <returns>String containing the SQL statement</returns>
	Public Shared Function GetSQL_Update_POSTreeList(ByVal typPOSTreeList As cls_POSTreeList, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typPOSTreeList
				sSQL = " UPDATE [POSTreeList] "
				sSQL &= " SET "
				' Update writes every column except ID, so the caller's object must hold all
				' current values, not just the changed ones.
				sSQL &= "  [POSGroupID] = " & .POSGroupID
				sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
				sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				' The Long ID is appended as digits, so ID 15 yields WHERE [ID] = 15.
				sSQL &= .ID
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			sSQL = ""
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Get the SQL statement to delete a POSTreeList 
	''' </summary>
	''' <returns>String containing the SQL statement</returns>
	Public Shared Function GetSQL_Delete_POSTreeList(ByVal typPOSTreeList As cls_POSTreeList, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [POSTreeList] "
			sSQL &= " WHERE "
			' Builds for example " DELETE [POSTreeList] WHERE [ID] = 15" for ID 15.
			sSQL &= " [ID] = " & typPOSTreeList.ID
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			sSQL = ""
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Get the SQL string to populate POSTreeList
	''' </summary>
	''' <returns>String  containing the SQL statement.</returns>
	Public Shared Function GetSQL_POSTreeList(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""

		Try
			' Column order matches the names the Populate methods read, so a new column must be
			' added to the SELECT, the GROUP BY and both Populate methods.
			sSQL = " SELECT "
			sSQL &= "  [PTL].[ID] "
			sSQL &= ", [PTL].[POSGroupID] "
			sSQL &= ", [PTL].[Name] "
			sSQL &= ", [PTL].[Description] "
			sSQL &= " FROM [POSTreeList] [PTL] "
			' sCondition goes between FROM and GROUP BY, so it must be a complete clause with its
			' own leading space, such as " WHERE [ID] = 5"; an empty condition selects every row.
			sSQL &= sCondition
			' Grouping on every selected column folds identical rows into one result row.
			sSQL &= " GROUP BY "
			sSQL &= "  [PTL].[ID] "
			sSQL &= ", [PTL].[POSGroupID] "
			sSQL &= ", [PTL].[Name] "
			sSQL &= ", [PTL].[Description] "

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			sSQL = ""
		End Try

		Return sSQL
	End Function

#End Region

#Region "Get Info POSTreeList"

	''' <summary>
	''' Get a POSTreeList
	''' </summary>
	Public Shared Function GetPOSTreeList(ByVal lPOSTreeListID As Long, ByVal typConnection As IConnectionVars) As cls_POSTreeList
		Dim objPOSTreeList As New cls_POSTreeList
		Try
			' For ID 42 the search clause becomes " WHERE [ID] = 42", and the string overload
			' below runs it.
			objPOSTreeList = GetPOSTreeList(" WHERE [ID] = " & lPOSTreeListID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return objPOSTreeList
	End Function

	''' <summary>
	''' Get a POSTreeList
	''' </summary>
	Public Shared Function GetPOSTreeList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSTreeList
		Dim objPOSTreeList As New cls_POSTreeList
		Try
			Dim sSQL As String = GetSQL_POSTreeList(typConnection, sSearchClause)
			' Only the first returned row is mapped; any further rows are ignored.
			objPOSTreeList = Populate_POSTreeList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return objPOSTreeList
	End Function

	''' <summary>
	''' Get POSTreeLists list
	''' </summary>
	Public Shared Function GetPOSTreeLists(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_POSTreeList)
		Dim lstPOSTreeList As New List(Of cls_POSTreeList)

		Try
			Dim sSQL As String = GetSQL_POSTreeList(typConnection, sSearchClause)
			' An empty result or a failed query gives an empty list, not Nothing.
			lstPOSTreeList = Populate_POSTreeLists(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lstPOSTreeList
	End Function

#End Region

#Region "Checking"

	''' <summary>
	''' Check if a POSTreeList already exists, the validation is made on the name
	''' </summary>
	Public Shared Function IsExist_POSTreeList(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
		Dim bReturnValue As Boolean = False

		Try
			' For sCode "Main" and lExceptID 7 the clause matches rows named Main whose ID is not
			' 7; when editing, pass the record's own ID so it does not count as a duplicate of
			' itself.
			Dim sSQL As String = GetSQL_POSTreeList(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
			Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			' A non-empty result (False) means another row already has the name, so the function
			' returns True.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case TrueFalseErrorType.False
					Return True
				Case TrueFalseErrorType.True
					Return False
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' Reached only after an exception, in which case the result is False.
		Return bReturnValue
	End Function

#End Region

End Class
