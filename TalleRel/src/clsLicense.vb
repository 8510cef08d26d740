Imports System.Reflection

''' <summary>
''' The server's licence check: License_Security asks the licence server whether the key holds for
''' this server, and keeps what it grants in ServerInfo.License. A refusal is written to the log.
''' </summary>
Friend Class clsLicense

    ''' <summary>
    ''' True only when the licence server accepts the key (a blank key means the one stored for
    ''' sServerName).
    ''' </summary>
    Friend Shared Function IsLicenseOk(ByVal sLicenseKey As String, ByVal sServerName As String) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sMessage As String = ""
            bReturnValue = glscLicenseSecurity.ValidateLicense(sLicenseKey, sServerName, ServerInfo.License, sMessage)
            If Not bReturnValue Then
                _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.Critical, MethodBase.GetCurrentMethod.Name, "Licence check failed for server [" & sServerName & "]: " & sMessage, "")
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

End Class
