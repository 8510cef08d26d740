Imports LANTAVIA.Entities

''' <summary>
''' The client's general ledger control accounts. Each Set... fills the account and location IDs
''' passed to it and returns False when they cannot be found.
''' Not written yet: where a client keeps these accounts is not known from the callers, so every
''' member raises NotImplementedException until it is. No caller in the first commit hands in a
''' Library (they pass Nothing).
''' </summary>
Public Class clsGeneralLedger

    Private Const cNotWritten As String = "ClientSpecificInterface.clsGeneralLedger is not written yet: "

    Public Function SetTradeCreditor_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Throw New NotImplementedException(cNotWritten & "SetTradeCreditor_GLDetails")
    End Function

    Public Function SetCreditorTax_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Throw New NotImplementedException(cNotWritten & "SetCreditorTax_GLDetails")
    End Function

    Public Function SetCreditorDisc_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Throw New NotImplementedException(cNotWritten & "SetCreditorDisc_GLDetails")
    End Function

    Public Function SetCreditorService_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Throw New NotImplementedException(cNotWritten & "SetCreditorService_GLDetails")
    End Function

    Public Function SetTradeCreditors_ByCreditorGroup(ByVal lCreditorGroupID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Throw New NotImplementedException(cNotWritten & "SetTradeCreditors_ByCreditorGroup")
    End Function

    Public Function SetForeignTradeCreditor_GLAccountID_GLLocationID(ByVal lCurrencyID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Throw New NotImplementedException(cNotWritten & "SetForeignTradeCreditor_GLAccountID_GLLocationID")
    End Function

    Public Function SetTradeDebtors_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Throw New NotImplementedException(cNotWritten & "SetTradeDebtors_GLAccountID_GLLocationID")
    End Function

    Public Function SetTradeDebtors_ByCustGroup(ByVal lCustomerGroupID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Throw New NotImplementedException(cNotWritten & "SetTradeDebtors_ByCustGroup")
    End Function

    Public Function SetForeignTradeDebtors_GLAccountID_GLLocationID(ByVal lCurrencyID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Throw New NotImplementedException(cNotWritten & "SetForeignTradeDebtors_GLAccountID_GLLocationID")
    End Function

    Public Function SetForeignCurrencyRounding_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Throw New NotImplementedException(cNotWritten & "SetForeignCurrencyRounding_GLAccountID_GLLocationID")
    End Function

    ''' <summary>
    ''' The operating depot's sales GL location.
    ''' </summary>
    Public Function GetSalesLocationID(ByVal lOperatingDepotID As Long) As Long
        Throw New NotImplementedException(cNotWritten & "GetSalesLocationID")
    End Function

    ''' <summary>
    ''' The distribution lines of one asset's depreciation for the period.
    ''' </summary>
    Public Function GetDistributionDetail_Depreciation(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGLPeriodID As Long,
                                                       ByVal dteEndDate As Date, ByVal typAMSDist As cls_AMSDistribution) As List(Of cls_FMS_DistributionDetail)
        Throw New NotImplementedException(cNotWritten & "GetDistributionDetail_Depreciation")
    End Function

End Class
