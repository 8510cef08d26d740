''' <summary>
''' Decides which services the installed service depends on. GetDependency checks the SQL Server
''' service through DoesExistSQLServer and returns a one-element array, which the installer assigns
''' to ServicesDependedOn.
''' </summary>
Friend Class clsDependency
    Private Shared SQL_SERVER_SERVICE_NAME As String = "MSSQLSERVER"

    Friend Shared Function DoesExistSQLServer() As Boolean
        Dim bResult As Boolean = False
        Try
            Using wsSQLService As New ServiceProcess.ServiceController(SQL_SERVER_SERVICE_NAME)
                wsSQLService.Refresh()
                ' A stopped service is started as part of the check, and Start returns without
                ' waiting for it to reach Running.
                If wsSQLService.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                    wsSQLService.Start()
                End If
            End Using

            ' Reached only if nothing above threw, so a missing service or a failed start gives
            ' False.
            bResult = True
        Catch ex As Exception
        End Try

        DoesExistSQLServer = bResult
    End Function

    Friend Shared Function GetDependency() As String()
        Dim dependency As String()
        ReDim dependency(0)

        Try
            If DoesExistSQLServer() Then
                dependency(0) = SQL_SERVER_SERVICE_NAME
            Else
                ' The array keeps its single element even here, holding an empty string instead of
                ' a service name.
                dependency(0) = ""
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        GetDependency = dependency
    End Function
End Class
