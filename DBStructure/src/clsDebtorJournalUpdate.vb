' Posts a debtor journal to the ledger, either as a forward update or as a reversal, and writes
' the matching debtor transaction, monthly movement and yearly movement. GenerateJournalUpdate
' builds one instance and calls UpdateJournal for each row ID. UpdateJournal checks the journal's
' status, the latest balance (for reversals), the GL period and a record lock. It then runs the
' journal flag and debtor balance SQL, followed by InsertDebtorTransaction, InsertMonthlyMovement
' and InsertYearlyMovement in that order, stopping at the first failure. Type IDs are looked up
' once and held in shared fields for every instance, while lock refusals collect in _sMessage for
' the batch caller.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.InterfacesWin

Public Class clsDebtorJournalUpdate
    ''' <summary>
    ''' Shared parameter IDs filled by the first constructor; because they are shared, later
    ''' instances reuse them without another lookup.
    ''' </summary>
    Public Shared _lJournalTxnTypeID, _lReverseJournalTxnTypeID, _lDocTypeID, _lLockTypeID, _lInvoiceDocTypeID As Int64
    ''' <summary>
    ''' Collects one tab-prefixed, CRLF-terminated line per journal refused by the record lock;
    ''' GenerateJournalUpdate trims the final CRLF before showing it.
    ''' </summary>
    Public _sMessage As String
    ''' <summary>
    ''' Lock built for the journal currently being posted; each UpdateJournal call replaces it.
    ''' </summary>
    Private _typRecordLock As cls_RecordLock
    Private _typConnection As IConnectionVars

    Public Sub New(ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection

            ' Only _lJournalTxnTypeID is tested, so the other four shared IDs are assumed to be
            ' set whenever it is non-zero.
            If _lJournalTxnTypeID = 0 Then
                _lJournalTxnTypeID = _typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE", SearchParam_Types.SPT_RECORD, 6, SearchParam_SortByTypes.SBT_NAME)
                _lReverseJournalTxnTypeID = _typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE", SearchParam_Types.SPT_RECORD, 12, SearchParam_SortByTypes.SBT_NAME)
                _lDocTypeID = _typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.SPT_RECORD, 12, SearchParam_SortByTypes.SBT_NAME)
                _lLockTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.SPT_RECORD, 31, SearchParam_SortByTypes.SBT_NAME)
                _lInvoiceDocTypeID = _typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.SPT_RECORD, 1, SearchParam_SortByTypes.SBT_NAME)
            End If
        Catch ex As Exception
            ' Errors are reported rather than rethrown, so the instance can still be used with
            ' whatever IDs were set before the failure.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Posts every row of dtlTable as a forward update (never a reversal). It returns False only
    ''' for a null table or an exception, so journals that were skipped or failed individually still
    ''' give True.
    ''' </summary>
    Public Shared Function GenerateJournalUpdate(ByVal dtlTable As DataTable, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If IsNothing(dtlTable) Then Return False

            Dim intIndex As Integer
            ' A single instance serves all rows so that lock messages from every journal gather in
            ' one _sMessage.
            Dim objDebtorJournalUpdate As New clsDebtorJournalUpdate(typConnection)
            Dim sMsg As String = ""

            With dtlTable
                For intIndex = 0 To .Rows.Count - 1
                    ' bInTransaction is False, so UpdateJournal opens and commits or rolls back
                    ' its own transaction per journal; the per-row result is ignored.
                    objDebtorJournalUpdate.UpdateJournal(.Rows(intIndex).Item("ID"), False, Nothing, False)
                Next
            End With

            If Not objDebtorJournalUpdate._sMessage = "" Then
                sMsg = objDebtorJournalUpdate._sMessage
                ' Drops the two-character vbCrLf that ends the last lock line, leaving the message
                ' ready for display.
                sMsg = sMsg.Substring(0, sMsg.Length - 2)
                typConnection.chlHandler.MLMsg_Handler("stdRecordsLocked", MsgBoxStyle.Exclamation, sMsg)
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts or reverses one journal. A supplied typJournal skips the reload but is modified, since
    ''' a reversal negates its Amount in place. With bInTransaction True the caller owns the
    ''' transaction, and this method neither begins, commits nor rolls back. Returns True only when
    ''' every step, and the commit when owned, succeeded.
    ''' </summary>
    Public Function UpdateJournal(ByVal lJournalID As Int64, Optional ByVal bInTransaction As Boolean = False, Optional ByVal typJournal As cls_FMS_DebtorJournal = Nothing, Optional ByVal bIsReverse As Boolean = False) As Boolean
        Dim typCalendar As New cls_FMS_GL_Calendar
        Dim sSQL As String = ""
        Dim sLogSQL As String = ""
        Dim bRet As Boolean
        Dim eNewFlag As YesNoType
        Dim eEntityType As ENumAuditLog_SourceName

        Try
            'Ensure the journal is still in the correct state when running the reverse/update functions
            If typJournal Is Nothing Then
                ' Journal is reloaded by ID so the status check below sees its current database
                ' state.
                sSQL = clsDebtorJournal.GetSQL_FMS_DebtorJournal(_typConnection, " WHERE ID = " & lJournalID)
                typJournal = clsDebtorJournal.Populate_FMS_DebtorJournal(_typConnection.dbcConnector.GetDataSet(sSQL), _typConnection, 0)
            End If

            'Status: Entered
            If ((Not bIsReverse) And (Not typJournal.StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.JS_ENTERED, _typConnection))) Or (bIsReverse And (Not typJournal.StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.JS_UPDATED, _typConnection))) Then
                ' A forward update needs status Entered and a reversal needs status Updated; any
                ' other status returns False without a message.
                Return False
            End If

            'For reverse check we're not trying to reverse after a user has reversed the related payment matching on amount for transaction
            If bIsReverse Then
                ' The balance check applies only to journals not linked to an invoice.
                If typJournal.InvoiceID = 0 Then
                    ' Takes the newest transaction for this journal document, with ties on
                    ' RecordDate broken by the highest ID.
                    sSQL = "SELECT TOP 1 ClosingBalanceAmount FROM FMS_DebtorTransaction" &
                            " WHERE DocumentReferenceID = " & typJournal.ID
                    sSQL &= " AND DocumentTypeID = " & _lDocTypeID
                    sSQL &= " ORDER BY RecordDate DESC, ID DESC"
                    Dim dsBalance As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
                    Dim eRet As TrueFalseErrorType = _typConnection.dbcConnector.DatasetIsEmpty(dsBalance)
                    Select Case eRet
                        ' Reversal is refused when the latest closing balance differs from the
                        ' journal amount. For example, an amount of 100 with a latest closing
                        ' balance of 40 shows a message and returns False.
                        Case TrueFalseErrorType.ERR_ZERO, TrueFalseErrorType.TRUE_VALUE
                            If dsBalance.Tables(0).Rows(0).Item("ClosingBalanceAmount") <> typJournal.Amount Then
                                Dim sOutstandingBalance As String = ""
                                Dim sTransactionAmount As String = ""
                                sOutstandingBalance = _typConnection.mlpProcessor.FormatNumber(dsBalance.Tables(0).Rows(0).Item("ClosingBalanceAmount"), "Currency")
                                sTransactionAmount = _typConnection.mlpProcessor.FormatNumber(typJournal.Amount, "Currency")
                                ' Message key suffix 4 is used for TRUE_VALUE and 5 for ERR_ZERO;
                                ' journal number, formatted balance and formatted amount fill the
                                ' message.
                                _typConnection.chlHandler.MLMsg_Handler("clsDebtorJournalReverse_" & If(eRet = TrueFalseErrorType.TRUE_VALUE, "4", "5"), MsgBoxStyle.Exclamation, typJournal.JournalNo, sOutstandingBalance, sTransactionAmount)
                                Return False
                            End If
                        Case TrueFalseErrorType.ERROR_VALUE
                            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                    End Select
                End If
            End If

            ' Fills typCalendar with the debtors GL period for JournalDate; its ID and YearID feed
            ' every later insert, so failing here stops before any writes.
            If Not clsGL_CalendarFunction.GetGLPeriodID(typJournal.JournalDate, typCalendar, True, _typConnection, eGLPeriodStatusField.GPSF_DEBTORS) Then
                _typConnection.chlHandler.MLMsg_Handler(If(bIsReverse, "frmDebtorJournalReverse_4", "frmDebtorJournalUpdate_4"), MsgBoxStyle.Exclamation, typJournal.JournalNo)
                Return False
            End If

            'we first need to obtain a "lock"
            _typRecordLock = clsRecordLock.Populate(_lLockTypeID, typJournal.ID, _typConnection, "")
            ' Any result other than ERR_ZERO counts as locked, and the text left in sLogSQL is
            ' used as the lock holder in the message.
            If clsRecordLock.CheckLock(_typRecordLock, False, _typConnection, sLogSQL, "", False, False, 0) <> TrueFalseErrorType.ERR_ZERO Then
                ' Nothing has been written yet, so returning here needs no rollback.
                _sMessage &= vbTab & typJournal.JournalNo & " locked by " & sLogSQL & vbCrLf
                Return False
            Else

                ' When the caller already owns a transaction, all SQL below joins it.
                If Not bInTransaction Then _typConnection.dbcConnector.BeginTransaction()

                ' Negating here makes every later step post the opposite sign, e.g. a journal of
                ' 250 reverses as -250 on the balance, transaction and movements.
                If bIsReverse Then typJournal.Amount *= -1

                ' The updated flag is set to Yes for an update and back to No for a reversal.
                eNewFlag = If(bIsReverse, YesNoType.YNT_NO, YesNoType.YNT_YES)
                sSQL = clsDebtorJournal.GetSQL_UpdateJournalUpdatedFlag(lJournalID, eNewFlag, typCalendar.ID, _typConnection, bIsReverse)
                ' The flag change and the debtor balance adjustment run together in one
                ' ExecTransaction call.
                sSQL &= clsDebtor.GetSQL_Update_DebtorCurrentBalance(typJournal.DebtorID, typJournal.Amount, _typConnection)
                bRet = _typConnection.dbcConnector.ExecTransaction(sSQL)

                ' Each following step runs only if every earlier one succeeded, so the first
                ' failure leaves bRet False for the rest.
                If bRet Then
                    bRet = InsertDebtorTransaction(typJournal, typCalendar, bIsReverse)
                End If

                If bRet Then
                    bRet = InsertMonthlyMovement(typJournal, typCalendar)
                End If

                If bRet Then
                    bRet = InsertYearlyMovement(typJournal, typCalendar)
                End If

                eEntityType = If(bIsReverse, ENumAuditLog_SourceName.ASN_DEBTOR_JOURNAL_REVERSE, ENumAuditLog_SourceName.ASN_DEBTOR_JOURNAL)

                ' The audit entry is written only on success, under a source that differs for
                ' reversals.
                If bRet Then
                    clsAuditLog.AuditLog(eEntityType, EnumAuditLog_Action.AA_EXPORTED, lJournalID, "Journal No : " & typJournal.JournalNo, _typConnection, True)
                End If

                If Not bInTransaction Then
                    ' A failed commit also falls through to the rollback below.
                    If bRet Then bRet = _typConnection.dbcConnector.CommitTransaction
                    If Not bRet Then
                        _typConnection.dbcConnector.RollbackTransaction()
                        ' The error dialog appears only when the connector holds an exception;
                        ' validation failures in the insert steps have already shown their own
                        ' messages.
                        If _typConnection.dbcConnector.GetErrorException IsNot Nothing Then _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

            Return bRet

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one SQL batch for the journal's ledger transaction. For a reversal, the batch first
    ''' marks the existing rows reversed. It then adds forward-balance updates, the insert of the
    ''' new row and, for payment-type rows, the document's fully-paid period, and executes
    ''' everything at once. Invoice-linked journals become payments against the invoice; reversals
    ''' of other journals continue from the journal's own row; plain journals become new documents.
    ''' </summary>
    Private Function InsertDebtorTransaction(ByVal typJournal As cls_FMS_DebtorJournal, ByVal typCalendar As cls_FMS_GL_Calendar, Optional ByVal bIsReverse As Boolean = False) As Boolean
        Dim sSQL As String
        Dim sUpdateSQL As String
        Dim typDebtorTxn As New cls_DebtorTransaction
        Dim sDate As String
        Dim sInvoiceDate As String
        Dim typInvoice As cls_FMS_InvoiceHeader

        Try

            ' An invoice-linked journal needs an invoice dated no later than the journal, the same
            ' customer, and an invoice already updated; any failure shows a message and returns
            ' before any SQL.
            If typJournal.InvoiceID > 0 Then
                sDate = ""
                sInvoiceDate = ""
                typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(typJournal.InvoiceID, _typConnection)
                If typInvoice.DateField1 > typJournal.JournalDate Then
                    sDate = _typConnection.mlpProcessor.FormatDate(typJournal.JournalDate, "DATE_Short")
                    sInvoiceDate = _typConnection.mlpProcessor.FormatDate(typInvoice.DateField1, "DATE_Short")

                    _typConnection.chlHandler.MLMsg_Handler(If(bIsReverse, "clsDebtorJournalReverse_1", "clsDebtorJournalUpdate_1"), MsgBoxStyle.Exclamation, typJournal.JournalNo, sDate, sInvoiceDate)
                    Return False
                End If
                If typInvoice.CustID <> typJournal.DebtorID Then
                    _typConnection.chlHandler.MLMsg_Handler(If(bIsReverse, "clsDebtorJournalReverse_2", "clsDebtorJournalUpdate_2"), MsgBoxStyle.Exclamation, typJournal.JournalNo)
                    Return False
                End If
                If typInvoice.InvoiceUpdated = YesNoType.YNT_NO Then
                    _typConnection.chlHandler.MLMsg_Handler(If(bIsReverse, "clsDebtorJournalReverse_3", "clsDebtorJournalUpdate_3"), MsgBoxStyle.Exclamation, typJournal.JournalNo)
                    Return False

                End If

                ' The new row continues from the invoice's transaction as of the journal date.
                typDebtorTxn = clsDebtorTransaction.GetDebtorTransaction(_lInvoiceDocTypeID, typJournal.InvoiceID, typJournal.JournalDate, _typConnection)

            ElseIf bIsReverse Then
                ' Reversing a journal with no invoice starts from the journal's own transaction; a
                ' plain forward journal keeps the empty new transaction.
                typDebtorTxn = clsDebtorTransaction.GetDebtorTransaction(_lDocTypeID, typJournal.ID, typJournal.JournalDate, _typConnection)
            End If
            sSQL = ""
            sUpdateSQL = ""
            With typDebtorTxn
                If bIsReverse Then
                    ' HideOnStatement is set on the matched rows only when the loaded row already
                    ' had it set.
                    sSQL &= " UPDATE FMS_DebtorTransaction SET IsReversed = " & YesNoType.YNT_YES

                    If .HideOnStatement = YesNoType.YNT_YES Then
                        sSQL &= ", HideOnStatement = " & YesNoType.YNT_YES
                    End If
                    ' A loaded payment row (positive PaymentReferenceID differing from
                    ' DocumentReferenceID) is matched by payment type and reference; otherwise
                    ' rows are matched by document type and reference.
                    If Not .PaymentReferenceID = .DocumentReferenceID AndAlso .PaymentReferenceID > 0 Then
                        sSQL &= " WHERE PaymentTypeID = " & .PaymentTypeID
                        sSQL &= " AND PaymentReferenceID = " & .PaymentReferenceID & vbCrLf
                    Else
                        sSQL &= " WHERE DocumentTypeID = " & .DocumentTypeID
                        sSQL &= " AND DocumentReferenceID = " & .DocumentReferenceID & vbCrLf
                    End If
                End If
            End With

            With typDebtorTxn
                If bIsReverse Then
                    ' The amount is already negated, e.g. closing 100 with amount -100 gives
                    ' opening 100 and closing 0, which marks the period fully paid below.
                    .OpeningBalanceAmount = .ClosingBalanceAmount
                    .ClosingBalanceAmount += typJournal.Amount
                    .PaymentReferenceID = typJournal.ID
                    .PaymentTypeID = _lReverseJournalTxnTypeID
                    .IsReversed = YesNoType.YNT_YES
                ElseIf typJournal.InvoiceID > 0 Then
                    ' Recorded as a payment against the invoice document with the journal as
                    ' reference, e.g. closing 500 and amount -200 give opening 500 and closing
                    ' 300.
                    .PaymentReferenceID = typJournal.ID
                    .PaymentTypeID = _lDocTypeID
                    .OpeningBalanceAmount = .ClosingBalanceAmount
                    .ClosingBalanceAmount += typJournal.Amount
                    .IsReversed = YesNoType.YNT_NO
                Else
                    ' A plain journal becomes its own document, with opening 0 and closing equal
                    ' to its amount.
                    .DocumentReferenceID = typJournal.ID
                    .DocumentTypeID = _lDocTypeID
                    .DueDate = typJournal.DueDate
                    .GLPeriodID_FullyPaid_Allocated = 0
                    .OriginalDate = typJournal.JournalDate
                    .OriginalAmount = typJournal.Amount
                    .OpeningBalanceAmount = 0
                    .ClosingBalanceAmount = typJournal.Amount
                    .PaymentReferenceID = 0
                    .PaymentTypeID = 0
                    .IsReversed = YesNoType.YNT_NO
                End If
                ' A zero closing balance marks the document fully paid in this period; any other
                ' value clears the period, overriding the earlier assignment.
                If .ClosingBalanceAmount = 0 Then
                    .GLPeriodID_FullyPaid_Allocated = typCalendar.ID
                Else
                    .GLPeriodID_FullyPaid_Allocated = 0
                End If
                .AutoAllocation = YesNoType.YNT_YES
                .DebtorID = typJournal.DebtorID
                .GLPeriodID = typCalendar.ID
                .RecordDate = typJournal.JournalDate
                .TransactionAmount = typJournal.Amount

                If bIsReverse Then
                    .TransactionTypeID = _lReverseJournalTxnTypeID
                Else
                    .TransactionTypeID = _lJournalTxnTypeID
                End If
            End With

            sUpdateSQL = clsDebtorTransaction.GetSQL_UpdateForwardTransactions(typDebtorTxn, _typConnection)

            ' "-1" signals that the forward-transaction SQL could not be built, so nothing is
            ' executed.
            If sUpdateSQL = "-1" Then Return False
            sSQL &= sUpdateSQL

            sSQL &= clsDebtorTransaction.GetSQL_Insert_DebtorTransaction(typDebtorTxn, _typConnection, "", "")

            ' Plain journals have PaymentReferenceID 0 and skip this; payment rows also update the
            ' fully-paid period on their document.
            If typDebtorTxn.PaymentReferenceID > 0 Then
                'make sure the GLPeriod for the document is updated with the GLPeriod matched from payment
                sSQL &= clsDebtorTransaction.GetSQL_UpdateDebtorTxn_GLPeriodID_FullyPaid(typDebtorTxn.DocumentTypeID, typDebtorTxn.DocumentReferenceID, True, _typConnection)
            End If

            Return _typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves a monthly movement carrying only debtor, period and the journal amount as MTDJournals,
    ''' in the current transaction.
    ''' </summary>
    Private Function InsertMonthlyMovement(ByVal typJournal As cls_FMS_DebtorJournal, ByVal typCalendar As cls_FMS_GL_Calendar) As Boolean
        Dim sSQL As String

        Try
            sSQL = ""
            Dim typMovement As New cls_DebtorMonthlyMovement With {.DebtorID = typJournal.DebtorID, .GLPeriodID = typCalendar.ID, .MTDJournals = typJournal.Amount}
            sSQL = clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(typMovement, _typConnection)
            Return _typConnection.dbcConnector.ExecTransaction(sSQL) ' execute the query

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves a yearly movement where both CurrentBalance and YTDJournals take the journal amount,
    ''' already negated for reversals.
    ''' </summary>
    Private Function InsertYearlyMovement(ByVal typJournal As cls_FMS_DebtorJournal, ByVal typCalendar As cls_FMS_GL_Calendar) As Boolean
        Dim sSQL As String

        Try
            sSQL = ""
            Dim typYearMovement As New cls_YearlyMovement

            Dim lYearID As Int64 = 0
            ' The year comes from the GL period resolved in UpdateJournal.
            lYearID = typCalendar.YearID

            With typYearMovement
                .DebtorID = typJournal.DebtorID         ' will Assign the DebtorID with the one which get from parameter 
                .GLYearID = lYearID                     ' will Assign the GLYearID with the one which calculated above ( which is lYearID)
                .CurrentBalance = typJournal.Amount     ' will Assign the CurrentBalance with the one which get from parameter 
                .YTDJournals = typJournal.Amount        ' will Assign the YTDJournals with the one which get from parameter 
            End With

            sSQL = clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(typYearMovement, True, _typConnection)

            Return _typConnection.dbcConnector.ExecTransaction(sSQL) ' execute the query

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
