Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The TELEPHONE_TYPE parameter list, whose rows carry the TelephoneType value in NumField1.
''' Telephone numbers store the ID of one of its rows.
''' </summary>
Public Class clsTelephoneVar

    Private Const PARAM_NAME As String = "TELEPHONE_TYPE"

    ''' <summary>
    ''' The eField column of the row for eType, as text ("" when there is no such row).
    ''' </summary>
    Public Shared Function GetValue(ByVal eType As TelephoneType, ByVal typConnection As IConnectionVars,
                                    Optional ByVal eField As ReturnTypes = ReturnTypes.ID) As String
        Return clsParamVar.GetValue(typConnection, PARAM_NAME, "NumField1 = " & CInt(eType), eField)
    End Function

End Class
