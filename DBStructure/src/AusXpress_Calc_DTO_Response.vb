''' <summary>
''' Target for deserializing one price-calculation reply with Newtonsoft.Json. Each camelCase key
''' maps onto a property that gives the carrier, product, price, currency and eta, plus a list of
''' cls_AusXpress_Calc_Response_Surcharge items.
''' </summary>
Public Class cls_AusXpress_Calc_Response

    <Newtonsoft.Json.JsonProperty("carrier")>
    Public Property Carrier As String

    <Newtonsoft.Json.JsonProperty("carrierProduct")>
    Public Property CarrierProduct As String

    <Newtonsoft.Json.JsonProperty("productGroup")>
    Public Property ProductGroup As String

    <Newtonsoft.Json.JsonProperty("price")>
    Public Property Price As Double

    <Newtonsoft.Json.JsonProperty("currency")>
    Public Property Currency As String

    <Newtonsoft.Json.JsonProperty("eta")>
    Public Property Eta As String

    ''' <summary>
    ''' This stays Nothing when the reply has no surcharges key, so check it before you iterate.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("surcharges")>
    Public Property Surcharges As List(Of cls_AusXpress_Calc_Response_Surcharge)

End Class
Public Class cls_AusXpress_Calc_Response_Surcharge
    <Newtonsoft.Json.JsonProperty("id")>
    Public Property ID As Integer

    <Newtonsoft.Json.JsonProperty("customerOrderId")>
    Public Property CustomerOrderId As Integer

    <Newtonsoft.Json.JsonProperty("description")>
    Public Property Description As String

    <Newtonsoft.Json.JsonProperty("cost")>
    Public Property Cost As Double

    <Newtonsoft.Json.JsonProperty("isInvoiced")>
    Public Property IsInvoiced As Boolean

    <Newtonsoft.Json.JsonProperty("isPaid")>
    Public Property isPaid As Boolean

End Class
