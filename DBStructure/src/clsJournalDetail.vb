' Maps rows of the FMS_JournalDetail table to and from cls_FMS_JournalDetail objects by building
' T-SQL text and running it through the connection's dbcConnector. The GetSQL_ builders return SQL
' strings. The Insert and Update wrappers run those strings, and the Get methods run the SELECT
' builder and hand each result row to Populate_FMS_JournalDetail. Every method sends exceptions to
' typConnection.chlHandler.Err_Handler rather than throwing, so callers get a default or partial
' value back instead of an exception. The builders return an EXEC LogCriticalError call on
' failure, so their result is always SQL text. GetSQL_SaveJournalDetailFromDistribution builds one
' batch that writes grouped journal lines from distribution rows, numbers them, and links the
' distribution rows back to them.
Imports System.Reflection

Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Entities.SharedEntities
Imports LANTAVIA.Enums
Imports LANTAVIA.Enums.SharedEnums
Imports LANTAVIA.Interfaces

Public Class clsJournalDetail

#Region "Populate"
	''' <summary>
	''' Fills one object from row lRow of the first table, which defaults to row 0. If the dataset
	''' is empty, nothing is read and a freshly constructed object is returned. Each column is
	''' converted directly, so a DBNull in a numeric column makes the conversion throw. The
	''' exception is caught, and the object is returned with only the fields assigned before that
	''' column.
	''' </summary>
	Public Shared Function Populate_FMS_JournalDetail(dtsDataset As DataSet, typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_FMS_JournalDetail
		Dim typFMS_JournalDetail As New cls_FMS_JournalDetail
		Try
			' The connector reports False when there are rows, True when the dataset is empty, and
			' Error when reading failed. The True case falls through with no action.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(lRow)
						typFMS_JournalDetail.ID = CLng(.Item("ID"))
						typFMS_JournalDetail.JournalHeaderID = CLng(.Item("JournalHeaderID"))
						typFMS_JournalDetail.JournalLineNo = CLng(.Item("JournalLineNo"))
						typFMS_JournalDetail.GL_LocationID = CLng(.Item("GL_LocationID"))
						typFMS_JournalDetail.GL_AccountID = CLng(.Item("GL_AccountID"))
						typFMS_JournalDetail.Amount = CDec(.Item("Amount"))
						typFMS_JournalDetail.Description = .Item("Description").ToString
						typFMS_JournalDetail.IsReconciled = CType(.Item("IsReconciled"), YesNoType)
						typFMS_JournalDetail.ParentJournalID = CLng(.Item("ParentJournalID"))
						typFMS_JournalDetail.EnteredAmount = CDbl(.Item("EnteredAmount"))
						typFMS_JournalDetail.BASCategoryID = CLng(.Item("BASCategoryID"))
						typFMS_JournalDetail.ExchangeRate = CDec(.Item("ExchangeRate"))
						typFMS_JournalDetail.CurrencyID = CLng(.Item("CurrencyID"))
					End With
				Case TrueFalseErrorType.Error
					' When the read failed, the connector's stored exception is reported. The
					' caller still receives the empty object.
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFMS_JournalDetail
	End Function
#End Region

#Region "UpdateRecordSet"
	''' <summary>
	''' Builds the UPDATE text from GetSQL_Update_FMS_JournalDetail and executes it, returning True
	''' only when ExecSQL reports success. If building fails, the EXEC LogCriticalError fallback
	''' text is what gets executed.
	''' </summary>
	Public Shared Function UpdateFMS_JournalDetail(typFMS_JournalDetail As cls_FMS_JournalDetail, typConnection As IConnectionVars) As Boolean
		Dim bSuccess As Boolean = False
		Try
			Dim sSQLUpdate As String = GetSQL_Update_FMS_JournalDetail(typFMS_JournalDetail, typConnection)
			If typConnection.dbcConnector.ExecSQL(sSQLUpdate) Then
				bSuccess = True
			Else
				' On a failed execution, the connector's last exception is reported through the
				' handler, and the function returns False.
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bSuccess
	End Function
