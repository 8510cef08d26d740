' Checks a user's login against the USER table and records sessions in the LoggedInUser table of a
' database chosen by number from ServerInfo.IniFileInfo.Databases. clsUser.CheckLogin finds the
' active user row and verifies the password, which is skipped under single sign-on. It marks the
' user as super user when a UserCategory row exists, and for non-super users on a fresh login
' calls CheckSingleLogon. That check caches each database's single-logon setting in a shared
' dictionary. clsLoggedInUser builds INSERT, UPDATE, DELETE and SELECT text for LoggedInUser, and
' each public operation opens its own connection to run it; cls_LoggedInUser carries one row.
' Exceptions are caught and passed to gchlHandler.Err_Handler, so callers see failure as 0, False,
' Nothing or a default-valued object.
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsUser
    ''' <summary>
    ''' Per-database cache of the ENFORCE_SINGLE_LOGON setting, keyed by iDatabaseNo.
    ''' CheckSingleLogon adds an entry the first time it reads a database's setting, and this class
    ''' never replaces or removes one, so the first value read stays in effect for the life of the
    ''' process.
    ''' </summary>
    Private Shared _dicEnforceSingleLogon As New Dictionary(Of Integer, YesNoType)
    ''' <summary>
    ''' Returns the active user's ID, or 0 when the username can't be decrypted, the database won't
    ''' open, no active row matches, the password fails, an exception is caught, or single logon
    ''' rejects the user. bUserAlreadyLoggedIn is only ever set to True, never back to False, so the
    ''' caller must pass False to read it reliably.
    ''' </summary>
    Friend Shared Function CheckLogin(ByVal sUsername As String, ByVal sPassword As String, ByRef bIsSuperUser As Boolean, iDatabaseNo As Integer, bSingleSignOn As Boolean, Optional ByVal bIsReconnect As Boolean = False,
                                      Optional ByRef bUserAlreadyLoggedIn As Boolean = False) As Long
        Dim dtsDataset As DataSet
        Dim lUserID As Long
        Dim sSQL As String
        Dim sOrigUsername As String
        Dim dtsCategoryDataset As DataSet
        Try
            ' Cleared first so every early exit, including a failed decrypt, reports a non-super
            ' user.
            bIsSuperUser = False

            Using dbcConnection As DBConnector.SQLServer = New DBConnector.SQLServer
                sOrigUsername = sUsername

                ' On a failed decrypt the Using block still disposes the connection and the
                ' function returns the default 0.
                If gEncryption.Decrypt(sUsername) = False Then
                    Exit Function
                End If

                ' The lower-cased, re-encrypted copy is used only for the UserCategory lookup
                ' below; the USER lookup and the password check use sUsername as Decrypt left it.
                sOrigUsername = sUsername.ToLower

                gEncryption.Encrypt(sOrigUsername)

                With dbcConnection
                    sSQL = " SELECT [ID], [CountryID], [PasswordHash] "
                    sSQL &= " FROM [USER] "
                    sSQL &= " WHERE [Username] = " & .Str2SQL(sUsername)
                    ' Inactive accounts return no row and so fail exactly like unknown usernames.
                    sSQL &= " AND   [Active] = " & YesNoType.Yes

                    With ServerInfo.IniFileInfo.Databases(iDatabaseNo) ' Databases Info
                        ' If this connection will not open, nothing is queried and the function
                        ' returns 0 without an error report.
                        If dbcConnection.OpenConnection(.ServerIPAddress, .PortNo, .DatabaseName, .UserName, .Password, "") = True Then
                            With dbcConnection
                                dtsDataset = .GetDataSet(sSQL)
                                ' True_ (no rows) leaves lUserID at 0; Error_ is reported and also
                                ' leaves 0.
                                Select Case (.DatasetIsEmpty(dtsDataset))
                                    Case TrueFalseErrorType.True_
                                        Exit Select

                                    Case TrueFalseErrorType.False_
                                        ' With bSingleSignOn the stored hash is never checked;
                                        ' only the first returned row is used, both for the hash
                                        ' and for the ID.
                                        If bSingleSignOn OrElse gEncryption.VerifyPassword(sPassword, sUsername, dtsDataset.Tables(0).Rows(0)("PasswordHash").ToString) Then
                                            lUserID = CLng(Val(dtsDataset.Tables(0).Rows(0).Item("ID")))

                                            'Password correct. Now check if User is Super User or not.
                                            sSQL = "SELECT TOP 1 ID FROM UserCategory WHERE Username = " & dbcConnection.Str2SQL(sOrigUsername)
                                            ' Any UserCategory row for the username makes the user
                                            ' a super user; an Error_ result is reported but
                                            ' leaves bIsSuperUser False.
                                            dtsCategoryDataset = dbcConnection.GetDataSet(sSQL)
                                            Select Case dbcConnection.DatasetIsEmpty(dtsCategoryDataset)
                                                Case TrueFalseErrorType.True_
                                                Case TrueFalseErrorType.False_
                                                    bIsSuperUser = True
                                                Case TrueFalseErrorType.Error_
                                                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbcConnection.GetErrorException, MsgBoxStyle.Critical)
                                            End Select

                                            ' Reconnects and super users skip the single-logon
                                            ' check, so they may hold more than one LoggedInUser
                                            ' row.
                                            If Not (bIsReconnect) Then
                                                If bIsSuperUser = False Then
                                                    ' A correct password is still rejected here: the ID
                                                    ' is zeroed so the caller sees a failed login, and
                                                    ' the flag tells it why.
                                                    If CheckSingleLogon(lUserID, dbcConnection, iDatabaseNo) = False Then
                                                        bUserAlreadyLoggedIn = True
                                                        lUserID = 0
                                                    End If
                                                End If
                                            End If
                                        End If

                                    Case TrueFalseErrorType.Error_
                                        gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbcConnection.GetErrorException, MsgBoxStyle.Critical)
                                End Select

                                ' Closed explicitly before the Using block disposes the connector.
                                .CloseDatabase()
                            End With
                        End If
                    End With
                End With
            End Using

            Return lUserID
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when single logon is enforced for this database and a LoggedinUser row
    ''' already exists for lUserID. Every error path returns True, so a failed lookup does not block
    ''' the login. The caller passes an already open connection, which this method neither opens nor
    ''' closes.
    ''' </summary>
    Private Shared Function CheckSingleLogon(ByVal lUserID As Long, ByVal dbcConnector As IDatabaseInterface, iDatabaseNo As Integer) As Boolean
        Dim sSQL As String
        Dim dtsDataset As DataSet
        Dim bEnforceSingleLogon As YesNoType
        Try
            ' The setting is read from the database only on the first check for each database
            ' number; later calls use the cached value.
            If _dicEnforceSingleLogon.ContainsKey(iDatabaseNo) = False Then
                With dbcConnector
                    sSQL = "SELECT TOP 1 Param.NumField1 FROM ClientPreferences "
                    sSQL &= " INNER JOIN Param ON Param.ID = ClientPreferences.DefaultID "
                    sSQL &= " WHERE FieldName = 'ENFORCE_SINGLE_LOGON'"
                    dtsDataset = .GetDataSet(sSQL)
                    Select Case (.DatasetIsEmpty(dtsDataset))
                        Case TrueFalseErrorType.True_
                            Exit Select

                        Case TrueFalseErrorType.False_
                            ' NumField1 is converted to YesNoType; only the Yes value is cached
                            ' here as enforcing.
                            bEnforceSingleLogon = dtsDataset.Tables(0).Rows(0)("NumField1")

                            If bEnforceSingleLogon = YesNoType.Yes Then
                                _dicEnforceSingleLogon.Add(iDatabaseNo, bEnforceSingleLogon)
                            End If

                        ' An error returns before anything is cached, so the next login retries
                        ' the read.
                        Case TrueFalseErrorType.Error_
                            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                            Return True
                    End Select

                    ' Any other value, or no matching preference row, is cached as No. Example:
                    ' NumField1 holding the No value, or an empty result, both leave No in the
                    ' dictionary for that database.
                    If _dicEnforceSingleLogon.ContainsKey(iDatabaseNo) = False Then
                        _dicEnforceSingleLogon.Add(iDatabaseNo, YesNoType.No)
                    End If
                End With
            End If

            ' Any LoggedinUser row for the user, whatever its machine or session, counts as
            ' already logged in.
            If _dicEnforceSingleLogon.Item(iDatabaseNo) = YesNoType.Yes Then
                With dbcConnector
                    sSQL = "SELECT TOP 1 ID FROM LoggedinUser WHERE UserID = " & lUserID

                    dtsDataset = .GetDataSet(sSQL)
                    Select Case (.DatasetIsEmpty(dtsDataset))
                        Case TrueFalseErrorType.True_
                            Exit Select
                        Case TrueFalseErrorType.False_
                            'User Already logged in. Don't allow.
                            Return False
                        ' A query error is reported and falls through to the final Return True,
                        ' allowing the login.
                        Case TrueFalseErrorType.Error_
                            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    End Select
                End With
            End If

            Return True
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try
    End Function
