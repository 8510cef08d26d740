' Reads an account's name in the current language. The query wraps [FMS_Account], joined to its
' per-language rows, in a derived table that is also named [FMS_Account], so the caller's
' condition is applied after the language join. Errors from the connector, and any exceptions, are
' passed to the central error handler, and the method then returns an empty account.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The chart of accounts ([FMS_Account]: ID, AccountNo, AccountName; per language in
''' [FMS_Account_ML]).
''' </summary>
Public Class clsAccount

    ''' <summary>
    ''' The first account that sCondition (" WHERE ...", on [FMS_Account]'s columns) selects, or an
    ''' empty one.
    ''' </summary>
    Public Shared Function GetFMS_Account(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_FMS_Account
        Dim typAccount As New cls_FMS_Account
        Try
            ' The inner select exposes [ID] and the multi-language AccountName column. sCondition
            ' follows the closing alias, so it can only name columns of that derived table, and it
            ' is appended as text rather than as a parameter.
            Dim sSQL As String = " SELECT * FROM ( SELECT [FMS_Account].[ID], " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "AccountName") &
                                 " FROM [FMS_Account] LEFT JOIN [FMS_Account_ML] ON ([FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] AND [FMS_Account_ML].[LanguageID] = @LanguageID)" &
                                 " ) AS [FMS_Account] " & sCondition
            ' @LanguageID picks the translation row for the current language; the LEFT JOIN keeps
            ' accounts that have no such row.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@LanguageID", typConnection.chlHandler.Language.CurrentLanguageID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only AccountName of the first row is copied; every other field keeps its
                    ' default.
                    typAccount.AccountName = dtsDataset.Tables(0).Rows(0)("AccountName").ToString
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAccount
    End Function

End Class
