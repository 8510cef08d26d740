Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The GL distribution of creditor invoices and adjustment notes: cancelling a journal marks the documents it distributed
''' (FMS_DistributionDetail.DocumentRefID) as not distributed again.
''' </summary>
Public Class clsDistributions_CreditorInvoice

    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As Boolean
        Return clsDistributionDetailFunction.CancelJournal(typJournal, Function(lID) clsCreditorInvoice.GetSQL_UpdateInvoiceDistributedFlag(lID, YesNoType.No, typConnection), typConnection)
    End Function

End Class
