''' <summary>
''' The colours of the screens' fields: read-only, editable and browse (look-up) fields. Each comes
''' from the LANTAVIA_SYSTEM_COLOUR parameter of its code (hidden value "RGB(r,g,b)" or a colour
''' name), else from the default here.
''' </summary>
Public Class clsSystemColour

    Public Const READONLY_BACKGROUND As String = "READONLY_BACKGROUND"
    Public Const READONLY_FOREGROUND As String = "READONLY_FOREGROUND"
    Public Const EDITABLE_BACKGROUND As String = "EDITABLE_BACKGROUND"
    Public Const EDITABLE_FOREGROUND As String = "EDITABLE_FOREGROUND"
    Public Const BROWSE_FIELD As String = "BROWSE_FIELD"

    Friend Const DEFAULT_READONLY_BACKGROUND As String = "Gainsboro"
    Friend Const DEFAULT_READONLY_FOREGROUND As String = "DimGray"
    Friend Const DEFAULT_EDITABLE_BACKGROUND As String = "White"
    Friend Const DEFAULT_EDITABLE_FOREGROUND As String = "Black"
    Friend Const DEFAULT_BROWSE_FIELD As String = "LightYellow"

    ''' <summary>
    ''' The back colour of a read-only field; clrForeColour is given its fore colour.
    ''' </summary>
    Public Shared Function GetReadonlyColour(ByVal typConnection As IConnectionVars, ByRef clrForeColour As Color) As Color
        clrForeColour = clsCommonFunctions.GetLANTAVIASystemColour(READONLY_FOREGROUND, DEFAULT_READONLY_FOREGROUND, typConnection)
        Return clsCommonFunctions.GetLANTAVIASystemColour(READONLY_BACKGROUND, DEFAULT_READONLY_BACKGROUND, typConnection)
    End Function

    ''' <summary>
    ''' The back colour of an editable field; clrForeColour is given its fore colour.
    ''' </summary>
    Public Shared Function GetEditableColour(ByVal typConnection As IConnectionVars, ByRef clrForeColour As Color) As Color
        clrForeColour = clsCommonFunctions.GetLANTAVIASystemColour(EDITABLE_FOREGROUND, DEFAULT_EDITABLE_FOREGROUND, typConnection)
        Return clsCommonFunctions.GetLANTAVIASystemColour(EDITABLE_BACKGROUND, DEFAULT_EDITABLE_BACKGROUND, typConnection)
    End Function

    ''' <summary>
    ''' The back colour of a grid cell that is looked up through a browse (F2) box.
    ''' </summary>
    Public Shared Function GetBrowseFieldColour(ByVal typConnection As IConnectionVars) As Color
        Return clsCommonFunctions.GetLANTAVIASystemColour(BROWSE_FIELD, DEFAULT_BROWSE_FIELD, typConnection)
    End Function

End Class