End Class

Public Class clsLoggedInUser
    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_LoggedInUser, which is created before the
    ''' Try, so the result is never Nothing. An empty dataset or an error leaves every field at its
    ''' default, with ID 0 and empty strings. A DBNull in ID, UserID or LicensingMode raises an
    ''' exception that is caught, and the returned object keeps only the fields set before it.
    ''' Username is not read because GetSQL_LoggedInUser does not select it.
    ''' </summary>
    Friend Shared Function Populate_LoggedInUser(ByVal dtsDataset As DataSet, ByVal dbcConnector As IDatabaseInterface, Optional ByVal lRow As Long = 0) As cls_LoggedInUser
        Dim typLoggedInUser As New cls_LoggedInUser

        Try
            Select Case (dbcConnector.DatasetIsEmpty(dtsDataset))
                Case TrueFalseErrorType.True_
                    Exit Select

                Case TrueFalseErrorType.False_
                    With dtsDataset.Tables(0).Rows(lRow)
                        typLoggedInUser.ID = .Item("ID")
                        typLoggedInUser.UserID = .Item("UserID")
                        typLoggedInUser.IPAddress = .Item("IPAddress").ToString
                        typLoggedInUser.MachineName = .Item("MachineName").ToString
                        typLoggedInUser.SessionName = .Item("SessionName").ToString

                        ' Null times are skipped so the Date fields keep their default value
                        ' instead of failing the conversion.
                        If IsDBNull(.Item("LoginTime")) = False Then
                            typLoggedInUser.LoginTime = .Item("LoginTime")
                        End If

                        If IsDBNull(.Item("CreatedTime")) = False Then
                            typLoggedInUser.CreatedTime = .Item("CreatedTime")
                        End If

                        typLoggedInUser.VersionNumber = .Item("VersionNumber").ToString

                        typLoggedInUser.LicensingMode = .Item("LicensingMode")
                    End With

                Case TrueFalseErrorType.Error_
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typLoggedInUser
    End Function

    ''' <summary>
    ''' Runs the UPDATE inside a transaction and returns True only when both the statement and the
    ''' commit succeed. A failed statement or commit triggers a rollback and an error report. If the
    ''' connection will not open, the function returns its default False without reporting.
    ''' </summary>
    Friend Shared Function UpdateLoggedInUser(ByVal typLoggedInUser As cls_LoggedInUser, ByVal iDatabaseNo As Integer) As Boolean
        Dim sSQL As String

        Try
            Using dbcConnection As DBConnector.SQLServer = New DBConnector.SQLServer

                With ServerInfo.IniFileInfo.Databases(iDatabaseNo) 'Databases Info
                    If dbcConnection.OpenConnection(.ServerIPAddress, .PortNo, .DatabaseName, .UserName, .Password, "") = True Then
                        dbcConnection.BeginTransaction()

                        ' The SQL is built after opening because Str2SQL and Date2SQL are called
                        ' on this connector.
                        sSQL = GetSQL_Update_LoggedInUser(typLoggedInUser, dbcConnection)
                        UpdateLoggedInUser = dbcConnection.ExecTransaction(sSQL)

                        ' The commit runs only after a successful statement, and its own result
                        ' then replaces the return value.
                        If UpdateLoggedInUser = True Then
                            UpdateLoggedInUser = dbcConnection.CommitTransaction()
                        End If

                        If UpdateLoggedInUser = False Then
                            dbcConnection.RollbackTransaction()
                            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbcConnection.GetErrorException, MsgBoxStyle.Critical)
                        End If
                    End If
                End With
            End Using
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one LoggedInUser row and returns True on success. The statement runs without a
    ''' transaction, and a connection that won't open yields False with no report.
    ''' </summary>
    Friend Shared Function InsertLoggedInUser(ByVal typLoggedInUser As cls_LoggedInUser, ByVal iDatabaseNo As Integer) As Boolean
        Dim sSQL As String

        Try
            Using dbcConnection As DBConnector.SQLServer = New DBConnector.SQLServer

                With ServerInfo.IniFileInfo.Databases(iDatabaseNo) 'Databases Info
                    If dbcConnection.OpenConnection(.ServerIPAddress, .PortNo, .DatabaseName, .UserName, .Password, "") = True Then
                        sSQL = GetSQL_Insert_LoggedInUser(typLoggedInUser, dbcConnection)

                        With dbcConnection
                            If .ExecSQL(sSQL) = True Then
                                InsertLoggedInUser = True
                            Else
                                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                            End If

                            .CloseDatabase()
                        End With
                    End If
                End With
            End Using
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT for every column except ID and CreatedTime, which are not supplied. Text
    ''' and date values go through the connector's Str2SQL and Date2SQL. UserID and LicensingMode
    ''' are appended as numbers, the enum as its underlying value. Example: UserID 42 makes the
    ''' VALUES list begin with 42. On an exception the result is Nothing.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_LoggedInUser(ByVal typLoggedInUser As cls_LoggedInUser, ByVal dbcConnector As IDatabaseInterface) As String
        Try
            With typLoggedInUser
                GetSQL_Insert_LoggedInUser = " INSERT INTO [LoggedInUser] "
                GetSQL_Insert_LoggedInUser &= " ( "
                GetSQL_Insert_LoggedInUser &= "  [UserID] "
                GetSQL_Insert_LoggedInUser &= ", [IPAddress] "
                GetSQL_Insert_LoggedInUser &= ", [MachineName] "
                GetSQL_Insert_LoggedInUser &= ", [SessionName] "
                GetSQL_Insert_LoggedInUser &= ", [LoginTime] "
                GetSQL_Insert_LoggedInUser &= ", [VersionNumber] "
                GetSQL_Insert_LoggedInUser &= ", [LicensingMode] "
                GetSQL_Insert_LoggedInUser &= " ) "
                GetSQL_Insert_LoggedInUser &= " VALUES "
                GetSQL_Insert_LoggedInUser &= " ( "
                GetSQL_Insert_LoggedInUser &= "  " & .UserID
                GetSQL_Insert_LoggedInUser &= ", " & dbcConnector.Str2SQL(.IPAddress)
                GetSQL_Insert_LoggedInUser &= ", " & dbcConnector.Str2SQL(.MachineName)
                GetSQL_Insert_LoggedInUser &= ", " & dbcConnector.Str2SQL(.SessionName)
                GetSQL_Insert_LoggedInUser &= ", " & dbcConnector.Date2SQL(.LoginTime)
                GetSQL_Insert_LoggedInUser &= ", " & dbcConnector.Str2SQL(.VersionNumber)
                GetSQL_Insert_LoggedInUser &= ", " & .LicensingMode
                GetSQL_Insert_LoggedInUser &= " ) "
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every column except CreatedTime on the row whose ID matches, so any field left at
    ''' its default in the object is written back as that default. Load the object first, for
    ''' example with GetLoggedInUser, before changing one field. On an exception the result is
    ''' Nothing.
    ''' </summary>
    Friend Shared Function GetSQL_Update_LoggedInUser(ByVal typLoggedInUser As cls_LoggedInUser, ByVal dbcConnector As IDatabaseInterface) As String
        Try
            With typLoggedInUser
                GetSQL_Update_LoggedInUser = " UPDATE [LoggedInUser] "
                GetSQL_Update_LoggedInUser &= " SET "
                GetSQL_Update_LoggedInUser &= "  [UserID] = " & .UserID
                GetSQL_Update_LoggedInUser &= ", [IPAddress] = " & dbcConnector.Str2SQL(.IPAddress)
                GetSQL_Update_LoggedInUser &= ", [MachineName] = " & dbcConnector.Str2SQL(.MachineName)
                GetSQL_Update_LoggedInUser &= ", [SessionName] = " & dbcConnector.Str2SQL(.SessionName)
                GetSQL_Update_LoggedInUser &= ", [LoginTime] = " & dbcConnector.Date2SQL(.LoginTime)
                GetSQL_Update_LoggedInUser &= ", [VersionNumber] = " & dbcConnector.Str2SQL(.VersionNumber)
                GetSQL_Update_LoggedInUser &= ", [LicensingMode] = " & .LicensingMode
                GetSQL_Update_LoggedInUser &= " WHERE "
                GetSQL_Update_LoggedInUser &= " [ID] "
                GetSQL_Update_LoggedInUser &= " = "
                GetSQL_Update_LoggedInUser &= .ID
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes by ID. The ID is appended as a number, so this overload needs no connector.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_LoggedInUser(ByVal lLoggedInUserID As Long) As String
        Try
            GetSQL_Delete_LoggedInUser = " DELETE [LoggedInUser] "
            GetSQL_Delete_LoggedInUser &= " WHERE "
            GetSQL_Delete_LoggedInUser &= " [ID] = " & lLoggedInUserID
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no connector is given. The value is compared with LIKE rather than =,
    ''' so it is matched as a pattern rather than as an exact name.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_LoggedInUser_SessionNameLike(ByVal sSessionNameLike As String, ByVal dbcConnector As IDatabaseInterface) As String
        Try
            If IsNothing(dbcConnector) = True Then
                Exit Function
            End If

            GetSQL_Delete_LoggedInUser_SessionNameLike = " DELETE [LoggedInUser] "
            GetSQL_Delete_LoggedInUser_SessionNameLike &= " WHERE "
            GetSQL_Delete_LoggedInUser_SessionNameLike &= " [SessionName] LIKE " & dbcConnector.Str2SQL(sSessionNameLike)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Exact-match counterpart of the LIKE variant. Here a missing connector is not checked: the
    ''' exception is caught and the result is Nothing.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_LoggedInUser(ByVal sSessionName As String, ByVal dbcConnector As IDatabaseInterface) As String
        Try
            GetSQL_Delete_LoggedInUser = " DELETE [LoggedInUser] "
            GetSQL_Delete_LoggedInUser &= " WHERE "
            GetSQL_Delete_LoggedInUser &= " [SessionName] = " & dbcConnector.Str2SQL(sSessionName)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must begin with a space and its own
    ''' keyword, e.g. " WHERE [ID] = 5"; an empty condition selects every row. The column list
    ''' matches the fields Populate_LoggedInUser reads.
    ''' </summary>
    Friend Shared Function GetSQL_LoggedInUser(Optional ByVal sCondition As String = "") As String
        Try
            GetSQL_LoggedInUser = " SELECT "
            GetSQL_LoggedInUser &= "  [ID] "
            GetSQL_LoggedInUser &= ", [UserID] "
            GetSQL_LoggedInUser &= ", [IPAddress] "
            GetSQL_LoggedInUser &= ", [MachineName] "
            GetSQL_LoggedInUser &= ", [SessionName] "
            GetSQL_LoggedInUser &= ", [LoginTime] "
            GetSQL_LoggedInUser &= ", [CreatedTime] "
            GetSQL_LoggedInUser &= ", [VersionNumber] "
            GetSQL_LoggedInUser &= ", [LicensingMode] "
            GetSQL_LoggedInUser &= " FROM [LoggedInUser] "
            GetSQL_LoggedInUser &= sCondition
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = n" and hands it to the String overload. The object is created before
    ''' the Try, so a caught error still returns a non-null, default result.
    ''' </summary>
    Friend Shared Function GetLoggedInUser(ByVal lLoggedInUserID As Long, ByVal dbcConnector As IDatabaseInterface) As cls_LoggedInUser
        GetLoggedInUser = New cls_LoggedInUser
        Try
            GetLoggedInUser = GetLoggedInUser(" WHERE [ID] = " & lLoggedInUserID, dbcConnector)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the first row is mapped, because Populate_LoggedInUser is called with its default row
    ''' 0, even when the clause matches several rows.
    ''' </summary>
    Friend Shared Function GetLoggedInUser(ByVal sSearchClause As String, ByVal dbcConnector As IDatabaseInterface) As cls_LoggedInUser
        Dim sSQL As String
        GetLoggedInUser = New cls_LoggedInUser
        Try
            sSQL = GetSQL_LoggedInUser(sSearchClause)
            GetLoggedInUser = Populate_LoggedInUser(dbcConnector.GetDataSet(sSQL), dbcConnector)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same INSERT as InsertLoggedInUser, with the same True/False result and the same
    ''' silent False when the connection won't open.
    ''' </summary>
    Friend Shared Function CreateUserLoginLog(ByVal typLoggedInUser As cls_LoggedInUser, ByVal iDatabaseNo As Integer) As Boolean
        Dim sSQL As String
        Try
            Using dbcConnection As DBConnector.SQLServer = New DBConnector.SQLServer
                With ServerInfo.IniFileInfo.Databases(iDatabaseNo) 'Databases Info
                    If dbcConnection.OpenConnection(.ServerIPAddress, .PortNo, .DatabaseName, .UserName, .Password, "") = True Then
                        sSQL = GetSQL_Insert_LoggedInUser(typLoggedInUser, dbcConnection)

                        With dbcConnection
                            If .ExecSQL(sSQL) = True Then
                                CreateUserLoginLog = True
                            Else
                                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                            End If

                            .CloseDatabase()
                        End With
                    End If
                End With
            End Using
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The SQL is built before connecting because the numeric delete overload needs no connector.
    ''' </summary>
    Friend Shared Function RemoveUserLoginLog(ByVal lLogID As Long, ByVal iDatabaseNo As Integer) As Boolean
        Dim sSQL As String

        Try
            sSQL = GetSQL_Delete_LoggedInUser(lLogID)

            Using dbcConnection As DBConnector.SQLServer = New DBConnector.SQLServer
                With ServerInfo.IniFileInfo.Databases(iDatabaseNo) 'Databases Info
                    If dbcConnection.OpenConnection(.ServerIPAddress, .PortNo, .DatabaseName, .UserName, .Password, "") = True Then
                        With dbcConnection
                            If .ExecSQL(sSQL) = True Then
                                RemoveUserLoginLog = True
                            Else
                                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                            End If

                            .CloseDatabase()
                        End With
                    End If
                End With
            End Using
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row with exactly this session name. The SQL is built only after opening,
    ''' because Str2SQL is called on the open connector.
    ''' </summary>
    Friend Shared Function RemoveUserLoginLog(ByVal sSessionName As String, ByVal iDatabaseNo As Integer) As Boolean
        Dim sSQL As String

        Try
            Using dbcConnection As DBConnector.SQLServer = New DBConnector.SQLServer
                With ServerInfo.IniFileInfo.Databases(iDatabaseNo) 'Databases Info
                    If dbcConnection.OpenConnection(.ServerIPAddress, .PortNo, .DatabaseName, .UserName, .Password, "") = True Then
                        sSQL = GetSQL_Delete_LoggedInUser(sSessionName, dbcConnection)

                        With dbcConnection
                            If .ExecSQL(sSQL) = True Then
                                RemoveUserLoginLog = True
                            Else
                                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                            End If

                            .CloseDatabase()
                        End With
                    End If
                End With
            End Using
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Removes the LoggedInUser row by its ID. Once a user has no remaining rows, CheckSingleLogon
    ''' no longer finds them and their next login is allowed.
    ''' </summary>
    Friend Shared Function ForceUserToLogoff(ByVal lLoggedInUserID As Long, ByVal iDatabaseNo As Integer) As Boolean
        Dim sSQL As String

        Try
            sSQL = GetSQL_Delete_LoggedInUser(lLoggedInUserID)

            Using dbcConnection As DBConnector.SQLServer = New DBConnector.SQLServer
                With ServerInfo.IniFileInfo.Databases(iDatabaseNo) 'Databases Info
                    If dbcConnection.OpenConnection(.ServerIPAddress, .PortNo, .DatabaseName, .UserName, .Password, "") = True Then
                        With dbcConnection
                            If .ExecSQL(sSQL) = True Then
                                ForceUserToLogoff = True
                            Else
                                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                            End If

                            .CloseDatabase()
                        End With
                    End If
                End With
            End Using
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class

''' <summary>
''' One LoggedInUser row as read or written by clsLoggedInUser. Username is neither filled by
''' Populate_LoggedInUser nor written by the generated SQL. ID is read back and used in UPDATE and
''' DELETE conditions, but is never inserted.
''' </summary>
Public Class cls_LoggedInUser
    Public ID As Long
    Public UserID As Long
    Public Username As String = String.Empty
    Public IPAddress As String = String.Empty
    Public MachineName As String = String.Empty
    Public LoginTime As Date
    Public CreatedTime As Date
    Public VersionNumber As String = String.Empty
    Public SessionName As String = String.Empty
    Public LicensingMode As LANTAVIALicensingMode
End Class
