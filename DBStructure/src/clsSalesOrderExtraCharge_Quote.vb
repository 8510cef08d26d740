Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' The extra charges of a sales quote ([SalesOrderExtraCharge_Quote]), read and saved as
''' clsSalesOrderExtraCharge does those of a sales order.
''' </summary>
Public Class clsSalesOrderExtraCharge_Quote

    Public Shared Function GetSalesOrderExtraCharges(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars) As DataSet
        Return clsSalesOrderExtraCharge.GetSalesOrderExtraCharges(typSalesOrder, typConnection, "SalesOrderExtraCharge_Quote")
    End Function

    Public Shared Function SaveSalesOrderExtraCharges(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars) As Boolean
        Return clsSalesOrderExtraCharge.SaveSalesOrderExtraCharges(typSalesOrder, typConnection, "SalesOrderExtraCharge_Quote")
    End Function

End Class
