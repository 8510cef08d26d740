''' <summary>
''' One database entry of the server settings file: where the server and the clients reach it,
''' and the login used to open it.
''' </summary>
Public Class cls_Database
    Public Property DatabaseCode As String = ""
    Public Property ServerIPAddress As String = ""
    Public Property ClientIPAddress As String = ""
    Public Property PortNo As Integer = 0
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property DatabaseName As String = ""
End Class
