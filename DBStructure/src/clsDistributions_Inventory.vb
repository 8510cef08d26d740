Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The GL distribution of manual inventory adjustments. These documents carry no distributed flag or
''' status of their own, so cancelling a journal leaves them as they are: it only checks that the
''' journal's distribution lines can be read.
''' </summary>
Public Class clsDistributions_Inventory

    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As Boolean
        Return clsDistributionDetailFunction.CancelJournal(typJournal, Nothing, typConnection)
    End Function

End Class
