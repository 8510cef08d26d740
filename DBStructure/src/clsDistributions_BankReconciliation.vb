Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The GL distribution of bank reconciliations: the distribution lines point at the extra items of a
''' reconciliation (FMS_DistributionDetail.DocumentRefID = FMS_ReconciliationExtra.ID). Cancelling a
''' journal sets those items back from Distributed to Entered.
''' </summary>
Public Class clsDistributions_BankReconciliation

    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As Boolean
        clsBankRecVariables.Initialise(typConnection)
        Return clsDistributionDetailFunction.CancelJournal(typJournal, Function(lID) clsReconciliationExtra.GetSQL_UpdateStatus(lID, clsBankRecVariables.ReconciliationExtraStatusID_Entered, typConnection), typConnection)
    End Function

End Class
