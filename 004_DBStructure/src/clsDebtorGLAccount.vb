Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The GL accounts and locations a debtor posts to ([DebtorGLAccount]: DebtorID, GLAccountID,
''' GLLocationID). Pattern as clsCreditorGLAccount.
''' </summary>
Public Class clsDebtorGLAccount

    Public Shared Function GetSQL_Delete_DebtorGLAccount(ByVal lDebtorID As Long, ByVal typConnection As IConnectionVars) As String
        Return " DELETE FROM [DebtorGLAccount] WHERE [DebtorID] = " & lDebtorID & vbNewLine
    End Function

    ''' <summary>
    ''' Replaces the debtor's GL accounts with its DebtorGLAccounts, in the caller's transaction.
    ''' </summary>
    Public Shared Function SaveDebtorGLAccounts(ByVal typDebtor As cls_Debtor, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = GetSQL_Delete_DebtorGLAccount(typDebtor.ID, typConnection)
            If typDebtor.DebtorGLAccounts IsNot Nothing Then
                For Each typGLAccount As cls_DebtorGLAccount In typDebtor.DebtorGLAccounts
                    typGLAccount.DebtorID = typDebtor.ID
                    sSQL &= " INSERT INTO [DebtorGLAccount] ([DebtorID], [GLAccountID], [GLLocationID]) VALUES (" & typGLAccount.DebtorID & ", " & typGLAccount.GLAccountID & ", " & typGLAccount.GLLocationID & ") " & vbNewLine
                Next
            End If
            Dim bOK As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
