''' <summary>
''' The YESNO parameter list, whose rows carry the YesNoType value in NumField1. Settings store the
''' ID of one of its rows, so callers compare a setting with Yes(...) or with GetValue(...).
''' </summary>
Public Class clsYesNoVar

    Private Const PARAM_NAME As String = "YESNO"

    ''' <summary>
    ''' The ID of the Yes row, 0 when the list has none.
    ''' </summary>
    Public Shared Function Yes(ByVal typConnectionVars As IConnectionVars) As Long
        Return clsParamVar.GetID(typConnectionVars, PARAM_NAME, YesNoType._Yes, ReturnTypes.NumField1, False)
    End Function

    ''' <summary>
    ''' The ID of the No row, 0 when the list has none.
    ''' </summary>
    Public Shared Function No(ByVal typConnectionVars As IConnectionVars) As Long
        Return clsParamVar.GetID(typConnectionVars, PARAM_NAME, YesNoType._No, ReturnTypes.NumField1, False)
    End Function

    ''' <summary>
    ''' The eField column of the row for eType, as text ("" when there is no such row).
    ''' </summary>
    Public Shared Function GetValue(ByVal typConnection As IConnectionVars, ByVal eType As YesNoType,
                                    Optional ByVal eField As ReturnTypes = ReturnTypes.ID) As String
        Return clsParamVar.GetValue(typConnection, PARAM_NAME, "NumField1 = " & CInt(eType), eField)
    End Function

    ''' <summary>
    ''' The YesNoType of the row with ID lID; NotSet when there is no such row.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal typConnection As IConnectionVars, ByVal lID As Long) As YesNoType
        Dim iValue As Integer = clsParamVar.GetEnum(typConnection, PARAM_NAME, lID, ReturnTypes.NumField1, False)
        If iValue = -9999 Then Return YesNoType.NotSet
        Return CType(iValue, YesNoType)
    End Function

End Class
