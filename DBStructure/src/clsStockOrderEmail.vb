Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Queues the stock order receipt e-mail to the customer (debtor) through the e-mail log, as
''' clsStockOrderQAEmail does for the QA e-mail.
''' </summary>
Public Class clsStockOrderEmail

    Public Shared Function StockOrderEmail(ByVal typStockOrder As LANTAVIA.Entities.cls_StockOrder, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bFromServer As Boolean = False) As Boolean
        Return StockOrderEmail(typStockOrder.ID, typStockOrder.Customer.ID, typConnection, bWithinTxn, False, bFromServer)
    End Function

    ''' <summary>
    ''' Queues the e-mail of the order for the debtor's receivers (the StockOrder template's
    ''' receiver e-mail type). With no receivers it is only written to the audit log and counts as
    ''' done. Unless bDoNotShowMessage the user is told where it went. False on a failure.
    ''' </summary>
    Public Shared Function StockOrderEmail(ByVal lStockOrderID As Int64, ByVal lDebtorID As Int64, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False,
                                           Optional ByVal bDoNotShowMessage As Boolean = False, Optional ByVal bFromServer As Boolean = False) As Boolean
        Dim bEmailStockOrder As Boolean = False
        Try
            If lStockOrderID < 1 Then Return False
            Dim typEmailDocTemplate As LANTAVIA.Entities.cls_EmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate(EnumEmailAndExportType.StockOrder, typConnection, bFromServer)
            Dim lstEmail As List(Of LANTAVIA.Entities.cls_Email) = clsStockOrderQAEmail.GetReceiverEmail(ReferenceType.Debtor, lDebtorID, typConnection, typEmailDocTemplate.ReceiverEmailTypeID)
            Dim typStockOrder As LANTAVIA.Entities.cls_StockOrder = clsStockOrder.GetStockOrder(lStockOrderID, typConnection, True)

            If lstEmail.Count < 1 Then
                clsAuditLog.AuditLog(ENumAuditLog_SourceName.Stock_Order, EnumAuditLog_Action.Email, lStockOrderID, "Stock Order Receipt : " & typStockOrder.OrderNo & " - Email failed - No recipients found.", typConnection, bWithinTxn)
                Return True
            End If

            Using clsEmailLogStockOrder As New clsEmailLog.StockOrder(typConnection)
                If Not clsEmailLogStockOrder.EmailStockOrder(lStockOrderID, bWithinTxn) Then Return False
                If Not bDoNotShowMessage Then
                    If lstEmail.Count = 1 Then
                        typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_8", MsgBoxStyle.ApplicationModal, New String() {lstEmail.Item(0).EmailAddress})
                    Else
                        typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_6", MsgBoxStyle.ApplicationModal)
                    End If
                End If
            End Using
            bEmailStockOrder = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bEmailStockOrder
    End Function

End Class
