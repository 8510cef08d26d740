' Builds one batch that deletes every [DebtorGLAccount] row of the debtor and then inserts one row
' per entry in DebtorGLAccounts, all sharing one parameter table. GetSQL_Delete_DebtorGLAccount
' puts @DebtorID into that table, and every insert reuses it. Failures are logged and give False.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The GL accounts and locations a debtor posts to ([DebtorGLAccount]: DebtorID, GLAccountID,
''' GLLocationID). Pattern as clsCreditorGLAccount.
''' </summary>
Public Class clsDebtorGLAccount

    Public Shared Function GetSQL_Delete_DebtorGLAccount(ByVal lDebtorID As Long, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As String
        ' Assignment rather than Add, so a table already holding @DebtorID is overwritten instead
        ' of throwing.
        htParameters("@DebtorID") = lDebtorID
        Return " DELETE FROM [DebtorGLAccount] WHERE [DebtorID] = @DebtorID " & vbNewLine
    End Function

    ''' <summary>
    ''' Replaces the debtor's GL accounts with its DebtorGLAccounts, in the caller's transaction.
    ''' </summary>
    Public Shared Function SaveDebtorGLAccounts(ByVal typDebtor As cls_Debtor, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim htParameters As New Hashtable
            Dim sSQL As String = GetSQL_Delete_DebtorGLAccount(typDebtor.ID, typConnection, htParameters)
            ' A Nothing list leaves only the delete, which clears all of the debtor's rows.
            If typDebtor.DebtorGLAccounts IsNot Nothing Then
                Dim iLine As Integer = 0
                For Each typGLAccount As cls_DebtorGLAccount In typDebtor.DebtorGLAccounts
                    ' Stamping DebtorID keeps the in-memory entries matching the saved rows.
                    typGLAccount.DebtorID = typDebtor.ID
                    iLine += 1
                    ' Numbered names keep entries apart, e.g. the second entry binds @GLAccountID2
                    ' and @GLLocationID2.
                    sSQL &= " INSERT INTO [DebtorGLAccount] ([DebtorID], [GLAccountID], [GLLocationID]) VALUES (@DebtorID, @GLAccountID" & iLine & ", @GLLocationID" & iLine & ") " & vbNewLine
                    htParameters("@GLAccountID" & iLine) = typGLAccount.GLAccountID
                    htParameters("@GLLocationID" & iLine) = typGLAccount.GLLocationID
                Next
            End If
            Dim bOK As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
