' Reads, writes and deletes rows of FMS_CreditorInvoicePurchaseOrder, which link a creditor
' invoice to a purchase order with an amount. The SQL region builds the statement text, and the
' CRUD and GetData methods pass it to typConnection.dbcConnector to run. Insert, update and delete
' also append SQL from clsCreditorInvoice for the same invoice and purchase order, so the link row
' and the purchase order change in one batch. Every method reports failures through
' typConnection.chlHandler.Err_Handler instead of throwing, and returns False, an empty string, an
' empty list or an entity with default values.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Public Class clsCreditorInvoicePurchaseOrder

#Region "CRUD"

	''' <summary>
	''' Copies row lRow of the first table into a new entity. It only reads the row when
	''' DatasetIsEmpty returns Okay. Any other result, or an exception such as lRow being past the
	''' last row, returns the new entity with whatever fields were already set. lRow defaults to 0,
	''' so single-row lookups need not pass it.
	''' </summary>
	Public Shared Function Populate_FMS_CreditorInvoicePurchaseOrder(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInvoicePurchaseOrder

		Dim typFMS_CreditorInvoicePurchaseOrder As New cls_FMS_CreditorInvoicePurchaseOrder

		Try

			' Error reports the connector's stored exception. Any other result falls through and
			' leaves the entity at its defaults.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case LANTAVIA.Enums.TrueFalseErrorType.Okay

					Dim row As DataRow

					row = dtsDataset.Tables(0).Rows(lRow)

					' Each assignment converts the column value implicitly, so a DBNull in a
					' column throws and is caught below, and fields assigned before it keep their
					' values.
					typFMS_CreditorInvoicePurchaseOrder.ID = row.Item("ID")
					typFMS_CreditorInvoicePurchaseOrder.CreditorInvoiceID = row.Item("CreditorInvoiceID")
					typFMS_CreditorInvoicePurchaseOrder.PurchaseOrderID = row.Item("PurchaseOrderID")
					typFMS_CreditorInvoicePurchaseOrder.Amount = row.Item("Amount")

				Case LANTAVIA.Enums.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typFMS_CreditorInvoicePurchaseOrder

	End Function

	''' <summary>
	''' Deletes every link row for the invoice, whatever the purchase order, and in the same batch
	''' runs the clsCreditorInvoice SQL built for that invoice with a purchase order ID of 0. It
	''' runs through ExecSQL rather than a transaction, so it does not take part in a caller's
	''' transaction.
	''' </summary>
	Public Shared Function DeleteFMS_CreditorInvoicePurchaseOrders(ByVal lCreditorInvoiceID As Long, ByVal lstPurchaseOrderIDs As List(Of Long), ByVal typConnection As IConnectionVars) As Boolean

		Dim bIsDeleted As Boolean = False

			Try

				Dim sSQL As String = ""

				sSQL = GetSQL_Delete_FMS_CreditorInvoicePurchaseOrders(lCreditorInvoiceID, typConnection)
				' The two statements are joined with a line break so the connector gets them as
				' one batch.
				sSQL = sSQL & ControlChars.CrLf & clsCreditorInvoice.GetSQL_RemoveInvoiceIDFromPurchaseOrder(lCreditorInvoiceID, 0, typConnection, 0)

				bIsDeleted = typConnection.dbcConnector.ExecSQL(sSQL)

				If Not bIsDeleted Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If

			Catch ex As System.Exception
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			End Try

		Return bIsDeleted

	End Function

	''' <summary>
	''' Updates the link row found by its ID and appends the clsCreditorInvoice SQL for the entity's
	''' invoice and purchase order. With bWithinTxn True the caller owns the transaction and must
	''' commit or roll back. With it False this method begins, commits and, on failure, rolls back
	''' its own transaction.
	''' </summary>
	Public Shared Function UpdateFMS_CreditorInvoicePurchaseOrder(ByVal typFMS_CreditorInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder,
																ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

		Dim bIsUpdated As Boolean = False

		Try

			' Starts as True so that, inside a caller's transaction, the ExecTransaction step
			' below still runs.
			Dim bIsDBUpdated As Boolean = True
			Dim sSQL As String = ""

			sSQL = GetSQL_Update_FMS_CreditorInvoicePurchaseOrder(typFMS_CreditorInvoicePurchaseOrder, typConnection)
			sSQL = sSQL & clsCreditorInvoice.GetSQL_RemoveInvoiceIDFromPurchaseOrder(typFMS_CreditorInvoicePurchaseOrder.CreditorInvoiceID, typFMS_CreditorInvoicePurchaseOrder.PurchaseOrderID, typConnection, 0)

			If Not bWithinTxn Then
				bIsDBUpdated = typConnection.dbcConnector.BeginTransaction()
				' Exit Function returns the default False at once, without reporting an error
				' through the handler.
				If Not bIsDBUpdated Then Exit Function
			End If

			If bIsDBUpdated Then bIsDBUpdated = typConnection.dbcConnector.ExecTransaction(sSQL)

			If Not bWithinTxn Then
				If bIsDBUpdated Then bIsDBUpdated = typConnection.dbcConnector.CommitTransaction()
				' Covers both a failed execute and a failed commit, because either leaves
				' bIsDBUpdated False.
				If Not bIsDBUpdated Then typConnection.dbcConnector.RollbackTransaction()
			End If

			If Not bIsDBUpdated Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

			bIsUpdated = bIsDBUpdated

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bIsUpdated

	End Function

	''' <summary>
	''' Same transaction handling as the update, but it adds a new link row and appends the
	''' clsCreditorInvoice SQL that sets the invoice ID on the purchase order. The ID column is not
	''' written, so the database is expected to assign it.
	''' </summary>
	Public Shared Function InsertFMS_CreditorInvoicePurchaseOrder(ByVal typFMS_CreditorInvoicePurchaseOrder As LANTAVIA.Entities.cls_FMS_CreditorInvoicePurchaseOrder,
																ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

		Dim bIsInserted As Boolean = False

		Try

			Dim bIsDBUpdated As Boolean = True
			Dim sSQL As String = ""

			sSQL = GetSQL_Insert_FMS_CreditorInvoicePurchaseOrder(typFMS_CreditorInvoicePurchaseOrder, typConnection)
			sSQL = sSQL & clsCreditorInvoice.GetSQL_SetInvoiceIDToPurchaseOrder(typFMS_CreditorInvoicePurchaseOrder.CreditorInvoiceID, typFMS_CreditorInvoicePurchaseOrder.PurchaseOrderID, typConnection)

			If Not bWithinTxn Then
				bIsDBUpdated = typConnection.dbcConnector.BeginTransaction()
				If Not bIsDBUpdated Then Exit Function
			End If

			If bIsDBUpdated Then bIsDBUpdated = typConnection.dbcConnector.ExecTransaction(sSQL)

			If Not bWithinTxn Then
				If bIsDBUpdated Then bIsDBUpdated = typConnection.dbcConnector.CommitTransaction()
				If Not bIsDBUpdated Then typConnection.dbcConnector.RollbackTransaction()
			End If

			If Not bIsDBUpdated Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

			bIsInserted = bIsDBUpdated

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bIsInserted

	End Function

#End Region

#Region "SQL"

	''' <summary>
	''' Builds the INSERT from the entity's values, concatenated directly into the text. For
	''' example, invoice 12, purchase order 40 and amount 150 give VALUES ( 12, 40, 150 ).
	''' </summary>
	Public Shared Function GetSQL_Insert_FMS_CreditorInvoicePurchaseOrder( _
																ByVal typFMS_CreditorInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder, _
																ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typFMS_CreditorInvoicePurchaseOrder

				sSQL = " INSERT INTO [FMS_CreditorInvoicePurchaseOrder] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [CreditorInvoiceID] "
				sSQL = sSQL & ", [PurchaseOrderID] "
				sSQL = sSQL & ", [Amount] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  " & .CreditorInvoiceID
				sSQL = sSQL & ", " & .PurchaseOrderID
				sSQL = sSQL & ", " & .Amount
				sSQL = sSQL & " ) "

			End With

		Catch ex As System.Exception
			' On failure the returned text is a call to the LogCriticalError procedure naming this
			' method, not a partial statement. A caller that runs the string therefore still
			' executes something valid.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Overwrites all three data columns of the row whose ID matches the entity's ID. An ID that
	''' matches nothing updates no rows.
	''' </summary>
	Public Shared Function GetSQL_Update_FMS_CreditorInvoicePurchaseOrder( _
																ByVal typFMS_CreditorInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder, _
																ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typFMS_CreditorInvoicePurchaseOrder

				sSQL = " UPDATE [FMS_CreditorInvoicePurchaseOrder] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [CreditorInvoiceID] = " & .CreditorInvoiceID
				sSQL = sSQL & ", [PurchaseOrderID] = " & .PurchaseOrderID
				sSQL = sSQL & ", [Amount] = " & .Amount
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID

			End With

		Catch ex As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Deletes the single link row whose ID matches the entity's ID.
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_CreditorInvoicePurchaseOrder( _
																ByVal typFMS_CreditorInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder, _
																ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try

			sSQL = " DELETE [FMS_CreditorInvoicePurchaseOrder] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = " & typFMS_CreditorInvoicePurchaseOrder.ID

		Catch ex As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Deletes all link rows for one invoice, for example every row with CreditorInvoiceID = 12.
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_CreditorInvoicePurchaseOrders( _
																ByVal lCreditorInvoiceID As Long, _
																ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try

			sSQL = " DELETE [FMS_CreditorInvoicePurchaseOrder] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [CreditorInvoiceID] = " & lCreditorInvoiceID
		Catch ex As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' sCondition is appended to the SELECT as-is, so it must bring its own leading space and WHERE
	''' keyword, as the GetData callers do. With the default empty condition, every row of the table
	''' is selected.
	''' </summary>
	Public Shared Function GetSQL_FMS_CreditorInvoicePurchaseOrder(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""

		Try

			sSQL = " SELECT "
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", [CreditorInvoiceID] "
			sSQL = sSQL & ", [PurchaseOrderID] "
			sSQL = sSQL & ", [Amount] "
			sSQL = sSQL & " FROM [FMS_CreditorInvoicePurchaseOrder] "
			sSQL = sSQL & sCondition

		Catch ex As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

#End Region


#Region "GetData"

	''' <summary>
	''' Wraps the ID in a WHERE clause and delegates to the search-clause overload.
	''' </summary>
	Public Shared Function GetFMS_CreditorInvoicePurchaseOrder(ByVal lFMS_CreditorInvoicePurchaseOrderID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_CreditorInvoicePurchaseOrder
		Dim typFMS_CreditorInvoicePurchaseOrder As New cls_FMS_CreditorInvoicePurchaseOrder
		Try
			typFMS_CreditorInvoicePurchaseOrder = GetFMS_CreditorInvoicePurchaseOrder(" WHERE [ID] = " & lFMS_CreditorInvoicePurchaseOrderID, typConnection)
		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFMS_CreditorInvoicePurchaseOrder
	End Function

	''' <summary>
	''' Only the first row the search returns is used, because Populate is called with its default
	''' row 0. When nothing matches, an entity with default values is returned.
	''' </summary>
	Public Shared Function GetFMS_CreditorInvoicePurchaseOrder(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_FMS_CreditorInvoicePurchaseOrder
		Dim typFMS_CreditorInvoicePurchaseOrder As New cls_FMS_CreditorInvoicePurchaseOrder
		Try
			typFMS_CreditorInvoicePurchaseOrder = Populate_FMS_CreditorInvoicePurchaseOrder(GetFMS_CreditorInvoicePurchaseOrderDataSet(sSearchClause, typConnection), typConnection)
		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFMS_CreditorInvoicePurchaseOrder
	End Function

	Public Shared Function GetFMS_CreditorInvoicePurchaseOrderDataSet(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As DataSet
		Dim sSQL As String
		Dim dtsDataSet As New DataSet
		Try
			sSQL = GetSQL_FMS_CreditorInvoicePurchaseOrder(typConnection, sSearchClause)
			dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return dtsDataSet
	End Function

	''' <summary>
	''' Returns one entity per link row of the invoice, in the order the dataset returns them. When
	''' no rows match, the list is empty.
	''' </summary>
	Public Shared Function GetFMS_CreditorInvoicePurchaseOrder_List(ByVal lCreditorInvoiceID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_FMS_CreditorInvoicePurchaseOrder)
		Dim dtsDataset As New DataSet
		Dim lstFMS_CreditorInvoicePurchaseOrders As New List(Of cls_FMS_CreditorInvoicePurchaseOrder)
		Try
			Dim lRow As Integer = 0
			Dim typFMS_CreditorInvoicePurchaseOrders As New cls_FMS_CreditorInvoicePurchaseOrder
			Dim sSearchClause = " WHERE [CreditorInvoiceID] = " & lCreditorInvoiceID
			Dim sSQL = GetSQL_FMS_CreditorInvoicePurchaseOrder(typConnection, sSearchClause)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
			' Starting at -1 and incrementing before use visits rows 0 to Count-1. With 3 rows,
			' lRow takes 0, 1 and 2, and with 0 rows the test -1 < -1 fails at once.
			lRow = -1
			While lRow < (dtsDataset.Tables(0).Rows.Count - 1)
				lRow += 1
				typFMS_CreditorInvoicePurchaseOrders = Populate_FMS_CreditorInvoicePurchaseOrder(dtsDataset, typConnection, lRow)
				lstFMS_CreditorInvoicePurchaseOrders.Add(typFMS_CreditorInvoicePurchaseOrders)
			End While
		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lstFMS_CreditorInvoicePurchaseOrders
	End Function

#End Region

End Class
