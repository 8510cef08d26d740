' Maps rows of the WMS_RecentOrderedProd table, each pairing a ProductID with a WarehouseID, to
' and from cls_WMS_RecentOrderedProd entities through Shared methods that keep no state. The
' GetSQL_ functions build SQL text, which is passed to dbcConnector.ExecSQL or GetDataSet, and
' Populate_WMS_RecentOrderedProd turns a DataSet row into an entity. GetRecentlyOrderedProducts
' reads all rows of one warehouse into a list, and DeleteProducts removes a chosen set of products
' from one warehouse in a single statement. Errors go to chlHandler.Err_Handler, and the methods
' return defaults instead of throwing.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsRecentOrderedProd
#Region "Populate Methods"

	''' <summary>
	''' Fills a new entity from row lRow of the first table, reading the row only when
	''' DatasetIsEmpty answers False. On True the entity keeps its default values, and on
	''' ErrorOccurred the connector's error is reported, so the entity alone does not show whether a
	''' row was found.
	''' </summary>
	Public Shared Function Populate_WMS_RecentOrderedProd(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_RecentOrderedProd
		Dim typWMS_RecentOrderedProd As New cls_WMS_RecentOrderedProd
		Dim dtrRow As DataRow
		Dim typReply As TrueFalseErrorType
		Try
			typReply = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If Not typReply = TrueFalseErrorType.ErrorOccurred Then
				If typReply = TrueFalseErrorType.False Then
					' GetRecentlyOrderedProducts passes each row index in turn. An index at or
					' past the row count throws into the Catch.
					dtrRow = dtsDataset.Tables(0).Rows(lRow)
					typWMS_RecentOrderedProd.ID = dtrRow("ID")
					typWMS_RecentOrderedProd.ProductID = dtrRow("ProductID")
					typWMS_RecentOrderedProd.WarehouseID = dtrRow("WarehouseID")
					dtrRow = Nothing
				End If
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch oExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return typWMS_RecentOrderedProd
	End Function

#End Region

#Region "Update Methods"

	''' <summary>
	''' Rewrites ProductID and WarehouseID on the row with the entity's ID. A False from ExecSQL is
	''' reported through Err_Handler before it is returned.
	''' </summary>
	Public Shared Function UpdateWMS_RecentOrderedProd(ByVal typWMS_RecentOrderedProd As cls_WMS_RecentOrderedProd, ByVal typConnection As IConnectionVars) As Boolean
		Dim bRetValue As Boolean = False
		Dim strSQL As String
		Try
			strSQL = ""
			strSQL = GetSQL_Update_WMS_RecentOrderedProd(typWMS_RecentOrderedProd, typConnection)
			bRetValue = typConnection.dbcConnector.ExecSQL(strSQL)
			If bRetValue = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch oExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return bRetValue
	End Function

#End Region

#Region "Insert Methods"

	''' <summary>
	''' Inserts ProductID and WarehouseID only; the entity's ID is left out of the statement and is
	''' not refreshed afterwards.
	''' </summary>
	Public Shared Function InsertWMS_RecentOrderedProd(ByVal typWMS_RecentOrderedProd As cls_WMS_RecentOrderedProd, ByVal typConnection As IConnectionVars) As Boolean
		Dim bRetValue As Boolean = False
		Dim strSQL As String
		Try
			strSQL = ""
			strSQL = GetSQL_Insert_WMS_RecentOrderedProd(typWMS_RecentOrderedProd, typConnection)
			bRetValue = typConnection.dbcConnector.ExecSQL(strSQL)
			If bRetValue = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch oExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return bRetValue

	End Function

#End Region

#Region "SQL Generation Methods"

	''' <summary>
	''' Both values are joined in unquoted, as numbers. ProductID 3 and WarehouseID 2 give INSERT
	''' INTO [WMS_RecentOrderedProd] ( [ProductID] , [WarehouseID] ) VALUES ( 3, 2 ).
	''' </summary>
	Public Shared Function GetSQL_Insert_WMS_RecentOrderedProd(ByVal typWMS_RecentOrderedProd As cls_WMS_RecentOrderedProd, ByVal typConnection As IConnectionVars) As String
		Dim strRetValue As String = ""
		Try

			With typWMS_RecentOrderedProd
				strRetValue = " INSERT INTO [WMS_RecentOrderedProd] "
				strRetValue = strRetValue & " ( "
				strRetValue = strRetValue & "  [ProductID] "
				strRetValue = strRetValue & ", [WarehouseID] "
				strRetValue = strRetValue & " ) "
				strRetValue = strRetValue & " VALUES "
				strRetValue = strRetValue & " ( "
				strRetValue = strRetValue & "  " & .ProductID
				strRetValue = strRetValue & ", " & .WarehouseID
				strRetValue = strRetValue & " ) "
			End With

		Catch oExcept As Exception
			' The fallback text is a LogCriticalError call naming this method, which the insert
			' wrapper then runs through ExecSQL.
			strRetValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return strRetValue

	End Function

	''' <summary>
	''' Keys the UPDATE on the entity's ID, so ID 15 ends the statement with WHERE [ID] = 15, and an
	''' ID that is not in the table changes no row.
	''' </summary>
	Public Shared Function GetSQL_Update_WMS_RecentOrderedProd(ByVal typWMS_RecentOrderedProd As cls_WMS_RecentOrderedProd, ByVal typConnection As IConnectionVars) As String
		Dim strRetValue As String = ""
		Try

			With typWMS_RecentOrderedProd
				strRetValue = " UPDATE [WMS_RecentOrderedProd] "
				strRetValue = strRetValue & " SET "
				strRetValue = strRetValue & "  [ProductID] = " & .ProductID
				strRetValue = strRetValue & ", [WarehouseID] = " & .WarehouseID
				strRetValue = strRetValue & " WHERE "
				strRetValue = strRetValue & " [ID] "
				strRetValue = strRetValue & " = "
				strRetValue = strRetValue & .ID
			End With

		Catch oExcept As Exception
			strRetValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return strRetValue

	End Function

	Public Shared Function GetSQL_Delete_WMS_RecentOrderedProd(ByVal typWMS_RecentOrderedProd As cls_WMS_RecentOrderedProd, ByVal typConnection As IConnectionVars) As String
		Dim strRetValue As String = ""
		Try
			strRetValue = " DELETE [WMS_RecentOrderedProd] "
			strRetValue = strRetValue & " WHERE "
			strRetValue = strRetValue & " [ID] = " & typWMS_RecentOrderedProd.ID
		Catch oExcept As Exception
			strRetValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return strRetValue
	End Function

	''' <summary>
	''' sCondition is appended right after the FROM clause and must bring its own WHERE keyword. An
	''' empty string returns every row.
	''' </summary>
	Public Shared Function GetSQL_WMS_RecentOrderedProd(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim strRetValue As String = ""
		Try
			strRetValue = " SELECT "
			strRetValue = strRetValue & "  [ID] "
			strRetValue = strRetValue & ", [ProductID] "
			strRetValue = strRetValue & ", [WarehouseID] "
			strRetValue = strRetValue & " FROM [WMS_RecentOrderedProd] "
			strRetValue = strRetValue & sCondition
		Catch oExcept As Exception
			strRetValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return strRetValue
	End Function

#End Region

#Region "Search Procedures"

	''' <summary>
	''' Wraps the ID in WHERE [ID] = n and delegates to the string overload, which reads only row 0
	''' of the result.
	''' </summary>
	Public Shared Function GetWMS_RecentOrderedProd(ByVal lWMS_RecentOrderedProdID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_RecentOrderedProd
		Dim typWMS_RecentOrderedProd As New cls_WMS_RecentOrderedProd
		Try
			typWMS_RecentOrderedProd = GetWMS_RecentOrderedProd(" WHERE [ID] = " & lWMS_RecentOrderedProdID, typConnection)

		Catch oExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return typWMS_RecentOrderedProd
	End Function

	Public Shared Function GetWMS_RecentOrderedProd(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WMS_RecentOrderedProd
		Dim typWMS_RecentOrderedProd As New cls_WMS_RecentOrderedProd
		Dim strSQL As String
		Try
			strSQL = ""
			strSQL = GetSQL_WMS_RecentOrderedProd(typConnection, sSearchClause)
			typWMS_RecentOrderedProd = Populate_WMS_RecentOrderedProd(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

		Catch oExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return typWMS_RecentOrderedProd
	End Function

#End Region

#Region "Recently Ordered Products"

	''' <summary>
	''' Builds one entity per row of the chosen warehouse, in the order the query returns them. Each
	''' Populate call checks the DataSet again and copies the row at Counter. On ErrorOccurred
	''' nothing is added, and if an exception stops the loop, entities added before it stay in the
	''' returned list.
	''' </summary>
	Public Shared Function GetRecentlyOrderedProducts(ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_RecentOrderedProd)
		Dim lstRetValue As New List(Of cls_WMS_RecentOrderedProd)
		Dim dtsDataSet As DataSet
		Dim strSQL As String
		Try

			strSQL = ""
			' The condition has no leading space, which works because the SELECT text already ends
			' with a space after the table name.
			strSQL = GetSQL_WMS_RecentOrderedProd(typConnection, "WHERE WarehouseID = " & lWarehouseID)
			dtsDataSet = typConnection.dbcConnector.GetDataSet(strSQL)

			If typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet) = TrueFalseErrorType.ErrorOccurred Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			Else
				For Counter As Integer = 0 To dtsDataSet.Tables(0).Rows.Count - 1
					lstRetValue.Add(Populate_WMS_RecentOrderedProd(dtsDataSet, typConnection, Counter))
				Next Counter
			End If
		Catch oExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return lstRetValue
	End Function

	''' <summary>
	''' Deletes the given products for one warehouse only. Products 3 and 8 in warehouse 2 give
	''' DELETE FROM WMS_RecentOrderedProd WHERE WarehouseID = 2 AND ProductID IN(3, 8). Unlike the
	''' other writers, a False from ExecSQL is returned without calling Err_Handler. bRetValue stays
	''' False after any exception, including the one a Nothing list raises at Count.
	''' </summary>
	Public Shared Function DeleteProducts(ByVal lstProducts As List(Of Long), ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars) As Boolean
		Dim bRetValue As Boolean
		Dim strSQL As String
		Try

			strSQL = ""

			' An empty list returns True before any SQL is built, since IN() with no values is not
			' valid SQL and there is nothing to delete.
			If lstProducts.Count = 0 Then
				Return True
			End If

			Dim bFirstProduct As Boolean = True

			strSQL = "DELETE FROM WMS_RecentOrderedProd WHERE WarehouseID = " & lWarehouseID & " AND ProductID IN("
			For Each lProductID As Long In lstProducts
				' The flag puts a comma before every ID except the first, so the list has no
				' leading or trailing separator.
				If Not bFirstProduct Then
					strSQL = strSQL & ", "
				End If
				strSQL = strSQL & lProductID
				bFirstProduct = False
			Next
			strSQL = strSQL & ")"

			bRetValue = typConnection.dbcConnector.ExecSQL(strSQL)
		Catch oExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
		End Try
		Return bRetValue
	End Function

#End Region

End Class
