' Maps rows of the WMS_StockValuation table onto cls_WMS_StockValuation objects and builds the SQL
' text to insert, update, delete and select those rows. The two GetWMS_StockValuation overloads
' chain together: the ID version builds a WHERE clause, and the clause version builds the SELECT,
' fetches a DataSet through typConnection.dbcConnector and hands it to
' Populate_WMS_StockValuation. No method rethrows an exception. Errors go to
' typConnection.chlHandler.Err_Handler, and the caller still gets an object or a string back.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Partial Public Class clsStockValuation

#Region " Generated Functions "
''' <summary>
''' Reads the row at zero-based index lRow of the first table into a new object. When the dataset
''' has no rows, the object comes back with every field at its default value.
''' </summary>
Public Shared Function Populate_WMS_StockValuation(dtsDataset As System.Data.DataSet, _
	typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_StockValuation

	Dim typWMS_StockValuation As New cls_WMS_StockValuation
	Dim rowData As System.Data.DataRow
	Dim tsErrorState As TrueFalseErrorType

	Try
		' Check for no records
		tsErrorState = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
		' DatasetIsEmpty returns three states. Error_State means the check itself failed and is
		' reported below. False_Value means there are rows to read. True_Value skips population
		' entirely.
		If tsErrorState <> TrueFalseErrorType.Error_State Then
			If tsErrorState = TrueFalseErrorType.False_Value Then

				' CInt narrows lRow, so an index beyond Integer range, or past the last row,
				' throws and lands in the Catch below.
				rowData = dtsDataset.Tables(0).Rows(CInt(lRow))

				' ID 
				typWMS_StockValuation.ID = CLng(rowData("ID"))

				' ValuationDate 
				If Not IsDBNull(rowData("ValuationDate")) Then
					' The nullable date columns are copied only when present, so a NULL leaves the
					' object's default date in place. The ID-type columns have no DBNull check, so
					' a NULL in any of them throws an InvalidCastException and leaves the object
					' partly filled.
					typWMS_StockValuation.ValuationDate = CDate(rowData("ValuationDate"))
				End If

				' WarehouseID 
				typWMS_StockValuation.WarehouseID = CLng(rowData("WarehouseID"))

				' Lastupdated 
				If Not IsDBNull(rowData("Lastupdated")) Then
					typWMS_StockValuation.Lastupdated = CDate(rowData("Lastupdated"))
				End If

				' UpdatedByID 
				typWMS_StockValuation.UpdatedByID = CLng(rowData("UpdatedByID"))

				' PrincipalID 
				typWMS_StockValuation.PrincipalID = CLng(rowData("PrincipalID"))

				' StocktakeID 
				typWMS_StockValuation.StocktakeID = CLng(rowData("StocktakeID"))

				' ExportedFlag 
				typWMS_StockValuation.ExportedFlag = CType(CInt(rowData("ExportedFlag")), YesNoType)

				' The enum is built from the integer column value. The reverse cast in the insert
				' and update builders writes it back as an integer.
				rowData = Nothing
			End If

		Else
			' Uses the exception held by the connector, because a failed emptiness check raises
			' nothing here to catch.
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
				typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
		End If

	Catch ex As System.Exception
		' Log the error 
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
	End Try

	' A new object is created up front, so the return is non-Nothing on every path shown,
	' including on error.
	Return typWMS_StockValuation
End Function

''' <summary>
''' ID is left out of the column list; GenerateStockValuation reads it back afterwards with
''' Identity(). Numbers are joined into the text by VB's &amp; conversion, and the date goes through
''' Date2SQL.
''' </summary>
Public Shared Function GetSQL_Insert_WMS_StockValuation(typWMS_StockValuation As cls_WMS_StockValuation, typConnection As IConnectionVars) As String

	Dim sSQL As String = ""

	Try
		With typWMS_StockValuation
			sSQL = " INSERT INTO [WMS_StockValuation] "
			sSQL = sSQL & " ( "
			sSQL = sSQL & "  [ValuationDate] "
			sSQL = sSQL & ", [WarehouseID] "
			sSQL = sSQL & ", [Lastupdated] "
			sSQL = sSQL & ", [UpdatedByID] "
			sSQL = sSQL & ", [PrincipalID] "
			sSQL = sSQL & ", [StocktakeID] "
			sSQL = sSQL & ", [ExportedFlag] "
			sSQL = sSQL & " ) "
			sSQL = sSQL & " VALUES "
			sSQL = sSQL & " ( "
			sSQL = sSQL & "  " & typConnection.dbcConnector.Date2SQL(.ValuationDate)
			sSQL = sSQL & ", " & .WarehouseID
			' Lastupdated takes the database server's clock from getdate(), so any value set on
			' the object beforehand is not written.
			sSQL = sSQL & ", getdate() "
			sSQL = sSQL & ", " & .UpdatedByID
			sSQL = sSQL & ", " & .PrincipalID
			sSQL = sSQL & ", " & .StocktakeID
			sSQL = sSQL & ", " & CType(.ExportedFlag, Integer)
			sSQL = sSQL & " ) "
		End With

	Catch ex As System.Exception
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
	End Try

	Return sSQL
End Function

''' <summary>
''' Rewrites every column except ID for the row whose ID matches the object's ID, and sets
''' Lastupdated to server time.
''' </summary>
Public Shared Function GetSQL_Update_WMS_StockValuation(typWMS_StockValuation As cls_WMS_StockValuation, typConnection As IConnectionVars) As String

	Dim sSQL As String = ""

	Try
		With typWMS_StockValuation
			sSQL = " UPDATE [WMS_StockValuation] "
			sSQL = sSQL & " SET "
			sSQL = sSQL & "  [ValuationDate] = " & typConnection.dbcConnector.Date2SQL(.ValuationDate)
			sSQL = sSQL & ", [WarehouseID] = " & .WarehouseID
			sSQL = sSQL & ", [Lastupdated] = getdate() "
			sSQL = sSQL & ", [UpdatedByID] = " & .UpdatedByID
			sSQL = sSQL & ", [PrincipalID] = " & .PrincipalID
			sSQL = sSQL & ", [StocktakeID] = " & .StocktakeID
			sSQL = sSQL & ", [ExportedFlag] = " & CType(.ExportedFlag, Integer)
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] "
			sSQL = sSQL & " = "
			sSQL = sSQL & .ID
		End With

	Catch ex As System.Exception
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
	End Try

	Return sSQL
End Function

Public Shared Function GetSQL_Delete_WMS_StockValuation(typWMS_StockValuation As cls_WMS_StockValuation, typConnection As IConnectionVars) As String

	Dim sSQL As String = ""

	Try
		' T-SQL accepts DELETE without FROM, and the row is matched on ID only.
		sSQL = " DELETE [WMS_StockValuation] "
		sSQL = sSQL & " WHERE "
		sSQL = sSQL & " [ID] = " & typWMS_StockValuation.ID

	Catch ex As System.Exception
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
	End Try

	Return sSQL
End Function

''' <summary>
''' sCondition is appended directly after the FROM clause, so it must bring its own leading space
''' and keyword, as " WHERE ..." does. The default empty string selects every row.
''' </summary>
Public Shared Function GetSQL_WMS_StockValuation(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

	Dim sSQL As String = ""

	Try
		sSQL = " SELECT "
		sSQL = sSQL & "  [ID] "
		sSQL = sSQL & ", [ValuationDate] "
		sSQL = sSQL & ", [WarehouseID] "
		sSQL = sSQL & ", [Lastupdated] "
		sSQL = sSQL & ", [UpdatedByID] "
		sSQL = sSQL & ", [PrincipalID] "
		sSQL = sSQL & ", [StocktakeID] "
		sSQL = sSQL & ", [ExportedFlag] "
		sSQL = sSQL & " FROM [WMS_StockValuation] "
		sSQL = sSQL & sCondition

	Catch ex As System.Exception
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
	End Try

	Return sSQL
End Function

''' <summary>
''' For example, ID 42 becomes the clause " WHERE [ID] = 42", which is passed to the string
''' overload.
''' </summary>
Public Shared Function GetWMS_StockValuation(lWMS_StockValuationID As Long, typConnection As IConnectionVars) As cls_WMS_StockValuation

	Dim typWMS_StockValuation As New cls_WMS_StockValuation

	Try
		typWMS_StockValuation = GetWMS_StockValuation(" WHERE [ID] = " & lWMS_StockValuationID, typConnection)

	Catch ex As System.Exception
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
	End Try

	Return typWMS_StockValuation
End Function

Public Shared Function GetWMS_StockValuation(sSearchClause As String, typConnection As IConnectionVars) As cls_WMS_StockValuation

	Dim typWMS_StockValuation As New cls_WMS_StockValuation

	Try
		Dim sSQL As String = ""

		' Only row 0 is populated, so when the clause matches several rows, only the first row the
		' database returns is used.
		sSQL = GetSQL_WMS_StockValuation(typConnection, sSearchClause)
		typWMS_StockValuation = Populate_WMS_StockValuation(typConnection.dbcConnector.GetDataSet(sSQL),
			typConnection, 0)

	Catch ex As System.Exception
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
	End Try

	Return typWMS_StockValuation
End Function
#End Region
End Class
