' Maps the StocktakeWIPAffected table to cls_StocktakeWIPAffected entities with the same
' concatenated-SQL pattern. Inserts and updates here run through ExecSQL directly and make no
' transaction calls. When a GetSQL_ builder catches an exception, it returns an EXEC
' LogCriticalError call that names the failing method instead of an empty string, so the caller
' still receives a statement. The two GetStocktakeWIPAffected overloads build a SELECT from an ID
' or a caller clause and map its first row through Populate_StocktakeWIPAffected.
' RecordsExistForStocktake reports whether any row references a given stocktake.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsStocktakeWIPAffected

#Region "Constructors"
	Public Sub New()
	End Sub

	''' <summary>
	''' Reads row lRow of the first table into a new entity, mapping six columns by name, but only
	''' when the emptiness check returns False_. Not_Available_ also reports the connector's error;
	''' every other result returns the fresh entity unchanged. An exception partway through leaves
	''' the later fields at their initial values, and the Finally still returns the entity.
	''' </summary>
	Public Overloads Shared Function Populate_StocktakeWIPAffected( _
										ByVal dtsDataset As DataSet, _
										ByVal typConnection As IConnectionVars, _
										Optional ByVal lRow As Long = 0) _
										As LANTAVIA.Entities.cls_StocktakeWIPAffected
		Dim typReturn As New LANTAVIA.Entities.cls_StocktakeWIPAffected
		Dim dtrDataRow As DataRow
		Dim tftTrueFalseTable As TrueFalseErrorType

		Try
			tftTrueFalseTable = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			Select Case tftTrueFalseTable
				Case TrueFalseErrorType.Not_Available_
					Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False_
					' Rows is indexed by Integer, so lRow is narrowed implicitly. A value outside
					' Integer range throws an overflow, which the catch reports.
					dtrDataRow = dtsDataset.Tables(0).Rows(lRow)
					With dtrDataRow
						typReturn.ID = .Item("ID")
						typReturn.StocktakeID = .Item("StocktakeID")
						typReturn.StocktakeLineID = .Item("StocktakeLineID")
						typReturn.BatchCardID = .Item("BatchCardID")
						typReturn.JobID = .Item("JobID")
						typReturn.AlterQty = .Item("AlterQty")
					End With
			End Select

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			Populate_StocktakeWIPAffected = typReturn
		End Try
	End Function

	''' <summary>
	''' Executes the UPDATE as a single ExecSQL call with no transaction handling of its own. A
	''' False result reports the connector's stored error and is returned as is.
	''' </summary>
	Public Shared Function UpdateStocktakeWIPAffected(ByVal typStocktakeWIPAffected As LANTAVIA.Entities.cls_StocktakeWIPAffected, _
									ByVal typConnection As IConnectionVars) _
									As Boolean
		Dim blnReturn As Boolean = False
		Dim strSQL As String = ""

		Try
			strSQL = GetSQL_Update_StocktakeWIPAffected(typStocktakeWIPAffected, typConnection)
			blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
			If blnReturn = False Then
				'error executing function 
				Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' Exit Try still runs the Finally, which returns the False already held.
				Exit Try
			End If


		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			UpdateStocktakeWIPAffected = blnReturn
		End Try
	End Function

	''' <summary>
	''' Same single-call pattern as UpdateStocktakeWIPAffected. Unlike InsertStocktakeProduct, it
	''' leaves the connector's stored error in place after reporting it.
	''' </summary>
	Public Shared Function InsertStocktakeWIPAffected(ByVal typStocktakeWIPAffected As LANTAVIA.Entities.cls_StocktakeWIPAffected, _
									ByVal typConnection As IConnectionVars) _
									As Boolean
		Dim blnReturn As Boolean = False
		Dim strSQL As String = ""

		Try
			strSQL = GetSQL_Insert_StocktakeWIPAffected(typStocktakeWIPAffected, typConnection)
			blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
			If blnReturn = False Then
				'error executing function 
				Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Exit Try
			End If

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			InsertStocktakeWIPAffected = blnReturn
		End Try
	End Function

	''' <summary>
	''' Writes all five data columns and leaves ID out. Values are concatenated unquoted, so each
	''' must render as a SQL number. Example: StocktakeID 5, StocktakeLineID 40, BatchCardID 3,
	''' JobID 9 and AlterQty -2 give VALUES ( 5, 40, 3, 9, -2 ).
	''' </summary>
	Public Overloads Shared Function GetSQL_Insert_StocktakeWIPAffected( _
										   ByVal typStocktakeWIPAffected As LANTAVIA.Entities.cls_StocktakeWIPAffected, _
										   ByVal typConnection As IConnectionVars) _
										   As String
		Dim strReturn As String = ""
		Dim typ As cls_StocktakeWIPAffected

		Try
			typ = typStocktakeWIPAffected
			strReturn = " INSERT INTO [StocktakeWIPAffected] "
			strReturn = strReturn & " ( "
			strReturn = strReturn & "  [StocktakeID] "
			strReturn = strReturn & ", [StocktakeLineID] "
			strReturn = strReturn & ", [BatchCardID] "
			strReturn = strReturn & ", [JobID] "
			strReturn = strReturn & ", [AlterQty] "
			strReturn = strReturn & " ) "
			strReturn = strReturn & " VALUES "
			strReturn = strReturn & " ( "
			strReturn = strReturn & "  " & typ.StocktakeID
			strReturn = strReturn & ", " & typ.StocktakeLineID
			strReturn = strReturn & ", " & typ.BatchCardID
			strReturn = strReturn & ", " & typ.JobID
			strReturn = strReturn & ", " & typ.AlterQty
			' No Escape for String or Bool
			strReturn = strReturn & " ) "
		Catch ex As Exception
			' Set before the handler is called, so the Finally returns a LogCriticalError call
			' carrying the method name even if the handler itself throws, rather than a partly
			' built INSERT.
			strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			GetSQL_Insert_StocktakeWIPAffected = strReturn
		End Try
	End Function

	''' <summary>
	''' Rewrites every data column of the row matching typ.ID. Example: ID 7 with AlterQty 4 ends
	''' the statement with [AlterQty] = 4 WHERE [ID] = 7.
	''' </summary>
	Public Overloads Shared Function GetSQL_Update_StocktakeWIPAffected( _
										   ByVal typStocktakeWIPAffected As LANTAVIA.Entities.cls_StocktakeWIPAffected, _
										   ByVal typConnection As IConnectionVars) _
										   As String
		Dim strReturn As String = ""
		Dim typ As cls_StocktakeWIPAffected

		Try
			typ = typStocktakeWIPAffected
			strReturn = " UPDATE [StocktakeWIPAffected] "
			strReturn = strReturn & " SET "
			strReturn = strReturn & "  [StocktakeID] = " & typ.StocktakeID
			strReturn = strReturn & ", [StocktakeLineID] = " & typ.StocktakeLineID
			strReturn = strReturn & ", [BatchCardID] = " & typ.BatchCardID
			strReturn = strReturn & ", [JobID] = " & typ.JobID
			strReturn = strReturn & ", [AlterQty] = " & typ.AlterQty
			' No Escape for String or Bool

			strReturn = strReturn & " WHERE "
			strReturn = strReturn & " [ID] "
			strReturn = strReturn & " = " & typ.ID
		Catch ex As Exception
			strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			GetSQL_Update_StocktakeWIPAffected = strReturn
		End Try
	End Function

	''' <summary>
	''' Deletes by ID alone; the other fields of the entity are ignored.
	''' </summary>
	Public Overloads Shared Function GetSQL_Delete_StocktakeWIPAffected( _
										   ByVal typStocktakeWIPAffected As LANTAVIA.Entities.cls_StocktakeWIPAffected, _
										   ByVal typConnection As IConnectionVars) _
										   As String
		Dim strReturn As String = ""

		Try
			strReturn = " DELETE [StocktakeWIPAffected] "
			strReturn = strReturn & " WHERE "
			strReturn = strReturn & " [ID] = " & typStocktakeWIPAffected.ID
		Catch ex As Exception
			strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			GetSQL_Delete_StocktakeWIPAffected = strReturn
		End Try
	End Function

	''' <summary>
	''' The column list must match the names Populate_StocktakeWIPAffected reads, so a column added
	''' to one needs adding to the other. sCondition is appended verbatim after FROM.
	''' </summary>
	Public Overloads Shared Function GetSQL_StocktakeWIPAffected( _
										 ByVal typConnection As IConnectionVars, _
										 Optional ByVal sCondition As String = "") _
										 As String
		Dim strReturn As String = ""

		Try
			strReturn = " SELECT "
			strReturn = strReturn & "  [ID] "
			strReturn = strReturn & ", [StocktakeID] "
			strReturn = strReturn & ", [StocktakeLineID] "
			strReturn = strReturn & ", [BatchCardID] "
			strReturn = strReturn & ", [JobID] "
			strReturn = strReturn & ", [AlterQty] "
			strReturn = strReturn & " FROM [StocktakeWIPAffected] "
			strReturn = strReturn & sCondition

		Catch ex As Exception
			strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			GetSQL_StocktakeWIPAffected = strReturn
		End Try
	End Function

	''' <summary>
	''' The String argument selects the other overload; passing a Long here would call this one
	''' again. That overload reads only row 0, so the result is the matching row, or a fresh entity
	''' when none matches.
	''' </summary>
	Public Overloads Shared Function GetStocktakeWIPAffected(ByVal lStocktakeWIPAffectedID As Long, _
									ByVal typConnection As IConnectionVars) _
									As LANTAVIA.Entities.cls_StocktakeWIPAffected
		Dim typStocktakeWIPAffected As New LANTAVIA.Entities.cls_StocktakeWIPAffected

		Try
			typStocktakeWIPAffected = clsStocktakeWIPAffected.GetStocktakeWIPAffected(" WHERE [ID] = " & lStocktakeWIPAffectedID, typConnection)

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			GetStocktakeWIPAffected = typStocktakeWIPAffected
		End Try
	End Function


	''' <summary>
	''' Populate is called with its default row index 0, so only the first row is mapped even when
	''' the clause matches several.
	''' </summary>
	Public Overloads Shared Function GetStocktakeWIPAffected(ByVal sSearchClause As String, _
									ByVal typConnection As IConnectionVars) _
									As LANTAVIA.Entities.cls_StocktakeWIPAffected
		Dim dtsDataset As DataSet
		Dim typStocktakeWIPAffected As New LANTAVIA.Entities.cls_StocktakeWIPAffected
		Dim strSQL As String

		Try
			'Create SQL
			strSQL = GetSQL_StocktakeWIPAffected(typConnection, sSearchClause)
			'Get database record containing data dataset 
			dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
			'Fill Search class with record data
			typStocktakeWIPAffected = Populate_StocktakeWIPAffected(dtsDataset, typConnection)

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			GetStocktakeWIPAffected = typStocktakeWIPAffected
		End Try
	End Function

	''' <summary>
	''' TOP 1 limits the query to one ID, since only existence matters. An emptiness check of False_
	''' means a row came back, giving True. An empty result and a failed query both give False, so
	''' False alone does not show whether the check ran.
	''' </summary>
	Public Shared Function RecordsExistForStocktake(ByVal lStocktakeID As Long, ByVal typConnection As IConnectionVars) As Boolean
		Dim dtsDataset As DataSet
		Dim strSQL As String

		Try
			'Create SQL
			strSQL = "SELECT TOP 1 ID FROM StocktakeWIPAffected WHERE StocktakeID = " & lStocktakeID

			'Get database record containing data dataset 
			dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Not_Available_
					Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case TrueFalseErrorType.False_
					Return True
				Case TrueFalseErrorType.True_
					Return False
			End Select

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		' Reached after a caught exception, or when the check returns a value none of the cases
		' handles.
		Return False

	End Function

#End Region
End Class
