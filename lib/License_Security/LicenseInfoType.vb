''' <summary>
''' A licence as the licence server granted it: the key it was asked about and the number of
''' users it allows (0 until the server grants any).
''' </summary>
Public Class LicenseInfoType
    Public Property LicenseKey As String = ""
    Public Property NoOfUsers As Long = 0
End Class
