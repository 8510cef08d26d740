''' <summary>
''' Request and response shapes for a booking service, carried as JSON through Newtonsoft.Json. Each
''' JsonProperty attribute fixes the wire key independently of the VB property name. The requests
''' pair with responses for cancelling, creating, fetching one booking and fetching a range of
''' bookings, and the range response nests single-booking objects, so one shape serves both fetches.
''' Every value except that nested list is typed String, so dates, weights, dimensions and flags
''' pass through as text, and any parsing or checking happens outside these classes.
''' </summary>
Public Class cls_CancelBookingRequest
    <Newtonsoft.Json.JsonProperty("bookingid")> Public Property BookingId As String
End Class
''' <summary>
''' Status and Result are both plain text and are not interpreted here, so callers decide what
''' counts as success.
''' </summary>
Public Class cls_CancelBookingResponse
    <Newtonsoft.Json.JsonProperty("status")> Public Property Status As String
    <Newtonsoft.Json.JsonProperty("result")> Public Property Result As String
End Class

''' <summary>
''' Create payload keys are lowercase with no separators. Renaming a VB property leaves the JSON
''' unchanged, but editing a key string changes what is sent.
''' </summary>
Public Class cls_CreateBookingRequest
    <Newtonsoft.Json.JsonProperty("origin")> Public Property Origin As String 
    <Newtonsoft.Json.JsonProperty("destination")> Public Property Destination As String
    <Newtonsoft.Json.JsonProperty("datedepart")> Public Property DateDepart As String
    <Newtonsoft.Json.JsonProperty("producttype")> Public Property ProductType As String
    <Newtonsoft.Json.JsonProperty("commoditycode")> Public Property CommodityCode As String 
    <Newtonsoft.Json.JsonProperty("commodityname")> Public Property CommodityName As String 
    ''' <summary>
    ''' Weights and dimensions are strings, so a value such as "12.5" is sent exactly as the caller
    ''' supplied it, with no numeric check or formatting.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("contentweight")> Public Property ContentWeight As String 
    <Newtonsoft.Json.JsonProperty("productgrossweight")> Public Property ProductGrossWeight As String 
    <Newtonsoft.Json.JsonProperty("container")> Public Property Container As String 
    <Newtonsoft.Json.JsonProperty("fridge")> Public Property Fridge As String 
    <Newtonsoft.Json.JsonProperty("fridgetype")> Public Property FridgeType As String
    <Newtonsoft.Json.JsonProperty("fridgetemp")> Public Property FridgeTemp As String
    <Newtonsoft.Json.JsonProperty("productheight")> Public Property ProductHeight As String 
    <Newtonsoft.Json.JsonProperty("productwidth")> Public Property ProductWidth As String 
    <Newtonsoft.Json.JsonProperty("productlength")> Public Property ProductLength As String 
    <Newtonsoft.Json.JsonProperty("consignorname")> Public Property ConsignorName As String 
    ''' <summary>
    ''' The consignor and consignee blocks mirror each other field for field, and their keys differ
    ''' only by prefix.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("consignorsendconfirm")> Public Property ConsignorSendConfirm As String
    <Newtonsoft.Json.JsonProperty("consignormobile")> Public Property ConsignorMobile As String 
    <Newtonsoft.Json.JsonProperty("consignoremail")> Public Property ConsignorEmail As String 
    <Newtonsoft.Json.JsonProperty("consignorrego")> Public Property ConsignorRego As String 
    <Newtonsoft.Json.JsonProperty("consignormake")> Public Property ConsignorMake As String 
    <Newtonsoft.Json.JsonProperty("consignormodel")> Public Property ConsignorModel As String 
    <Newtonsoft.Json.JsonProperty("consigneename")> Public Property ConsigneeName As String 
    <Newtonsoft.Json.JsonProperty("consigneesendconfirm")> Public Property ConsigneeSendConfirm As String 
    <Newtonsoft.Json.JsonProperty("consigneemobile")> Public Property ConsigneeMobile As String 
    <Newtonsoft.Json.JsonProperty("consigneeemail")> Public Property ConsigneeEmail As String 
    <Newtonsoft.Json.JsonProperty("consigneerego")> Public Property ConsigneeRego As String 
    <Newtonsoft.Json.JsonProperty("consigneemake")> Public Property ConsigneeMake As String 
    <Newtonsoft.Json.JsonProperty("consigneemodel")> Public Property ConsigneeModel As String 


