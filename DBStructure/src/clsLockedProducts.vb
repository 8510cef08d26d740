' Maps rows of the LockedProducts table to cls_LockedProducts objects and builds the SQL text to
' read, insert, update and delete them. Reads go through GetSQL_LockedProducts and GetDataSet into
' Populate_LockedProducts. Writes go through the GetSQL_ builders into ExecSQL or ExecTransaction
' on the connector. SaveLockedProducts rewrites a product's whole set by deleting by ProductID and
' then inserting each item. Errors are passed to the connection's handler rather than thrown, and
' the functions fall back to False, empty objects or placeholder SQL.
Option Explicit On
Option Strict On

Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces


Public Class clsLockedProducts
	'******************************************************************************
	'******************************************************************************
	Public Shared Function Populate_LockedProducts(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_LockedProducts
		Populate_LockedProducts = New cls_LockedProducts

		Try

			' A missing view or table is reported with the connector's last error. An lRow at or
			' past Count skips the mapping and returns a new object with its default field values.
			If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

			ElseIf dtvView.Count > lRow Then

				With dtvView.Item(CInt(lRow))

					' A null ID or ProductID becomes 0.
					If IsDBNull(.Item("ID")) Then
						Populate_LockedProducts.ID = 0
					Else
						Populate_LockedProducts.ID = CLng(.Item("ID"))
					End If

					If IsDBNull(.Item("ProductID")) Then
						Populate_LockedProducts.ProductID = 0
					Else
						Populate_LockedProducts.ProductID = CLng(.Item("ProductID"))
					End If

					' SenderReceiverID has no DBNull check, so a null there raises an exception
					' that the Catch reports. The object is still returned with ID and ProductID
					' already set.
					Populate_LockedProducts.SenderReceiverID = CLng(.Item("SenderReceiverID"))
				End With
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	'******************************************************************************
	'******************************************************************************
	Public Shared Function UpdateLockedProducts(ByVal typLockedProducts As cls_LockedProducts, ByVal typConnection As IConnectionVars) As Boolean
		UpdateLockedProducts = False
		Try

			Dim sSQL As String = ""
			sSQL = GetSQL_Update_LockedProducts(typLockedProducts, typConnection)
			' The result comes straight from ExecSQL, and on False the connector's last error is
			' passed to the handler.
			UpdateLockedProducts = typConnection.dbcConnector.ExecSQL(sSQL)
			If UpdateLockedProducts = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	'******************************************************************************
	'******************************************************************************
	Public Shared Function InsertLockedProducts(ByVal typLockedProducts As cls_LockedProducts, ByVal typConnection As IConnectionVars) As Boolean
		InsertLockedProducts = False
		Try

			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_LockedProducts(typLockedProducts, typConnection)
			InsertLockedProducts = typConnection.dbcConnector.ExecSQL(sSQL)
			If InsertLockedProducts = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	'******************************************************************************
	'******************************************************************************
	Public Shared Function GetSQL_Insert_LockedProducts(ByVal typLockedProducts As cls_LockedProducts, ByVal typConnection As IConnectionVars) As String
		GetSQL_Insert_LockedProducts = ""
		Try

			With typLockedProducts
				' ID is left out of the column list, so only ProductID and SenderReceiverID are
				' written. For example, ProductID 12 and SenderReceiverID 5 give "... VALUES  (
				' 12, 5 ) ".
				GetSQL_Insert_LockedProducts = " INSERT INTO [LockedProducts] "
				GetSQL_Insert_LockedProducts &= " ( "
				GetSQL_Insert_LockedProducts &= "  [ProductID] "
				GetSQL_Insert_LockedProducts &= ", [SenderReceiverID] "
				GetSQL_Insert_LockedProducts &= " ) "
				GetSQL_Insert_LockedProducts &= " VALUES "
				GetSQL_Insert_LockedProducts &= " ( "

				' The numeric values are concatenated without quotes.
				GetSQL_Insert_LockedProducts &= "  " & .ProductID
				GetSQL_Insert_LockedProducts &= ", " & .SenderReceiverID

				GetSQL_Insert_LockedProducts &= " ) "
			End With

		Catch ex As Exception
			' On failure the builder returns an EXEC LogCriticalError call naming this method
			' instead of partial SQL, so a caller that runs the text executes that call.
			GetSQL_Insert_LockedProducts = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	'******************************************************************************
	'******************************************************************************
	Public Shared Function GetSQL_Update_LockedProducts(ByVal typLockedProducts As cls_LockedProducts, ByVal typConnection As IConnectionVars) As String
		GetSQL_Update_LockedProducts = ""
		Try

			With typLockedProducts
				GetSQL_Update_LockedProducts = " UPDATE [LockedProducts] "
				GetSQL_Update_LockedProducts &= " SET "
				GetSQL_Update_LockedProducts &= "  [ProductID] = " & .ProductID
				GetSQL_Update_LockedProducts &= ", [SenderReceiverID] = " & .SenderReceiverID

				GetSQL_Update_LockedProducts &= " WHERE "
				GetSQL_Update_LockedProducts &= " [ID] "
				GetSQL_Update_LockedProducts &= " = "
				' Only the row whose ID matches is changed, and ProductID itself can be rewritten
				' by this statement.
				GetSQL_Update_LockedProducts &= .ID
			End With

		Catch ex As Exception
			GetSQL_Update_LockedProducts = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	'******************************************************************************
	'******************************************************************************
	Public Shared Function GetSQL_Delete_LockedProducts(ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As String
		GetSQL_Delete_LockedProducts = ""
		Try

			' Deletes by ProductID rather than ID, which removes every lock row of one product at
			' once, as SaveLockedProducts needs.
			GetSQL_Delete_LockedProducts = " DELETE [LockedProducts] "
			GetSQL_Delete_LockedProducts &= " WHERE "

			GetSQL_Delete_LockedProducts &= " [ProductID] = "
			GetSQL_Delete_LockedProducts &= lProductID

		Catch ex As Exception
			GetSQL_Delete_LockedProducts = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	'******************************************************************************
	'******************************************************************************
	Public Shared Function GetSQL_LockedProducts(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		GetSQL_LockedProducts = ""
		Try

			GetSQL_LockedProducts = " SELECT "
			GetSQL_LockedProducts &= "  [ID] "
			GetSQL_LockedProducts &= ", [ProductID] "
			GetSQL_LockedProducts &= ", [SenderReceiverID] "
			GetSQL_LockedProducts &= " FROM [LockedProducts] "

			' The condition is appended verbatim, so it must begin with a space and its own WHERE.
			' An empty condition selects every row.
			GetSQL_LockedProducts &= sCondition

		Catch ex As Exception
			GetSQL_LockedProducts = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	'******************************************************************************
	'******************************************************************************
	Public Shared Function GetLockedProducts(ByVal lLockedProductsID As Long, ByVal typConnection As IConnectionVars) As cls_LockedProducts
		GetLockedProducts = New cls_LockedProducts
		Try

			' The String argument makes this call resolve to the search-clause overload below.
			GetLockedProducts = GetLockedProducts(" WHERE [ID] = " & lLockedProductsID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	'******************************************************************************
	'******************************************************************************
	Public Shared Function GetLockedProducts(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_LockedProducts
		GetLockedProducts = New cls_LockedProducts
		Try

			Dim sSQL As String = ""
			sSQL = GetSQL_LockedProducts(typConnection, sSearchClause)

			Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			' An error from DatasetIsEmpty is reported but does not stop the method; a Nothing
			' DataSet then fails on Tables(0) and lands in the Catch.
			If typConnection.dbcConnector.DatasetIsEmpty(dstDataSet) = TrueFalseErrorType.Error Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

			' With the default lRow of 0 only the first matching row is mapped. An empty result
			' returns an object with default values.
			GetLockedProducts = Populate_LockedProducts(New DataView(dstDataSet.Tables(0)), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	'******************************************************************************
	Public Shared Function IsExist_LockedProducts(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As IConnectionVars) As Boolean
		Try
			Dim sSQL As String = ""
			' sCode is quoted through Str2SQL, and the row with ID lExceptID is excluded, so a
			' record does not count as a duplicate of itself.
			sSQL = GetSQL_LockedProducts(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
			Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False

				' DatasetIsEmpty returning False means rows were found, which is reported as True,
				' "exists".
				Case TrueFalseErrorType.False
					Return True

				Case TrueFalseErrorType.True
					Return False

			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return False

	End Function
	'******************************************************************************
	Public Shared Function SaveLockedProducts(ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars) As Boolean
		Dim _result As Boolean
		Try
			Dim sSQL As String = ""
			' Delete first, then insert the product's current LockedProducts. If the delete fails,
			' nothing is inserted and False is returned.
			sSQL = GetSQL_Delete_LockedProducts(typProduct.ID, typConnection)
			_result = typConnection.dbcConnector.ExecTransaction(sSQL)
			If Not _result Then Return False

			For Each typLockedProducts As cls_LockedProducts In typProduct.LockedProducts
				' Each item is tied to the product before its SQL is built, whatever ProductID it
				' carried.
				typLockedProducts.ProductID = typProduct.ID
				sSQL = GetSQL_Insert_LockedProducts(typLockedProducts, typConnection)
				' Each statement runs in its own ExecTransaction call. A failed insert stops the
				' loop, leaves the earlier inserts in place and returns False.
				_result = typConnection.dbcConnector.ExecTransaction(sSQL)
				If Not _result Then Exit For
			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		' With an empty LockedProducts collection this is the delete's result. After an exception
		' it is the last value set, or False if nothing ran.
		Return _result
	End Function

End Class
