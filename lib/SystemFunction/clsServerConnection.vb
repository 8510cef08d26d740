Imports LANTAVIA.Interfaces

''' <summary>
''' The connections of the server's processors: one per database listed in the server settings
''' file, built the way the server builds the connections of its own tasks (a handler that shows no
''' message boxes, the language and parameter objects, DBStructure's connection vars).
''' </summary>
Friend Class clsServerConnection

    ''' <summary>
    ''' The database codes of the settings file, in its order; none when it cannot be read.
    ''' </summary>
    Friend Shared Function DatabaseCodes() As List(Of String)
        Dim lstCodes As New List(Of String)
        Dim typServerInfo As New IniFile.cls_ServerInfo
        If New IniFile.Processor(New CentralHandlerLibrary.Handler("LANTAVIA Server Tasks", True, 15000, False, "Log.dat", "")).LoadIniFile(typServerInfo, False, False) Then
            For Each typDatabase As IniFile.cls_Database In typServerInfo.Databases
                lstCodes.Add(typDatabase.DatabaseCode)
            Next
        End If
        Return lstCodes
    End Function

    ''' <summary>
    ''' The connection to the database sDBCode (Multicompany's, with DBStructure's globals set up
    ''' for it), or Nothing when it cannot be opened.
    ''' </summary>
    Friend Shared Function Open(ByVal sDBCode As String) As IConnectionVars
        Dim typConnection As IConnectionVars = Multicompany.clsMulticompany.OpenConnection(sDBCode)
        If typConnection Is Nothing Then Return Nothing
        Try
            DBStructure.Mod_GlobalVariables.Initialise(Nothing, typConnection)
            Return typConnection
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

End Class
