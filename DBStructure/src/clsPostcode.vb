''' <summary>
''' The postcodes and their suburbs (Postcode).
''' </summary>
Public Class clsPostcode

    ''' <summary>
    ''' The postcodes matching sCondition (a complete clause with its own WHERE), by postcode and
    ''' suburb.
    ''' </summary>
    Public Shared Function GetSQL_Postcode(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Return "SELECT [ID], [Postcode], [Suburb] FROM [Postcode] " & sCondition & " ORDER BY [Postcode], [Suburb]"
    End Function

End Class
