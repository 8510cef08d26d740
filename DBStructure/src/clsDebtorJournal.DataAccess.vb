''' <summary>
''' Maps rows of the FMS_DebtorJournal table to and from the debtor journal entity by building
''' SELECT, INSERT, UPDATE and DELETE text from the entity's values and running it through the
''' connection's connector. Reads go from GetFMS_DebtorJournal by ID to the clause overload, then
''' GetSQL_FMS_DebtorJournal, Populate_FMS_DebtorJournal and PopulateDebtor, which attaches the
''' debtor and its two addresses. Writes run the journal SQL and SaveJournalDistributions on the
''' shared connector's transaction, committing only when every step returns True and rolling back
''' otherwise. Every method catches exceptions and passes them to the connection's error handler,
''' then returns a blank entity, False, or a LogCriticalError statement in place of the SQL.
''' </summary>
Public Class clsDebtorJournal

  '''  <summary>
  ''' Populate the cls_FMS_DebtorJournal BO
  ''' </summary>
  Public Shared Function Populate_FMS_DebtorJournal(ByVal dtsDataset As DataSet,
                                     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                     Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_FMS_DebtorJournal
    ' Created before the Try so that an empty dataset, a connector error or an exception still
    ' returns a blank entity rather than Nothing.
    Dim typFMS_DebtorJournal As New LANTAVIA.Entities.cls_FMS_DebtorJournal
    'Initialise Support Vars
    Dim dtrDatarow As DataRow
    Dim tfeReturn As LANTAVIA.Enums.TrueFalseErrorType
    Try
      'Check for Errors -> Empty dataset
      tfeReturn = typConnection.dbcConnector.DatasetIsEmpty((dtsDataset))
      ' DatasetIsEmpty gives three outcomes: Err logs the connector's last exception, True (empty)
      ' leaves the entity blank, and only False_ fills it from the row.
      If Not tfeReturn = LANTAVIA.Enums.TrueFalseErrorType.Err Then
        If tfeReturn = LANTAVIA.Enums.TrueFalseErrorType.False_ Then
          'Assumes only 1 row will ever be returned from the DB per instance
          dtrDatarow = dtsDataset.Tables(0).Rows(lRow)
          With typFMS_DebtorJournal
            ' Columns assigned without an IsDBNull check must hold values; a DBNull in one of them
            ' throws, and the entity returns with only the fields set before it.
            .ID = dtrDatarow("ID")
            ' ToString turns a DBNull JournalNo into an empty string instead of throwing;
            ' Reference is read the same way.
            .JournalNo = dtrDatarow("JournalNo").ToString
            .InvoiceID = dtrDatarow("InvoiceID")
            .ReasonID = dtrDatarow("ReasonID")
            .JournalUpdated = dtrDatarow("JournalUpdated")
            .IsDistributed = dtrDatarow("IsDistributed")
            .DebtorID = dtrDatarow("DebtorID")
            .Amount = dtrDatarow("Amount")
            ' The two dates may be NULL; in that case the entity keeps whatever default value it
            ' was created with.
            If Not IsDBNull(dtrDatarow("JournalDate")) Then
              .JournalDate = dtrDatarow("JournalDate")
            End If
            If Not IsDBNull(dtrDatarow("DueDate")) Then
              .DueDate = dtrDatarow("DueDate")
            End If
            .GLPeriodID = dtrDatarow("GLPeriodID")
            .StatusID = dtrDatarow("StatusID")
            .CurrencyID = dtrDatarow("CurrencyID")
            .ExchangeRate = dtrDatarow("ExchangeRate")
            .Reference = dtrDatarow("Reference").ToString
          End With
        End If
      Else 'Error returned by function
        'Log Error
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End If
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return typFMS_DebtorJournal
  End Function

  ''' <summary>
  ''' Loads the debtor named by the journal's DebtorID, fills its postal and operational addresses,
  ''' and only then attaches it, so the address IDs are read from the freshly loaded debtor.
  ''' </summary>
  Public Shared Sub PopulateDebtor(ByVal typDebtorJournal As LANTAVIA.Entities.cls_FMS_DebtorJournal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

    Dim strSql As String
    Dim debDebtor As LANTAVIA.Entities.cls_Debtor


    Try
      strSql = ""
      'Build Basic SQL
      strSql = clsDebtor.GetSQL_Debtor(" WHERE ID = " & typDebtorJournal.DebtorID.ToString, typConnection, False)
      debDebtor = clsDebtor.Populate_Debtor(typConnection.dbcConnector.GetDataSet(strSql), typConnection, 0, False)

      'Populate Address 
      clsAddress.GetAddress(typConnection, debDebtor.PostalAddressID, debDebtor.PostalAddress)
      clsAddress.GetAddress(typConnection, debDebtor.OperationalAddressID, debDebtor.OperationalAddress)

      ' Assigned last, so an exception in any earlier step leaves the journal's existing _Debtor
      ' untouched.
      typDebtorJournal._Debtor = debDebtor

    Catch Exc As Exception
      'Log Error 
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Update the FMS_DebtorJournal record defined in the passed cls_FMS_DebtorJournal BO
  ''' </summary>
  ''' <returns>True if updated OK</returns>
  Public Shared Function UpdateFMS_DebtorJournal(ByVal typFMS_DebtorJournal As LANTAVIA.Entities.cls_FMS_DebtorJournal,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    ' Steps are chained: the update runs, distributions are saved only if it succeeded, and commit
    ' is tried only if both succeeded; a False at any point, including from the commit, rolls back
    ' and logs the connector's last error.
    Dim bolReturn As Boolean = False

    Try
      Dim strSQL As String = ""
      typConnection.dbcConnector.BeginTransaction()
      strSQL = GetSQL_Update_FMS_DebtorJournal(typFMS_DebtorJournal, typConnection)
      bolReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
      If bolReturn Then
        bolReturn = clsDebtorJournalDistribution.SaveJournalDistributions(typFMS_DebtorJournal, typConnection)
      End If
      If bolReturn = True Then
        bolReturn = typConnection.dbcConnector.CommitTransaction()
      End If
      If bolReturn = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End If
    Catch Exc As Exception
      ' The exception path also rolls back, and it does so even when the exception came from
      ' BeginTransaction itself.
      typConnection.dbcConnector.RollbackTransaction()
      bolReturn = False
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return bolReturn
  End Function

  Public Shared Function InsertFMS_DebtorJournal(ByVal typFMS_DebtorJournal As LANTAVIA.Entities.cls_FMS_DebtorJournal, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bInTransaction As Boolean = False,
                       Optional lWarehouseID As Long = 0) As Boolean
    Dim bolReturn As Boolean = False
    Try
      Dim strSQL As String = ""
      ' With the default lWarehouseID of 0 the prefix comes from whatever
      ' GetOrderNumberPrefix_IfUsed returns for warehouse 0.
      Dim sOrderNumberPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(lWarehouseID, typConnection)
      ' When bInTransaction is True the caller owns the transaction. This method then neither
      ' begins, commits nor rolls back, so the caller must act on a False result.
      If bInTransaction = False Then
        typConnection.dbcConnector.BeginTransaction()
      End If
      ' The batch declares @JournalNo and sets it from the SQL expression GenerateNumber returns,
      ' so the INSERT from GetSQL_Insert_FMS_DebtorJournal can reference it; the entity's own
      ' JournalNo is not written on insert and is not updated afterwards.
      strSQL = "DECLARE @JournalNo AS nvarchar(20) "
      strSQL += " SET @JournalNo = (" & clsCommonFunctions.GenerateNumber("DEBTOR_JOURNAL", typConnection, sOrderNumberPrefix, "", False, "", 0, False) & " ) " & vbCrLf
      strSQL += GetSQL_Insert_FMS_DebtorJournal(typFMS_DebtorJournal, typConnection)
      bolReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
      If bolReturn = True Then
        ' The new identity is written into the entity before the later steps, so
        ' SaveJournalDistributions and the auto-update receive it through the entity and its ID.
        typFMS_DebtorJournal.ID = typConnection.dbcConnector.Identity()
      End If
      If bolReturn = True Then
        bolReturn = clsDebtorJournalDistribution.SaveJournalDistributions(typFMS_DebtorJournal, typConnection)
      End If

      'Auto Journal Mapping 
      If bolReturn = True AndAlso clsClientPreferences.GetClientPrefDefaultID("AUTO_UPDATE", typConnection) = clsYesNoVar.Yes(typConnection) Then
        ' Runs only when the AUTO_UPDATE client preference equals Yes, inside the same
        ' transaction, so its failure also undoes the insert when this method owns the
        ' transaction.
        bolReturn = New clsDebtorJournalUpdate(typConnection).UpdateJournal(typFMS_DebtorJournal.ID, True, typFMS_DebtorJournal, False)
      End If


      ' Commit and rollback happen only in owned mode; in caller-owned mode a False result is
      ' simply returned with the work still pending in the caller's transaction.
      If bInTransaction = False Then
        If bolReturn = True Then
          bolReturn = typConnection.dbcConnector.CommitTransaction()
        End If
        If bolReturn = False Then
          typConnection.dbcConnector.RollbackTransaction()
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        End If
      End If
    Catch Exc As Exception
      'Log Error 
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)

      ' In caller-owned mode the exception is logged and False returned, but nothing is rolled
      ' back here.
      bolReturn = False
      If bInTransaction = False Then
        typConnection.dbcConnector.RollbackTransaction()
      End If
    End Try
    Return bolReturn
  End Function

  ''' <summary>
  ''' Get the Insert SQL for the passed cls_FMS_DebtorJournal BO
  ''' </summary>
  ''' <returns>returns Insert SQL for an FMS_DebtorJournal</returns>
  Public Shared Function GetSQL_Insert_FMS_DebtorJournal(ByVal typFMS_DebtorJournal As LANTAVIA.Entities.cls_FMS_DebtorJournal,
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    ' Values are concatenated as literals. Amount and ExchangeRate use the invariant culture, so
    ' 1234.5 is written as "1234.5" even where the thread culture would write "1234,5", which SQL
    ' would read as two values. Dates and Reference go through the connector's Date2SQL and
    ' Str2SQL.
    Dim strSQL As String = ""
    Try
      With typFMS_DebtorJournal
        strSQL = " INSERT INTO [FMS_DebtorJournal] "
        strSQL += " ( "
        strSQL += "  [JournalNo] "
        strSQL += ", [InvoiceID] "
        strSQL += ", [ReasonID] "
        strSQL += ", [JournalUpdated] "
        strSQL += ", [IsDistributed] "
        strSQL += ", [DebtorID] "
        strSQL += ", [Amount] "
        strSQL += ", [JournalDate] "
        strSQL += ", [DueDate] "
        strSQL += ", [GLPeriodID] "
        strSQL += ", [StatusID] "
        strSQL += ", [CurrencyID] "
        strSQL += ", [ExchangeRate] "
        strSQL += ", [Reference] "
        strSQL += " ) "
        strSQL += " VALUES "
        strSQL += " ( "
        ' @JournalNo must be declared earlier in the same batch, as InsertFMS_DebtorJournal does;
        ' executed on its own this statement fails.
        strSQL += "  @JournalNo "
        strSQL += ", " & .InvoiceID
        strSQL += ", " & .ReasonID
        strSQL += ", " & .JournalUpdated
        strSQL += ", " & .IsDistributed
        strSQL += ", " & .DebtorID
        strSQL += ", " & Convert.ToString(.Amount, System.Globalization.CultureInfo.InvariantCulture)
        strSQL += ", " & typConnection.dbcConnector.Date2SQL(.JournalDate)
        strSQL += ", " & typConnection.dbcConnector.Date2SQL(.DueDate)
        strSQL += ", " & .GLPeriodID
        strSQL += ", " & .StatusID
        strSQL += ", " & .CurrencyID
        strSQL += ", " & Convert.ToString(.ExchangeRate, System.Globalization.CultureInfo.InvariantCulture)
        strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Reference)
        strSQL += " ) "
      End With
    Catch Exc As Exception
      ' On an exception the caller receives this EXEC statement instead of the INSERT, so
      ' executing the result runs the logging procedure and inserts nothing.
      strSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
      'Log Error 
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function


  ''' <summary>
  ''' Update the DB with the settings for the given FMS_DebtorJournal based on the passed cls_FMS_DebtorJournal business object
  ''' </summary>
  ''' <returns>Update SQL for an FMS_DebtorJournal</returns>
  Public Shared Function GetSQL_Update_FMS_DebtorJournal(ByVal typFMS_DebtorJournal As LANTAVIA.Entities.cls_FMS_DebtorJournal,
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    ' Writes every column, including JournalNo, from the entity and matches the row by ID; Amount
    ' and ExchangeRate use the invariant culture here as well.
    Dim strSQL As String = ""
    Try
      With typFMS_DebtorJournal
        strSQL = " UPDATE [FMS_DebtorJournal] "
        strSQL += " SET "
        strSQL += " [JournalNo] = " & typConnection.dbcConnector.Str2SQL(.JournalNo) & ", "
        strSQL += " [InvoiceID] = " & .InvoiceID & ", "
        strSQL += " [ReasonID] = " & .ReasonID & ", "
        strSQL += " [JournalUpdated] = " & .JournalUpdated & ", "
        strSQL += " [IsDistributed] = " & .IsDistributed & ", "
        strSQL += " [DebtorID] = " & .DebtorID & ", "
        strSQL += " [Amount] = " & Convert.ToString(.Amount, System.Globalization.CultureInfo.InvariantCulture) & ", "
        strSQL += " [JournalDate] = " & typConnection.dbcConnector.Date2SQL(.JournalDate) & ", "
        strSQL += " [DueDate] = " & typConnection.dbcConnector.Date2SQL(.DueDate) & ", "
        strSQL += " [StatusID] = " & .StatusID & ", "
        strSQL += " [GLPeriodID] = " & .GLPeriodID & ", "
        strSQL += " [CurrencyID] = " & .CurrencyID & ", "
        strSQL += " [ExchangeRate] = " & Convert.ToString(.ExchangeRate, System.Globalization.CultureInfo.InvariantCulture) & ", "
        strSQL += " [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference) & " "
        strSQL += " WHERE "
        strSQL += " [ID] "
        strSQL += " = "
        ' &= concatenates the numeric ID as text, whereas += with a String and a numeric operand
        ' would make Visual Basic attempt numeric addition.
        strSQL &= .ID
      End With
    Catch Exc As Exception
      ' As in the other SQL builders, a failure returns the logging call instead of the UPDATE.
      strSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
      'Log Error 
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function

  Public Shared Function GetSQL_Delete_FMS_DebtorJournal(ByVal typFMS_DebtorJournal As LANTAVIA.Entities.cls_FMS_DebtorJournal,
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      ' Only builds the statement and does not execute it; the statement touches the journal row
      ' alone, matched by ID.
      strSQL = " DELETE [FMS_DebtorJournal] "
      strSQL += " WHERE "
      strSQL += " [ID] = " & typFMS_DebtorJournal.ID
    Catch Exc As Exception
      strSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
      'Log Error 
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function


  ''' <summary>
  ''' Get SQL to pull common FMS_DebtorJournal data. Allows dynamic "where" clause to be
  ''' passed to single SQL source
  ''' </summary>
  ''' <param name="sCondition">Select filtering</param>
  ''' <returns>SQL to pull FMS_DebtorJournal data</returns>
  Public Shared Function GetSQL_FMS_DebtorJournal(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

    Dim strSQL As String = ""

    Try
      strSQL = " SELECT "
      strSQL += "  [ID] "
      strSQL += ", [JournalNo] "
      strSQL += ", [InvoiceID] "
      strSQL += ", [ReasonID] "
      strSQL += ", [JournalUpdated] "
      strSQL += ", [IsDistributed] "
      strSQL += ", [DebtorID] "
      strSQL += ", [Amount] "
      strSQL += ", [JournalDate] "
      strSQL += ", [DueDate] "
      strSQL += ", [GLPeriodID] "
      strSQL += ", [StatusID] "
      strSQL += ", [CurrencyID] "
      strSQL += ", [ExchangeRate] "
      strSQL += ", [Reference] "
      strSQL += " FROM [FMS_DebtorJournal] "
      ' sCondition is appended verbatim, so it must supply its own leading space and keyword, for
      ' example " WHERE [ID] = 5"; the column list is the same one Populate_FMS_DebtorJournal
      ' reads.
      strSQL += sCondition
    Catch Exc As Exception
      strSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
      'Log Error 
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Builds the statement that sets the JournalUpdated flag. With bIsReverse the status becomes
  ''' Reversed and GLPeriodID becomes 0, ignoring lGLPeriodID; otherwise the status is Saved and the
  ''' period is stored. For example, journal 12 reversed gives "[GLPeriodID] = 0 WHERE [ID] = 12".
  ''' </summary>
  Public Shared Function GetSQL_UpdateJournalUpdatedFlag(lJournalID As Long, ynValue As LANTAVIA.Enums.YesNoType, lGLPeriodID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bIsReverse As Boolean = False) As String

    Dim strSQL As String = ""

    Try
      strSQL = " UPDATE [FMS_DebtorJournal] "
      strSQL += " SET "
      strSQL += " [JournalUpdated] = " & ynValue & ", "
      strSQL += " [StatusID] = " & clsJournalStatus.JournalStatusID(If(bIsReverse, eJournalStatus.Reversed, eJournalStatus.Saved), typConnection) & ", "
      strSQL += " [GLPeriodID] = " & If(bIsReverse, 0, lGLPeriodID) & " "
      strSQL += " WHERE "
      ' The trailing line break keeps the next statement on its own line when several returned
      ' statements are appended into one batch.
      strSQL += " [ID] = " & lJournalID & " " & vbCrLf

    Catch Exc As Exception
      strSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
      'Log Error 
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Status follows the flag: Yes maps to Distributed, and any other value maps to Saved, while
  ''' IsDistributed stores the value itself.
  ''' </summary>
  Public Shared Function GetSQL_UpdateJournalDistributedFlag(lJournalID As Long, ynValue As LANTAVIA.Enums.YesNoType, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim strSQL As String = ""

    Try
      strSQL = " UPDATE [FMS_DebtorJournal] "
      strSQL += " SET "
      If ynValue = LANTAVIA.Enums.YesNoType.Yes Then
        strSQL += " [StatusID] = " & clsJournalStatus.JournalStatusID(eJournalStatus.Distributed, typConnection) & ", "
      Else
        strSQL += " [StatusID] = " & clsJournalStatus.JournalStatusID(eJournalStatus.Saved, typConnection) & ", "
      End If
      strSQL += " [IsDistributed] = " & ynValue & " "
      strSQL += " WHERE "
      strSQL += " [ID] = " & lJournalID & " " & vbCrLf

    Catch Exc As Exception
      strSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
      'Log Error 
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Forwards to the clause overload with an ID filter; the entity created here is replaced by the
  ''' one that overload returns.
  ''' </summary>
  Public Shared Function GetFMS_DebtorJournal(ByVal lFMS_DebtorJournalID As Long,
                                              ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_DebtorJournal
    Dim typFMS_DebtorJournal As New LANTAVIA.Entities.cls_FMS_DebtorJournal

    Try
      'Get FMS_DebtorJournal
      typFMS_DebtorJournal = GetFMS_DebtorJournal(" WHERE [ID] = " & lFMS_DebtorJournalID, typConnection)
    Catch Exc As Exception
      'Log Error 
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return typFMS_DebtorJournal
  End Function

  ''' <summary>
  ''' Only the first row of the result is used, so a clause that matches several journals yields the
  ''' first. PopulateDebtor runs even when nothing matched, so it then loads the debtor for the
  ''' blank entity's DebtorID.
  ''' </summary>
  Public Shared Function GetFMS_DebtorJournal(ByVal sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_DebtorJournal
    Dim typFMS_DebtorJournal As New LANTAVIA.Entities.cls_FMS_DebtorJournal

    Try
      Dim strSQL As String = ""
      strSQL = GetSQL_FMS_DebtorJournal(typConnection, sSearchClause)
      typFMS_DebtorJournal = Populate_FMS_DebtorJournal(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
      PopulateDebtor(typFMS_DebtorJournal, typConnection)

    Catch Exc As Exception
      'Log Error 
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return typFMS_DebtorJournal
  End Function

  ''' <summary>
  ''' Maps the enum to its stored status ID through clsJournalStatus and runs the single UPDATE
  ''' through CompleteTransaction; the Boolean it returns is passed back, and False is returned on
  ''' an exception.
  ''' </summary>
  Public Shared Function UpdateJournalStatus(lJournalID As Long, eJnlStatus As eJournalStatus,
                     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Dim bReturn As Boolean = False

    Try
      Dim sSQL As String = ""
      sSQL = " UPDATE [FMS_DebtorJournal] "
      sSQL += " SET [StatusID] = " & clsJournalStatus.JournalStatusID(eJnlStatus, typConnection)
      sSQL += " WHERE [ID] = " & lJournalID
      bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try

    Return bReturn

  End Function

End Class
