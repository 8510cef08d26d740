Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEmailLogHeaderStatusVar

    ''' <summary>
    ''' Returns the requested data for an email log status
    ''' </summary>
    ''' <param name="typConnection">The dbconnection to execute a query on a database, both for referencial db and business db connections</param>
    ''' <param name="eStatus">The enum value for the email log status</param>
    ''' <param name="eField">The enum value for the data (description, value,...) requested following LANTAVIA.Enums.ReturnTypes</param>
    ''' <returns>Returns the requested data for the status</returns>
    Public Shared Function GetValue(ByVal eStatus As LANTAVIA.Enums.EnumEmailLogStatus, ByVal typConnection As IConnectionVars,
                                    Optional ByVal eField As ReturnTypes = ReturnTypes.NumField1) As String
        ' The parameter row is matched on the enum's numeric value, so enum numbering and stored
        ' NumField1 values must stay in step.
        Dim strWhere As String = "NumField1 = " & Val(eStatus)
        ' eField defaults to Value. Pass another ReturnTypes member to get the description
        ' instead.
        Return clsParamVar.GetValue(typConnection, "EMAILLOG_STATUS", strWhere, eField)
    End Function 'GetValue

End Class 'clsEmailLogHeaderStatusVar
