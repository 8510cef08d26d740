''' <summary>
''' Colours by name without a connection: the LANTAVIA field colours by their display names (the
''' defaults of clsSystemColour), and the .NET colour names. Any other name gives Transparent.
''' </summary>
Public Class clsLANTAVIA_Colours

    Private Shared ReadOnly _dicColours As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"LANTAVIA ReadOnly Background", clsSystemColour.DEFAULT_READONLY_BACKGROUND},
        {"LANTAVIA ReadOnly Foreground", clsSystemColour.DEFAULT_READONLY_FOREGROUND},
        {"LANTAVIA Editable Background", clsSystemColour.DEFAULT_EDITABLE_BACKGROUND},
        {"LANTAVIA Editable Foreground", clsSystemColour.DEFAULT_EDITABLE_FOREGROUND},
        {"LANTAVIA Browse Field", clsSystemColour.DEFAULT_BROWSE_FIELD}}

    Public Shared Function GetColour(ByVal sName As String) As Color
        Dim sColour As String = ""
        If String.IsNullOrEmpty(sName) Then Return Color.Transparent
        If Not _dicColours.TryGetValue(sName, sColour) Then sColour = sName
        Dim clrReturn As Color = Color.FromName(sColour)
        If Not clrReturn.IsKnownColor Then Return Color.Transparent
        Return clrReturn
    End Function

End Class
