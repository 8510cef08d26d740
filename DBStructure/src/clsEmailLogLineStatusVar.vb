Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEmailLogLineStatusVar

    ''' <summary>
    ''' Returns the requested data for an email log line status
    ''' </summary>
    ''' <param name="typConnection">The dbconnection to execute a query on a database, both for referencial db and business db connections</param>
    ''' <param name="eStatus">The enum value for the email log line status</param>
    ''' <param name="eField">The enum value for the data (description, value,...) requested following LANTAVIA.Enums.ReturnTypes</param>
    ''' <returns>Returns the requested data for the status</returns>
    Public Shared Function GetValue(ByVal eStatus As LANTAVIA.Enums.EnumEmailLogDetailStatus, ByVal typConnection As IConnectionVars,
                                    Optional ByVal eField As ReturnTypes = ReturnTypes.ID) As String
        ' The parameter row is matched on the numeric value of EnumEmailLogDetailStatus, which
        ' must equal the stored NumField1.
        Dim strWhere As String = "NumField1 = " & Val(eStatus)
        ' "EMAILLOGDETAIL_STATUS" is the parameter group searched. eField defaults to the ID,
        ' which the lines store as their StatusID and GroupStatusID.
        Return clsParamVar.GetValue(typConnection, "EMAILLOGDETAIL_STATUS", strWhere, eField)
    End Function 'GetValue

End Class 'clsEmailLogLineStatusVar
