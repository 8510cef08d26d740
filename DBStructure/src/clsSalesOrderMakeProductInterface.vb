''' <summary>
''' What a master batch or manufacturing job entry / edit screen takes from a sales order line
''' that makes a product (clsSalesOrderMakeProduct opens them through the application's menu forms,
''' which implement this): the line or the existing batch / job, the quantity and the date wanted.
''' </summary>
Public Interface clsSalesOrderMakeProductInterface

    ''' <summary>Set when the sales order line changed, so the screen takes the values below.</summary>
    Property SalesOrderDetailHasChanged As Boolean
    ''' <summary>The sales order line a new batch or job is made for.</summary>
    Property SalesOrderLineID As Long
    ''' <summary>The product a new job makes.</summary>
    Property ProductID As Long
    ''' <summary>The existing master batch or job an edit screen opens.</summary>
    Property ReferenceID As Long
    Property Quantity As Decimal
    Property DateWanted As Date?
    Sub Show()

End Interface
