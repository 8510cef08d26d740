' Describes, as plain property bags, the JSON document built for a label creation call. The root
' object carries two flags plus arrays of preferences and shipments; each preference carries an
' array of groups, and each shipment carries an array of items. Newtonsoft.Json maps every
' property to the snake_case key in its JsonProperty attribute, so renaming a VB property leaves
' the JSON unchanged, while editing an attribute string changes the key. No type validates or
' defaults anything, so the caller fills the whole tree before serializing the root.
Imports Newtonsoft.Json

''' <summary>
''' One layout entry inside a preference. Branded, LeftOffset and TopOffset are value types, so when
''' left unset they are still written out as false and 0 rather than omitted.
''' </summary>
Public Class cls_AusPost_Label_Request_Group
    Private _Group As String
    Private _Layout As String
    Private _Branded As Boolean
    Private _LeftOffset As Integer
    Private _TopOffset As Integer

    <JsonProperty("group")>
    Public Property Group() As String
        Get
            Return _Group
        End Get
        Set(ByVal Value As String)
            _Group = Value
        End Set
    End Property
    <JsonProperty("layout")>
    Public Property Layout() As String
        Get
            Return _Layout
        End Get
        Set(ByVal Value As String)
            _Layout = Value
        End Set
    End Property
    <JsonProperty("branded")>
    Public Property Branded() As Boolean
        Get
            Return _Branded
        End Get
        Set(ByVal Value As Boolean)
            _Branded = Value
        End Set
    End Property
    <JsonProperty("left_offset")>
    Public Property LeftOffset() As Integer
        Get
            Return _LeftOffset
        End Get
        Set(ByVal Value As Integer)
            _LeftOffset = Value
        End Set
    End Property
    <JsonProperty("top_offset")>
    Public Property TopOffset() As Integer
        Get
            Return _TopOffset
        End Get
        Set(ByVal Value As Integer)
            _TopOffset = Value
        End Set
    End Property
End Class

Public Class cls_AusPost_Label_Request_Preference
    Private _Type As String
    Private _Format As String
    ''' <summary>
    ''' A fixed-size array, so the caller sizes it before filling its slots. An array that is never
    ''' assigned is written as null under Newtonsoft's default settings.
    ''' </summary>
    Private _Groups As cls_AusPost_Label_Request_Group()
    <JsonProperty("type")>
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal Value As String)
            _Type = Value
        End Set
    End Property
    <JsonProperty("format")>
    Public Property Format() As String
        Get
            Return _Format
        End Get
        Set(ByVal Value As String)
            _Format = Value
        End Set
    End Property
    <JsonProperty("groups")>
    Public Property Groups() As cls_AusPost_Label_Request_Group()
        Get
            Return _Groups
        End Get
        Set(ByVal Value As cls_AusPost_Label_Request_Group())
            _Groups = Value
        End Set
    End Property
End Class

''' <summary>
''' Wraps a single identifier so that each item serializes as an object with one item_id key rather
''' than as a bare string.
''' </summary>
Public Class cls_AusPost_Label_Request_Item
    Private _ItemID As String
    <JsonProperty("item_id")>
    Public Property ItemID() As String
        Get
            Return _ItemID
        End Get
        Set(ByVal Value As String)
            _ItemID = Value
        End Set
    End Property
End Class

Public Class cls_AusPost_Label_Request_Shipment
    Private _ShipmentID As String
    ''' <summary>
    ''' One shipment with two items serializes as "items": [{"item_id": ...}, {"item_id": ...}], one
    ''' wrapper object per element.
    ''' </summary>
    Private _Items As cls_AusPost_Label_Request_Item()
    <JsonProperty("shipment_id")>
    Public Property ShipmentID() As String
        Get
            Return _ShipmentID
        End Get
        Set(ByVal Value As String)
            _ShipmentID = Value
        End Set
    End Property
    <JsonProperty("items")>
    Public Property Items() As cls_AusPost_Label_Request_Item()
        Get
            Return _Items
        End Get
        Set(ByVal Value As cls_AusPost_Label_Request_Item())
            _Items = Value
        End Set
    End Property
End Class

''' <summary>
''' Root of the graph; handing an instance of this to the serializer produces the whole request
''' body.
''' </summary>
Public Class cls_AusPost_CreateLabel_Request
    ''' <summary>
    ''' Both flags are Boolean, so each always appears in the output, as false when never set.
    ''' </summary>
    Private _WaitForLabelUrl As Boolean
    Private _UnlabelledArticlesOnly As Boolean
    Private _Preferences As cls_AusPost_Label_Request_Preference()
    Private _Shipments As cls_AusPost_Label_Request_Shipment()
    <JsonProperty("wait_for_label_url")>
    Public Property WaitForLabelUrl() As Boolean
        Get
            Return _WaitForLabelUrl
        End Get
        Set(ByVal Value As Boolean)
            _WaitForLabelUrl = Value
        End Set
    End Property
    <JsonProperty("unlabelled_articles_only")>
    Public Property UnlabelledArticlesOnly() As Boolean
        Get
            Return _UnlabelledArticlesOnly
        End Get
        Set(ByVal Value As Boolean)
            _UnlabelledArticlesOnly = Value
        End Set
    End Property
    <JsonProperty("preferences")>
    Public Property Preferences() As cls_AusPost_Label_Request_Preference()
        Get
            Return _Preferences
        End Get
        Set(ByVal Value As cls_AusPost_Label_Request_Preference())
            _Preferences = Value
        End Set
    End Property
    <JsonProperty("shipments")>
    Public Property Shipments() As cls_AusPost_Label_Request_Shipment()
        Get
            Return _Shipments
        End Get
        Set(ByVal Value As cls_AusPost_Label_Request_Shipment())
            _Shipments = Value
        End Set
    End Property
End Class
