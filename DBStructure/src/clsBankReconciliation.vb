Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Reflection

''' <summary>
''' Bank reconciliation numbering (AUTO_NUMBER series BANK_RECONCILIATION) and the saving of a
''' reconciliation with its ticked transactions (clsFMS_BankReconciliation_Detail).
''' </summary>
Public Class clsBankReconciliation

    ''' <summary>
    ''' A subquery giving the next bank reconciliation number.
    ''' </summary>
    Public Shared Function GetBankReconciliationNo(ByVal typConnection As IConnectionVars) As String
        Return clsCommonFunctions.GenerateNumber(typConnection, clsAutoNumber.BankReconciliation)
    End Function

    ''' <summary>
    ''' Saves the reconciliation (a new one numbered, when its ID is 0) and replaces its lines by
    ''' typDetails, in one transaction; the new ID is set on typBankReconciliation.
    ''' </summary>
    Public Shared Function SaveBankReconciliation(ByVal typBankReconciliation As cls_FMS_BankReconciliation, ByVal typDetails() As cls_FMS_BankReconciliation_Detail, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            With typConnection.dbcConnector
                bResult = .BeginTransaction()
                If typBankReconciliation.ID = 0 Then
                    Dim sSQL As String = clsFMS_BankReconciliation.GetSQL_Insert_FMS_BankReconciliation(typBankReconciliation, typConnection)
                    ' No statement: the builder has already said why (an empty statement number).
                    If bResult And sSQL = "" Then
                        .RollbackTransaction()
                        Return False
                    End If
                    If bResult Then bResult = .ExecTransaction(sSQL)
                    If bResult Then typBankReconciliation.ID = .Identity()
                Else
                    Dim sSQL As String = clsFMS_BankReconciliation.GetSQL_Update_FMS_BankReconciliation(typBankReconciliation, typConnection)
                    If bResult And sSQL = "" Then
                        .RollbackTransaction()
                        Return False
                    End If
                    If bResult Then bResult = .ExecTransaction(sSQL & vbNewLine &
                                                               clsFMS_BankReconciliation_Detail.GetSQL_Delete_FMS_BankReconciliation_Detail(typBankReconciliation.ID, typConnection))
                End If
                For Each typDetail As cls_FMS_BankReconciliation_Detail In typDetails
                    typDetail.BankReconciliationID = typBankReconciliation.ID
                    If bResult Then bResult = .ExecTransaction(clsFMS_BankReconciliation_Detail.GetSQL_Insert_FMS_BankReconciliation_Detail(typDetail, typConnection))
                Next
                If bResult Then bResult = .CommitTransaction()
                If Not bResult Then
                    .RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End If
            End With
        Catch ex As Exception
            bResult = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

End Class
