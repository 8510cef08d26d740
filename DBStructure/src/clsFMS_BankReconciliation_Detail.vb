''' <summary>
''' Maps rows of the FMS_BankReconciliation_Detail table to and from
''' cls_FMS_BankReconciliation_Detail entities. The SQL builders concatenate entity values straight
''' into SELECT, INSERT, UPDATE and DELETE text. The Insert and Update wrappers pass that text to
''' the connector's ExecSQL. The readers pass SELECT text to GetDataSet and turn the result into
''' entities through Populate_FMS_BankReconciliation_Detail. Every method catches its own exceptions
''' and reports them through typConnection.chlHandler.Err_Handler, then returns a default (empty
''' string, False, a new entity or an empty array) instead of rethrowing.
''' </summary>
Public Class clsFMS_BankReconciliation_Detail


#Region "Get function"

	''' <summary>
	''' Copies row lRow (the first row by default) of the dataset's first table into a new entity.
	''' When DatasetIsEmpty reports True, or reports Err (the connector's exception is then logged),
	''' the entity comes back with its default property values. Callers therefore see "no row" only
	''' as a blank entity, for example by checking ID.
	''' </summary>
	Friend Shared Function Populate_FMS_BankReconciliation_Detail(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail
		Dim typFMS_BankReconciliation_Detail As New LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail
		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case LANTAVIA.Enums.TrueFalseErrorType.Err
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case LANTAVIA.Enums.TrueFalseErrorType.True
				Case LANTAVIA.Enums.TrueFalseErrorType.False
					' An lRow outside the table's row range throws here; the Catch below then
					' returns the still-blank entity. A conversion failure on a later column
					' instead leaves the columns already copied in place.
					With dtsDataset.Tables(0).Rows.Item(lRow)
						typFMS_BankReconciliation_Detail.ID = .Item("ID")
						typFMS_BankReconciliation_Detail.BankReconciliationID = .Item("BankReconciliationID")
						typFMS_BankReconciliation_Detail.ReferenceID = .Item("ReferenceID")
						typFMS_BankReconciliation_Detail.ReferenceTypeID = .Item("ReferenceTypeID")
						' Only StatementDate is tested for DBNull, and a null leaves the entity's
						' default date. The other four columns are assigned unchecked, so they are
						' expected to hold values.
						If DBNull.Value.Equals(.Item("StatementDate")) = False Then typFMS_BankReconciliation_Detail.StatementDate = .Item("StatementDate")
					End With
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFMS_BankReconciliation_Detail
	End Function

#End Region

#Region "Update functions"

	''' <summary>
	''' Builds the UPDATE text and executes it. The result is True only when ExecSQL returns True. A
	''' False from ExecSQL is reported with the connector's last error exception.
	''' </summary>
	Friend Shared Function UpdateFMS_BankReconciliation_Detail(ByVal typFMS_BankReconciliation_Detail As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bUpdate As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Update_FMS_BankReconciliation_Detail(typFMS_BankReconciliation_Detail, typConnection)
			If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
				bUpdate = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bUpdate
	End Function

#End Region

#Region "Insert functions"

	''' <summary>
	''' Mirrors the update path with INSERT text. Nothing is read back, so the entity's ID is
	''' unchanged after a successful insert.
	''' </summary>
	Friend Shared Function InsertFMS_BankReconciliation_Detail(ByVal typFMS_BankReconciliation_Detail As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bInsert As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_FMS_BankReconciliation_Detail(typFMS_BankReconciliation_Detail, typConnection)
			If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
				bInsert = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bInsert
	End Function

#End Region

#Region "SQL command functions"

	Friend Shared Function GetSQL_Insert_FMS_BankReconciliation_Detail(ByVal typFMS_BankReconciliation_Detail As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sSQL_BankRecID As String = "", Optional ByVal sSQL_ReferenceID As String = "") As String
		Dim sSQL As String = ""
		Try
			With typFMS_BankReconciliation_Detail
				sSQL = " INSERT INTO [FMS_BankReconciliation_Detail] "
				sSQL &= " ( "
				sSQL &= "  [BankReconciliationID] "
				sSQL &= ", [ReferenceID] "
				sSQL &= ", [ReferenceTypeID] "
				sSQL &= ", [StatementDate] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				' An empty string is the signal to fall back to the entity property, so an empty
				' override cannot be passed through.
				If sSQL_BankRecID <> "" Then
					sSQL &= "  " & sSQL_BankRecID
				Else
					sSQL &= "  " & .BankReconciliationID
				End If
				If sSQL_ReferenceID <> "" Then
					sSQL &= ", " & sSQL_ReferenceID
				Else
					sSQL &= ", " & .ReferenceID
				End If
				sSQL &= ", " & .ReferenceTypeID
				' The date goes through the connector's Date2SQL, so its literal format is decided
				' there. The numeric values above are appended unquoted.
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StatementDate)
				sSQL &= " ) "
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Sets all four data columns of the row whose [ID] equals the entity's ID. Every column is
	''' rewritten, not only the changed ones.
	''' </summary>
	Friend Shared Function GetSQL_Update_FMS_BankReconciliation_Detail(ByVal typFMS_BankReconciliation_Detail As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typFMS_BankReconciliation_Detail
				sSQL = " UPDATE [FMS_BankReconciliation_Detail] "
				sSQL &= " SET "
				sSQL &= "  [BankReconciliationID] = " & .BankReconciliationID
				sSQL &= ", [ReferenceID] = " & .ReferenceID
				sSQL &= ", [ReferenceTypeID] = " & .ReferenceTypeID
				sSQL &= ", [StatementDate] = " & typConnection.dbcConnector.Date2SQL(.StatementDate)
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Produces exactly the same statement text as GetSQL_Update_FMS_BankReconciliation_Detail. The
	''' two bodies are separate copies, so an edit to one does not reach the other.
	''' </summary>
	Friend Shared Function GetSQL_Update_FMS_BankReconciliation_Detail_NonML(ByVal typFMS_BankReconciliation_Detail As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typFMS_BankReconciliation_Detail
				sSQL = " UPDATE [FMS_BankReconciliation_Detail] "
				sSQL &= " SET "
				sSQL &= "  [BankReconciliationID] = " & .BankReconciliationID
				sSQL &= ", [ReferenceID] = " & .ReferenceID
				sSQL &= ", [ReferenceTypeID] = " & .ReferenceTypeID
				sSQL &= ", [StatementDate] = " & typConnection.dbcConnector.Date2SQL(.StatementDate)
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Returns text for deleting one row by its ID; executing it is left to the caller. DELETE
	''' without FROM is accepted by SQL Server.
	''' </summary>
	Friend Shared Function GetSQL_Delete_FMS_BankReconciliation_Detail(ByVal typFMS_BankReconciliation_Detail As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [FMS_BankReconciliation_Detail] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typFMS_BankReconciliation_Detail.ID
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Overload keyed by the parent reconciliation ID instead, which removes every detail row of
	''' that reconciliation in one statement.
	''' </summary>
	Friend Shared Function GetSQL_Delete_FMS_BankReconciliation_Detail(ByVal lBankReconciliationID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [FMS_BankReconciliation_Detail] "
			sSQL &= " WHERE "
			sSQL &= " [BankReconciliationID] = " & lBankReconciliationID
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function


	''' <summary>
	''' sCondition is appended verbatim after the table name, so it must carry its own leading space
	''' and keyword. For example, " WHERE [ID] = 5" gives "... FROM [FMS_BankReconciliation_Detail]
	''' WHERE [ID] = 5". An empty condition selects every row.
	''' </summary>
	Friend Shared Function GetSQL_FMS_BankReconciliation_Detail(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [BankReconciliationID] "
			sSQL &= ", [ReferenceID] "
			sSQL &= ", [ReferenceTypeID] "
			sSQL &= ", [StatementDate] "
			sSQL &= " FROM [FMS_BankReconciliation_Detail] "
			sSQL &= sCondition
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Convenience wrapper that builds the ID clause and delegates to the string overload, so the
	''' empty and error behaviour is the same.
	''' </summary>
	Friend Shared Function GetFMS_BankReconciliation_Detail(ByVal lFMS_BankReconciliation_DetailID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail
		Dim typFMS_BankReconciliation_Detail As New LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail
		Try
			typFMS_BankReconciliation_Detail = GetFMS_BankReconciliation_Detail(" WHERE [ID] = " & lFMS_BankReconciliation_DetailID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFMS_BankReconciliation_Detail
	End Function
	''' <summary>
	''' Returns every detail row of one reconciliation. Declaring the array with upper bound -1
	''' makes it start with zero elements, so an empty result or an error returns a zero-length
	''' array rather than Nothing.
	''' </summary>
	Friend Shared Function GetFMS_BankReconciliation_Details(ByVal lBankReconciliationID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail()
		Dim typFMS_BankReconciliation_Details(-1) As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail
		Try
			Dim dtsDataset As DataSet
			Dim sSQL As String = ""
			Dim sSearchClause As String = ""
			Dim lCount As Long
			sSearchClause = " WHERE [BankReconciliationID] = " & lBankReconciliationID
			sSQL = GetSQL_FMS_BankReconciliation_Detail(typConnection, sSearchClause)
			With typConnection.dbcConnector
				dtsDataset = .GetDataSet(sSQL)
				Select Case .DatasetIsEmpty(dtsDataset)
					Case LANTAVIA.Enums.TrueFalseErrorType.Err
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
					Case LANTAVIA.Enums.TrueFalseErrorType.True
					Case LANTAVIA.Enums.TrueFalseErrorType.False
						For lCount = 0 To dtsDataset.Tables(0).Rows.Count - 1
							' Grows the array by one slot per row. With three rows the length goes
							' 1, 2, 3, and each new entity lands at Length - 1, the slot just
							' added.
							ReDim Preserve typFMS_BankReconciliation_Details(typFMS_BankReconciliation_Details.Length)
							' The same dataset is passed each time with the loop index, so each
							' call reads a different row. Populate repeats the emptiness check,
							' which here always reports False.
							typFMS_BankReconciliation_Details(typFMS_BankReconciliation_Details.Length - 1) = Populate_FMS_BankReconciliation_Detail(dtsDataset, typConnection, lCount)
						Next
				End Select
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFMS_BankReconciliation_Details
	End Function
	''' <summary>
	''' Only the first row of the result is used, because Populate is called without a row index. If
	''' the clause matches several rows, the rest are ignored. No emptiness check is made here,
	''' since Populate performs it and returns a blank entity for no rows.
	''' </summary>
	Friend Shared Function GetFMS_BankReconciliation_Detail(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail
		Dim typFMS_BankReconciliation_Detail As New LANTAVIA.Entities.cls_FMS_BankReconciliation_Detail
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_FMS_BankReconciliation_Detail(typConnection, sSearchClause)
			typFMS_BankReconciliation_Detail = Populate_FMS_BankReconciliation_Detail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFMS_BankReconciliation_Detail
	End Function

#End Region

End Class
