Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Which modules this site has: one row per enumLANTAVIAModules value in [ModulesAvailable]
''' (ID = the module's number, Installed = YesNoType).
''' </summary>
Public Class clsModulesInstalled

    ''' <summary>
    ''' True when the module's row says Installed. A missing row means not installed; with
    ''' bShowMessage the user is told so.
    ''' </summary>
    Public Shared Function IsModuleInst(ByVal eModule As enumLANTAVIAModules,
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                        Optional ByVal bShowMessage As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = " SELECT [Installed] FROM [ModulesAvailable] WHERE [ID] = @ID"
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@ID", CInt(eModule)}})

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    bReturn = Not IsDBNull(dtsData.Tables(0).Rows(0)("Installed")) AndAlso CLng(dtsData.Tables(0).Rows(0)("Installed")) = YesNoType.Yes
            End Select

            If Not bReturn AndAlso bShowMessage Then
                typConnection.chlHandler.Msg_Handler("The module " & eModule.ToString & " is not installed.", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

End Class
