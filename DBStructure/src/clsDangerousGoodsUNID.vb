''' <summary>
''' Dangerous goods UN numbers.
''' </summary>
Public Class clsDangerousGoodsUNID

    ''' <summary>
    ''' The UN number as printed: "UN" followed by the four digits, e.g. "1203" or "un 1203" gives
    ''' "UN1203". An empty number stays empty.
    ''' </summary>
    Public Shared Function MakeUNID(ByVal sUNIDNumber As String) As String
        Dim sDigits As String = New String(If(sUNIDNumber, "").Where(Function(c) Char.IsDigit(c)).ToArray)
        If sDigits = "" Then Return ""
        Return "UN" & sDigits.PadLeft(4, "0"c)
    End Function

End Class
