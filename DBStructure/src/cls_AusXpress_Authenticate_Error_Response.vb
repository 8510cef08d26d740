''' <summary>
''' Holds the error object of an authentication reply. ValidationErrors is a String, so a reply with
''' an array or object under that key cannot be converted into it.
''' </summary>
Public Class cls_AusXpress_Authenticate_Error_Response
    <Newtonsoft.Json.JsonProperty("code")>
    Public Property Code As Integer

    <Newtonsoft.Json.JsonProperty("message")>
    Public Property Message As String

    <Newtonsoft.Json.JsonProperty("details")>
    Public Property Details As String

    <Newtonsoft.Json.JsonProperty("validationErrors")>
    Public Property ValidationErrors As String


End Class
