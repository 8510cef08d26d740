Imports Client

''' <summary>
''' What the test classes of this project share: the client's start on a stand-in database of the
''' test folder, and the answer to a dialog that the code under test opens.
''' </summary>
Friend Module TestClient

    ''' <summary>
    ''' Starts the client as Mod_Start does on the database sDatabaseName, its files of the endings
    ''' aEndings deleted first: Server.dat written for this machine, Initialise run, messages suppressed.
    ''' </summary>
    Friend Sub StartWithNewDatabase(ByVal sDatabaseName As String, ByVal ParamArray aEndings() As String)
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        For Each sEnding As String In aEndings
            File.Delete(Path.Combine(Environment.CurrentDirectory, sDatabaseName & sEnding))
        Next
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = sDatabaseName})
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Assert.True(Mod_Start.Initialise())
        gchlHandler.SuppressMessages = True
    End Sub

    ''' <summary>
    ''' Runs acnForm once on the first shown form of type T (named sName, when one is given): a modal
    ''' dialog the code under test opens.
    ''' </summary>
    Friend Sub WhenShown(Of T As Form)(ByVal acnForm As Action(Of T), Optional ByVal sName As String = Nothing)
        Dim hndIdle As EventHandler = Nothing
        hndIdle = Sub()
                      Dim frmShown As T = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(frm) frm.Visible AndAlso (sName Is Nothing OrElse frm.Name = sName))
                      If frmShown Is Nothing Then Exit Sub
                      RemoveHandler Application.Idle, hndIdle
                      acnForm(frmShown)
                  End Sub
        AddHandler Application.Idle, hndIdle
    End Sub

End Module
