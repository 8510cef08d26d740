Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEmailLogDetailRunTypeVar

    ''' <summary>
    ''' Returns the requested data for an email log detail run type
    ''' </summary>
    ''' <param name="typConnection">The dbconnection to execute a query on a database, both for referencial db and business db connections</param>
    ''' <param name="eType">The enum value for the email log detail run type</param>
    ''' <param name="eField">The enum value for the data (description, value,...) requested following LANTAVIA.Enums.ReturnTypes</param>
    ''' <returns>Returns the requested data for the run type</returns>
    Public Shared Function GetValue(ByVal eType As LANTAVIA.Enums.EnumEmailLogDetailRunType, ByVal typConnection As IConnectionVars,
                                    Optional ByVal eField As ReturnTypes = ReturnTypes.NumField1) As String
        ' The enum's numeric value selects the row in NumField1, so renumbering an enum member
        ' breaks the lookup. For example, a member with value 2 gives "NumField1 = 2".
        Dim strWhere As String = "NumField1 = " & Val(eType)
        ' This group key must match the one in GetEnum so that both directions read the same
        ' parameter rows.
        Return clsParamVar.GetValue(typConnection, "EMAILLOGDETAIL_RUN_TYPE", strWhere, eField)
    End Function 'GetValue

    ''' <summary>
    ''' Returns the enum for the email log detail run type
    ''' </summary>
    ''' <param name="typConnection">The dbconnection to execute a query on a database, both for referencial db and business db connections</param>
    ''' <param name="lID">The ID of the run type being checked</param>
    ''' <returns>Returns the <see cref="LANTAVIA.Enums.EnumEmailLogDetailRunType">EnumEmailLogDetailRunType</see> value</returns>
    Public Shared Function GetEnum(ByVal lID As Long, ByVal typConnection As IConnectionVars) As LANTAVIA.Enums.EnumEmailLogDetailRunType
        ' Reads the entry by lID through its English string value. CType does not check that the
        ' number is a defined enum member.
        Return CType(clsParamVar.GetEnum(typConnection, "EMAILLOGDETAIL_RUN_TYPE", lID, ReturnTypes.NumField1, False), LANTAVIA.Enums.EnumEmailLogDetailRunType)
    End Function 'GetEnum

End Class 'clsEmailLogDetailRunTypeVar
