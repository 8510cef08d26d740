''' <summary>
''' Holds the inputs for a postage lookup, plus the object graphs that Newtonsoft.Json fills from
''' the JSON replies. cls_AusPost_PAC_Request is filled through its constructor and, unlike the
''' reply classes, carries no JSON attributes. The reply classes form two shapes. The first is a
''' services list rooted at cls_AusPost_PAC_ServicesResult and reached through the keys services,
''' service, options and suboptions. The second is a single postage quote rooted at
''' cls_AusPost_PAC_PostageData and reached through postage_result and costs. Prices, costs,
''' dimensions and weight stay strings throughout, so no number parsing happens in these types.
''' </summary>
Public Class cls_AusPost_PAC_Request
    Private _ServiceCode As String
    Private _DomesticInternational As LANTAVIA.Enums.EnumDomesticInternational
    Private _ParcelType As String
    Private _FromPostCode As String
    Private _ToPostCode As String
    ''' <summary>
    ''' Dimensions and weight are strings, so their units and number format are whatever the caller
    ''' passes; nothing here converts or checks them.
    ''' </summary>
    Private _Width As String
    Private _Length As String
    Private _Height As String
    Private _Weight As String

    Property ServiceCode() As String
        Get
            Return _ServiceCode
        End Get
        Set(ByVal Value As String)
            _ServiceCode = Value
        End Set
    End Property
    Property DomesticInternational() As LANTAVIA.Enums.EnumDomesticInternational
        Get
            Return _DomesticInternational
        End Get
        Set(ByVal Value As LANTAVIA.Enums.EnumDomesticInternational)
            _DomesticInternational = Value
        End Set
    End Property
    Property ParcelType() As String
        Get
            Return _ParcelType
        End Get
        Set(ByVal Value As String)
            _ParcelType = Value
        End Set
    End Property
    Property FromPostCode() As String
        Get
            Return _FromPostCode
        End Get
        Set(ByVal Value As String)
            _FromPostCode = Value
        End Set
    End Property
    Property ToPostCode() As String
        Get
            Return _ToPostCode
        End Get
        Set(ByVal Value As String)
            _ToPostCode = Value
        End Set
    End Property
    Property Width() As String
        Get
            Return _Width
        End Get
        Set(ByVal Value As String)
            _Width = Value
        End Set
    End Property
    Property Length() As String
        Get
            Return _Length
        End Get
        Set(ByVal Value As String)
            _Length = Value
        End Set
    End Property
    Property Height() As String
        Get
            Return _Height
        End Get
        Set(ByVal Value As String)
            _Height = Value
        End Set
    End Property
    Property Weight() As String
        Get
            Return _Weight
        End Get
        Set(ByVal Value As String)
            _Weight = Value
        End Set
    End Property

    ''' <summary>
    ''' Every argument except the first is a String, so swapping two positional arguments such as
    ''' sWidth and sLength still compiles. ServiceCode comes last here although its field is
    ''' declared first. With no parameterless constructor, an instance cannot be created without
    ''' supplying all nine values.
    ''' </summary>
    Public Sub New(eDomesticInternational As LANTAVIA.Enums.EnumDomesticInternational, sParcelType As String, sFromPostCode As String, sToPostCode As String, sWidth As String, sLength As String, sHeight As String, sWeight As String, sServiceCode As String)
        DomesticInternational = eDomesticInternational
        ParcelType = sParcelType
        FromPostCode = sFromPostCode
        ToPostCode = sToPostCode
        Width = sWidth
        Length = sLength
        Height = sHeight
        Weight = sWeight
        ServiceCode = sServiceCode
    End Sub
End Class

Public Class cls_AusPost_PAC_Option
    Private _Code As String
    ''' <summary>
    ''' Name is a public field rather than a property. Newtonsoft reads and writes public fields as
    ''' well, so the attribute still maps it to the name key.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("name")>
    Public Name As String
    Private _MaxExtraCover As Integer
    ''' <summary>
    ''' Option and SubOptions refer to each other, so a reply can nest options to any depth. Each
    ''' level holds exactly one option under the option key, and a JSON array there makes Newtonsoft
    ''' raise an error instead of filling the object.
    ''' </summary>
    Private _SubOptions As cls_AusPost_PAC_SubOptions

    ''' <summary>
    ''' Leaves every field as Nothing or 0 until the serializer or the caller assigns it.
    ''' </summary>
    Public Sub New()

    End Sub
    <Newtonsoft.Json.JsonProperty("code")>
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal Value As String)
            _Code = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("max_extra_cover")>
    Public Property MaxExtraCover() As Integer
        Get
            Return _MaxExtraCover
        End Get
        Set(ByVal Value As Integer)
            _MaxExtraCover = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("suboptions")>
    Public Property SubOptions() As cls_AusPost_PAC_SubOptions
        Get
            Return _SubOptions
        End Get
        Set(ByVal Value As cls_AusPost_PAC_SubOptions)
            _SubOptions = Value
        End Set
    End Property

End Class
Public Class cls_AusPost_PAC_SubOptions
    Private _AusPost_Option As cls_AusPost_PAC_Option
    Public Sub New()

    End Sub
    <Newtonsoft.Json.JsonProperty("option")>
    Public Property AusPost_Option() As cls_AusPost_PAC_Option
        Get
            Return _AusPost_Option
        End Get
        Set(ByVal Value As cls_AusPost_PAC_Option)
            _AusPost_Option = Value
        End Set
    End Property
End Class

