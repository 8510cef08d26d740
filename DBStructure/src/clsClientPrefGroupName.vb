''' <summary>
''' String keys naming client preference groups; the values do not always follow the member names,
''' e.g. WMS_Defaults holds WMS_GEN_DEFAULTS.
''' </summary>
Public Class clsClientPrefGroupName
    Public Const BatchCardPick As String = "BATCH_CARD_PICK"
    Public Const InventoryPricing As String = "INVENTORY_PRICING"
    Public Const PurchaseCredit As String = "PURCHASE_CREDIT"
    Public Const PurchaseOrder As String = "PURCHASE_ORDER"
    Public Const Tax_Defaults As String = "TAX_DEFAULTS"
    Public Const UI As String = "UI"
    Public Const WMS_Defaults As String = "WMS_GEN_DEFAULTS"
End Class
