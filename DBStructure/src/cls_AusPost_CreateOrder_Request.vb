' Plain data classes that Newtonsoft.Json turns into the address and attribute blocks of an order
' request. Each JSON key comes from a JsonProperty attribute, not from the property name. The
' sender and receiver classes share no base type. A change to a key in one must be repeated in the
' other by hand. The classes hold no logic, so callers must fill each property before serializing.
Imports Newtonsoft.Json

''' <summary>
''' Sender address. Unlike the receiver type, it has no business_name.
''' </summary>
Public Class cls_AusPost_Order_Request_From
    ''' <summary>
    ''' Reference-type fields start as Nothing. With default serializer settings, any property left
    ''' unset is written as JSON null rather than being dropped.
    ''' </summary>
    Private _Name As String
    Private _Lines As String()
    Private _Suburb As String
    Private _State As String
    Private _Postcode As String
    Private _Phone As String
    Private _Email As String
    ''' <summary>
    ''' The attribute string fixes the wire key. Renaming the property leaves the JSON unchanged,
    ''' but editing this string changes what the receiving service sees.
    ''' </summary>
    <JsonProperty("name")>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    ''' <summary>
    ''' One array element per address line; the type sets no limit on how many lines.
    ''' </summary>
    <JsonProperty("lines")>
    Public Property Lines() As String()
        Get
            ' The same array reference is handed out and stored, never copied. Editing the array
            ' after assignment still changes what gets serialized.
            Return _Lines
        End Get
        Set(ByVal Value As String())
            _Lines = Value
        End Set
    End Property
    <JsonProperty("suburb")>
    Public Property Suburb() As String
        Get
            Return _Suburb
        End Get
        Set(ByVal Value As String)
            _Suburb = Value
        End Set
    End Property
    <JsonProperty("state")>
    Public Property State() As String
        Get
            Return _State
        End Get
        Set(ByVal Value As String)
            _State = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept as text, so a leading zero survives where an Integer would drop it.
    ''' </summary>
    <JsonProperty("postcode")>
    Public Property Postcode() As String
        Get
            Return _Postcode
        End Get
        Set(ByVal Value As String)
            _Postcode = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept as text like the postcode, so any formatting the caller puts in, such as spaces or a
    ''' leading plus, passes through untouched.
    ''' </summary>
    <JsonProperty("phone")>
    Public Property Phone() As String
        Get
            Return _Phone
        End Get
        Set(ByVal Value As String)
            _Phone = Value
        End Set
    End Property
    <JsonProperty("email")>
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal Value As String)
            _Email = Value
        End Set
    End Property
End Class

''' <summary>
''' Receiver address, with the same keys as the sender plus business_name.
''' </summary>
Public Class cls_AusPost_Order_Request_To
    ''' <summary>
    ''' The fields repeat the sender's in the same order, with _BusinessName added second. Keep the
    ''' two classes in step when adding keys.
    ''' </summary>
    Private _Name As String
    Private _BusinessName As String
    Private _Lines As String()
    Private _Suburb As String
    Private _State As String
    Private _Postcode As String
    Private _Phone As String
    Private _Email As String

    <JsonProperty("name")>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    ''' <summary>
    ''' business_name is the only key that exists on the receiver but not on the sender.
    ''' </summary>
    <JsonProperty("business_name")>
    Public Property BusinessName() As String
        Get
            Return _BusinessName
        End Get
        Set(ByVal Value As String)
            _BusinessName = Value
        End Set
    End Property

    ''' <summary>
    ''' As with the sender, the array is shared by reference with whoever assigned it.
    ''' </summary>
    <JsonProperty("lines")>
    Public Property Lines() As String()
        Get
            Return _Lines
        End Get
        Set(ByVal Value As String())
            _Lines = Value
        End Set
    End Property

    <JsonProperty("suburb")>
    Public Property Suburb() As String
        Get
            Return _Suburb
        End Get
        Set(ByVal Value As String)
            _Suburb = Value
        End Set
    End Property

    <JsonProperty("state")>
    Public Property State() As String
        Get
            Return _State
        End Get
        Set(ByVal Value As String)
            _State = Value
        End Set
    End Property

    <JsonProperty("postcode")>
    Public Property Postcode() As String
        Get
            Return _Postcode
        End Get
        Set(ByVal Value As String)
            _Postcode = Value
        End Set
    End Property

    <JsonProperty("phone")>
    Public Property Phone() As String
        Get
            Return _Phone
        End Get
        Set(ByVal Value As String)
            _Phone = Value
        End Set
    End Property

    <JsonProperty("email")>
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal Value As String)
            _Email = Value
        End Set
    End Property
End Class

''' <summary>
''' Order attributes. CoverAmount is an Integer, so only whole amounts can be sent. An unset value
''' goes out as 0 rather than being left out.
''' </summary>
Public Class cls_AusPost_Order_Request_Attributes
    ''' <summary>
    ''' When a Decimal or Double is narrowed with CInt before assignment, VB rounds half to even.
    ''' For example, 150.5 becomes 150 and 151.5 becomes 152.
    ''' </summary>
    Private _CoverAmount As Integer
    ''' <summary>
    ''' Serialized as a bare JSON integer with no decimal point, for example "cover_amount": 150.
    ''' </summary>
    <JsonProperty("cover_amount")>
    Public Property CoverAmount() As Integer
        Get
            Return _CoverAmount
        End Get
        Set(ByVal Value As Integer)
            _CoverAmount = Value
        End Set
    End Property
End Class
