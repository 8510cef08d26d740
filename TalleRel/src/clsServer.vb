' Runs the server side of the application. StartServer reads the company code and journal interval
' from config, loads the ini file, checks the licence, starts the listener and tests each
' configured database. It then clears logged-in sessions, hashes passwords where needed, starts
' the mail, print and optional manifest processors, and creates up to three timers: journal sync,
' the periodic task pass and the data wizard schedule. The task pass starts one background thread
' per enabled queue for each database code. Each queue kind has a Shared running flag that is set
' before its thread starts and cleared by that worker's completion event; a new worker of a kind
' starts only while its flag is clear. Queue workers can raise reprice events, and the server
' queue hands back documents that this class reprices by type, while StopServer clears sessions,
' stops the listener, disposes the timers and raises Server_Stop.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.IO
Imports System.Threading
Imports LANTAVIA.Enums
Imports DBStructure

''' <summary>
''' Implements IRepriceConsignment through PriceConsignment, and this instance is passed to the
''' server queue processing as that object. The host's instance owns the timers;
''' ProcessTalleRelTasks also creates further instances just to run ProcessServerQueue on a worker
''' thread.
''' </summary>
Public Class clsServer
    Implements IRepriceConsignment
#Region "Events..."

    ''' <summary>
    ''' Raised at the end of StopServer, including the calls made when a startup check fails. The
    ''' sender is this instance and the event args are Nothing.
    ''' </summary>
    Public Event Server_Stop As System.EventHandler
    ''' <summary>
    ''' Raised by ProcessServerQueue from its Finally block, on the worker thread running it,
    ''' whether the queue succeeded or failed. The instance that started the worker listens so that
    ''' it can clear the Shared server-queue flag.
    ''' </summary>
    Public Event ProcessingComplete(sender As Object, e As System.EventArgs)

#End Region

#Region "Private Vars..."

    Private _sfServerFunctions As New SystemFunction.ServerFunctions
    Private _gLanguage As CentralHandlerLibrary.clsLanguage

    ''' <summary>
    ''' Re-entrancy guard for StopServer. It is still True while Server_Stop is being raised, so a
    ''' Server_Stop handler that calls StopServer again returns at once.
    ''' </summary>
    Private _bInStoppingService As Boolean = False
    Private _bServerStarted As Boolean = False

    ''' <summary>
    ''' Runs SyncJournal. It is created only when the ini lists more than one database, so it can be
    ''' Nothing when StopServer disposes the timers.
    ''' </summary>
    Private _tmrSyncJournal As System.Threading.Timer
    ''' <summary>
    ''' Runs ExecuteTalleRelTasks. It is created whenever startup gets past the ini, licence,
    ''' listener and database checks, because it also polls for the task interval being switched
    ''' back on.
    ''' </summary>
    Private _tmrTalleRelTasks As System.Threading.Timer
    ''' <summary>
    ''' Runs ExecuteDataWizardSchedule. It is not created when the data wizard interval read at
    ''' startup is 0.
    ''' </summary>
    Private _tmrDataWizardSchedule As System.Threading.Timer
    ''' <summary>
    ''' Filled from the COMPANY_CODE config value. It stays empty when that key is missing, and
    ''' SyncJournal then does nothing.
    ''' </summary>
    Private _sCompanyCode As String = ""
    ''' <summary>
    ''' Journal sync period in minutes. The default of 3 is kept when PROCESSING_INTERVAL_IN_MINUTES
    ''' is missing from config.
    ''' </summary>
    Private _iProcessingJournalInterval_Minutes As Integer = 3
    ''' <summary>
    ''' Task-pass period in seconds, refreshed by LoadProcessInterval before every pass. A value of
    ''' 0 means the pass is switched off, and its timer then polls every 10 seconds instead.
    ''' </summary>
    Private _iTalleRelProcessesInterval_Seconds As Integer = 120
    ''' <summary>
    ''' Data wizard period in seconds, refreshed by LoadProcessInterval. A value of 0 leaves the
    ''' data wizard timer stopped.
    ''' </summary>
    Private _iTalleRelDataWizardSchedulingInterval_Seconds As Integer = 120

    ''' <summary>
    ''' Busy flags for the three timer callbacks. Threading timers fire on pool threads, so a tick
    ''' can arrive while the previous run of the same callback is still working; such a tick sees
    ''' its flag set and returns without doing anything.
    ''' </summary>
    Private _bInSyncJournal As Boolean = False
    Private _bInExecuteTalleRelTasks As Boolean = False
    Private _bInDataWizardSchedule As Boolean = False

    Private _typEmailProcessor As New SystemFunction.clsMailServer
    Private _typPrintProcessor As New SystemFunction.clsPrintServer
    Private _typManifestProcessor As SystemFunction.clsManifestTemplateAutoCreationServer

    ''' <summary>
    ''' One flag per kind of background queue worker. They are Shared, so the extra instance created
    ''' for the server queue and the host instance see the same values. While a flag is set,
    ''' ProcessTalleRelTasks starts no further worker of that kind for any database.
    ''' </summary>
    Private Shared _bRunningManifestQueue As Boolean
    Private Shared _bRunningPickupQueue As Boolean
    Private Shared _bRunningPopQueue As Boolean
    Private Shared _bRunningDeliveryQueue As Boolean
    Private Shared _bRunningRejectPickupsQueue As Boolean
    Private Shared _bRunningRepickQueue As Boolean
    Private Shared _bRunningProcessSMS As Boolean
    Private Shared _bRunningServerQueue As Boolean
    Private Shared _bRunningConsignmentPhotosQueue As Boolean
    Private Shared _bRunningConsignmentPalletsQueue As Boolean
    Private Shared _bRunningEventPhotosQueue As Boolean

    ''' <summary>
    ''' Collects the worker threads started by ProcessTalleRelTasks. It is Shared like the running
    ''' flags, so every instance adds to the same bag.
    ''' </summary>
    Private Shared _bagCurrentRunningThreads As New System.Collections.Concurrent.ConcurrentBag(Of System.Threading.Thread)()

#End Region

#Region " Public Vars... "

    ''' <summary>
    ''' Becomes True only as the last step of a StartServer run that passed every check. StopServer
    ''' sets it back to False before doing anything else.
    ''' </summary>
    Public Property ServerStarted As Boolean

#End Region

