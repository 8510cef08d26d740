''' <summary>
''' What the companies' databases share: opening one of them by its code in the server settings
''' file.
''' </summary>
Public Class clsMulticompany_Common

    Private Shared _chlHandler As New CentralHandlerLibrary.Handler("LANTAVIA Server Tasks", True, 15000, False, "Log.dat", "")

    ''' <summary>
    ''' Opens the database whose code in the settings file is sDBCode (matched without regard to
    ''' case); "" means the first database listed. The connector is returned whether or not it
    ''' opened: callers read its ConnectionStatus. An unknown code is reported and left unopened.
    ''' </summary>
    Public Shared Function GetDBConnection(ByVal sDBCode As String) As DBConnector.SQLServer
        Dim dbcConnector As New DBConnector.SQLServer

        Try
            Dim typServerInfo As New IniFile.cls_ServerInfo
            If Not New IniFile.Processor(_chlHandler).LoadIniFile(typServerInfo, True, True) Then Return dbcConnector

            Dim typDatabase As IniFile.cls_Database = Nothing
            If sDBCode = "" Then
                If typServerInfo.Databases.Count > 0 Then typDatabase = typServerInfo.Databases(0)
            Else
                typDatabase = typServerInfo.Databases.Find(Function(typEntry) typEntry.DatabaseCode.ToUpper = sDBCode.ToUpper)
            End If

            If typDatabase Is Nothing Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Database code [" & sDBCode & "] is not in the server settings file."), MsgBoxStyle.Critical)
                Return dbcConnector
            End If

            With typDatabase
                dbcConnector.OpenConnection(.ServerIPAddress, .PortNo, .DatabaseName, .UserName, .Password, "")
            End With
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dbcConnector
    End Function

End Class
