Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The company's bank accounts ([FMS_BankAccount]: ID, BankID (an FMS_BANK parameter),
''' AccountName, AccountNo, BSBNo), printed on invoices, statements and deposits.
''' </summary>
Public Class clsBankAccount

    ''' <summary>
    ''' The bank account with that ID (an empty one when not found).
    ''' </summary>
    Public Shared Function GetFMS_BankAccount(ByVal lBankAccountID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_BankAccount
        Dim typBankAccount As New cls_FMS_BankAccount
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [BankID], [AccountName], [AccountNo], [BSBNo] FROM [FMS_BankAccount] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lBankAccountID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(0)
                        typBankAccount.BankID = CLng(Val(.Item("BankID").ToString))
                        typBankAccount.AccountName = .Item("AccountName").ToString
                        typBankAccount.AccountNo = .Item("AccountNo").ToString
                        typBankAccount.BSBNo = .Item("BSBNo").ToString
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBankAccount
    End Function

End Class