#Region "Constructor process..."

    ''' <summary>
    ''' Constructor method. Constructor methods execute when a new instance of a class is
    ''' created.
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        ' Nothing is started here. The host must call StartServer to read configuration, open the
        ' listener and create the timers.
        ServerStarted = False
    End Sub

#End Region

#Region "Start server..."

    ''' <summary>
    ''' Each check after the ini load calls StopServer and returns on failure, in this order:
    ''' licence, listener, database test. Sessions are cleared and passwords hashed before any timer
    ''' is created, so no timer callback touches the databases ahead of that work. A missing config
    ''' value is reported through the handler but does not stop startup, and the field default stays
    ''' in place.
    ''' </summary>
    Friend Sub StartServer()
        Try
            ' GetConfig is called once for the Nothing test and again for the value. A missing key
            ' is reported, and startup carries on with _sCompanyCode empty.
            If IsNothing(GetConfig("COMPANY_CODE")) Then
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception("COMPANY_CODE Cannot be found in config file!"), MsgBoxStyle.Critical)
            Else
                _sCompanyCode = GetConfig("COMPANY_CODE").ToString()
            End If

            If IsNothing(GetConfig("PROCESSING_INTERVAL_IN_MINUTES")) Then
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception("PROCESSING_INTERVAL_IN_MINUTES Cannot be found in config file!"), MsgBoxStyle.Critical)
            Else
                ' Val parses the leading number of the config text. For example "5" gives 5, and
                ' text with no leading digits gives 0.
                _iProcessingJournalInterval_Minutes = Val(GetConfig("PROCESSING_INTERVAL_IN_MINUTES").ToString())
            End If

            ' The ini supplies the server address, ports, licence and database list used by every
            ' later step. If it fails to load, the Else branch stops the server without touching
            ' any database.
            If _IniFileProcessor.LoadIniFile(ServerInfo.IniFileInfo, True, False) Then
                ' The exception handlers are attached only once the ini has loaded. Exceptions
                ' raised before this point are not seen by ThreadExceptionHandler or
                ' UnHandledExceptionError.
                AddHandler Application.ThreadException, AddressOf ThreadExceptionHandler
                AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnHandledExceptionError

                _Log.UpdateVersion(Application.ProductVersion)

                ' The licence key and server name both come from the ini just loaded. A failed
                ' check stops the server before anything starts listening.
                If Not clsLicense.IsLicenseOk(ServerInfo.License.LicenseKey, ServerInfo.IniFileInfo.ServerName) Then
                    StopServer()
                    Exit Sub
                End If

                If Not StartServerListening() Then
                    StopServer()
                    Exit Sub
                End If

                ' Fails when the server-address test fails for the last database in the ini list,
                ' or when the list is empty. InitialiseSQLServerDataConnection explains how that
                ' result is reached.
                If Not InitialiseDatabaseConnection() Then
                    StopServer()
                    Exit Sub
                End If

                'Clean all existing user session
                CleanExistingUserSession()
                ' Runs on every start. HashPasswords checks each database's SystemInfo and only
                ' runs the password update where that check asks for it.
                HashPasswords()

                ' Journal sync runs only when the ini lists two or more databases. A due time of 0
                ' fires the first sync at once, and later syncs follow every
                ' _iProcessingJournalInterval_Minutes minutes, for example every 3 minutes by
                ' default.
                If ServerInfo.IniFileInfo.Databases.Count > 1 Then
                    _tmrSyncJournal = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf SyncJournal), Nothing, TimeSpan.FromSeconds(0), TimeSpan.FromMinutes(_iProcessingJournalInterval_Minutes))
                End If

                ' The mail and print processors start whenever startup reaches this point. The
                ' manifest template processor is created and started only when
                ' AutoCreateManifest.exe sits in the application's startup folder.
                _typEmailProcessor.Start()
                _typPrintProcessor.Start()
                If File.Exists(Application.StartupPath & "\AutoCreateManifest.exe") Then
                    _typManifestProcessor = New SystemFunction.clsManifestTemplateAutoCreationServer()
                    _typManifestProcessor.Start()
                End If

                ' The intervals must be loaded before the two timers below are created, because
                ' both timer decisions depend on them. If the ClientPreferences rows are not
                ' found, the field defaults of 120 seconds apply.
                LoadProcessInterval()

                ' With a positive interval the first pass runs at once. After that,
                ' ExecuteTalleRelTasks re-arms the timer itself at the end of each pass, so the
                ' period given here only matters until the first pass completes. With an interval
                ' of 0 the timer fires every 10 seconds, so the interval can be reloaded and
                ' passes can resume once it turns positive.
                If _iTalleRelProcessesInterval_Seconds > 0 Then
                    _tmrTalleRelTasks = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf ExecuteTalleRelTasks), Nothing, TimeSpan.FromSeconds(0), TimeSpan.FromSeconds(_iTalleRelProcessesInterval_Seconds))
                Else
                    _tmrTalleRelTasks = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf ExecuteTalleRelTasks), Nothing, TimeSpan.FromSeconds(10), TimeSpan.FromSeconds(10))
                End If

                ' When the data wizard interval is 0 at startup, this timer is never created, so
                ' the schedule cannot run until StartServer runs again.
                If _iTalleRelDataWizardSchedulingInterval_Seconds > 0 Then
                    _tmrDataWizardSchedule = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf ExecuteDataWizardSchedule), Nothing, TimeSpan.FromSeconds(0), TimeSpan.FromSeconds(_iTalleRelDataWizardSchedulingInterval_Seconds))
                End If

                ServerStarted = True
            Else
                StopServer()
            End If
        Catch iexError As Exception
            ' The four log lines carry the message, the stack trace, and the inner exception's
            ' message and stack, with prefixes a to d. StopServer is not called here, and
            ' ServerStarted stays False because it is set only as the last step of the Try.
            _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemError, System.Reflection.MethodBase.GetCurrentMethod().Name, "a" & iexError.Message, "")
            _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemError, System.Reflection.MethodBase.GetCurrentMethod().Name, "b" & iexError.StackTrace, "")

            If Not iexError.InnerException Is Nothing Then
                _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemError, System.Reflection.MethodBase.GetCurrentMethod().Name, "c" & iexError.InnerException.Message, "")
                _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemError, System.Reflection.MethodBase.GetCurrentMethod().Name, "d" & iexError.InnerException.StackTrace, "")
            End If

            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Stop server..."

    ''' <summary>
    ''' Called by the host, or by StartServer when a check fails. Sessions are cleared first so that
    ''' no LoggedInUser rows outlive the server, then the listener is stopped, the stop is logged,
    ''' the timers are disposed and Server_Stop is raised.
    ''' </summary>
    Friend Sub StopServer()
        Try
            ' A call that arrives while a stop is already in progress returns here without
            ' repeating any step.
            If _bInStoppingService Then Exit Sub
            _bInStoppingService = True

            ServerStarted = False

            CleanExistingUserSession()

            ' ucsServer and _Log are each checked for Nothing before use.
            If Not IsNothing(ucsServer) Then
                ucsServer.StopServer()
            End If

            If Not IsNothing(_Log) Then
                _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemInformation, System.Reflection.MethodBase.GetCurrentMethod().Name, "Server Stopped.", "")
            End If

            ' Each timer field can be Nothing: the journal timer with a single database, the data
            ' wizard timer when its interval was 0, and every timer when startup stopped before
            ' creating them.
            If Not IsNothing(_tmrSyncJournal) Then
                _tmrSyncJournal.Dispose()
            End If
            If Not IsNothing(_tmrTalleRelTasks) Then
                _tmrTalleRelTasks.Dispose()
            End If
            If Not IsNothing(_tmrDataWizardSchedule) Then
                _tmrDataWizardSchedule.Dispose()
            End If
            RaiseEvent Server_Stop(Me, Nothing)
        Catch iexError As Exception

            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)

        End Try

        ' The flag is reset outside the Try, so it clears even after an exception and a later
        ' StopServer call can run in full.
        _bInStoppingService = False
    End Sub

#End Region

#Region "Start server listening functionality..."

    ''' <summary>
    ''' Binds the listener to ServerIP and UserControlServerPort from the ini. Returns what
    ''' ucsServer.StartServer reports, or False when setting it up throws.
    ''' </summary>
    Private Function UserControlServer_StartListening() As Boolean
        Dim bReturnValue As Boolean = False

        Try
            With ucsServer
                .IPAddress = ServerInfo.IniFileInfo.ServerIP
                .PortNo = ServerInfo.IniFileInfo.UserControlServerPort
            End With

            bReturnValue = ucsServer.StartServer()

        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function


    ''' <summary>
    ''' Logs the listening address before starting. The result comes from
    ''' UserControlServer_StartListening, and any exception leaves it False, which makes StartServer
    ''' stop the server.
    ''' </summary>
    Private Function StartServerListening() As Boolean
        Dim bReturnValue As Boolean = False

        Try
            Dim strMessage As String
            strMessage = "Server Start Listening on the following information : " & vbCrLf & vbCrLf
            strMessage = strMessage & "Server IP :" & ServerInfo.IniFileInfo.ServerIP & " " & vbCrLf
            strMessage = strMessage & "Server Port No. :" & ServerInfo.IniFileInfo.ServerPort & " "

            _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemInformation, System.Reflection.MethodBase.GetCurrentMethod().Name, strMessage, "")


            bReturnValue = UserControlServer_StartListening()

        Catch iexSocketError As System.Net.Sockets.SocketException
            iexSocketError = New Exception("Server Port No. " & ServerInfo.IniFileInfo.ServerPort & " has been used. Please use another Port No.")

            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexSocketError, MsgBoxStyle.Critical)

        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

#End Region

