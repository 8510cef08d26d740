Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Reads the Data Wizard form overrides ([MELNEREX_FormsOverride]): another form printed for a
''' report item when the record matches the override.
''' </summary>
Public Class clsMELNEREX_FormsOverride

    ''' <summary>The first override sWhere (a complete clause with its own WHERE) finds; a new one (ID 0) when none.</summary>
    Public Shared Function GetMELNEREX_FormsOverride(ByVal sWhere As String, ByVal typConnection As IConnectionVars) As cls_MELNEREX_FormsOverride
        Dim typOverride As New cls_MELNEREX_FormsOverride
        Try
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [MELNEREX_FormsOverride] " & sWhere & " ORDER BY [ID]")
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    clsMELNEREX_Builder.PopulateFields(typOverride, dtsData.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typOverride
    End Function

End Class
