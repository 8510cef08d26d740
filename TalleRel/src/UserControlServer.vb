' Runs the TCP login server. It listens on a configured address and port, accepts each client on
' its own Winsock object, and answers login, forced-logoff and license-count commands. StartServer
' sets up the database connector, the multilingual processor and the global connection data before
' it binds the listener, and a listener error state calls StartServer again. Each accepted
' connection gets an index on Connected, has its text commands parsed by ProcessData on
' DataArrival, and is cleaned up on Disconnected. Logged-in clients are kept in a concurrent
' dictionary keyed by session name, which drives license counting, forced logoff and disconnect
' cleanup.
Imports System.Reflection
Imports CentralHandlerLibrary.Mod_Types
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Friend Class UserControlServer

    ''' <summary>
    ''' Listening socket only. Its ConnectionRequest and StateChanged events are wired by Handles,
    ''' while each accepted client socket is a separate object wired with AddHandler in
    ''' wskServer_ConnectionRequest.
    ''' </summary>
    Private WithEvents wskServer As Winsock.Winsock
    ''' <summary>
    ''' Logged-in clients keyed by SessionName. An entry is added only after a successful login
    ''' reply and removed on disconnect or forced logoff. Sockets that are connected but not yet
    ''' logged in are never in it, so they are not counted against licenses.
    ''' </summary>
    Private _dicConnections As New Concurrent.ConcurrentDictionary(Of String, Winsock.Winsock)

    Private _sIPAddress As String
    Private _lPortNo As Long
    ''' <summary>
    ''' Last index handed to a connection. It wraps so that indexes stay between 1 and 100000000.
    ''' </summary>
    Private _iSessionCounter As Integer = 0
    Private _ynForceSingleLogon As YesNoType = YesNoType.NotSet
    ''' <summary>
    ''' Re-entrancy guard. It is set while StartServer runs, so an error state raised during startup
    ''' does not call StartServer again from wskServer_StateChanged.
    ''' </summary>
    Private _bInStartServer As Boolean = False

    Private _chlHandler As New CentralHandlerLibrary.Handler("LANTAVIA Server", True, 15000, False, "Log.dat", "")
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    Private _dbcConnector As SQLServer
    Private _prmManageParams As ManageParameters.clsManageParameters = New ManageParameters.clsManageParameters

    Public Sub New()
    End Sub

    Friend Property IPAddress() As String
        Set(ByVal Val As String)
            _sIPAddress = Val
        End Set
        Get
            Return _sIPAddress
        End Get
    End Property

    Friend Property PortNo() As Long
        Set(ByVal Val As Long)
            _lPortNo = Val
        End Set
        Get
            Return _lPortNo
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the listener reached the listening state. A call made while another
    ''' StartServer is still in progress returns True at once and does nothing.
    ''' </summary>
    Friend Function StartServer() As Boolean
        Dim bSuccessful As Boolean = False
        Try
            If _bInStartServer Then
                Return True
            End If
            _bInStartServer = True
            'Initialise DBConnector Object
            _dbcConnector = Multicompany.clsMulticompany_Common.GetDBConnection("")
            _chlHandler.DatabaseObject = _dbcConnector
            _chlHandler.SuppressMessages = True 'prevent messagebox from displaying

            _chlHandler.MultiLingualObject = New Multilingual.Processor(CentralHandlerLibrary.Mod_Types.LanguageTableType.frmNone, _chlHandler)
            _prmManageParams.CentralHandler = _chlHandler
            ' The connection variables are built from the handler's database and multilingual
            ' objects, so both must be assigned above before this call.
            _typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(_chlHandler,
                                                                                    _chlHandler.DatabaseObject,
                                                                                    _chlHandler.MultiLingualObject,
                                                                                    _prmManageParams)
            DBStructure.Mod_GlobalVariables.Initialise(Nothing, _typConnection)
            _Log.WriteSystemLog(LogType.Event, MethodBase.GetCurrentMethod.Name, "Initialise Winsock", "")
            'Bind to Network
            wskServer = New Winsock.Winsock(_sIPAddress, _lPortNo)
            wskServer.CentralHandler = gchlHandler
            wskServer.Listen()
            ' Pumps the Windows message loop while the socket is starting. The loop ends on any
            ' other state, including error.
            While wskServer.GetState = Winsock.WinsockStates.wskStarting
                System.Windows.Forms.Application.DoEvents()
            End While

            bSuccessful = (wskServer.GetState = Winsock.WinsockStates.wskListening)

            _Log.WriteSystemLog(LogType.Event, MethodBase.GetCurrentMethod.Name, "Server on " & _sIPAddress & ":" & _lPortNo & " has started without errors", "")
        Catch excError As Exception
            _Log.WriteSystemLog(LogType.Message, MethodBase.GetCurrentMethod.Name, "Starting server on " & _sIPAddress & ":" & _lPortNo & " with errors.", "")
            _Log.WriteSystemLog(LogType.Message, MethodBase.GetCurrentMethod.Name, excError.Message, "")
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        _Log.WriteSystemLog(LogType.Event, MethodBase.GetCurrentMethod.Name, "Result - " & If(bSuccessful, "True", "False"), "")
        ' Cleared after the Try, so the guard is released whether startup succeeded or threw.
        _bInStartServer = False
        Return bSuccessful
    End Function

    Friend Function StopServer() As Boolean
        Try
            ' Clearing the dictionary drops every session from license counting at once. The
            ' client sockets themselves are not closed here.
            _dicConnections.Clear()
            If Not IsNothing(wskServer) Then
                wskServer.Close()
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Friend Function RestartServer() As Boolean
        Dim bSuccessful As Boolean = False
        Try
            wskServer.Close()
            wskServer = New Winsock.Winsock(_sIPAddress, _lPortNo)

            ' bSuccessful reports only that closing and constructing did not throw.
            bSuccessful = True
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccessful
    End Function

    Friend Function KillClient(ByVal lClientSessionID As Integer) As Boolean

    End Function

    ''' <summary>
    ''' Each incoming request gets its own Winsock on the local IP and the listener's port, so the
    ''' listener stays free for further requests. Handlers are attached with AddHandler because
    ''' these sockets are created at run time and cannot use Handles.
    ''' </summary>
    Private Sub wskServer_ConnectionRequest(ByRef sender As Winsock.Winsock, ByVal sckRequestID As System.Net.Sockets.Socket) Handles wskServer.ConnectionRequest
        Try
            Dim wskServerConnect As Winsock.Winsock = New Winsock.Winsock(Winsock.Winsock.LocalIP, sender.LocalPort) With {
                .CentralHandler = gchlHandler,
                .RefreshStateInterval = 15000
            }
            AddHandler wskServerConnect.Connected, AddressOf Me.wskServer_Connected
            AddHandler wskServerConnect.Disconnected, AddressOf Me.wskServer_Disconnected
            AddHandler wskServerConnect.DataArrival, AddressOf Me.wskServer_DataArrival
            wskServerConnect.Accept(sckRequestID)
        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub wskServer_Connected(ByRef sender As Winsock.Winsock)
        Try
            ' Wraps after 100000000. A counter of 99999999 becomes 100000000, and the next call
            ' resets it to 0 and hands out 1. The index becomes part of SessionName, which keeps
            ' the names of concurrent connections apart.
            If _iSessionCounter > 99999999 Then
                _iSessionCounter = 0
            End If
            _iSessionCounter += 1

            sender.Index = _iSessionCounter
        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only the error state is acted on. StartServer is called again unless the guard shows it is
    ''' already running, and that call replaces wskServer with a new listener.
    ''' </summary>
    Private Sub wskServer_StateChanged(ByRef sender As Winsock.Winsock, ByVal state As Winsock.WinsockStates) Handles wskServer.StateChanged
        Try
            Select Case state
                Case Winsock.WinsockStates.wskError
                    gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, New Exception("Winsock state changed to Error."), MsgBoxStyle.Critical)
                    _Log.WriteSystemLog(LogType.Error, MethodBase.GetCurrentMethod.Name, "Winsock state changed to Error.", "")
                    If Not _bInStartServer Then
                        If StartServer() Then
                            _Log.WriteSystemLog(LogType.Event, MethodBase.GetCurrentMethod.Name, "Restart Server listening successful.", "")
                        Else
                            _Log.WriteSystemLog(LogType.Error, MethodBase.GetCurrentMethod.Name, "Restart server listening failed.", "")
                        End If
                    End If
            End Select
        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Cleans up after a client. Its login log entry is removed, its RecordLock rows are flagged,
    ''' and it leaves the connection dictionary, which frees its license slot. It relies on the
    ''' SessionName and DatabaseNo that a successful login stored on the socket.
    ''' </summary>
    Private Sub wskServer_Disconnected(ByRef sender As Winsock.Winsock)
        Try
            Call clsLoggedInUser.RemoveUserLoginLog(sender.SessionName, sender.DatabaseNo)

            ' Update RecordLock table to reflect who disconnected
            Dim dbcConnector As New SQLServer
            ' Opens a separate connection to the client's own database from the ini file, not the
            ' connector created in StartServer.
            Dim dbServerInfo As IniFile.cls_Database = ServerInfo.IniFileInfo.Databases(sender.DatabaseNo)
            If dbcConnector.OpenConnection(dbServerInfo.ServerIPAddress, dbServerInfo.PortNo, dbServerInfo.DatabaseName, dbServerInfo.UserName, dbServerInfo.Password, "") Then
                ' Marks every lock held under this session as disconnected, stamped with the
                ' database server's current time.
                Dim sSQL As String = "UPDATE RecordLock SET IsDisconnected = " & 1 & ", DisconnectedDate = GetDate() "
                sSQL &= " WHERE SessionName = " & dbcConnector.Str2SQL(sender.SessionName)

                dbcConnector.ExecSQL(sSQL)

            End If

            ' Close DB Connection
            dbcConnector.CloseDatabase()

            dbServerInfo = Nothing

            ' Remove Client from connections dictionary
            Dim typExisting As Winsock.Winsock = Nothing
            ' TryRemove does nothing if the session never logged in.
            _dicConnections.TryRemove(sender.SessionName, typExisting)
        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub wskServer_DataArrival(ByRef sender As Winsock.Winsock, ByVal BytesTotal As Integer)
        Try
            Dim sData As String = ""
            sender.GetData(sData)
            ProcessData(sender, sData)
        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A message has the form command, EndOfCommand, payload. The payload is a list of fields
    ''' joined by RecordSeparator, for a login: user, password, version, machine, DB code, licensing
    ''' mode and multi-login flag.
    ''' </summary>
    Private Sub ProcessData(ByVal sckServer As Winsock.Winsock, ByVal sData As String)
        Try
            Dim varReturn = Nothing
            Dim aryRecord() As String
            Dim bForcedLogin As Boolean = False
            Dim bAllowMultiLogin As Boolean = False
            Dim bIsSuperUser As Boolean = False

            Dim iDatabaseNo As Integer = 0

            Dim lUserID As Long = 0
            varReturn = Split(sData, sckServer.EndOfCommand)
            If IsArray(varReturn) Then
                ' Split always returns an array, so this bound check is what ignores a message
                ' that has no EndOfCommand and therefore no payload.
                If UBound(varReturn) < 1 Then
                    Exit Sub
                End If
                ' Val reads the leading number of the command part, and non-numeric text gives 0.
                Select Case Val(varReturn(0))
                    Case Winsock.Winsock_Command.SendLoginDetails
                        aryRecord = Split(varReturn(1), sckServer.RecordSeparator)
                        If Not IsArray(aryRecord) Then
                            SendLoginFailed(sckServer, Winsock.Winsock_Command.SendInvalidLogin)
                            Exit Sub
                        Else
                            ' At least four fields (user, password, version, machine) are
                            ' required. The DB code and the later fields are optional.
                            If UBound(aryRecord) < 3 Then
                                SendLoginFailed(sckServer, Winsock.Winsock_Command.SendInvalidLogin)
                                Exit Sub
                            End If
                            ' 0 - Username
                            ' 1 - Password
                            ' 2 - Version Number
                            ' 3 - Machine Name
                            ' 4 - DB Code
                            ' 5 - Licensing Mode
                            ' 6 - Force Single Login

                            If aryRecord.Length >= 5 Then
                                ' Without a DB code field, iDatabaseNo stays 0, the first
                                ' configured database. An unknown code is answered with
                                ' UnknownDBCode followed by the client's version in upper case,
                                ' and no login is attempted.
                                iDatabaseNo = GetDatabaseNo(aryRecord(4))
                                If iDatabaseNo < 0 Then
                                    With sckServer
                                        .Send(Winsock.Winsock_Command.UnknownDBCode & .EndOfCommand &
                                          aryRecord(2).ToUpper & .EOT)
                                    End With
                                    Exit Sub
                                End If
                            End If


                            If aryRecord.Length > 6 Then
                                ' CBool accepts True/False text or a number. Other text throws and
                                ' is caught by the outer handler, so no reply is sent.
                                bAllowMultiLogin = CBool(aryRecord(6))
                            End If

                            ' CheckLogin takes the password as a ByRef, therefore we will try 
                            ' to set a generic decrytion method which will only decrypt if an
                            ' encryption method has been set.
                            Dim sPassword As String = aryRecord(1)
                            gEncryption.Decrypt(sPassword)

                            ' CheckLogin fills bIsSuperUser and bForcedLogin by reference. A
                            ' result above zero is the user ID.
                            lUserID = clsUser.CheckLogin(aryRecord(0), sPassword, bIsSuperUser, iDatabaseNo, bAllowMultiLogin, False, bForcedLogin)

                            ' The session name joins server name, local IP, local port, connection
                            ' index, user ID and the multi-login flag with colons, ending for
                            ' example in ":7:42:False". It is set even when the login fails, with
                            ' user ID 0.
                            sckServer.SessionName = ServerInfo.IniFileInfo.ServerName & ":" & Winsock.Winsock.LocalIP() & ":" & sckServer.LocalPort & ":" & sckServer.Index & ":" & lUserID & ":" & bAllowMultiLogin
                            If lUserID > 0 Then

                                ' A super user may not use multi-login. This check rejects the
                                ' login before any socket state or license is taken.
                                If bAllowMultiLogin And bIsSuperUser Then
                                    SendLoginFailed(sckServer, Winsock.Winsock_Command.MultiUsersNotPermitted)
                                    Exit Sub
                                Else
                                    sckServer.DatabaseNo = iDatabaseNo
                                    sckServer.UserID = lUserID
                                    sckServer.IsSuperUser = bIsSuperUser
                                    If aryRecord.Length >= 6 Then
                                        ' Val turns non-numeric text into 0 instead of throwing.
                                        ' With only five fields, the mode defaults to Search.
                                        sckServer.LicensingMode = CInt(Val(aryRecord(5).ToString))
                                    Else
                                        sckServer.LicensingMode = LANTAVIALicensingMode.Search
                                    End If

                                    If Not bIsSuperUser Then
                                        ' Super users skip the license count. On refusal,
                                        ' CheckMaximumUserLicenses has already sent
                                        ' SendMaxNoUsers, so this path just stops and leaves the
                                        ' socket connected, while the fast-login path disposes it.
                                        If Not CheckMaximumUserLicenses(sckServer) Then Exit Sub
                                    End If

                                    ' The success reply is sent before the session enters the
                                    ' dictionary and the login log, so the client holds its
                                    ' SessionName from this point.
                                    sckServer.Send(Winsock.Winsock_Command.SendLoginSuccessful & sckServer.EndOfCommand & sckServer.SessionName & sckServer.EOT)

                                    Dim typLogin As New cls_LoggedInUser
                                    typLogin.Username = aryRecord(0)
                                    typLogin.MachineName = aryRecord(3)
                                    typLogin.IPAddress = sckServer.RemoteHostIP
                                    typLogin.LoginTime = Now
                                    typLogin.SessionName = sckServer.SessionName
                                    typLogin.UserID = lUserID
                                    typLogin.VersionNumber = aryRecord(2)
                                    typLogin.LicensingMode = sckServer.LicensingMode

                                    ' Registering here makes the client count towards licenses
                                    ' from now on. The update function replaces any socket stored
                                    ' under the same name.
                                    _dicConnections.AddOrUpdate(sckServer.SessionName, sckServer, Function(ByVal sKey As String, ByVal typExisting As Winsock.Winsock) sckServer)

                                    Call clsLoggedInUser.CreateUserLoginLog(typLogin, iDatabaseNo)

                                End If
                            Else
                                ' When CheckLogin reports an existing session, the client is told
                                ' ExistingSessionFound rather than invalid login.
                                Dim iCommand As Winsock.Winsock_Command = Winsock.Winsock_Command.SendInvalidLogin
                                If bForcedLogin Then
                                    iCommand = Winsock.Winsock_Command.ExistingSessionFound
                                End If
                                SendLoginFailed(sckServer, iCommand)
                            End If
                        End If

                    ' Same login as SendLoginDetails, with these differences: field 6 is not read,
                    ' CheckLogin gets False as its last argument, a failure always replies
                    ' SendInvalidLogin, success replies SuccessfulFastLogin, and a license refusal
                    ' disposes the socket.
                    Case Winsock.Winsock_Command.SendLoginDetailsSuppressMaxUserAlert
                        aryRecord = Split(varReturn(1), sckServer.RecordSeparator)
                        If Not IsArray(aryRecord) Then
                            SendLoginFailed(sckServer, Winsock.Winsock_Command.SendInvalidLogin)
                            Exit Sub
                        Else
                            If UBound(aryRecord) < 3 Then
                                SendLoginFailed(sckServer, Winsock.Winsock_Command.SendInvalidLogin)
                                Exit Sub
                            End If
                            ' 0 - Username
                            ' 1 - Password
                            ' 2 - Version Number
                            ' 3 - Machine Name
                            ' 4 - DB Code
                            ' 5 - Licensing Mode
                            ' 6 - Force Single Login

                            If aryRecord.Length >= 5 Then
                                iDatabaseNo = GetDatabaseNo(aryRecord(4))
                                If iDatabaseNo < 0 Then
                                    With sckServer
                                        .Send(Winsock.Winsock_Command.UnknownDBCode & .EndOfCommand &
                                          aryRecord(2).ToUpper & .EOT)
                                    End With
                                    Exit Sub
                                End If
                            End If
                            ' CheckLogin takes the password as a ByRef, therefore we will try 
                            ' to set a generic decrytion method which will only decrypt if an
                            ' encryption method has been set.
                            Dim sPassword As String = aryRecord(1)
                            gEncryption.Decrypt(sPassword)

                            lUserID = clsUser.CheckLogin(aryRecord(0), sPassword, bIsSuperUser, iDatabaseNo, bAllowMultiLogin, False, False)

                            sckServer.SessionName = ServerInfo.IniFileInfo.ServerName & ":" & Winsock.Winsock.LocalIP() & ":" & sckServer.LocalPort & ":" & sckServer.Index & ":" & lUserID & ":" & bAllowMultiLogin
                            If lUserID > 0 Then

                                If bAllowMultiLogin And bIsSuperUser Then
                                    SendLoginFailed(sckServer, Winsock.Winsock_Command.MultiUsersNotPermitted)
                                    Exit Sub
                                Else
                                    With sckServer
                                        .DatabaseNo = iDatabaseNo
                                        .UserID = lUserID
                                        .IsSuperUser = bIsSuperUser
                                        If aryRecord.Length >= 6 Then
                                            ' This is to avoid a Cast Exception if garbage data exists in the 
                                            ' LicensingMode parameter.
                                            .LicensingMode = CInt(Val(aryRecord(5).ToString))
                                        Else
                                            .LicensingMode = LANTAVIALicensingMode.Search
                                        End If

                                        If Not bIsSuperUser Then
                                            If Not CheckMaximumUserLicenses(sckServer) Then
                                                ' Unlike the full login, a refused fast login
                                                ' disposes the client socket.
                                                .Dispose()
                                                Exit Sub
                                            End If
                                        End If

                                        .Send(Winsock.Winsock_Command.SuccessfulFastLogin & sckServer.EndOfCommand & sckServer.SessionName & sckServer.EOT)


                                        Dim typLogin As New cls_LoggedInUser
                                        typLogin.MachineName = aryRecord(3)
                                        typLogin.IPAddress = sckServer.RemoteHostIP
                                        typLogin.LoginTime = Now
                                        typLogin.SessionName = sckServer.SessionName
                                        typLogin.UserID = lUserID
                                        typLogin.VersionNumber = aryRecord(2)
                                        typLogin.LicensingMode = sckServer.LicensingMode

                                        _dicConnections.AddOrUpdate(sckServer.SessionName, sckServer, Function(ByVal sKey As String, ByVal typExisting As Winsock.Winsock) sckServer)

                                        Call clsLoggedInUser.CreateUserLoginLog(typLogin, sckServer.DatabaseNo)

                                        .Send(Winsock.Winsock_Command.SuccessfulFastLogin & sckServer.EndOfCommand & sckServer.SessionName & sckServer.EOT)
                                    End With
                                End If
                            Else
                                SendLoginFailed(sckServer, Winsock.Winsock_Command.SendInvalidLogin)
                            End If
                        End If

                    ' Payload field 0 is the session name to end, and field 1 is the name reported
                    ' to that client as the one who forced it off. Fewer than two fields are
                    ' ignored without a reply.
                    Case Winsock.Winsock_Command.ForceLogoff
                        aryRecord = Split(varReturn(1), sckServer.RecordSeparator)
                        If Not IsArray(aryRecord) Then
                            Exit Sub
                        Else
                            If UBound(aryRecord) < 1 Then
                                Exit Sub
                            End If
                            ' Only a logged-in client may force a session off: a super user any session, another user only its own.
                            Dim wskTarget As Winsock.Winsock = Nothing
                            If Not _dicConnections.ContainsKey(sckServer.SessionName) Then Exit Sub
                            ' A non-super user passes only if the target session is registered and
                            ' has the same user ID. A super user may name any session, even one
                            ' not in the dictionary.
                            If Not sckServer.IsSuperUser AndAlso Not (_dicConnections.TryGetValue(aryRecord(0), wskTarget) AndAlso wskTarget.UserID = sckServer.UserID) Then Exit Sub
                            ForceLogoff(sckServer.SessionName, aryRecord(0), aryRecord(1))
                        End If

                    Case Winsock.Winsock_Command.SendLicenseKey
                        'Authenticate License Key by reading the Key file
                        If Not clsLicense.IsLicenseOk(ServerInfo.License.LicenseKey, ServerInfo.IniFileInfo.ServerName) Then Exit Sub

                    Case Winsock.Winsock_Command.GetLicensesInUse
                        ' Answered with the total number of non-super-user sessions.
                        Me.SendLicensesInUse(sckServer, Winsock.Winsock_Command.GetLicensesInUse)

                End Select


            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the zero-based index of the configured database whose code matches, ignoring case,
    ''' and 0 for an empty code. After the loop, i holds the matching index or, with no match, the
    ''' count. Example with codes A, B, C: "b" gives 1, "a" gives 0 with i = 0, and "x" leaves i =
    ''' 3, so the result becomes -1. With no databases configured, the result is 0.
    ''' </summary>
    Private Function GetDatabaseNo(ByVal sDatabaseCode As String) As Integer
        Dim iDatabaseNo As Integer = 0
        Try

            'First check that a database code is given!
            If sDatabaseCode = "" Then Exit Try

            Dim i As Integer
            For i = 0 To ServerInfo.IniFileInfo.Databases.Count - 1

                If sDatabaseCode.ToUpper = ServerInfo.IniFileInfo.Databases(i).DatabaseCode.ToUpper Then
                    iDatabaseNo = i
                    Exit For
                End If
            Next

            If (iDatabaseNo = 0) And (i > 0) Then
                iDatabaseNo = -1
            End If
        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return iDatabaseNo
    End Function

    ''' <summary>
    ''' Decides whether one more non-super-user login fits the license. Counts come from the
    ''' dictionary before this client is added. Three checks run in turn, and the first that fails
    ''' sends SendMaxNoUsers and returns False. An exception also returns False.
    ''' </summary>
    Private Function CheckMaximumUserLicenses(ByRef sckServer As Winsock.Winsock) As Boolean
        Try
            Dim lTotalLoggedInUsers As Long
            Dim lMainLicenseMaxUsers As Long = ServerInfo.License.NoOfUsers
            Dim lTotalSubLicenseMaxUsers As Long = 0
            Dim lMainLicensesLoggedIn As Long = 0
            Dim lSubLicensesLoggedIn As Long = 0


            ' Dictionary containing based on licensing mode how many users
            Dim dicTotalLoggedInUsers As Generic.SortedList(Of LANTAVIALicensingMode, Long) = Me.GetTotalLoggedInUsers(lTotalLoggedInUsers)
            ' Dictionary containing Licensing mode and their maximum limit.
            Dim dicSubLicenseLimits As Generic.SortedList(Of LANTAVIALicensingMode, Long)
            dicSubLicenseLimits = GetSubLicenseUserLimits(sckServer)

            ' Splits the current sessions into main (Search) and sub-license counts.
            For Each iDef As KeyValuePair(Of LANTAVIALicensingMode, Long) In dicTotalLoggedInUsers
                Select Case iDef.Key
                    Case LANTAVIALicensingMode.Search
                        ' This is the main licensing Mode.
                        lMainLicensesLoggedIn += iDef.Value
                    Case Else
                        ' All other licensing modes are sub licensing modes
                        lSubLicensesLoggedIn += iDef.Value
                End Select
            Next

            ' Get the total users for all commands that have the restricted users.
            For Each iDef As KeyValuePair(Of LANTAVIALicensingMode, Long) In dicSubLicenseLimits
                ' Adds up the limits reserved for every sub-license mode. These seats are taken
                ' out of the Search pool.
                Select Case iDef.Key
                    Case LANTAVIALicensingMode.Search
                        ' Do nothing as this uses the maximum user count.
                    Case Else
                        ' All other licensing modes are validated.
                        lTotalSubLicenseMaxUsers += iDef.Value
                End Select
            Next

            Dim lThisActualUsers As Long = 0
            Dim lThisLimit As Long = 0

            ' A mode with no sessions, or with no limit row, leaves its value at 0.
            If dicTotalLoggedInUsers.Keys.Contains(sckServer.LicensingMode) Then
                lThisActualUsers = dicTotalLoggedInUsers(sckServer.LicensingMode)
            End If

            If dicSubLicenseLimits.Keys.Contains(sckServer.LicensingMode) Then
                lThisLimit = dicSubLicenseLimits(sckServer.LicensingMode)
            End If
            ' If dictionary has the User license then validate them
            Select Case sckServer.LicensingMode
                Case LANTAVIALicensingMode.Search

                    'Check if we have reached or exceed maximum logged in users
                    'for a main license
                    If lMainLicensesLoggedIn >= (lMainLicenseMaxUsers - lTotalSubLicenseMaxUsers) Then
                        gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                        "lMainLicenseUsersOnline >= (lMainLicenseMaxUsers - lTotalSubLicenseMaxUsers)" & vbCrLf &
                                        "lMainLicenseUsersOnline : " & lMainLicensesLoggedIn & " lMainLicenseMaxUsers : " & lMainLicenseMaxUsers & " lTotalSubLicenseMaxUsers : " & lTotalSubLicenseMaxUsers,
                                        MsgBoxStyle.Critical)
                        Me.SendMaximumNoOfUserReached(sckServer)
                        Exit Function
                    End If
                Case LANTAVIALicensingMode.Advanced
                    ' Optional License Type (Main or Advanced)
                    If lThisActualUsers >= lThisLimit Then
                        gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                       "lUsersNow >= lThisLimit" & vbCrLf &
                                       "lUsersNow : " & lThisActualUsers & " lThisLimit : " & lThisLimit,
                                       MsgBoxStyle.Critical)
                        Me.SendMaximumNoOfUserReached(sckServer)
                        Exit Function
                    End If
            End Select

            ' Every mode, including those not named above, is finally bounded by the total
            ' licensed users. With NoOfUsers 10, a login is refused once 10 non-super-user
            ' sessions exist.
            If lTotalLoggedInUsers >= lMainLicenseMaxUsers Then
                gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                       "lTotalLoggedIn >= lMainLicenseMaxUsers" & vbCrLf &
                                       "lTotalLoggedIn : " & lTotalLoggedInUsers & " lMainLicenseMaxUsers : " & lMainLicenseMaxUsers,
                                       MsgBoxStyle.Critical)
                Me.SendMaximumNoOfUserReached(sckServer)
                Exit Function
            End If

            ' Assigning the function name makes Exit Function return True. The Return False below
            ' is reached only after an exception.
            CheckMaximumUserLicenses = True
            Exit Function
        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Replies with the total count only, not the per-mode list computed here. Exceptions are
    ''' discarded, so a failed send is not reported.
    ''' </summary>
    Private Sub SendLicensesInUse(ByRef sckServer As Winsock.Winsock, ByVal wskCommand As Winsock.Winsock_Command)
        Dim lTotalLoggedInUsers As Long
        Try
            Dim dicTotalLoggedInUsers As Generic.SortedList(Of LANTAVIALicensingMode, Long) = GetTotalLoggedInUsers(lTotalLoggedInUsers)
            With sckServer
                .Send(wskCommand & .EndOfCommand &
                                   CStr(lTotalLoggedInUsers) &
                                   .EOT)
            End With
        Catch excError As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Failure replies carry an empty payload between EndOfCommand and EOT.
    ''' </summary>
    Private Sub SendLoginFailed(ByRef sckServer As Winsock.Winsock, ByVal wskCommand As Winsock.Winsock_Command)
        Try
            With sckServer
                .Send(wskCommand & .EndOfCommand & .EOT)
            End With
        Catch excError As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The reply carries the overall licensed user count, even when the refusal came from a
    ''' sub-license limit.
    ''' </summary>
    Private Sub SendMaximumNoOfUserReached(ByRef sckServer As Winsock.Winsock)
        Try
            With sckServer
                .Send(Winsock.Winsock_Command.SendMaxNoUsers & .EndOfCommand &
                               CStr(ServerInfo.License.NoOfUsers) &
                               .EOT)
            End With
        Catch excError As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Uses two separate Try blocks, so a failure while notifying the target does not stop the
    ''' login log removal and dictionary cleanup. Returns True only when the second block completes.
    ''' </summary>
    Private Function ForceLogoff(ByVal sCurrentSession As String, ByVal sKillSessionName As String, ByVal sForcePerson As String) As Boolean
        Try

            ' Close the connection of the target Killsession
            If _dicConnections.ContainsKey(sKillSessionName) = True Then
                Dim wskClient As Winsock.Winsock = _dicConnections(sKillSessionName)
                ' The target is told only while connected. This method itself does not close the
                ' target socket.
                If wskClient.GetState = Winsock.WinsockStates.wskConnected Then
                    'Tell the client we are dropping the connection
                    wskClient.Send(Winsock.Winsock_Command.ForcedLogoffConfirm & wskClient.EndOfCommand & sForcePerson & wskClient.EOT)
                End If
                wskClient = Nothing

            End If

        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Try

            ' Update LoginLog for target Killsession if exists
            If _dicConnections.ContainsKey(sCurrentSession) = True Then
                ' The login log row is removed in the requester's database. If the requester is
                ' not registered, it is removed only when exactly one database exists, using index
                ' 0.
                Dim iDatabaseNo As Integer = _dicConnections(sCurrentSession).DatabaseNo
                Call clsLoggedInUser.RemoveUserLoginLog(sKillSessionName, iDatabaseNo)
            Else
                If ServerInfo.IniFileInfo.Databases.Count = 1 Then
                    Call clsLoggedInUser.RemoveUserLoginLog(sKillSessionName, 0)
                End If
            End If

            ' Remove Client from connections dictionary
            If _dicConnections.ContainsKey(sKillSessionName) = True Then
                Dim typExisting As Winsock.Winsock = Nothing
                _dicConnections.TryRemove(sKillSessionName, typExisting)
            End If

            ForceLogoff = True

        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' If the name is missing, the indexer throws, the error is reported, and a new unconnected
    ''' Winsock is returned instead of Nothing.
    ''' </summary>
    Private Function GetClient(ByVal sSessionName As String) As Winsock.Winsock
        Dim typClient As New Winsock.Winsock
        Try
            typClient = _dicConnections(sSessionName)
        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typClient
    End Function
    ''' <summary>
    ''' Dictionary with key being command set and value is sublicense limit.
    ''' </summary>
    ''' <param name="sckServer"></param>
    ''' <returns>Dictionary with key being command set and value is sublicense limit.</returns>
    Private Function GetSubLicenseUserLimits(ByRef sckServer As Winsock.Winsock) As Generic.SortedList(Of LANTAVIALicensingMode, Long)
        ' Rows come from the Param table of the client's own database. NumField1 is the licensing
        ' mode and NumField2 its user limit, raised to 0 if negative.
        Dim dicLimitsPerLicensingMode As New Generic.SortedList(Of LANTAVIALicensingMode, Long)

        Try
            Dim dbcConnector As New SQLServer
            Dim dbServerInfo As IniFile.cls_Database = ServerInfo.IniFileInfo.Databases(sckServer.DatabaseNo)

            If dbcConnector.OpenConnection(dbServerInfo.ServerIPAddress, dbServerInfo.PortNo, dbServerInfo.DatabaseName, dbServerInfo.UserName, dbServerInfo.Password, "") Then

                Dim sSQL As String = " SELECT  "
                sSQL &= " P.[ID] "
                sSQL &= " ,P.[Code] "
                sSQL &= " ,P.[Description] "
                sSQL &= " ,P.[NumField1] "
                sSQL &= " ,P.[NumField2] "
                sSQL &= " ,P.[Active] "
                sSQL &= " FROM [Param] P "
                sSQL &= " WHERE P.[Param] = 'LANTAVIA_SUB_LICENSING' "
                sSQL &= "    AND P.[Active] = 1 AND P.[NumField1] > 0 "
                sSQL &= " ORDER BY P.[NumField1] "
                Dim dsDataset As DataSet = dbcConnector.GetDataSet(sSQL)

                ' An error result is reported and, like an empty result, yields an empty list,
                ' which makes every sub-license limit 0 in CheckMaximumUserLicenses.
                Select Case dbcConnector.DatasetIsEmpty(dsDataset)
                    Case TrueFalseErrorType.CheckError
                        gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    Case TrueFalseErrorType.False


                        For Each row As DataRowView In dsDataset.Tables(0).DefaultView
                            ' Command Set
                            Dim ynLicensingMode As LANTAVIALicensingMode = LANTAVIALicensingMode.Search
                            Dim lUserSublimit As Long = 0

                            ynLicensingMode = CType(row.Item("NumField1"), LANTAVIALicensingMode)


                            lUserSublimit = CLng(row("NumField2"))
                            If lUserSublimit < 0 Then lUserSublimit = 0
                            ' Add throws on a second row for the same mode, and the catch then
                            ' returns the limits read so far.
                            dicLimitsPerLicensingMode.Add(ynLicensingMode, lUserSublimit)
                        Next

                    Case TrueFalseErrorType.True
                        ' Do nothing.
                End Select
                dsDataset = Nothing
            End If

            ' Close DB Connection
            dbcConnector.CloseDatabase()

            dbServerInfo = Nothing
        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return dicLimitsPerLicensingMode
    End Function

    ''' <summary>
    ''' Counts non-super-user sessions per licensing mode and in total, and passes the total out
    ''' through the ByRef argument.
    ''' </summary>
    Private Function GetTotalLoggedInUsers(ByRef lTotalLoggedInUsers As Long) As Generic.SortedList(Of LANTAVIALicensingMode, Long)

        Dim dicLoggedInUsers As Generic.SortedList(Of LANTAVIALicensingMode, Long) = New Generic.SortedList(Of LANTAVIALicensingMode, Long)
        Try
            ' This is count of users that are logged in nothing to do with the maximum allowed.
            lTotalLoggedInUsers = 99999999999

            Dim Infoz As IniFile.cls_Inifile = ServerInfo.IniFileInfo

            Dim lUserCount As Long
            ' Keys gives a snapshot. A session removed meanwhile makes the indexer below throw,
            ' which leaves the placeholder total in place.
            For Each sSessionName As String In _dicConnections.Keys

                With _dicConnections(sSessionName)
                    If Not .IsSuperUser Then
                        ' Count based on the command sets
                        If dicLoggedInUsers.Keys.Contains(.LicensingMode) Then
                            dicLoggedInUsers(.LicensingMode) += 1
                        Else
                            dicLoggedInUsers.Add(.LicensingMode, 1)
                        End If
                        ' Count total users
                        lUserCount += 1
                    End If
                End With
            Next

            lTotalLoggedInUsers = lUserCount

        Catch excError As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return dicLoggedInUsers
    End Function

End Class
