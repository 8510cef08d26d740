' Integration tests that run the server program against a settings file and database they prepare
' themselves, covering the refused licence check, the web host's file storage, the user control
' server's socket protocol, the server queue, the mail and print processors, the multicompany
' journal sync and the service installer. The shared Prepare does the one-time setup: it clears
' old files, writes Server.dat with one MAIN database, runs Mod_Global.Initialise and seeds the
' e-mail parameters. Everything that touches the database must come after Prepare. MainDatabase,
' RowCount and WaitFor let tests seed rows and poll for results that the server writes on its own
' threads. Tests that need the web host start a ServiceUnderTest and stop it in Finally. Tests of
' the user control server start Mod_Global.ucsServer directly on the port read from the settings.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports TalleRel
Imports Xunit

''' <summary>
''' The server (TalleRel) as clsService starts it, on the settings file the configuration tool writes
''' (IniFile) and the database stand-in: the refused licence check, and behind it the web host,
''' the user control server, the server queue, the e-mail and print processors and the installer.
''' </summary>
Public Class ServerTests
    ''' <summary>
    ''' Written into Server.dat as the server name. Tests expect it in the licence log message, as
    ''' the prefix of session names and as the installed service's name.
    ''' </summary>
    Private Const cServerName As String = "TALLEREL-TEST"
    ''' <summary>
    ''' The web host's port, written into Server.dat. Document URLs below are built on it.
    ''' </summary>
    Private Const cWebPort As Integer = 5181
    ''' <summary>
    ''' The user control server's port, written into Server.dat. The socket tests connect to it on
    ''' the loopback address.
    ''' </summary>
    Private Const cUserControlPort As Integer = 5182
    ''' <summary>
    ''' Stored in the EMAIL_SETUP row by Prepare and bound by the local listener in the mail test,
    ''' so the mail processor sends to the test.
    ''' </summary>
    Private Const cSmtpPort As Integer = 5183
    ''' <summary>
    ''' Set only at the end of Prepare, so the setup's work is done once per test process.
    ''' </summary>
    Private Shared _bPrepared As Boolean = False

    ''' <summary>
    ''' Once: work in the test folder, write Server.dat (one database, this machine) and run the
    ''' program's Initialise as Main does. The other server test classes start with it too.
    ''' </summary>
    Public Sub New()
        ' xUnit builds a new instance for every test, so this runs before each one. Prepare
        ' returns at once after its first full run.
        Prepare()
    End Sub

    ''' <summary>The server's settings (Prepare), then the client's start on them; bLogIn: the seed user logged in.</summary>
    Friend Shared Sub StartClient(ByVal bLogIn As Boolean)
        Prepare()
        ' The client reads the Server.dat that Prepare wrote, so Prepare has to run first.
        Assert.True(Client.Mod_Start.Initialise())
        ' Turned off on the client's handler only after Initialise has created it.
        Client.Mod_Start.gchlHandler.SuppressMessages = True
        If bLogIn Then Assert.True(Client.Mod_Start.gsecSecurity.Login("admin", "admin", False))
    End Sub

    Friend Shared Sub Prepare()
        ' Once a run has finished, later callers skip the whole setup.
        If _bPrepared Then Return
        ' The file names below are relative, so they resolve in the test output folder, where the
        ' server and client also look.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' Deleting these means a run does not start on a previous run's log, main database or
        ' licence file.
        For Each sFile As String In {"Log.dat", "LANTAVIA.sqlite", "License.dat"}
            If File.Exists(sFile) Then File.Delete(sFile)
        Next
        ' Loopback address plus the two ports, so the server and the client in this process reach
        ' each other.
        Dim typServerInfo As New IniFile.cls_ServerInfo With {.ServerName = cServerName, .ServerIP = "127.0.0.1", .ServerPort = cWebPort, .UserControlServerPort = cUserControlPort}
        ' Code MAIN is what login messages, DocumentStorage folder paths and SyncJournal use. Name
        ' LANTAVIA is what MainDatabase connects to.
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.DatabaseCode = "MAIN", .ServerIPAddress = "127.0.0.1", .ClientIPAddress = "127.0.0.1", .DatabaseName = "LANTAVIA", .UserName = "sa", .Password = "sa"})
        ' The file must be written before Initialise so that Initialise reads these values.
        Assert.True(New IniFile.Processor(Mod_Global.gchlHandler).WriteIniFile(typServerInfo))
        Mod_Global.Initialise()
        ' The e-mail settings, read once and kept: live mode and this machine's SMTP port (the line statuses are in the seed).
        Dim dbcMain As DBConnector.SQLServer = MainDatabase()
        ' One ExecSQL sends both INSERT statements as a single batch. Only the port is a
        ' parameter; the other values are literals.
        Assert.True(dbcMain.ExecSQL("INSERT INTO [Param] ([Param], [Code], [TextField1]) VALUES ('SYS_PREFERENCES', 'LIVE_MODE', '1') " &
                                    "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [NumField1], [NumField6]) VALUES ('EMAIL_SETUP', 'SMTP', 'server@example.com', '127.0.0.1', @Port, 1)",
                                    New Hashtable From {{"@Port", cSmtpPort}}))
        ' Closed before the flag is set. If any assertion above fails, _bPrepared stays False and
        ' the next test runs the whole setup again.
        dbcMain.CloseDatabase()
        _bPrepared = True
    End Sub

    ''' <summary>
    ''' Opens a new connection on every call. The caller has to call CloseDatabase, as RowCount and
    ''' the tests do.
    ''' </summary>
    Friend Shared Function MainDatabase() As DBConnector.SQLServer
        Dim dbcMain As New DBConnector.SQLServer
        Assert.True(dbcMain.OpenConnection("127.0.0.1", 0, "LANTAVIA", "sa", "sa", ""))
        Return dbcMain
    End Function

    Friend Shared Function RowCount(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As Integer
        Dim dbcMain As DBConnector.SQLServer = MainDatabase()
        ' Counts the rows of the first returned table. htParameters may be Nothing for a query
        ' without parameters.
        Dim iCount As Integer = dbcMain.GetDataSet(sSQL, "Table", htParameters).Tables(0).Rows.Count
        dbcMain.CloseDatabase()
        Return iCount
    End Function

    ''' <summary>
    ''' Checks the condition before each pause, up to 100 times with 200 ms between checks, so it
    ''' gives up after about 20 seconds. A condition that is already true returns at once.
    ''' </summary>
    Friend Shared Function WaitFor(ByVal fnDone As Func(Of Boolean)) As Boolean
        For iCount As Integer = 1 To 100
            If fnDone() Then Return True
            Threading.Thread.Sleep(200)
        Next
        Return False
    End Function

    <Fact>
    Public Sub StartServerStopsAtTheRefusedLicenceAndLogsVersionAndRefusal()
        Dim typServer As New clsServer
        ' Runs the start synchronously on the test thread, so its outcome is known once the call
        ' returns.
        typServer.StartServer()

        ' The licence check refuses, so the start never reaches the point of marking the server
        ' started.
        Assert.False(typServer.ServerStarted)
        ' The version the log reports must match the server assembly's informational version.
        ' First throws if the assembly has no such attribute.
        Assert.Equal(GetType(clsServer).Assembly.GetCustomAttributes(GetType(Reflection.AssemblyInformationalVersionAttribute), False).Cast(Of Reflection.AssemblyInformationalVersionAttribute).First.InformationalVersion,
                     Mod_Global._Log.GetVersion())
        ' Reads the log through the log system's own connector. Rows(0) below requires at least
        ' one row from the licence check.
        Dim dtsLog As DataSet = LogSystem.clsGlobal.gdbcConnector.GetDataSet("SELECT * FROM [SystemLog] WHERE [Source] = 'IsLicenseOk'")
        ' The message names the server from Server.dat in brackets.
        Assert.Contains("Licence check failed for server [" & cServerName & "]", dtsLog.Tables(0).Rows(0).Item("Description").ToString)
        ' The user control server behind the check was not started.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", cUserControlPort).Close())
    End Sub

    ''' <summary>
    ''' Subclass that exposes the protected OnStart and OnStop, so tests drive the service the way
    ''' the service manager would.
    ''' </summary>
    Friend Class ServiceUnderTest
        Inherits clsService
        Friend Sub StartAsServiceManagerDoes()
            ' The start arguments are not used here, so Nothing is passed.
            OnStart(Nothing)
        End Sub
        ''' <summary>
        ''' Once the server's own start has ended (it stops at the refused licence), as it has long
        ''' before a service is stopped: OnStop aborts that thread, and an abort landing in its
        ''' database work can leave the next test waiting.
        ''' </summary>
        Friend Sub StopAsServiceManagerDoes()
            ' Reads the private thrServer field by reflection and waits up to 30 seconds for it.
            ' If the field is renamed, GetField returns Nothing and this line throws. The result
            ' of Join is ignored, so OnStop runs even if the thread is still alive.
            CType(GetType(clsService).GetField("thrServer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me), Threading.Thread).Join(TimeSpan.FromSeconds(30))
            OnStop()
        End Sub
    End Class

    <Fact>
    Public Sub WebHostStoresAPostedFileGivesItBackAndDeletesIt()
        ' Starting the service brings up the web host, and the Finally always stops it so the port
        ' is free for the next test.
        Dim svcServer As New ServiceUnderTest
        svcServer.StartAsServiceManagerDoes()
        Try
            Dim apiHelper As New CommonLibrary.APIHelper
            ' Each action name is appended to this base.
            Dim sUrl As String = "http://127.0.0.1:" & cWebPort & "/api/DocumentStorage/"
            ' The clients name Windows folders, ending in a backslash.
            Dim sFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PODImages") & "\"
            ' The request carries the target folder, the file name and four bytes whose exact
            ' values are checked on the way back.
            Dim typRequest As New PostFileRequest With {.Data = New cls_FileStructure With {.DirectoryFullPath = sFolder, .Filename = "POD_C100_1.png", .FileContent = {1, 2, 3, 250}}}

            ' Writes the file on the server side into the given folder.
            Assert.True(apiHelper.SaveFile(sUrl & "SaveFile", typRequest).IsSuccessStatusCode)

            ' GetFile takes the full path, folder plus name, which is why sFolder ends in a
            ' separator.
            Dim hrmAnswer As Http.HttpResponseMessage = apiHelper.GetFile(sUrl & "GetFile", sFolder & "POD_C100_1.png")
            Assert.True(hrmAnswer.IsSuccessStatusCode)
            ' The body is the JSON form of cls_FileStructure. Reading .Result blocks until the
            ' content has arrived.
            Dim typFile As cls_FileStructure = Newtonsoft.Json.JsonConvert.DeserializeObject(Of cls_FileStructure)(hrmAnswer.Content.ReadAsStringAsync.Result)
            Assert.Equal(New Byte() {1, 2, 3, 250}, typFile.FileContent)
            Assert.Equal("POD_C100_1.png", typFile.Filename)
            ' A name that was never saved is answered with 404, not an empty file.
            Assert.Equal(HttpStatusCode.NotFound, apiHelper.GetFile(sUrl & "GetFile", sFolder & "POD_NONE.png").StatusCode)

            Assert.True(apiHelper.DeleteFile(sUrl & "DeleteFile", sFolder & "POD_C100_1.png").IsSuccessStatusCode)
            ' The same path now gives 404, which shows the delete removed the file rather than
            ' only answering success.
            Assert.Equal(HttpStatusCode.NotFound, apiHelper.GetFile(sUrl & "GetFile", sFolder & "POD_C100_1.png").StatusCode)
        Finally
            svcServer.StopAsServiceManagerDoes()
        End Try
    End Sub

    <Fact>
    Public Sub ClientSavesADocumentOnTheWebHostReadsItBackAndRemovesIt()
        Dim svcServer As New ServiceUnderTest
        ' Each test starts its own service instance and stops it in Finally.
        svcServer.StartAsServiceManagerDoes()
        Try
            ' The client's start on the same Server.dat gives the web host's address and the database's code.
            StartClient(False)
            ' The test sets both the content and its changed flag, then expects the insert to
            ' place the file on the web host.
            Dim typDocument As New cls_DocumentStorage With {.Description = "Invoice 42", .Filename = "Invoice 42.pdf", ._FileContent = {37, 80, 68, 70}, ._FileContent_Changed = True}
            Assert.True(DBStructure.clsDocumentStorage.InsertDocumentStorage(typDocument, Client.Mod_Start.gtypConnection))
            ' Stored at DocumentStorage\MAIN\<ID>\<Filename> under the server's base folder, using
            ' the ID the insert assigned to the document.
            Assert.True(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DocumentStorage", "MAIN", CStr(typDocument.ID), "Invoice 42.pdf")))

            Dim sCopy As String = Path.Combine(Path.GetTempPath(), "Invoice 42 copy.pdf")
            ' Fetches the stored content by document ID and writes it to a temp path.
            Assert.True(DBStructure.clsDocumentStorage.SaveFileToLocalDisk(typDocument.ID, sCopy, Client.Mod_Start.gtypConnection))
            Assert.Equal(New Byte() {37, 80, 68, 70}, File.ReadAllBytes(sCopy))

            Assert.True(DBStructure.clsDocumentStorage.DeleteDocumentStorage(typDocument, Client.Mod_Start.gtypConnection))
            ' The delete removes the document's whole ID folder, not just the file.
            Assert.False(Directory.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DocumentStorage", "MAIN", CStr(typDocument.ID))))
        Finally
            svcServer.StopAsServiceManagerDoes()
        End Try

        ' With the web host stopped the file cannot be sent, and the save says so.
        Dim typUnsent As New cls_DocumentStorage With {.Description = "Invoice 43", .Filename = "Invoice 43.pdf", ._FileContent = {37, 80, 68, 70}, ._FileContent_Changed = True}
        ' The client state from StartClient in the Try still applies. With the host down the
        ' insert returns False.
        Assert.False(DBStructure.clsDocumentStorage.InsertDocumentStorage(typUnsent, Client.Mod_Start.gtypConnection))
    End Sub

    <Fact>
    Public Sub ClientCopiesASupportNoteFromTheWebHostAndKeepsTheLocalFileWhenTheHostHasNone()
        Dim svcServer As New ServiceUnderTest
        svcServer.StartAsServiceManagerDoes()
        Try
            ' Started after the service so the client can reach the web host.
            StartClient(False)
            ' The notes' folder on the server is the SUPPORT_LOCATION row that the description names.
            Dim sFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SupportNotes") & "\"
            Dim dbcMain As DBConnector.SQLServer = MainDatabase()
            ' SaveRTFToLocalDisk finds the folder through this row. Description is the name passed
            ' to it, and TextField1 is the folder.
            Assert.True(dbcMain.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('SUPPORT_LOCATION', 'NOTES', 'DocumentSupportNotePathway', @Folder)",
                                        New Hashtable From {{"@Folder", sFolder}}))
            dbcMain.CloseDatabase()
            Dim typRequest As New PostFileRequest With {.Data = New cls_FileStructure With {.DirectoryFullPath = sFolder, .Filename = "Note 7.rtf", .FileContent = {123, 92, 114, 116, 102}}}
            ' The note is posted straight to the web host, so only the copy step goes through the
            ' client.
            Assert.True(New CommonLibrary.APIHelper().SaveFile("http://127.0.0.1:" & cWebPort & "/api/DocumentStorage/SaveFile", typRequest).IsSuccessStatusCode)

            Dim sCopy As String = Path.Combine(Path.GetTempPath(), "Note 7 copy.rtf")
            ' The description selects the SUPPORT_LOCATION row. The folder it gives plus the note
            ' name is fetched and written to sCopy.
            Assert.True(DBStructure.clsDocument_Support_Note.SaveRTFToLocalDisk("Note 7.rtf", sCopy, "DocumentSupportNotePathway", Client.Mod_Start.gtypConnection))
            Assert.Equal(New Byte() {123, 92, 114, 116, 102}, File.ReadAllBytes(sCopy))

            ' A note the web host does not have is not copied: the local file keeps its content and the copy says so.
            Assert.False(DBStructure.clsDocument_Support_Note.SaveRTFToLocalDisk("Note 8.rtf", sCopy, "DocumentSupportNotePathway", Client.Mod_Start.gtypConnection))
            ' The failed copy left the file from the earlier copy untouched.
            Assert.Equal(New Byte() {123, 92, 114, 116, 102}, File.ReadAllBytes(sCopy))
        Finally
            svcServer.StopAsServiceManagerDoes()
        End Try
    End Sub

    ''' <summary>
    ''' Sends one message ended by character 4. Reads in 1 KB chunks until the answer contains that
    ''' character or the server closes the connection, then strips trailing terminators. For
    ''' example, an answer of "5" &amp; Chr(29) &amp; Chr(4) comes back as "5" &amp; Chr(29).
    ''' </summary>
    Private Shared Function Exchange(ByVal stmClient As NetworkStream, ByVal sMessage As String) As String
        Dim bytMessage() As Byte = Encoding.UTF8.GetBytes(sMessage & Chr(4))
        stmClient.Write(bytMessage, 0, bytMessage.Length)
        Dim sbAnswer As New StringBuilder
        Dim bytBuffer(1023) As Byte
        ' A reply that does not arrive within 20 seconds makes Read throw instead of hanging the
        ' test.
        stmClient.ReadTimeout = 20000
        Do
            Dim iRead As Integer = stmClient.Read(bytBuffer, 0, bytBuffer.Length)
            ' A zero-byte read means the server closed the connection, so the text received so far
            ' is returned.
            If iRead = 0 Then Exit Do
            sbAnswer.Append(Encoding.UTF8.GetString(bytBuffer, 0, iRead))
        Loop Until sbAnswer.ToString.Contains(Chr(4))
        Return sbAnswer.ToString.TrimEnd(Chr(4))
    End Function

    <Fact>
    Public Sub UserControlServerLogsAUserInAndClearsTheSessionOnDisconnect()
        ' Loads Server.dat into ServerInfo so the user control server listens on the configured
        ' address and port without the service being started.
        Mod_Global._IniFileProcessor.LoadIniFile(Mod_Global.ServerInfo.IniFileInfo, True, False)
        Mod_Global.ucsServer.IPAddress = Mod_Global.ServerInfo.IniFileInfo.ServerIP
        Mod_Global.ucsServer.PortNo = Mod_Global.ServerInfo.IniFileInfo.UserControlServerPort
        Assert.True(Mod_Global.ucsServer.StartServer())
        Try
            Dim sUser As String = "admin", sPassword As String = "admin", sWrong As String = "wrong"
            ' Each credential is passed to gEncryption.Encrypt before it goes into a login
            ' message. The return value is not used.
            Mod_Global.gEncryption.Encrypt(sUser)
            Mod_Global.gEncryption.Encrypt(sPassword)
            Mod_Global.gEncryption.Encrypt(sWrong)
            Dim sSessionName As String
            Using tcpClient As New TcpClient("127.0.0.1", cUserControlPort)
                Dim stmClient As NetworkStream = tcpClient.GetStream()
                ' A login message is the command number, character 29, then user, password,
                ' version, machine name and database code joined by character 30. A wrong password
                ' is answered with SendInvalidLogin and an empty field after the separator.
                Assert.Equal(CInt(Winsock.Winsock_Command.SendInvalidLogin) & Chr(29),
                             Exchange(stmClient, CInt(Winsock.Winsock_Command.SendLoginDetails) & Chr(29) & String.Join(Chr(30), sUser, sWrong, "1.0", "PC-1", "MAIN")))

                ' A successful answer splits on character 29 into the command number and the
                ' session name.
                Dim aryAnswer() As String = Exchange(stmClient, CInt(Winsock.Winsock_Command.SendLoginDetails) & Chr(29) & String.Join(Chr(30), sUser, sPassword, "1.0", "PC-1", "MAIN")).Split(Chr(29))
                Assert.Equal(CStr(CInt(Winsock.Winsock_Command.SendLoginSuccessful)), aryAnswer(0))
                sSessionName = aryAnswer(1)
                Assert.StartsWith(cServerName & ":", sSessionName)
                ' The server answers first and then lists the user.
                Assert.True(WaitFor(Function() RowCount("SELECT * FROM [LoggedInUser] WHERE [MachineName] = 'PC-1' AND [SessionName] = '" & sSessionName & "'") = 1))
            End Using

            ' Disposing the client closes the connection, and the server then removes the
            ' session's row. This is polled because it happens on the server's thread.
            Assert.True(WaitFor(Function() RowCount("SELECT * FROM [LoggedInUser] WHERE [SessionName] = '" & sSessionName & "'") = 0))
        Finally
            ' Stopped in Finally so the port is free for the next socket test.
            Mod_Global.ucsServer.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub UserControlServerForcesASessionOffOnlyForALoggedInUser()
        Mod_Global._IniFileProcessor.LoadIniFile(Mod_Global.ServerInfo.IniFileInfo, True, False)
        Mod_Global.ucsServer.IPAddress = Mod_Global.ServerInfo.IniFileInfo.ServerIP
        Mod_Global.ucsServer.PortNo = Mod_Global.ServerInfo.IniFileInfo.UserControlServerPort
        Assert.True(Mod_Global.ucsServer.StartServer())
        Try
            Dim sUser As String = "admin", sPassword As String = "admin"
            Mod_Global.gEncryption.Encrypt(sUser)
            Mod_Global.gEncryption.Encrypt(sPassword)
            ' The same login message is reused for both connections.
            Dim sLogin As String = CInt(Winsock.Winsock_Command.SendLoginDetails) & Chr(29) & String.Join(Chr(30), sUser, sPassword, "1.0", "PC-1", "MAIN")
            Using tcpFirst As New TcpClient("127.0.0.1", cUserControlPort), tcpSecond As New TcpClient("127.0.0.1", cUserControlPort)
                ' The first connection logs in, and its session name is the target of the
                ' force-logoff.
                Dim sSessionName As String = Exchange(tcpFirst.GetStream(), sLogin).Split(Chr(29))(1)
                Dim sCountSession As String = "SELECT * FROM [LoggedInUser] WHERE [SessionName] = '" & sSessionName & "'"
                Assert.True(WaitFor(Function() RowCount(sCountSession) = 1))
                ' The force-logoff names the target session and a machine name, separated by
                ' character 30.
                Dim sForceLogoff As String = CInt(Winsock.Winsock_Command.ForceLogoff) & Chr(29) & sSessionName & Chr(30) & "PC-2"

                ' Not logged in: the request is dropped (the licence count that follows on the same connection answers after it).
                Dim bytForceLogoff() As Byte = Encoding.UTF8.GetBytes(sForceLogoff & Chr(4))
                ' Written without waiting, because a dropped request gets no answer. The
                ' licence-count exchange that follows is answered in order, so once it returns the
                ' force-logoff has already been handled.
                tcpSecond.GetStream().Write(bytForceLogoff, 0, bytForceLogoff.Length)
                Exchange(tcpSecond.GetStream(), CInt(Winsock.Winsock_Command.GetLicensesInUse) & Chr(29))
                ' Checked once, not polled. The earlier exchange guarantees the dropped request
                ' has already been processed.
                Assert.Equal(1, RowCount(sCountSession))

                ' Logged in as the super user, the same request forces the first session off.
                Exchange(tcpSecond.GetStream(), sLogin)
                ' Now logged in, the second connection sends the same bytes. The removal happens
                ' on the server's thread, hence WaitFor.
                tcpSecond.GetStream().Write(bytForceLogoff, 0, bytForceLogoff.Length)
                Assert.True(WaitFor(Function() RowCount(sCountSession) = 0))
            End Using
        Finally
            Mod_Global.ucsServer.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub UserControlServerAnswersAFastLoginWithItsSession()
        Mod_Global._IniFileProcessor.LoadIniFile(Mod_Global.ServerInfo.IniFileInfo, True, False)
        Mod_Global.ucsServer.IPAddress = Mod_Global.ServerInfo.IniFileInfo.ServerIP
        Mod_Global.ucsServer.PortNo = Mod_Global.ServerInfo.IniFileInfo.UserControlServerPort
        Assert.True(Mod_Global.ucsServer.StartServer())
        Try
            Dim sUser As String = "admin", sPassword As String = "admin"
            Mod_Global.gEncryption.Encrypt(sUser)
            Mod_Global.gEncryption.Encrypt(sPassword)
            Using tcpClient As New TcpClient("127.0.0.1", cUserControlPort)
                ' The SuppressMaxUserAlert form of the login is answered with SuccessfulFastLogin
                ' instead of SendLoginSuccessful, followed by the session name.
                Dim aryAnswer() As String = Exchange(tcpClient.GetStream(), CInt(Winsock.Winsock_Command.SendLoginDetailsSuppressMaxUserAlert) & Chr(29) & String.Join(Chr(30), sUser, sPassword, "1.0", "PC-1", "MAIN")).Split(Chr(29))
                Assert.Equal(CStr(CInt(Winsock.Winsock_Command.SuccessfulFastLogin)), aryAnswer(0))
                Assert.StartsWith(cServerName & ":", aryAnswer(1))
            End Using
        Finally
            Mod_Global.ucsServer.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub ServerTasksProcessAQueueEntryAndRemoveIt()
        Dim dbcMain As DBConnector.SQLServer = MainDatabase()
        ' One queue entry for a consignment with reference ID 1, no attempts yet, not suspended
        ' and not being processed.
        Assert.True(dbcMain.ExecSQL("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [NumberAttempts], [SuspendedFlag], [CurrentlyProcessing], [UserID]) VALUES (" &
                                    CInt(eServerQueueReferenceType.Consignment) & ", 1, 99, GETDATE(), 0, 0, 0, 1)"))
        dbcMain.CloseDatabase()

        ' The call's own success is asserted separately from the entry's removal, which is polled
        ' below.
        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(WaitFor(Function() RowCount("SELECT * FROM [ServerQueue]") = 0))
    End Sub

    ''' <summary>
    ''' Finds the Param row ID for a status by its NumField1 value. Rows(0) requires the seed to
    ''' have that status.
    ''' </summary>
    Private Shared Function StatusID(ByVal eStatus As EnumEmailLogDetailStatus) As Long
        Dim dbcMain As DBConnector.SQLServer = MainDatabase()
        Dim lID As Long = CLng(dbcMain.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = 'EMAILLOGDETAIL_STATUS' AND [NumField1] = @Value", "Table", New Hashtable From {{"@Value", CInt(eStatus)}}).Tables(0).Rows(0)(0))
        dbcMain.CloseDatabase()
        Return lID
    End Function

    ''' <summary>
    ''' An SMTP server on this machine that takes one message and returns the conversation.
    ''' </summary>
    Friend Shared Function ReceiveOneMail(ByVal tcpListener As TcpListener) As String
        ' Accepts a single connection and greets with 220. Every line the client sends, message
        ' body included, is recorded, which is what lets the test search for recipient and
        ' subject. DATA gets 354, then lines are read up to the lone "." and answered with 250.
        ' QUIT gets 221 and ends the session, any other command gets 250, and a closed connection
        ' also ends it.
        Dim sbConversation As New StringBuilder
        Using tcpClient As TcpClient = tcpListener.AcceptTcpClient()
            Dim stmClient As NetworkStream = tcpClient.GetStream()
            Dim srdClient As New StreamReader(stmClient, Encoding.ASCII)
            Dim swrClient As New StreamWriter(stmClient, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            swrClient.WriteLine("220 localhost")
            Do
                Dim sLine As String = srdClient.ReadLine()
                If sLine Is Nothing Then Exit Do
                sbConversation.AppendLine(sLine)
                ' The command is the first space-separated word in upper case, so "MAIL FROM:<x>"
                ' is matched as MAIL.
                Select Case sLine.Split(" "c)(0).ToUpper
                    Case "DATA"
                        swrClient.WriteLine("354 go on")
                        Do
                            sLine = srdClient.ReadLine()
                            sbConversation.AppendLine(sLine)
                        Loop Until sLine Is Nothing OrElse sLine = "."
                        swrClient.WriteLine("250 queued")
                    Case "QUIT"
                        swrClient.WriteLine("221 bye")
                        Exit Do
                    Case Else
                        swrClient.WriteLine("250 ok")
                End Select
            Loop
        End Using
        Return sbConversation.ToString
    End Function

    <Fact>
    Public Sub MailServerSendsAWaitingLineToItsReceiverAndCompletesIt()
        Dim dbcMain As DBConnector.SQLServer = MainDatabase()
        Assert.True(dbcMain.ExecSQL("INSERT INTO [EmailLogHeader] ([RunningNo]) VALUES ('T1')"))
        ' Takes the highest ID as the header just inserted.
        Dim lHeaderID As Long = CLng(dbcMain.GetDataSet("SELECT MAX([ID]) FROM [EmailLogHeader]").Tables(0).Rows(0)(0))
        ' The line's status and group status both start at the Waiting status ID.
        Assert.True(dbcMain.ExecSQL("INSERT INTO [EmailLogLines] ([HeaderID], [Subject], [Emailbody], [StatusID], [GroupStatusID]) VALUES (@Header, 'Invoice 42', 'Please find it attached.', @Waiting, @Waiting)",
                                    New Hashtable From {{"@Header", lHeaderID}, {"@Waiting", StatusID(EnumEmailLogDetailStatus.Waiting)}}))
        Dim lLineID As Long = CLng(dbcMain.GetDataSet("SELECT MAX([ID]) FROM [EmailLogLines]").Tables(0).Rows(0)(0))
        Assert.True(dbcMain.ExecSQL("INSERT INTO [EmailLogLineAddress] ([EmailLogLineID], [EmailAddress], [StatusID]) VALUES (@Line, 'customer@example.com', @Waiting)",
                                    New Hashtable From {{"@Line", lLineID}, {"@Waiting", StatusID(EnumEmailLogDetailStatus.Waiting)}}))
        dbcMain.CloseDatabase()

        ' Listening starts before the mail processor starts, so its connection is not refused.
        Dim tcpListener As New TcpListener(IPAddress.Loopback, cSmtpPort)
        tcpListener.Start()
        Try
            ' AcceptTcpClient blocks, so the receiver runs on a worker task while the mail
            ' processor runs here.
            Dim tskMail As Task(Of String) = Task.Run(Function() ReceiveOneMail(tcpListener))
            Call New SystemFunction.clsMailServer().Start()

            ' Waits up to 30 seconds for the conversation to end.
            Assert.True(tskMail.Wait(30000))
            Assert.Contains("RCPT TO:<customer@example.com>", tskMail.Result)
            Assert.Contains("Subject: Invoice 42", tskMail.Result)
            ' The status update may follow the send, so it is polled.
            Assert.True(WaitFor(Function() RowCount("SELECT * FROM [EmailLogLines] WHERE [ID] = @Line AND [StatusID] = @Completed",
                                                    New Hashtable From {{"@Line", lLineID}, {"@Completed", StatusID(EnumEmailLogDetailStatus.Completed)}}) = 1))
        Finally
            ' Stop in Finally releases the SMTP port even if an assertion fails.
            tcpListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub PrintServerPrintsAQueuedRequestAndRemovesIt()
        Dim dbcMain As DBConnector.SQLServer = MainDatabase()
        ' A request for one copy of consignment document 1.
        Assert.True(dbcMain.ExecSQL("INSERT INTO [PrintRequest] ([DocumentID], [DocumentType], [RequestDate], [UserID], [Copies]) VALUES (1, " & CInt(EnumPrintRequestDocumentType.Consignment) & ", GETDATE(), 1, 1)"))
        dbcMain.CloseDatabase()

        Call New SystemFunction.clsPrintServer().Start()

        ' The request's row is removed once it has been handled.
        Assert.True(WaitFor(Function() RowCount("SELECT * FROM [PrintRequest]") = 0))
    End Sub

    <Fact>
    Public Sub SyncJournalBringsAChildJournalIntoTheParentOnceOnTheMappedAccounts()
        ' A second database in the settings file: the child company SYNCCHILD, a stand-in database of its own.
        If File.Exists("SYNCCHILD.sqlite") Then File.Delete("SYNCCHILD.sqlite")
        ' Loads the current settings so the added database goes in beside MAIN rather than
        ' replacing it.
        Dim typServerInfo As New IniFile.cls_ServerInfo
        Assert.True(New IniFile.Processor(Mod_Global.gchlHandler).LoadIniFile(typServerInfo, True, True))
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.DatabaseCode = "SYNCCHILD", .ServerIPAddress = "127.0.0.1", .ClientIPAddress = "127.0.0.1", .DatabaseName = "SYNCCHILD", .UserName = "sa", .Password = "sa"})
        Assert.True(New IniFile.Processor(Mod_Global.gchlHandler).WriteIniFile(typServerInfo))
        Try
            Dim dbcChild As New DBConnector.SQLServer
            Assert.True(dbcChild.OpenConnection("127.0.0.1", 0, "SYNCCHILD", "sa", "sa", ""))
            ' Identity gives the new row's ID, which the journal lines refer to. AccountID 11 is
            ' what the mapping matches on.
            Assert.True(dbcChild.ExecSQL("INSERT INTO [FMS_GL_Account] ([AccountID], [GL_AccountNo]) VALUES (11, '4-1000')"))
            Dim lChildGLAccountID As Long = dbcChild.Identity
            Assert.True(dbcChild.ExecSQL("INSERT INTO [FMS_JournalHeader] ([JournalNo], [JournalDate], [Amount], [Active]) VALUES ('CJ1', '2026-03-01', 100, 1)"))
            Dim lChildJournalID As Long = dbcChild.Identity
            ' Two lines on the same account and cost centre 5, for +100 and -100.
            Assert.True(dbcChild.ExecSQL("INSERT INTO [FMS_JournalDetail] ([JournalHeaderID], [JournalLineNo], [GL_LocationID], [GL_AccountID], [Amount]) VALUES (" & lChildJournalID & ", 1, 5, " & lChildGLAccountID & ", 100) " &
                                         "INSERT INTO [FMS_JournalDetail] ([JournalHeaderID], [JournalLineNo], [GL_LocationID], [GL_AccountID], [Amount]) VALUES (" & lChildJournalID & ", 2, 5, " & lChildGLAccountID & ", -100)"))
            dbcChild.CloseDatabase()
            ' The parent knows the child, its account 11 as its own 21 and its cost centre 5 as 7.
            Dim dbcMain As DBConnector.SQLServer = MainDatabase()
            ' The child is known by its company code, which matches the DatabaseCode just written
            ' to Server.dat.
            Assert.True(dbcMain.ExecSQL("INSERT INTO [CompanyChild] ([CompanyCode]) VALUES ('SYNCCHILD')"))
            Dim lCompanyChildID As Long = dbcMain.Identity
            Assert.True(dbcMain.ExecSQL("INSERT INTO [FMS_GL_Account] ([AccountID], [GL_AccountNo]) VALUES (21, '9-1000')"))
            Dim lParentGLAccountID As Long = dbcMain.Identity
            ' Maps the child's account 11 to the parent's 21 and cost centre 5 to 7.
            Assert.True(dbcMain.ExecSQL("INSERT INTO [ChildAccountMapping] ([CompanyChildID], [ChildAccountID], [AccountID]) VALUES (" & lCompanyChildID & ", 11, 21) " &
                                        "INSERT INTO [ChildCostCentreMapping] ([CompanyChildID], [ChildCostCentreID], [CostCentreID]) VALUES (" & lCompanyChildID & ", 5, 7)"))
            dbcMain.CloseDatabase()

            Multicompany.clsMulticompany.SyncJournal("MAIN", "")
            ' The second call checks that syncing again does not bring the journal in twice.
            Multicompany.clsMulticompany.SyncJournal("MAIN", "")

            Assert.Equal(1, RowCount("SELECT * FROM [FMS_JournalHeader] WHERE [JournalNo] = 'CJ1'"))
            ' Both lines must now carry the parent's own account row ID and cost centre 7. For
            ' example, child account 11 maps to parent account 21, whose row ID is
            ' lParentGLAccountID.
            Assert.Equal(2, RowCount("SELECT * FROM [FMS_JournalDetail] INNER JOIN [FMS_JournalHeader] ON [FMS_JournalHeader].[ID] = [FMS_JournalDetail].[JournalHeaderID] " &
                                     "WHERE [JournalNo] = 'CJ1' AND [GL_AccountID] = " & lParentGLAccountID & " AND [GL_LocationID] = 7"))
        Finally
            ' Removes the last entry, which is SYNCCHILD added above, so later tests see only
            ' MAIN. The result of the write is not checked.
            typServerInfo.Databases.RemoveAt(typServerInfo.Databases.Count - 1)
            Call New IniFile.Processor(Mod_Global.gchlHandler).WriteIniFile(typServerInfo)
        End Try
    End Sub

    <Fact>
    Public Sub InstallerNamesTheServiceFromTheSettingsFileBesideTheServer()
        ' As an installer tool creates it: in a domain whose base folder is the tool's own.
        Dim sToolFolder As String = Path.Combine(Path.GetTempPath(), "InstallerTool")
        ' CreateDirectory does nothing if the folder already exists.
        Directory.CreateDirectory(sToolFolder)
        ' The database provider is found from any folder, as the real one is (machine-wide).
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.dll"), Path.Combine(sToolFolder, "SqlServerStandIn.dll"), True)
        ' The new domain's base folder is the temp tool folder, not the server's folder, while it
        ' shares the test's configuration file.
        Dim appTool As AppDomain = AppDomain.CreateDomain("InstallerTool", Nothing,
            New AppDomainSetup With {.ApplicationBase = sToolFolder, .ConfigurationFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile})
        Try
            ' Loads the server assembly from its own path inside the new domain and creates the
            ' installer there. The constructor then reads the settings file beside that assembly.
            Dim typInstaller As ProjectInstaller = CType(appTool.CreateInstanceFromAndUnwrap(GetType(ProjectInstaller).Assembly.Location, GetType(ProjectInstaller).FullName), ProjectInstaller)
            ' The service name comes from the ServerName in Server.dat beside the server, not from
            ' the tool's folder.
            Assert.Equal(cServerName, typInstaller.ServiceInstaller1.ServiceName)
            Assert.Equal(cServerName, typInstaller.ServiceInstaller1.DisplayName)
        Finally
            ' Unloaded in Finally so the loaded assembly and domain do not outlive the test.
            AppDomain.Unload(appTool)
        End Try
    End Sub
End Class
