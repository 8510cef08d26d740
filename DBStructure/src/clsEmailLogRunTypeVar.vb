Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEmailLogRunTypeVar

    ''' <summary>
    ''' Returns the requested data for an email log run type
    ''' </summary>
    ''' <param name="typConnection">The dbconnection to execute a query on a database, both for referencial db and business db connections</param>
    ''' <param name="eType">The enum value for the email log run type</param>
    ''' <param name="eField">The enum value for the data (description, value,...) requested following LANTAVIA.Enums.ReturnTypes</param>
    ''' <returns>Returns the requested data for the run type</returns>
    Public Shared Function GetValue(ByVal eType As LANTAVIA.Enums.EnumEmailLogRunType, ByVal typConnection As IConnectionVars,
                                    Optional ByVal eField As ReturnTypes = ReturnTypes.NumField1) As String
        ' The parameter row is matched on the enum's numeric value, so enum numbering and stored
        ' NumField1 values must stay in step.
        Dim strWhere As String = "NumField1 = " & Val(eType)
        ' "EMAILLOG_RUN_TYPE" is a different group from the detail run type group. eField defaults
        ' to Value.
        Return clsParamVar.GetValue(typConnection, "EMAILLOG_RUN_TYPE", strWhere, eField)
    End Function 'GetValue

End Class 'clsEmailLogRunTypeVar
