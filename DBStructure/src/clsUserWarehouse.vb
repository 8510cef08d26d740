''' <summary>
''' Turns UserWarehouse rows into entity objects and builds the SQL text used to read, insert,
''' update and delete them. SaveUserWarehouse walks a user's UserWarehouses, picks delete, update or
''' insert SQL for each one, and runs each statement on its own through the connector's
''' ExecTransaction. GetUserWarehouseList reuses the SELECT from GetSQL_UserWarehouse and keeps only
''' the warehouse IDs. Each SQL builder catches its own errors, sends them to the connection's
''' handler, and then returns an EXEC LogCriticalError statement in place of the SQL it was
''' building.
''' </summary>
Public Class clsUserWarehouse

	''' <summary>
	''' Reads the row at index iRow of the view. If reading or assigning a column fails, the error
	''' is sent to the handler and the entity is returned with only the fields set before the
	''' failure.
	''' </summary>
	Public Shared Function Populate_UserWarehouse(ByVal dtvWarehouses As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal iRow As Integer) As LANTAVIA.Entities.cls_UserWarehouse
		Dim typUserWarehouse As New LANTAVIA.Entities.cls_UserWarehouse
		Try
			With dtvWarehouses.Item(iRow)
				typUserWarehouse.ID = .Item("ID")
				typUserWarehouse.UserID = .Item("UserID")
				typUserWarehouse.WarehouseID = .Item("WarehouseID")

			End With
		Catch ex As Exception
			'Log Critical Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typUserWarehouse
	End Function

	Public Shared Function SaveUserWarehouse(ByVal typUser As LANTAVIA.Entities.cls_User, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bReturn As Boolean = True
		Try
			For Each typUserWarehouse As LANTAVIA.Entities.cls_UserWarehouse In typUser.UserWarehouses
				Dim sSQL As String
				' Stamps every link with the saving user's ID before its SQL is built, so a user
				' with ID 7 writes UserID 7 on each insert and update.
				typUserWarehouse.UserID = typUser.ID
				' The deleted flag is checked before the ID, so a deleted link with ID 0 still
				' produces DELETE ... WHERE [ID] = 0.
				If typUserWarehouse.IsDeleted Then
					sSQL = GetSQL_Delete_UserWarehouse(typUserWarehouse, typConnection)
				Else
					' An ID above zero means the row already exists; an ID of 0 or below means it
					' is inserted.
					If typUserWarehouse.ID > 0 Then
						sSQL = GetSQL_Update_UserWarehouse(typUserWarehouse, typConnection)
					Else
						sSQL = GetSQL_Insert_UserWarehouse(typUserWarehouse, typConnection)
					End If
				End If
				bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
				' Stops at the first statement that fails and returns False, and statements run
				' before it are not undone here. An empty UserWarehouses list returns True.
				If bReturn = 0 Then Exit For
			Next
		Catch ex As Exception
			'Log Critical Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
		Return bReturn
	End Function

	Public Shared Function GetSQL_Insert_UserWarehouse(ByVal typUserWarehouse As LANTAVIA.Entities.cls_UserWarehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typUserWarehouse

				' ID is not in the column list. The numbers are written unquoted into the text.
				sSQL = " INSERT INTO [UserWarehouse] "
				sSQL &= " ( "
				sSQL &= "  [UserID] "
				sSQL &= ", [WarehouseID] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & .UserID
				sSQL &= ", " & .WarehouseID
				sSQL &= " ) "
			End With
		Catch ex As Exception
			'Log Critical Error
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	Public Shared Function GetSQL_Update_UserWarehouse(ByVal typUserWarehouse As LANTAVIA.Entities.cls_UserWarehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typUserWarehouse

				sSQL = " UPDATE [UserWarehouse] "
				sSQL &= " SET "
				' Rewrites both columns of the row matched by ID.
				sSQL &= " [UserID] = " & .UserID
				sSQL &= ", [WarehouseID] = " & .WarehouseID
				sSQL &= " WHERE "
				sSQL &= " [ID] = " & .ID
			End With
		Catch ex As Exception
			'Log Critical Error
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	Public Shared Function GetSQL_Delete_UserWarehouse(ByVal typUserWarehouse As LANTAVIA.Entities.cls_UserWarehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String
		Try

			sSQL = " DELETE [UserWarehouse] "
			sSQL &= " WHERE "
			' Deletes only by ID, so the UserID and WarehouseID values are not used.
			sSQL &= " [ID] = " & typUserWarehouse.ID
		Catch ex As Exception
			'Log Critical Error
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function


	Public Shared Function GetSQL_UserWarehouse(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String
		Try

			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [UserID] "
			sSQL &= ", [WarehouseID] "
			sSQL &= " FROM [UserWarehouse] "
			' sCondition is appended exactly as given, so it must begin with a space and supply
			' its own WHERE. With the empty default, every row is selected.
			sSQL &= sCondition
		Catch ex As Exception
			'Log Critical Error
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	Public Shared Function GetUserWarehouseList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of Long)
		Dim lstReturn As New List(Of Long)
		Try
			Dim sSQL As String = GetSQL_UserWarehouse(typConnection, sSearchClause)
			Dim dsTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			' When the connector reports the data set as empty, its last error is passed to the
			' handler and an empty list is returned. Callers cannot tell this case from a failed
			' query.
			If typConnection.dbcConnector.DatasetIsEmpty(dsTemp) = True Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			Else
				For i As Integer = 0 To dsTemp.Tables(0).Rows.Count - 1 Step 1
					' Only WarehouseID is kept, in the order the rows are returned.
					lstReturn.Add(dsTemp.Tables(0).Rows(i).Item("WarehouseID"))
				Next i
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lstReturn
	End Function

End Class
