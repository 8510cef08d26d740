' Posts creditor journals to the ledger, or reverses posted ones, each inside a database
' transaction. GenerateJournalUpdate creates one instance and calls UpdateJournal for each row ID
' in a table. UpdateJournal validates the journal, the open GL period and the record lock, then
' flags the journal and adjusts the creditor balance. It then calls InsertCreditorTransaction,
' InsertMonthlyMovement and InsertYearlyMovement in that order, each running only if the previous
' step succeeded. Parameter IDs are cached in shared fields by the constructor, and lock conflicts
' collect in _sMessage so they can be reported together.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsCreditorJournalUpdate
#Region "Variables and Objects"

    ' Status fields
    Public _sMessage As String
    ''' <summary>
    ''' Shared parameter IDs are resolved once per process by the first constructor call and reused
    ''' by every instance. The constructor tests only this field, so if this lookup returns 0, all
    ''' five IDs are looked up again on the next construction.
    ''' </summary>
    Public Shared _lJournalTxnTypeID As Long
    Public Shared _lReverseJournalTxnTypeID As Long
    Public Shared _lDocTypeID As Long
    Public Shared _lLockTypeID As Long
    Public Shared _lInvoiceDocTypeID As Long

    ''' <summary>
    ''' Lock record for the journal most recently checked by UpdateJournal; each call replaces it.
    ''' </summary>
    Private _typRecordLock As cls_RecordLock

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Errors during the lookups go to the error handler and are not rethrown, so the instance is
    ''' still created and may hold zero IDs.
    ''' </summary>
    Public Sub New(ByVal typConnection As IConnectionVars)
        Try
            If _lJournalTxnTypeID = 0 Then
                _lJournalTxnTypeID = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", SearchParam_Types.Integer_Type, eCreditorTransactionRecordType.Journal, SearchParam_SortByTypes.ParameterValueID_ASC)
                _lReverseJournalTxnTypeID = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", SearchParam_Types.Integer_Type, eCreditorTransactionRecordType.ReverseCreditorJournal, SearchParam_SortByTypes.ParameterValueID_ASC)
                _lDocTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Integer_Type, eDocumentReferenceType.Journal, SearchParam_SortByTypes.ParameterValueID_ASC)
                _lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Integer_Type, eRecordLockType.FMS_CreditorJournal, SearchParam_SortByTypes.ParameterValueID_ASC)
                _lInvoiceDocTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Integer_Type, eDocumentReferenceType.CreditorInvoice, SearchParam_SortByTypes.ParameterValueID_ASC)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "General Functions"

    ''' <summary>
    ''' Returns True once every row has been attempted, even if individual journals were rejected;
    ''' the per-journal results of UpdateJournal are not checked. A Nothing table returns False
    ''' without creating an instance.
    ''' </summary>
    Public Shared Function GenerateJournalUpdate(dtlTable As DataTable, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sMessage As String
            Dim lCount As Integer
            Dim objCreditorJournalUpdate As clsCreditorJournalUpdate

            If IsNothing(dtlTable) Then Return False
            ' One shared instance is used so that lock messages from all rows accumulate in the
            ' same _sMessage.
            objCreditorJournalUpdate = New clsCreditorJournalUpdate(typConnection)
            sMessage = ""
            With dtlTable
                For lCount = 0 To .Rows.Count - 1
                    ' The ID column value is implicitly converted to Long. Each journal runs in
                    ' its own transaction, because bWithinTxn keeps its default of False.
                    objCreditorJournalUpdate.UpdateJournal(.Rows(lCount).Item("ID"), typConnection)
                Next lCount
            End With
            If objCreditorJournalUpdate._sMessage <> "" Then
                sMessage = objCreditorJournalUpdate._sMessage
                ' Removes the trailing vbCrLf (two characters) left by the last lock line, so the
                ' message does not end with a blank line.
                sMessage = sMessage.Substring(0, sMessage.Length - 2)
                typConnection.chlHandler.MLMsg_Handler("stdRecordsLocked", MsgBoxStyle.Exclamation, {sMessage})
            End If
            GenerateJournalUpdate = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GenerateJournalUpdate = False
        End Try
    End Function

    ''' <summary>
    ''' With bIsReverse the journal amount is negated and every posting step runs with the negative
    ''' value, undoing the original posting. With bWithinTxn the caller owns the transaction: this
    ''' method neither begins, commits nor rolls back, and the caller must roll back when it gets
    ''' False.
    ''' </summary>
    Public Function UpdateJournal(ByVal lJournalID As Long, ByVal typConnection As IConnectionVars, Optional bIsReverse As Boolean = False, Optional bWithinTxn As Boolean = False) As Boolean
        Dim bResult As Boolean
        Try
            Dim typJournal As cls_FMS_CreditorJournal
            Dim typGLCalendar As cls_FMS_GL_Calendar = New cls_FMS_GL_Calendar
            Dim sSQL As String = ""
            Dim sUser = ""
            ' A normal posting is refused when the journal is already updated, and a reversal is
            ' refused when it is not. Repeating either call is therefore a no-op that returns
            ' False.
            Dim bCheck As Boolean = Not bIsReverse
            Dim enUpdateResult As YesNoType
            Dim udtReverseResult As TrueFalseErrorType
            Dim dtsReverseResult As DataSet
            Dim sBalance = ""
            Dim sValue = ""

            sSQL = clsCreditorJournal.GetSQL_FMS_CreditorJournal(typConnection, " WHERE ID = " & lJournalID)
            typJournal = clsCreditorJournal.Populate_FMS_CreditorJournal(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
            If (bCheck And typJournal.JournalUpdated = YesNoType.Yes) Or (bIsReverse And typJournal.JournalUpdated = YesNoType.No) Then
                Return False
            End If


            ' A reversal of a journal not linked to an invoice is allowed only while its
            ' transaction is entirely unallocated. The newest row for the journal document must
            ' still have a closing balance equal to the journal amount. Example: amount 500 and
            ' latest closing balance 300 means 200 was allocated, so message 5 is shown with 300
            ' and 500. If no row exists at all, message 4 is shown.
            If bIsReverse Then
                If typJournal.InvoiceID = 0 Then
                    sSQL = "SELECT TOP 1 ClosingBalanceAmount FROM FMS_CreditorTransaction WHERE DocumentReferenceID = " & typJournal.ID
                    sSQL &= " AND DocumentTypeID = " & _lDocTypeID
                    sSQL &= " ORDER BY RecordDate DESC, ID DESC"
                    dtsReverseResult = typConnection.dbcConnector.GetDataSet(sSQL)
                    udtReverseResult = typConnection.dbcConnector.DatasetIsEmpty(dtsReverseResult)
                    Select Case udtReverseResult
                        Case TrueFalseErrorType.True, TrueFalseErrorType.False
                            If udtReverseResult = TrueFalseErrorType.True OrElse dtsReverseResult.Tables(0).Rows(0).Item("ClosingBalanceAmount") <> typJournal.Amount Then
                                sBalance = ""
                                sValue = ""
                                ' sBalance stays empty in the no-row case; only the found case has
                                ' a balance to show.
                                If udtReverseResult = TrueFalseErrorType.False Then sBalance = typConnection.mlpProcessor.FormatNumber(dtsReverseResult.Tables(0).Rows(0).Item("ClosingBalanceAmount"), "Currency")
                                sValue = typConnection.mlpProcessor.FormatNumber(typJournal.Amount, "Currency")
                                typConnection.chlHandler.MLMsg_Handler("clsCreditorJournalReverse_" & If(udtReverseResult = TrueFalseErrorType.True, "4", "5"), MsgBoxStyle.Exclamation, {typJournal.JournalNo, sBalance, sValue})
                                Return False
                            End If
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                    End Select
                End If
            End If

            ' The journal date must fall in an open GL period. typGLCalendar is filled here and
            ' its ID and YearID are used by all later inserts.
            If Not clsGL_CalendarFunction.GetGLPeriodID(typJournal.JournalDate, typGLCalendar, True, typConnection, eGLPeriodStatusField.Open) Then
                Return False 'No Open Accounting period for Journal Date
            End If

            _typRecordLock = clsRecordLock.Populate(_lLockTypeID, typJournal.ID, typConnection, "")
            ' Any result other than False, whether locked or an error, skips the journal. The lock
            ' owner is added to _sMessage for the batch summary instead of being shown at once.
            If clsRecordLock.CheckLock(_typRecordLock, False, typConnection, sUser, "", False, False, 0) <> TrueFalseErrorType.False Then
                Me._sMessage &= vbTab & typJournal.JournalNo & " locked by " & sUser & vbCrLf
                Return False
            End If

            ' All checks up to here only read data, so the early returns above leave nothing to
            ' roll back.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

            If bIsReverse Then
                ' Negates only the in-memory copy of the journal. The balance update, the creditor
                ' transaction and both movements then receive the negative amount, for example
                ' -500 against an original 500.
                typJournal.Amount *= -1
            End If
            enUpdateResult = If(bIsReverse, YesNoType.No, YesNoType.Yes)
            ' The flag change and the creditor current-balance change are sent as one SQL batch,
            ' so neither is applied without the other.
            sSQL = clsCreditorJournal.GetSQL_UpdateJournalUpdatedFlag(lJournalID, enUpdateResult, typGLCalendar.ID, typConnection, bIsReverse)
            sSQL &= clsCreditor.GetSQL_Update_CreditorCurrentBalance(typJournal.CreditorID, typJournal.Amount, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult Then
                bResult = InsertCreditorTransaction(typJournal, typGLCalendar, typConnection, bIsReverse)
            End If
            If bResult Then
                bResult = InsertMonthlyMovement(typJournal, typGLCalendar, typConnection)
            End If
            If bResult Then
                bResult = InsertYearlyMovement(typJournal, typGLCalendar, typConnection)
            End If

            ' Commits only when this call owns the transaction and every step succeeded. A failed
            ' commit sets bResult to False, which leads to the rollback below.
            If Not bWithinTxn Then If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            ' The audit entry is written only on success and is told whether a caller-owned
            ' transaction is active.
            If bResult Then clsAuditLog.AuditLog(ENumAuditLog_SourceName.clsCreditorJournal, EnumAuditLog_Action.Update, typJournal.ID, "Journal No : " & typJournal.JournalNo, typConnection, bWithinTxn)
            If bResult = False Then
                If Not bWithinTxn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' Validation failures in the insert steps report their own messages without a
                    ' database error. The error handler is called only when the connector actually
                    ' recorded an exception.
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions roll back only a transaction this call started and is still inside; a
            ' caller-owned transaction is left for the caller.
            If Not bWithinTxn AndAlso typConnection.dbcConnector.IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        UpdateJournal = bResult
    End Function

#End Region

#Region "Insert Functions"

    ''' <summary>
    ''' Handles three cases, depending on the inputs. For a journal against an invoice, it validates
    ''' the invoice and then adds a payment-style row against the invoice's transaction. For a
    ''' reversal, it flags the existing rows and adds a reversing row. For a standalone journal, it
    ''' creates a new document row. Every failure returns False after the caller has already run the
    ''' flag and balance update, so the caller's rollback is what undoes that.
    ''' </summary>
    Private Function InsertCreditorTransaction(ByVal typJournal As cls_FMS_CreditorJournal, typCalendar As cls_FMS_GL_Calendar, ByVal typConnection As IConnectionVars, Optional ByVal bIsReverse As Boolean = False) As Boolean
        Dim sSQL As String = ""
        Dim bResult As Boolean
        Dim typCreditorTxn As cls_CreditorTransaction = New cls_CreditorTransaction
        Dim typCreditorInvoice As cls_FMS_CreditorInvoice
        Dim sUpdateForwardSQL As String = ""
        Dim sInvoiceNo As String
        Dim sJournalNo As String

        Try
            'Get Creditor Transaction record
            If typJournal.InvoiceID > 0 Then 'Update Invoice - Journal Entry
                sInvoiceNo = ""
                sJournalNo = ""
                typCreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(typJournal.InvoiceID, typConnection, True, False)

                ' A journal may not be dated before the invoice it adjusts. The two formatted
                ' dates are placed in the message; the variable names do not match their contents.
                If typCreditorInvoice.InvoiceDate.Date > typJournal.JournalDate.Date Then
                    sInvoiceNo = typConnection.mlpProcessor.FormatDate(typCreditorInvoice.InvoiceDate, "DATE_Short")
                    sJournalNo = typConnection.mlpProcessor.FormatDate(typJournal.JournalDate, "DATE_Short")
                    typConnection.chlHandler.MLMsg_Handler(If(bIsReverse, "clsCreditorJournalReverse_1", "clsCreditorJournalUpdate_1"), MsgBoxStyle.Exclamation, {typJournal.JournalNo, sJournalNo, sInvoiceNo})
                    Return False
                End If

                If typCreditorInvoice.CreditorID <> typJournal.CreditorID Then
                    'No matching Creditor.
                    typConnection.chlHandler.MLMsg_Handler(If(bIsReverse, "clsCreditorJournalReverse_2", "clsCreditorJournalUpdate_2"), MsgBoxStyle.Exclamation, {typJournal.JournalNo})
                    Return False
                End If
                If typCreditorInvoice.InvoiceUpdated = YesNoType.No Then
                    'Invoice not updated
                    typConnection.chlHandler.MLMsg_Handler(If(bIsReverse, "clsCreditorJournalReverse_3", "clsCreditorJournalUpdate_3"), MsgBoxStyle.Exclamation, {typJournal.JournalNo})
                    Return False
                End If
                ' Loads the invoice's creditor transaction as of the journal date. Its opening and
                ' closing balances become the starting point for the new row.
                typCreditorTxn = clsCreditorTransaction.GetCreditorTransaction(_lInvoiceDocTypeID, typJournal.InvoiceID, typJournal.JournalDate, typConnection)
            ElseIf bIsReverse = True Then
                ' A reversal without an invoice starts from the journal's own document
                ' transaction, which UpdateJournal has already confirmed is unallocated.
                typCreditorTxn = clsCreditorTransaction.GetCreditorTransaction(_lDocTypeID, typJournal.ID, typJournal.JournalDate, typConnection)
            End If

            With typCreditorTxn
                If bIsReverse = True Then
                    sSQL &= " UPDATE FMS_CreditorTransaction SET IsReversed = " & YesNoType.Yes

                    ' Rows created as payments against another document are matched by payment
                    ' type and reference. Otherwise, all rows of the loaded document are flagged
                    ' as reversed.
                    If .PaymentReferenceID <> .DocumentReferenceID AndAlso .PaymentReferenceID > 0 Then 'PaymentID
                        sSQL &= " WHERE PaymentTypeID = " & .PaymentTypeID
                        sSQL &= " AND PaymentReferenceID = " & .PaymentReferenceID & vbCrLf
                    Else 'Credit Memo Reference ID (Make Payment - Credit Memo)
                        sSQL &= " WHERE DocumentTypeID = " & .DocumentTypeID
                        sSQL &= " AND DocumentReferenceID = " & .DocumentReferenceID & vbCrLf
                    End If
                End If
            End With

            'Update Creditor Transaction record
            With typCreditorTxn
                If bIsReverse = True Then
                    ' The amount is already negative on a reversal. Example: closing 500 plus -500
                    ' gives opening 500 and closing 0, which sets the fully-paid period below.
                    .OpeningBalanceAmount = .ClosingBalanceAmount
                    .ClosingBalanceAmount += typJournal.Amount
                    .PaymentReferenceID = typJournal.ID
                    .PaymentTypeID = _lReverseJournalTxnTypeID
                    .IsReversed = YesNoType.Yes
                ElseIf typJournal.InvoiceID > 0 Then
                    .PaymentReferenceID = typJournal.ID
                    .PaymentTypeID = _lDocTypeID
                    .OpeningBalanceAmount = .ClosingBalanceAmount
                    .ClosingBalanceAmount += typJournal.Amount
                    .IsReversed = YesNoType.No
                Else
                    ' A standalone journal becomes its own document, with an opening balance of 0
                    ' and a closing balance equal to the amount.
                    .DocumentReferenceID = typJournal.ID
                    .DocumentTypeID = _lDocTypeID
                    .DueDate = typJournal.DueDate
                    .GLPeriodID_FullyPaid_Allocated = 0
                    .OriginalDate = typJournal.JournalDate
                    .OriginalAmount = typJournal.Amount
                    .OpeningBalanceAmount = 0
                    .ClosingBalanceAmount = typJournal.Amount
                    .IsReversed = YesNoType.No
                End If

                ' The fully-paid period is set only when the balance reaches exactly zero, and is
                ' cleared otherwise.
                If .ClosingBalanceAmount = 0 Then
                    .GLPeriodID_FullyPaid_Allocated = typCalendar.ID
                Else
                    .GLPeriodID_FullyPaid_Allocated = 0
                End If
                .AutoAllocation = YesNoType.Yes
                .CreditorID = typJournal.CreditorID
                .GLPeriodID = typCalendar.ID
                .CurrencyID = typJournal.CurrencyID
                .RecordDate = typJournal.JournalDate
                .TransactionAmount = typJournal.Amount
                If bIsReverse = True Then
                    .TransactionTypeID = _lReverseJournalTxnTypeID
                Else
                    .TransactionTypeID = _lJournalTxnTypeID
                End If
            End With

            'Update all forward creditor transaction records with amount
            sUpdateForwardSQL = clsCreditorTransaction.GetSQL_UpdateForwardTransactions(typCreditorTxn, typConnection)
            ' "-1" is the failure result from the forward-update builder. Returning here skips the
            ' insert entirely.
            If sUpdateForwardSQL = "-1" Then
                Return False
            End If
            ' The reversal flag update, the update of later-dated rows and the insert of the new
            ' row run as one batch.
            sSQL &= sUpdateForwardSQL & vbCrLf
            sSQL &= clsCreditorTransaction.GetSQL_Insert_CreditorTransaction(typCreditorTxn, typConnection, "", "")

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            'After inserting the payment, we need to update the DocumentReferenceID record's GLPeriodID_FullyPaid_Allocated field
            If typCreditorTxn.PaymentReferenceID > 0 And bResult = True Then
                sSQL = clsCreditorTransaction.GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid(typCreditorTxn.DocumentTypeID,
                                                                                            typCreditorTxn.DocumentReferenceID,
                                                                                            True,
                                                                                            typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bResult = False Then
                    Return False
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Records the journal amount as month-to-date journals for the creditor in the journal's GL
    ''' period. Whether the save adds to an existing row is decided by the SQL builder.
    ''' </summary>
    Private Function InsertMonthlyMovement(ByVal typJournal As cls_FMS_CreditorJournal, typCalendar As cls_FMS_GL_Calendar, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String = ""
        Dim typMonthlyMovement As cls_CreditorMonthlyMovement

        Try
            typMonthlyMovement = New cls_CreditorMonthlyMovement
            typMonthlyMovement.CreditorID = typJournal.CreditorID
            typMonthlyMovement.GLPeriodID = typCalendar.ID
            ' On a reversal this amount is negative, so it offsets the original posting.
            typMonthlyMovement.MTDJournals = typJournal.Amount
            sSQL = clsCreditorMonthlyMovement.GetSQL_Save_MonthlyMovement(typMonthlyMovement, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Records the amount against the creditor's GL year, taken from the period resolved in
    ''' UpdateJournal, as both the current balance and the year-to-date journals.
    ''' </summary>
    Private Function InsertYearlyMovement(ByVal typJournal As cls_FMS_CreditorJournal, typCalendar As cls_FMS_GL_Calendar, ByVal typConnection As IConnectionVars) As Boolean
        Dim sSQL As String = ""
        Dim typYearlyMovement As cls_CreditorYearlyMovement
        Dim lYearID As Long = 0
        Dim bResult As Boolean

        Try
            lYearID = typCalendar.YearID
            typYearlyMovement = New cls_CreditorYearlyMovement
            With typYearlyMovement
                .CreditorID = typJournal.CreditorID
                .GLYearID = lYearID
                ' Both fields receive the same signed amount, so a reversal lowers them by the
                ' original value.
                .CurrentBalance = typJournal.Amount
                .YTDJournals = typJournal.Amount
            End With
            sSQL = clsCreditorYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMovement, typConnection, True)

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        Return bResult
    End Function

#End Region

End Class
