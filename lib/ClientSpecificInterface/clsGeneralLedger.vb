Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The client's general ledger control accounts, kept in [FMS_GL_ControlAccount]: one row a
''' control account, named by its Code, with KeyID 0 or, for the accounts that differ by customer
''' group, creditor group, currency, depot or asset category, the ID of that group, currency, depot
''' or category. Each Set... fills the account and location IDs passed to it (0 when there is no
''' row) and returns False when they cannot be found.
''' </summary>
Public Class clsGeneralLedger

    Private Const cTradeDebtor As String = "TRADE_DEBTOR"
    Private Const cTradeDebtor_CustGroup As String = "TRADE_DEBTOR_CUSTGROUP"
    Private Const cTradeDebtor_Foreign As String = "TRADE_DEBTOR_FOREIGN"
    Private Const cTradeCreditor As String = "TRADE_CREDITOR"
    Private Const cTradeCreditor_CredGroup As String = "TRADE_CREDITOR_CREDGROUP"
    Private Const cTradeCreditor_Foreign As String = "TRADE_CREDITOR_FOREIGN"
    Private Const cCreditorTax As String = "CREDITOR_TAX"
    Private Const cCreditorDisc As String = "CREDITOR_DISC"
    Private Const cCreditorService As String = "CREDITOR_SERVICE"
    Private Const cForeignCurrencyRounding As String = "FOREIGN_CURRENCY_ROUNDING"
    Private Const cSalesLocation As String = "SALES_LOCATION"
    Private Const cAccumulatedDepreciation As String = "ACCUMULATED_DEPRECIATION"

    Private ReadOnly _typConnection As IConnectionVars

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub

    ''' <summary>
    ''' Fills the account and location of the control account sCode for lKeyID; both are 0 when
    ''' it has no row. False when there is no row or the query fails.
    ''' </summary>
    Private Function SetControlAccount(ByVal sCode As String, ByVal lKeyID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Dim bFound As Boolean = False
        lGLAccountID = 0
        lGLLocationID = 0
        Try
            Dim sSQL As String = " SELECT [GL_AccountID], [GL_LocationID] FROM [FMS_GL_ControlAccount] "
            sSQL &= " WHERE [Code] = @Code AND [KeyID] = @KeyID "
            Dim dtsDataset As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@Code", sCode}, {"@KeyID", lKeyID}})

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(0)
                        lGLAccountID = CLng(.Item("GL_AccountID"))
                        lGLLocationID = CLng(.Item("GL_LocationID"))
                    End With
                    bFound = True
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bFound
    End Function

    Public Function SetTradeCreditor_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Return SetControlAccount(cTradeCreditor, 0, lGLAccountID, lGLLocationID)
    End Function

    Public Function SetCreditorTax_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Return SetControlAccount(cCreditorTax, 0, lGLAccountID, lGLLocationID)
    End Function

    Public Function SetCreditorDisc_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Return SetControlAccount(cCreditorDisc, 0, lGLAccountID, lGLLocationID)
    End Function

    Public Function SetCreditorService_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Return SetControlAccount(cCreditorService, 0, lGLAccountID, lGLLocationID)
    End Function

    Public Function SetTradeCreditors_ByCreditorGroup(ByVal lCreditorGroupID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Return SetControlAccount(cTradeCreditor_CredGroup, lCreditorGroupID, lGLAccountID, lGLLocationID)
    End Function

    Public Function SetForeignTradeCreditor_GLAccountID_GLLocationID(ByVal lCurrencyID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Return SetControlAccount(cTradeCreditor_Foreign, lCurrencyID, lGLAccountID, lGLLocationID)
    End Function

    Public Function SetTradeDebtors_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Return SetControlAccount(cTradeDebtor, 0, lGLAccountID, lGLLocationID)
    End Function

    Public Function SetTradeDebtors_ByCustGroup(ByVal lCustomerGroupID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Return SetControlAccount(cTradeDebtor_CustGroup, lCustomerGroupID, lGLAccountID, lGLLocationID)
    End Function

    Public Function SetForeignTradeDebtors_GLAccountID_GLLocationID(ByVal lCurrencyID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Return SetControlAccount(cTradeDebtor_Foreign, lCurrencyID, lGLAccountID, lGLLocationID)
    End Function

    Public Function SetForeignCurrencyRounding_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Return SetControlAccount(cForeignCurrencyRounding, 0, lGLAccountID, lGLLocationID)
    End Function

    ''' <summary>
    ''' The operating depot's sales GL location (its SALES_LOCATION row, keyed by the depot's ID);
    ''' 0 when it has none.
    ''' </summary>
    Public Function GetSalesLocationID(ByVal lOperatingDepotID As Long) As Long
        Dim lGLAccountID As Long
        Dim lGLLocationID As Long
        SetControlAccount(cSalesLocation, lOperatingDepotID, lGLAccountID, lGLLocationID)
        Return lGLLocationID
    End Function

    ''' <summary>
    ''' The distribution lines of one asset's depreciation for the period: the depreciation
    ''' account and location of typAMSDist are debited with its Amount, and the accumulated
    ''' depreciation account of its category (ACCUMULATED_DEPRECIATION keyed by CategoryID) is
    ''' credited. An empty list when the category has no such account.
    ''' </summary>
    Public Function GetDistributionDetail_Depreciation(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGLPeriodID As Long,
                                                       ByVal dteEndDate As Date, ByVal typAMSDist As cls_AMSDistribution) As List(Of cls_FMS_DistributionDetail)
        Dim typDistDetailList As New List(Of cls_FMS_DistributionDetail)
        Try
            Dim lAccumGLAccountID As Long
            Dim lAccumGLLocationID As Long
            If Not SetControlAccount(cAccumulatedDepreciation, typAMSDist.CategoryID, lAccumGLAccountID, lAccumGLLocationID) Then Return typDistDetailList

            typDistDetailList.Add(GetDistributionDetail(lDocTypeID, lJournalHeaderID, lGLPeriodID, dteEndDate, typAMSDist.AssetDeprID, typAMSDist.GLAccountID, typAMSDist.GLLocationID, CDec(typAMSDist.Amount)))
            typDistDetailList.Add(GetDistributionDetail(lDocTypeID, lJournalHeaderID, lGLPeriodID, dteEndDate, typAMSDist.AssetDeprID, lAccumGLAccountID, lAccumGLLocationID, -CDec(typAMSDist.Amount)))
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDistDetailList
    End Function

    Private Shared Function GetDistributionDetail(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGLPeriodID As Long, ByVal dteDocumentDate As Date,
                                                  ByVal lDocumentRefID As Long, ByVal lGLAccountID As Long, ByVal lGLLocationID As Long, ByVal decAmount As Decimal) As cls_FMS_DistributionDetail
        Dim typDistDetail As New cls_FMS_DistributionDetail
        With typDistDetail
            .JournalHeaderID = lJournalHeaderID
            .DocumentTypeID = lDocTypeID
            .DocumentRefID = lDocumentRefID
            .DocumentDate = dteDocumentDate
            .GL_PeriodID = lGLPeriodID
            .GL_AccountID = lGLAccountID
            .GL_LocationID = lGLLocationID
            .Amount = decAmount
        End With
        Return typDistDetail
    End Function

End Class
