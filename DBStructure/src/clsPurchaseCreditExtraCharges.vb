Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The extra charges of a purchase credit ([PurchaseCreditExtraCharges]); the table has the
''' layout of the purchase order's charges (clsPurchaseOrderExtraCharges), keyed by PurchaseCreditID.
''' </summary>
Public Class clsPurchaseCreditExtraCharges

    ''' <summary>
    ''' The credit's charges with the charge's code and description (ChargeCode, ChargeDesc) in the
    ''' current language. The dataset as it comes; an error is reported.
    ''' </summary>
    Public Shared Function GetPurchaseCreditExtraCharges(ByVal lPurchaseCreditID As Long, ByVal typConnection As IConnectionVars) As DataSet
        Dim dtsCharges As DataSet = Nothing
        Try
            Dim sSQL As String = clsPurchaseOrderExtraCharges.GetSQL_PurchaseOrderExtraCharges(typConnection, " WHERE [PurchaseCreditExtraCharges].[PurchaseCreditID] = @PurchaseCreditID")
            sSQL = sSQL.Replace("PurchaseOrderExtraCharges", "PurchaseCreditExtraCharges").Replace("[PurchaseOrderID]", "[PurchaseCreditID]")
            dtsCharges = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@PurchaseCreditID", lPurchaseCreditID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCharges) = TrueFalseErrorType._Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsCharges
    End Function

End Class
