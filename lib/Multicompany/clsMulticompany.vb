''' <summary>
''' Work across the databases of one company group.
''' </summary>
Public Class clsMulticompany

    ''' <summary>
    ''' Brings the journals of the company group sCompanyCode into line across its databases
    ''' (sDBCode "" for all of them). The server calls it on its journal timer when the settings
    ''' file lists more than one database.
    ''' Not written yet: it works over the finance classes of DBStructure (journals, the
    ''' CompanyChild databases and their ChildAccountMapping / ChildCostCentreMapping), which do
    ''' not compile yet; until then it raises NotImplementedException, which the server reports.
    ''' </summary>
    Public Shared Sub SyncJournal(ByVal sCompanyCode As String, ByVal sDBCode As String)
        Throw New NotImplementedException("Multicompany.clsMulticompany.SyncJournal is not written yet: it needs the DBStructure finance classes.")
    End Sub

End Class
