''' <summary>
''' One physical package in the order. Package type is a plain string, so values outside the
''' listed enum are not caught here and reach the API as written. Numeric fields default to 0
''' and are sent as 0 when unset, never omitted.
''' </summary>
Public Class cls_AusXpress_CreateOrder_AXArticle_Request

    ''' <summary>
    ''' String (Enum: PACKAGE, ENVELOPE, FLAT)
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("packageType")>
    Public Property PackageType As String

    ''' <summary>
    ''' Number Width - cm
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("width")>
    Public Property Width As Double

    ''' <summary>
    ''' Number Length - cm
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("length")>
    Public Property Length As Double

    ''' <summary>
    ''' Number Height - cm
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("height")>
    Public Property Height As Double

    ''' <summary>
    ''' Number Weight - kg
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("weight")>
    Public Property Weight As Double

    ''' <summary>
    ''' Number Price
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("price")>
    Public Property Price As Double

    ''' <summary>
    ''' attach items to package
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("items")>
    Public Property Items As List(Of cls_AusXpress_CreateOrder_AXItemInput_Request)

End Class
