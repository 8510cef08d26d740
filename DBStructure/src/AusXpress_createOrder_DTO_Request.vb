''' <summary>
''' Body for an order-creation call, serialized with Newtonsoft.Json. The root nests receiver, misc,
''' international and package objects, each written under the key from its JsonProperty attribute,
''' next to a customer id and an address-validation flag. Any nested object left unassigned is
''' written as null with default settings.
''' </summary>
Public Class cls_AusXpress_CreateOrder_Request

    <Newtonsoft.Json.JsonProperty("customerId")>
    Public Property CustomerID As String '/ the Barcode

    <Newtonsoft.Json.JsonProperty("receiver")>
    Public Property Receiver As cls_AusXpress_CreateOrder_ReceiverDetails_Request

    <Newtonsoft.Json.JsonProperty("misc")>
    Public Property Misc As cls_AusXpress_CreateOrder_Misc_Request

    ''' <summary>
    ''' This international object and the International flag in the misc object are set separately,
    ''' and nothing here keeps them consistent.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("international")>
    Public Property International As cls_AusXpress_CreateOrder_InternationalDetails_Request

    <Newtonsoft.Json.JsonProperty("package")>
    Public Property Package As cls_AusXpress_CreateOrder_PackageDetails_Request

    ''' <summary>
    ''' As a Boolean it defaults to False, so it is sent as false unless it is set explicitly.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("validatedAddress")>
    Public Property ValidatedAddress As Boolean

End Class

''' <summary>
''' Receiver contact and address fields. Every field except the residential flag is a String that
''' stays Nothing until assigned.
''' </summary>
Public Class cls_AusXpress_CreateOrder_ReceiverDetails_Request

    <Newtonsoft.Json.JsonProperty("receiverName")>
    Public Property ReceiverName As String

    <Newtonsoft.Json.JsonProperty("receiverCompanyName")>
    Public Property ReceiverCompanyName As String

    ''' <summary>
    ''' This carries the same receiverIsResidential key that the price-calculation options use, so a
    ''' quote and an order can share one value.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("receiverIsResidential")>
    Public Property ReceiverIsResidential As Boolean

    <Newtonsoft.Json.JsonProperty("receiverAddressLine1")>
    Public Property ReceiverAddressLine1 As String

    <Newtonsoft.Json.JsonProperty("receiverAddressLine2")>
    Public Property ReceiverAddressLine2 As String

    <Newtonsoft.Json.JsonProperty("receiverAddressLine3")>
    Public Property ReceiverAddressLine3 As String

    <Newtonsoft.Json.JsonProperty("receiverSuburb")>
    Public Property ReceiverSuburb As String

    <Newtonsoft.Json.JsonProperty("receiverState")>
    Public Property ReceiverState As String

    <Newtonsoft.Json.JsonProperty("receiverCountry")>
    Public Property ReceiverCountry As String

    <Newtonsoft.Json.JsonProperty("receiverPostCode")>
    Public Property ReceiverPostCode As String

    <Newtonsoft.Json.JsonProperty("receiverPhoneNumber")>
    Public Property ReceiverPhoneNumber As String

    <Newtonsoft.Json.JsonProperty("consignmentTrackingEmailAddress")>
    Public Property ConsignmentTrackingEmailAddress As String

    <Newtonsoft.Json.JsonProperty("notes")>
    Public Property Notes As String

End Class

''' <summary>
''' Order-level settings. The trailing comments note the values used in practice.
''' </summary>
Public Class cls_AusXpress_CreateOrder_Misc_Request

    <Newtonsoft.Json.JsonProperty("referenceNumber")>
    Public Property ReferenceNumber As String  'Only refrence for the Clent

    <Newtonsoft.Json.JsonProperty("productGroupName")>
    Public Property ProductGroupName As String 'NORMAL

    <Newtonsoft.Json.JsonProperty("axNotes")>
    Public Property AxNotes As String

    <Newtonsoft.Json.JsonProperty("simpleArticles")>
    Public Property SimpleArticles As Boolean 'False

    <Newtonsoft.Json.JsonProperty("international")>
    Public Property International As Boolean 'False

End Class
