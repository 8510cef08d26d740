' Maps rows of the ProductPoisonSchedule table, which links a product ID to a poison schedule ID,
' to and from cls_ProductPoisonSchedule objects through shared functions that each take the
' connection object carrying the database connector and the error handler. Reads build a SELECT in
' GetSQL_ProductPoisonSchedule, fetch it with the connector's GetDataSet and convert rows in
' Populate_ProductPoisonScheduleList; GetProductPoisonScheduleIDList then reduces that list to the
' schedule IDs alone. SavePoisonSchedules rewrites a product's whole schedule set by deleting its
' rows and inserting one per item in the product's PoisonSchedules. SQL builders that fail report
' the exception and return an EXEC LogCriticalError statement instead.
Imports LANTAVIA.Entities

Public Class clsProductPoisonSchedule

    'Module   :   clsProductPoisonSchedule
	Public Shared Function Populate_ProductPoisonScheduleList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_ProductPoisonSchedule)
		' The list starts empty and is what gets returned on an empty dataset, a connector error
		' or an exception, so callers can iterate the result without a Nothing check.
		Dim typList As New List(Of cls_ProductPoisonSchedule)
		Dim lErrNum As LANTAVIA.Enums.TrueFalseErrorType
		Try
			' Rows are read only when the check returns False; Error sends the connector's stored
			' exception to the handler, and any other result returns the empty list.
			lErrNum = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If lErrNum = LANTAVIA.Enums.TrueFalseErrorType.Error Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			ElseIf lErrNum = LANTAVIA.Enums.TrueFalseErrorType.False Then
				' Only the first table is used, and the three column names must match the SELECT
				' built in GetSQL_ProductPoisonSchedule; a value that fails to convert ends the
				' loop, keeping the rows added before it.
				For Each objRow As DataRow In dtsDataset.Tables(0).Rows
                    Dim typProductPoisonSchedule As New cls_ProductPoisonSchedule
                    typProductPoisonSchedule.ID = objRow.Item("ID")
					typProductPoisonSchedule.ProductID = objRow.Item("ProductID")
					typProductPoisonSchedule.PoisonScheduleID = objRow.Item("PoisonScheduleID")
                    typList.Add(typProductPoisonSchedule)
                    objRow = Nothing
				Next
			End If
		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return typList
	End Function

    ''' <summary>
    ''' bWithinTxn defaults to True, meaning a driving caller has already begun the transaction and
    ''' will finish it; passing False makes this function begin, commit or roll back its own.
    ''' </summary>
    Public Shared Function SavePoisonSchedules(typProduct As cls_Product, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = True) As Boolean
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

            ' Saving replaces the product's schedules outright: all rows for the product ID are
            ' deleted first, so a product whose PoisonSchedules is empty ends with none, and items
            ' removed from the list disappear from the table.
            Dim sSQL As String = "DELETE FROM ProductPoisonSchedule WHERE ProductID = " & typProduct.ID
            bTxnSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' If the delete fails, no inserts are attempted and False is returned; the rollback
            ' happens here only when this function owns the transaction.
            If Not bTxnSuccessful Then
                If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
                Return False
            End If

            For Each typProductPoisonSchedule As LANTAVIA.Entities.cls_ProductPoisonSchedule In typProduct.PoisonSchedules
                ' The parent ID is written onto each item before its INSERT is built, changing the
                ' objects held in the product's list, so every row goes to this product whatever
                ' ProductID the item held.
                typProductPoisonSchedule.ProductID = typProduct.ID
                sSQL = GetSQL_Insert_ProductPoisonSchedule(typProductPoisonSchedule, typConnection)
                bTxnSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)
                ' The first failed insert stops the loop, so later items are never tried.
                If Not bTxnSuccessful Then
                    If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
                    Return False
                End If
            Next

            ' Only allow txn to be committed if it is running this function.
            ' This allows a complex transaction including multiple functions to be committed from a driving function
            If Not bWithinTxn Then
                ' At this point the delete and all inserts have succeeded, so the commit result
                ' becomes the return value; a failed commit is rolled back and reported with the
                ' connector's exception.
                If bTxnSuccessful Then
                    bTxnSuccessful = typConnection.dbcConnector.CommitTransaction()
                End If

                If Not bTxnSuccessful Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            ' Inside a caller's transaction, True means only that every statement ran; the caller
            ' still decides whether to commit.
            Return bTxnSuccessful

        Catch Ex As Exception
            ' The rollback is skipped when the caller owns the transaction, but the exception is
            ' still reported and False returned so the caller can roll back.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The object's ID is not written, only ProductID and PoisonScheduleID; for example, ProductID
    ''' 12 and PoisonScheduleID 4 give INSERT INTO [ProductPoisonSchedule] ( [ProductID] ,
    ''' [PoisonScheduleID] ) VALUES ( 12, 4 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_ProductPoisonSchedule(ByVal typProductPoisonSchedule As cls_ProductPoisonSchedule, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typProductPoisonSchedule
				sSQL = " " & "INSERT INTO [ProductPoisonSchedule] "
				sSQL &= " ( "
				sSQL &= "  [ProductID] "
				sSQL &= ", [PoisonScheduleID] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & .ProductID
				sSQL &= ", " & .PoisonScheduleID
				sSQL &= " ) "
			End With
		Catch Ex As Exception
			' The fallback is a complete statement naming this function, so executing it records
			' the failure in place of the insert.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' The row is found by the object's ID and both link columns are overwritten; for example, ID 9
	''' with ProductID 12 and PoisonScheduleID 4 gives UPDATE [ProductPoisonSchedule] SET
	''' [ProductID] = 12, [PoisonScheduleID] = 4 WHERE [ID] = 9.
	''' </summary>
	Public Shared Function GetSQL_Update_ProductPoisonSchedule(ByVal typProductPoisonSchedule As cls_ProductPoisonSchedule, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typProductPoisonSchedule
				sSQL = " " & "UPDATE [ProductPoisonSchedule] "
				sSQL &= " SET "
				sSQL &= " [ProductID] = " & .ProductID
				sSQL &= ", [PoisonScheduleID] = " & .PoisonScheduleID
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

	''' <summary>
	''' Only the ID is used, so exactly the row with that key is targeted, unlike
	''' SavePoisonSchedules, which deletes by product.
	''' </summary>
	Public Shared Function GetSQL_Delete_ProductPoisonSchedule(ByVal typProductPoisonSchedule As cls_ProductPoisonSchedule, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String
		Try
			sSQL = " " & "DELETE [ProductPoisonSchedule] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typProductPoisonSchedule.ID
		Catch Ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended after the FROM clause with nothing added, so it must start with a
	''' space and its own keyword, as in " WHERE [ProductID] = 12"; the empty default returns all
	''' rows.
	''' </summary>
	Public Shared Function GetSQL_ProductPoisonSchedule(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String
		Try
			sSQL = " " & "SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [ProductID] "
			sSQL &= ", [PoisonScheduleID] "
			sSQL &= " FROM [ProductPoisonSchedule] "
			sSQL &= sCondition
		Catch Ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	Public Shared Function GetProductPoisonSchedule(ByVal lProductPoisonScheduleID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ProductPoisonSchedule

		Dim typProductPoisonSchedule As New cls_ProductPoisonSchedule
		Try
			' The numeric ID becomes a WHERE clause for the string overload, which yields a new
			' default object when no row has that ID.
			typProductPoisonSchedule = GetProductPoisonSchedule(" WHERE [ID] = " & lProductPoisonScheduleID, typConnection)
		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		Return typProductPoisonSchedule
	End Function

	''' <summary>
	''' Only the first of several matching rows is returned; when an exception is reported,
	''' execution reaches the end of the function and the result is Nothing.
	''' </summary>
	Public Shared Function GetProductPoisonSchedule(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ProductPoisonSchedule
		Try
            Dim sSQL As String = GetSQL_ProductPoisonSchedule(typConnection, sSearchClause)
            Dim myProductPoisonScheduleList As List(Of cls_ProductPoisonSchedule) = Populate_ProductPoisonScheduleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If myProductPoisonScheduleList.Count > 0 Then
                Return myProductPoisonScheduleList(0)
            Else
                Return New cls_ProductPoisonSchedule
            End If

        Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' The result is an empty list when nothing matches or when an error occurs along the way.
	''' </summary>
	Public Shared Function GetProductPoisonScheduleList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_ProductPoisonSchedule)
        Dim myProductPoisonScheduleList As New List(Of cls_ProductPoisonSchedule)
        Try
            Dim sSQL As String = GetSQL_ProductPoisonSchedule(typConnection, sSearchClause)
			myProductPoisonScheduleList = Populate_ProductPoisonScheduleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return myProductPoisonScheduleList
    End Function

    ''' <summary>
    ''' The same query as GetProductPoisonScheduleList is reduced to the PoisonScheduleID of each
    ''' row, in dataset order and with duplicates kept; for example, rows linking product 12 to
    ''' schedules 4 and 6 give the list 4, 6 for the clause " WHERE [ProductID] = 12".
    ''' </summary>
    Public Shared Function GetProductPoisonScheduleIDList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of Long)
        Dim myPoisonScheduleIDList As New List(Of Long)
        Try
            Dim myProductPoisonScheduleList As New List(Of cls_ProductPoisonSchedule)
            Dim sSQL As String = GetSQL_ProductPoisonSchedule(typConnection, sSearchClause)
            myProductPoisonScheduleList = Populate_ProductPoisonScheduleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            ' If an exception occurs partway, the IDs already collected are still returned.
            For Each typProductPoisonSchedule As cls_ProductPoisonSchedule In myProductPoisonScheduleList
                myPoisonScheduleIDList.Add(typProductPoisonSchedule.PoisonScheduleID)
            Next
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return myPoisonScheduleIDList
    End Function


End Class
