''' <summary>
''' One goods item, used both inside an article and in the unassigned list. Price and weight
''' default to 0 and are always serialized. Unset strings go out as null.
''' </summary>
Public Class cls_AusXpress_CreateOrder_AXItemInput_Request

    ''' <summary>
    ''' String
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("description")>
    Public Property Description As String

    ''' <summary>
    ''' String
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("sku")>
    Public Property Sku As String

    ''' <summary>
    ''' Double
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("price")>
    Public Property Price As Double

    ''' <summary>
    ''' Double
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("weight")>
    Public Property Weight As Double

    ''' <summary>
    ''' String
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("eShopItemId")>
    Public Property EShopItemId As String


End Class