End Class
Public Class cls_CreateBookingResponse
    <Newtonsoft.Json.JsonProperty("status")> Public Property Status As String
    <Newtonsoft.Json.JsonProperty("result")> Public Property Result As String 
End Class
Public Class cls_MultipleBookingsRequest
    ''' <summary>
    ''' The initializer sets this on construction, so a serialized request carries
    ''' "multiplebookings" unless a caller overwrites it. The single-booking request uses the same
    ''' key with a different preset value.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("calltype")> Public Property CallType As String = "multiplebookings"
    <Newtonsoft.Json.JsonProperty("startdate")> Public Property StartDate As String
    <Newtonsoft.Json.JsonProperty("enddate")> Public Property EndDate As String
    <Newtonsoft.Json.JsonProperty("direction")> Public Property Direction As String
    <Newtonsoft.Json.JsonProperty("bookingstatus")> Public Property BookingStatus As String
    <Newtonsoft.Json.JsonProperty("operationalstatus")> Public Property OperationalStatus As String
End Class
Public Class cls_MultipleBookingsResponse
    <Newtonsoft.Json.JsonProperty("status")> Public Property Status As String
    ''' <summary>
    ''' These response keys are capitalized, unlike the lowercase startdate and enddate keys of the
    ''' request, so the two sets of keys are kept separately.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("StartDate")> Public Property StartDate As String
    <Newtonsoft.Json.JsonProperty("EndDate")> Public Property EndDate As String
    ''' <summary>
    ''' The bookings list is bound only from the key "0". Each element has the same shape as a
    ''' single-booking response, including its own status field.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("0")> Public Property Bookings As List(Of cls_SingleBookingResponse)
End Class
Public Class cls_SingleBookingRequest
    ''' <summary>
    ''' Preset to "singlebooking" on construction, so a caller normally fills only BookingId.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("calltype")> Public Property CallType As String = "singlebooking"
    <Newtonsoft.Json.JsonProperty("bookingid")> Public Property BookingId As String
End Class
''' <summary>
''' This class is used both for a single fetch and as the element type of the multiple-fetch list.
''' Several of its keys, such as rego, conname and commodity, are shorter than the create request's
''' consignor and commodity keys, so the two classes do not map onto each other by key name.
''' </summary>
Public Class cls_SingleBookingResponse
    <Newtonsoft.Json.JsonProperty("status")> Public Property Status As String
    <Newtonsoft.Json.JsonProperty("bookingid")> Public Property BookingId As String
    <Newtonsoft.Json.JsonProperty("bookingstatus")> Public Property BookingStatus As String
    <Newtonsoft.Json.JsonProperty("origin")> Public Property Origin As String
    <Newtonsoft.Json.JsonProperty("destination")> Public Property Destination As String
    <Newtonsoft.Json.JsonProperty("bookingstatusnote")> Public Property BookingStatusNote As String
    <Newtonsoft.Json.JsonProperty("operationalstatus")> Public Property OperationalStatus As String
    <Newtonsoft.Json.JsonProperty("operationalstatusnote")> Public Property OperationalStatusNote As String
    <Newtonsoft.Json.JsonProperty("container")> Public Property Container As String
    <Newtonsoft.Json.JsonProperty("rego")> Public Property Rego As String
    <Newtonsoft.Json.JsonProperty("arrival")> Public Property Arrival As String
    <Newtonsoft.Json.JsonProperty("commodity")> Public Property Commodity As String
    <Newtonsoft.Json.JsonProperty("type")> Public Property Type As String
    ''' <summary>
    ''' These properties keep lowercase VB names. The attributes still set the JSON keys, so
    ''' recasing the VB names would not change the wire format.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("sailingcode")> Public Property sailingcode As String
    <Newtonsoft.Json.JsonProperty("totalweight")> Public Property totalweight As String
    <Newtonsoft.Json.JsonProperty("conname")> Public Property ConName As String
    <Newtonsoft.Json.JsonProperty("conmodel")> Public Property ConModel As String
End Class
