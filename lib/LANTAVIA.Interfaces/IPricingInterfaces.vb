Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Prices or costs one order. Connection hands the engine the connection of its current user.
''' </summary>
Public Interface IStockOrderPricingInterface
    WriteOnly Property Connection As IConnectionVars
    Function Calculate(ByRef typStockOrder As cls_StockOrder) As Boolean
End Interface

Public Interface IStockOrderCostingInterface
    Function Calculate(ByRef typStockOrder As cls_StockOrder) As Boolean
End Interface

Public Interface ICustomerOrderPricingInterface
    WriteOnly Property Connection As IConnectionVars
    Function Calculate(ByRef typCustomerOrder As cls_CustomerOrder) As Boolean
End Interface

Public Interface ICustomerOrderCostingInterface
    WriteOnly Property Connection As IConnectionVars
    Function Calculate(ByRef typCustomerOrder As cls_CustomerOrder) As Boolean
End Interface

''' <summary>
''' Prices a consignment again (the server's repricing queue hands itself in as this).
''' </summary>
Public Interface IRepriceConsignment
    Sub PriceConsignment(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars)
End Interface

''' <summary>
''' The inventory price of a product for a customer and date.
''' </summary>
Public Interface IInventory_Pricing
    Function GetPrice(ByVal typPricing As IMS_PricingDetail) As IMS_PricingResult
End Interface

''' <summary>
''' A pricing code's search values taken from a customer order, and why a search found nothing.
''' </summary>
Public Interface IPricingCode
    Function AssignValuesToPricingCode(ByVal typCustomerOrder As cls_CustomerOrder, Optional ByVal lOrderLineIndex As Long = 0) As cls_PricingSearch
    Function ExplainSearchFailure(ByVal typConsignment As cls_TMS_Consignment, ByRef typInPricingSearch As cls_PricingSearch) As String
    Function ExplainSearchFailure(ByVal typConsignment As cls_TMS_Consignment, ByRef typInPricingSearch As cls_PricingSearch, ByRef lstExcludeTables As List(Of enumPricingTableType)) As String
End Interface

''' <summary>
''' Sends queued SMS messages through one provider.
''' </summary>
Public Interface ISendSMS
    ReadOnly Property ProviderCode As String
    Function SendSMS(ByVal lstSMSLog As List(Of cls_SMSLog), ByVal typConnection As IConnectionVars) As Boolean
End Interface

''' <summary>
''' An object that prints a listing (set where a screen offers printing): the grid of form
''' frmParent on paper of the given layout, under sTitle (the form's caption when empty), with
''' the printing options oOptions (Nothing for the defaults).
''' </summary>
Public Interface iPrintInterface
    Sub Print(ByVal frmParent As System.Windows.Forms.Form, ByVal ctlGrid As System.Windows.Forms.Control, ByVal ePaperLayout As enumPaperLayoutType,
              ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal sTitle As String, ByVal oOptions As Object)
End Interface
