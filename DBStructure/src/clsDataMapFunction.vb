''' <summary>
''' Holds one public field, a separator string set to ".", and nothing else.
''' </summary>
Public Class clsDataMapFunction

    ' ------------------------------------------------------------------
    ' Just a place holder
    ' ------------------------------------------------------------------
    Public _Sep As String = "."
 
End Class
