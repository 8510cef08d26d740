' Builds the SQL for a creditor journal's general-ledger distribution lines in
' FMS_CreditorJournalDist, and maps result rows to cls_FMS_CreditorJournalDist objects. Saving
' runs the delete for the journal and then one insert per distribution, each through
' ExecTransaction. Reading goes from GetGLDistributions through GetSQL_FMS_CreditorJournalDist,
' which can leave out trade creditor and rounding account pairs, to PopulateDistributions, which
' fills the journal's JournalDistributions array row by row. Errors go to chlHandler.Err_Handler,
' and the caller gets an empty string, a blank object or False.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.interfaces

Public Class clsCreditorJournalDistribution

	'===========
	'DEFAULTS
	'===========
	'Creditor Defaults
	Private Shared _typCreditorDefaults As clsDefaultValueVar

#Region "FMS_CreditorJournalDist Table"

	''' <summary>
	''' Reads row lRow of the first table. It always returns an object, left blank when the dataset
	''' is empty or reports an error. An lRow past the last row throws; the exception is reported
	''' and the unfilled object is returned.
	''' </summary>
	Friend Shared Function Populate_FMS_CreditorJournalDist(ByVal dtsDataset As DataSet, _
	  ByVal typConnection As IConnectionVars, _
	  Optional ByVal lRow As Long = 0) As cls_FMS_CreditorJournalDist

		Dim typFMS_CreditorJournalDist As New cls_FMS_CreditorJournalDist

		Try
			' DatasetIsEmpty gives TRUE, FALSE or ERR. The TRUE case has no branch, so an empty
			' dataset yields a blank object.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

				Case TrueFalseErrorType.FALSE
					With dtsDataset.Tables(0).Rows(lRow)

						'-----------
						'PRIMARY KEY
						'-----------
						typFMS_CreditorJournalDist.ID = .Item("ID")

						typFMS_CreditorJournalDist.CreditorJournalID = .Item("CreditorJournalID")
						typFMS_CreditorJournalDist.GL_AccountID = .Item("GL_AccountID")
						typFMS_CreditorJournalDist.GL_LocationID = .Item("GL_LocationID")
						' ToString turns a DBNull description into an empty string. The other
						' columns are assigned directly, so a DBNull in any of them throws and
						' leaves the object only partly filled.
						typFMS_CreditorJournalDist.Description = .Item("Description").ToString
						typFMS_CreditorJournalDist.Amount = .Item("Amount")
						typFMS_CreditorJournalDist.ForeignAmount = .Item("ForeignAmount")
						typFMS_CreditorJournalDist.CurrencyID = .Item("CurrencyID")
					End With

				Case TrueFalseErrorType.ERR
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					  typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select

		Catch myException As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myException, _
			  MsgBoxStyle.Critical)
		End Try

		Return typFMS_CreditorJournalDist

	End Function


	''' <summary>
	''' Replaces all stored distributions of the journal with the array in memory: delete first,
	''' then insert each one. The result is that of the last ExecTransaction, so with zero
	''' distributions it is the delete's result. If JournalDistributions is Nothing, reading Length
	''' throws after the delete has run, and False is returned.
	''' </summary>
	Friend Shared Function SaveJournalDistributions(ByVal typCreditorJournal As cls_FMS_CreditorJournal, _
	  ByVal typConnection As IConnectionVars) As Boolean

		Dim bIsExecuted As Boolean

		Try
			'-----------------------------------------------------------
			'1. DELETE TABLE [FMS_CreditorJournalDist] RECORDS FOR THIS
			'  CREDITOR JOURNAL
			'-----------------------------------------------------------
			Dim strSQL As String = ""
			strSQL = GetSQL_Delete_FMS_CreditorJournalDist(typCreditorJournal.ID, typConnection)
			bIsExecuted = typConnection.dbcConnector.ExecTransaction(strSQL)
			If bIsExecuted = False Then
				'NOTE: If false then strSQL (exec SP) has already rolledBack transaction 
				Return False
			End If

			'2. INSERT TABLE [FMS_CreditorJournalDist] RECORDS
			Dim i As Integer
			' Stops at the first failed insert and returns False. Distributions after the failed
			' one are not inserted.
			For i = 0 To typCreditorJournal.JournalDistributions.Length - 1
				With typCreditorJournal
					' Writes the parent journal's ID into each caller-owned distribution, so the
					' inserted rows point at this journal even when the objects came in with
					' another or zero CreditorJournalID.
					.JournalDistributions(i).CreditorJournalID = .ID

					strSQL = GetSQL_Insert_FMS_CreditorJournalDist(.JournalDistributions(i), typConnection) & vbCrLf
					bIsExecuted = typConnection.dbcConnector.ExecTransaction(strSQL)

					If bIsExecuted = False Then
						'NOTE: If false then strSQL (exec SP) has already rolledBack transaction 
						Exit For
					End If
				End With
			Next i

		Catch myException As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myException, MsgBoxStyle.Critical)
			bIsExecuted = False
		End Try

		Return bIsExecuted
	End Function


	''' <summary>
	''' ID is not in the column list. Only Description passes through Str2SQL; the numeric fields
	''' are concatenated as they stand. Example: journal 12, account 5, location 3, amount 100 and
	''' currency 1 give "VALUES ( 12, 5, 3, &lt;quoted description&gt;, 100, &lt;foreign amount&gt;,
	''' 1 )".
	''' </summary>
	Friend Shared Function GetSQL_Insert_FMS_CreditorJournalDist(ByVal typFMS_CreditorJournalDist As cls_FMS_CreditorJournalDist, _
	  ByVal typConnection As IConnectionVars) As String

		Dim strSQL As String = ""

		Try
			With typFMS_CreditorJournalDist
				strSQL = " INSERT INTO [FMS_CreditorJournalDist] "
				strSQL &= " ( "
				strSQL &= "  [CreditorJournalID] "
				strSQL &= ", [GL_AccountID] "
				strSQL &= ", [GL_LocationID] "
				strSQL &= ", [Description] "
				strSQL &= ", [Amount] "
				strSQL &= ", [ForeignAmount] "
				strSQL &= ", [CurrencyID] "
				strSQL &= " ) "
				strSQL &= " VALUES "
				strSQL &= " ( "
				strSQL &= "  " & .CreditorJournalID
				strSQL &= ", " & .GL_AccountID
				strSQL &= ", " & .GL_LocationID
				strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
				strSQL &= ", " & .Amount
				strSQL &= ", " & .ForeignAmount
				strSQL &= ", " & .CurrencyID
				strSQL &= " ) "

			End With


		Catch myException As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myException, _
			  MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function


	''' <summary>
	''' Overwrites every column, including CreditorJournalID, of the single row whose ID equals the
	''' object's ID.
	''' </summary>
	Friend Shared Function GetSQL_Update_FMS_CreditorJournalDist(ByVal typFMS_CreditorJournalDist As cls_FMS_CreditorJournalDist, _
	  ByVal typConnection As IConnectionVars) As String

		Dim strSQL As String = ""

		Try
			With typFMS_CreditorJournalDist
				strSQL = " UPDATE [FMS_CreditorJournalDist] "
				strSQL &= " SET "
				strSQL &= "  [CreditorJournalID] = " & .CreditorJournalID
				strSQL &= ", [GL_AccountID] = " & .GL_AccountID
				strSQL &= ", [GL_LocationID] = " & .GL_LocationID
				strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				strSQL &= ", [Amount] = " & .Amount
				strSQL &= ", [ForeignAmount] = " & .ForeignAmount
				strSQL &= ", [CurrencyID] = " & .CurrencyID
				strSQL &= " WHERE "
				strSQL &= " [ID] "
				strSQL &= " = "
				strSQL &= .ID

			End With


		Catch myException As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myException, _
			  MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function


	''' <summary>
	''' Removes every distribution row of the given journal. SaveJournalDistributions runs this as
	''' its first step.
	''' </summary>
	Friend Shared Function GetSQL_Delete_FMS_CreditorJournalDist(ByVal lCreditorJournalID As Long, _
	  ByVal typConnection As IConnectionVars) As String

		Dim strSQL As String = ""

		Try
			strSQL = " DELETE [FMS_CreditorJournalDist] "
			strSQL &= " WHERE "
			strSQL &= " [CreditorJournalID] = " & lCreditorJournalID

		Catch myException As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myException, _
			  MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function


	''' <summary>
	''' With bExcludeTradeCreditor False, the result only filters by journal. With True, it first
	''' resolves the trade creditor account and location to exclude. Any failed lookup, or an ID
	''' below 1, makes it return an empty string.
	''' </summary>
	Friend Shared Function GetSQL_FMS_CreditorJournalDist(ByVal lCreditorJournalID As Long, _
	  ByVal typConnection As IConnectionVars, _
	  Optional ByVal bExcludeTradeCreditor As Boolean = False, _
	  Optional ByVal lCurrencyID As Long = -1) As String

		Dim strSQL As String = ""

		Dim lTradeCreditor_GLLocationID As Long = 0
		Dim lTradeCreditor_GLAccountID As Long = 0
		Dim lTradeCreditor_ByGroup_GLLocationID As Long = 0
		Dim lTradeCreditor_ByGroup_GLAccountID As Long = 0

		Try
			Dim lForeignCurrencyRounding_GLAccountID As Long = 0
			Dim lForeignCurrencyRounding_GLLocationID As Long = 0

			If bExcludeTradeCreditor Then

				'Creditor's Trade Creditor Account
				If lCurrencyID > 0 And lCurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then
					If Not gcsiClient.GeneralLedger.SetForeignTradeCreditor_GLAccountID_GLLocationID(lCurrencyID, _
					  lTradeCreditor_GLAccountID, lTradeCreditor_GLLocationID) Then
						Return strSQL
					End If
					If Not gcsiClient.GeneralLedger.SetForeignCurrencyRounding_GLAccountID_GLLocationID(lForeignCurrencyRounding_GLAccountID, _
					  lForeignCurrencyRounding_GLLocationID) Then
						Return strSQL
					End If
				Else
					If Not gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails( _
					  lTradeCreditor_GLAccountID, lTradeCreditor_GLLocationID) Then
						Return strSQL
					End If
				End If

				' The location is checked before the account, so when both are missing only the
				' "TradeCreditorAccount_1" message is shown.
				If lTradeCreditor_GLLocationID < 1 Then
					typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_1", MsgBoxStyle.Exclamation)
					Return strSQL
				End If
				If lTradeCreditor_GLAccountID < 1 Then
					typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_2", MsgBoxStyle.Exclamation)
					Return strSQL
				End If

                ' This is the exact complement of the foreign test above, so group-based trade
                ' creditor accounts are only looked up for local currency. For foreign currency
                ' the group IDs stay 0 and their exclusion is skipped.
                If lCurrencyID <= 0 Or lCurrencyID = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then 'local currency
                    If IsNothing(_typCreditorDefaults) Then _typCreditorDefaults = New clsDefaultValueVar(typConnection, "CREDITOR")
					' Group-based trade creditors are used only when the CREDITOR default
					' "TRADECREDITOR_BY_CREDGROUP" holds the same ID as the Yes value, compared as
					' numbers after Val and CDbl.
					If Val(_typCreditorDefaults.GetValue("TRADECREDITOR_BY_CREDGROUP", LANTAVIA.Enums.EnumReturnValue.ID)) = _
					  CDbl(clsYesNoVar.GetValue(typConnection, YesNoType.YES, ReturnTypes.ID)) Then
						Dim lCreditorGroupID As Long = GetCreditorGroup(lCreditorJournalID, typConnection)
						' The Boolean result is ignored. If this leaves either group ID at 0, the
						' check further down drops the group exclusion.
						gcsiClient.GeneralLedger.SetTradeCreditors_ByCreditorGroup(lCreditorGroupID, _
						  lTradeCreditor_ByGroup_GLAccountID, lTradeCreditor_ByGroup_GLLocationID)
					End If
				End If
			End If

			' Wrapping the joined select in a derived table with the base table's name lets the
			' outer WHERE use bare column names such as CreditorJournalID without ambiguity.
			strSQL = " SELECT * FROM ("
			strSQL &= " SELECT "
			strSQL &= "  [FMS_CreditorJournalDist].[ID] "
			strSQL &= ", [FMS_CreditorJournalDist].[CreditorJournalID] "
			strSQL &= ", [FMS_CreditorJournalDist].[GL_AccountID] "
			strSQL &= ", [FMS_CreditorJournalDist].[GL_LocationID] "
			strSQL &= ", [FMS_CreditorJournalDist].[Description] "
			strSQL &= ", [FMS_CreditorJournalDist].[Amount] "
			strSQL &= ", [FMS_CreditorJournalDist].[ForeignAmount] "
			strSQL &= ", [FMS_CreditorJournalDist].[CurrencyID] "
			strSQL &= ", [FMS_GL_Account].[GL_AccountNo] AS [GL_AcctNo] "

			' The aliases GL_Location and GL_AcctName, along with GL_AcctNo, match the column
			' names built in GetDefaultGLDistribution.
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_Location", _
			  "FMS_GL_Location_ML", "GL_Location")
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", _
			  "FMS_Account_ML", "GL_AcctName")

			strSQL &= " FROM [FMS_CreditorJournalDist] "
			strSQL &= " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = "
			strSQL &= " [FMS_CreditorJournalDist].[GL_LocationID] "
			strSQL &= " LEFT JOIN [FMS_GL_Location_ML] ON [FMS_GL_Location_ML].[GL_LocationID] = "
			' The language filter sits in the join condition, not in WHERE, so a location or
			' account with no text in the current language still returns its distribution row with
			' a null name.
			strSQL &= " [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = " _
			  & sysInfo.CurrentLanguageID
			strSQL &= " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [FMS_CreditorJournalDist].[GL_AccountID] "
			strSQL &= " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] "
			strSQL &= " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] "
			strSQL &= " AND [FMS_Account_ML].[LanguageID] = " _
			  & sysInfo.CurrentLanguageID

			strSQL &= " ) AS [FMS_CreditorJournalDist] "
			strSQL &= " WHERE [CreditorJournalID] = " & lCreditorJournalID & vbCrLf
			If bExcludeTradeCreditor Then
				' Example: trade creditor account 40 at location 2 gives "AND NOT (
				' [GL_LocationID] = 2 AND [GL_AccountID] = 40 )". Only rows with that exact pair
				' are dropped; account 40 at other locations stays.
				strSQL &= "   AND NOT ( " & vbCrLf
				strSQL &= "       [GL_LocationID] = " & lTradeCreditor_GLLocationID & vbCrLf
				strSQL &= "   AND [GL_AccountID] = " & lTradeCreditor_GLAccountID & vbCrLf
				strSQL &= "   ) " & vbCrLf
				If lTradeCreditor_ByGroup_GLAccountID > 0 And lTradeCreditor_ByGroup_GLLocationID > 0 Then
					strSQL &= "   AND NOT ( " & vbCrLf
					strSQL &= "       [GL_LocationID] = " & lTradeCreditor_ByGroup_GLLocationID & vbCrLf
					strSQL &= "   AND [GL_AccountID] = " & lTradeCreditor_ByGroup_GLAccountID & vbCrLf
					strSQL &= "   ) " & vbCrLf
				End If
				' This clause can only appear in the foreign-currency case, the only place the
				' rounding IDs are set. The pieces carry no line breaks, but their leading spaces
				' keep the SQL well formed.
				If lForeignCurrencyRounding_GLAccountID > 0 And lForeignCurrencyRounding_GLLocationID > 0 Then
					strSQL &= "   AND NOT ( "
					strSQL &= "       [GL_LocationID] = " & lForeignCurrencyRounding_GLLocationID
					strSQL &= "   AND [GL_AccountID] = " & lForeignCurrencyRounding_GLAccountID
					strSQL &= "   ) " & vbCrLf
				End If
			End If

		Catch myException As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myException, _
			  MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Looks up the creditor group of the creditor on the journal whose FMS_CreditorJournal.ID
	''' equals the argument. It returns 0 when there is no row or on error. Through the LEFT JOIN, a
	''' missing creditor gives a DBNull group, CLng throws, and 0 stays as the result.
	''' </summary>
	Public Shared Function GetCreditorGroup(ByVal lCreditorInvoiceID As Long, _
	  ByVal typConnection As IConnectionVars) As Long

		GetCreditorGroup = 0

		Try
			Dim strSQL As String = ""
			strSQL &= " SELECT CreditorGroupID "
			strSQL &= " FROM FMS_CreditorJournal" & vbTab
			strSQL &= " LEFT JOIN Creditor ON Creditor.ID = FMS_CreditorJournal.CreditorID "
			strSQL &= " WHERE FMS_CreditorJournal.ID = " & lCreditorInvoiceID

			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.FALSE
				   'Success
				Case TrueFalseErrorType.TRUE
					Exit Function
				Case TrueFalseErrorType.ERR
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					  typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Function
			End Select

			GetCreditorGroup = CLng(dtsDataset.Tables(0).Rows(0).Item("CreditorGroupID"))

		Catch myException As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myException, _
			  MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Builds an empty view with the same display and ID columns as the select, without ID or
	''' CreditorJournalID. It is used as the fallback when reading distributions throws. The view is
	''' returned even if a step here fails.
	''' </summary>
	Public Shared Function GetDefaultGLDistribution(ByVal typConnection As IConnectionVars) As DataView
		Dim dtvDataView As New DataView(New DataTable("Table"))
		Try

			Dim dtcColumns As DataColumnCollection = dtvDataView.Table.Columns
			dtcColumns.Add("GL_Location", GetType(String))
			dtcColumns.Add("GL_AcctNo", GetType(String))
			dtcColumns.Add("GL_AcctName", GetType(String))
			dtcColumns.Add("Description", GetType(String))
			dtcColumns.Add("Amount", GetType(Decimal))
			dtcColumns.Add("ForeignAmount", GetType(Decimal))
			dtcColumns.Add("GL_LocationID", GetType(Long))
			dtcColumns.Add("GL_AccountID", GetType(Long))
			dtcColumns.Add("CurrencyID", GetType(Long))


			Dim dtsDataSet As New DataSet
			' Putting the table in a DataSet gives dtvDataView.Table.DataSet a value, which
			' PopulateDistributions reads.
			dtsDataSet.Tables.Add(dtvDataView.Table)

			gcmlFunction.SetDefault(dtsDataSet, "")

		Catch myException As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
			  myException, MsgBoxStyle.Critical)
		End Try
		Return dtvDataView
	End Function



	''' <summary>
	''' Returns the database view for the built select. Only an exception falls back to the empty
	''' default view.
	''' </summary>
	Public Shared Function GetGLDistributions(ByVal lCreditorJournalID As Long, _
	  ByVal bExcludeTradeCreditor As Boolean, _
	  ByVal typConnection As IConnectionVars, _
	  Optional ByVal lCurrencyID As Long = -1) As DataView

		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_FMS_CreditorJournalDist(lCreditorJournalID, typConnection, bExcludeTradeCreditor, lCurrencyID)

			Return typConnection.dbcConnector.GetDataView(strSQL)

		Catch myException As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
			  myException, MsgBoxStyle.Critical)
			Return GetDefaultGLDistribution(typConnection)
		End Try
	End Function


	''' <summary>
	''' Resizes the array to the view's Count and fills it by index. An empty view gives ReDim to
	''' -1, a zero-length array, so a later save only deletes. Rows are read from the first table of
	''' the view's DataSet by raw index, so a sort or filter on the view does not change which rows
	''' are read.
	''' </summary>
	Friend Shared Sub PopulateDistributions(ByVal typJournal As cls_FMS_CreditorJournal, _
	  ByVal dtvDataView As DataView, _
	  ByVal typConnection As IConnectionVars)

		Try
			ReDim typJournal.JournalDistributions(dtvDataView.Count - 1)

			Dim i As Integer
			For i = 0 To dtvDataView.Count - 1
				Dim typCreditorJournalToDistribute As cls_FMS_CreditorJournalDist
				typCreditorJournalToDistribute = Populate_FMS_CreditorJournalDist(dtvDataView.Table.DataSet, typConnection, i)
				typJournal.JournalDistributions(i) = typCreditorJournalToDistribute
			Next i

		Catch myException As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myException, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region

End Class