#Region "Initialise database connection functionality..."

    ''' <summary>
    ''' Tests every configured database by opening and then closing a connection, first on its
    ''' server address and, if that works, on its client address. A failed server test is logged,
    ''' followed by a 30-second wait and one retry. bReturnValue is overwritten for each database,
    ''' so the value returned is that of the last database, and an empty list returns False. A
    ''' failed client test is only logged and does not change the result.
    ''' </summary>
    Private Function InitialiseSQLServerDataConnection() As Boolean

        Dim bReturnValue As Boolean = False

        Try
            Dim strErrorMessage As String = ""

            ' One connector object is reused for every open and close in the loop.
            Dim sconMain As New DBConnector.SQLServer

            For Each iddCurrDatabase As IniFile.cls_Database In ServerInfo.IniFileInfo.Databases
                Dim dtStart As Date

                strErrorMessage = "Connection to server database [" &
                    iddCurrDatabase.ServerIPAddress & ":" &
                    iddCurrDatabase.PortNo & " - " &
                    iddCurrDatabase.DatabaseName & "] : "

                bReturnValue = sconMain.OpenConnection(iddCurrDatabase.ServerIPAddress, iddCurrDatabase.PortNo, iddCurrDatabase.DatabaseName, iddCurrDatabase.UserName, iddCurrDatabase.Password, "")

                ' The connection is closed straight away because the open is only a reachability
                ' test.
                If bReturnValue Then sconMain.CloseDatabase()

                If Not bReturnValue Then
                    ' When the connector holds no exception, the failure is logged as a warning;
                    ' otherwise it is logged as an error together with the exception message.
                    If IsNothing(sconMain.GetErrorException()) Then
                        _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemWarning, System.Reflection.MethodBase.GetCurrentMethod().Name, strErrorMessage & "FAILED.", "")
                    Else
                        _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemError, System.Reflection.MethodBase.GetCurrentMethod().Name, strErrorMessage & "FAILED.", "")
                        _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemError, System.Reflection.MethodBase.GetCurrentMethod().Name, "   Error: " & sconMain.GetErrorException().Message, "")
                    End If

                    ' Waits 30 seconds while pumping window messages through DoEvents before the
                    ' retry. For example, a failure at t = 0 s is retried at about t = 30 s.
                    dtStart = Now
                    While Now < dtStart.AddSeconds(30)
                        Application.DoEvents()
                    End While

                    'Try One More time
                    bReturnValue = sconMain.OpenConnection(iddCurrDatabase.ServerIPAddress, iddCurrDatabase.PortNo, iddCurrDatabase.DatabaseName, iddCurrDatabase.UserName, iddCurrDatabase.Password, "")
                    If bReturnValue Then sconMain.CloseDatabase()
                End If

                ' This logs the outcome of the retry when the first attempt failed, or the single
                ' attempt when it passed.
                If bReturnValue Then
                    _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemInformation, System.Reflection.MethodBase.GetCurrentMethod().Name, strErrorMessage & "PASSED.", "")
                Else
                    If IsNothing(sconMain.GetErrorException()) Then
                        _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemWarning, System.Reflection.MethodBase.GetCurrentMethod().Name, strErrorMessage & "FAILED.", "")
                    Else
                        _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemError, System.Reflection.MethodBase.GetCurrentMethod().Name, strErrorMessage & "FAILED.", "")
                        _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemError, System.Reflection.MethodBase.GetCurrentMethod().Name, "   Error: " & sconMain.GetErrorException().Message, "")
                    End If
                End If

                ' The client address reuses the port, database name and credentials of the server
                ' address; only the IP differs.
                If bReturnValue Then
                    strErrorMessage = "Connection to client database [" &
                        iddCurrDatabase.ClientIPAddress & ":" &
                        iddCurrDatabase.PortNo & " - " &
                        iddCurrDatabase.DatabaseName & "] : "

                    If sconMain.OpenConnection(iddCurrDatabase.ClientIPAddress, iddCurrDatabase.PortNo, iddCurrDatabase.DatabaseName, iddCurrDatabase.UserName, iddCurrDatabase.Password, "") Then
                        _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemInformation, System.Reflection.MethodBase.GetCurrentMethod().Name, strErrorMessage & "PASSED.", "")
                        sconMain.CloseDatabase()
                    Else
                        _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemError, System.Reflection.MethodBase.GetCurrentMethod().Name, strErrorMessage & "FAILED.", "")
                    End If
                End If
            Next

        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' A thin wrapper that returns the result of the SQL Server connection test.
    ''' </summary>
    Private Function InitialiseDatabaseConnection() As Boolean

        Dim bReturnValue As Boolean = False

        Try

            bReturnValue = InitialiseSQLServerDataConnection()
        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.Message, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

#End Region

#Region "Clean any user session functionality..."

    ''' <summary>
    ''' Deletes every row from LoggedInUser in each database that opens. Databases that fail to open
    ''' are skipped without a message. It runs both at start and at stop, and returns the outcome of
    ''' the last DELETE executed, or False if no database opened.
    ''' </summary>
    Private Function CleanExistingUserSession() As Boolean
        Dim bReturnValue As Boolean = False

        Try
            'Clean all existing sessions
            Dim strSQL As String
            Dim iCount As Integer
            Dim sconMain As New DBConnector.SQLServer

            For iCount = 0 To ServerInfo.IniFileInfo.Databases.Count - 1
                With ServerInfo.IniFileInfo.Databases(iCount)
                    If sconMain.OpenConnection(.ServerIPAddress, .PortNo, .DatabaseName, .UserName, .Password, "") Then
                        strSQL = " DELETE FROM [LoggedInUser] "
                        bReturnValue = sconMain.ExecSQL(strSQL)

                        ' A failed DELETE is reported, and the loop still moves on to the next
                        ' database.
                        If Not bReturnValue Then gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, sconMain.GetErrorException(), MsgBoxStyle.Critical)
                        sconMain.CloseDatabase()
                    End If
                End With
            Next

        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

#End Region

#Region "HashPasswords..."

    ''' <summary>
    ''' For each database that opens, reads SystemInfo.PasswordsHashed to decide whether to run the
    ''' password update. A Bad result from DatasetIsEmpty is reported and that database is skipped.
    ''' A Good result, or a first row holding 0, triggers the update.
    ''' </summary>
    Private Function HashPasswords() As Boolean

        Dim bReturnValue As Boolean = False

        Try

            Dim sconMain As New DBConnector.SQLServer

            For Each iddCurrDatabase As IniFile.cls_Database In ServerInfo.IniFileInfo.Databases
                Dim bDoHashPasswords As Boolean = False
                If sconMain.OpenConnection(iddCurrDatabase.ServerIPAddress, iddCurrDatabase.PortNo, iddCurrDatabase.DatabaseName, iddCurrDatabase.UserName, iddCurrDatabase.Password, "") Then

                    Dim dsData As DataSet = sconMain.GetDataSet("SELECT PasswordsHashed FROM SystemInfo")
                    Dim iCheck As LANTAVIA.Enums.TrueFalseErrorType = sconMain.DatasetIsEmpty(dsData)
                    Select Case iCheck
                        Case LANTAVIA.Enums.TrueFalseErrorType.Bad
                            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, sconMain.GetErrorException(), MsgBoxStyle.Critical)
                        Case LANTAVIA.Enums.TrueFalseErrorType.No_Error
                            ' Only the first row is read. For example, PasswordsHashed 0 triggers
                            ' the update, while 1 leaves passwords as they are.
                            If dsData.Tables(0).Rows(0)("PasswordsHashed") = 0 Then
                                bDoHashPasswords = True
                            End If

                        Case LANTAVIA.Enums.TrueFalseErrorType.Good
                            bDoHashPasswords = True
                    End Select

                    If bDoHashPasswords Then
                        ' A separate handler is bound to the connection currently open in sconMain
                        ' and handed to the security class, so UpdatePasswords works on the
                        ' database being visited.
                        Dim chlHandlerOut = New CentralHandlerLibrary.Handler("TalleRel", False, 15000, False, "Log.dat", "")
                        chlHandlerOut.DatabaseObject = sconMain
                        Dim securityClass As BrataTec.SecurityClass = New BrataTec.SecurityClass(chlHandlerOut)
                        securityClass.UpdatePasswords()
                    End If

                    ' The connection is closed whether or not the update ran.
                    sconMain.CloseDatabase()
                End If
            Next
        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

#End Region

#Region "SyncJournal..."

    Private Sub SyncJournal()
        ' A tick that arrives while the previous sync is still running returns here, so syncs
        ' never overlap on this instance.
        If _bInSyncJournal Then Exit Sub

        _bInSyncJournal = True
        Try
            ' Exit Try jumps past End Try, so the busy flag below is still cleared.
            If _sCompanyCode = "" Then Exit Try

            Dim typMultiCompany As New Multicompany.clsMulticompany
            Call Multicompany.clsMulticompany.SyncJournal(_sCompanyCode, "")
        Catch iexErr As Exception

            If Not IsNothing(_Log) Then
                _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemInformation, System.Reflection.MethodBase.GetCurrentMethod().Name, "SyncJournal " & iexErr.Message, "")
            End If

            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexErr, MsgBoxStyle.Critical)
        End Try

        ' Cleared after the Try, so a failed sync does not block later ticks.
        _bInSyncJournal = False
    End Sub

