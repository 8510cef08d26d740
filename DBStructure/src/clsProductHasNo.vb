' Maps rows of the ProductHasNo table, which pairs a product ID with a HasNo ID, to and from
' cls_ProductHasNo objects through shared functions that all take the connection object holding
' the database connector and the error handler. Reads flow from GetProductHasNo or
' GetProductHasNoList into GetSQL_ProductHasNo for the SELECT text, then through the connector's
' GetDataSet into Populate_ProductHasNoList, which turns rows into objects. Writes go through
' SaveProductHasNo, which replaces a product's whole set of rows by deleting them and inserting
' one row per list item. Each SQL builder catches its own exception, reports it and returns an
' EXEC LogCriticalError statement in place of the requested SQL.
Imports LANTAVIA.Entities

Public Class clsProductHasNo

    'Module   :   clsProductHasNo
	Public Shared Function Populate_ProductHasNoList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_ProductHasNo)
		' The list starts empty and is the only thing returned, so an empty dataset, a connector
		' error or an exception all give an empty list, never Nothing.
		Dim typList As New List(Of cls_ProductHasNo)
		Dim lErrNum As LANTAVIA.Enums.TrueFalseErrorType
		Try
			' Rows are read only when the check returns False; Error reports the connector's
			' stored exception, and any other result leaves the list empty.
			lErrNum = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If lErrNum = LANTAVIA.Enums.TrueFalseErrorType.Error Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			ElseIf lErrNum = LANTAVIA.Enums.TrueFalseErrorType.False Then
				' Only the first table is read, and the column names must match those selected in
				' GetSQL_ProductHasNo; if a row's values fail to convert, the loop stops and the
				' rows already added are still returned.
				For Each objRow As DataRow In dtsDataset.Tables(0).Rows
                    Dim typProductHasNo As New cls_ProductHasNo
                    typProductHasNo.ID = objRow.Item("ID")
					typProductHasNo.ProductID = objRow.Item("ProductID")
					typProductHasNo.HasNoID = objRow.Item("HasNoID")
                    typList.Add(typProductHasNo)
                    objRow = Nothing
				Next
			End If
		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return typList
	End Function

	''' <summary>
	''' With the default bWithinTxn of True, the caller owns the transaction and this function never
	''' begins, commits or rolls it back; pass False to have it run and finish its own transaction.
	''' </summary>
	Public Shared Function SaveProductHasNo(typProduct As cls_Product, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = True) As Boolean
		Try
			' Start the transaction if enabled
			If Not bWithinTxn Then
				typConnection.dbcConnector.BeginTransaction()
			End If

			' ---------------
			' Run all SQL statements for the transaction
			' Success is determined by all statements returning no error
			' ---------------
			Dim bTxnSuccessful As Boolean

			' The set is replaced, not merged: every existing row for the product is deleted, then
			' HasNoList is inserted again, so an empty HasNoList leaves the product with no rows.
			Dim sSQL As String = "DELETE FROM ProductHasNo WHERE ProductID = " & typProduct.ID
			bTxnSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
			' A failed delete returns False before any insert runs.
			If Not bTxnSuccessful Then
				If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
				Return False
			End If

			For Each typProductHasNo As LANTAVIA.Entities.cls_ProductHasNo In typProduct.HasNoList
				' Each item is stamped with the parent's ID, which changes the objects in the
				' product's own list, so inserts always attach to this product.
				typProductHasNo.ProductID = typProduct.ID
				sSQL = GetSQL_Insert_ProductHasNo(typProductHasNo, typConnection)
				bTxnSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)
                If Not bTxnSuccessful Then
                    If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
                    Return False
                End If
			Next

			' Only allow txn to be committed if it is running this function.
			' This allows a complex transaction including multiple functions to be committed from a driving function
			If Not bWithinTxn Then
				' Reaching this point means the delete and every insert succeeded, so the result
				' rests on the commit alone; a failed commit is rolled back and reported.
				If bTxnSuccessful Then
                    bTxnSuccessful = typConnection.dbcConnector.CommitTransaction()
                End If

				If Not bTxnSuccessful Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If
			End If

			' When bWithinTxn is True, a True result only means the statements ran; nothing is
			' committed until the caller does so.
			Return bTxnSuccessful

		Catch Ex As Exception
			' Inside a caller's transaction the exception is reported, but the rollback is left to
			' the caller.
			If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
			Return False
		End Try
    End Function

	''' <summary>
	''' Only ProductID and HasNoID are written, so the object's ID is ignored; for example,
	''' ProductID 12 and HasNoID 3 give INSERT INTO [ProductHasNo] ( [ProductID] , [HasNoID] )
	''' VALUES ( 12, 3 ).
	''' </summary>
	Public Shared Function GetSQL_Insert_ProductHasNo(ByVal typProductHasNo As cls_ProductHasNo, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typProductHasNo
				sSQL = " " & "INSERT INTO [ProductHasNo] "
				sSQL &= " ( "
				sSQL &= "  [ProductID] "
				sSQL &= ", [HasNoID] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & .ProductID
				sSQL &= ", " & .HasNoID
				sSQL &= " ) "
			End With
		Catch Ex As Exception
			' The fallback is still a runnable statement, so a caller that executes the result
			' logs the failure instead of running partial SQL.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Both columns are rewritten on the row whose key is the object's ID; for example, ID 7,
	''' ProductID 12 and HasNoID 3 give UPDATE [ProductHasNo] SET [ProductID] = 12, [HasNoID] = 3
	''' WHERE [ID] = 7.
	''' </summary>
	Public Shared Function GetSQL_Update_ProductHasNo(ByVal typProductHasNo As cls_ProductHasNo, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typProductHasNo
				sSQL = " " & "UPDATE [ProductHasNo] "
				sSQL &= " SET "
				sSQL &= " [ProductID] = " & .ProductID
				sSQL &= ", [HasNoID] = " & .HasNoID
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With
		Catch Ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	Public Shared Function GetSQL_Delete_ProductHasNo(ByVal typProductHasNo As cls_ProductHasNo, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String
		Try
			sSQL = " " & "DELETE [ProductHasNo] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typProductHasNo.ID
		Catch Ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must bring its own leading
	''' space and keyword, such as " WHERE [ProductID] = 12"; the empty default selects every row.
	''' </summary>
	Public Shared Function GetSQL_ProductHasNo(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String
		Try
			sSQL = " " & "SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [ProductID] "
			sSQL &= ", [HasNoID] "
			sSQL &= " FROM [ProductHasNo] "
			sSQL &= sCondition
		Catch Ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	Public Shared Function GetProductHasNo(ByVal lProductHasNoID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ProductHasNo

		Dim typProductHasNo As New cls_ProductHasNo
		Try
			' The lookup goes through the string overload, which returns a new default object when
			' no row matches.
			typProductHasNo = GetProductHasNo(" WHERE [ID] = " & lProductHasNoID, typConnection)
		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return typProductHasNo
	End Function

	''' <summary>
	''' When the clause matches several rows, only the first is kept; after a reported exception the
	''' function reaches its end without a Return and gives Nothing.
	''' </summary>
	Public Shared Function GetProductHasNo(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ProductHasNo
		Try
            Dim sSQL As String = GetSQL_ProductHasNo(typConnection, sSearchClause)
            Dim myProductHasNoList As List(Of cls_ProductHasNo) = Populate_ProductHasNoList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If myProductHasNoList.Count > 0 Then
                Return myProductHasNoList(0)
            Else
                Return New cls_ProductHasNo
            End If

        Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' The result is an empty list when nothing matches or an error occurs.
	''' </summary>
	Public Shared Function GetProductHasNoList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_ProductHasNo)
        Dim myProductHasNoList As New List(Of cls_ProductHasNo)
        Try
            Dim sSQL As String = GetSQL_ProductHasNo(typConnection, sSearchClause)
			myProductHasNoList = Populate_ProductHasNoList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return myProductHasNoList
    End Function

End Class
