' Reads one prompt payment by ID with a parameterised query and fills a cls_FMS_PromptPayment
' column by column, skipping DBNull numeric and date columns so they keep their defaults. It then
' loads the payee address through clsAddress and, when bLoadLines is set, the lines and
' distribution lines through clsPromptPaymentLine and clsPromptPaymentDist, keyed by the ID just
' read. Errors go to the handler, and the object is returned as far as it was filled.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Prompt payments: payments made on the spot, not against a creditor invoice ([FMS_PromptPayment],
''' lines in [FMS_PromptPaymentLine] (clsPromptPaymentLine), GL distribution in
''' [FMS_PromptPaymentDist] (clsPromptPaymentDist)).
''' </summary>
Public Class clsPromptPayment

    ''' <summary>
    ''' The prompt payment with that ID (an empty one when not found), with its payee address and,
    ''' when bLoadLines, its lines and distribution lines.
    ''' </summary>
    Public Shared Function GetFMS_PromptPayment(ByVal lPromptPaymentID As Long, ByVal typConnection As IConnectionVars, ByVal bLoadLines As Boolean) As cls_FMS_PromptPayment
        Dim typPayment As New cls_FMS_PromptPayment
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [FMS_PromptPayment] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lPromptPaymentID}})
            ' Only Error and False are handled. No matching row, or any other result, leaves the
            ' payment with its default values.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only the first row is read.
                    Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(0)
                    If Not IsDBNull(dtrRow("ID")) Then typPayment.ID = CLng(dtrRow("ID"))
                    If Not IsDBNull(dtrRow("AddressID")) Then typPayment.AddressID = CLng(dtrRow("AddressID"))
                    If Not IsDBNull(dtrRow("Amount")) Then typPayment.Amount = CDbl(dtrRow("Amount"))
                    If Not IsDBNull(dtrRow("BankAccountID")) Then typPayment.BankAccountID = CLng(dtrRow("BankAccountID"))
                    If Not IsDBNull(dtrRow("ChequeID")) Then typPayment.ChequeID = CLng(dtrRow("ChequeID"))
                    ' ToString turns DBNull into an empty string, so text columns need no null
                    ' check.
                    typPayment.CompBranch = dtrRow("CompBranch").ToString
                    If Not IsDBNull(dtrRow("GLPeriodID")) Then typPayment.GLPeriodID = CLng(dtrRow("GLPeriodID"))
                    typPayment.Notes = dtrRow("Notes").ToString
                    typPayment.PayeeName = dtrRow("PayeeName").ToString
                    If Not IsDBNull(dtrRow("PaymentDate")) Then typPayment.PaymentDate = CDate(dtrRow("PaymentDate"))
                    If Not IsDBNull(dtrRow("PaymentMethodID")) Then typPayment.PaymentMethodID = CLng(dtrRow("PaymentMethodID"))
                    typPayment.PaymentNo = dtrRow("PaymentNo").ToString
                    typPayment.PaymentRef = dtrRow("PaymentRef").ToString
                    If Not IsDBNull(dtrRow("TaxID")) Then typPayment.TaxID = CLng(dtrRow("TaxID"))
                    ' The address lookup runs whatever AddressID holds, including its default when
                    ' the column was DBNull.
                    clsAddress.GetAddress(typConnection, typPayment.AddressID, typPayment.Address)
                    If bLoadLines Then
                        ' The lines are keyed by the ID taken from the row, not by
                        ' lPromptPaymentID.
                        typPayment.Lines = clsPromptPaymentLine.GetPromptPaymentLines(typPayment.ID, typConnection)
                        typPayment.DistLines = clsPromptPaymentDist.GetPromptPaymentDistLines(typPayment.ID, typConnection)
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' When no row matched or the query failed, the payment comes back blank.
        Return typPayment
    End Function

End Class
