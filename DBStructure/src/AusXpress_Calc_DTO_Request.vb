''' <summary>
''' Data shapes for a price-calculation request, written out as JSON with Newtonsoft.Json, where
''' each JsonProperty attribute sets the camelCase key used instead of the VB property name.
''' cls_AusXpress_Calc_Request is the root: a caller fills a receiver location, a sender location,
''' an options object and the package list, then serializes the root. The receiver and sender
''' location classes write identical keys but are kept as separate types.
''' </summary>
Public Class cls_AusXpress_Calc_ReceiverLocation
    <Newtonsoft.Json.JsonProperty("postcode")>
    Public Property PostCode As String

    <Newtonsoft.Json.JsonProperty("suburb")>
    Public Property Suburb As String

    <Newtonsoft.Json.JsonProperty("state")>
    Public Property State As String

    <Newtonsoft.Json.JsonProperty("country")>
    Public Property Country As String

End Class
Public Class cls_AusXpress_Calc_SenderLocation
    <Newtonsoft.Json.JsonProperty("postcode")>
    Public Property PostCode As String

    <Newtonsoft.Json.JsonProperty("suburb")>
    Public Property Suburb As String

    <Newtonsoft.Json.JsonProperty("state")>
    Public Property State As String

    <Newtonsoft.Json.JsonProperty("country")>
    Public Property Country As String

End Class
Public Class cls_AusXpress_Calc_AdditionalOptions

    <Newtonsoft.Json.JsonProperty("receiverIsResidential")>
    Public Property ReceiverIsResidential As Boolean

End Class
Public Class cls_AusXpress_Calc_Package
    <Newtonsoft.Json.JsonProperty("packageType")>
    Public Property PackageType As String

    <Newtonsoft.Json.JsonProperty("quantity")>
    Public Property Quantity As Integer

    ''' <summary>
    ''' Weight and the three dimensions are Integer, so fractional values have to be rounded or
    ''' truncated before they are assigned.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("weight")>
    Public Property Weight As Integer

    <Newtonsoft.Json.JsonProperty("width")>
    Public Property Width As Integer

    <Newtonsoft.Json.JsonProperty("length")>
    Public Property Length As Integer

    <Newtonsoft.Json.JsonProperty("height")>
    Public Property Height As Integer

End Class
Public Class cls_AusXpress_Calc_Request

    ''' <summary>
    ''' The nested objects start as Nothing and, with default serializer settings, are written as
    ''' JSON null unless they are assigned.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("receiverLocation")>
    Public Property ReceiverLocation As cls_AusXpress_Calc_ReceiverLocation

    <Newtonsoft.Json.JsonProperty("senderLocation")>
    Public Property SenderLocation As cls_AusXpress_Calc_SenderLocation

    <Newtonsoft.Json.JsonProperty("additionalOptions")>
    Public Property AdditionalOptions As cls_AusXpress_Calc_AdditionalOptions

    <Newtonsoft.Json.JsonProperty("insurance")>
    Public Property Insurance As Boolean

    <Newtonsoft.Json.JsonProperty("productGroup")>
    Public Property ProductGroup As String

    ''' <summary>
    ''' A new empty list is created with each request, so packages can be added straight away. If
    ''' none are added, it serializes as an empty array, not null.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("packageList")>
    Public Property PackageList As New List(Of cls_AusXpress_Calc_Package)

End Class
