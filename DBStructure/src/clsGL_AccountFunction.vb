' Reads one GL account row by ID and maps it into a cls_FMS_GL_Account. A failed query or an
' exception goes to the connection's error handler, and the caller still gets an object back, so
' ID 0 is the only sign that nothing was found.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' GL accounts ([FMS_GL_Account]: ID, AccountID (the chart account, [FMS_Account]), GL_AccountNo).
''' </summary>
Public Class clsGL_AccountFunction

    ''' <summary>
    ''' The GL account with that ID (an empty one when not found).
    ''' </summary>
    Public Shared Function GetFMS_GL_Account(ByVal lGLAccountID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_GL_Account
        ' Created before the query so that every exit path returns this object, left empty when
        ' the row is missing or the read fails.
        Dim typAccount As New cls_FMS_GL_Account
        Try
            ' ISNULL turns a null AccountID into 0 so the CLng below cannot meet DBNull; a null
            ' GL_AccountNo becomes "" through ToString.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID], ISNULL([AccountID],0) AS [AccountID], [GL_AccountNo] FROM [FMS_GL_Account] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lGLAccountID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only the first row is read; the lookup is by ID.
                    With dtsDataset.Tables(0).Rows(0)
                        typAccount.ID = CLng(.Item("ID"))
                        typAccount.AccountID = CLng(.Item("AccountID"))
                        typAccount.GL_AccountNo = .Item("GL_AccountNo").ToString
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAccount
    End Function

End Class
