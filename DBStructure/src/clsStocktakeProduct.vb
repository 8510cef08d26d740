' Maps the StocktakeProduct table to and from cls_StocktakeProduct entities by concatenating SQL
' text and passing it to the connector held in an IConnectionVars. The GetSQL_ builders produce
' INSERT, UPDATE, DELETE and SELECT statements. InsertStocktakeProduct and UpdateStocktakeProduct
' each wrap one statement in their own begin/execute/commit sequence, rolling back and reporting
' on failure. GetStocktakeProducts loads a stocktake's ProductSelections from the linked rows, and
' SaveStocktakeProducts writes that list back as one insert per product. Errors go to
' chlHandler.Err_Handler, and the methods return a default value instead of throwing.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsStocktakeProduct

#Region "Constructors"
	Public Sub New()
	End Sub

	''' <summary>
	''' Copies row iRow of the first table into a new entity, but only when the emptiness check
	''' returns False_. Not_Available_ reports the connector's stored error, and any other result
	''' returns the fresh entity untouched. An iRow past the last row throws inside Rows(iRow); the
	''' catch reports it and the Finally still returns the fresh entity.
	''' </summary>
	Public Overloads Shared Function Populate_StocktakeProduct( _
										ByVal dtsDataset As DataSet, _
										ByVal typConnection As IConnectionVars, _
										Optional ByVal iRow As Integer = 0) _
										As LANTAVIA.Entities.cls_StocktakeProduct
		Dim typReturn As New LANTAVIA.Entities.cls_StocktakeProduct
		Dim dtrDataRow As DataRow
		Dim tftTrueFalseTable As TrueFalseErrorType

		Try
			tftTrueFalseTable = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			Select Case tftTrueFalseTable
				Case TrueFalseErrorType.Not_Available_
					Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False_
					dtrDataRow = dtsDataset.Tables(0).Rows(iRow)
					With dtrDataRow
						' Each column is converted late-bound from Object. If one conversion
						' throws, the catch reports it and the fields after it keep their initial
						' values.
						typReturn.ID = .Item("ID")
						typReturn.StocktakeID = .Item("StocktakeID")
						typReturn.ProductID = .Item("ProductID")
					End With
			End Select

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			' Assigning in Finally makes typReturn the result on every path, including after a
			' caught exception.
			Populate_StocktakeProduct = typReturn
		End Try
	End Function

	''' <summary>
	''' Runs the UPDATE inside its own transaction and commits only if execution succeeded. It
	''' returns True only when both the execute and the commit return True.
	''' </summary>
	Public Shared Function UpdateStocktakeProduct(ByVal typStocktakeProduct As LANTAVIA.Entities.cls_StocktakeProduct, _
									ByVal typConnection As IConnectionVars) _
									As Boolean
		Dim blnReturn As Boolean = False
		Dim strSQL As String = ""

		Try
			typConnection.dbcConnector.BeginTransaction()
			strSQL = GetSQL_Update_StocktakeProduct(typStocktakeProduct, typConnection)
			blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
			If blnReturn = True Then
				blnReturn = typConnection.dbcConnector.CommitTransaction()
			End If

			' This one check covers a failed execute and a failed commit, since blnReturn holds
			' the result of whichever ran last.
			If blnReturn = False Then
				'error executing function 
				typConnection.dbcConnector.RollbackTransaction()
				Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			' An exception after BeginTransaction also rolls back before it is reported.
			typConnection.dbcConnector.RollbackTransaction()
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			UpdateStocktakeProduct = blnReturn
		End Try
	End Function

	''' <summary>
	''' Follows the same begin/execute/commit/rollback sequence as UpdateStocktakeProduct, but for
	''' the INSERT. Unlike the update, it clears the connector's stored error after reporting it, so
	''' a later GetErrorException call does not return this failure.
	''' </summary>
	Public Shared Function InsertStocktakeProduct(ByVal typStocktakeProduct As LANTAVIA.Entities.cls_StocktakeProduct, _
									ByVal typConnection As IConnectionVars) _
									As Boolean
		Dim blnReturn As Boolean = False
		Dim strSQL As String = ""


		Try
			typConnection.dbcConnector.BeginTransaction()
			strSQL = GetSQL_Insert_StocktakeProduct(typStocktakeProduct, typConnection)
			blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
			If blnReturn = True Then
				blnReturn = typConnection.dbcConnector.CommitTransaction()
			End If

			If blnReturn = False Then
				'error executing function 
				typConnection.dbcConnector.RollbackTransaction()
				Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		Finally
			InsertStocktakeProduct = blnReturn
		End Try
	End Function

	''' <summary>
	''' Writes only StocktakeID and ProductID; ID is not part of the column list. Values go in
	''' unquoted, so both must format as numeric literals. Example, spacing aside: StocktakeID 5 and
	''' ProductID 12 give INSERT INTO [StocktakeProduct] ( [StocktakeID], [ProductID] ) VALUES ( 5,
	''' 12 ).
	''' </summary>
	Public Overloads Shared Function GetSQL_Insert_StocktakeProduct( _
										   ByVal typStocktakeProduct As LANTAVIA.Entities.cls_StocktakeProduct, _
										   ByVal typConnection As IConnectionVars) _
										   As String
		Dim strReturn As String = ""
		Dim typ As cls_StocktakeProduct

		Try
			typ = typStocktakeProduct
			strReturn = " INSERT INTO [StocktakeProduct] "
			strReturn = strReturn & " ( "
			strReturn = strReturn & "  [StocktakeID] "
			strReturn = strReturn & ", [ProductID] "
			strReturn = strReturn & " ) "
			strReturn = strReturn & " VALUES "
			strReturn = strReturn & " ( "
			strReturn = strReturn & "  " & typ.StocktakeID
			strReturn = strReturn & ", " & typ.ProductID
			' No Escape for String or Bool
			strReturn = strReturn & " ) "
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			' On failure the caller receives an empty string, and that is what Insert or Save then
			' hands to ExecTransaction.
			strReturn = ""
		Finally
			GetSQL_Insert_StocktakeProduct = strReturn
		End Try
	End Function

	''' <summary>
	''' Overwrites both columns of the row matching typ.ID. Example: ID 7, StocktakeID 5 and
	''' ProductID 12 give UPDATE [StocktakeProduct] SET [StocktakeID] = 5, [ProductID] = 12 WHERE
	''' [ID] = 7.
	''' </summary>
	Public Overloads Shared Function GetSQL_Update_StocktakeProduct( _
										   ByVal typStocktakeProduct As LANTAVIA.Entities.cls_StocktakeProduct, _
										   ByVal typConnection As IConnectionVars) _
										   As String
		Dim strReturn As String = ""
		Dim typ As cls_StocktakeProduct

		Try
			typ = typStocktakeProduct
			strReturn = " UPDATE [StocktakeProduct] "
			strReturn = strReturn & " SET "
			strReturn = strReturn & "  [StocktakeID] = " & typ.StocktakeID
			strReturn = strReturn & ", [ProductID] = " & typ.ProductID
			' No Escape for String or Bool

			strReturn = strReturn & " WHERE "
			strReturn = strReturn & " [ID] "
			strReturn = strReturn & " = " & typ.ID
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			strReturn = ""
		Finally
			GetSQL_Update_StocktakeProduct = strReturn
		End Try
	End Function

	''' <summary>
	''' Targets one row by ID, and reads only the entity's ID.
	''' </summary>
	Public Overloads Shared Function GetSQL_Delete_StocktakeProduct( _
										   ByVal typStocktakeProduct As LANTAVIA.Entities.cls_StocktakeProduct, _
										   ByVal typConnection As IConnectionVars) _
										   As String
		Dim strReturn As String = ""

		Try
			strReturn = " DELETE [StocktakeProduct] "
			strReturn = strReturn & " WHERE "
			strReturn = strReturn & " [ID] = " & typStocktakeProduct.ID
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			strReturn = ""
		Finally
			GetSQL_Delete_StocktakeProduct = strReturn
		End Try
	End Function

	''' <summary>
	''' sCondition is appended directly after FROM, so callers supply the whole clause including
	''' WHERE, as GetStocktakeProducts does. The default empty string selects every row.
	''' </summary>
	Public Overloads Shared Function GetSQL_StocktakeProduct( _
										 ByVal typConnection As IConnectionVars, _
										 Optional ByVal sCondition As String = "") _
										 As String
		Dim strReturn As String = ""

		Try
			strReturn = " SELECT "
			strReturn = strReturn & "  [ID] "
			strReturn = strReturn & ", [StocktakeID] "
			strReturn = strReturn & ", [ProductID] "
			strReturn = strReturn & " FROM [StocktakeProduct] "
			strReturn = strReturn & sCondition

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			strReturn = ""
		Finally
			GetSQL_StocktakeProduct = strReturn
		End Try
	End Function


	''' <summary>
	''' Adds the ProductID of each row linked to the stocktake onto the existing ProductSelections;
	''' nothing here clears the list first. An empty result adds nothing. Not_Available_ reports the
	''' error and leaves the list as it was.
	''' </summary>
	Public Overloads Shared Sub GetStocktakeProducts(ByVal typStocktake As LANTAVIA.Entities.cls_Stocktake, _
									ByVal typConnection As IConnectionVars)
		Dim dtsDataset As DataSet
		Dim dtrRow As DataRow
		Dim strSQL As String
		Dim tftTrueFalse As TrueFalseErrorType

		Try

			'Create SQL
			strSQL = GetSQL_StocktakeProduct(typConnection, "WHERE StocktakeID = " & typStocktake.ID)
			'Get database record containing data dataset 
			dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
			tftTrueFalse = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			'Fill Search class with record data
			Select Case tftTrueFalse
				Case TrueFalseErrorType.Not_Available_
					Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					' Leaves the Try at once so no rows are read after a failed query.
					Exit Try
				Case TrueFalseErrorType.False_

					For Each dtrRow In dtsDataset.Tables(0).Rows

						typStocktake.ProductSelections.Add(dtrRow.Item("ProductID"))

					Next dtrRow
			End Select

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Inserts one row per entry in ProductSelections through ExecTransaction, but it never begins,
	''' commits or rolls back itself. The caller must open the transaction and then commit or roll
	''' back according to the result. An empty list returns True without running any SQL, and
	''' existing rows are not removed here.
	''' </summary>
	Public Overloads Shared Function SaveStocktakeProducts(ByVal typStocktake As LANTAVIA.Entities.cls_Stocktake, _
																ByVal typConnection As IConnectionVars) As Boolean
		Dim strSQL As String

		Try
			strSQL = ""

			For Each lProduct As Long In typStocktake.ProductSelections
				' A temporary entity carries the stocktake ID and product ID into the shared
				' INSERT builder.
				strSQL = GetSQL_Insert_StocktakeProduct(New LANTAVIA.Entities.cls_StocktakeProduct With {.StocktakeID = typStocktake.ID, .ProductID = lProduct}, typConnection)
				If typConnection.dbcConnector.ExecTransaction(strSQL) = False Then
					' Stops at the first failed insert, so products later in the list are not
					' attempted.
					Return False
				End If
			Next

			Return True

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		' Reached only after an exception has been caught and reported.
		Return False

	End Function

#End Region
End Class
