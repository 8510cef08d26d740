Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsStockOrderQAEmail
    ''' <summary>
    ''' Checks receiver email, attachments and send Stock Order QA emails
    ''' </summary>
    ''' <param name="typStockOrder">StockOrder Entity</param>
    ''' <param name="typConnection">Database Connection</param>
    ''' <param name="bWithinTxn">Is it within Transaction</param>
    ''' <param name="bFromServer">Is it from Server</param>
    ''' <returns>True if successfull, otherwise False</returns>
    ''' <remarks></remarks>
    Public Shared Function StockOrderQAEmail(ByVal typStockOrder As LANTAVIA.Entities.cls_StockOrder, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bFromServer As Boolean = False) As Boolean
        Return StockOrderQAEmail(typStockOrder.ID, typStockOrder.Customer.ID, typConnection, bWithinTxn, bFromServer:=bFromServer)
    End Function

    ''' <summary>
    ''' Checks receiver email, attachments and send Stock Order QA emails
    ''' </summary>
    ''' <param name="lStockOrderID">Stock Order ID</param>
    ''' <param name="lDebtorID">Debtor ID</param>
    ''' <param name="typConnection">Database Connection</param>
    ''' <param name="bWithinTxn">Is it within Transaction</param>
    ''' <param name="bDoNotShowMessage">Do not show the confirmation message</param>
    ''' <param name="bFromServer">Is it from Server</param>
    ''' <returns>True if successfull, otherwise False</returns>
    ''' <remarks></remarks>
    Public Shared Function StockOrderQAEmail(ByVal lStockOrderID As Int64, ByVal lDebtorID As Int64, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bDoNotShowMessage As Boolean = False, Optional ByVal bFromServer As Boolean = False) As Boolean
        ' Stays False unless every step completes, so an exception below makes the method return
        ' False.
        Dim bEmailStockOrderQA As Boolean = False

        Try
            'Get Email Template
            Dim typEmailDocTemplate As LANTAVIA.Entities.cls_EmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate(EnumEmailAndExportType.Stock_Order_QA, typConnection, bFromServer)

            'Get Debtor Email
            Dim lstEmail As List(Of LANTAVIA.Entities.cls_Email) = GetReceiverEmail(ReferenceType.Debtor, lDebtorID, typConnection, typEmailDocTemplate.ReceiverEmailTypeID)

            ' An ID below 1 returns False before the stock order is loaded, but only after the
            ' template and recipient lookups have already run.
            If lStockOrderID < 1 Then Return bEmailStockOrderQA

            'Get StockOrder
            Dim typStockOrder As LANTAVIA.Entities.cls_StockOrder = clsStockOrder.GetStockOrder(lStockOrderID, typConnection, True)

            'Check values
            If lstEmail.Count < 1 Then
                ' Having no recipients is not treated as a failure: it is written to the audit log
                ' and True is returned, so callers see success even though no email was sent.
                clsAuditLog.AuditLog(ENumAuditLog_SourceName.Stock_Order, EnumAuditLog_Action.Email, lStockOrderID, "Stock Order Receipt : " & typStockOrder.OrderNo & " - QA Email failed - No recipients found, please check debtor warehouse supervisor email type.", typConnection)
                Return True
            End If

            ' The Using block disposes the email log object even when sending throws.
            Using clsEmailLogStockOrder As New clsEmailLog.StockOrderQA(typConnection)
                'Send message to let user know it was automatically sent
                Dim bSent As Boolean = clsEmailLogStockOrder.EmailStockOrderQA(lStockOrderID, typStockOrder.OrderNo, bWithinTxn)
                If bSent = False Then Return bEmailStockOrderQA
                If bDoNotShowMessage = False Then
                    ' With exactly one recipient the message names that address; with several, a
                    ' general message is shown instead.
                    If lstEmail.Count = 1 Then
                        typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_8", MsgBoxStyle.ApplicationModal, New String() {lstEmail.Item(0).EmailAddress})
                    Else
                        typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_6", MsgBoxStyle.ApplicationModal)
                    End If
                End If

            End Using

            'If no error, return value
            bEmailStockOrderQA = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return bEmailStockOrderQA
    End Function

    ''' <summary>
    ''' Get Email Address from Warehouse Suppervisor contact type
    ''' </summary>
    ''' <param name="eReferenceType">Reference Type</param>
    ''' <param name="lReferenceID">Reference ID</param>
    ''' <param name="typConnection">Database Connection</param>
    ''' <param name="lReceiverEmailTypeID">Receiver Email Type ID</param>
    ''' <returns>List of cls_Email</returns>
    ''' <remarks></remarks>
    Public Shared Function GetReceiverEmail(ByVal eReferenceType As ReferenceType, ByVal lReferenceID As Int64, ByVal typConnection As IConnectionVars, Optional ByVal lReceiverEmailTypeID As Int64 = 0) As List(Of LANTAVIA.Entities.cls_Email)
        Dim lstEmails As New List(Of LANTAVIA.Entities.cls_Email)
        Try
            'Get Email
            Dim dstEmail As DataSet = clsEmail.GetEmail_Dataset(eReferenceType, lReferenceID, typConnection, lReceiverEmailTypeID)

            With typConnection.chlHandler.DatabaseObject
                ' The dataset check has three outcomes. An error is reported and gives an empty
                ' list, the same result as an empty dataset.
                Select Case .DatasetIsEmpty(dstEmail)
                    Case TrueFalseErrorType.IsError
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
                        Return lstEmails
                    Case TrueFalseErrorType.IsEmpty
                        ''Do Nothing
                    Case TrueFalseErrorType.IsPopulated
                        Dim dtvData As New DataView(dstEmail.Tables(0))

                        ' One email entry is added per row, in the view's row order.
                        For iCount As Integer = 0 To dtvData.Count - 1
                            lstEmails.Add(clsEmail.Populate_Email(typConnection, dtvData, iCount))
                        Next
                End Select
            End With
        Catch ex As Exception
            ' Any exception is reported, and the list is still returned, so callers may get the
            ' rows added before the failure rather than an empty list.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return lstEmails
    End Function
End Class
