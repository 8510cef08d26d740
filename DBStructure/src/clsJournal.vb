Imports DBConnector
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports LANTAVIA.Entities
Imports CommonLibrary

Public Class clsJournal

#Region "Global Declarations"

    Private Shared _typJournalDefaults As clsDefaultValueVar
    Private Shared _bOpenOnly As Boolean

#End Region 'Global Declarations

#Region "Data"
    ''' <summary>
    ''' Returns an empty journal line table for grid binding. It holds the GL, amount, debit/credit,
    ''' BAS and currency columns, with defaults applied. If an error occurs, the view is still
    ''' returned.
    ''' </summary>
    Public Shared Function GetInitialisedDataview(ByVal typConnection As IConnectionVars) As DataView

        Dim GridDV As New DataView(New DataTable("Table"))
        Try
            'create dataview used to bind to grid
            Dim ds As New DataSet
            With GridDV.Table.Columns
                .Add("GL_Location", GetType(String))
                .Add("GL_AcctNo", GetType(String))
                .Add("GL_AcctName", GetType(String))
                .Add("Description", GetType(String))
                .Add("Amount", GetType(Decimal))
                .Add("LocalAmount", GetType(Decimal))

                .Add("Debit", GetType(Decimal))
                .Add("Credit", GetType(Decimal))

                .Add("GL_LocationID", GetType(Int64))
                .Add("GL_AccountID", GetType(Long))

                .Add("BASCategoryID", GetType(Long))
                .Add("BASCategoryCode", GetType(String))
                .Add("TaxableFlag", GetType(Int32))

                .Add("CurrencyID", GetType(Int64))
                .Add("CurrencyCode", GetType(String))
                .Add("ExchangeRate", GetType(Decimal))

            End With

            'add the Dataview table to the dataset
            ds.Tables.Add(GridDV.Table)

            'set the default values
            gcmlFunction.SetDefault(ds, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return GridDV

    End Function

#End Region 'Data

#Region "Status Functions"

    ''' <summary>
    ''' Cancels a journal that is still New Identified Document or Preview by setting it, and the
    ''' reverse journal when one is given, back to New Unidentified Document. No entries are created
    ''' and no distributions are touched. Returns False when the journal is locked, has any other
    ''' status, or the update fails.
    ''' </summary>
    Public Shared Function CancelJournal(ByVal lJournalID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lReverseJournalID As Long = 0, Optional ByVal lUserID As Long = 0, Optional bWithinTxn As Boolean = False) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String
            Dim lCancelJournalStatusID As Long

            'get the status ID of New Unidentified Document - cancelled journals are set back to it
            lCancelJournalStatusID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.Parameter_Code, eJournalReviewProcessStatus.NEW_UNIDENTIFIED_DOCUMENT, SearchParam_SortByTypes.NumField1)

            'check the record isn't locked by another user
            Dim sCheckLockErrMsg As String = ""
            Dim eLockCheck As TrueFalseErrorType
            ' True means another user holds the lock, so a message names them. Any other result
            ' that is not False (an error) also stops the cancel, but without the lock message.
            eLockCheck = clsRecordLock.CheckLock(eRecordLockType.FMS_JournalHeader, lJournalID, False, typConnection, sCheckLockErrMsg, "", 0)
            If eLockCheck = TrueFalseErrorType.[True] Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", vbExclamation, New String() {sCheckLockErrMsg})
                Return False
            ElseIf eLockCheck <> TrueFalseErrorType.[False] Then
                Return False
            End If
            ' The reverse journal gets the same lock check. It runs even when lReverseJournalID is
            ' left at its default of 0.
            eLockCheck = clsRecordLock.CheckLock(eRecordLockType.FMS_JournalHeader, lReverseJournalID, False, typConnection, sCheckLockErrMsg, "", 0)
            If eLockCheck = TrueFalseErrorType.[True] Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", vbExclamation, New String() {sCheckLockErrMsg})
                Return False
            ElseIf eLockCheck <> TrueFalseErrorType.[False] Then
                Return False
            End If


            Dim typJournal As cls_FMS_JournalHeader
            typJournal = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)

            ' Only these two statuses may be cancelled here. Every other status shows
            ' CancelJournal_4 and returns False.
            Select Case clsParamVar.GetEnum(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", typJournal.ReviewProcessStatusID, ReturnTypes.Code, False)
                Case eJournalReviewProcessStatus.NEW_IDENTIFIED_DOCUMENT, eJournalReviewProcessStatus.PREVIEW
                    'these statuses can be cancelled
                Case Else
                    typConnection.chlHandler.MLMsg_Handler("CancelJournal_4", vbExclamation)
                    Exit Try
            End Select

            ' Both UPDATE statements go into one SQL batch, so the journal and its reverse journal
            ' change status together.
            sSQL = clsJournalHeader.GetSQL_UpdateJournalStatus(lJournalID, lCancelJournalStatusID, typConnection, lUserID)
            If lReverseJournalID > 0 Then
                sSQL &= clsJournalHeader.GetSQL_UpdateJournalStatus(lReverseJournalID, lCancelJournalStatusID, typConnection, lUserID)
            End If

            ' With bWithinTxn the caller owns the open transaction and must commit it. Otherwise
            ' CompleteTransaction runs the batch on its own.
            If bWithinTxn Then
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Deletes a preview journal after undoing its distributions. A journal without a FolioNo is
    ''' refused unless bCancelFullJournal is set.
    ''' </summary>
    Public Shared Function CancelPreviewJournal(ByVal lJournalID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bCancelFullJournal As Boolean = False, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        'USE CASE: Cancel Preview Journal
        Dim bReturn As Boolean = False
        Try
            Dim typJournal As cls_FMS_JournalHeader

            'get the journal header and detail to cancel 
            typJournal = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)
            ' ID 0 means no header was found for lJournalID.
            If typJournal.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("CancelPreviewJournal_2", vbExclamation)
                Exit Try
            End If

            If typJournal.FolioNo = "" And bCancelFullJournal = False Then
                typConnection.chlHandler.MLMsg_Handler("CancelPreviewJournal_1", vbExclamation)
                Exit Try
            End If

            Dim sSQL As String

            ' This method only begins, commits or rolls back a transaction when the caller has not
            ' opened one. Under bWithinTxn, commit and rollback are left to the caller.
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            'step 2 - cancel distributions
            bReturn = CancelDistributions(typJournal, typConnection)

            'if success, Delete journal
            If bReturn Then
                sSQL = GetSQL_DeleteJournal(typJournal, typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If Not bWithinTxn Then
                If bReturn Then
                    bReturn = typConnection.dbcConnector.CommitTransaction
                End If
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                End If
            End If
            Return bReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Cancels a posted journal inside one transaction. It saves a negated copy as a correcting
    ''' journal and marks the original Manual Correction Passed. The new journals are stamped
    ''' Cancelled, the distributions are undone, and manual BAS journals get their extra BAS cancel.
    ''' Any step returning False rolls back everything.
    ''' </summary>
    Public Shared Function CancelPostedJournal(ByVal lJournalID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lReverseJournalID As Long = 0, Optional ByVal lUserID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try

            Dim typReverseJournal As New cls_FMS_JournalHeader
            Dim typJournal As cls_FMS_JournalHeader
            Dim typCorrectingJRNL As cls_FMS_JournalHeader 'journal object
            Dim typNewReverseJournal As New cls_FMS_JournalHeader

            Dim eJRNLType As eJournalType
            Dim sNewJrnlName As String = ""
            Dim sCorrectingJRNLName As String = ""
            Dim bReverseJournal As Boolean = False
            Dim lJournalTypeID As Long
            Dim typGLPeriod As cls_FMS_GL_Calendar
            Dim lCorrectionStatusID As Long

            ' The defaults and the open-only flag are Shared. They are read once, on the first
            ' call, and later calls reuse them without reading the setting again.
            If _typJournalDefaults Is Nothing Then
                _typJournalDefaults = New clsDefaultValueVar(typConnection, "GENERAL_JOURNAL")
                ' Val turns the stored default into a number, and that number is compared with the
                ' numeric value of Yes. Text that is not numeric becomes 0.
                _bOpenOnly = Val(_typJournalDefaults.GetValue("GEN_JOURNAL_DISALLOW_TRANSACTION_TO_CLOSED_PERIODS", EnumReturnValue.DBDefault)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.NumField1)
            End If

            typJournal = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)

            ' When transactions to closed periods are disallowed, a journal whose GL period is
            ' closed cannot be cancelled. The correcting journal is a clone, so it keeps the same
            ' GL_PeriodID.
            If _bOpenOnly Then
                typGLPeriod = clsGL_Calendar.GetBasicDetails(typJournal.GL_PeriodID, typConnection)
                If clsParamVar.GetEnum(typConnection, "GL_PERIOD_STATUS", typGLPeriod.PeriodStatusID, ReturnTypes.Code, False) = eGL_Period_Status.CLOSED Then
                    typConnection.chlHandler.MLMsg_Handler("GLPeriod_Generic_3", vbExclamation)
                    Exit Try
                End If
            End If
            'need to set the review process statuses
            Select Case clsParamVar.GetEnum(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", typJournal.ReviewProcessStatusID, ReturnTypes.Code, False)
                Case eJournalReviewProcessStatus.POSTED
                    'can only cancel a posed journal if its posted
                Case Else
                    'show message to use to say cancelling all other statuses is not allowed...
                    typConnection.chlHandler.MLMsg_Handler("CancelJournal_1", vbExclamation, New String() {eJournalReviewProcessStatus.POSTED.ToString})
                    Exit Try
            End Select

            'check to see what type of journal it is
            'NOTE: RESET will always be available for MANUAL_BAS
            eJRNLType = clsParamVar.GetEnum(typConnection, "JOURNAL_TYPE", typJournal.JournalTypeID, ReturnTypes.Code, False)
            ' A year end journal shows a message and stops. A reverse journal stops with no
            ' message. Both return False. End of journal review and all other types continue.
            Select Case eJRNLType
                Case eJournalType.YearEndJournal
                    'can not cancel an end of year journal
                    typConnection.chlHandler.MLMsg_Handler("CancelJournal_2", vbExclamation, New String() {eJRNLType.ToString})
                    Exit Try
                Case eJournalType.ReverseJournal
                    'can not cancel a reverse journal
                    Exit Try
                Case eJournalType.EndOfJournalReview
                    'There is a EOJ - Review to Complete rule that supersedes this rule

                Case Else
                    'Continue as normal

            End Select

            'check that there are no locks relating to distributions in this journal
            If Not (CheckNoLocksPreDistributions(typJournal, typConnection)) Then
                Exit Try
            End If


            ' Reconciled bank rec journals are blocked only when PREVENT_CANCEL_RECONCILED_JOURNAL
            ' is Yes. A single detail line with IsReconciled = 1 is enough to block.
            If _typJournalDefaults.GetValue_DefaultValue("PREVENT_CANCEL_RECONCILED_JOURNAL") = clsYesNoVar.Yes(typConnection) AndAlso typJournal.IsBankRec = YesNoType.Yes Then
                Dim typDetail As cls_FMS_JournalDetail = clsJournalDetail.GetFMS_JournalDetail($"WHERE JournalHeaderID = {typJournal.ID} AND IsReconciled = 1", typConnection)
                If typDetail.ID > 0 Then
                    typConnection.chlHandler.MLMsg_Handler("CancelJournal_5", vbExclamation, New String() {typJournal.JournalNo})
                    Exit Try
                End If
            End If

            ' lJournalTypeID stays 0 unless a reverse journal is given. It is passed to
            ' SaveJournal together with bReverseJournal.
            If lReverseJournalID > 0 Then
                bReverseJournal = True
                lJournalTypeID = clsParamVar.GetID(typConnection, "JOURNAL_TYPE", eJournalType.ReverseJournal, ReturnTypes.Code, False)
                'Get Reverse Journal data
                typReverseJournal = clsJournalHeader.GetFMS_JournalHeader(lReverseJournalID, typConnection)
                ' For example, reverse journal J100 gives J100R. This name is written onto the new
                ' reverse journal after the save.
                sCorrectingJRNLName = typReverseJournal.JournalNo & "R" 'string for the name of the correcting journal
                ' The reverse journal's GL period gets the same closed-period rule.
                If _bOpenOnly Then
                    typGLPeriod = clsGL_Calendar.GetBasicDetails(typReverseJournal.GL_PeriodID, typConnection)
                    If clsParamVar.GetEnum(typConnection, "GL_PERIOD_STATUS", typGLPeriod.PeriodStatusID, ReturnTypes.Code, False) = eGL_Period_Status.CLOSED Then
                        typConnection.chlHandler.MLMsg_Handler("GLPeriod_Generic_3", vbExclamation)
                        Exit Try
                    End If
                End If
            End If
            ' CreateCorrectingJournal negates every entry in JournalDetail, so the lines must be
            ' loaded before it is called.
            typJournal.JournalDetail = clsJournalDetail.GetJournalDetail(lJournalID, typConnection)

            'Create the correcting journal.
            'typJournal should be negative to cancel the journal. Need to set up the typCorrectingJrnl.
            typCorrectingJRNL = CreateCorrectingJournal(typJournal, typConnection)
            ' The name is kept so ResetJournalDetail can write it back onto the saved correcting
            ' journal.
            sNewJrnlName = typCorrectingJRNL.JournalNo
            ' Everything from here to the commit runs in this one transaction. Each later call is
            ' passed True so that it joins the transaction instead of committing on its own.
            typConnection.dbcConnector.BeginTransaction()

            'Change journal status to Manual Correction Passed
            bReturn = clsJournalFunction.SaveJournal(typCorrectingJRNL, typNewReverseJournal, bReverseJournal, enumFormOpeningMode.enumCancel, typCorrectingJRNL.JournalDate, lJournalTypeID, typConnection, True)

            'OMG !!! The below code actually changes the journal review status. I didn't code it like that...
            'Moving on!!

            lCorrectionStatusID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.Parameter_Code, eJournalReviewProcessStatus.MANUAL_CORRECTION_PASSED, SearchParam_SortByTypes.NumField1)

            If bReturn Then

                'do a straight save
                'set the original journal to the status 'Manual Correction Passed
                bReturn = clsJournalFunction.SetJournalStatus(typJournal.ID, lCorrectionStatusID, typConnection, typReverseJournal.ID, True)

            End If
            ' From here lCorrectionStatusID holds the Cancelled status, which is used for both
            ' newly saved journals.
            lCorrectionStatusID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.Parameter_Code, eJournalReviewProcessStatus.CANCELLED, SearchParam_SortByTypes.NumField1)

            If bReturn Then
                'add the roll back means originals status is canceled
                bReturn = ResetJournalDetail(typCorrectingJRNL.ID, sNewJrnlName, lCorrectionStatusID, typConnection, True)

            End If
            If bReturn Then
                ' typNewReverseJournal.ID is only meaningful when SaveJournal created a reverse
                ' journal.
                bReturn = ResetJournalDetail(typNewReverseJournal.ID, sCorrectingJRNLName, lCorrectionStatusID, typConnection, True)

            End If
            If bReturn Then
                'we need to load the original sales invoice or original credit debt note 
                '1. should have all the details for the document (invoice/credit note)
                '2. process to update the fields and set the balance on the doc (the same way as a cash receipt)
                bReturn = CancelDistributions(typJournal, typConnection)

            End If
            ' Uses And, not AndAlso. Both conditions are evaluated, but CancelManualBAS only runs
            ' when both are true.
            If bReturn And eJRNLType = eJournalType.ManualBAS Then
                'additional steps for manual BAS
                bReturn = clsPayroll_BAS.CancelManualBAS(typJournal, typConnection, True)
            End If

            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            ' A False from any step, including the commit, rolls back the whole transaction and
            ' reports the connector's last error.
            If Not bReturn Then
                'GL Period does not reconcile
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            typConnection.dbcConnector.RollbackTransaction()
            Return False
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Cancels an approved manual BAS journal. No correcting journal is created. The status goes
    ''' back to New Unidentified Document and the BAS entries are cancelled in the same transaction.
    ''' </summary>
    Public Shared Function CancelApprovedJournal(ByVal lJournalID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lReverseJournalID As Long = 0, Optional ByVal lUserID As Long = 0) As Boolean
        'this journal type is used for just the cashbook import journal types - where we need to adjust the balance on the GLCalendar or cashreceipt so to adjust the balance.
        'and what to do if they already have a receipt against that (like a BPAY payment.
        Dim bReturn As Boolean = False
        Try
            Dim typJournal As New cls_FMS_JournalHeader
            Dim lCancelJournalStatusID As Long
            Dim eJournalType As eJournalType

            typJournal = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)

            'need to set the review process statuses
            Select Case clsParamVar.GetEnum(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", typJournal.ReviewProcessStatusID, ReturnTypes.Code, False)
                Case eJournalReviewProcessStatus.APPROVED
                    'can only cancel an approved journal if its approved
                Case Else
                    'show message to use to say cancelling all other statuses is not allowed...
                    typConnection.chlHandler.MLMsg_Handler("CancelJournal_1", vbExclamation, New String() {eJournalReviewProcessStatus.APPROVED.ToString})
                    Exit Try
            End Select

            'check to see what type of journal it is
            eJournalType = clsParamVar.GetEnum(typConnection, "JOURNAL_TYPE", typJournal.JournalTypeID, ReturnTypes.Code, False)
            Select Case eJournalType
                Case eJournalType.ManualBAS
                    'please note - they can only reset or cancel a manual BAS
                Case Else
                    'can only cancel a manual BAS journal type
                    typConnection.chlHandler.MLMsg_Handler("CancelJournal_2", vbExclamation, New String() {eJournalType.ToString})
                    Exit Try
            End Select

            ' Unlike the posted path, this reconciled check always applies to bank rec journals,
            ' whatever the settings say.
            If typJournal.IsBankRec = YesNoType.Yes Then
                'if the record has been reconciled at all - can not cancel... need to un-reconcile it first.
                'check to see if the there are any detail reconciled 
                Dim typDetail As cls_FMS_JournalDetail = clsJournalDetail.GetFMS_JournalDetail($"WHERE JournalHeaderID = {typJournal.ID} AND IsReconciled = 1", typConnection)
                If typDetail.ID > 0 Then
                    'show message... must cancel all it's detail before they can cancel the journal
                    typConnection.chlHandler.MLMsg_Handler("CancelJournal_3", vbExclamation)
                    Exit Try
                End If
            End If


            typConnection.dbcConnector.BeginTransaction()
            'there are no distributions to reset so we are going to set back to NEW UNIDENTIFIED DOCUMENT
            lCancelJournalStatusID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.Parameter_Code, eJournalReviewProcessStatus.NEW_UNIDENTIFIED_DOCUMENT, SearchParam_SortByTypes.NumField1)
            bReturn = clsJournalFunction.SetJournalStatus(typJournal.ID, lCancelJournalStatusID, typConnection, 0, True)

            If bReturn Then
                bReturn = clsPayroll_BAS.CancelManualBAS(typJournal, typConnection, True)
            End If

            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturn Then
                'GL Period does not reconcile
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            typConnection.dbcConnector.RollbackTransaction()
            Return False
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Picks the distribution cancel routine from the journal type's NumField1. Types without a
    ''' branch, such as manual BAS, have nothing to undo and return True. Exceptions return False.
    ''' </summary>
    Public Shared Function CancelDistributions(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As Boolean
        'this JOURNAL might have one of the but the type of JOURNAL will determine what to do.
        Dim bReturn As Boolean = False 'default the return as false.

        Try
            Dim typParam As cls_Param 'parametre object
            typParam = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", typJournal.JournalTypeID)

            'the type tells you what to do
            Select Case typParam.NumField1
                Case eJournalType.YearEndJournal
                    'do the distributions 
                    bReturn = clsEOYJournal.CancelJournal(typJournal, typConnection)

                Case eJournalType.CashbookImports, eJournalType.DebtorsInvoices
                    'do the distributions 
                    bReturn = clsDistributions_Invoice.CancelJournal(typJournal, typConnection)

                Case eJournalType.CashbookReceipts

                    'cancel all the cash receipts and it's details
                    bReturn = clsDistributions_CashReceipt.CancelJournal(typJournal, typConnection)

                Case eJournalType.DebtorsJournal
                    'cancel debtor journal - but what do we need to check 

                    bReturn = clsDistributions_DebtorJournal.CancelJournal(typJournal, typConnection)

                Case eJournalType.CashbookPayments
                    'cancel distributions for the payment

                    bReturn = clsDistributions_CreditorPayments.CancelJournal(typJournal, typConnection)

                Case eJournalType.CreditorsInvoices, eJournalType.CreditorsDebitNote
                    'do the distributions 

                    bReturn = clsDistributions_CreditorInvoice.CancelJournal(typJournal, typConnection)

                Case eJournalType.CreditorsJournal

                    bReturn = clsDistributions_CreditorJournal.CancelJournal(typJournal, typConnection)

                Case eJournalType.BankReconciliation

                    bReturn = clsDistributions_BankReconciliation.CancelJournal(typJournal, typConnection)

                Case eJournalType.PromptPayment

                    'Any discount applied to the original payment must be a general ledge transaction.
                    bReturn = clsDistributions_PromptPayment.CancelJournal(typJournal, typConnection)

                Case eJournalType.Depreciation
                    bReturn = clsDistributions_Depreciation.CancelJournal(typJournal, typConnection)

                Case eJournalType.ManualInventory
                    bReturn = clsDistributions_Inventory.CancelJournal(typJournal, typConnection)

                Case Else
                    bReturn = True 'no distributions to alter so return true.


            End Select

            Return bReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

    End Function

#Region "Locks"

    ''' <summary>
    ''' Returns True when no document behind the journal's distributions is locked. Otherwise it
    ''' lists up to five locked records to the user and returns False.
    ''' </summary>
    Public Shared Function CheckNoLocksPreDistributions(ByVal typJournal As cls_FMS_JournalHeader, typConnection As IConnectionVars) As Boolean

        'Returns True if OK
        Dim sSQL As String = ""
        Dim sDocumentRefIDs As String = ""
        Dim sJournalTypeDesc As String = ""
        Dim ds As DataSet
        Dim typParam As cls_Param
        Dim dr As DataRow

        typParam = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", typJournal.JournalTypeID)
        sJournalTypeDesc = typParam.Description

        '--------------------------------------------------------------------------------
        'Get the DocumentRefIDs for CHECKING FOR LOCKS
        '--------------------------------------------------------------------------------
        If typParam.NumField1 = eJournalType.BankReconciliation Then 'bank rec
            'change required as the locks are pointed to the FMS_ReconciliationExtra table and not to the DistributionDetail reference ID

            sSQL = " SELECT Distinct REC.BankReconciliationID as DocumentRefID FROM FMS_DistributionDetail DST "
            sSQL &= " INNER JOIN FMS_ReconciliationExtra as REC ON REC.ID = DST.DocumentRefID "
            sSQL &= " WHERE JournalHeaderID = " & typJournal.ID
        Else
            'get DocumentRefID
            sSQL = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            sSQL &= " WHERE JournalHeaderID = " & typJournal.ID
        End If

        ds = typConnection.dbcConnector.GetDataSet(sSQL)
        ' A journal with no distribution rows has nothing to lock.
        If typConnection.dbcConnector.DatasetIsEmpty(ds) = TrueFalseErrorType.[True] Then
            Return True 'no locks on distributions so fine to go ahead and update.
        End If

        'load DocumentRefIDs into comma-delimited string
        For Each dr In ds.Tables(0).Rows
            Dim lDocumentRefID As Long = CType(dr("DocumentRefID"), Long)
            If sDocumentRefIDs <> "" Then
                sDocumentRefIDs = sDocumentRefIDs & ", "
            End If
            sDocumentRefIDs = sDocumentRefIDs & lDocumentRefID
        Next

        Try
            '--------------------------------------------------------------------------------
            'Get lock TYPE
            '--------------------------------------------------------------------------------
            Dim lRecordLockType As Long = 0
            ' Year end, depreciation and every type not listed here, manual inventory among them,
            ' have no lock type. For those the method returns True without querying locks.
            Select Case typParam.NumField1
                Case eJournalType.YearEndJournal
                    lRecordLockType = 0
                Case eJournalType.CashbookImports
                    lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Parameter_Code, eRecordLockType.Cashbook_Imports, SearchParam_SortByTypes.NumField1)
                Case eJournalType.DebtorsInvoices
                    lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Parameter_Code, eRecordLockType.Debtors_Invoices, SearchParam_SortByTypes.NumField1)
                Case eJournalType.CashbookReceipts
                    lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Parameter_Code, eRecordLockType.Cashbook_CashReceipt, SearchParam_SortByTypes.NumField1)
                Case eJournalType.DebtorsJournal
                    lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Parameter_Code, eRecordLockType.Debtor_Journal, SearchParam_SortByTypes.NumField1)
                Case eJournalType.CashbookPayments
                    lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Parameter_Code, eRecordLockType.Cashbook_CreditorPayment, SearchParam_SortByTypes.NumField1)
                Case eJournalType.CreditorsInvoices
                    lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Parameter_Code, eRecordLockType.Creditors_Invoices, SearchParam_SortByTypes.NumField1)
                Case eJournalType.CreditorsDebitNote
                    lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Parameter_Code, eRecordLockType.Creditors_Debit_Note, SearchParam_SortByTypes.NumField1)
                Case eJournalType.CreditorsJournal
                    lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Parameter_Code, eRecordLockType.Creditor_Journal, SearchParam_SortByTypes.NumField1)
                Case eJournalType.BankReconciliation
                    lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Parameter_Code, eRecordLockType.Reconciliation, SearchParam_SortByTypes.NumField1)
                Case eJournalType.PromptPayment
                    lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Parameter_Code, eRecordLockType.ct_FMS_PromptPayment, SearchParam_SortByTypes.NumField1)
                Case eJournalType.Depreciation
                    lRecordLockType = 0 'should be there but
                Case Else
                    lRecordLockType = 0
            End Select

            If lRecordLockType = 0 Then
                'No record lock type so return True
                Return True
            End If

            '--------------------------------------------------------------------------------
            'CHECK LOCKS and inform user of what's currently locked
            '--------------------------------------------------------------------------------
            Dim iResults As Integer = 0
            ' The message lists at most five locks. With 8 locks, five lines are shown, followed
            ' by " and 3 more...".
            Dim lMaxResults As Integer = 5
            Dim sRecordCode As String = ""
            Dim sUserName As String = ""
            Dim sQuestionMsg As String = ""

            sSQL = "SELECT LCK.*, USR.Name as USRName FROM RecordLock LCK "
            sSQL &= " Left join [User] as USR on USR.ID = LCK.UserID "
            sSQL &= " WHERE LCK.RefTypeID = " & lRecordLockType
            sSQL &= " AND LCK.ReferenceID IN (" & sDocumentRefIDs & ")"

            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(ds) = TrueFalseErrorType.[True] Then
                'no lock on distributions so return True
                Return True
            End If

            If ds.Tables(0).Rows.Count < 1 Then
                Return True
            End If

            sQuestionMsg = typConnection.chlHandler.GetMLMessage("frmJournal_11") 'Can not edit Journal because the following records are locked by current user: %V1%
            ' %V1% becomes a new line followed by the journal type description. The locked records
            ' are then appended one per line.
            sQuestionMsg = sQuestionMsg.Replace("%V1%", vbCrLf & sJournalTypeDesc)

            sQuestionMsg &= vbCrLf

            For Each dr In ds.Tables(0).Rows

                iResults += 1

                sRecordCode = dr("ReferenceCode").ToString
                sUserName = dr("USRName").ToString

                sQuestionMsg &= sRecordCode & " to " & sUserName & vbCrLf

                If iResults >= lMaxResults Then
                    Exit For
                End If

            Next

            If ds.Tables(0).Rows.Count > lMaxResults Then
                sQuestionMsg &= " and " & (ds.Tables(0).Rows.Count - lMaxResults) & " more..."
            End If
            typConnection.chlHandler.MLMsg_Handler(sQuestionMsg, vbExclamation)
            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return False

    End Function

#End Region 'Locks

#End Region 'Status Functions

#Region " General Functions"

#Region "SQL"

    ''' <summary>
    ''' Returns one SQL batch that deletes the header, its detail lines and its distribution detail
    ''' rows. Nothing is executed here.
    ''' </summary>
    Public Shared Function GetSQL_DeleteJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        'get the SQL to delete the journal
        Try
            sSQL = clsJournalHeader.GetSQL_Delete_FMS_JournalHeader(typJournal, typConnection)
            sSQL &= clsJournalDetail.GetSQL_Delete_FMS_JournalDetail(typJournal.ID, typConnection)
            sSQL &= clsDistributionDetailFunction.GetSQL_Delete_FMS_DistributionDetail(typJournal.ID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
        Return sSQL

    End Function

#End Region 'SQL

    ''' <summary>
    ''' Returns a clone of the journal with ID 0, so that it saves as a new record. The number gets
    ''' an "R" suffix and folio, batch and posted fields are cleared. Its status is Cancelled, it is
    ''' stamped with the current user and time, and every amount is negated.
    ''' </summary>
    Public Shared Function CreateCorrectingJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As cls_FMS_JournalHeader
        Dim typNewJournal As New cls_FMS_JournalHeader
        Try
            'Create new journal as copy of reversed journal
            typNewJournal = typJournal.Clone 'create new copy

            With typNewJournal
                .ID = 0
                .JournalNo = .JournalNo & "R"
                .FolioNo = ""
                .BatchNo = ""
                .ReviewProcessStatusID = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.CANCELLED, ReturnTypes.Code, False)
                .ReverseJournalReferenceID = 0
                .CreatedDate = Now()
                .CreatedByID = typConnection.chlHandler.UserID
                .ApprovedDate = Now()
                .ApprovedByID = typConnection.chlHandler.UserID
                .LastUpdateDate = Now()
                .LastUpdateByID = typConnection.chlHandler.UserID
                .PostedDate = Nothing
                .PostedByID = 0
                ' For example, Amount 250.00 and TaxAmount 22.73 become -250.00 and -22.73, so the
                ' copy nets the original to zero.
                .Amount = -.Amount 'add a negative for to cancel 
                .TaxAmount = -.TaxAmount

                'Reverse journal detail - change the amounts for the corrected journal
                Dim i As Integer
                ' JournalDetail must be loaded before this call. CancelPostedJournal loads it just
                ' before calling.
                For i = 0 To .JournalDetail.Length - 1

                    With .JournalDetail(i)
                        ' The lines are unlinked from the original header and marked unreconciled,
                        ' so they save against the new journal.
                        .JournalHeaderID = 0
                        .ParentJournalID = 0
                        .IsReconciled = YesNoType.No
                        ' Decimal.Negate and unary minus give the same result. Each line's Amount
                        ' and EnteredAmount flip sign, so 100.00 becomes -100.00.
                        .Amount = Decimal.Negate(.Amount)
                        .EnteredAmount = -.EnteredAmount
                    End With
                Next


            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
        Return typNewJournal

    End Function

    ''' <summary>
    ''' Despite the name, this updates only the header row. It sets the journal number and review
    ''' status and stamps the approved and last update fields with the server date and the current
    ''' user.
    ''' </summary>
    Public Shared Function ResetJournalDetail(ByVal lJournalID As Long, ByVal sJournalNo As String, ByVal lStatusID As Long, ByVal typConnection As IConnectionVars, Optional bWithinTransaction As Boolean = False) As Boolean

        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String

            'update the journal header number and review status
            sSQL = " UPDATE [FMS_JournalHeader] "
            ' Str2SQL quotes the journal number for the SQL text.
            sSQL &= " SET [JournalNo] = " & typConnection.dbcConnector.Str2SQL(sJournalNo)
            sSQL &= "   , [ReviewProcessStatusID] = " & lStatusID
            sSQL &= "   , [ApprovedDate] = getdate() "
            sSQL &= "   , [ApprovedByID] = " & typConnection.chlHandler.UserID
            sSQL &= "   , [LastUpdateDate] = getdate()"
            sSQL &= "   , [LastUpdateByID] = " & typConnection.chlHandler.UserID
            sSQL &= " WHERE [ID] = " & lJournalID & " " & vbCrLf

            ' Pass True when a transaction is already open, so that this update commits or rolls
            ' back with it.
            If bWithinTransaction Then
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try

        Return bReturn

    End Function

#End Region 'General Functions


End Class
