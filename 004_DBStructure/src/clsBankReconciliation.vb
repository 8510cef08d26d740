Imports LANTAVIA.Interfaces

''' <summary>
''' Bank reconciliation numbering (AUTO_NUMBER series BANK_RECONCILIATION).
''' </summary>
Public Class clsBankReconciliation

    ''' <summary>
    ''' A subquery giving the next bank reconciliation number.
    ''' </summary>
    Public Shared Function GetBankReconciliationNo(ByVal typConnection As IConnectionVars) As String
        Return clsCommonFunctions.GenerateNumber(typConnection, clsAutoNumber.BankReconciliation)
    End Function

End Class
