''' <summary>
''' Groups a package's articles, each carrying dimensions, weight, price and its own item list, with
''' a separate item list outside any article; Newtonsoft serializes them as "articles" and
''' "unassignedItems".
''' </summary>
Public Class cls_AusXpress_CreateOrder_PackageDetails_Request

    ''' <summary>
    ''' Array[AXArticle]
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("articles")>
    Public Property Articles As List(Of cls_AusXpress_CreateOrder_AXArticle_Request)

    ''' <summary>
    ''' Array[AXItemInput]
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonProperty("unassignedItems")>
    Public Property UnassignedItems As List(Of cls_AusXpress_CreateOrder_AXItemInput_Request)


End Class
