' Holds an account-details response read by Newtonsoft.Json, where each JsonProperty attribute
' maps a snake_case JSON key onto a property, and nested address, product and details objects fill
' the typed children.
Imports Newtonsoft.Json

Public Class cls_AusPost_AccountDetails_Response
    <JsonProperty("account_number")>
    Public Property AccountNumber As String

    <JsonProperty("name")>
    Public Property Name As String

    ''' <summary>
    ''' Both validity dates stay as raw strings, so callers must parse them.
    ''' </summary>
    <JsonProperty("valid_from")>
    Public Property ValidFrom As String

    <JsonProperty("valid_to")>
    Public Property ValidTo As String

    ''' <summary>
    ''' A missing key leaves this False.
    ''' </summary>
    <JsonProperty("expired")>
    Public Property Expired As Boolean

    ''' <summary>
    ''' These arrays stay Nothing when the key is absent.
    ''' </summary>
    <JsonProperty("addresses")>
    Public Property Addresses As cls_AusPost_AccountDetails_Response_Address()

    <JsonProperty("details")>
    Public Property Details As cls_AusPost_AccountDetails_Response_Details

    <JsonProperty("postage_products")>
    Public Property PostageProducts As cls_AusPost_AccountDetails_Response_PostageProduct()

    <JsonProperty("returns_products")>
    Public Property ReturnsProducts As cls_AusPost_AccountDetails_Response_ReturnsProduct()

    <JsonProperty("merchant_location_id")>
    Public Property MerchantLocationID As String

    <JsonProperty("credit_blocked")>
    Public Property CreditBlocked As Boolean
End Class
