' Mirrors the JSON returned for an order as classes that Newtonsoft.Json fills by the snake_case
' key in each JsonProperty attribute. An order summary carries totals, counts, a tracking summary
' and shipping methods. A shipment carries dates, an items array and a shipment summary, and each
' item carries tracking ids and an item summary. The order summary and the shipment summary share
' the same tracking summary class. Keys absent from the JSON leave numbers at zero, Booleans
' false, and strings and objects Nothing.
Imports Newtonsoft.Json
Public Class cls_AusPost_Order_Response_OrderSummary
    ''' <summary>
    ''' Amounts are Double, so sums of them carry binary rounding; for example, 0.1 + 0.2 gives
    ''' 0.30000000000000004 rather than 0.3.
    ''' </summary>
    <JsonProperty("total_cost")>
    Public Property TotalCost As Double

    <JsonProperty("total_cost_ex_gst")>
    Public Property TotalCostExGst As Double

    <JsonProperty("total_gst")>
    Public Property TotalGst As Double

    <JsonProperty("status")>
    Public Property Status As String

    <JsonProperty("tracking_summary")>
    Public Property TrackingSummary As cls_AusPost_Order_Response_TrackingSummary

    <JsonProperty("number_of_shipments")>
    Public Property NumberOfShipments As Integer

    ''' <summary>
    ''' The property is spelled NumberOfIitems while the key is number_of_items; only the key
    ''' decides the mapping, so callers must use this spelling.
    ''' </summary>
    <JsonProperty("number_of_items")>
    Public Property NumberOfIitems As Integer

    <JsonProperty("dangerous_goods_included")>
    Public Property DangerousGoodsIncluded As Boolean

    <JsonProperty("total_weight")>
    Public Property TotalWeight As Double

    <JsonProperty("shipping_methods")>
    Public Property ShippingMethods As cls_AusPost_Order_Response_ShippingMethods
End Class

Public Class cls_AusPost_Order_Response_TrackingSummary
    <JsonProperty("sealed")>
    Public Property [Sealed] As Integer
End Class

Public Class cls_AusPost_Order_Response_ShippingMethods
    ''' <summary>
    ''' Only the t28s key is mapped; other keys under shipping_methods are dropped, since
    ''' Newtonsoft.Json ignores unmatched members by default.
    ''' </summary>
    <JsonProperty("t28s")>
    Public Property T28S As Integer
End Class

Public Class cls_AusPost_Order_Response_Shipment
    <JsonProperty("shipment_id")>
    Public Property ShipmentID As String

    <JsonProperty("shipment_reference")>
    Public Property ShipmentReference As String

    ''' <summary>
    ''' A missing date leaves DateTime.MinValue, and with default settings a timestamp carrying an
    ''' offset is converted to local time.
    ''' </summary>
    <JsonProperty("shipment_creation_date")>
    Public Property ShipmentCreationDate As DateTime

    <JsonProperty("email_tracking_enabled")>
    Public Property EmailTrackingEnabled As Boolean

    ''' <summary>
    ''' Items arrive as an array, unlike the List used in the request, so the collection cannot grow
    ''' after deserialization.
    ''' </summary>
    <JsonProperty("items")>
    Public Property Items As cls_AusPost_Order_Response_Item()

    <JsonProperty("shipment_summary")>
    Public Property ShipmentSummary As cls_AusPost_Order_Response_ShipmentSummary

    <JsonProperty("movement_type")>
    Public Property MovementType As String

    <JsonProperty("charge_to_account")>
    Public Property ChargeToAccount As String

    <JsonProperty("shipment_modified_date")>
    Public Property ShipmentModifiedDate As DateTime
End Class

Public Class cls_AusPost_Order_Response_Item
    ''' <summary>
    ''' Weight is a Double here, whereas the request sends weight and dimensions as strings.
    ''' </summary>
    <JsonProperty("weight")>
    Public Property Weight As Double

    <JsonProperty("authority_to_leave")>
    Public Property AuthorityToLeave As Boolean

    <JsonProperty("safe_drop_enabled")>
    Public Property SafeDropEnabled As Boolean

    <JsonProperty("allow_partial_delivery")>
    Public Property AllowPartialDelivery As Boolean

    <JsonProperty("item_id")>
    Public Property ItemID As String

    <JsonProperty("item_reference")>
    Public Property ItemReference As String

    <JsonProperty("tracking_details")>
    Public Property TrackingDetails As cls_AusPost_Order_Response_TrackingDetails

    <JsonProperty("product_id")>
    Public Property ProductID As String

    <JsonProperty("item_summary")>
    Public Property ItemSummary As cls_AusPost_Order_Response_ItemSummary
End Class

Public Class cls_AusPost_Order_Response_TrackingDetails
    <JsonProperty("article_id")>
    Public Property ArticleID As String

    <JsonProperty("consignment_id")>
    Public Property ConsignmentID As String
End Class

Public Class cls_AusPost_Order_Response_ItemSummary
    <JsonProperty("total_cost")>
    Public Property TotalCost As Double

    <JsonProperty("total_cost_ex_gst")>
    Public Property TotalCostExGST As Double

    <JsonProperty("total_gst")>
    Public Property TotalGST As Double

    <JsonProperty("status")>
    Public Property Status As String
End Class

Public Class cls_AusPost_Order_Response_ShipmentSummary
    <JsonProperty("total_cost")>
    Public Property TotalCost As Double

    <JsonProperty("total_cost_ex_gst")>
    Public Property TotalCostExGST As Double

    <JsonProperty("fuel_surcharge")>
    Public Property FuelSurcharge As Double

    <JsonProperty("total_gst")>
    Public Property TotalGST As Double

    <JsonProperty("status")>
    Public Property Status As String

    <JsonProperty("number_of_items")>
    Public Property NumberOfItems As Integer

    <JsonProperty("tracking_summary")>
    Public Property TrackingSummary As cls_AusPost_Order_Response_TrackingSummary
End Class
