' Maps rows of the POSEmployeeGroupFunction table to cls_POSEmployeeGroupFunction objects and
' back, building SQL text by string concatenation and running it through
' typConnection.dbcConnector. Reads flow from GetPOSEmployeeGroupFunction(s) to
' GetSQL_POSEmployeeGroupFunction, then GetDataSet, then the Populate methods. Writes flow from
' Update, Insert or Delete to a GetSQL builder and then through one transaction on the connector:
' Begin, Exec, then Commit or Rollback, in that order. Each method catches its own exceptions,
' hands them to typConnection.chlHandler.Err_Handler, and returns a default: an empty object, an
' empty list, False, or a logging SQL string.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsPOSEmployeeGroupFunction

#Region " Populate Object "

    ''' <summary>
    ''' Fills one object from row iRow of the first table. DatasetIsEmpty answers three ways: on Err
    ''' the connector's stored error is logged, on True the new unfilled object comes back, and on
    ''' False the fields are read. An out-of-range iRow or a failed conversion is caught and logged,
    ''' and the partly filled object is still returned.
    ''' </summary>
    Public Shared Function Populate_POSEmployeeGroupFunction(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As cls_POSEmployeeGroupFunction
        Dim typPOSEmployeeGroupFunction As New cls_POSEmployeeGroupFunction

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Err : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Exit Try jumps straight to the Return, so an empty result set gives a freshly
                ' constructed object rather than Nothing.
                Case TrueFalseErrorType.True : Exit Try

                Case TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows(iRow)

                        ' Fields are converted in this order, so if one CLng fails, the fields
                        ' above it stay set and the ones below keep their defaults.
                        typPOSEmployeeGroupFunction.ID = CLng(.Item("ID"))
                        typPOSEmployeeGroupFunction.POSEmployeeGroupID = CLng(.Item("POSEmployeeGroupID"))
                        typPOSEmployeeGroupFunction.ReferenceID = CLng(.Item("ReferenceID"))
                        typPOSEmployeeGroupFunction.ReferenceTypeID = CLng(.Item("ReferenceTypeID").ToString)

                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSEmployeeGroupFunction
    End Function

    ''' <summary>
    ''' Builds one object per row of the first table, in the dataset's row order. An empty dataset
    ''' or an Err result gives an empty list.
    ''' </summary>
    Public Shared Function Populate_POSEmployeeGroupFunctions(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As List(Of cls_POSEmployeeGroupFunction)
        Dim typPOSEmployeeGroupFunctions As New List(Of cls_POSEmployeeGroupFunction)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Err : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True : Exit Try

                Case TrueFalseErrorType.False

                    For Each dtrDataRow As DataRow In dtsDataset.Tables(0).Rows

                        Dim typPOSEmployeeGroupFunction As New cls_POSEmployeeGroupFunction

                        typPOSEmployeeGroupFunction.ID = CLng(dtrDataRow.Item("ID"))
                        typPOSEmployeeGroupFunction.POSEmployeeGroupID = CLng(dtrDataRow.Item("POSEmployeeGroupID").ToString)
                        typPOSEmployeeGroupFunction.ReferenceID = CLng(dtrDataRow.Item("ReferenceID").ToString)
                        typPOSEmployeeGroupFunction.ReferenceTypeID = CLng(dtrDataRow.Item("ReferenceTypeID").ToString)

                        ' A row is added only after all four conversions succeed. If a bad row
                        ' throws, the loop stops and the list holds only the rows before it.
                        typPOSEmployeeGroupFunctions.Add(typPOSEmployeeGroupFunction)

                    Next

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSEmployeeGroupFunctions
    End Function

#End Region

#Region " Update / Insert / Delete "

	''' <summary>
	''' Returns True only if ExecTransaction and CommitTransaction both report success. Any False
	''' result or exception rolls the transaction back and logs the error.
	''' </summary>
	Public Shared Function UpdatePOSEmployeeGroupFunction(typPOSEmployeeGroupFunction As cls_POSEmployeeGroupFunction, typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Try
			Dim sSQL As String = ""
			' begin transaction
			typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Update_POSEmployeeGroupFunction(typPOSEmployeeGroupFunction, typConnection)
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
			' bResult is reused, so a failed commit also falls into the rollback branch below.
			If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
			If Not bResult Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			' rollback transaction
			typConnection.dbcConnector.RollbackTransaction()
			' log error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

	''' <summary>
	''' Follows the same begin, exec, commit-or-rollback sequence as the update. ID is not part of
	''' the INSERT, and this method does not write any value back into the object's ID.
	''' </summary>
	Public Shared Function InsertPOSEmployeeGroupFunction(typPOSEmployeeGroupFunction As cls_POSEmployeeGroupFunction, typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Try
			Dim sSQL As String = ""
			' begin transaction
			typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Insert_POSEmployeeGroupFunction(typPOSEmployeeGroupFunction, typConnection)
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
			If Not bResult Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' Clears the connector's stored error after it has been logged, so a later
				' GetErrorException call does not report this failure again.
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			' rollback transaction
			typConnection.dbcConnector.RollbackTransaction()
			' log error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

	''' <summary>
	''' Takes a group ID, not a row ID, so it removes every function row belonging to that employee
	''' group in one transaction.
	''' </summary>
	Public Shared Function DeletePOSEmployeeGroupFunction(lEmployeeGroupID As Long, typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Try
			Dim sSQL As String = ""
			' begin transaction
			typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Delete_POSEmployeeGroupFunction(lEmployeeGroupID, typConnection)
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
			If Not bResult Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			' rollback transaction
			typConnection.dbcConnector.RollbackTransaction()
			' log error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

	''' <summary>
	''' Values are numeric and appended without quotes. For example, POSEmployeeGroupID 5,
	''' ReferenceTypeID 2 and ReferenceID 17 produce "... ( [POSEmployeeGroupID], [ReferenceTypeID],
	''' [ReferenceID] ) VALUES ( 5, 2, 17 )". The column list and the VALUES list must stay in the
	''' same order.
	''' </summary>
	Public Shared Function GetSQL_Insert_POSEmployeeGroupFunction(typPOSEmployeeGroupFunction As cls_POSEmployeeGroupFunction, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typPOSEmployeeGroupFunction
				sSQL = " INSERT INTO [POSEmployeeGroupFunction] "
				sSQL &= " ( "
				sSQL &= "  [POSEmployeeGroupID] "
				sSQL &= ", [ReferenceTypeID] "
				sSQL &= ", [ReferenceID] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & .POSEmployeeGroupID
				sSQL &= ", " & .ReferenceTypeID
				sSQL &= ", " & .ReferenceID
				sSQL &= " ) "
			End With
		Catch ex As Exception
			' On failure, returns a call to the LogCriticalError procedure with this method's name
			' instead of an empty string. The caller then executes that call inside its
			' transaction in place of the insert.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Overwrites all three non-key columns of the row whose ID matches the object. For example, ID
	''' 9 ends the statement with "WHERE [ID] = 9".
	''' </summary>
	Public Shared Function GetSQL_Update_POSEmployeeGroupFunction(typPOSEmployeeGroupFunction As cls_POSEmployeeGroupFunction, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typPOSEmployeeGroupFunction
				sSQL = " UPDATE [POSEmployeeGroupFunction] "
				sSQL &= " SET "
				sSQL &= "  [POSEmployeeGroupID] = " & .POSEmployeeGroupID
				sSQL &= ", [ReferenceTypeID] = " & .ReferenceTypeID
				sSQL &= ", [ReferenceID] = " & .ReferenceID
				sSQL &= " WHERE "
				sSQL &= " [ID] " & " = " & .ID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Deletes the single row whose ID matches the object's ID.
	''' </summary>
	Public Shared Function GetSQL_Delete_POSEmployeeGroupFunction(typPOSEmployeeGroupFunction As cls_POSEmployeeGroupFunction, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
            sSQL = " DELETE [POSEmployeeGroupFunction] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPOSEmployeeGroupFunction.ID
        Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

    ''' <summary>
    ''' Matches on POSEmployeeGroupID, so every row of the group goes. For example, lEmployeeGroupID
    ''' 4 gives " DELETE [POSEmployeeGroupFunction] WHERE [POSEmployeeGroupID] = 4".
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSEmployeeGroupFunction(lEmployeeGroupID As Long, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSEmployeeGroupFunction] "
            sSQL &= " WHERE "
            sSQL &= " [POSEmployeeGroupID] = " & lEmployeeGroupID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region " Shared Select from Database functions "

	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it needs its own leading space and
	''' keyword, such as " WHERE ...". An empty sCondition selects every row. The Populate methods
	''' read columns by name, so the order of this select list does not matter to them.
	''' </summary>
	Public Shared Function GetSQL_POSEmployeeGroupFunction(typConnection As IConnectionVars, Optional sCondition As String = "") As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [POSEmployeeGroupID] "
			sSQL &= ", [ReferenceTypeID] "
			sSQL &= ", [ReferenceID] "
			sSQL &= " FROM [POSEmployeeGroupFunction] "
			sSQL &= sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Wraps the ID in a WHERE clause and defers to the string overload below, so lookups by key
	''' and by free clause share one path.
	''' </summary>
	Public Shared Function GetPOSEmployeeGroupFunction(lPOSEmployeeGroupFunctionID As Long, typConnection As IConnectionVars) As cls_POSEmployeeGroupFunction
		Dim typPOSEmployeeGroupFunction As New cls_POSEmployeeGroupFunction

		Try
			typPOSEmployeeGroupFunction = GetPOSEmployeeGroupFunction(" WHERE [ID] = " & lPOSEmployeeGroupFunctionID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPOSEmployeeGroupFunction
	End Function

	''' <summary>
	''' Only row 0 of the result is used, so extra matches are ignored. No match returns an unfilled
	''' object, not Nothing.
	''' </summary>
	Public Shared Function GetPOSEmployeeGroupFunction(sSearchClause As String, typConnection As IConnectionVars) As cls_POSEmployeeGroupFunction
		Dim typPOSEmployeeGroupFunction As New cls_POSEmployeeGroupFunction

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_POSEmployeeGroupFunction(typConnection, sSearchClause)
			typPOSEmployeeGroupFunction = Populate_POSEmployeeGroupFunction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPOSEmployeeGroupFunction
	End Function

	''' <summary>
	''' Returns every matching row in the order the query yields them. No match returns an empty
	''' list.
	''' </summary>
	Public Shared Function GetPOSEmployeeGroupFunctions(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_POSEmployeeGroupFunction)
		Dim typPOSEmployeeGroupFunctions As New List(Of cls_POSEmployeeGroupFunction)

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_POSEmployeeGroupFunction(typConnection, sSearchClause)
			' Each row of the result becomes one entry in the returned list.
			typPOSEmployeeGroupFunctions = Populate_POSEmployeeGroupFunctions(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPOSEmployeeGroupFunctions
	End Function


#End Region

End Class
