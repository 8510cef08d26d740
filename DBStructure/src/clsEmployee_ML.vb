Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The employee's number and name in the current language ([Employee_ML]: EmployeeID,
''' LanguageID, EmployeeNo, Name), as clsEmployee reads them through GetSQL_MLField.
''' </summary>
Public Class clsEmployee_ML

    ''' <summary>
    ''' Writes the translated row of the current language, inserting it when it is new. Runs in the
    ''' caller's open transaction.
    ''' </summary>
    Public Shared Function Update_Employee_ML(ByVal typEmployee As cls_Employee, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim htParameters As New Hashtable From {
                {"@EmployeeID", typEmployee.ID},
                {"@LanguageID", typConnection.chlHandler.Language.CurrentLanguageID},
                {"@EmployeeNo", If(typEmployee.EmployeeNo, "")},
                {"@Name", If(typEmployee.Name, "")}}
            Dim sSQL As String = "UPDATE [Employee_ML] SET [EmployeeNo] = @EmployeeNo, [Name] = @Name WHERE [EmployeeID] = @EmployeeID AND [LanguageID] = @LanguageID; " &
                                 "INSERT INTO [Employee_ML] ([EmployeeID], [LanguageID], [EmployeeNo], [Name]) SELECT @EmployeeID, @LanguageID, @EmployeeNo, @Name " &
                                 "WHERE NOT EXISTS (SELECT 1 FROM [Employee_ML] WHERE [EmployeeID] = @EmployeeID AND [LanguageID] = @LanguageID)"
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

End Class