#End Region

#Region "InsertRecordSet"
	''' <summary>
	''' Same flow as UpdateFMS_JournalDetail, but it uses the INSERT builder. The caller's object
	''' must already carry JournalHeaderID and JournalLineNo, because neither is assigned here.
	''' </summary>
	Public Shared Function InsertFMS_JournalDetail(typFMS_JournalDetail As cls_FMS_JournalDetail, typConnection As IConnectionVars) As Boolean
		Dim bSuccess As Boolean = False
		Try
			Dim sSQLUpdate As String = GetSQL_Insert_FMS_JournalDetail(typFMS_JournalDetail, typConnection)
			If typConnection.dbcConnector.ExecSQL(sSQLUpdate) Then
				bSuccess = True
			Else
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bSuccess
	End Function
#End Region

#Region "LineNo"
	''' <summary>
	''' Scopes the next-number lookup to a single journal header, so line numbers restart for each
	''' header. Table name, column name and the header condition are passed to
	''' clsCommonFunctions.GetSQL_GetNextNumber, and its SQL is returned as is.
	''' </summary>
	Private Shared Function GetSQL_JournalLineNo(lJournalHeaderID As Long, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			Dim sCondition As String = " WHERE [JournalHeaderID] = " & CStr(lJournalHeaderID)
			sSQL = clsCommonFunctions.GetSQL_GetNextNumber("FMS_JournalDetail", "JournalLineNo", typConnection, sCondition)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
#End Region

#Region "Specific"
	''' <summary>
	''' Returns one batch of three statements for the header. The first inserts one journal line per
	''' distinct location, account, description, exchange rate and currency group, summing Amount;
	''' the second renumbers the lines; the third writes each new line ID back onto its distribution
	''' rows. For example, two distribution rows for the same account, location, rate and currency
	''' with amounts 100 and -30 become a single journal line of 70.
	''' </summary>
	Public Shared Function GetSQL_SaveJournalDetailFromDistribution(lJournalHeaderID As Long, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " INSERT INTO " & vbNewLine
			sSQL &= " [FMS_JournalDetail] " & vbNewLine
			sSQL &= " ( " & vbNewLine
			sSQL &= "  [JournalHeaderID] " & vbNewLine
			sSQL &= ", [JournalLineNo] " & vbNewLine
			sSQL &= ", [GL_LocationID] " & vbNewLine
			sSQL &= ", [GL_AccountID] " & vbNewLine
			sSQL &= ", [Description] " & vbNewLine
			sSQL &= ", [Amount] " & vbNewLine
			sSQL &= ", [ExchangeRate] " & vbNewLine
			sSQL &= ", [CurrencyID] " & vbNewLine
			sSQL &= " ) " & vbNewLine
			sSQL &= " SELECT " & vbNewLine
			' Every inserted row gets the header ID and a placeholder line number of 1. The
			' renumbering UPDATE further down replaces that placeholder.
			sSQL &= "   " & CStr(lJournalHeaderID) & vbNewLine
			sSQL &= "   , 1 AS [LineNumber] " & vbNewLine
			' The * maps by position onto the INSERT column list after JournalLineNo. The
			' subquery's column order (location, account, description, amount, rate, currency)
			' must therefore stay aligned with that list.
			sSQL &= "   , * " & vbNewLine
			sSQL &= "   FROM " & vbNewLine
			sSQL &= "   (" & vbNewLine
			sSQL &= "       SELECT " & vbNewLine
			sSQL &= "           DD.[GL_LocationID] " & vbNewLine
			sSQL &= "           , DD.[GL_AccountID] " & vbNewLine
			sSQL &= "           , JH.JournalDescription AS [Description] " & vbNewLine
			sSQL &= "           , SUM(DD.[Amount]) As [Amount] " & vbNewLine
			sSQL &= "           , DD.ExchangeRate " & vbNewLine
			sSQL &= "           , DD.CurrencyID " & vbNewLine
			sSQL &= "       FROM " & vbNewLine
			sSQL &= "           [FMS_DistributionDetail] AS [DD] " & vbNewLine
			' Description is taken from the header's JournalDescription through the LEFT JOIN, so
			' all lines of one header share the header's description.
			sSQL &= "           LEFT JOIN " & vbNewLine
			sSQL &= "           [FMS_JournalHeader] AS [JH]" & vbNewLine
			sSQL &= "           ON JH.ID = DD.JournalHeaderID " & vbNewLine
			sSQL &= "       WHERE " & vbNewLine
			sSQL &= "           DD.[JournalHeaderID] = " & CStr(lJournalHeaderID) & vbNewLine
			sSQL &= "       GROUP BY " & vbNewLine
			sSQL &= "           DD.[GL_AccountID], DD.[GL_LocationID], JH.JournalDescription, DD.ExchangeRate, DD.CurrencyID " & vbNewLine
			sSQL &= "   ) AS [MainTable]" & vbNewLine & vbNewLine
			' The renumbering starts from 0 and applies to every FMS_JournalDetail row of the
			' header, not only the rows just inserted.
			sSQL &= " DECLARE @LineNo BIGINT " & vbNewLine
			sSQL &= " SET @LineNo = 0 " & vbNewLine
			sSQL &= " UPDATE FMS_JournalDetail " & vbNewLine
			' This uses T-SQL's combined assignment, which increments @LineNo and stores it in
			' JournalLineNo on each updated row. Three lines that all carry the placeholder 1 end
			' up numbered 1, 2 and 3.
			sSQL &= " " & vbTab & "SET @LineNo = [JournalLineNo] = @LineNo + 1 " & vbNewLine
			sSQL &= " WHERE [JournalHeaderID] = " & CStr(lJournalHeaderID) & vbNewLine & vbNewLine
			' Matches on header, location, account, exchange rate and currency, the same values
			' the journal lines were grouped by.
			sSQL &= "UPDATE FMS_DistributionDetail SET JournalLineID = FMS_JournalDetail.ID " & vbNewLine
			sSQL &= "FROM FMS_DistributionDetail " & vbNewLine
			sSQL &= "INNER JOIN FMS_JournalDetail ON FMS_JournalDetail.GL_LocationID = FMS_DistributionDetail.GL_LocationID " & vbNewLine
			sSQL &= "AND FMS_JournalDetail.GL_AccountID = FMS_DistributionDetail.GL_AccountID " & vbNewLine
			sSQL &= "AND FMS_JournalDetail.JournalHeaderID = FMS_DistributionDetail.JournalHeaderID " & vbNewLine
			' The distribution exchange rate is cast to decimal(18,6) before the comparison with
			' the journal line's rate.
			sSQL &= "AND FMS_JournalDetail.ExchangeRate = CAST(FMS_DistributionDetail.ExchangeRate AS decimal(18,6)) " & vbNewLine
			sSQL &= "AND FMS_JournalDetail.CurrencyID = FMS_DistributionDetail.CurrencyID" & vbNewLine
			sSQL &= "WHERE FMS_DistributionDetail.JournalHeaderID = " & CStr(lJournalHeaderID) & vbNewLine
		Catch ex As Exception
			' On failure the returned text becomes a call to LogCriticalError with the method
			' name. A caller that executes the result runs that call instead of the batch.
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
#End Region

#Region "GetSQL"
	''' <summary>
	''' Writes every column except ID, so ID is left to the database. Amount, EnteredAmount and
	''' ExchangeRate are formatted with the invariant culture, which always uses '.' as the decimal
	''' separator regardless of the machine's regional settings.
	''' </summary>
	Public Shared Function GetSQL_Insert_FMS_JournalDetail(typFMS_JournalDetail As cls_FMS_JournalDetail, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typFMS_JournalDetail
				sSQL = " INSERT INTO [FMS_JournalDetail] "
				sSQL &= " ( "
				sSQL &= "  [JournalHeaderID] "
				sSQL &= ", [JournalLineNo] "
				sSQL &= ", [GL_LocationID] "
				sSQL &= ", [GL_AccountID] "
				sSQL &= ", [Amount] "
				sSQL &= ", [Description] "
				sSQL &= ", [IsReconciled] "
				sSQL &= ", [ParentJournalID] "
				sSQL &= ", [EnteredAmount] "
				sSQL &= ", [BASCategoryID] "
				sSQL &= ", [ExchangeRate] "
				sSQL &= " , [CurrencyID] "

				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & CStr(.JournalHeaderID)
				sSQL &= ", " & CStr(.JournalLineNo)
				sSQL &= ", " & CStr(.GL_LocationID)
				sSQL &= ", " & CStr(.GL_AccountID)
				sSQL &= ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
				' Description is the only text value, and it is wrapped by the connector's
				' Str2SQL. All other values are numbers or enum values converted with CStr.
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
				' IsReconciled is a YesNoType, so CStr writes its underlying numeric value into
				' the SQL.
				sSQL &= ", " & CStr(.IsReconciled)
				sSQL &= ", " & CStr(.ParentJournalID)
				sSQL &= ", " & .EnteredAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", " & CStr(.BASCategoryID)
				sSQL &= ", " & .ExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", " & CStr(.CurrencyID)
				sSQL &= " ) "
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Overwrites every column of the row identified by ID except ParentJournalID, which this
	''' statement leaves unchanged. The numeric values are converted with CStr.
	''' </summary>
	Public Shared Function GetSQL_Update_FMS_JournalDetail(typFMS_JournalDetail As cls_FMS_JournalDetail, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typFMS_JournalDetail
				sSQL = " UPDATE [FMS_JournalDetail] "
				sSQL &= " SET "
				sSQL &= "  [JournalHeaderID] = " & CStr(.JournalHeaderID)
				sSQL &= ", [JournalLineNo] = " & CStr(.JournalLineNo)
				sSQL &= ", [GL_LocationID] = " & CStr(.GL_LocationID)
				sSQL &= ", [GL_AccountID] = " & CStr(.GL_AccountID)
				sSQL &= ", [Amount] = " & CStr(.Amount)
				sSQL &= ", [IsReconciled] = " & CStr(.IsReconciled)
				sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL &= ", [EnteredAmount] = " & CStr(.EnteredAmount)
				sSQL &= ", [BASCategoryID] = " & CStr(.BASCategoryID)
				sSQL &= ", [ExchangeRate] = " & CStr(.ExchangeRate)
				sSQL &= ", [CurrencyID] = " & CStr(.CurrencyID)

				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				' The Long ID is concatenated directly onto the string, which converts it
				' implicitly.
				sSQL &= .ID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Same statement as GetSQL_Update_FMS_JournalDetail, except that Description and IsReconciled
	''' are not set. The stored values of those two columns, and of ParentJournalID, are left as
	''' they are.
	''' </summary>
	Public Shared Function GetSQL_Update_FMS_JournalDetail_NonML(typFMS_JournalDetail As cls_FMS_JournalDetail, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typFMS_JournalDetail
				sSQL = " UPDATE [FMS_JournalDetail] "
				sSQL &= " SET "
				sSQL &= "  [JournalHeaderID] = " & CStr(.JournalHeaderID)
				sSQL &= ", [JournalLineNo] = " & CStr(.JournalLineNo)
				sSQL &= ", [GL_LocationID] = " & CStr(.GL_LocationID)
				sSQL &= ", [GL_AccountID] = " & CStr(.GL_AccountID)
				sSQL &= ", [Amount] = " & CStr(.Amount)
				sSQL &= ", [EnteredAmount] = " & CStr(.EnteredAmount)
				sSQL &= ", [BASCategoryID] = " & CStr(.BASCategoryID)
				sSQL &= ", [ExchangeRate] = " & CStr(.ExchangeRate)
				sSQL &= ", [CurrencyID] = " & CStr(.CurrencyID)

				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Removes the single row matching the object's ID.
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_JournalDetail(typFMS_JournalDetail As cls_FMS_JournalDetail, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [FMS_JournalDetail] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typFMS_JournalDetail.ID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Overload keyed by header ID, which removes every line of that journal in one statement.
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_JournalDetail(lJournalHeaderID As Long, typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [FMS_JournalDetail] "
			sSQL &= " WHERE "
			sSQL &= " [JournalHeaderID] = " & CStr(lJournalHeaderID)
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

#End Region

#Region "GetData"
	''' <summary>
	''' Returns the base SELECT over all detail columns. sCondition is appended verbatim, so the
	''' caller must supply the leading space and the WHERE keyword. An empty condition selects the
	''' whole table.
	''' </summary>
	Public Shared Function GetSQL_FMS_JournalDetail(typConnection As IConnectionVars, Optional sCondition As String = "", Optional sAmountName As String = "") As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [JournalHeaderID] "
			sSQL &= ", [JournalLineNo] "
			sSQL &= ", [GL_LocationID] "
			sSQL &= ", [GL_AccountID] "
			sSQL &= ", [Amount] "
			' The alias is appended immediately after [Amount], so it renames only that column.
			' GetJournalDetail_Dataview uses this to expose Amount as OrigAmount, leaving the name
			' Amount free for its computed column.
			If sAmountName <> "" Then sSQL &= " AS " & sAmountName
			sSQL &= ", [Description] "
			sSQL &= ", [IsReconciled] "
			sSQL &= ", [ParentJournalID] "
			sSQL &= ", [EnteredAmount] "
			sSQL &= ", [BASCategoryID] "
			sSQL &= ", [ExchangeRate] "
			sSQL &= ", [CurrencyID] "
			sSQL &= " FROM [FMS_JournalDetail] "
			sSQL &= sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Delegates to the string overload with an ID condition. Overload resolution picks between the
	''' two by the argument type, Long versus String.
	''' </summary>
	Public Shared Function GetFMS_JournalDetail(lFMS_JournalDetailID As Long, typConnection As IConnectionVars) As cls_FMS_JournalDetail
		Dim typFMS_JournalDetail As New cls_FMS_JournalDetail
		Try
			typFMS_JournalDetail = GetFMS_JournalDetail(" WHERE [ID] = " & CStr(lFMS_JournalDetailID), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFMS_JournalDetail
	End Function
	Public Shared Function GetJournalDetail(lFMS_JournalHeaderID As Long, typConnection As IConnectionVars) As cls_FMS_JournalDetail()
		Dim sSQL As String
		Dim dtsDataset As DataSet
		Dim I As Integer
		Dim typJournalDetail(-1) As cls_FMS_JournalDetail
		Try
			sSQL = GetSQL_FMS_JournalDetail(typConnection, " WHERE [JournalHeaderID] = " & CStr(lFMS_JournalHeaderID), "")
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					For I = 0 To dtsDataset.Tables(0).Rows.Count - 1
						ReDim Preserve typJournalDetail(typJournalDetail.GetUpperBound(0) + 1)
						typJournalDetail(I) = Populate_FMS_JournalDetail(dtsDataset, typConnection, I)
					Next
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typJournalDetail
	End Function
	''' <summary>
	''' Returns a display view of a header's lines with computed Amount, LocalAmount, Debit and
	''' Credit columns, plus location, account and BAS category lookups, ordered by JournalLineNo.
	''' Passing an account ID above 0 hides lines posted to that account; the default -1 keeps every
	''' line.
	''' </summary>
	Public Shared Function GetJournalDetail_Dataview(lJournalHeaderID As Long, typConnection As IConnectionVars, Optional lExcludeAccountID As Long = -1) As DataView
		Dim dvwDataview As New DataView
		Try
			Dim sSQL As String
			' A line whose CurrencyID is 0 is shown with the company's operating currency. The
			' currency code looked up here is the fallback used when the line's currency has no
			' Param row.
			Dim lCompanyCurrencyID As Long = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID
			Dim sCurrencyCode As String = clsParamVar.GetValue(typConnection, "CURRENCY_TYPE", ReturnTypes.ID, lCompanyCurrencyID, ReturnTypes.Code, False, False)

			sSQL = " SELECT " & vbNewLine
			sSQL &= " JD.[ID], JD.[JournalHeaderID], JD.[JournalLineNo], JD.[GL_LocationID], JD.[GL_AccountID], JD.[OrigAmount], JD.[Description], JD.[IsReconciled], JD.[ParentJournalID], JD.[EnteredAmount], JD.[BASCategoryID] " & vbNewLine
			' Amount is EnteredAmount unless that is 0, in which case it is the stored Amount,
			' aliased OrigAmount. For example, EnteredAmount 0 with OrigAmount 150 gives Amount
			' 150.
			sSQL &= " ,CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
			sSQL &= "   JD.OrigAmount " & vbNewLine
			sSQL &= " ELSE " & vbNewLine
			sSQL &= "   JD.EnteredAmount " & vbNewLine
			sSQL &= " END AS Amount " & vbNewLine
			sSQL &= " , ROUND(CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
			sSQL &= "   JD.OrigAmount " & vbNewLine
			sSQL &= " ELSE " & vbNewLine
			sSQL &= "   JD.EnteredAmount " & vbNewLine
			' LocalAmount divides Amount by the exchange rate, treating a rate of 0 as 1, and
			' rounds to 2 places. For example, 150 at rate 1.5 gives 100.00, and 150 at rate 0
			' gives 150.00.
			sSQL &= " END / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) AS LocalAmount " & vbNewLine
			sSQL &= " ,GL_LOC.Code AS [GL_Location]" & vbNewLine
			sSQL &= " ,GL_ACC.GL_AccountNo AS [GL_AcctNo] " & vbNewLine
			sSQL &= " ," & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "ACC", "ACC_ML", "GL_AcctName") & vbNewLine
			' A positive Amount is shown as a Debit equal to LocalAmount, with Credit 0.
			sSQL &= ", CASE WHEN (CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
			sSQL &= "   JD.OrigAmount " & vbNewLine
			sSQL &= " ELSE " & vbNewLine
			sSQL &= "   JD.EnteredAmount " & vbNewLine
			sSQL &= " END) > 0 THEN" & vbNewLine
			sSQL &= "       ROUND(CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
			sSQL &= "           JD.OrigAmount " & vbNewLine
			sSQL &= "       ELSE " & vbNewLine
			sSQL &= "           JD.EnteredAmount " & vbNewLine
			sSQL &= "       END / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) " & vbNewLine
			sSQL &= " ELSE 0 END AS [Debit] " & vbNewLine
			' A negative Amount is shown as a Credit equal to the negated LocalAmount. For
			' example, -150 at rate 1.5 gives Credit 100.00 and Debit 0. An Amount of 0 gives 0 in
			' both columns.
			sSQL &= ", CASE WHEN (CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
			sSQL &= "   JD.OrigAmount " & vbNewLine
			sSQL &= " ELSE " & vbNewLine
			sSQL &= "   JD.EnteredAmount " & vbNewLine
			sSQL &= " END) < 0 THEN" & vbNewLine
			sSQL &= "       ROUND((CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
			sSQL &= "           JD.OrigAmount " & vbNewLine
			sSQL &= "       ELSE " & vbNewLine
			sSQL &= "           JD.EnteredAmount " & vbNewLine
			sSQL &= "       END / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END) * -1, 2) " & vbNewLine
			sSQL &= " ELSE 0 END AS [Credit] "
			sSQL &= " ," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_BASCat", "P_BASCat_ML", "BASCategoryCode") & vbNewLine
			' TaxableFlag is 1 whenever a BAS category ID above 0 is set, and 0 otherwise.
			sSQL &= ", CASE WHEN BASCategoryID > 0 THEN 1 ELSE 0 END AS TaxableFlag " & vbNewLine
			sSQL &= ", CASE WHEN [JD].CurrencyID = 0 THEN " & CStr(lCompanyCurrencyID) & " ELSE [JD].[CurrencyID] END AS CurrencyID "
			sSQL &= ", CASE WHEN [JD].ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END AS ExchangeRate "
			sSQL &= ", ISNULL([P_Currency].Code, " & typConnection.dbcConnector.Str2SQL(sCurrencyCode) & ") AS CurrencyCode "

			sSQL &= " FROM " & vbNewLine
			sSQL &= " ( " & vbNewLine
			' The inner query is the standard SELECT filtered to this header, so the outer query
			' reads the raw columns through the JD alias.
			sSQL &= GetSQL_FMS_JournalDetail(typConnection, " WHERE [JournalHeaderID] = " & CStr(lJournalHeaderID), "OrigAmount") & vbNewLine
			sSQL &= " ) AS [JD] " & vbNewLine
			sSQL &= " LEFT JOIN [FMS_GL_Location] AS [GL_LOC] ON JD.GL_LocationID = GL_LOC.ID " & vbNewLine
			sSQL &= " LEFT JOIN [FMS_GL_Account] AS [GL_ACC] ON JD.GL_AccountID = GL_ACC.ID " & vbNewLine
			sSQL &= " LEFT JOIN [FMS_Account] AS [ACC] ON GL_ACC.AccountID = ACC.ID " & vbNewLine
			' The account and BAS category text joins use the handler's current language ID.
			' Missing translations still return the line because these are LEFT JOINs.
			sSQL &= " LEFT JOIN [FMS_Account_ML] AS [ACC_ML] ON ( ACC.ID = ACC_ML.FMS_AccountID AND [LanguageID] = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID) & ")" & vbNewLine
			sSQL &= " LEFT JOIN [Param] AS [P_BASCat] ON P_BASCat.ID = JD.BASCategoryID " & vbNewLine
			sSQL &= " LEFT JOIN [Param_ML] AS [P_BASCat_ML] ON [P_BASCat_ML].ParamID = [P_BASCat].[ID] AND [P_BASCat_ML].LanguageID = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID) & vbNewLine
			sSQL &= " LEFT JOIN [Param] AS [P_Currency] ON [P_Currency].[ID] = [JD].CurrencyID "
			If lExcludeAccountID > 0 Then
				sSQL &= " WHERE JD.GL_AccountID <> " & CStr(lExcludeAccountID)
			End If
			sSQL &= " ORDER BY JD.JournalLineNo "

			dvwDataview = typConnection.dbcConnector.GetDataView(sSQL)
			' SetDefault is applied to the view's dataset only when the connector returned a view
			' with a table.
			If dvwDataview IsNot Nothing AndAlso dvwDataview.Table IsNot Nothing Then
				gcmlFunction.SetDefault(dvwDataview.Table.DataSet, "")
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return dvwDataview
	End Function
	''' <summary>
	''' Runs the base SELECT with the caller's clause and populates from row 0 only. If the clause
	''' matches several rows, the rest are ignored; if it matches none, a default-constructed object
	''' is returned.
	''' </summary>
	Public Shared Function GetFMS_JournalDetail(sSearchClause As String, typConnection As IConnectionVars) As cls_FMS_JournalDetail
		Dim typFMS_JournalDetail As New cls_FMS_JournalDetail
		Try
			Dim sSQL As String
			Dim dtsDataset As DataSet

			sSQL = GetSQL_FMS_JournalDetail(typConnection, sSearchClause, "")
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
			typFMS_JournalDetail = Populate_FMS_JournalDetail(dtsDataset, typConnection, 0)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFMS_JournalDetail
	End Function
#End Region

End Class
