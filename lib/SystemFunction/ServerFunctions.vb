''' <summary>
''' The server's system functions. The server only creates it; it holds no member that a caller
''' uses yet.
''' </summary>
Public Class ServerFunctions
End Class
