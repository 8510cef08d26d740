' Moves debtor journal distribution lines between the FMS_DebtorJournalDist table and the journal
' object's JournalDistributions array, building every SQL statement as plain text. Saving deletes
' all of a journal's lines and re-inserts the array in one ExecTransaction batch. Reading runs the
' list query through GetGLDistributions into a DataView, which PopulateDistributions turns back
' into the array row by row via Populate_FMS_DebtorJournalDist. Failures are reported through
' chlHandler.Err_Handler instead of being thrown, so callers get blank objects, False, an empty
' view or a LogCriticalError statement. The only shared state is the debtor defaults cache used by
' the list query.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsDebtorJournalDistribution
    ''' <summary>
    ''' Lazily filled cache of the "DEBTOR" defaults, built on the first list query with
    ''' bExcludeTradeDebtor set and then reused by every later call, whatever connection those calls
    ''' pass in.
    ''' </summary>
    Private Shared _typDebtorDefaults As clsDefaultValueVar

    ''' <summary>
    ''' Reads row lRow of the DataSet's first table, so when rows come from a view, that view's
    ''' table must be table 0 of its DataSet. If the DataSet is empty, the object comes back with
    ''' its default field values. If a column is DBNull, the cast throws, the handler reports it,
    ''' and the fields filled so far are kept.
    ''' </summary>
    Public Shared Function Populate_FMS_DebtorJournalDist(dtsDataset As DataSet, typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_FMS_DebtorJournalDist
        Dim returnVal As New cls_FMS_DebtorJournalDist
        Dim enumReturn As TrueFalseErrorType

        Try
            ' DatasetIsEmpty has three outcomes: Error is reported, False_ means rows exist and
            ' are read, and True leaves returnVal blank.
            enumReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If enumReturn = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf enumReturn = TrueFalseErrorType.False_ Then
                With dtsDataset.Tables(0).Rows(lRow)
                    returnVal.ID = CType(.Item("ID"), Long)
                    returnVal.DebtorJournalID = CType(.Item("DebtorJournalID"), Long)
                    returnVal.GL_AccountID = CType(.Item("GL_AccountID"), Long)
                    returnVal.GL_LocationID = CType(.Item("GL_LocationID"), Long)
                    returnVal.Description = .Item("Description").ToString
                    returnVal.Amount = CType(.Item("Amount"), Double)
                    returnVal.ForeignAmount = CType(.Item("ForeignAmount"), Double)
                    returnVal.CurrencyID = CType(.Item("CurrencyID"), Long)
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Populate_FMS_DebtorJournalDist = returnVal
    End Function
    ''' <summary>
    ''' Replaces a journal's stored lines with the current array and returns the ExecTransaction
    ''' result. It returns False when building the batch throws.
    ''' </summary>
    Public Shared Function SaveJournalDistributions(typDebtorJournal As cls_FMS_DebtorJournal, typConnection As IConnectionVars) As Boolean
        Dim strSQL As String = ""
        Dim bExecute As Boolean
        Dim i As Integer

        ' Because the delete runs before the inserts, saving the same journal twice replaces its
        ' lines instead of doubling them.
        Try
            'delete old distributions for this journal
            strSQL = GetSQL_Delete_FMS_DebtorJournalDist(typDebtorJournal.ID, typConnection) & vbNewLine
            ' The delete and all inserts are collected first and sent together through a
            ' single ExecTransaction call.

            'insert new distributions for this journal
            For i = 0 To typDebtorJournal.JournalDistributions.Length - 1
                ' Each line's DebtorJournalID is overwritten with the journal's ID before its
                ' INSERT is built, so lines created before the journal had an ID still get linked.
                ' This changes the caller's objects in place.
                With typDebtorJournal
                    .JournalDistributions(i).DebtorJournalID = .ID
                End With
                strSQL = strSQL & GetSQL_Insert_FMS_DebtorJournalDist(typDebtorJournal.JournalDistributions(i), typConnection) & vbNewLine
            Next i

            ' With an empty array only the delete is sent.
            bExecute = typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bExecute = False
        End Try
        SaveJournalDistributions = bExecute
    End Function
    ''' <summary>
    ''' The column list leaves out ID, so no value is supplied for it. The text is returned, not
    ''' executed.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_DebtorJournalDist(typFMS_DebtorJournalDist As cls_FMS_DebtorJournalDist, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_DebtorJournalDist
                strSQL = " INSERT INTO [FMS_DebtorJournalDist] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [DebtorJournalID] "
                strSQL = strSQL & ", [GL_AccountID] "
                strSQL = strSQL & ", [GL_LocationID] "
                strSQL = strSQL & ", [Description] "
                strSQL = strSQL & ", [Amount] "
                strSQL = strSQL & ", [ForeignAmount] "
                strSQL = strSQL & ", [CurrencyID] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & .DebtorJournalID
                strSQL = strSQL & ", " & .GL_AccountID
                strSQL = strSQL & ", " & .GL_LocationID
                ' Description goes through Str2SQL, while the numeric IDs are concatenated
                ' directly.
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' InvariantCulture keeps the decimal point fixed. For example, 1234.5 is written
                ' as 1234.5 and not 1234,5, which would split into two values in the VALUES list
                ' under a comma-decimal culture.
                strSQL = strSQL & ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .ForeignAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .CurrencyID

                strSQL = strSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure, any partly built text is replaced by a call to LogCriticalError naming
            ' this method. A batch that includes this string therefore still contains a complete
            ' statement.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_FMS_DebtorJournalDist = strSQL
    End Function
    ''' <summary>
    ''' Rewrites every column of the single row whose ID matches the object's ID, including
    ''' DebtorJournalID. Amounts use the invariant formatting described for the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_DebtorJournalDist(typFMS_DebtorJournalDist As cls_FMS_DebtorJournalDist, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_DebtorJournalDist
                strSQL = " UPDATE [FMS_DebtorJournalDist] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & " [DebtorJournalID] = " & .DebtorJournalID
                strSQL = strSQL & ", [GL_AccountID] = " & .GL_AccountID
                strSQL = strSQL & ", [GL_LocationID] = " & .GL_LocationID
                strSQL = strSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL = strSQL & ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [ForeignAmount] = " & .ForeignAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [CurrencyID] = " & .CurrencyID
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                strSQL = strSQL & .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_FMS_DebtorJournalDist = strSQL
    End Function
    ''' <summary>
    ''' Targets every line of one journal by DebtorJournalID, not a single line.
    ''' SaveJournalDistributions relies on this to clear the journal before re-inserting.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_DebtorJournalDist(lDebtorJournalID As Long, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [FMS_DebtorJournalDist] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [DebtorJournalID] = " & lDebtorJournalID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_FMS_DebtorJournalDist = strSQL
    End Function
    ''' <summary>
    ''' Builds the list query for a journal. With bExcludeTradeDebtor set, it also removes the
    ''' trade-debtor line, the customer-group line and the rounding line, and flips the sign of
    ''' Amount and ForeignAmount.
    ''' </summary>
    Public Shared Function GetSQL_FMS_DebtorJournalDist(typDebtorJournal As cls_FMS_DebtorJournal, bExcludeTradeDebtor As Boolean, gcsiClient As Object, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Dim lTradeDebtorGLLocationID As Long = 0
            Dim lTradeDebtorGLAccountID As Long = 0
            Dim lTradeDebtorGLLocationID_Custom As Long = 0
            Dim lTradeDebtorGLAccountID_Custom As Long = 0
            Dim lTradeDebtorGLLocationID_Forex As Long = 0
            Dim lTradeDebtorGLAccountID_Forex As Long = 0
            If bExcludeTradeDebtor = True Then
                ' A journal counts as foreign when its CurrencyID is non-zero and differs from the
                ' company's operating currency. VB's And does not short-circuit, so GetCompanyInfo
                ' is called even when CurrencyID is 0.
                If typDebtorJournal.CurrencyID <> 0 And typDebtorJournal.CurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then
                    ' gcsiClient is typed Object, so these calls are late bound. The account and
                    ' location IDs come back through the ByRef arguments, and a False result ends
                    ' the method.
                    If Not gcsiClient.GeneralLedger.SetForeignTradeDebtors_GLAccountID_GLLocationID(typDebtorJournal.CurrencyID, lTradeDebtorGLAccountID, lTradeDebtorGLLocationID) Then Return strSQL
                    ' The forex rounding pair is not checked like the main pair below. It only
                    ' adds an exclusion further down when both of its IDs are positive.
                    If Not gcsiClient.GeneralLedger.SetForeignCurrencyRounding_GLAccountID_GLLocationID(lTradeDebtorGLAccountID_Forex, lTradeDebtorGLLocationID_Forex) Then Return strSQL
                Else
                    If Not gcsiClient.GeneralLedger.SetTradeDebtors_GLAccountID_GLLocationID(lTradeDebtorGLAccountID, lTradeDebtorGLLocationID) Then Return strSQL
                End If

                If _typDebtorDefaults Is Nothing Then
                    _typDebtorDefaults = New clsDefaultValueVar(typConnection, "DEBTOR")
                End If

                ' Both branches above must produce a positive trade-debtor location and account.
                ' Otherwise a multilingual warning is shown and no query is built.
                If lTradeDebtorGLLocationID < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("TradeDebtorAccount_1", MsgBoxStyle.Exclamation)
                    Return strSQL
                End If
                If lTradeDebtorGLAccountID < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("TradeDebtorAccount_2", MsgBoxStyle.Exclamation)
                    Return strSQL
                End If

                ' The stored default is read with Val and compared with the ID of the Yes option.
                ' Only in that case is the customer group's own trade-debtor pair looked up.
                If Val(_typDebtorDefaults.GetValue("TRADEDEBTOR_BY_CUSTGROUP", EnumReturnValue.Value)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                    Dim lCustomerGroupID As Long = GetCustomerGroup(typDebtorJournal.ID, typConnection)
                    ' The result of this call is not checked. If it sets nothing, the _Custom IDs
                    ' stay 0 and the matching exclusion is skipped.
                    gcsiClient.GeneralLedger.SetTradeDebtors_ByCustGroup(lCustomerGroupID, lTradeDebtorGLAccountID_Custom, lTradeDebtorGLLocationID_Custom)
                End If
            End If

            With typDebtorJournal

                ' The SELECT is wrapped in a derived table aliased back to FMS_DebtorJournalDist.
                ' The outer WHERE then filters on the inner output columns without qualifying
                ' them.
                strSQL = " SELECT * FROM ("
                strSQL = strSQL & " SELECT "
                strSQL = strSQL & "  [FMS_DebtorJournalDist].[ID] "
                strSQL = strSQL & ", [FMS_DebtorJournalDist].[DebtorJournalID] "
                strSQL = strSQL & ", [FMS_DebtorJournalDist].[GL_AccountID] "
                strSQL = strSQL & ", [FMS_DebtorJournalDist].[GL_LocationID] "
                strSQL = strSQL & ", [FMS_DebtorJournalDist].[Description] "
                If bExcludeTradeDebtor = True Then
                    ' The negated columns keep the names Amount and ForeignAmount, so consumers
                    ' read them the same way in both modes. For example, a stored 150.5 is
                    ' returned as -150.5.
                    strSQL = strSQL & ", [FMS_DebtorJournalDist].[Amount] * -1 AS [Amount] "
                    strSQL = strSQL & ", ( [FMS_DebtorJournalDist].ForeignAmount * -1) AS ForeignAmount "
                Else
                    strSQL = strSQL & ", [FMS_DebtorJournalDist].[Amount] "
                    strSQL = strSQL & ", [FMS_DebtorJournalDist].ForeignAmount "
                End If
                strSQL = strSQL & ", [FMS_DebtorJournalDist].CurrencyID "
                strSQL = strSQL & ", [FMS_GL_Account].[GL_AccountNo] AS [GL_AcctNo] "
                ' The location code and account name come from GetSQL_MLField under the column
                ' names GL_Location and GL_AcctName, the same names GetDefaultGLDistribution
                ' defines.
                strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location")
                strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "GL_AcctName")

                strSQL = strSQL & " FROM [FMS_DebtorJournalDist] "
                ' With left joins, a line is kept even if its location, account or translation is
                ' missing, and those display columns are then null.
                strSQL = strSQL & " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = "
                strSQL = strSQL & " [FMS_DebtorJournalDist].[GL_LocationID] "
                strSQL = strSQL & " LEFT JOIN [FMS_GL_Location_ML] ON [FMS_GL_Location_ML].[GL_LocationID] = "
                ' The language filter sits in the ON clause rather than the WHERE. A line without
                ' a translation in the current language therefore still appears.
                strSQL = strSQL & " [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
                strSQL = strSQL & " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [FMS_DebtorJournalDist].[GL_AccountID] "
                strSQL = strSQL & " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] "
                strSQL = strSQL & " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] "
                strSQL = strSQL & " AND [FMS_Account_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
                strSQL = strSQL & " ) AS [FMS_DebtorJournalDist] "
                strSQL = strSQL & " WHERE [DebtorJournalID] = " & .ID & vbNewLine
                If bExcludeTradeDebtor = True Then
                    ' A line is excluded only when its location and account both match the pair.
                    ' For trade debtors at location 3 and account 1200, a line (3, 1200) is
                    ' dropped but (4, 1200) is kept.
                    strSQL = strSQL & "   AND NOT ( "
                    strSQL = strSQL & "       [GL_LocationID] = " & lTradeDebtorGLLocationID
                    strSQL = strSQL & "   AND [GL_AccountID] = " & lTradeDebtorGLAccountID
                    strSQL = strSQL & "   ) " & vbNewLine
                    If lTradeDebtorGLLocationID_Custom > 0 And lTradeDebtorGLAccountID_Custom > 0 Then
                        strSQL = strSQL & "   AND NOT ( "
                        strSQL = strSQL & "       [GL_LocationID] = " & lTradeDebtorGLLocationID_Custom
                        strSQL = strSQL & "   AND [GL_AccountID] = " & lTradeDebtorGLAccountID_Custom
                        strSQL = strSQL & "   ) " & vbNewLine
                    End If
                    If lTradeDebtorGLLocationID_Forex > 0 And lTradeDebtorGLAccountID_Forex > 0 Then
                        strSQL = strSQL & "   AND NOT ( "
                        strSQL = strSQL & "       [GL_LocationID] = " & lTradeDebtorGLLocationID_Forex
                        strSQL = strSQL & "   AND [GL_AccountID] = " & lTradeDebtorGLAccountID_Forex
                        strSQL = strSQL & "   ) " & vbNewLine
                    End If
                End If
            End With
        Catch ex As Exception
            ' The failure text replaces the query, so a caller receives the LogCriticalError
            ' statement instead of the SELECT.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_FMS_DebtorJournalDist = strSQL
    End Function
    ''' <summary>
    ''' Returns the CustomGroupID of the journal's debtor, or 0 when the journal has no row. Because
    ''' of the left join, a missing debtor gives DBNull, the cast throws, the handler reports it,
    ''' and 0 is returned.
    ''' </summary>
    Public Shared Function GetCustomerGroup(lDebtorJournalID As Long, ByVal typConnection As IConnectionVars) As Long
        Dim lGroupID As Long = 0
        Try
            Dim gdsDataset As DataSet
            Dim enumReturn As TrueFalseErrorType

            Dim strSQL As String = ""
            strSQL = strSQL & " SELECT CustomGroupID "
            strSQL = strSQL & " FROM FMS_DebtorJournal "
            strSQL = strSQL & " LEFT JOIN Debtor ON Debtor.ID = FMS_DebtorJournal.DebtorID "
            strSQL = strSQL & " WHERE FMS_DebtorJournal.ID = " & lDebtorJournalID
            gdsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            enumReturn = typConnection.dbcConnector.DatasetIsEmpty(gdsDataset)

            If enumReturn = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf enumReturn = TrueFalseErrorType.False_ Then
                ' Only the first row is read. A journal ID selects at most one FMS_DebtorJournal
                ' row through this WHERE.
                With gdsDataset.Tables(0).Rows(0)
                    lGroupID = CType(.Item("CustomGroupID"), Long)
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetCustomerGroup = lGroupID

    End Function
    ''' <summary>
    ''' Builds an empty view with the same column names as the list query, for use when no real data
    ''' can be loaded. Amount and ForeignAmount are typed Decimal here.
    ''' </summary>
    Public Shared Function GetDefaultGLDistribution(typConnection As IConnectionVars) As DataView
        GetDefaultGLDistribution = New DataView(New DataTable("Table"))
        Try
            With GetDefaultGLDistribution.Table.Columns
                .Add("GL_Location", GetType(String))
                .Add("GL_AcctNo", GetType(String))
                .Add("GL_AcctName", GetType(String))
                .Add("Description", GetType(String))
                .Add("Amount", GetType(Decimal))
                .Add("ForeignAmount", GetType(Decimal))
                .Add("GL_LocationID", GetType(Long))
                .Add("GL_AccountID", GetType(Long))
                .Add("CurrencyID", GetType(Long))
            End With
            ' The table is placed in a new DataSet because SetDefault takes a DataSet, and a
            ' DataTable can belong to only one DataSet.
            Dim dtsDataSet As New DataSet
            dtsDataSet.Tables.Add(GetDefaultGLDistribution.Table)
            Mod_GlobalVariables.gcmlFunction.SetDefault(dtsDataSet, "")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Connects query building and execution. The query text from GetSQL_FMS_DebtorJournalDist goes
    ''' directly to GetDataView.
    ''' </summary>
    Public Shared Function GetGLDistributions(typDebtorJournal As cls_FMS_DebtorJournal, bExcludeTradeDebtor As Boolean, gcsiClient As Object, typConnection As IConnectionVars) As DataView
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_FMS_DebtorJournalDist(typDebtorJournal, bExcludeTradeDebtor, gcsiClient, typConnection)
            GetGLDistributions = typConnection.dbcConnector.GetDataView(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' If anything here throws, the caller still gets a view with the expected columns
            ' instead of Nothing.
            GetGLDistributions = GetDefaultGLDistribution(typConnection)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the journal's array from the view, one entry per view row, read by index from the
    ''' DataSet behind the view.
    ''' </summary>
    Public Shared Sub PopulateDistributions(typJournal As cls_FMS_DebtorJournal, dtvDataView As DataView, typConnection As IConnectionVars)
        Try
            ' ReDim without Preserve discards the previous entries. A view with 0 rows gives
            ' ReDim(-1), an empty array, and the loop does not run.
            ReDim typJournal.JournalDistributions(dtvDataView.Count - 1)
            Dim i As Integer
            For i = 0 To dtvDataView.Count - 1
                ' Populate_FMS_DebtorJournalDist reads Tables(0) of this DataSet at index i, so
                ' the view's table must be the DataSet's first table.
                typJournal.JournalDistributions(i) = Populate_FMS_DebtorJournalDist(dtvDataView.Table.DataSet, typConnection, i)
            Next i
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