Public Class cls_AusPost_PAC_Options
    ''' <summary>
    ''' Sits between a service and its options, so the key options appears twice on the path. For
    ''' example, a service of {"code":"X","options":{"options":[{"code":"Y","name":"Z"}]}} gives
    ''' Options.Options(0).Code = "Y" and Options.Options(0).Name = "Z".
    ''' </summary>
    Private _Options As List(Of cls_AusPost_PAC_Option)
    Public Sub New()

    End Sub
    <Newtonsoft.Json.JsonProperty("options")>
    Public Property Options() As List(Of cls_AusPost_PAC_Option)
        Get
            Return _Options
        End Get
        Set(ByVal Value As List(Of cls_AusPost_PAC_Option))
            _Options = Value
        End Set
    End Property
End Class

Public Class cls_AusPost_PAC_Service
    Private _Code As String
    Private _Name As String
    ''' <summary>
    ''' Price stays a string, so a value such as "12.50" is kept verbatim. max_extra_cover is an
    ''' Integer and reads as 0 when the key is missing.
    ''' </summary>
    Private _Price As String
    Private _max_extra_cover As Integer
    Private _Options As cls_AusPost_PAC_Options

    Public Sub New()

    End Sub
    <Newtonsoft.Json.JsonProperty("code")>
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal Value As String)
            _Code = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("price")>
    Public Property Price() As String
        Get
            Return _Price
        End Get
        Set(ByVal Value As String)
            _Price = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("max_extra_cover")>
    Public Property max_extra_cover() As Integer
        Get
            Return _max_extra_cover
        End Get
        Set(ByVal Value As Integer)
            _max_extra_cover = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("options")>
    Public Property Options() As cls_AusPost_PAC_Options
        Get
            Return _Options
        End Get
        Set(ByVal Value As cls_AusPost_PAC_Options)
            _Options = Value
        End Set
    End Property

End Class

Public Class cls_AusPost_PAC_Services
    ''' <summary>
    ''' The service key maps to a list. A reply of {"services":{"service":[a,b]}} yields two
    ''' entries, reached as ServicesResult.Services.Service(0) and Service(1).
    ''' </summary>
    Private _Service As List(Of cls_AusPost_PAC_Service)

    Public Sub New()

    End Sub
    <Newtonsoft.Json.JsonProperty("service")>
    Public Property Service() As List(Of cls_AusPost_PAC_Service)
        Get
            Return _Service
        End Get
        Set(ByVal Value As List(Of cls_AusPost_PAC_Service))
            _Service = Value
        End Set
    End Property

End Class

Public Class cls_AusPost_PAC_ServicesResult
    Private _Services As cls_AusPost_PAC_Services

    Public Sub New()

    End Sub
    <Newtonsoft.Json.JsonProperty("services")>
    Public Property Services() As cls_AusPost_PAC_Services
        Get
            Return _Services
        End Get
        Set(ByVal Value As cls_AusPost_PAC_Services)
            _Services = Value
        End Set
    End Property

End Class

''' <summary>
''' One line of a postage quote, pairing an item label with its cost; both are kept as strings.
''' </summary>
Public Class cls_AusPost_PAC_Cost
    Private _Item As String
    Private _Cost As String
    Public Sub New()

    End Sub
    <Newtonsoft.Json.JsonProperty("item")>
    Public Property Item() As String
        Get
            Return _Item
        End Get
        Set(ByVal Value As String)
            _Item = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("cost")>
    Public Property Cost() As String
        Get
            Return _Cost
        End Get
        Set(ByVal Value As String)
            _Cost = Value
        End Set
    End Property

End Class

Public Class cls_AusPost_PAC_Costs
    ''' <summary>
    ''' Holds one cost object, not a list. A costs value of {"cost":{...}} fills it, while an array
    ''' under cost fails deserialization.
    ''' </summary>
    Private _Cost As cls_AusPost_PAC_Cost
    Public Sub New()

    End Sub
    <Newtonsoft.Json.JsonProperty("cost")>
    Public Property Cost() As cls_AusPost_PAC_Cost
        Get
            Return _Cost
        End Get
        Set(ByVal Value As cls_AusPost_PAC_Cost)
            _Cost = Value
        End Set
    End Property

End Class

Public Class cls_AusPost_PAC_PostageResult
    Private _Service As String
    Private _DeliveryTime As String
    ''' <summary>
    ''' TotalCost is a string, and nothing here sums the Costs entry to check it.
    ''' </summary>
    Private _TotalCost As String
    Private _Costs As cls_AusPost_PAC_Costs
    <Newtonsoft.Json.JsonProperty("service")>
    Public Property Service() As String
        Get
            Return _Service
        End Get
        Set(ByVal Value As String)
            _Service = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("delivery_time")>
    Public Property DeliveryTime() As String
        Get
            Return _DeliveryTime
        End Get
        Set(ByVal Value As String)
            _DeliveryTime = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("total_cost")>
    Public Property TotalCost() As String
        Get
            Return _TotalCost
        End Get
        Set(ByVal Value As String)
            _TotalCost = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("costs")>
    Public Property Costs() As cls_AusPost_PAC_Costs
        Get
            Return _Costs
        End Get
        Set(ByVal Value As cls_AusPost_PAC_Costs)
            _Costs = Value
        End Set
    End Property
End Class

''' <summary>
''' Root for a postage quote reply. The whole JSON is deserialized into this type so that the
''' postage_result key lands in PostageResult.
''' </summary>
Public Class cls_AusPost_PostageData
    Private _PostageResult As cls_AusPost_PAC_PostageResult
    <Newtonsoft.Json.JsonProperty("postage_result")>
    Public Property PostageResult() As cls_AusPost_PAC_PostageResult
        Get
            Return _PostageResult
        End Get
        Set(ByVal Value As cls_AusPost_PAC_PostageResult)
            _PostageResult = Value
        End Set
    End Property

End Class
