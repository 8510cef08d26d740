' Receives the JSON returned from a label creation call when Newtonsoft.Json deserializes it into
' cls_AusPost_Label_Response. The labels array becomes a list of label records, and each record
' holds its own shipments list and shipment ID list. Keys absent from the JSON leave the matching
' property as Nothing, and keys that match no JsonProperty are dropped, so callers test Labels and
' each inner list for Nothing before looping.
Imports Newtonsoft.Json

''' <summary>
''' Has no members, so any options object in the JSON deserializes to an empty instance and all of
''' its contents are discarded. Properties must be added here for those values to be kept.
''' </summary>
Public Class cls_AusPost_Label_Response_Options

End Class

Public Class cls_AusPost_Label_Response_Shipment
    Private _ShipmentID As String
    Private _Options As cls_AusPost_Label_Response_Options

    <JsonProperty("shipment_id")>
    Public Property ShipmentID As String
        Get
            Return _ShipmentID
        End Get
        Set(value As String)
            _ShipmentID = value
        End Set
    End Property

    <JsonProperty("options")>
    Public Property Options As cls_AusPost_Label_Response_Options
        Get
            Return _Options
        End Get
        Set(value As cls_AusPost_Label_Response_Options)
            _Options = value
        End Set
    End Property
End Class

Public Class cls_AusPost_Label_Response_Label
    Private _RequestID As String
    Private _Url As String
    Private _Status As String
    ''' <summary>
    ''' The date fields are held as strings, so any comparison or arithmetic on them needs the
    ''' caller to parse them first.
    ''' </summary>
    Private _RequestDate As String
    Private _UrlCreationDate As String
    ''' <summary>
    ''' Shipments and ShipmentIDs are separate lists filled from separate keys, and nothing here
    ''' keeps them in step with each other.
    ''' </summary>
    Private _Shipments As List(Of cls_AusPost_Label_Response_Shipment)
    Private _ShipmentIDs As List(Of String)

    <JsonProperty("request_id")>
    Public Property RequestID As String
        Get
            Return _RequestID
        End Get
        Set(value As String)
            _RequestID = value
        End Set
    End Property

    <JsonProperty("url")>
    Public Property Url As String
        Get
            Return _Url
        End Get
        Set(value As String)
            _Url = value
        End Set
    End Property

    <JsonProperty("status")>
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property

    <JsonProperty("request_date")>
    Public Property RequestDate As String
        Get
            Return _RequestDate
        End Get
        Set(value As String)
            _RequestDate = value
        End Set
    End Property

    <JsonProperty("url_creation_date")>
    Public Property UrlCreationDate As String
        Get
            Return _UrlCreationDate
        End Get
        Set(value As String)
            _UrlCreationDate = value
        End Set
    End Property

    <JsonProperty("shipments")>
    Public Property Shipments As List(Of cls_AusPost_Label_Response_Shipment)
        Get
            Return _Shipments
        End Get
        Set(value As List(Of cls_AusPost_Label_Response_Shipment))
            _Shipments = value
        End Set
    End Property

    <JsonProperty("shipment_ids")>
    Public Property ShipmentIDs As List(Of String)
        Get
            Return _ShipmentIDs
        End Get
        Set(value As List(Of String))
            _ShipmentIDs = value
        End Set
    End Property
End Class

Public Class cls_AusPost_Label_Response
    Private _Labels As List(Of cls_AusPost_Label_Response_Label)

    <JsonProperty("labels")>
    Public Property Labels As List(Of cls_AusPost_Label_Response_Label)
        Get
            Return _Labels
        End Get
        Set(value As List(Of cls_AusPost_Label_Response_Label))
            _Labels = value
        End Set
    End Property

End Class
