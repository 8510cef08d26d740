' Each test drives a configuration form with FormDriver: text boxes are filled by name, Save or
' Add is clicked, and the message boxes that open are answered by queued steps, their text
' gathered in Messages. What was saved is then checked by opening a new form of the same kind,
' which reads the saved file back, or by loading Server.dat through the tool's own Processor. The
' constructor removes both data files and quietens the tool's global handler, so each test starts
' with nothing saved. One test runs the tool as a child process with a command line instead of its
' forms.
Imports CalteFen
Imports IniFile

''' <summary>
''' The server configuration tool's jobs, each through its forms as a user runs them. The forms
''' keep Server.dat and License.dat beside the program, here the test folder.
''' </summary>
Public Class ServerConfigTests

    ''' <summary>
    ''' The forms write beside the program, so every file check in these tests combines its file
    ''' name with this folder.
    ''' </summary>
    Private ReadOnly _sFolder As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so this set-up runs before every
    ''' test.
    ''' </summary>
    Public Sub New()
        ' frmServerConfig_MSAccess names its file relative to the current folder under Mono.
        Environment.CurrentDirectory = _sFolder
        ' File.Delete does nothing when the file is absent, so a first run and a run after an
        ' earlier test both start with no saved configuration.
        File.Delete(Path.Combine(_sFolder, "Server.dat"))
        File.Delete(Path.Combine(_sFolder, "License.dat"))
        ' The handler is a non-public static field of Mod_Global, so it is reached by reflection
        ' and set late-bound through Object.
        Dim chlHandler As Object = GetType(frmServerConfig_MSSQLSERVER).Assembly.GetType("CalteFen.Mod_Global") _
            .GetField("gchlHandler", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
        chlHandler.SuppressMessages = True
    End Sub

    ''' <summary>
    ''' Reads Server.dat as the tool does; the test fails at once if LoadIniFile returns False, so
    ''' callers can use the returned info without checking it.
    ''' </summary>
    Private Function LoadIni() As cls_ServerInfo
        Dim typServerInfo As cls_ServerInfo = Nothing
        Assert.True(New Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).LoadIniFile(typServerInfo, True, True))
        Return typServerInfo
    End Function

    <Fact>
    Public Sub MSSqlServer_RefusesEmptyName_SavesAndShowsAgain()
        Dim fdrDriver As New FormDriver
        Dim frmConfig As frmServerConfig_MSSQLSERVER = FormDriver.Shown(New frmServerConfig_MSSQLSERVER)
        ' With every box empty, the single CloseBox step answers the refusal; no Server.dat may be
        ' written.
        fdrDriver.Click(frmConfig, "btnSave", fdrDriver.CloseBox)
        Assert.Contains("Server Name cannot be empty.", fdrDriver.Messages)
        Assert.False(File.Exists(Path.Combine(_sFolder, "Server.dat")))

        ' SetText takes name and value in pairs, so each odd argument is a control name and the
        ' one after it is its text.
        FormDriver.SetText(frmConfig, "txtServerName", "SRV1", "txtUserControlPortNo", "3201", "txtDBServerIP_Server", "10.0.0.5",
                           "txtDBServerIP_Client", "10.0.0.6", "txtDBServerPort", "1433", "txtDBServerUsername", "sa",
                           "txtDBServerPassword", "secret", "txtDatabaseName", "LANTAVIA", "txtLicenseKey", "KEY-1")
        fdrDriver.Click(frmConfig, "btnSave", fdrDriver.CloseBox)
        Assert.Contains("Server Information has been saved.", fdrDriver.Messages)
        ' A successful save closes the form itself, which leaves it disposed.
        Assert.True(frmConfig.IsDisposed)

        ' A new form reads the file on opening, so these values prove the round trip through
        ' Server.dat.
        Dim frmAgain As frmServerConfig_MSSQLSERVER = FormDriver.Shown(New frmServerConfig_MSSQLSERVER)
        Assert.Equal("SRV1", FormDriver.Ctl(Of TextBox)(frmAgain, "txtServerName").Text)
        Assert.Equal("LANTAVIA", FormDriver.Ctl(Of TextBox)(frmAgain, "txtDatabaseName").Text)
        Assert.Equal("3201", FormDriver.Ctl(Of TextBox)(frmAgain, "txtUserControlPortNo").Text)
        Assert.Equal("KEY-1", FormDriver.Ctl(Of TextBox)(frmAgain, "txtLicenseKey").Text)
        frmAgain.Close()
        ' The stored key is only stored: the licence server still refuses it.
        Assert.False(New License_Security.License_Validation("LICENSE_VALIDATION_KEY").ValidateLicense("", "SRV1", New License_Security.LicenseInfoType))
    End Sub

    <Fact>
    Public Sub MultiSqlServer_AddsTwoDatabases_RefusesDuplicateCode()
        Dim fdrDriver As New FormDriver
        Dim frmConfig As frmServerConfig_MultiSQLServer = FormDriver.Shown(New frmServerConfig_MultiSQLServer)
        FormDriver.SetText(frmConfig, "txtServerName", "SRV2", "txtUserControlPortNo", "3201")

        ' One step only: the entry dialog is filled completely and saved, and no box may follow,
        ' since Click asserts the queue is empty afterwards.
        fdrDriver.Click(frmConfig, "btnAdd",
            Sub(frmEntry)
                FormDriver.SetText(frmEntry, "txtDatabaseCode", "A", "txtServerIPAddress", "10.0.0.5", "txtClientIPAddress", "10.0.0.6",
                                   "txtPortNo", "1433", "txtUserName", "sa", "txtPassword", "secret", "txtDatabaseName", "DB_A")
                FormDriver.Ctl(Of Button)(frmEntry, "btnSave").PerformClick()
            End Sub)
        ' The steps answer windows in the order they open. Name only, then save: refused for
        ' lacking a code. The box is closed, and the dialog is on top again and takes the next
        ' step. Code "a" is refused as a repeat of "A", so the check ignores case. The box is
        ' closed, then "B" is accepted.
        fdrDriver.Click(frmConfig, "btnAdd",
            Sub(frmEntry)
                FormDriver.SetText(frmEntry, "txtDatabaseName", "DB_B")
                FormDriver.Ctl(Of Button)(frmEntry, "btnSave").PerformClick()
            End Sub,
            fdrDriver.CloseBox,
            Sub(frmEntry)
                FormDriver.SetText(frmEntry, "txtDatabaseCode", "a")
                FormDriver.Ctl(Of Button)(frmEntry, "btnSave").PerformClick()
            End Sub,
            fdrDriver.CloseBox,
            Sub(frmEntry)
                FormDriver.SetText(frmEntry, "txtDatabaseCode", "B")
                FormDriver.Ctl(Of Button)(frmEntry, "btnSave").PerformClick()
            End Sub)
        Assert.Contains("If multiple databases are entered then a unique code must be given.", fdrDriver.Messages)
        Assert.Contains("Database Codes must be unique, this code has been used before, please change it.", fdrDriver.Messages)

        ' Save writes the server name and both databases kept by the form.
        fdrDriver.Click(frmConfig, "btnSave", fdrDriver.CloseBox)
        Assert.Contains("Server Information has been saved.", fdrDriver.Messages)

        Dim typServerInfo As cls_ServerInfo = LoadIni()
        Assert.Equal("SRV2", typServerInfo.ServerName)
        ' The databases come back in the order they were added.
        Assert.Equal({"A", "B"}, typServerInfo.Databases.Select(Function(d) d.DatabaseCode))
        Assert.Equal({"DB_A", "DB_B"}, typServerInfo.Databases.Select(Function(d) d.DatabaseName))
        ' The second entry's steps set only its name and code, yet its client address is expected
        ' to be 10.0.0.6.
        Assert.Equal("10.0.0.6", typServerInfo.Databases(1).ClientIPAddress)
    End Sub

    <Fact>
    Public Sub MSAccess_SavesAndReloadsPath()
        Dim fdrDriver As New FormDriver
        Dim frmConfig As frmServerConfig_MSAccess = FormDriver.Shown(New frmServerConfig_MSAccess)
        ' The path is stored as typed; the form does not check whether the file exists.
        FormDriver.SetText(frmConfig, "txtDatabaseName", "/srv/data/LANTAVIA.mdb")
        fdrDriver.Click(frmConfig, "btnSave", fdrDriver.CloseBox)
        Assert.Contains("Server Information has been saved.", fdrDriver.Messages)

        Dim frmAgain As frmServerConfig_MSAccess = FormDriver.Shown(New frmServerConfig_MSAccess)
        Assert.Equal("/srv/data/LANTAVIA.mdb", FormDriver.Ctl(Of TextBox)(frmAgain, "txtDatabaseName").Text)
        frmAgain.Close()
    End Sub

    ''' <summary>
    ''' Starts the running host executable with the tool's path as its first argument and the
    ''' command line as the second. The quotes keep each one a single argument, pipes included.
    ''' </summary>
    Private Sub RunWithCommandLine(ByVal sCommandLine As String)
        Dim psiStart As New ProcessStartInfo(Process.GetCurrentProcess.MainModule.FileName,
                                             """" & Path.Combine(_sFolder, "CalteFen.exe") & """ """ & sCommandLine & """")
        psiStart.UseShellExecute = False
        Using prcTool As Process = Process.Start(psiStart)
            ' A tool still running after 60000 ms (one minute), for example one waiting on a
            ' window, is killed so the run cannot hang, and the test fails.
            Dim bEnded As Boolean = prcTool.WaitForExit(60000)
            If Not bEnded Then prcTool.Kill()
            Assert.True(bEnded)
        End Using
    End Sub

    <Fact>
    Public Sub CommandLine_WritesIniWithoutWindow_AlsoAfterAnAccessSetUp()
        ' The test expects one database entry and a process that ends without any window being
        ' answered.
        RunWithCommandLine("|SERVERNAME=CMD1|CREATENEWDB=1")
        Dim typServerInfo As cls_ServerInfo = LoadIni()
        Assert.Equal("CMD1", typServerInfo.ServerName)
        Assert.Equal(1, typServerInfo.Databases.Count)

        ' Server.dat now says MS Access (DBTYPE=1); the SQL Server command line still goes to its form.
        Dim fdrDriver As New FormDriver
        Dim frmAccess As frmServerConfig_MSAccess = FormDriver.Shown(New frmServerConfig_MSAccess)
        FormDriver.SetText(frmAccess, "txtDatabaseName", "/srv/data/LANTAVIA.mdb")
        fdrDriver.Click(frmAccess, "btnSave", fdrDriver.CloseBox)
        RunWithCommandLine("|SERVERNAME=CMD9|CREATENEWDB=1")
        Assert.Equal("CMD9", LoadIni().ServerName)
    End Sub

    <Fact>
    Public Sub MSAccess_LanguageShownAndNoneChosen_SavesTheDefaultLanguage()
        Dim fdrDriver As New FormDriver
        ' The form is created but not yet shown, so the private field can be set before the form
        ' loads.
        Dim frmConfig As New frmServerConfig_MSAccess
        ' As the INCLUDELANGUAGE=1 switch on the tool's command line sets it.
        GetType(frmServerConfig_MSAccess).GetField("_IncludeLanguage", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(frmConfig, True)
        FormDriver.Shown(frmConfig)
        FormDriver.SetText(frmConfig, "txtDatabaseName", "/srv/data/LANTAVIA.mdb")
        fdrDriver.Click(frmConfig, "btnSave", fdrDriver.CloseBox)
        Assert.Contains("Server Information has been saved.", fdrDriver.Messages)

        ' Decrypt reports success, and the check after it reads sIniFile as plain KEY=value lines.
        Dim sIniFile As String = File.ReadAllText(Path.Combine(_sFolder, "Server.dat"))
        Assert.True(New CommonLibrary.Encryption("CommonLibrary.Encryption").Decrypt(sIniFile))
        ' The trailing vbCrLf pins the value: SYSTEMDEFAULTLANGUAGEID=10 would not match.
        Assert.Contains("SYSTEMDEFAULTLANGUAGEID=1" & vbCrLf, sIniFile)
    End Sub

End Class
