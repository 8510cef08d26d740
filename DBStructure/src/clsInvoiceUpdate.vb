' Builds and runs the SQL that posts a debtor invoice or credit note to the ledger, and can later
' set the debtor's open negative balances against a posted invoice. GetInvoiceUpdateFromInvoice
' packs the header and an optional BAS detail into a cls_InvoiceUpdate. GetSQL_Save_InvoiceUpdate
' turns that into one batch of statements, and InvoiceUpdate runs the batch in the caller's
' transaction or in its own. GenerateInvoiceUpdate drives that chain over a table of invoice IDs.
' The lookup IDs are shared fields that Initialise loads on first use, so each method that reads
' them calls Initialise first.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Posts (updates) debtor invoices and credit notes to the debtors ledger: the debtor transaction,
''' the debtor's balance and monthly and yearly movements, the BAS details, and the invoice's updated flag and GL
''' period. Pattern as clsDebtorJournalUpdate.
''' </summary>
Public Class clsInvoiceUpdate

    ''' <summary>
    ''' Process-wide cache of parameter IDs. Values read through the first connection passed to
    ''' Initialise are reused by every later call, whatever connection that call carries.
    ''' </summary>
    Private Shared _lInvoiceTxnTypeID, _lCreditTxnTypeID, _lInvoiceDocTypeID, _lUpdatedStatusID As Long

    Private Shared Sub Initialise(ByVal typConnection As IConnectionVars)
        ' Only _lInvoiceDocTypeID marks the cache as loaded. If its lookup yields 0, all four IDs
        ' are read again on the next call.
        If _lInvoiceDocTypeID <> 0 Then Exit Sub
        _lInvoiceTxnTypeID = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Invoice)
        _lCreditTxnTypeID = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Credit)
        _lInvoiceDocTypeID = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice)
        ' A status ID of 0 or less makes GetSQL_Save_InvoiceUpdate leave StatusID unchanged.
        _lUpdatedStatusID = clsParamVar.GetID(typConnection, "INVOICE_STATUS", CInt(eInvoiceStatus.Updated), ReturnTypes.NumField1, False)
    End Sub

    ''' <summary>
    ''' Maps Type_InvCred through the INVOICE_RECORD_TYPE parameter's NumField1 to
    ''' eInvoiceRecordType, and treats both CreditNotes and ServiceCreditNote as credits. Val turns
    ''' a non-numeric result into 0.
    ''' </summary>
    Private Shared Function IsCreditNote(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim eType As eInvoiceRecordType = CType(CInt(Val(clsParamVar.GetEnum(typConnection, "INVOICE_RECORD_TYPE", typInvoice.Type_InvCred, ReturnTypes.NumField1, False))), eInvoiceRecordType)
        Return eType = eInvoiceRecordType.CreditNotes OrElse eType = eInvoiceRecordType.ServiceCreditNote
    End Function

    ''' <summary>
    ''' The posting of one invoice: its header (typInvoice when given, else read) and one BAS detail
    ''' for it (total sales, G01) in the BAS period of its date. bCheckOpen leaves the BAS detail out
    ''' when that BAS period is closed.
    ''' </summary>
    Public Shared Function GetInvoiceUpdateFromInvoice(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars, ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal bCheckOpen As Boolean) As cls_InvoiceUpdate
        Dim typUpdate As New cls_InvoiceUpdate
        Try
            ' GenerateInvoiceUpdate always passes Nothing, so there the header is read here.
            If typInvoice Is Nothing Then typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)
            typUpdate.InvoiceHeader = typInvoice
            Dim typBASCalendar As New cls_FMS_BAS_Calendar
            ' When the header has no ID or GetBASPeriod returns False, BAS_Detail stays Nothing
            ' and the invoice still posts, just without a BAS line.
            If typInvoice.ID > 0 AndAlso clsBAS_Calendar.GetBASPeriod(typInvoice.DateField1, typBASCalendar, bCheckOpen, typConnection) Then
                ' The sign is applied to the stored totals. Example: a credit note with
                ' TotalAmount 110 and TotalTax 10 gives Net -100, GST -10 and Gross -110.
                Dim dSign As Double = If(IsCreditNote(typInvoice, typConnection), -1, 1)
                Dim typDetail As New cls_FMS_BAS_Detail
                With typDetail
                    .BASPeriodID = typBASCalendar.ID
                    .BASCategoryID = clsBASCategory.GetBASCategoryID(eBASCategories.G01, typConnection)
                    .DocTypeID = typInvoice.Type_InvCred
                    .DocID = typInvoice.ID
                    .DocDate = typInvoice.DateField1
                    .RefCode = typInvoice.InvoiceNo
                    .RefName = typInvoice.CustName
                    .NetAmount = dSign * (typInvoice.TotalAmount - typInvoice.TotalTax)
                    .GSTAmount = dSign * typInvoice.TotalTax
                    .GrossAmount = dSign * typInvoice.TotalAmount
                End With
                typUpdate.BAS_Detail = {typDetail}
            End If
        Catch ex As Exception
            ' After an error the update is still returned, possibly with the header set and no BAS
            ' detail.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typUpdate
    End Function

    ''' <summary>
    ''' The SQL that posts the invoice: empty when it cannot be posted (already updated, or its GL
    ''' period is closed for debtors; bShowMessages tells the user which).
    ''' </summary>
    Public Shared Function GetSQL_Save_InvoiceUpdate(ByVal typUpdate As cls_InvoiceUpdate, ByVal typConnection As IConnectionVars, ByVal bShowMessages As Boolean) As String
        Dim sSQL As String = ""
        Try
            Initialise(typConnection)
            Dim typInvoice As cls_FMS_InvoiceHeader = typUpdate.InvoiceHeader
            ' An empty result means nothing to post, and InvoiceUpdate counts it as done. The
            ' Updated flag set at the end of this batch is what makes a second run return here
            ' instead of posting twice.
            If typInvoice Is Nothing OrElse typInvoice.ID = 0 OrElse typInvoice.InvoiceUpdated = YesNoType.Yes Then Return ""
            Dim typCalendar As New cls_FMS_GL_Calendar
            ' The GL period comes from the invoice date and is checked against the debtors
            ' invoicing status. A closed period yields no SQL.
            If Not clsGL_CalendarFunction.GetGLPeriodID(typInvoice.DateField1, typCalendar, True, typConnection, eGLPeriodStatusField.DebtorsInvoicingStatus) Then
                If bShowMessages Then typConnection.chlHandler.MLMsg_Handler("frmInvoiceUpdate_PeriodClosed", MsgBoxStyle.Exclamation, typInvoice.InvoiceNo)
                Return ""
            End If
            Dim bCredit As Boolean = IsCreditNote(typInvoice, typConnection)
            ' A credit is forced negative whatever its stored sign, and an invoice keeps its
            ' stored amount. Example: a credit of 110 or -110 gives -110, and an invoice of 250
            ' gives 250.
            Dim dAmount As Double = If(bCredit, -Math.Abs(typInvoice.TotalAmount), typInvoice.TotalAmount)

            Dim typTxn As New cls_DebtorTransaction
            With typTxn
                .TransactionTypeID = If(bCredit, _lCreditTxnTypeID, _lInvoiceTxnTypeID)
                .DocumentTypeID = _lInvoiceDocTypeID
                .DocumentReferenceID = typInvoice.ID
                .DebtorID = typInvoice.CustID
                .CurrencyID = typInvoice.CurrencyID
                .GLPeriodID = typCalendar.ID
                .RecordDate = typInvoice.DateField1
                ' TransactionDate is the posting moment. RecordDate and OriginalDate carry the
                ' invoice date, which also set the GL period and the due date.
                .TransactionDate = Now
                .OriginalDate = typInvoice.DateField1
                .DueDate = clsDocumentAgeing.GetDueDate(typInvoice.CustID, typInvoice.DateField1, typConnection, 1, 0)
                .OriginalAmount = dAmount
                .TransactionAmount = dAmount
                .OpeningBalanceAmount = 0
                ' The whole amount starts out open. Allocation, for example
                ' AllocateDepositsToInvoice, later lowers ClosingBalanceAmount.
                .ClosingBalanceAmount = CDec(dAmount)
                .AutoAllocation = YesNoType.Yes
                .IsReversed = YesNoType.No
                ' A zero-amount document is marked fully paid in its own GL period. Otherwise 0
                ' leaves it open.
                .GLPeriodID_FullyPaid_Allocated = If(dAmount = 0, typCalendar.ID, 0)
            End With
            ' The batch runs in this order: transaction insert, debtor balance, monthly and yearly
            ' movements, BAS rows, then the invoice flag and status. All of them use the same
            ' signed dAmount, so a credit lowers the balance and movements.
            sSQL = clsDebtorTransaction.GetSQL_Insert_DebtorTransaction(typTxn, typConnection, "", "")
            sSQL &= clsDebtor.GetSQL_Update_DebtorCurrentBalance(typInvoice.CustID, dAmount, typConnection)
            ' The movement type picks the Credits or Invoices bucket. Monthly and yearly movements
            ' are both keyed by the GL period ID and the invoice currency.
            sSQL &= clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(typInvoice.CustID, typCalendar.ID, CDec(dAmount),
                                                                        If(bCredit, eDebtorUpdateMovementTypes.Credits, eDebtorUpdateMovementTypes.Invoices), typConnection, typInvoice.CurrencyID), typConnection)
            sSQL &= clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(typInvoice.CustID, typCalendar.ID, CDec(dAmount),
                                                                      If(bCredit, eDebtorUpdateMovementTypes.Credits, eDebtorUpdateMovementTypes.Invoices), typConnection, typInvoice.CurrencyID), True, typConnection)
            If typUpdate.BAS_Detail IsNot Nothing Then
                For Each typDetail As cls_FMS_BAS_Detail In typUpdate.BAS_Detail
                    sSQL &= clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(typDetail, typConnection, "") & vbNewLine
                Next
            End If
            ' Stores the Updated flag and the GL period on the invoice. This is the state that the
            ' check above reads on later calls.
            sSQL &= clsInvoiceHeader.GetSQL_UpdateInvoiceUpdatedFlag(typInvoice.ID, YesNoType.Yes, typCalendar.ID, typConnection) & vbNewLine
            If _lUpdatedStatusID > 0 Then sSQL &= " UPDATE [FMS_InvoiceHeader] SET [StatusID] = " & _lUpdatedStatusID & " WHERE [ID] = " & typInvoice.ID & vbNewLine
        Catch ex As Exception
            ' Any exception discards the partial batch. The caller then gets the same empty result
            ' as for an invoice that needs no posting, and the error is reported through
            ' Err_Handler.
            sSQL = ""
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Posts one invoice (GetSQL_Save_InvoiceUpdate). An invoice that cannot be posted is skipped
    ''' and counts as done. bInTransaction runs in the caller's transaction.
    ''' </summary>
    Public Shared Function InvoiceUpdate(ByVal typUpdate As cls_InvoiceUpdate, ByVal bShowMessages As Boolean, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = GetSQL_Save_InvoiceUpdate(typUpdate, typConnection, bShowMessages)
            ' Nothing to run, so no transaction is opened.
            If sSQL = "" Then Return True
            ' When bInTransaction is True, the caller owns begin, commit and rollback, and only
            ' the batch runs here.
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            If Not bInTransaction Then
                ' The commit result replaces bOK, so a failed commit returns False. A failed batch
                ' is rolled back.
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction() Else typConnection.dbcConnector.RollbackTransaction()
            End If
        Catch ex As Exception
            bOK = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Posts the invoices whose IDs the table's "ID" column holds, showing the progress. Stops at
    ''' the first failure.
    ''' </summary>
    Public Shared Function GenerateInvoiceUpdate(ByVal dtbInvoiceIDs As DataTable, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
        Try
            If dtbInvoiceIDs Is Nothing Then Return False
            ' prgProgress and lblProgress are used without a Nothing check. A missing control
            ' throws, is caught, and the method returns False.
            prgProgress.Maximum = dtbInvoiceIDs.Rows.Count
            prgProgress.Value = 0
            For iRow As Integer = 0 To dtbInvoiceIDs.Rows.Count - 1
                ' The "ID" column must convert to Long. A DBNull value throws and ends the run
                ' through the Catch.
                Dim lInvoiceID As Long = CLng(dtbInvoiceIDs.Rows(iRow)("ID"))
                ' Passing False for bCheckOpen keeps the BAS detail even when its BAS period is
                ' closed, and messages are off. The run stops at the first failure. Invoices
                ' already posted in their own transactions stay posted.
                If Not InvoiceUpdate(GetInvoiceUpdateFromInvoice(lInvoiceID, typConnection, Nothing, False), False, typConnection, bInTransaction) Then Return False
                prgProgress.Value = iRow + 1
                ' Shows, for example, "3 / 10" after the third of ten rows.
                lblProgress.Text = CStr(iRow + 1) & " / " & dtbInvoiceIDs.Rows.Count
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Allocates the debtor's unallocated receipts (negative closing balances dated on or before the
    ''' invoice) to the posted invoice, oldest first, until the invoice is paid: each receipt's
    ''' balance and the invoice's balance move by the amount taken.
    ''' </summary>
    Public Shared Function AllocateDepositsToInvoice(ByVal typUpdate As cls_InvoiceUpdate, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Initialise(typConnection)
            Dim typInvoice As cls_FMS_InvoiceHeader = typUpdate.InvoiceHeader
            If typInvoice Is Nothing OrElse typInvoice.ID = 0 Then Return False
            ' Candidates are the debtor's rows with a negative closing balance that are not
            ' reversed and are dated on or before the invoice. They are taken oldest first, with
            ' ID breaking ties. The query does not filter on transaction type, so credit notes
            ' posted above qualify too.
            Dim sSQL As String = " SELECT [ID], [ClosingBalanceAmount] FROM [FMS_DebtorTransaction] WHERE [DebtorID] = @DebtorID"
            sSQL &= " AND [ClosingBalanceAmount] < 0 AND [IsReversed] = 0 AND [RecordDate] <= @RecordDate ORDER BY [RecordDate], [ID] "
            ' A date in year 1900 or earlier is sent as NULL. The comparison then matches no rows,
            ' and nothing is allocated.
            Dim dtsReceipts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@DebtorID", typInvoice.CustID}, {"@RecordDate", If(typInvoice.DateField1.Year > 1900, CObj(typInvoice.DateField1), DBNull.Value)}})
            ' Error reports and fails. An empty result means nothing to allocate, which counts as
            ' success.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsReceipts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return True
            End Select
            ' Starts from the header's TotalAmount, not from the invoice transaction's current
            ' closing balance.
            Dim decOutstanding As Decimal = CDec(typInvoice.TotalAmount)
            sSQL = ""
            Dim htParameters As New Hashtable
            Dim iReceipt As Integer = 0
            For Each dtrReceipt As DataRow In dtsReceipts.Tables(0).Rows
                If decOutstanding <= 0 Then Exit For
                ' Takes the lesser of what remains and the receipt's open amount. Example: an
                ' invoice of 100 with receipts of -30 and -90 takes 30 (that receipt goes to 0),
                ' then 70 (that receipt goes to -20). Outstanding becomes 0 and the loop ends.
                Dim decTake As Decimal = Math.Min(decOutstanding, -CDec(dtrReceipt("ClosingBalanceAmount")))
                iReceipt += 1
                ' Numbered parameter names keep each receipt's values distinct within the one
                ' batch.
                sSQL &= " UPDATE [FMS_DebtorTransaction] SET [ClosingBalanceAmount] = [ClosingBalanceAmount] + @Take" & iReceipt & " WHERE [ID] = @ReceiptID" & iReceipt & vbNewLine
                htParameters.Add("@Take" & iReceipt, decTake)
                htParameters.Add("@ReceiptID" & iReceipt, CLng(dtrReceipt("ID")))
                decOutstanding -= decTake
            Next
            ' This is reached only when the starting amount was zero or negative, as with a credit
            ' note, and then no balance changes.
            If sSQL = "" Then Return True
            ' The invoice's own transaction rows, found by document type and invoice ID, take the
            ' remaining amount as their closing balance.
            sSQL &= " UPDATE [FMS_DebtorTransaction] SET [ClosingBalanceAmount] = @Outstanding WHERE [DocumentTypeID] = @DocumentTypeID AND [DocumentReferenceID] = @InvoiceID" & vbNewLine
            htParameters.Add("@Outstanding", decOutstanding)
            htParameters.Add("@DocumentTypeID", _lInvoiceDocTypeID)
            htParameters.Add("@InvoiceID", typInvoice.ID)
            ' All the updates and their parameters go through one ExecTransaction call.
            Return typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
