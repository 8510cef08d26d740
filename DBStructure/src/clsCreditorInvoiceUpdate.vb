' Posting one creditor invoice gathers every ledger change into a single SQL batch and runs it at
' once. The constructor fills the shared transaction and document type IDs on first use, and
' UpdateInvoice reads them for each posting. UpdateInvoice loads the invoice and stops early when
' it is already updated or its GL period is closed. Otherwise it builds the creditor transaction,
' then appends the balance, monthly, yearly, BAS and updated-flag statements in that order.
' GetSQL_BASDetails decides which BAS rows to write and GetSQL_BASDetail builds each one.
' ValidateVariables checks the BAS settings those two read; UpdateInvoice does not call it itself.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Posts (updates) creditor invoices and adjustment notes to the creditors ledger: the creditor
''' transaction, the creditor's balance and monthly and yearly movements, the BAS details and the
''' invoice's updated flag and GL period. The BAS settings come in a clsCreditorInvoiceUpdate_Variables.
''' Pattern as clsInvoiceUpdate for debtors.
''' </summary>
Public Class clsCreditorInvoiceUpdate

    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Shared, so every instance reuses the IDs looked up by the first constructor that found them.
    ''' </summary>
    Private Shared _lInvoiceTxnTypeID, _lCreditTxnTypeID, _lInvoiceDocTypeID As Long

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
        Try
            ' _lInvoiceDocTypeID serves as the loaded marker: while it stays 0, each new instance
            ' looks up all three IDs again.
            If _lInvoiceDocTypeID = 0 Then
                _lInvoiceTxnTypeID = clsParamVar.GetID(typConnection, "CREDITOR_TXN_RECORD_TYPE", eCreditorTransactionRecordType.Invoice)
                _lCreditTxnTypeID = clsParamVar.GetID(typConnection, "CREDITOR_TXN_RECORD_TYPE", eCreditorTransactionRecordType.Credit)
                _lInvoiceDocTypeID = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.CreditorInvoice)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' True when the BAS document types and the BAS categories the posting writes (G14, G18) are set
    ''' up; otherwise the user is told and False comes back.
    ''' </summary>
    Public Shared Function ValidateVariables(ByVal typVariables As clsCreditorInvoiceUpdate_Variables, ByVal typConnection As IConnectionVars) As Boolean
        With typVariables
            ' Any of the four IDs at 0 or below fails the whole check, so an unset G18 gives False
            ' even for a batch with no adjustment notes.
            If .lBASDocTypeID_Invoice > 0 AndAlso .lBASDocTypeID_CreditNote > 0 AndAlso .lG14_ID > 0 AndAlso .lG18_ID > 0 Then Return True
        End With
        typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_BASNotSetUp", MsgBoxStyle.Exclamation)
        Return False
    End Function

    ''' <summary>
    ''' Posts one creditor invoice. An invoice already updated counts as done; one whose GL period
    ''' is closed for creditor invoices is not posted (bShowMessages tells the user). bInTransaction
    ''' runs in the caller's transaction.
    ''' </summary>
    Public Function UpdateInvoice(ByVal typVariables As clsCreditorInvoiceUpdate_Variables, ByVal lInvoiceID As Long, ByVal bInTransaction As Boolean, ByVal typConnection As IConnectionVars,
                                  ByVal prgProgress As ProgressBar, ByVal bShowMessages As Boolean) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim typInvoice As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lInvoiceID, typConnection, False)
            ' A missing invoice, or one that comes back with ID 0, gives False with no message.
            If typInvoice Is Nothing OrElse typInvoice.ID = 0 Then Return False
            ' Because the updated flag is set by the same batch, running this again over an
            ' invoice that was already posted writes nothing a second time.
            If typInvoice.InvoiceUpdated = YesNoType.Yes Then Return True
            Dim typCalendar As New cls_FMS_GL_Calendar
            ' GetGLPeriodID fills typCalendar with the GL period of the invoice date, checked
            ' against its creditors-invoices status; that period ID later tags the transaction,
            ' both movements and the invoice.
            If Not clsGL_CalendarFunction.GetGLPeriodID(typInvoice.InvoiceDate, typCalendar, True, typConnection, eGLPeriodStatusField.CreditorsInvoicesStatus) Then
                If bShowMessages Then typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_PeriodClosed", MsgBoxStyle.Exclamation, typInvoice.InvoiceNo)
                Return False
            End If

            Dim bCredit As Boolean = typInvoice.AdjustNoteFlag = YesNoType.Yes
            ' An adjustment note is always posted negative, whatever sign its gross is stored
            ' with: a gross of 110 or -110 both give -110. An invoice's gross is posted as stored.
            Dim decAmount As Decimal = If(bCredit, -Math.Abs(CDec(typInvoice.GrossAmount)), CDec(typInvoice.GrossAmount))
            Dim eMovement As eCreditorUpdateMovementTypes = If(bCredit, eCreditorUpdateMovementTypes.Credits, eCreditorUpdateMovementTypes.Invoices)

            Dim typTxn As New cls_CreditorTransaction
            With typTxn
                .TransactionTypeID = If(bCredit, _lCreditTxnTypeID, _lInvoiceTxnTypeID)
                .DocumentTypeID = _lInvoiceDocTypeID
                .DocumentReferenceID = typInvoice.ID
                .CreditorID = typInvoice.CreditorID
                .CurrencyID = typInvoice.CurrencyID
                .GLPeriodID = typCalendar.ID
                .RecordDate = typInvoice.InvoiceDate
                .OriginalDate = typInvoice.InvoiceDate
                ' Date.MinValue means no due date was entered, so one is derived from the creditor
                ' and the invoice date by clsDocumentAgeing.GetDueDate.
                .DueDate = If(typInvoice.DueDate = Date.MinValue, clsDocumentAgeing.GetDueDate(typInvoice.CreditorID, typInvoice.InvoiceDate, typConnection, 0, 0), typInvoice.DueDate)
                .OriginalAmount = decAmount
                .TransactionAmount = decAmount
                .ClosingBalanceAmount = decAmount
                .AutoAllocation = YesNoType.Yes
                .IsReversed = YesNoType.No
            End With
            ' Each statement ends in a new line so the pieces run as one batch; GetSQL_BASDetails
            ' already ends its own statements, so nothing is added after it.
            Dim sSQL As String = clsCreditorTransaction.GetSQL_Insert_CreditorTransaction(typTxn, typConnection) & vbNewLine
            sSQL &= clsCreditor.GetSQL_Update_CreditorCurrentBalance(typInvoice.CreditorID, CDbl(decAmount), typConnection) & vbNewLine
            ' The movement amounts for the invoice's GL period and currency are worked out now,
            ' while the batch is built, and only saved when it runs.
            sSQL &= clsCreditorMonthlyMovement.GetSQL_Save_MonthlyMovement(clsCreditorMonthlyMovement.GetUpdateMonthlyMovementAmount(typInvoice.CreditorID, typCalendar.ID, decAmount, eMovement, typConnection, typInvoice.CurrencyID), typConnection) & vbNewLine
            sSQL &= clsCreditorYearlyMovement.GetSQL_Save_YearlyMovement(clsCreditorYearlyMovement.GetUpdateYearlyMovementAmount(typInvoice.CreditorID, typCalendar.ID, decAmount, eMovement, typConnection, typInvoice.CurrencyID), typConnection) & vbNewLine
            sSQL &= GetSQL_BASDetails(typVariables, typInvoice, bCredit, typConnection)
            ' The flag and GL period are written in the same batch, so a batch that fails and is
            ' rolled back leaves the invoice unposted and open to another attempt.
            sSQL &= clsCreditorInvoice.GetSQL_UpdateInvoiceUpdatedFlag(typInvoice.ID, YesNoType.Yes, typCalendar.ID, typConnection) & vbNewLine

            ' With bInTransaction the caller owns begin, commit and rollback; here a failure only
            ' shows in the returned False.
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            If Not bInTransaction Then
                ' A commit can fail as well, and that also turns the result False.
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction() Else typConnection.dbcConnector.RollbackTransaction()
            End If
            ' Advances one step per invoice that reaches execution, capped at Maximum; invoices
            ' that return early or throw do not move it.
            If prgProgress IsNot Nothing AndAlso prgProgress.Value < prgProgress.Maximum Then prgProgress.Value += 1
        Catch ex As Exception
            bOK = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' The BAS details of the invoice in the BAS period of its date (none when the date has no BAS
    ''' period): the taxed part under the invoice's BAS category (an adjustment note under G18 when
    ''' it has none) and the GST-free part under G14.
    ''' </summary>
    Private Function GetSQL_BASDetails(ByVal typVariables As clsCreditorInvoiceUpdate_Variables, ByVal typInvoice As cls_FMS_CreditorInvoice, ByVal bCredit As Boolean, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Dim typBASCalendar As New cls_FMS_BAS_Calendar
        ' When the invoice date has no BAS period, no BAS rows are written and the posting still
        ' goes ahead.
        If Not clsBAS_Calendar.GetBASPeriod(typInvoice.InvoiceDate, typBASCalendar, False, typConnection) Then Return ""
        ' dSign turns stored amounts negative for adjustment notes. For example, a note with Nett
        ' 100, GST-free 20 and Tax 8 gives a category row of net -80 and GST -8, and a G14 row of
        ' net -20 and GST 0.
        Dim dSign As Double = If(bCredit, -1, 1)
        Dim dGSTFree As Double = CDbl(typInvoice.BasGSTFreeAmount)
        Dim lCategoryID As Long = typInvoice.BasCategoryID
        ' Only adjustment notes fall back to G18; an invoice with no category writes no taxed row,
        ' only its GST-free part when that is non-zero.
        If lCategoryID = 0 AndAlso bCredit Then lCategoryID = typVariables.lG18_ID
        If lCategoryID > 0 Then
            sSQL &= GetSQL_BASDetail(typVariables, typInvoice, typBASCalendar.ID, lCategoryID, bCredit, dSign * (CDbl(typInvoice.NettAmount) - dGSTFree), dSign * CDbl(typInvoice.TaxAmount), typConnection)
        End If
        If dGSTFree <> 0 Then
            sSQL &= GetSQL_BASDetail(typVariables, typInvoice, typBASCalendar.ID, typVariables.lG14_ID, bCredit, dSign * dGSTFree, 0, typConnection)
        End If
        Return sSQL
    End Function

    Private Function GetSQL_BASDetail(ByVal typVariables As clsCreditorInvoiceUpdate_Variables, ByVal typInvoice As cls_FMS_CreditorInvoice, ByVal lBASPeriodID As Long, ByVal lCategoryID As Long,
                                      ByVal bCredit As Boolean, ByVal dNet As Double, ByVal dGST As Double, ByVal typConnection As IConnectionVars) As String
        Dim typDetail As New cls_FMS_BAS_Detail
        With typDetail
            .BASPeriodID = lBASPeriodID
            .BASCategoryID = lCategoryID
            ' The BAS document type follows the same credit test as the ledger transaction, so
            ' both agree on invoice or credit note.
            .DocTypeID = If(bCredit, typVariables.lBASDocTypeID_CreditNote, typVariables.lBASDocTypeID_Invoice)
            .DocID = typInvoice.ID
            .DocDate = typInvoice.InvoiceDate
            .RefCode = typInvoice.InvoiceNo
            ' When _Creditor is not loaded, RefName is left empty instead of failing.
            .RefName = If(typInvoice._Creditor IsNot Nothing, typInvoice._Creditor.Name, "")
            .NetAmount = dNet
            .GSTAmount = dGST
            ' Gross is derived here rather than read from the invoice, so net -80 and GST -8 give
            ' -88.
            .GrossAmount = dNet + dGST
        End With
        Return clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(typDetail, typConnection, "") & vbNewLine
    End Function

End Class
