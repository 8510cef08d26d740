' Maps rows of the TillRegisterFloat table to cls_TillRegisterFloat objects and builds the SQL
' text used to read and write them. Reads go from GetTillRegisterFloat or GetTillRegisterFloatList
' to GetSQL_TillRegisterFloat, then to the connector's GetDataSet, and the result is handed to
' Populate_TillRegisterFloatList. Inserts and updates build their statement and run it inside a
' transaction on the shared dbcConnector held by typConnection, then commit or roll it back.
' Failures are reported through chlHandler.Err_Handler rather than thrown, so callers get a
' default value (False, an empty list, an empty object or a logging statement) instead of an
' exception.
Option Explicit On
Option Infer On
Option Strict On

Imports System
Imports System.Reflection

Imports CentralHandlerLibrary
Imports DBConnector

Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsTillRegisterFloat

	''' <summary>
	''' Reads only the first table of the dataset. DatasetIsEmpty has three outcomes: when it
	''' reports data, each row becomes one object; when it reports empty, an empty list is returned;
	''' on Error, the connector's stored exception is reported and the list is also empty. If a row
	''' throws during conversion, the loop stops and the rows already added are still returned.
	''' </summary>
	Public Shared Function Populate_TillRegisterFloatList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_TillRegisterFloat)
		Dim cTillRegisterFloats As New List(Of cls_TillRegisterFloat)
		Dim drRow As DataRow
		Dim typTillRegisterFloat As cls_TillRegisterFloat

		Try

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					For Each drRow In dtsDataset.Tables(0).Rows
						typTillRegisterFloat = New cls_TillRegisterFloat
						typTillRegisterFloat.ID = CLng(drRow("ID"))
						typTillRegisterFloat.TillRegisterID = CLng(drRow("TillRegisterID"))
						typTillRegisterFloat.PaymentMethodID = CLng(drRow("PaymentMethodID"))
						typTillRegisterFloat.DenominationID = CLng(drRow("DenominationID"))
						' The stored column value is converted straight to the YesNoType enum, so
						' the column must hold one of that enum's underlying values.
						typTillRegisterFloat.IsClosingBalance = CType(drRow("IsClosingBalance"), YesNoType)
						typTillRegisterFloat.Quantity = CLng(drRow("Quantity"))
						' LastUpdated is the only column checked for DBNull; a null there leaves
						' the object's default date. A null in any other column fails its
						' conversion and ends the loop through the Catch.
						If Not IsDBNull(drRow("LastUpdated")) Then typTillRegisterFloat.LastUpdated = CDate(drRow("LastUpdated"))
						typTillRegisterFloat.UpdatedBy = CLng(drRow("UpdatedBy"))
						typTillRegisterFloat.ApprovedBy = CLng(drRow("ApprovedBy"))
						typTillRegisterFloat.Amount = CDec(drRow("Amount"))
						typTillRegisterFloat.Reference = CStr(drRow("Reference"))
						cTillRegisterFloats.Add(typTillRegisterFloat)
						drRow = Nothing
					Next
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return cTillRegisterFloats

	End Function

	''' <summary>
	''' Returns True only when both the execute and the commit succeed, because the commit result
	''' overwrites the execute result.
	''' </summary>
	Public Shared Function UpdateTillRegisterFloat(ByVal typTillRegisterFloat As cls_TillRegisterFloat, ByVal typConnection As IConnectionVars) As Boolean
		UpdateTillRegisterFloat = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()

			' If the builder failed, sSQL is the EXEC LogCriticalError statement, and that
			' statement is what runs inside the transaction.
			sSQL = GetSQL_Update_TillRegisterFloat(typTillRegisterFloat, typConnection)
			UpdateTillRegisterFloat = typConnection.dbcConnector.ExecTransaction(sSQL)

			If UpdateTillRegisterFloat Then
				' Ok
				UpdateTillRegisterFloat = typConnection.dbcConnector.CommitTransaction
			End If

			' Covers both a failed execute and a failed commit: the transaction is rolled back and
			' the connector's own stored error is reported.
			If Not UpdateTillRegisterFloat Then
				' Not Ok
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			' An exception also rolls back, so no transaction is left open on the shared
			' connector.
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Same begin, execute, commit or roll back sequence as the update, with a True result only
	''' when both steps succeed.
	''' </summary>
	Public Shared Function InsertTillRegisterFloat(ByVal typTillRegisterFloat As cls_TillRegisterFloat, ByVal typConnection As IConnectionVars) As Boolean
		InsertTillRegisterFloat = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Insert_TillRegisterFloat(typTillRegisterFloat, typConnection)
			InsertTillRegisterFloat = typConnection.dbcConnector.ExecTransaction(sSQL)

			If InsertTillRegisterFloat Then
				' Ok
				InsertTillRegisterFloat = typConnection.dbcConnector.CommitTransaction
			End If

			If Not InsertTillRegisterFloat Then
				' Not Ok
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				' Unlike the update path, the insert path also clears the connector's stored error
				' after reporting it.
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' ID is not in the column list, so the new row's ID is not taken from the object. LastUpdated
	''' is set by the server's getdate(), so the object's LastUpdated value is ignored.
	''' </summary>
	Public Shared Function GetSQL_Insert_TillRegisterFloat(ByVal typTillRegisterFloat As cls_TillRegisterFloat, ByVal typConnection As IConnectionVars) As String
		GetSQL_Insert_TillRegisterFloat = ""

		Try
			With typTillRegisterFloat
				' Prepare first part of clause
				GetSQL_Insert_TillRegisterFloat = " INSERT INTO [TillRegisterFloat] "
				GetSQL_Insert_TillRegisterFloat &= " ( "
				GetSQL_Insert_TillRegisterFloat &= "  [TillRegisterID] "
				GetSQL_Insert_TillRegisterFloat &= ", [PaymentMethodID] "
				GetSQL_Insert_TillRegisterFloat &= ", [DenominationID] "
				GetSQL_Insert_TillRegisterFloat &= ", [IsClosingBalance] "
				GetSQL_Insert_TillRegisterFloat &= ", [Quantity] "
				GetSQL_Insert_TillRegisterFloat &= ", [LastUpdated] "
				GetSQL_Insert_TillRegisterFloat &= ", [UpdatedBy] "
				GetSQL_Insert_TillRegisterFloat &= ", [ApprovedBy] "
				GetSQL_Insert_TillRegisterFloat &= ", [Amount] "
				GetSQL_Insert_TillRegisterFloat &= ", [Reference] "
				GetSQL_Insert_TillRegisterFloat &= " ) "
				GetSQL_Insert_TillRegisterFloat &= " VALUES "
				GetSQL_Insert_TillRegisterFloat &= " ( "
				GetSQL_Insert_TillRegisterFloat &= "  " & CStr(.TillRegisterID)
				GetSQL_Insert_TillRegisterFloat &= ", " & CStr(.PaymentMethodID)
				GetSQL_Insert_TillRegisterFloat &= ", " & CStr(.DenominationID)
				' CStr on the enum gives its numeric value, which matches how Populate reads the
				' column back.
				GetSQL_Insert_TillRegisterFloat &= ", " & CStr(.IsClosingBalance)
				GetSQL_Insert_TillRegisterFloat &= ", " & CStr(.Quantity)
				GetSQL_Insert_TillRegisterFloat &= ", " & "getdate() "
				GetSQL_Insert_TillRegisterFloat &= ", " & CStr(.UpdatedBy)
				GetSQL_Insert_TillRegisterFloat &= ", " & CStr(.ApprovedBy)
				' CStr would follow the current culture. An Amount of 12.5 in a culture with a
				' decimal comma would become "12,5", which splits into two values in the list; the
				' invariant culture always gives "12.5".
				GetSQL_Insert_TillRegisterFloat &= ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
				' Only Reference goes through Str2SQL; Amount is written in the invariant culture.
				GetSQL_Insert_TillRegisterFloat &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
				GetSQL_Insert_TillRegisterFloat &= " ) "
			End With

		Catch ex As Exception
			' On an error, the method still returns runnable SQL: an EXEC of LogCriticalError with
			' the method name as a quoted argument. The caller therefore executes a logging call
			' instead of an empty string.
			GetSQL_Insert_TillRegisterFloat = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Every column is rewritten from the object and the row is matched by ID. For example, an ID
	''' of 42 ends the statement with "WHERE  [ID]  =  42", so the object's ID must already match an
	''' existing row.
	''' </summary>
	Public Shared Function GetSQL_Update_TillRegisterFloat(ByVal typTillRegisterFloat As cls_TillRegisterFloat, ByVal typConnection As IConnectionVars) As String
		GetSQL_Update_TillRegisterFloat = ""

		Try
			With typTillRegisterFloat
				GetSQL_Update_TillRegisterFloat = " UPDATE [TillRegisterFloat] "
				GetSQL_Update_TillRegisterFloat &= " SET "
				GetSQL_Update_TillRegisterFloat &= "  [TillRegisterID] = " & CStr(.TillRegisterID)
				GetSQL_Update_TillRegisterFloat &= ", [PaymentMethodID] = " & CStr(.PaymentMethodID)
				GetSQL_Update_TillRegisterFloat &= ", [DenominationID] = " & CStr(.DenominationID)
				GetSQL_Update_TillRegisterFloat &= ", [IsClosingBalance] = " & CStr(.IsClosingBalance)
				GetSQL_Update_TillRegisterFloat &= ", [Quantity] = " & CStr(.Quantity)
				' As in the insert, LastUpdated is stamped by the server on each update.
				GetSQL_Update_TillRegisterFloat &= ", [LastUpdated] = getdate() "
				GetSQL_Update_TillRegisterFloat &= ", [UpdatedBy] = " & CStr(.UpdatedBy)
				GetSQL_Update_TillRegisterFloat &= ", [ApprovedBy] = " & CStr(.ApprovedBy)
				GetSQL_Update_TillRegisterFloat &= ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
				GetSQL_Update_TillRegisterFloat &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
				GetSQL_Update_TillRegisterFloat &= " WHERE "
				GetSQL_Update_TillRegisterFloat &= " [ID] "
				GetSQL_Update_TillRegisterFloat &= " = "
				GetSQL_Update_TillRegisterFloat &= CStr(.ID)
			End With

		Catch ex As Exception
			GetSQL_Update_TillRegisterFloat = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Only builds the DELETE text; nothing in this class executes it, so the caller must run it.
	''' </summary>
	Public Shared Function GetSQL_Delete_TillRegisterFloat(ByVal typTillRegisterFloat As cls_TillRegisterFloat, ByVal typConnection As IConnectionVars) As String
		GetSQL_Delete_TillRegisterFloat = ""

		Try
			GetSQL_Delete_TillRegisterFloat = " DELETE [TillRegisterFloat] "
			GetSQL_Delete_TillRegisterFloat &= " WHERE "
			GetSQL_Delete_TillRegisterFloat &= " [ID] = " & CStr(typTillRegisterFloat.ID)

		Catch ex As Exception
			GetSQL_Delete_TillRegisterFloat = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' sCondition is appended verbatim right after the FROM clause. It must therefore begin with a
	''' space and a clause such as WHERE. For example, " WHERE [ID] = 7" selects one row, and the
	''' default empty string selects all rows.
	''' </summary>
	Public Shared Function GetSQL_TillRegisterFloat(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		GetSQL_TillRegisterFloat = ""

		Try
			GetSQL_TillRegisterFloat = " SELECT "
			GetSQL_TillRegisterFloat &= "  [ID] "
			GetSQL_TillRegisterFloat &= ", [TillRegisterID] "
			GetSQL_TillRegisterFloat &= ", [PaymentMethodID] "
			GetSQL_TillRegisterFloat &= ", [DenominationID] "
			GetSQL_TillRegisterFloat &= ", [IsClosingBalance] "
			GetSQL_TillRegisterFloat &= ", [Quantity] "
			GetSQL_TillRegisterFloat &= ", [LastUpdated] "
			GetSQL_TillRegisterFloat &= ", [UpdatedBy] "
			GetSQL_TillRegisterFloat &= ", [ApprovedBy] "
			GetSQL_TillRegisterFloat &= ", [Amount] "
			GetSQL_TillRegisterFloat &= ", [Reference] "
			GetSQL_TillRegisterFloat &= " FROM [TillRegisterFloat] "
			' The selected column names must stay in step with the names that
			' Populate_TillRegisterFloatList reads by key.
			GetSQL_TillRegisterFloat &= sCondition

		Catch ex As Exception
			GetSQL_TillRegisterFloat = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' The result is pre-set to an empty object so that an exception still returns something. The
	''' call below resolves to the String overload because its first argument is the built WHERE
	''' clause.
	''' </summary>
	Public Shared Function GetTillRegisterFloat(ByVal lTillRegisterFloatID As Long, ByVal typConnection As IConnectionVars) As cls_TillRegisterFloat
		GetTillRegisterFloat = New cls_TillRegisterFloat

		Try
			GetTillRegisterFloat = GetTillRegisterFloat(" WHERE [ID] = " & CStr(lTillRegisterFloatID), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns only the first populated row. With no ORDER BY, which row comes first for a
	''' multi-row match is left to the database. A missing row and an error both give a new empty
	''' object, so the return value alone cannot tell them apart.
	''' </summary>
	Public Shared Function GetTillRegisterFloat(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TillRegisterFloat
		Dim cTillRegisterFloats As New List(Of cls_TillRegisterFloat)

		Try
			Dim sSQL As String = ""

			' Prepare SQL Select clause
			sSQL = GetSQL_TillRegisterFloat(typConnection, sSearchClause)

			' Populate list
			cTillRegisterFloats = Populate_TillRegisterFloatList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

			If cTillRegisterFloats.Count > 0 Then
				Return cTillRegisterFloats.Item(0)
			Else
				Return New cls_TillRegisterFloat
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return New cls_TillRegisterFloat
		End Try

	End Function


	''' <summary>
	''' Same query path as the single-object overload, but returns every populated row. The list is
	''' empty when no rows match or an error occurs.
	''' </summary>
	Public Shared Function GetTillRegisterFloatList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TillRegisterFloat)
		Dim cTillRegisterFloats As New List(Of cls_TillRegisterFloat)

		Try
			Dim sSQL As String = ""

			' Prepare SQL Select clause
			sSQL = GetSQL_TillRegisterFloat(typConnection, sSearchClause)

			' Populate list
			cTillRegisterFloats = Populate_TillRegisterFloatList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return cTillRegisterFloats

	End Function

End Class
