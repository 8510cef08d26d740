''' <summary>
''' The server settings: the server's own name, address and ports, and its databases in file
''' order (the first entry is the one an empty database code means).
''' </summary>
Public Class cls_ServerInfo
    Inherits cls_Inifile

    Public Property ServerName As String = ""
    Public Property ServerIP As String = ""
    Public Property ServerPort As Integer = 0
    Public Property UserControlServerPort As Integer = 0
    Public Property Databases As New List(Of cls_Database)
End Class
