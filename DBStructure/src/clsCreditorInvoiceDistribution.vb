' Reads and writes the distribution lines of a creditor invoice in the FMS_CreditorInvoiceDist
' table, and maps result rows onto cls_FMS_CreditorInvoiceDist objects. The GetSQL_ methods only
' build statement text; the Insert, Update and Save methods pass that text to
' typConnection.dbcConnector, and the read methods feed GetSQL_FMS_CreditorInvoiceDist into a
' DataView (GetGLDistributions) or an object array (GetCreditorInvoiceDistributions via
' Populate_FMS_CreditorInvoiceDist). Exceptions are caught and reported through
' typConnection.chlHandler.Err_Handler, after which each method hands back a fallback such as
' False, an empty array or a default object. The one piece of shared state is the creditor
' defaults cache, filled on the first query that excludes trade creditor lines.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Public Class clsCreditorInvoiceDistribution
#Region "Private Vars"
	''' <summary>
	''' Lazily created from the connection passed to the first GetSQL_FMS_CreditorInvoiceDist call
	''' that has bExcludeTradeCreditor set; every later call reuses it, whatever connection it is
	''' given.
	''' </summary>
	Private Shared _typCreditorDefaults As clsDefaultValueVar
#End Region

	''' <summary>
	''' Create a data view with the default structure
	''' </summary>
	Public Shared Function GetDefaultGLDistribution(typConnection As IConnectionVars) As DataView
		' Empty table whose column names match the display aliases of the SELECT in
		' GetSQL_FMS_CreditorInvoiceDist, so a grid bound to either source sees the same layout;
		' GetGLDistributions falls back to it on failure.
		Dim dtvGLDist As New DataView(New DataTable("Table"))
		Try
			With dtvGLDist.Table.Columns
				.Add("GL_Location", GetType(String))
				.Add("GL_AcctNo", GetType(String))
				.Add("GL_AcctName", GetType(String))
				.Add("Description", GetType(String))
				.Add("TaxInclAmount", GetType(Decimal))
				.Add("TaxCode", GetType(String))
				.Add("TaxID", GetType(Long))
				.Add("Amount", GetType(Decimal))
				.Add("ForeignAmount", GetType(Decimal))
				.Add("GL_LocationID", GetType(Long))
				.Add("GL_AccountID", GetType(Long))
				.Add("CurrencyID", GetType(Long))
			End With
			'Add default value
			Dim dtsDS As New DataSet
			' Putting the table into a DataSet is what lets gcmlFunction.SetDefault receive it,
			' and it also gives dtvGLDist.Table.DataSet a value, which PopulateDistributions reads
			' from.
			dtsDS.Tables.Add(dtvGLDist.Table)
			gcmlFunction.SetDefault(dtsDS, "")
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return dtvGLDist
	End Function

	''' <summary>
	''' Reads only row lRow of the first table; when the dataset is empty the freshly created object
	''' comes back with its default values, so callers cannot tell "no row" from a row of defaults.
	''' </summary>
	Public Shared Function Populate_FMS_CreditorInvoiceDist(dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInvoiceDist
		Dim typFMS_CreditorInvoiceDist As New cls_FMS_CreditorInvoiceDist
		Try
			'Check that dataset is not empty
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(lRow)
						typFMS_CreditorInvoiceDist.ID = .Item("ID")
						typFMS_CreditorInvoiceDist.CreditorInvoiceID = .Item("CreditorInvoiceID")
						typFMS_CreditorInvoiceDist.GL_AccountID = .Item("GL_AccountID")
						typFMS_CreditorInvoiceDist.GL_LocationID = .Item("GL_LocationID")
						typFMS_CreditorInvoiceDist.Description = .Item("Description").ToString
						typFMS_CreditorInvoiceDist.Amount = .Item("Amount")
						typFMS_CreditorInvoiceDist.ForeignAmount = .Item("ForeignAmount")
						typFMS_CreditorInvoiceDist.TaxID = .Item("TaxID")
						typFMS_CreditorInvoiceDist.TaxInclAmount = .Item("TaxInclAmount")
						typFMS_CreditorInvoiceDist.CurrencyID = .Item("CurrencyID")
					End With
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return typFMS_CreditorInvoiceDist
	End Function

	''' <summary>
	''' Rewrites one existing line selected by its ID; returns True only when ExecSQL reports
	''' success, and any other outcome is reported before False is returned.
	''' </summary>
	Public Shared Function UpdateFMS_CreditorInvoiceDist(typFMS_CreditorInvoiceDist As cls_FMS_CreditorInvoiceDist, typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Try
			'-- Declare a variable to hold the resultant SQL Statement
			Dim strSQL As String = ""
			strSQL = GetSQL_Update_FMS_CreditorInvoiceDist(typFMS_CreditorInvoiceDist, typConnection)
			'-- Execute the SQL Statement
			If typConnection.dbcConnector.ExecSQL(strSQL) Then
				bResult = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

	''' <summary>
	''' Replaces all lines of an invoice: every stored line for typCreditorInvoice.ID is deleted
	''' first, then every entry of InvoiceDistributions is inserted. The delete and the insert batch
	''' go through two separate ExecTransaction calls, and a False from either is returned without
	''' calling Err_Handler.
	''' </summary>
	Public Shared Function SaveInvoiceDistributions(typCreditorInvoice As cls_FMS_CreditorInvoice, typConnection As IConnectionVars) As Boolean
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_Delete_FMS_CreditorInvoiceDist(typCreditorInvoice.ID, typConnection)
			If Not typConnection.dbcConnector.ExecTransaction(strSQL) Then
				Return False
			End If
			strSQL = ""
			' A Nothing array throws here and ends in False; with zero entries the insert batch
			' stays an empty string.
			For i As Integer = 0 To typCreditorInvoice.InvoiceDistributions.Length - 1
				With typCreditorInvoice
					' Each line is stamped with the invoice's ID before its SQL is built, so the
					' caller's objects are changed and always end up tied to this invoice.
					.InvoiceDistributions(i).CreditorInvoiceID = .ID
					' Statements are joined with newlines into one batch, so the whole insert set
					' reaches the database in a single call.
					strSQL += GetSQL_Insert_FMS_CreditorInvoiceDist(.InvoiceDistributions(i), typConnection) & vbNewLine
				End With
			Next
			Return typConnection.dbcConnector.ExecTransaction(strSQL)
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function

	''' <summary>
	''' Inserts a single line without touching the invoice's other lines; CreditorInvoiceID must
	''' already be set on the object, since nothing here assigns it.
	''' </summary>
	Public Shared Function InsertFMS_CreditorInvoiceDist(typFMS_CreditorInvoiceDist As cls_FMS_CreditorInvoiceDist, typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Try
			'-- Declare a variable to hold the resultant SQL Statement
			Dim strSQL As String = ""
			strSQL = GetSQL_Insert_FMS_CreditorInvoiceDist(typFMS_CreditorInvoiceDist, typConnection)
			'-- Execute the SQL Statement
			If typConnection.dbcConnector.ExecSQL(strSQL) Then
				bResult = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

	''' <summary>
	''' ID is not in the column list, so its value is left to the database. Only Description passes
	''' through Str2SQL; the IDs and amounts are numbers concatenated straight into the text.
	''' </summary>
	Public Shared Function GetSQL_Insert_FMS_CreditorInvoiceDist(typFMS_CreditorInvoiceDist As cls_FMS_CreditorInvoiceDist, typConnection As IConnectionVars) As String
		Dim strSQL As String = ""
		Try
			With typFMS_CreditorInvoiceDist
				strSQL = " INSERT INTO [FMS_CreditorInvoiceDist] "
				strSQL &= " ( "
				strSQL &= "  [CreditorInvoiceID] "
				strSQL &= ", [GL_AccountID] "
				strSQL &= ", [GL_LocationID] "
				strSQL &= ", [Description] "
				strSQL &= ", [Amount] "
				strSQL &= ", [ForeignAmount] "
				strSQL &= ", [TaxID] "
				strSQL &= ", [TaxInclAmount] "
				strSQL &= ", [CurrencyID] "
				strSQL &= " ) "
				strSQL &= " VALUES "
				strSQL &= " ( "
				strSQL &= "  " & typFMS_CreditorInvoiceDist.CreditorInvoiceID
				strSQL &= ", " & typFMS_CreditorInvoiceDist.GL_AccountID
				strSQL &= ", " & typFMS_CreditorInvoiceDist.GL_LocationID
				strSQL &= ", " & typConnection.dbcConnector.Str2SQL(typFMS_CreditorInvoiceDist.Description)
				strSQL &= ", " & typFMS_CreditorInvoiceDist.Amount
				strSQL &= ", " & typFMS_CreditorInvoiceDist.ForeignAmount
				strSQL &= ", " & typFMS_CreditorInvoiceDist.TaxID
				strSQL &= ", " & typFMS_CreditorInvoiceDist.TaxInclAmount
				strSQL &= ", " & typFMS_CreditorInvoiceDist.CurrencyID
				strSQL &= " ) "
			End With
		Catch excError As Exception
			' On failure the returned text is a LogCriticalError call carrying the method name, so
			' a caller that executes the result runs that procedure instead of a half-built
			' statement.
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' Sets every stored column except ID and matches on ID, so an object whose ID was never loaded
	''' updates no row unless a row with that ID exists.
	''' </summary>
	Public Shared Function GetSQL_Update_FMS_CreditorInvoiceDist(typFMS_CreditorInvoiceDist As cls_FMS_CreditorInvoiceDist, typConnection As IConnectionVars) As String
		Dim strSQL As String = ""
		Try
			With typFMS_CreditorInvoiceDist
				strSQL = " UPDATE [FMS_CreditorInvoiceDist] "
				strSQL &= " SET "
				strSQL &= " [CreditorInvoiceID] = " & typFMS_CreditorInvoiceDist.CreditorInvoiceID
				strSQL &= ", [GL_AccountID] = " & typFMS_CreditorInvoiceDist.GL_AccountID
				strSQL &= ", [GL_LocationID] = " & typFMS_CreditorInvoiceDist.GL_LocationID
				strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(typFMS_CreditorInvoiceDist.Description)
				strSQL &= ", [Amount] = " & typFMS_CreditorInvoiceDist.Amount
				strSQL &= ", [TaxID] = " & typFMS_CreditorInvoiceDist.TaxID
				strSQL &= ", [TaxInclAmount] = " & typFMS_CreditorInvoiceDist.TaxInclAmount
				strSQL &= ", [ForeignAmount] = " & typFMS_CreditorInvoiceDist.ForeignAmount
				strSQL &= ", [CurrencyID] = " & typFMS_CreditorInvoiceDist.CurrencyID
				strSQL &= " WHERE "
				strSQL &= " [ID] "
				strSQL &= " = "
				strSQL &= typFMS_CreditorInvoiceDist.ID
			End With
		Catch excError As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' Removes every line of the invoice at once; SaveInvoiceDistributions runs this before
	''' reinserting.
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_CreditorInvoiceDist(lCreditorInvoiceID As Long, typConnection As IConnectionVars) As String
		Dim strSQL As String = ""
		Try
			strSQL = " DELETE [FMS_CreditorInvoiceDist] "
			strSQL &= " WHERE "
			strSQL &= " [CreditorInvoiceID] = " & lCreditorInvoiceID
		Catch excError As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' Builds the line query, optionally leaving out the trade creditor posting lines. Example:
	''' lCurrencyID 3 with operating currency 1 takes the foreign trade creditor account for
	''' currency 3, while -1, 0 or the operating currency take the domestic branches. When an
	''' account lookup fails or yields an ID below 1, the early Return hands back the still-empty
	''' string, not the LogCriticalError text.
	''' </summary>
	Public Shared Function GetSQL_FMS_CreditorInvoiceDist(lCreditorInvoiceID As Long, typConnection As IConnectionVars, Optional bExcludeTradeCreditor As Boolean = False, Optional lCurrencyID As Long = -1) As String
		Dim strSQL As String = ""
		' All four IDs start at 0; the secondary pair stays 0 unless the creditor group branch
		' fills it, and a 0 pair adds no filter.
		Dim lTradeGL_LocationID, lTradeGL_AccountID As Long
		Dim lSecondaryTradeGL_LocationID, lSecondaryTradeGL_AccountID As Long
		Try
			'Get the trade creditor GL
			If bExcludeTradeCreditor Then
				If _typCreditorDefaults Is Nothing Then
					_typCreditorDefaults = New clsDefaultValueVar(typConnection, "CREDITOR")
				End If
				' AndAlso means company info is only fetched when a positive currency ID was
				' given.
				If lCurrencyID > 0 AndAlso lCurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then
					If Not gcsiClient.GeneralLedger.SetForeignTradeCreditor_GLAccountID_GLLocationID(lCurrencyID, lTradeGL_AccountID, lTradeGL_LocationID) Then
						Return strSQL
					End If
				ElseIf _typCreditorDefaults.GetValue_DefaultValue("TRADECREDITOR_BY_CREDGROUP") = clsYesNoVar.Yes(typConnection) Then
					Dim lCredGroup As Long
					' Yields 0 when the invoice is not found or its group cannot be read.
					lCredGroup = GetCreditorGroup(lCreditorInvoiceID, typConnection)
					' The group account fills the secondary pair and the default trade creditor the primary pair.
					gcsiClient.GeneralLedger.SetTradeCreditors_ByCreditorGroup(lCredGroup, lSecondaryTradeGL_AccountID, lSecondaryTradeGL_LocationID)
					If Not gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(lTradeGL_AccountID, lTradeGL_LocationID) Then
						Return strSQL
					End If
				Else
					If Not gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(lTradeGL_AccountID, lTradeGL_LocationID) Then
						Return strSQL
					End If
				End If
				' Checks whichever branch filled the primary pair; the message keys go to
				' MLMsg_Handler.
				If lTradeGL_LocationID < 1 Then
					typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_1", MsgBoxStyle.Exclamation)
					Return strSQL
				End If
				If lTradeGL_AccountID < 1 Then
					typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_2", MsgBoxStyle.Exclamation)
					Return strSQL
				End If
			End If

			' The joins bring in several ID columns, so the SELECT is wrapped in a derived table
			' exposing one ID; that keeps the outer WHERE and ORDER BY ID unambiguous.
			strSQL = " SELECT * FROM " & vbNewLine
			strSQL &= "( SELECT " & vbNewLine
			strSQL &= "  [FMS_CreditorInvoiceDist].[ID] " & vbNewLine
			strSQL &= ", [CreditorInvoiceID] " & vbNewLine
			strSQL &= ", [FMS_CreditorInvoiceDist].[GL_AccountID] " & vbNewLine
			strSQL &= ", [FMS_CreditorInvoiceDist].[GL_LocationID] " & vbNewLine
			strSQL &= ", [FMS_CreditorInvoiceDist].[Description] " & vbNewLine
			strSQL &= ", [FMS_CreditorInvoiceDist].[Amount] " & vbNewLine
			strSQL &= ", [FMS_CreditorInvoiceDist].[ForeignAmount] " & vbNewLine
			strSQL &= ", [FMS_CreditorInvoiceDist].[TaxInclAmount] " & vbNewLine
			strSQL &= ", [FMS_CreditorInvoiceDist].[TaxID] " & vbNewLine
			strSQL &= ", [FMS_CreditorInvoiceDist].[CurrencyID] " & vbNewLine
			strSQL &= ", Tax.Code AS [TaxCode] " & vbNewLine
			strSQL &= ", [FMS_GL_Account].[GL_AccountNo] AS [GL_AcctNo] " & vbNewLine
			' GetSQL_MLField yields the language-specific name columns, matched by the two _ML
			' joins filtered on the current LanguageID; every join is LEFT, so a line with a
			' missing location, account or tax still appears, with NULL names.
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location") & vbNewLine
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "GL_AcctName") & vbNewLine
			strSQL &= " FROM [FMS_CreditorInvoiceDist] " & vbNewLine
			strSQL &= " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = [FMS_CreditorInvoiceDist].[GL_LocationID] " & vbNewLine
			strSQL &= " LEFT JOIN [FMS_GL_Location_ML] ON [FMS_GL_Location_ML].[GL_LocationID] = [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
			strSQL &= " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [FMS_CreditorInvoiceDist].[GL_AccountID] " & vbNewLine
			strSQL &= " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] " & vbNewLine
			strSQL &= " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] AND [FMS_Account_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
			strSQL &= " LEFT JOIN [Param] AS Tax ON [Tax].[ID] = [FMS_CreditorInvoiceDist].[TaxID] " & vbNewLine
			strSQL &= " ) AS [FMS_CreditorInvoiceDist] " & vbNewLine
			strSQL &= " WHERE [FMS_CreditorInvoiceDist].[CreditorInvoiceID] = " & lCreditorInvoiceID & vbNewLine

			If bExcludeTradeCreditor Then
				' NOT( location AND account ) removes only rows matching both IDs of the pair; a
				' line on the trade account at another location is kept.
				strSQL &= "   AND NOT ( " & vbNewLine
				strSQL &= "       [FMS_CreditorInvoiceDist].[GL_LocationID] = " & lTradeGL_LocationID & vbNewLine
				strSQL &= "   AND [FMS_CreditorInvoiceDist].[GL_AccountID] = " & lTradeGL_AccountID & vbNewLine
				strSQL &= "   ) " & vbNewLine

				' Both secondary IDs must be positive, so a creditor group with no mapped account
				' adds no second filter.
				If lSecondaryTradeGL_AccountID > 0 And lSecondaryTradeGL_LocationID > 0 Then
					strSQL &= "   AND NOT ( " & vbNewLine
					strSQL &= "       [FMS_CreditorInvoiceDist].[GL_LocationID] = " & lSecondaryTradeGL_LocationID & vbNewLine
					strSQL &= "   AND [FMS_CreditorInvoiceDist].[GL_AccountID] = " & lSecondaryTradeGL_AccountID & vbNewLine
					strSQL &= "   ) " & vbNewLine
				End If
			End If

			' Ordering by line ID gives a stable row order, which the index-based readers in this
			' class rely on.
			strSQL &= " ORDER BY ID"
		Catch excError As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' Looks up the creditor group of the invoice's creditor; returns 0 when nothing is found.
	''' Because of the LEFT JOIN a missing creditor yields NULL, and assigning that to a Long throws
	''' and is reported, still leaving 0.
	''' </summary>
	Public Shared Function GetCreditorGroup(lCreditorInvoiceID As Long, typConnection As IConnectionVars) As Long
		Dim lCredGroup As Long = 0
		Try
			Dim strSQL As String = ""
			strSQL &= " SELECT CreditorGroupID "
			strSQL &= " FROM FMS_CreditorInvoice" & vbTab
			strSQL &= " LEFT JOIN Creditor ON Creditor.ID = FMS_CreditorInvoice.CreditorID "
			strSQL &= " WHERE FMS_CreditorInvoice.ID = " & lCreditorInvoiceID
			Dim dtsDS As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDS)
				Case LANTAVIA.Enums.TrueFalseErrorType.False
					lCredGroup = dtsDS.Tables(0).Rows(0).Item("CreditorGroupID")
				Case LANTAVIA.Enums.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return lCredGroup
	End Function

	''' <summary>
	''' lCurrencyID defaults to Nothing, which is 0 for a Long; like the -1 default elsewhere it is
	''' not positive, so the domestic trade creditor branch is used. Any exception returns the empty
	''' GetDefaultGLDistribution view so bound controls keep their columns.
	''' </summary>
	Public Shared Function GetGLDistributions(lCreditorInvoiceID As Long, bExcludeTradeCreditor As Boolean, typConnection As IConnectionVars, Optional lCurrencyID As Long = Nothing) As DataView
		Dim dvInvoice As DataView
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_FMS_CreditorInvoiceDist(lCreditorInvoiceID, typConnection, bExcludeTradeCreditor, lCurrencyID)
			dvInvoice = typConnection.dbcConnector.GetDataView(strSQL)
			Return dvInvoice
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
			dvInvoice = GetDefaultGLDistribution(typConnection)
		End Try
		Return dvInvoice
	End Function

	''' <summary>
	''' Never excludes trade creditor lines, since the exclusion flag is left at its default.
	''' Returns an empty array when there are no rows, on a reported dataset error, or on an
	''' exception.
	''' </summary>
	Public Shared Function GetCreditorInvoiceDistributions(lCreditorInvoiceID As Long, typConnection As IConnectionVars) As cls_FMS_CreditorInvoiceDist()
		Dim typArray(-1) As cls_FMS_CreditorInvoiceDist
		Try
			Dim strSQL As String = ""
			Dim typInvoiceDists(-1) As cls_FMS_CreditorInvoiceDist
			strSQL = GetSQL_FMS_CreditorInvoiceDist(lCreditorInvoiceID, typConnection)
			Dim dtsDS As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDS)
				Case LANTAVIA.Enums.TrueFalseErrorType.False
					For i As Integer = 0 To dtsDS.Tables(0).Rows.Count - 1
						' The array grows by one per row, so its indexes match row indexes in the
						' dataset.
						ReDim Preserve typInvoiceDists(typInvoiceDists.Length)
						typInvoiceDists(typInvoiceDists.Length - 1) = Populate_FMS_CreditorInvoiceDist(dtsDS, typConnection, i)
					Next
				Case LANTAVIA.Enums.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
			Return typInvoiceDists
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return typArray
	End Function

	''' <summary>
	''' Sizes InvoiceDistributions to the view's Count but reads each row by index from the first
	''' table of the view's DataSet, so the view's sort and filter do not decide which rows are
	''' taken. The view must wrap Tables(0) of a DataSet, as the views from GetDefaultGLDistribution
	''' do.
	''' </summary>
	Public Shared Sub PopulateDistributions(typInvoice As cls_FMS_CreditorInvoice, dtvDataView As DataView, typConnection As IConnectionVars)
		Try
			' A Count of 0 gives ReDim (-1), an empty array, so the loop body never runs.
			ReDim typInvoice.InvoiceDistributions(dtvDataView.Count - 1)
			Dim typInvoiceDis As cls_FMS_CreditorInvoiceDist
			For iRow As Integer = 0 To dtvDataView.Count - 1
				typInvoiceDis = Populate_FMS_CreditorInvoiceDist(dtvDataView.Table.DataSet, typConnection, iRow)
				typInvoice.InvoiceDistributions(iRow) = typInvoiceDis
			Next
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
	End Sub

End Class
