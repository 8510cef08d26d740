''' <summary>
''' Enums of the business layer that no other class holds.
''' </summary>
Public Class clsEnums

    ''' <summary>
    ''' The kind of an invoice line, stored in FMS_InvoiceLines.NumField7. 3 (minimum charge) and 4
    ''' (admin fee) are the numbers clsInvoice writes for its own lines.
    ''' </summary>
    Public Enum enumInvLineTypes
        CustomerOrderSalesInvoice = 1
        StockOrderPurchaseInvoice = 2
        InvoiceMinimumCharge = 3
        AdminFee = 4
        WMS_ServiceChargeInvoice = 5
        WMS_ServiceCreditInvoice = 6
    End Enum

End Class