#End Region

#Region "ExecuteDataWizardSchedule..."

    ''' <summary>
    ''' Runs the schedule processing once per database code in the ini. Pass 0 uses the connection
    ''' opened for the empty code; each later pass closes the previous connection and opens the one
    ''' for its own code. The handler, the parameters object and the connection vars are the same
    ''' objects throughout, updated in place. The timer is stopped for the whole run and re-armed
    ''' afterwards from the current interval.
    ''' </summary>
    Private Sub ExecuteDataWizardSchedule()
        ' A tick that arrives while a run is still in progress returns here.
        If _bInDataWizardSchedule Then Exit Sub

        _bInDataWizardSchedule = True
        Try
            'Ensure task does not execute again until it is complete.
            _tmrDataWizardSchedule.Change(-1, -1)
            Dim chlHandler As New CentralHandlerLibrary.Handler("LANTAVIA Server Tasks", True, 15000, False, "Log.dat", "")
            Dim typMainDBConnection As LANTAVIA.Interfaces.IConnectionVars
            Dim MainDBCon As DBConnector.SQLServer = Multicompany.clsMulticompany_Common.GetDBConnection("")
            ' Process for all databases with same company code.
            Dim sDBCodes As New List(Of String)()
            chlHandler.SuppressMessages = True
            chlHandler.DatabaseObject = MainDBCon
            chlHandler.MultiLingualObject = New Multilingual.Processor(Multilingual.Processor.DataSourceType.DataBase, chlHandler)
            Dim manParam As New ManageParameters.clsManageParameters With {
                .CentralHandler = chlHandler
            }
            typMainDBConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, manParam)
            ' The global variables are initialised once from the first connection vars. Later
            ' passes only swap dbcConnector on that same object.
            DBStructure.Mod_GlobalVariables.Initialise(Nothing, typMainDBConnection)
            sDBCodes = LoadAllDBCode()

            ' With codes A, B and C, pass 0 uses the connection opened above for the empty code,
            ' pass 1 opens the connection for B, and pass 2 opens the one for C.
            For iCount As Integer = 0 To sDBCodes.Count - 1
                ' Logic for multiple databases
                If iCount > 0 Then
                    MainDBCon.CloseDatabase()
                    MainDBCon = Multicompany.clsMulticompany_Common.GetDBConnection(sDBCodes(iCount))
                    chlHandler.DatabaseObject = MainDBCon
                    manParam.CentralHandler = chlHandler
                    typMainDBConnection.dbcConnector = MainDBCon
                End If
                ' Using disposes the scheduler at the end of each pass, so nothing from one
                ' database's run carries over to the next.
                Using typDBWZScheduler As New DBStructure.cls_MELNEREX_Schedule(typMainDBConnection)
                    typDBWZScheduler.ProcessMELNEREXSchedule(0)
                End Using
            Next
            ' Closes whichever connection is open last. With an empty code list no pass runs, and
            ' only the connection for the empty code is closed.
            MainDBCon.CloseDatabase()
        Catch iexErr As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexErr, MsgBoxStyle.Critical)
        End Try

        ' Cleared before the timer is re-armed, so the next tick is not turned away.
        _bInDataWizardSchedule = False

        ' Uses the interval last loaded by LoadProcessInterval, which the server-task timer
        ' refreshes, so a change takes effect after this run. An interval of 0 switches the
        ' task off and leaves this timer stopped until a restart.
        If _iTalleRelDataWizardSchedulingInterval_Seconds > 0 Then
            _tmrDataWizardSchedule.Change(TimeSpan.FromSeconds(_iTalleRelDataWizardSchedulingInterval_Seconds),
                                   TimeSpan.FromSeconds(_iTalleRelDataWizardSchedulingInterval_Seconds))
        Else
            _tmrDataWizardSchedule.Change(-1, -1)
        End If
    End Sub

#End Region

#Region "ExecuteScheduledModules..."

    ''' <summary>
    ''' Stops its own timer, reloads the intervals, runs ProcessTalleRelTasks when the interval is
    ''' positive, and re-arms the timer in Finally. The gap is therefore measured from the end of
    ''' one pass to the start of the next. For example, with 120 seconds and a 5-second pass, passes
    ''' start at 0, 125 and 250 seconds.
    ''' </summary>
    Private Sub ExecuteTalleRelTasks()
        If _bInExecuteTalleRelTasks Then Exit Sub

        _bInExecuteTalleRelTasks = True
        Try
            'Ensure task does not execute again until it is complete.
            _tmrTalleRelTasks.Change(-1, -1)

            ' Reloaded on every tick, so a ClientPreferences change takes effect without a
            ' restart. For example, changing SERVER_PROCESS_INTERVAL from 120 to 60 makes the next
            ' gap 60 seconds.
            LoadProcessInterval()

            If _iTalleRelProcessesInterval_Seconds > 0 Then
                ProcessTalleRelTasks()
            End If
        Catch iexErr As Exception

            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexErr, MsgBoxStyle.Critical)
        Finally

            _bInExecuteTalleRelTasks = False

            ' Re-arming in Finally means an exception during the pass does not leave the timer
            ' stopped. With an interval of 0, the timer keeps polling every 10 seconds.
            If _iTalleRelProcessesInterval_Seconds > 0 Then
                _tmrTalleRelTasks.Change(TimeSpan.FromSeconds(_iTalleRelProcessesInterval_Seconds),
                                       TimeSpan.FromSeconds(_iTalleRelProcessesInterval_Seconds))
            Else
                _tmrTalleRelTasks.Change(TimeSpan.FromSeconds(10),
                                       TimeSpan.FromSeconds(10))
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Starts background workers and returns without waiting for them. For each database code, the
    ''' preference switches are read through typMainDBConnection. Each worker gets its own new
    ''' connection, opened for the code being visited, and a new worker object. Returns True once
    ''' the loop and the final close complete, and False if an exception reaches the outer Catch.
    ''' </summary>
    Public Function ProcessTalleRelTasks() As Boolean

        Dim bReturnValue As Boolean = False

        Try
            ' Logic to support multiple companies.
            ' Processing can be turned on for one company and the interval between processing needs to be the same so logic must loop through the data bases
            '.  at each interval so that it can check if processing of module is turned on/off in each DB.


            Dim typMainDBConnection As LANTAVIA.Interfaces.IConnectionVars = Nothing

            ' Process for all databases with same company code.
            Dim sDBCodes As New List(Of String)()
            sDBCodes = LoadAllDBCode()

            ' Open Main Connection to check Preferences.
            OpenConnection("", typMainDBConnection)

            For iCount As Integer = 0 To sDBCodes.Count - 1
                ' From the second code onward, the previous main connection is closed and
                ' disposed, and a new one is opened for this code. That way each database's own
                ' switches are read.
                If iCount > 0 Then
                    typMainDBConnection.dbcConnector.CloseDatabase()
                    typMainDBConnection.Dispose()
                    OpenConnection(sDBCodes(iCount), typMainDBConnection)
                End If

                ' The manifest queue has no preference switch and starts whenever no manifest
                ' worker is running. The flag is set before the connection is opened. If the
                ' connection comes back Nothing, the flag is cleared so a later database or pass
                ' can try again. For example, if the worker started for the first code is still
                ' running when the loop reaches the second code, the second code's manifest queue
                ' waits for a later pass.
                If Not _bRunningManifestQueue Then
                    Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                    _bRunningManifestQueue = True
                    OpenConnection(sDBCodes(iCount), typNewConnection)
                    If typNewConnection Is Nothing Then
                        _bRunningManifestQueue = False
                    Else
                        Dim typManifest As New DBStructure.clsTMS_Manifest
                        Dim TMSThread As New System.Threading.Thread(AddressOf typManifest.StartProcessPDA_ManifestQueue)
                        _bagCurrentRunningThreads.Add(TMSThread)
                        ' The completion handler is attached before Start, so a worker that
                        ' finishes at once still has a listener to clear its flag. Start passes
                        ' the new connection to the worker method as its argument.
                        AddHandler typManifest.ProcessingComplete, AddressOf Me.ProcessManifestQueueFinished
                        TMSThread.Start(typNewConnection)
                    End If
                End If

                ' Simple pickups are gated by PROCESS_SIMPLE_PICKUPS. Their reprice events go to
                ' POPRepriceConsignments, the same handler the advanced pickup worker uses.
                If IsTurnedOn(typMainDBConnection, "PROCESS_SIMPLE_PICKUPS") Then
                    If Not _bRunningPickupQueue Then
                        Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                        _bRunningPickupQueue = True
                        OpenConnection(sDBCodes(iCount), typNewConnection)
                        If typNewConnection Is Nothing Then
                            _bRunningPickupQueue = False
                        Else
                            Dim typPOD As New DBStructure.clsTMSPOD
                            Dim TMSThread As New System.Threading.Thread(AddressOf typPOD.StartProcessSimplePickups)
                            _bagCurrentRunningThreads.Add(TMSThread)
                            AddHandler typPOD.ProcessingComplete, AddressOf Me.ProcessPickupQueueFinished
                            AddHandler typPOD.ConsignmentRepriceRequired, AddressOf Me.POPRepriceConsignments
                            TMSThread.Start(typNewConnection)
                        End If
                    End If
                End If

                ' Advanced pickups are gated by PROCESS_ADVANCED_PICKUPS and use their own flag,
                ' so they can run alongside the simple pickup worker.
                If IsTurnedOn(typMainDBConnection, "PROCESS_ADVANCED_PICKUPS") Then
                    If Not _bRunningPopQueue Then
                        Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                        _bRunningPopQueue = True
                        OpenConnection(sDBCodes(iCount), typNewConnection)
                        If typNewConnection Is Nothing Then
                            _bRunningPopQueue = False
                        Else
                            Dim typPOP As New DBStructure.clsTMSPOP
                            Dim TMSThread As New System.Threading.Thread(AddressOf typPOP.StartProcessPDAPickups)
                            _bagCurrentRunningThreads.Add(TMSThread)
                            AddHandler typPOP.ConsignmentRepriceRequired, AddressOf Me.POPRepriceConsignments
                            AddHandler typPOP.ProcessingComplete, AddressOf Me.ProcessPOPQueueFinished
                            TMSThread.Start(typNewConnection)
                        End If

                    End If
                End If

                ' Delivery workers send their reprice events to PODRepriceConsignments.
                If IsTurnedOn(typMainDBConnection, "PROCESS_PDA_DELIVERIES") Then
                    If Not _bRunningDeliveryQueue Then
                        Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                        _bRunningDeliveryQueue = True
                        OpenConnection(sDBCodes(iCount), typNewConnection)
                        If typNewConnection Is Nothing Then
                            _bRunningDeliveryQueue = False
                        Else
                            Dim typPOD As New DBStructure.clsTMSPOD
                            Dim TMSThread As New System.Threading.Thread(AddressOf typPOD.StartProcessPDADeliveries)
                            _bagCurrentRunningThreads.Add(TMSThread)
                            AddHandler typPOD.ConsignmentRepriceRequired, AddressOf Me.PODRepriceConsignments
                            AddHandler typPOD.ProcessingComplete, AddressOf Me.ProcessDeliveryQueueFinished
                            TMSThread.Start(typNewConnection)
                        End If

                    End If
                End If

                ' The pallet queue shares the PROCESS_PDA_DELIVERIES switch with deliveries but
                ' has its own flag, so both workers can run at the same time.
                If IsTurnedOn(typMainDBConnection, "PROCESS_PDA_DELIVERIES") Then
                    If Not _bRunningConsignmentPalletsQueue Then    ' CPL
                        Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                        _bRunningConsignmentPalletsQueue = True
                        OpenConnection(sDBCodes(iCount), typNewConnection)
                        If typNewConnection Is Nothing Then
                            _bRunningConsignmentPalletsQueue = False
                        Else
                            Dim typConsignmentPallet As New DBStructure.clsTMS_ConsignmentPallet
                            Dim TMSThread As New System.Threading.Thread(AddressOf typConsignmentPallet.ProcessPDAConsignmentPalletQueue)
                            _bagCurrentRunningThreads.Add(TMSThread)
                            AddHandler typConsignmentPallet.ProcessingComplete, AddressOf Me.ConsignmentPalletQueueFinished
                            TMSThread.Start(typNewConnection)
                        End If

                    End If
                End If

                ' Reject pickups attach no reprice handler; only the completion event is handled.
                If IsTurnedOn(typMainDBConnection, "PROCESS_REJECT_PICKUPS") Then

                    If Not _bRunningRejectPickupsQueue Then
                        Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                        _bRunningRejectPickupsQueue = True
                        OpenConnection(sDBCodes(iCount), typNewConnection)
                        If typNewConnection Is Nothing Then
                            _bRunningRejectPickupsQueue = False
                        Else
                            Dim typPOD As New DBStructure.clsTMSPOD
                            Dim TMSThread As New System.Threading.Thread(AddressOf typPOD.StartProcessRejectPickups)
                            _bagCurrentRunningThreads.Add(TMSThread)
                            AddHandler typPOD.ProcessingComplete, AddressOf ProcessRejectPickupsQueueFinished
                            TMSThread.Start(typNewConnection)
                        End If
                    End If

                End If

                ' PROCESS_OVER_RESERVED_STOCK switches on the repick worker, which runs on a
                ' customer order object.
                If IsTurnedOn(typMainDBConnection, "PROCESS_OVER_RESERVED_STOCK") Then
                    If Not _bRunningRepickQueue Then
                        Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                        _bRunningRepickQueue = True
                        OpenConnection(sDBCodes(iCount), typNewConnection)
                        If typNewConnection Is Nothing Then
                            _bRunningRepickQueue = False
                        Else
                            Dim typCustomerOrder As New DBStructure.clsCustomerOrder
                            Dim TMSThread As New System.Threading.Thread(AddressOf typCustomerOrder.StartProcessRepickQueue)
                            _bagCurrentRunningThreads.Add(TMSThread)
                            AddHandler typCustomerOrder.ProcessingComplete, AddressOf ProcessRepickQueueFinished
                            TMSThread.Start(typNewConnection)
                        End If
                    End If
                End If

                ' This worker signals the end of its run through SendingProcessCompleted rather
                ' than ProcessingComplete.
                If IsTurnedOn(typMainDBConnection, "PROCESS_SMS_REQUESTS") Then
                    If Not _bRunningProcessSMS Then
                        Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                        _bRunningProcessSMS = True
                        OpenConnection(sDBCodes(iCount), typNewConnection)
                        If typNewConnection Is Nothing Then
                            _bRunningProcessSMS = False
                        Else
                            Dim typSendSMS As New DBStructure.clsSendSMS
                            Dim TMSThread As New System.Threading.Thread(AddressOf typSendSMS.ProcessSMSLog)
                            _bagCurrentRunningThreads.Add(TMSThread)  ' Check if still required.
                            AddHandler typSendSMS.SendingProcessCompleted, AddressOf SendSMSFinished
                            TMSThread.Start(typNewConnection)
                        End If
                    End If
                End If

                '93831
                If IsTurnedOn(typMainDBConnection, "PROCESS_CONSIGNMENTPHOTOS_QUEUE") Then
                    ' Gated by PROCESS_CONSIGNMENTPHOTOS_QUEUE, with its own running flag.
                    If Not _bRunningConsignmentPhotosQueue Then
                        Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                        _bRunningConsignmentPhotosQueue = True
                        OpenConnection(sDBCodes(iCount), typNewConnection)
                        If typNewConnection Is Nothing Then
                            _bRunningConsignmentPhotosQueue = False
                        Else
                            Dim typConsignmentPhotos As New DBStructure.clsConsignmentPhotos
                            Dim TMSThread As New System.Threading.Thread(AddressOf typConsignmentPhotos.ProcessPDAConsignmentPhotoQueue)
                            _bagCurrentRunningThreads.Add(TMSThread)
                            AddHandler typConsignmentPhotos.ProcessingComplete, AddressOf Me.ConsignmentPhotoQueueFinished
                            TMSThread.Start(typNewConnection)
                        End If
                    End If
                End If
                '/93831

                '53000
                If IsTurnedOn(typMainDBConnection, "PROCESS_EVENTPHOTOS_QUEUE") Then
                    ' Gated by PROCESS_EVENTPHOTOS_QUEUE, with its own running flag.
                    If Not _bRunningEventPhotosQueue Then
                        Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                        _bRunningEventPhotosQueue = True
                        OpenConnection(sDBCodes(iCount), typNewConnection)
                        If typNewConnection Is Nothing Then
                            _bRunningEventPhotosQueue = False
                        Else
                            Dim clsEventScanningPhotos As New DBStructure.clsEventScanningPhotos
                            Dim TMSThread As New System.Threading.Thread(AddressOf clsEventScanningPhotos.ProcessPDAEventScanningPhotoQueue)
                            _bagCurrentRunningThreads.Add(TMSThread)
                            AddHandler clsEventScanningPhotos.ProcessingComplete, AddressOf Me.EventPhotoQueueFinished
                            TMSThread.Start(typNewConnection)
                        End If
                    End If
                End If
                '/53000
                ' Process for all databases with same company code.
                ' Logic for multiple databases
                If Not _bRunningServerQueue Then
                    Dim typNewConnection As DBStructure.clsConnectionVars = Nothing
                    _bRunningServerQueue = True
                    OpenConnection(sDBCodes(iCount), typNewConnection)
                    If typNewConnection Is Nothing Then
                        _bRunningServerQueue = False
                    Else
                        ' The server queue has no preference switch. It runs on a fresh clsServer
                        ' instance; that instance's ProcessServerQueue raises ProcessingComplete,
                        ' and the handler attached here on the current instance clears the Shared
                        ' flag.
                        Dim typServer As New clsServer

                        Dim TMSThread As New System.Threading.Thread(AddressOf typServer.ProcessServerQueue)
                        _bagCurrentRunningThreads.Add(TMSThread)
                        AddHandler typServer.ProcessingComplete, AddressOf ServerQueueProcessFinished
                        TMSThread.Start(typNewConnection)
                    End If
                End If
            Next ' Each database
            ' Only the last main connection is closed and disposed here. Each worker's connection
            ' was handed to its thread.
            typMainDBConnection.dbcConnector.CloseDatabase()
            typMainDBConnection.Dispose()
            bReturnValue = True
        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Sets typConnection to Nothing first, then fills it only when the connection for
    ''' sDatabaseCode reports eConnected. Callers test for Nothing to detect failure. The new
    ''' handler suppresses messages and carries a multilingual processor that reads from the
    ''' database. Mod_GlobalVariables.Initialise is called again for every connection opened here.
    ''' </summary>
    Private Sub OpenConnection(ByVal sDatabaseCode As String, ByRef typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Dim chlHandler As New CentralHandlerLibrary.Handler("LANTAVIA Server Tasks", True, 15000, False, "Log.dat", "") ' Create new instance of Handler.
        Try
            typConnection = Nothing
            Dim dbConnForServerTasks As LANTAVIA.Interfaces.IDatabaseInterface = Multicompany.clsMulticompany_Common.GetDBConnection(sDatabaseCode)
            If dbConnForServerTasks.ConnectionStatus = LANTAVIA.Enums.EConnectStatusType.eConnected Then ' If successful create new connection var.
                chlHandler.DatabaseObject = dbConnForServerTasks
                chlHandler.MultiLingualObject = New Multilingual.Processor(Multilingual.Processor.DataSourceType.DataBase, chlHandler)
                chlHandler.SuppressMessages = True
                Dim manParam As New ManageParameters.clsManageParameters With {
                    .CentralHandler = chlHandler
                }
                typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, manParam)
                DBStructure.Mod_GlobalVariables.Initialise(Nothing, typConnection)
            End If
        Catch iexErr As Exception
            ' Errors go to the handler created for this call, not the global one.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexErr, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Completion handler for the manifest worker; it runs on whichever thread raises the event.
    ''' The flag is cleared first, so even if the thread-bag step throws, the catch only logs and
    ''' the next pass can start a manifest worker again.
    ''' </summary>
    Private Sub ProcessManifestQueueFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            _bRunningManifestQueue = False

            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If

        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the simple pickup flag so a later pass can start another simple pickup worker.
    ''' </summary>
    Private Sub ProcessPickupQueueFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            _bRunningPickupQueue = False

            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If

        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the delivery flag. The pallet queue, which shares the same switch, keeps its own
    ''' flag.
    ''' </summary>
    Private Sub ProcessDeliveryQueueFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            _bRunningDeliveryQueue = False

            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If

        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reprices each consignment ID carried by the event, on the connection the event supplies. One
    ''' pricing object is fetched per event and reused for every ID. Nothing or an empty list
    ''' returns at once. For example, IDs 12 and 15 give two load, price and save cycles with a
    ''' single pricing object. RepriceConsignment catches its own errors, so one failing consignment
    ''' does not stop the rest.
    ''' </summary>
    Private Sub PODRepriceConsignments(ByVal sender As Object, e As DBStructure.RepriceRequiredEventArgs)
        Dim strEventError As String = ""
        Try
            If e Is Nothing Then Exit Try
            If e.RepriceConsignments.Count <= 0 Then Exit Try
            Dim typPricing As DBStructure.clsConsignmentPricing = DBStructure.clsPricingInstance.GetConsignmentPricing(e.Connection)
            For Each lConNoteID As Long In e.RepriceConsignments
                RepriceConsignment(lConNoteID, e.Connection, typPricing)
            Next
        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
            ' This catch sees only failures outside RepriceConsignment, such as getting the
            ' pricing object or walking the list. The event log text combines the method name, the
            ' application folder and the full exception.
            strEventError = System.Reflection.MethodBase.GetCurrentMethod().Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf
            strEventError = strEventError & ", error received is: " & vbCrLf & iexError.ToString

            ' Errors are also written to the Windows Application event log under source LANTAVIA,
            ' and the source is registered on first use.
            If Not EventLog.SourceExists("LANTAVIA", ".") Then
                EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
            End If

            Dim MyLog As EventLog = New EventLog("Application", ".", "LANTAVIA")
            MyLog.WriteEntry(strEventError, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the reprice events of both the simple and the advanced pickup workers, in the same
    ''' way as PODRepriceConsignments.
    ''' </summary>
    Private Sub POPRepriceConsignments(ByVal sender As Object, e As DBStructure.RepriceRequiredEventArgs)
        ' This method receives events thrown by clsTMSPOP.Finish... when consignments are updated but not properly priced.
        Dim strEventError As String = ""
        Try
            If e Is Nothing Then Exit Try
            If e.RepriceConsignments.Count <= 0 Then Exit Try
            Dim typPricing As DBStructure.clsConsignmentPricing = DBStructure.clsPricingInstance.GetConsignmentPricing(e.Connection)
            For Each lConNoteID As Long In e.RepriceConsignments
                RepriceConsignment(lConNoteID, e.Connection, typPricing)
            Next
        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
            strEventError = System.Reflection.MethodBase.GetCurrentMethod().Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf
            strEventError = strEventError & ", error received is: " & vbCrLf & iexError.ToString

            If Not EventLog.SourceExists("LANTAVIA", ".") Then
                EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
            End If

            Dim MyLog As EventLog = New EventLog("Application", ".", "LANTAVIA")
            MyLog.WriteEntry(strEventError, EventLogEntryType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the advanced pickup flag, which is separate from the simple pickup flag.
    ''' </summary>
    Private Sub ProcessPOPQueueFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            _bRunningPopQueue = False

            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If

        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the reject pickup flag so the next pass can start that worker again if it is still
    ''' switched on.
    ''' </summary>
    Private Sub ProcessRejectPickupsQueueFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            _bRunningRejectPickupsQueue = False
            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If
        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the repick flag for the over-reserved stock worker.
    ''' </summary>
    Private Sub ProcessRepickQueueFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            _bRunningRepickQueue = False
            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If
        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Attached to SendingProcessCompleted; it clears the SMS flag.
    ''' </summary>
    Private Sub SendSMSFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            _bRunningProcessSMS = False
            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If
        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub

    '93831
    Private Sub ConsignmentPhotoQueueFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Clears the consignment photo flag.
        Try
            _bRunningConsignmentPhotosQueue = False
            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If
        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the pallet flag independently of the delivery flag.
    ''' </summary>
    Private Sub ConsignmentPalletQueueFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            _bRunningConsignmentPalletsQueue = False
            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If
        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub

    '/93831
    Private Sub EventPhotoQueueFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Clears the event photo flag.
        Try
            _bRunningEventPhotosQueue = False
            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If
        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the server-queue instance raises ProcessingComplete from its Finally block.
    ''' Clearing the flag here is what allows the next pass to start a new server queue worker.
    ''' </summary>
    Private Sub ServerQueueProcessFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            _bRunningServerQueue = False
            If _bagCurrentRunningThreads.Contains(System.Threading.Thread.CurrentThread) Then
                _bagCurrentRunningThreads.TryTake(System.Threading.Thread.CurrentThread)
            End If
        Catch iexError As Exception
            gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread started from ProcessTalleRelTasks and owns the connection it is
    ''' given. Errors go to the connection's handler, or to the Windows Application event log
    ''' when that handler is unavailable.
    ''' </summary>
    Private Sub ProcessServerQueue(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim lstRePriceList As List(Of cls_ServerQueue)
            ' Receives the connection, this instance and True. Any list returned is passed to
            ' RePriceDocuments on the same connection.
            lstRePriceList = DBStructure.clsServerQueue.ProcessQueue(typConnection, Me, True)
            If Not lstRePriceList Is Nothing Then
                If lstRePriceList.Count > 0 Then
                    ' New reprice for customer orders
                    RePriceDocuments(lstRePriceList, typConnection)
                End If
            End If
            ' The connection is closed and disposed only after repricing, because repricing uses
            ' it. When dbcConnector is already Nothing, an event log entry is written instead.
            If Not typConnection.dbcConnector Is Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim MyLog As EventLog = New EventLog("Application", ".", "LANTAVIA")
                MyLog.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod().Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Connection was already disposed", EventLogEntryType.Error)
            End If
        Catch iexErr As Exception
            ' When typConnection or its handler is missing, the error cannot go through the
            ' handler. The entry instead says whether typConnection itself was Nothing and
            ' includes the full exception.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim strError As String = System.Reflection.MethodBase.GetCurrentMethod().Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Unable To use chlHandler, typConnection "
                If Not typConnection Is Nothing Then
                    strError = strError & " Is Not Nothing "
                Else
                    strError = strError & " Is Nothing "
                End If
                strError = strError & ", Error received Is: " & vbCrLf & iexErr.ToString
                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim MyLog As EventLog = New EventLog("Application", ".", "LANTAVIA")
                MyLog.WriteEntry(strError, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexErr, MsgBoxStyle.Critical)
            End If

        Finally
            ' Raised after success, after a handled failure and after an error caught here.
            ' Without it the shared server-queue flag would stay set, and no server queue worker
            ' would start again.
            RaiseEvent ProcessingComplete(Me, New EventArgs)

        End Try
    End Sub

    ''' <summary>
    ''' Called through IRepriceConsignment with a consignment that is already loaded, so it prices
    ''' it without reading lines or charges. It fetches a pricing object on every call, unlike
    ''' RepriceConsignment, which is given one. A MultiLoadParentConsignmentID above 0, for example
    ''' 57, only populates cost weight; 0 runs the full calculation.
    ''' </summary>
    Private Sub PriceConsignment(typConsignment As cls_TMS_Consignment, typConnection As IConnectionVars) Implements IRepriceConsignment.PriceConsignment
        Try
            Dim typPricing As DBStructure.clsConsignmentPricing = DBStructure.clsPricingInstance.GetConsignmentPricing(typConnection)
            If typConsignment.MultiLoadParentConsignmentID > 0 Then
                typPricing.PopulateCostWeight(typConsignment)
            Else
                typPricing.Calculate(typConsignment)
            End If
        Catch iexError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Pricing objects are created on first need and reused for the rest of the list. For example,
    ''' a list of stock order 5, customer order 9 and stock order 7 creates one StockOrder pricer,
    ''' used twice, and one CustomerOrder pricer. Sales orders need no pricer. Entries whose
    ''' reference type matches none of the four checks are skipped.
    ''' </summary>
    Private Sub RePriceDocuments(lstRePriceList As List(Of LANTAVIA.Entities.cls_ServerQueue), typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typStockOrderPricing As DBStructure.StockOrder = Nothing
            Dim typCustomerOrderPricing As DBStructure.CustomerOrder = Nothing
            Dim typConsignmentPricing As DBStructure.clsConsignmentPricing = Nothing
            If lstRePriceList.Count > 0 Then
                For Each typDocumentToReprice In lstRePriceList
                    If typDocumentToReprice.ReferenceTypeEnum = eServerQueueReferenceType.eStockOrder Then
                        If typStockOrderPricing Is Nothing Then
                            typStockOrderPricing = New DBStructure.StockOrder(typConnection)
                        End If
                        ' Each RePrice method catches its own errors, so one failing document does
                        ' not stop the rest of the list.
                        RePriceStockOrder(typDocumentToReprice.ReferenceID, typConnection, typStockOrderPricing)
                    End If
                    If typDocumentToReprice.ReferenceTypeEnum = eServerQueueReferenceType.eCustomerOrder Then
                        If typCustomerOrderPricing Is Nothing Then
                            typCustomerOrderPricing = New DBStructure.CustomerOrder(typConnection)
                        End If
                        RePriceCustomerOrder(typDocumentToReprice.ReferenceID, typConnection, typCustomerOrderPricing)
                    End If
                    If typDocumentToReprice.ReferenceTypeEnum = eServerQueueReferenceType.eConsignment Then
                        If typConsignmentPricing Is Nothing Then
                            typConsignmentPricing = DBStructure.clsPricingInstance.GetConsignmentPricing(typConnection)
                        End If
                        RepriceConsignment(typDocumentToReprice.ReferenceID, typConnection, typConsignmentPricing)
                    End If
                    If typDocumentToReprice.ReferenceTypeEnum = eServerQueueReferenceType.eSalesOrder Then
                        RePriceSalesorder(typDocumentToReprice.ReferenceID, typConnection)
                    End If
                Next

            End If
        Catch iexError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the stock order, its lines and its extra charges, prices it, sets the financial status
    ''' and saves it. If PopulateLines fails, the method returns without pricing or saving.
    ''' </summary>
    Private Sub RePriceStockOrder(lStockOrderID As Long, typConnection As IConnectionVars, typPricing As DBStructure.StockOrder)
        Try
            Dim typStockOrder As cls_StockOrder = DBStructure.clsStockOrder.GetStockOrder(lStockOrderID, typConnection, False)
            If Not DBStructure.clsStockOrderLine.PopulateLines(typStockOrder, typConnection, True) Then
                Exit Sub
            End If
            Dim dsData As DataSet = DBStructure.clsStockOrderExtraCharges.GetStockOrderExtraCharges(typStockOrder.ID, typConnection)
            DBStructure.clsStockOrderExtraCharges.PopulateExtraCharges(typStockOrder, dsData, typConnection)
            ' FinancialStatusID gets parameter ID 2 of STOCK_ORDER_FIN_STATUS when Calculate
            ' returns True and ID 1 when it returns False. The order is saved in both cases.
            If typPricing.Calculate(typStockOrder) Then
                typStockOrder.FinancialStatusID = DBStructure.clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", 2)
            Else
                typStockOrder.FinancialStatusID = DBStructure.clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", 1)
            End If
            DBStructure.clsStockOrder.UpdateStockOrder(typStockOrder, True, typConnection, Me, False, True)
        Catch iexError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the customer order with all its details, prices it, sets the financial status from
    ''' CUSTOMER_ORDER_FINANCIAL_STATUS parameter ID 2 or 1 according to the pricing result, and
    ''' saves it.
    ''' </summary>
    Private Sub RePriceCustomerOrder(lCustomerOrderID As Long, typConnection As IConnectionVars, typPricing As DBStructure.CustomerOrder)
        Try
            Dim typCustomerOrder As cls_CustomerOrder = DBStructure.clsCustomerOrder.GetCustomerOrderAllDetails(lCustomerOrderID, typConnection)
            ' An ID of 0 after loading means the order did not load. The method then shows a
            ' status bar message and returns without pricing or saving.
            If typCustomerOrder.ID = 0 Then
                gchlHandler.ShowMsgOnStatusBar(String.Format("Customer Order load error. Re-rate aborted."))
                Exit Sub
            End If
            If typPricing.Calculate(typCustomerOrder) Then
                typCustomerOrder.FinancialStatusID = DBStructure.clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", 2)
            Else
                typCustomerOrder.FinancialStatusID = DBStructure.clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", 1)
            End If

            DBStructure.clsCustomerOrder.UpdateCustomerOrder(typCustomerOrder, False, False, typConnection, Me, False, False, False, "")
        Catch iexError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shared so the reprice event handlers and RePriceDocuments can share it. Lines and extra
    ''' charges are loaded onto the consignment before pricing, and the priced consignment is saved
    ''' back through UpdateConsignment. Errors are reported through the connection's handler.
    ''' </summary>
    Private Shared Sub RepriceConsignment(lConsignmentID As Long, typConnection As IConnectionVars, typPricing As DBStructure.clsConsignmentPricing)
        Try
            Dim typConsignment As cls_TMS_Consignment = DBStructure.clsConsignment.GetConsignment(lConsignmentID, typConnection, False, False)
            DBStructure.clsConsignmentLine.GetConsignmentLines(typConsignment, typConnection)
            DBStructure.clsConsignmentExtraCharge.GetConsignmentExtraCharges(typConsignment, typConnection)
            'Price the consignment
            If typConsignment.MultiLoadParentConsignmentID > 0 Then
                ' A consignment with a multi-load parent, for example parent ID 57, only has its
                ' cost weight populated; one with 0 gets the full calculation.
                typPricing.PopulateCostWeight(typConsignment)
            Else
                typPricing.Calculate(typConsignment)
            End If
            'update the consignment
            DBStructure.clsConsignment.UpdateConsignment(typConsignment, typConnection, False, 0, False)

        Catch iexError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Shared Sub RePriceSalesorder(lSalesOrderID As Long, typConnection As IConnectionVars)
        Try
            Dim typSalesOrder As cls_SalesOrder = DBStructure.clsSalesOrder.GetSalesOrderDetail(lSalesOrderID, typConnection)
            ' blnNoneShipped is True when any line has a non-zero QtyShipped: the order is then
            ' priced for what was picked (shipped). Only when no line has shipped is it priced for
            ' what was ordered, the SALES_ORDER_PHYSICAL_STATUS parameter ID 2 applied and
            ' BulkPickSlipID set to 0. For example, quantities 0 and 0 cause the reset, while 0 and
            ' 3 leave the order as is.
            Dim blnNoneShipped As Boolean = typSalesOrder.SalesOrderLines.Any(Function(typLine) typLine.QtyShipped <> 0)
            For Each typSolLines As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                DBStructure.clsSalesOrder.CalculateOrderLine(typSolLines, blnNoneShipped, typConnection)
            Next
            ' Totals are worked out after every line has been recalculated, so they reflect the
            ' new line values.
            DBStructure.clsSalesOrder.CalculateTotals(typSalesOrder, typConnection)
            If Not blnNoneShipped Then
                typSalesOrder.OperationalStatusID = DBStructure.clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 2)
                typSalesOrder.BulkPickSlipID = 0
            End If
            ' The order is saved whichever pricing basis was used.
            DBStructure.clsSalesOrder.UpdateSalesOrder(typSalesOrder, False, False, False, True, typConnection, False, False, Nothing, Nothing, False)

        Catch iexError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region

#Region "LoadAllDBCode and CheckPreferenceON..."

    ''' <summary>
    ''' Reloads the ini into a new cls_ServerInfo on every call, so a change to the ini database
    ''' list is picked up at the next pass. Codes keep the ini's order. A failed load or an
    ''' exception returns an empty list, and the callers' loops then do nothing.
    ''' </summary>
    Private Function LoadAllDBCode() As List(Of String)
        Dim sDBCodes As New List(Of String)()
        Try
            Dim typServerInfo As New IniFile.cls_ServerInfo
            Dim typIniProcessor As New IniFile.Processor(gchlHandler)
            If typIniProcessor.LoadIniFile(typServerInfo, False, False) Then
                ' read from the ini file
                For i As Integer = 0 To typServerInfo.Databases.Count - 1
                    sDBCodes.Add(typServerInfo.Databases(i).DatabaseCode)
                Next
            End If
        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
        Return sDBCodes
    End Function

    ''' <summary>
    ''' Reads two ClientPreferences rows through the connection for the empty code. In each row,
    ''' DefaultID is the interval in seconds and Hide switches it off. A missing row keeps the
    ''' previous value; for example, the 120-second field defaults survive when neither row exists.
    ''' </summary>
    Private Sub LoadProcessInterval()
        Try
            Dim dbTaskCon As DBConnector.SQLServer = Multicompany.clsMulticompany_Common.GetDBConnection("")

            Dim sSQL As String = "SELECT * FROM ClientPreferences WHERE FieldName = 'DATAWIZARD_PROCESS_INTERVAL'"
            Dim dsData As DataSet = dbTaskCon.GetDataSet(sSQL)

            Dim iCheck As LANTAVIA.Enums.TrueFalseErrorType = dbTaskCon.DatasetIsEmpty(dsData)

            If iCheck = LANTAVIA.Enums.TrueFalseErrorType.No_Error Then
                ' Only the first matching row is used. For example, DefaultID 300 with Hide False
                ' gives 300 seconds; DefaultID 0 with Hide False gives 120; any Hide value that
                ' converts to True gives 0.
                _iTalleRelDataWizardSchedulingInterval_Seconds = dsData.Tables(0).Rows(0)("DefaultID")
                If CBool(dsData.Tables(0).Rows(0)("Hide")) Then
                    _iTalleRelDataWizardSchedulingInterval_Seconds = 0
                Else
                    If _iTalleRelDataWizardSchedulingInterval_Seconds = 0 Then
                        _iTalleRelDataWizardSchedulingInterval_Seconds = 120
                    End If
                End If
            End If

            sSQL = "SELECT * FROM ClientPreferences WHERE FieldName = 'SERVER_PROCESS_INTERVAL'"
            dsData = dbTaskCon.GetDataSet(sSQL)

            iCheck = dbTaskCon.DatasetIsEmpty(dsData)

            If iCheck = LANTAVIA.Enums.TrueFalseErrorType.No_Error Then
                ' For example, DefaultID 60 with Hide not equal to YesNoType.eYes gives 60
                ' seconds; DefaultID 0 gives 120; Hide equal to eYes gives 0, which switches the
                ' task pass off.
                _iTalleRelProcessesInterval_Seconds = CInt(dsData.Tables(0).Rows(0)("DefaultID"))
                If dsData.Tables(0).Rows(0)("Hide") = YesNoType.eYes Then
                    _iTalleRelProcessesInterval_Seconds = 0
                Else
                    If _iTalleRelProcessesInterval_Seconds = 0 Then
                        _iTalleRelProcessesInterval_Seconds = 120
                    End If
                End If
            End If
            dbTaskCon.CloseDatabase()
        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reads DefaultID for the named ClientPreferences field through the given connection, with the
    ''' field name quoted by Str2SQL, and turns it into a Boolean with DetermineYesNoBoolean. A
    ''' missing row, a query error or an exception all reach the end of the function without a
    ''' Return, so the result is False.
    ''' </summary>
    Private Function IsTurnedOn(typConnection As LANTAVIA.Interfaces.IConnectionVars, sFieldName As String) As Boolean

        Try
            Dim sSQL As String = "SELECT DefaultID FROM ClientPreferences WHERE FieldName = " & typConnection.dbcConnector.Str2SQL(sFieldName)

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim iCheck As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsData)
            If iCheck = LANTAVIA.Enums.TrueFalseErrorType.No_Error Then

                If DBStructure.clsCommonFunctions.DetermineYesNoBoolean(dsData.Tables(0).Rows(0)("DefaultID"), typConnection) Then
                    Return True
                End If
            End If
        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Handle UnHandled Exceptions..."

    ''' <summary>
    ''' Attached to AppDomain.UnhandledException in StartServer.
    ''' </summary>
    Public Sub UnHandledExceptionError(sender As Object, e As System.UnhandledExceptionEventArgs)
        Try
            If TypeOf e.ExceptionObject Is OutOfMemoryException Then
                ' After logging, End stops the process at once, without StopServer or any further
                ' cleanup.
                gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, e.ExceptionObject.ToString())
                End
            ElseIf e.ExceptionObject.GetType() Is GetType(Threading.ThreadAbortException) Then
                'This is normal
            Else
                ' Any exception type other than OutOfMemoryException and ThreadAbortException is
                ' passed to the handler without a message style.
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e.ExceptionObject)
            End If
        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Attached to Application.ThreadException in StartServer. OutOfMemoryException is logged and
    ''' ends the process, NullReferenceException is ignored, and anything else is only logged.
    ''' </summary>
    Public Sub ThreadExceptionHandler(sender As Object, e As System.Threading.ThreadExceptionEventArgs)
        Try
            If TypeOf e.Exception Is OutOfMemoryException Then
                gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, e.Exception.ToString())
                End
            ElseIf e.Exception.GetType() Is GetType(NullReferenceException) Then
                'This is normal
            Else
                ' Other exceptions are logged only; no message box is shown and the server keeps
                ' running.
                gchlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, e.Exception.ToString())
            End If
        Catch iexError As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iexError, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
