''' <summary>
''' Reply to an authentication call. Success tells a caller whether to read the token in Result or
''' the code and message in ErrorResponse. Missing keys leave the Boolean fields False and the
''' object field Nothing.
''' </summary>
Public Class cls_AusXpress_Authenticate_Response
    <Newtonsoft.Json.JsonProperty("success")>
    Public Property Success As Boolean

    <Newtonsoft.Json.JsonProperty("result")>
    Public Property Result As String 'Token

    <Newtonsoft.Json.JsonProperty("error")>
    Public Property ErrorResponse As cls_AusXpress_Authenticate_Error_Response

    <Newtonsoft.Json.JsonProperty("unAuthorizedRequest")>
    Public Property UnAuthorizedRequest As Boolean 'Password
End Class
