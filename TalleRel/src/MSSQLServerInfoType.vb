''' <summary>
''' Holds SQL Server connection settings, each defaulting to an empty string or zero.
''' </summary>
Class MSSQLServerInfoType
    Friend DBServerIP_Server As String = ""
    Friend DBServerIP_Client As String = ""
    Friend DBServerPort As Long = 0
    Friend DBServerUsername As String = ""
    Friend DBServerPassword As String = ""
    Friend DatabaseName As String = ""
End Class
