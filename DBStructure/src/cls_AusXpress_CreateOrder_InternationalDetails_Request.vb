''' <summary>
''' The JSON field names come from the JsonProperty attributes, so renaming a property leaves
''' the payload unchanged. Flags left unset are sent as false.
''' </summary>
Public Class cls_AusXpress_CreateOrder_InternationalDetails_Request


    ''' <summary>
    ''' String (Enum: PARCEL, DOCUMENT)
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("shipmentType")>
    Public Property ShipmentType As String

    ''' <summary>
    ''' Free text. No list of allowed values is given for this field, unlike the other string
    ''' fields.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("natureOfGoods")>
    Public Property NatureOfGoods As String

    ''' <summary>
    ''' String (Enum: PERMANENT, TEMPORARY)
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("typeOfExport")>
    Public Property TypeOfExport As String

    ''' <summary>
    ''' Boolean
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("isReturnToSender")>
    Public Property IsReturnToSender As Boolean

    ''' <summary>
    ''' Boolean
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("insurance")>
    Public Property Insurance As Boolean


End Class
