''' <summary>
''' Credentials serialized as JSON for an authentication call, under the keys tenancyName,
''' usernameOrEmailAddress and password.
''' </summary>
Public Class cls_AusXpress_Authenticate_Request
    <Newtonsoft.Json.JsonProperty("tenancyName")>
    Public Property TenancyName As String

    <Newtonsoft.Json.JsonProperty("usernameOrEmailAddress")>
    Public Property UsernameOrEmailAddress As String 'User Name

    <Newtonsoft.Json.JsonProperty("password")>
    Public Property Password As String

End Class
