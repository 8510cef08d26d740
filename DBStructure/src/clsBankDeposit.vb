' Inserts a bank deposit row and stamps each listed cash receipt with the new deposit's ID, all in
' one transaction, then reads back the deposit number. The number comes from a subquery inside the
' SQL batch, so it is only known once the row exists, which is why a SELECT by the new ID follows
' the commit. Any failure rolls the transaction back, reports the error and returns False.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Bank deposits ([FMS_BankDeposit]: ID, DepositNo (AUTO_NUMBER series BANK_DEPOSIT),
''' DepositDate, BankAccountID, UserID): the cash receipts banked together, each marked with the
''' deposit's ID.
''' </summary>
Public Class clsBankDeposit

    ''' <summary>
    ''' Inserts the deposit with the next deposit number and marks its cash receipts
    ''' (_CashReceiptIDs), in one transaction; sets DepositNo.
    ''' </summary>
    Public Shared Function InsertFMS_BankDeposit(ByVal typBankDeposit As cls_FMS_BankDeposit, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = " DECLARE @DepositNo AS NVARCHAR(50) " & vbNewLine
            ' The subquery runs on the server in the same batch and transaction as the insert.
            sSQL &= " SET @DepositNo = (" & clsCommonFunctions.GenerateNumber(typConnection, clsAutoNumber.BankDeposit) & ") " & vbNewLine
            sSQL &= " INSERT INTO [FMS_BankDeposit] ([DepositNo], [DepositDate], [BankAccountID], [UserID]) VALUES (@DepositNo, GETDATE(), @BankAccountID, @UserID) "
            bResult = typConnection.dbcConnector.BeginTransaction()
            If bResult Then bResult = typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {{"@BankAccountID", typBankDeposit.BankAccountID}, {"@UserID", typBankDeposit.UserID}})
            ' The identity is read only after a successful insert, and an ID below 1 counts as a
            ' failed insert.
            Dim lDepositID As Long = If(bResult, typConnection.dbcConnector.Identity, 0)
            If lDepositID < 1 Then bResult = False
            ' A null receipt list saves the deposit without marking any receipts.
            If bResult AndAlso typBankDeposit._CashReceiptIDs IsNot Nothing Then
                For Each lCashReceiptID As Long In typBankDeposit._CashReceiptIDs
                    bResult = typConnection.dbcConnector.ExecTransaction(clsCashReceiptsHeader.GetSQL_UpdateBankDepositID(lDepositID, lCashReceiptID, typConnection))
                    ' The first failed update leaves bResult False, so the commit is skipped and
                    ' the whole deposit rolls back.
                    If Not bResult Then Exit For
                Next
            End If
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If bResult Then
                Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [DepositNo] FROM [FMS_BankDeposit] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lDepositID}})
                ' If the row cannot be read back, DepositNo keeps its previous value but the
                ' method still returns True.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then typBankDeposit.DepositNo = dtsDataset.Tables(0).Rows(0)("DepositNo").ToString
            Else
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

End Class
