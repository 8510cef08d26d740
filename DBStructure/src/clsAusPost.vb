' Declares the plain classes that Newtonsoft.Json fills from a shipping API's JSON replies: an
' order result, an error list, and account details such as addresses, contracts and postage
' products. Each property carries a JsonProperty attribute that binds it to the API's snake_case
' or upper-case key. Nested classes mirror nested JSON objects, and arrays mirror JSON lists. The
' classes hold no logic, so missing keys simply leave default values: Nothing for strings, objects
' and arrays, and False or zero for value types.
Imports System.Net.Http
Imports Newtonsoft.Json
#Region "AusPost Api connection"
Public Class cls_AusPost_Order_Response_Order

    <JsonProperty("order_id")>
    Public Property OrderID As String

    <JsonProperty("order_reference")>
    Public Property OrderReference As String

    ''' <summary>
    ''' A date string in the JSON is parsed into a DateTime by the serializer. If the key is absent
    ''' the value stays DateTime.MinValue, and a JSON null here fails deserialization because
    ''' DateTime is not nullable.
    ''' </summary>
    <JsonProperty("order_creation_date")>
    Public Property OrderCreationDate As DateTime

    <JsonProperty("order_summary")>
    Public Property OrderSummary As cls_AusPost_Order_Response_OrderSummary

    <JsonProperty("shipments")>
    Public Property Shipments As cls_AusPost_Order_Response_Shipment()

    <JsonProperty("payment_method")>
    Public Property PaymentMethod As String

    <JsonProperty("consignor")>
    Public Property Consignor As String

End Class

''' <summary>
''' A successful order reply nests the order under an "order" key, so the body is read into this
''' wrapper and then unwrapped through Order.
''' </summary>
Public Class cls_AusPost_Order_Response_Order_Result
    <JsonProperty("order")>
    Public Property Order As cls_AusPost_Order_Response_Order
End Class

''' <summary>
''' Extra detail attached to an error; either field stays Nothing when the reply does not mention a
''' product or location.
''' </summary>
Public Class cls_AusPost_Order_Response_Order_Error_Context
    <JsonProperty("product_id")>
    Public Property ProductID As String

    <JsonProperty("location_id")>
    Public Property LocationID As String
End Class

Public Class cls_AusPost_Order_Response_Order_Error
    <JsonProperty("code")>
    Public Property Code As String

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("message")>
    Public Property Message As String

    <JsonProperty("context")>
    Public Property Context As cls_AusPost_Order_Response_Order_Error_Context
End Class

''' <summary>
''' A failed request carries an "errors" array rather than an "order" object, so a body read into
''' this class leaves Errors as Nothing if no such key exists.
''' </summary>
Public Class cls_AusPost_Order_Response_Order_Error_Result
    <JsonProperty("errors")>
    Public Property Errors As cls_AusPost_Order_Response_Order_Error()
End Class

Public Class cls_AusPost_AccountDetails_Response_Address
    <JsonProperty("type")>
    Public Property Type As String

    ''' <summary>
    ''' Street lines arrive as a JSON array, so one address can carry any number of lines, including
    ''' none.
    ''' </summary>
    <JsonProperty("lines")>
    Public Property Lines As String()

    <JsonProperty("suburb")>
    Public Property Suburb As String

    <JsonProperty("postcode")>
    Public Property Postcode As String

    <JsonProperty("state")>
    Public Property State As String

    <JsonProperty("country")>
    Public Property Country As String
End Class

''' <summary>
''' Every flag here is typed as String rather than Boolean, so callers must compare text instead of
''' testing a true or false value.
''' </summary>
Public Class cls_AusPost_AccountDetails_Response_Details
    <JsonProperty("is_sscc_non_standard_barcode_enabled_international")>
    Public Property IsSsccNonStandardBarcodeEnabledInternational As String

    <JsonProperty("email_address")>
    Public Property EmailAddress As String

    <JsonProperty("is_location")>
    Public Property IsLocation As String

    <JsonProperty("is_sscc_non_standard_barcode_enabled")>
    Public Property IsSsccNonStandardBarcodeEnabled As String

    <JsonProperty("is_on_demand")>
    Public Property IsOnDemand As String

    <JsonProperty("contact_number")>
    Public Property ContactNumber As String

    <JsonProperty("account_source")>
    Public Property AccountSource As String
End Class

Public Class cls_AusPost_AccountDetails_Response_Contract
    ''' <summary>
    ''' The validity dates are kept as unparsed strings, so any date comparison needs its own
    ''' parsing first.
    ''' </summary>
    <JsonProperty("valid_from")>
    Public Property ValidFrom As String

    <JsonProperty("valid_to")>
    Public Property ValidTo As String

    <JsonProperty("expired")>
    Public Property Expired As Boolean

    <JsonProperty("volumetric_pricing")>
    Public Property VolumetricPricing As Boolean

    <JsonProperty("max_item_count")>
    Public Property MaxItemCount As Integer

    <JsonProperty("cubing_factor")>
    Public Property CubingFactor As Integer
End Class

Public Class cls_AusPost_AccountDetails_Response_Attributes
    <JsonProperty("rate")>
    Public Property Rate As Double

    <JsonProperty("included_cover")>
    Public Property IncludedCover As Integer

    <JsonProperty("maximum_cover")>
    Public Property MaximumCover As Integer
End Class

Public Class cls_AusPost_AccountDetails_Response_Price
    <JsonProperty("calculated_gst")>
    Public Property CalculatedGst As Double

    <JsonProperty("calculated_price")>
    Public Property CalculatedPrice As Double

    <JsonProperty("calculated_price_ex_gst")>
    Public Property CalculatedPriceExGst As Double
End Class

Public Class cls_AusPost_AccountDetails_Response_TRANSITCOVER
    <JsonProperty("type")>
    Public Property Type As String

    <JsonProperty("attributes")>
    Public Property Attributes As cls_AusPost_AccountDetails_Response_Attributes

    <JsonProperty("price")>
    Public Property Price As cls_AusPost_AccountDetails_Response_Price

    <JsonProperty("bundled")>
    Public Property Bundled As Boolean
End Class

''' <summary>
''' Only the TRANSIT_COVER feature is mapped, so any other feature keys in the reply are dropped
''' during deserialization.
''' </summary>
Public Class cls_AusPost_AccountDetails_Response_Features
    <JsonProperty("TRANSIT_COVER")>
    Public Property TransitCover As cls_AusPost_AccountDetails_Response_TRANSITCOVER
End Class

Public Class cls_AusPost_AccountDetails_Response_Options
    <JsonProperty("signature_on_delivery_option")>
    Public Property SignatureOnDeliveryOption As Boolean

    <JsonProperty("dangerous_goods_allowed")>
    Public Property DangerousGoodsAllowed As Boolean

    ''' <summary>
    ''' Unlike the two options above, this one is nullable. An absent or null key gives Nothing
    ''' instead of False, which lets callers tell "not stated" apart from "not allowed".
    ''' </summary>
    <JsonProperty("authority_to_leave_option")>
    Public Property AuthorityToLeaveOption As Boolean?
End Class

Public Class cls_AusPost_AccountDetails_Response_DELIVERYTIMES
    <JsonProperty("type")>
    Public Property Type As String

    <JsonProperty("price")>
    Public Property Price As cls_AusPost_AccountDetails_Response_Price

    <JsonProperty("bundled")>
    Public Property Bundled As Boolean
End Class

''' <summary>
''' The DELIVERY_TIMES property keeps the JSON key's upper-case name, unlike the other Pascal-cased
''' properties.
''' </summary>
Public Class cls_AusPost_AccountDetails_Response_ShipmentFeatures
    <JsonProperty("DELIVERY_TIMES")>
    Public Property DELIVERY_TIMES As cls_AusPost_AccountDetails_Response_DELIVERYTIMES
End Class

Public Class cls_AusPost_AccountDetails_Response_PostageProduct
    <JsonProperty("type")>
    Public Property Type As String

    <JsonProperty("product_id")>
    Public Property ProductID As String

    <JsonProperty("contract")>
    Public Property Contract As cls_AusPost_AccountDetails_Response_Contract

    <JsonProperty("authority_to_leave_threshold")>
    Public Property AuthorityToLeaveThreshold As Double

    <JsonProperty("features")>
    Public Property Features As cls_AusPost_AccountDetails_Response_Features

    <JsonProperty("options")>
    Public Property Options As cls_AusPost_AccountDetails_Response_Options

    <JsonProperty("group")>
    Public Property Group As String

    <JsonProperty("shipment_features")>
    Public Property ShipmentFeatures As cls_AusPost_AccountDetails_Response_ShipmentFeatures

End Class

''' <summary>
''' Returns products have the same fields as postage products except shipment_features. A
''' shipment_features key in a returns entry is therefore ignored.
''' </summary>
Public Class cls_AusPost_AccountDetails_Response_ReturnsProduct
    <JsonProperty("type")>
    Public Property Type As String

    <JsonProperty("group")>
    Public Property Group As String

    <JsonProperty("product_id")>
    Public Property ProductID As String

    <JsonProperty("contract")>
    Public Property Contract As cls_AusPost_AccountDetails_Response_Contract

    <JsonProperty("authority_to_leave_threshold")>
    Public Property AuthorityToLeaveThreshold As Double

    <JsonProperty("features")>
    Public Property Features As cls_AusPost_AccountDetails_Response_Features

    <JsonProperty("options")>
    Public Property Options As cls_AusPost_AccountDetails_Response_Options
End Class

#End Region
