Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Cash receipts from debtors: their numbers (AUTO_NUMBER series CASH_RECEIPT and, for receipts
''' entered before they are banked, PRE_CASH_RECEIPT) and a receipt with its lines.
''' </summary>
Public Class clsCashReceipt

    ''' <summary>
    ''' A subquery giving the next cash receipt number (for "SET @CashReceiptNo = (...)").
    ''' </summary>
    Public Shared Function GetCashReceiptNo(ByVal typConnection As IConnectionVars) As String
        Return clsCommonFunctions.GenerateNumber(typConnection, clsAutoNumber.CashReceipt)
    End Function

    ''' <summary>
    ''' A subquery giving the next pre-cash receipt number (held in FolioNo).
    ''' </summary>
    Public Shared Function GetPreCashReceiptNo(ByVal typConnection As IConnectionVars) As String
        Return clsCommonFunctions.GenerateNumber(typConnection, clsAutoNumber.PreCashReceipt)
    End Function

    ''' <summary>
    ''' A cash receipt with its lines (an empty header when not found).
    ''' </summary>
    Public Shared Function GetCashReceiptDetail(ByVal lCashReceiptID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_CashReceiptsHeader
        Dim typCashReceipt As cls_FMS_CashReceiptsHeader = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lCashReceiptID, typConnection)
        Try
            If typCashReceipt IsNot Nothing AndAlso typCashReceipt.ID > 0 Then typCashReceipt.Details = clsCashReceiptsLines.GetFMS_CashReceiptsLines(typCashReceipt.ID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCashReceipt
    End Function

    ''' <summary>
    ''' The insert of a receipt's lines, for the receipt in sSQL_HeaderID (an ID or an SQL variable).
    ''' </summary>
    Private Shared Function GetSQL_InsertLines(ByVal typCashReceipt As cls_FMS_CashReceiptsHeader, ByVal sSQL_HeaderID As String) As String
        Dim sSQL As String = ""
        If typCashReceipt.Details Is Nothing Then Return ""
        For Each typLine As cls_FMS_CashReceiptsLines In typCashReceipt.Details
            If typLine Is Nothing Then Continue For
            sSQL &= " INSERT INTO [FMS_CashReceiptsLines] ([CashReceiptsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid], [DiscountAllowed], [Adjustments], [WithholdingTaxAmount]) VALUES ("
            sSQL &= sSQL_HeaderID & ", " & typLine.DocRefTypeID & ", " & typLine.DocRefID & ", " & typLine.AmountPaid.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & typLine.DiscountAllowed.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & typLine.Adjustments.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & typLine.WithholdingTaxAmount.ToString(Globalization.CultureInfo.InvariantCulture) & ") " & vbNewLine
        Next
        Return sSQL
    End Function

    ''' <summary>
    ''' The receipt in the debtors ledger: a receipt transaction for the amount received (negative),
    ''' left unallocated, and the debtor's balance lowered by it. sSQL_HeaderID names the receipt.
    ''' </summary>
    Private Shared Function GetSQL_PostToLedger(ByVal typCashReceipt As cls_FMS_CashReceiptsHeader, ByVal lGLPeriodID As Long, ByVal sSQL_HeaderID As String, ByVal typConnection As IConnectionVars) As String
        Dim typTxn As New cls_DebtorTransaction
        With typTxn
            .TransactionTypeID = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Receipt)
            .DocumentTypeID = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.UnAllocatedCash)
            .PaymentTypeID = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Receipt)
            .DebtorID = typCashReceipt.CustomerID
            .CurrencyID = typCashReceipt.CurrencyID
            .GLPeriodID = lGLPeriodID
            .RecordDate = typCashReceipt.ReceiptDate
            .TransactionDate = Now
            .OriginalDate = typCashReceipt.ReceiptDate
            .DueDate = typCashReceipt.ReceiptDate
            .OriginalAmount = -CDbl(typCashReceipt.TotalAmount)
            .TransactionAmount = -CDbl(typCashReceipt.TotalAmount)
            .ClosingBalanceAmount = -typCashReceipt.TotalAmount
            .AutoAllocation = YesNoType.Yes
            .IsReversed = YesNoType.No
        End With
        Dim sSQL As String = clsDebtorTransaction.GetSQL_Insert_DebtorTransaction(typTxn, typConnection, sSQL_HeaderID, sSQL_HeaderID) & vbNewLine
        sSQL &= clsDebtor.GetSQL_Update_DebtorCurrentBalance(typCashReceipt.CustomerID, -CDbl(typCashReceipt.TotalAmount), typConnection) & vbNewLine
        Return sSQL
    End Function

    ''' <summary>
    ''' The SQL that adds a receipt with its lines in GL period lGLPeriodID and, with bPostToLedger,
    ''' posts it to the debtors ledger (GetSQL_PostToLedger). bDoNotGenerateNumber keeps the
    ''' receipt's own number. The movements are the caller's.
    ''' </summary>
    Public Shared Function GetSQL_InsertCashReceipt(ByVal typCashReceipt As cls_FMS_CashReceiptsHeader, ByVal bPostToLedger As Boolean, ByVal lGLPeriodID As Long, ByVal typConnection As IConnectionVars, ByVal bDoNotGenerateNumber As Boolean) As String
        Dim sSQL As String = ""
        Try
            typCashReceipt.GLPeriodID = lGLPeriodID
            sSQL = clsCashReceiptsHeader.GetSQL_Insert_FMS_CashReceiptsHeader(typCashReceipt, False, typConnection, bDoNotGenerateNumber) & vbNewLine
            sSQL &= " DECLARE @CashReceiptID BIGINT " & vbNewLine & " SET @CashReceiptID = SCOPE_IDENTITY() " & vbNewLine
            sSQL &= GetSQL_InsertLines(typCashReceipt, "@CashReceiptID")
            If bPostToLedger Then sSQL &= GetSQL_PostToLedger(typCashReceipt, lGLPeriodID, "@CashReceiptID", typConnection)
        Catch ex As Exception
            sSQL = ""
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The SQL that writes an existing receipt back in GL period lGLPeriodID, its lines replaced by
    ''' its Details when bReplaceLines (not when Details is Nothing), and with bPostToLedger posts it
    ''' to the debtors ledger.
    ''' </summary>
    Public Shared Function GetSQL_UpdateCashReceipt(ByVal typCashReceipt As cls_FMS_CashReceiptsHeader, ByVal bPostToLedger As Boolean, ByVal lGLPeriodID As Long, ByVal typConnection As IConnectionVars, ByVal bReplaceLines As Boolean) As String
        Dim sSQL As String = ""
        Try
            typCashReceipt.GLPeriodID = lGLPeriodID
            sSQL = clsCashReceiptsHeader.GetSQL_Update_FMS_CashReceiptsHeader(typCashReceipt, False, typConnection) & vbNewLine
            If bReplaceLines AndAlso typCashReceipt.Details IsNot Nothing Then
                sSQL &= " DELETE FROM [FMS_CashReceiptsLines] WHERE [CashReceiptsHeaderID] = " & typCashReceipt.ID & vbNewLine
                sSQL &= GetSQL_InsertLines(typCashReceipt, CStr(typCashReceipt.ID))
            End If
            If bPostToLedger Then sSQL &= GetSQL_PostToLedger(typCashReceipt, lGLPeriodID, CStr(typCashReceipt.ID), typConnection)
        Catch ex As Exception
            sSQL = ""
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

End Class
