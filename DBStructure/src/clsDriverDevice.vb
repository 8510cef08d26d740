' Fetches the location-device list, either for all devices or for one driver, and returns it as a
' DataTable. GetDriverDevices runs the statement from GetSQL_DriverDevices and reports failures
' through typConnection's error handler.
Imports DBConnector
Imports LANTAVIA.Enums


Public Class clsDriverDevice

    ''' <summary>
    ''' Returns the first table when it has rows, and a new empty DataTable when nothing is found or
    ''' a failure occurs.
    ''' </summary>
    Public Shared Function GetDriverDevices(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lDriverID As Long = 0) As DataTable

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_DriverDevices(typConnection, lDriverID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Empty
                    'No results found
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    'Report error and exit
                Case TrueFalseErrorType.False
                    Return dtsDataset.Tables(0)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return New DataTable

    End Function

    Public Shared Function GetSQL_DriverDevices(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lDriverID As Long = 0) As String
        Dim sSQL As String = ""

        Try
            sSQL = " EXEC dbo.GetLocationDevicesV2 "

            ' The ID is appended only when it is positive, so 0 or a negative value runs the
            ' procedure with no argument. For example, 42 gives " EXEC dbo.GetLocationDevicesV2
            ' 42".
            If lDriverID > 0 Then
                sSQL &= lDriverID.ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

End Class
