' Defines the JSON body of an order request as nested classes, which Newtonsoft.Json writes using
' the snake_case key in each JsonProperty attribute rather than the property name. An order holds
' a list of shipments. Each shipment holds from and to addresses and a list of items. Each item
' may carry a features object whose TRANSIT_COVER key nests an attributes object.
Imports Newtonsoft.Json
Public Class cls_AusPost_Order_Request
    <JsonProperty("order_reference")>
    Public Property OrderReference As String
    <JsonProperty("payment_method")>
    Public Property PaymentMethod As String
    <JsonProperty("shipments")>
    Public Property Shipments As List(Of cls_AusPost_Order_Request_Shipment)
End Class

Public Class cls_AusPost_Order_Request_Shipment
    <JsonProperty("shipment_reference")>
    Public Property ShipmentReference As String
    <JsonProperty("customer_reference_1")>
    Public Property CustomerReference_1 As String
    <JsonProperty("customer_reference_2")>
    Public Property CustomerReference_2 As String
    ''' <summary>
    ''' Being a non-nullable Boolean, this is written as false when never set rather than left out;
    ''' the same holds for the item flags.
    ''' </summary>
    <JsonProperty("email_tracking_enabled")>
    Public Property EmailTrackingEnabled As Boolean
    <JsonProperty("from")>
    Public Property FromAddress As cls_AusPost_Order_Request_From
    <JsonProperty("to")>
    Public Property ToAddress As cls_AusPost_Order_Request_To
    <JsonProperty("items")>
    Public Property Items As List(Of cls_AusPost_Order_Request_Item)
End Class

Public Class cls_AusPost_Order_Request_Item
    <JsonProperty("item_reference")>
    Public Property ItemReference As String
    <JsonProperty("product_id")>
    Public Property ProductID As String
    ''' <summary>
    ''' Dimensions and weight are strings, so they are written as JSON strings such as "10" rather
    ''' than numbers.
    ''' </summary>
    <JsonProperty("length")>
    Public Property Length As String
    <JsonProperty("height")>
    Public Property Height As String
    <JsonProperty("width")>
    Public Property Width As String
    <JsonProperty("weight")>
    Public Property Weight As String
    <JsonProperty("authority_to_leave")>
    Public Property AuthorityToLeave As Boolean
    <JsonProperty("allow_partial_delivery")>
    Public Property AllowPartialDelivery As Boolean
    <JsonProperty("features")>
    Public Property Features As cls_AusPost_Order_Request_Features
End Class
Public Class cls_AusPost_Order_Request_Features
    ''' <summary>
    ''' This key is upper case, unlike the other keys, and only the attribute decides it, so
    ''' renaming the property leaves the JSON unchanged.
    ''' </summary>
    <JsonProperty("TRANSIT_COVER")>
    Public Property TransitCover As cls_AusPost_Order_Request_TRANSITCOVER
End Class
Public Class cls_AusPost_Order_Request_TRANSITCOVER
    <JsonProperty("attributes")>
    Public Property Attributes As cls_AusPost_Order_Request_Attributes
End Class
