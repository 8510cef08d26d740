''' <summary>Helpers shared without an instance.</summary>
Public Class clsCommonFunctions
    ''' <summary>Writes a trace line to the attached debugger's output.</summary>
    Public Shared Sub DebugWriteline(ByVal sMessage As String)
        Debug.WriteLine(Now.ToString("HH:mm:ss.fff") & " " & sMessage)
    End Sub
End Class
