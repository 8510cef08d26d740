Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The GL distribution of debtor invoices: cancelling a journal marks the documents it distributed
''' (FMS_DistributionDetail.DocumentRefID) as not distributed again.
''' </summary>
Public Class clsDistributions_Invoice

    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As Boolean
        Return clsDistributionDetailFunction.CancelJournal(typJournal, Function(lID) clsInvoiceHeader.GetSQL_UpdateInvoiceDistributedFlag(lID, YesNoType.No, typConnection), typConnection)
    End Function

End Class
