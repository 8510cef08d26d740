''' <summary>
''' Holds the logged-in user's identity and permission codes, and maintains the menu and function
''' security records in the Function table. The constructor has to run first, because it sets the
''' global handler and connector that every other method uses. Login looks the user up by name and
''' checks the password, or skips the check for single sign-on. It then sets the superuser and
''' warehouse-restriction flags and calls Refresh, which fills the shared permission table through
''' LoadPermission. Permission answers checks from that shared table, while FunctionExists and the
''' add, update and remove methods work against a second table of every function code, loaded on
''' first use, and keep both tables in step after database writes. Failures go to
''' gchlHandler.Err_Handler and usually come back as False or an empty result, not as an exception.
''' </summary>
Public Class SecurityClass
    Implements CentralHandlerLibrary.ISecurityInterface
    ''' <summary>
    ''' Shared by every instance: the lower-cased function codes the current user holds, each mapped
    ''' to True. It is Nothing until LoadPermission first runs, and Permission answers False for
    ''' non-superusers until then.
    ''' </summary>
    Private Shared _hstPermission As Hashtable
    ''' <summary>
    ''' Set from the ID column once Login finds the username. Zero means no user has been looked up
    ''' yet.
    ''' </summary>
    Private _lUserID As Long = 0
    ''' <summary>
    ''' Set by Login through CheckUserIsSuperuser or by LoadPermissionsOfUser from CountryID. While
    ''' it is True, Permission grants every code.
    ''' </summary>
    Private _bIsSuperUser As Boolean = False
    ''' <summary>
    ''' Lower-cased codes of every row in the Function table, whatever the user. Unlike
    ''' _hstPermission it belongs to the instance and is loaded only when first needed.
    ''' </summary>
    Private _hstFunctions As Hashtable
    ''' <summary>
    ''' Copied at login from the user's RestrictWarehouses column.
    ''' </summary>
    Private _bRestrictToWarehouses As Boolean
    ''' <summary>
    ''' Warehouse IDs from clsUserWarehouse. Login replaces the list only when the restriction flag
    ''' is set; otherwise it stays the empty list created here.
    ''' </summary>
    Private _lstRestrictedWarehouseList As New List(Of Long)

    ''' <summary>
    ''' CheckUserIsSuperuser compares this with the lower-cased username after the Encrypt call. A
    ''' match makes the user a superuser without any UserCategory query.
    ''' </summary>
    Private Const ADMIN_USER As String = "cmS6Q3J/YhMXpycAa4L4NA=="

    Public ReadOnly Property UserID As Long Implements CentralHandlerLibrary.ISecurityInterface.UserID
        Get
            Return _lUserID
        End Get
    End Property

    Public ReadOnly Property IsSuperUser As Boolean Implements CentralHandlerLibrary.ISecurityInterface.IsSuperUser
        Get
            Return _bIsSuperUser
        End Get
    End Property

    Public ReadOnly Property RestrictToWarehouses As Boolean Implements CentralHandlerLibrary.ISecurityInterface.RestrictToWarehouses
        Get
            Return _bRestrictToWarehouses
        End Get
    End Property

    ''' <summary>
    ''' Returns the list instance the class holds, so a caller that changes it changes what this
    ''' class sees.
    ''' </summary>
    Public ReadOnly Property RestrictedWarehousesList As List(Of Long)
        Get
            Return _lstRestrictedWarehouseList
        End Get
    End Property

    ''' <summary>
    ''' Lower-cases the code and looks it up in _hstFunctions, filling that table from the database
    ''' on first use. The lookup is therefore case-insensitive, so "Orders" and "ORDERS" are the
    ''' same key.
    ''' </summary>
    Public Function FunctionExists(ByVal sName As String) As Boolean Implements CentralHandlerLibrary.ISecurityInterface.FunctionExists
        Try

            sName = sName.ToLower
            If _bIsSuperUser = False Then
                Return True
            End If

            ' Loaded once per instance and reused after that; AddMenuSecurity and
            ' RemoveMenuSecurity patch the table instead of reloading it.
            If _hstFunctions Is Nothing Then
                LoadFunctions()
                If _hstFunctions Is Nothing Then
                    Return False
                End If
            End If

            Return _hstFunctions.ContainsKey(sName)

        Catch ex As Exception
            ' After reporting, the function falls through to its default return value of False.
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    'Performance improvement so we dont change the super user
    Private Function FunctionExistsIgnoreSuperUser(ByVal sName As String) As Boolean
        Try

            ' Same lookup as FunctionExists but without the _bIsSuperUser branch, so the add
            ' methods get the Function table's actual answer whatever the user's status.
            sName = sName.ToLower


            If _hstFunctions Is Nothing Then
                LoadFunctions()
                If _hstFunctions Is Nothing Then
                    Return False
                End If
            End If

            Return _hstFunctions.ContainsKey(sName)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Superusers pass every check. Anyone else needs the lower-cased code in the shared table with
    ''' the value True. An unknown code, a table that was never loaded or an exception all give
    ''' False.
    ''' </summary>
    Public Function Permission(ByVal sName As String) As Boolean Implements CentralHandlerLibrary.ISecurityInterface.Permission
        Try
            If _bIsSuperUser = True Then Return True
            If _hstPermission Is Nothing Then Return False



            ' LoadPermission stores codes trimmed and lower-cased, so a request for "Orders"
            ' matches a database Code of " orders ".
            sName = sName.ToLower
            If _hstPermission.ContainsKey(sName) Then
                If _hstPermission(sName) = True Then Return True
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Assigns the module-level globals that every method reads: handler, database connector,
    ''' language, multilingual processor and connection settings. Build an instance before calling
    ''' Login or any lookup.
    ''' </summary>
    Public Sub New(ByRef chlHandler As CentralHandlerLibrary.IHandler)
        Try
            Dim prmManageParams As ManageParameters.IManageParameters = New ManageParameters.clsManageParameters

            'Set Global Variables
            gchlHandler = chlHandler
            prmManageParams.CentralHandler = chlHandler
            gdbcConnector = gchlHandler.DatabaseObject
            glngLanguage = gchlHandler.Language
            gmlpProcessor = gchlHandler.MultiLingualObject
            ' Comes last because it takes the connector and processor assigned just above.
            gtypConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(gchlHandler, gdbcConnector, gmlpProcessor, prmManageParams)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the username matches a row and either bSSO is set or the stored
    ''' PasswordHash verifies. An unknown name, a wrong password, a query error or an exception all
    ''' give False.
    ''' </summary>
    Public Function Login(ByVal sUsername As String, ByVal sPassword As String, ByVal bSSO As Boolean) As Boolean Implements CentralHandlerLibrary.ISecurityInterface.Login
        Dim bReturn As Boolean = False
        Try
            Dim hres As LANTAVIA.Enums.TrueFalseErrorType
            Dim sSQL As String
            Dim data As DataRow
            Dim ds As DataSet

            sSQL = "  SELECT "
            sSQL += "     [ID] "
            sSQL += "   , [Username] "
            sSQL += "   , [PasswordHash] "
            sSQL += "   , [CountryID] "
            sSQL += "   , [RestrictWarehouses]"
            sSQL += " FROM  [User] "
            ' The username goes through Str2SQL before it is joined into the WHERE clause; the
            ' connector does the quoting for string values.
            sSQL += " WHERE [Username] = " & gdbcConnector.Str2SQL(sUsername)
            ds = gdbcConnector.GetDataSet(sSQL)
            hres = gdbcConnector.DatasetIsEmpty(ds)
            Select Case hres
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' No user with that name: bReturn stays False, but Refresh below still runs for
                ' whatever _lUserID already holds.
                Case LANTAVIA.Enums.TrueFalseErrorType.True

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' Only the first row is read, so the code relies on usernames being unique.
                    data = ds.Tables(0).Rows(0)
                    _lUserID = data("ID")

                    'verify password
                    If bSSO = True OrElse gcmlEncryption.VerifyPassword(sPassword, sUsername, data("PasswordHash").ToString()) Then

                        ' Tells the handler who is logged in; AddMenuSecurity later stamps this ID
                        ' on new Function rows through gchlHandler.UserID.
                        gchlHandler.UserID = _lUserID

                        ' Passes the typed username so that CheckUserIsSuperuser skips its own
                        ' user lookup.
                        _bIsSuperUser = CheckUserIsSuperuser(_lUserID, sUsername)

                        ' Only YesNoType.Yes turns the restriction on; any other stored value
                        ' means unrestricted.
                        _bRestrictToWarehouses = data("RestrictWarehouses") = LANTAVIA.Enums.YesNoType.Yes
                        If _bRestrictToWarehouses = True Then
                            ' The user ID is a Long, so it is joined into the filter as a plain
                            ' number, for example "WHERE UserID = 42".
                            _lstRestrictedWarehouseList = clsUserWarehouse.GetUserWarehouseList("WHERE UserID = " & _lUserID, gtypConnection)
                        End If

                        bReturn = True
                    End If

                    data = Nothing
            End Select

            ds.Dispose()

            ' Runs whether or not login succeeded, and rebuilds the shared permission table for
            ' the value _lUserID holds at this point.
            Refresh()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Loads the permissions of any given user ID into the shared table. It decides superuser
    ''' status from CountryID = -1, which is not the UserCategory rule that Login uses. _lUserID is
    ''' not changed, so a later Refresh reloads the permissions of the user stored in _lUserID.
    ''' </summary>
    Public Sub LoadPermissionsOfUser(ByVal lUserID As Long)

        Try


            ' Replaces the shared table, which also affects every other instance, because
            ' _hstPermission is Shared.
            LoadPermission(lUserID, _hstPermission)

            Dim sSQL As String = "SELECT CountryID FROM [User] WHERE ID = " & lUserID
            Dim ds As DataSet
            Dim hres As LANTAVIA.Enums.TrueFalseErrorType
            Dim data As DataRow

            ds = gdbcConnector.GetDataSet(sSQL)
            hres = gdbcConnector.DatasetIsEmpty(ds)
            Select Case hres
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    data = ds.Tables(0).Rows(0)
                    ' For example, CountryID -1 gives True and 5 gives False. If no row matches
                    ' the ID, the flag keeps its previous value.
                    _bIsSuperUser = data("CountryID") = -1
            End Select
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' True only when the user record's Active field is YesNoType.Yes. After an exception the
    ''' handler reports it and the function returns its default, False.
    ''' </summary>
    Public Function CheckUserIsActive(ByVal lUserID As Long) As Boolean
        Try
            Dim clsUser As LANTAVIA.Entities.cls_User

            clsUser = BrataTec.clsUser.GetUser(lUserID)
            Return clsUser.Active = LANTAVIA.Enums.YesNoType.Yes
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Check to see if a user has superuser rights
    ''' </summary>
    ''' <param name="lUserID">User ID</param>
    ''' <returns>True/False</returns>
    Public Function CheckUserIsSuperuser(ByVal lUserID As Long, Optional ByVal sUserName As String = "") As Boolean
        ' Returns True on an ADMIN_USER match or when UserCategory has a row for the name. It
        ' returns False when there is no row, when the query fails or, by default, after an
        ' exception.
        Try

            'Check if the user is in UserCategory table
            Dim sSql As String
            Dim ds As DataSet
            Dim eError As LANTAVIA.Enums.TrueFalseErrorType
            Dim objEncryption As New CommonLibrary.Encryption("CommonLibrary.Encryption")
            Dim clsUser As LANTAVIA.Entities.cls_User

            ' An empty name means the caller only had the ID, so the username is read from the
            ' user record.
            If sUserName = "" Then
                clsUser = BrataTec.clsUser.GetUser(lUserID)
                sUserName = clsUser.Username
            End If
            ' Lower-cased first so that the comparison and the query below ignore case.
            sUserName = sUserName.ToLower
            objEncryption.Encrypt(sUserName)
            If sUserName = ADMIN_USER Then
                Return True
            End If

            ' The query uses sUserName as it stands after the steps above. TOP 1 is enough because
            ' only whether a row exists matters.
            sSql = "SELECT TOP 1 ID FROM UserCategory WHERE Username = " & gdbcConnector.Str2SQL(sUserName)
            ds = gdbcConnector.GetDataSet(sSql)
            eError = gdbcConnector.DatasetIsEmpty(ds)
            Select Case eError
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    'user is not in the user category table
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    'user is in the user category table
                    Return True
            End Select
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the shared permission table for the current _lUserID. Call it after group
    ''' memberships or function links change so that Permission sees the change.
    ''' </summary>
    Public Sub Refresh()
        Try
            LoadPermission(_lUserID, _hstPermission)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Follows user to user groups, to function groups, to functions through four nested inner
    ''' joins, and records each non-blank Code as True. A function reached through several groups
    ''' simply sets the same key again, so duplicates do no harm. A user in no group ends up with an
    ''' empty table.
    ''' </summary>
    Private Sub LoadPermission(ByVal lUserID As Long, ByRef hstPerm As Hashtable)

        Try
            Dim sSQL As String

            sSQL = "SELECT "
            sSQL += " F.* "
            sSQL += " FROM "
            sSQL += "("
            sSQL += "   ("
            sSQL += "       ("
            sSQL += "           ("
            sSQL += "               SELECT "
            sSQL += "                   UG.[ID] "
            sSQL += "               FROM "
            sSQL += "                   [User_UserGroup] AS [UUG] "
            sSQL += "                   INNER JOIN"
            sSQL += "                   [UserGroup] AS [UG] "
            sSQL += "                   ON UUG.UserGroupID = UG.ID "
            sSQL += "               WHERE "
            ' Numeric concatenation; the ID is a Long, so the filter reads, for example,
            ' "[UUG].UserID = 42".
            sSQL += "                   [UUG].UserID = " & lUserID
            sSQL += "           ) AS [UG] "
            sSQL += "           INNER JOIN "
            sSQL += "           [UserGroup_FunctionGroup] AS [UGFG] "
            sSQL += "           ON UG.ID = UGFG.UserGroupID "
            sSQL += "       ) "
            sSQL += "       INNER JOIN "
            sSQL += "       [FunctionGroup] AS [FG] "
            sSQL += "       ON UGFG.FunctionGroupID = FG.ID "
            sSQL += "   )   "
            sSQL += "   INNER JOIN "
            sSQL += "   [Function_FunctionGroup] AS [FFG] "
            sSQL += "   ON FG.ID = FFG.FunctionGroupID "
            sSQL += ")   "
            sSQL += "INNER JOIN "
            sSQL += "[Function] AS [F] "
            sSQL += "ON FFG.FunctionID = F.ID "

            ' The table is replaced before the query runs. Because hstPerm is ByRef, the caller's
            ' field already points at the new empty table, so a query error or an empty result
            ' leaves no permissions rather than the old ones.
            hstPerm = New Hashtable

            Dim ds As DataSet
            Dim hres As LANTAVIA.Enums.TrueFalseErrorType
            Dim data As DataTable
            Dim sName As String

            ds = gdbcConnector.GetDataSet(sSQL)
            hres = gdbcConnector.DatasetIsEmpty(ds)
            Select Case hres
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    data = ds.Tables(0)

                    ' The loop counter is a Long while Rows.Count is an Integer; the widening is
                    ' implicit.
                    For i As Long = 0 To data.Rows.Count - 1
                        ' Trim then ToLower, so " Orders " becomes "orders", the form Permission
                        ' and FunctionExists look up.
                        sName = data.Rows(i)("Code").ToString.Trim.ToLower
                        ' Rows with a blank or whitespace-only Code add nothing.
                        If sName.Length > 0 Then
                            hstPerm(sName) = True
                        End If
                    Next

                    data = Nothing
            End Select

            ds = Nothing
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Loads every Code in the Function table, with no filter by user, into _hstFunctions, using
    ''' the same trim, lower-case and skip-blank rules as LoadPermission.
    ''' </summary>
    Private Sub LoadFunctions()

        Try
            Dim sSQL As String

            sSQL = "SELECT "
            sSQL += "   [Code] "
            sSQL += " FROM "
            sSQL += "[Function] "

            ' Replaced before the query, so after a query error FunctionExists sees an empty,
            ' non-Nothing table and answers False instead of trying to load again.
            _hstFunctions = New Hashtable

            Dim ds As DataSet
            Dim hres As LANTAVIA.Enums.TrueFalseErrorType
            Dim data As DataTable
            Dim sName As String

            ds = gdbcConnector.GetDataSet(sSQL)
            hres = gdbcConnector.DatasetIsEmpty(ds)
            Select Case hres
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    data = ds.Tables(0)

                    For i As Long = 0 To data.Rows.Count - 1
                        sName = data.Rows(i)("Code").ToString.Trim.ToLower
                        If sName.Length > 0 Then
                            _hstFunctions(sName) = True
                        End If
                    Next

                    data = Nothing
            End Select

            ds = Nothing
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Only creates the form and gives it the current user ID; showing it is left to the caller. If
    ''' the assignment throws, the form is still returned.
    ''' </summary>
    Public Function ChangePassword() As Form Implements CentralHandlerLibrary.ISecurityInterface.ChangePassword
        Dim frmChangePassword As New frmChangePassword

        Try
            frmChangePassword.UserID = _lUserID
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return frmChangePassword

    End Function

    ''' <summary>
    ''' If the lookup throws, the empty entity created above is returned instead of Nothing.
    ''' </summary>
    Public Function GetUser(ByVal lUserID As Long) As LANTAVIA.Entities.cls_User
        Dim clsUser As New LANTAVIA.Entities.cls_User
        Try
            clsUser = BrataTec.clsUser.GetUser(lUserID)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return clsUser

    End Function


    'SECURITY FUNCTIONS
    Public Function RemoveNodeSecurity(ByVal ndeCurrent As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode) As Boolean Implements CentralHandlerLibrary.ISecurityInterface.RemoveNodeSecurity
        ' A Nothing node gives False. When FunctionExists reports the code absent, there is
        ' nothing to delete and the call counts as success.
        Dim bReturn As Boolean = False

        Try
            Dim sMenuCode As String = String.Empty

            If ndeCurrent IsNot Nothing Then

                sMenuCode = GetMenuNameFromNode(ndeCurrent)

                If FunctionExists(sMenuCode) = True Then
                    bReturn = RemoveMenuSecurity(sMenuCode)
                Else
                    bReturn = True
                End If

            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Deletes every Function row with this code inside one transaction, together with its
    ''' multilingual rows and function-group links, after moving its children up to its own parent.
    ''' After a commit it drops the code from the in-memory tables; any failure rolls back and
    ''' returns False.
    ''' </summary>
    Public Function RemoveMenuSecurity(ByVal sCode As String) As Boolean Implements CentralHandlerLibrary.ISecurityInterface.RemoveMenuSecurity
        Dim bReturn As Boolean = False
        Dim ds As New DataSet

        Try


            Dim mclsFunction As LANTAVIA.Entities.cls_Function
            Dim dsFN As DataSet
            Dim ch As LANTAVIA.Enums.TrueFalseErrorType
            Dim sSQL As String = String.Empty
            Dim data As DataRowView

            ' Every row with this code is fetched, because the same code can sit under several
            ' parents, as UpdateMultipleMenuSecurityItems also assumes.
            dsFN = gdbcConnector.GetDataSet(clsFunction.GetSQL_Function("WHERE Code = " & gdbcConnector.Str2SQL(sCode)))
            ch = gdbcConnector.DatasetIsEmpty(dsFN)
            Select Case ch
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return bReturn
                Case LANTAVIA.Enums.TrueFalseErrorType.True


                Case LANTAVIA.Enums.TrueFalseErrorType.False

            End Select

            ' If the transaction cannot start, Exit Try jumps to Finally and the function returns
            ' False.
            If gdbcConnector.BeginTransaction = False Then Exit Try

            'Delete the menu structure
            For i As Integer = 0 To dsFN.Tables(0).Rows.Count - 1

                mclsFunction = clsFunction.Populate_Function(dsFN, i)
                sSQL = String.Empty

                ' Finds the direct children of this row so that removing it does not leave them
                ' pointing at a deleted parent.
                ds = gdbcConnector.GetDataSet("SELECT * FROM [Function] WHERE [ParentID] = " & mclsFunction.ID)
                ch = gdbcConnector.DatasetIsEmpty(ds)
                Select Case ch
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error
                        gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        gdbcConnector.RollbackTransaction()
                        bReturn = False
                        Exit Try
                    Case LANTAVIA.Enums.TrueFalseErrorType.True

                    Case LANTAVIA.Enums.TrueFalseErrorType.False

                        For Each data In ds.Tables(0).DefaultView()
                            ' For example, removing ID 10 with ParentID 3 that has children 11 and
                            ' 12 produces two updates setting ParentID = 3 on rows 11 and 12.
                            sSQL += "UPDATE [Function] SET [ParentID] = " & mclsFunction.ParentID & " WHERE [ID] = " & data("ID") & vbCrLf
                        Next

                End Select

                ' The deletes follow the reparenting statements in the same batch, so the children
                ' are moved before their parent row goes.
                sSQL += "DELETE FROM [Function] WHERE [ID] = " & mclsFunction.ID & vbCrLf
                sSQL += "DELETE FROM [Function_ML] WHERE [FunctionID] = " & mclsFunction.ID & vbCrLf
                sSQL += "DELETE FROM [Function_FunctionGroup] WHERE [FunctionID] = " & mclsFunction.ID & vbCrLf

                ' Each row's batch runs inside the single open transaction. The first failure
                ' stops the loop, and the Else branch below rolls all of it back.
                bReturn = gdbcConnector.ExecTransaction(sSQL)
                If bReturn = False Then Exit For

            Next

            If bReturn = True Then
                bReturn = gdbcConnector.CommitTransaction()
            End If

            ' The in-memory tables change only after a successful commit, so a rolled-back delete
            ' leaves them as they were.
            If bReturn = True Then
                'Remove from the hashtable
                If bReturn = True Then

                    If IsSuperUser = True Then
                        _hstPermission.Remove(sCode.ToLower)
                    End If
                    If _hstFunctions IsNot Nothing Then
                        _hstFunctions.Remove(sCode.ToLower)
                    End If

                End If
            Else
                ' Undoes every batch already run in this call, then reports the connector's last
                ' error.
                gdbcConnector.RollbackTransaction()

                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Exit Try

            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Disposes whichever DataSet ds holds last: the final child query, or the empty one
            ' created at the start.
            ds.Dispose()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Same flow as the tree-node overload, for an accordion element. Its code comes from the
    ''' element's Tag, because there is no NodeInfo to check.
    ''' </summary>
    Public Function RemoveNodeSecurity(ByVal ndeCurrent As DevExpress.XtraBars.Navigation.AccordionControlElement) As Boolean Implements CentralHandlerLibrary.ISecurityInterface.RemoveNodeSecurity
        Dim bReturn As Boolean = False

        Try
            Dim sMenuCode As String = String.Empty

            If ndeCurrent IsNot Nothing Then

                sMenuCode = GetMenuNameFromNode(ndeCurrent)

                If FunctionExists(sMenuCode) = True Then
                    bReturn = RemoveMenuSecurity(sMenuCode)
                Else
                    bReturn = True
                End If

            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Registers the focused tree node as a function. AddParentToSecurity first makes sure its
    ''' ancestor chain exists; then the node's Function row is updated if its code is already
    ''' stored, or inserted if not. The node's first column value becomes the Description. No
    ''' focused node gives False.
    ''' </summary>
    Public Function AddSelectedNodeSecurity(ByVal tlMenu As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList, ByVal eMenuItemType As LANTAVIA.Enums.enumLANTAVIAMenuItemType) As Boolean Implements CentralHandlerLibrary.ISecurityInterface.AddSelectedNodeSecurity
        Dim bReturn As Boolean = False
        Try


            Dim sParentCode As String = String.Empty
            Dim sCode As String = String.Empty
            Dim ndeSelected As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode
            Dim ndeParent As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode
            Dim eSecurityFunctionType As LANTAVIA.Enums.enumFunctionType
            Dim sNotes As String = ""

            ' Converts the menu item kind into the function type stored on the row. Release notes
            ' are asked for only when it maps to Menu or Function_Button.
            eSecurityFunctionType = clsMenuItemCommon.MapSecurityFunctionType(eMenuItemType)

            ndeSelected = tlMenu.FocusedNode
            If ndeSelected Is Nothing Then Exit Try

            'Only add to release notes if the function can affect clients' but the application is in the developers databse
            If eSecurityFunctionType = LANTAVIA.Enums.enumFunctionType.Menu _
            Or eSecurityFunctionType = LANTAVIA.Enums.enumFunctionType.Function_Button Then

                ' Notes are asked for only when the SQL Server database is named DEVELOPMENT. An
                ' empty answer falls back to the Windows user name, whereas the accordion overload
                ' abandons the add in that case.
                If CType(gdbcConnector, DBConnector.SQLServer).DatabaseName = "DEVELOPMENT" Then
                    sNotes = InputBox("Who should get this security?", "Release Notes", Environment.UserName & " - ")
                    If sNotes = "" Then
                        sNotes = Environment.UserName
                    End If
                End If

            End If

            sCode = GetMenuNameFromNode(ndeSelected)

            'Add the parent menu
            If ndeSelected.ParentNode IsNot Nothing Then
                ndeParent = ndeSelected.ParentNode
                ' The parent's code becomes sParentCode, which Add and Update resolve to the
                ' ParentID of the new or changed row.
                sParentCode = GetMenuNameFromNode(ndeParent)
                If AddParentToSecurity(ndeParent, sNotes) = False Then
                    'Don't return false here or you won't add the menu item if the parent can't be added due to permissions.
                End If
            End If


            ' FunctionExistsIgnoreSuperUser gives the Function table's answer for every user, so
            ' the choice between updating and inserting does not depend on superuser status.
            If FunctionExistsIgnoreSuperUser(sCode) Then 'Improve performance, dont change the super user if menu exists
                bReturn = UpdateMenuSecurity(sCode, ndeSelected.GetValue(0), sParentCode, eSecurityFunctionType, sNotes)
            Else
                bReturn = AddMenuSecurity(sCode, ndeSelected.GetValue(0), sParentCode, eSecurityFunctionType, sNotes)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Resolves a node's function code in priority order: NodeInfo.Name when it is not empty, then
    ''' the Tag's decrypted menu name or node-info name, and finally the Tag converted to a string.
    ''' Exceptions give an empty string.
    ''' </summary>
    Private Function GetMenuNameFromNode(ByRef ndeNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode) As String
        Dim sReturn As String = String.Empty
        Try
            Dim tagNode As Object


            tagNode = ndeNode.Tag


            If ndeNode.NodeInfo.Name <> String.Empty Then
                sReturn = ndeNode.NodeInfo.Name
            ElseIf TypeOf tagNode Is LANTAVIA.Entities.cls_MenuStructure Then
                sReturn = CType(tagNode, LANTAVIA.Entities.cls_MenuStructure)._DecryptedMenuName

            ElseIf TypeOf tagNode Is LANTAVIA.Entities.cls_TreeListNodeInfo Then
                sReturn = CType(tagNode, LANTAVIA.Entities.cls_TreeListNodeInfo).Name
            Else
                ' Implicit conversion of the Tag; a Tag of some other non-string type can throw,
                ' and the Catch turns that into an empty result.
                sReturn = tagNode
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn

    End Function

    ''' <summary>
    ''' Accordion elements have no NodeInfo, so the code comes only from the Tag, checked in the
    ''' same order as in the tree-node overload.
    ''' </summary>
    Private Function GetMenuNameFromNode(ByRef ndeNode As DevExpress.XtraBars.Navigation.AccordionControlElement) As String
        Dim sReturn As String = String.Empty
        Try
            Dim tagNode As Object

            tagNode = ndeNode.Tag

            If TypeOf tagNode Is LANTAVIA.Entities.cls_MenuStructure Then
                sReturn = CType(tagNode, LANTAVIA.Entities.cls_MenuStructure)._DecryptedMenuName

            ElseIf TypeOf tagNode Is LANTAVIA.Entities.cls_TreeListNodeInfo Then
                sReturn = CType(tagNode, LANTAVIA.Entities.cls_TreeListNodeInfo).Name
            Else
                sReturn = tagNode
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn

    End Function

    ''' <summary>
    ''' Walks up the tree recursively: the ancestors above this node are handled first, then this
    ''' node is added as a Menu function under its parent's code. A node without a parent is never
    ''' added and reports True. For A &gt; B &gt; C, the call for B recurses on A, which is skipped,
    ''' and then adds B under "A". A must therefore already be in the Function table, or
    ''' AddMenuSecurity shows ParentNotFound and B's call returns False.
    ''' </summary>
    Private Function AddParentToSecurity(ByVal ndeNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode, Optional ByVal sNotes As String = "") As Boolean

        Dim bReturn As Boolean = True

        Try
            Dim sMenuGroupCode As String = String.Empty
            Dim sMenuCode As String = String.Empty

            If ndeNode IsNot Nothing Then
                sMenuCode = GetMenuNameFromNode(ndeNode)
            Else
                Exit Try
            End If
            If ndeNode.ParentNode IsNot Nothing Then
                sMenuGroupCode = GetMenuNameFromNode(ndeNode.ParentNode)
            Else
                ' A top-level node has no group to hang under, so it is left alone and the result
                ' stays True.
                Exit Try
            End If

            'If the current node has a parent then add the parent to security first
            If ndeNode.ParentNode IsNot Nothing Then
                If FunctionExists(sMenuGroupCode) = False Then
                    ' The recursive call passes no notes, so only the ancestor nearest the
                    ' selected node receives sNotes.
                    bReturn = AddParentToSecurity(ndeNode.ParentNode)
                    If bReturn = False Then
                        Exit Try
                    End If
                End If
            End If

            'Add the menu item to security
            If FunctionExists(sMenuCode) = False Then
                ' Ancestors are always stored with type Menu, and their first column value becomes
                ' the Description.
                If AddMenuSecurity(sMenuCode, ndeNode.GetValue(0), sMenuGroupCode, LANTAVIA.Enums.enumFunctionType.Menu, sNotes) = False Then
                    Exit Try
                Else

                End If
            End If

            ' Also reached when the node already exists, which counts as success.
            bReturn = True
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Accordion version of the recursive ancestor walk. It climbs through OwnerElement and uses
    ''' the element's Text as the Description; a root element is skipped the same way.
    ''' </summary>
    Private Function AddParentToSecurity(ByVal aceNode As DevExpress.XtraBars.Navigation.AccordionControlElement, Optional ByVal sNotes As String = "") As Boolean

        Dim bReturn As Boolean = True

        Try
            Dim sMenuGroupCode As String = String.Empty
            Dim sMenuCode As String = String.Empty

            If aceNode IsNot Nothing Then
                sMenuCode = GetMenuNameFromNode(aceNode)
            Else
                Exit Try
            End If
            If aceNode.OwnerElement IsNot Nothing Then
                sMenuGroupCode = GetMenuNameFromNode(aceNode.OwnerElement)
            Else
                Exit Try
            End If

            'If the current node has a parent then add the parent to security first
            If aceNode.OwnerElement IsNot Nothing Then
                If FunctionExists(sMenuGroupCode) = False Then
                    ' As in the tree version, the recursive call carries no notes.
                    bReturn = AddParentToSecurity(aceNode.OwnerElement)
                    If bReturn = False Then
                        Exit Try
                    End If
                End If
            End If

            'Add the menu item to security
            If FunctionExists(sMenuCode) = False Then
                If AddMenuSecurity(sMenuCode, aceNode.Text, sMenuGroupCode, LANTAVIA.Enums.enumFunctionType.Menu, sNotes) = False Then
                    Exit Try
                Else

                End If
            End If

            bReturn = True
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Accordion version of AddSelectedNodeSecurity. The element's Text becomes the Description,
    ''' and ancestors come from OwnerElement.
    ''' </summary>
    Public Function AddSelectedNodeSecurity(ByVal ndeCurrent As DevExpress.XtraBars.Navigation.AccordionControlElement, ByVal eMenuItemType As LANTAVIA.Enums.enumLANTAVIAMenuItemType) As Boolean Implements CentralHandlerLibrary.ISecurityInterface.AddSelectedNodeSecurity

        Dim bReturn As Boolean = False
        Try

            Dim sParentCode As String = String.Empty
            Dim sCode As String = String.Empty
            Dim ndeParent As DevExpress.XtraBars.Navigation.AccordionControlElement
            Dim eSecurityFunctionType As LANTAVIA.Enums.enumFunctionType
            Dim sNotes As String = ""

            eSecurityFunctionType = clsMenuItemCommon.MapSecurityFunctionType(eMenuItemType)

            If ndeCurrent Is Nothing Then Exit Try


            'Only add to release notes if the function can affect clients' but the application is in the developers databse
            If eSecurityFunctionType = LANTAVIA.Enums.enumFunctionType.Menu _
            Or eSecurityFunctionType = LANTAVIA.Enums.enumFunctionType.Function_Button Then

                If CType(gdbcConnector, DBConnector.SQLServer).DatabaseName = "DEVELOPMENT" Then
                    sNotes = InputBox("Who should get this security?", "Release Notes", Environment.UserName & " - ")
                    If sNotes = "" Then
                        ' An empty notes answer stops the add and returns False. InputBox also
                        ' returns an empty string when the user cancels.
                        Exit Try
                    End If
                End If

            End If


            sCode = GetMenuNameFromNode(ndeCurrent)

            'Add the parent menu
            If ndeCurrent.OwnerElement IsNot Nothing Then
                ndeParent = ndeCurrent.OwnerElement
                sParentCode = GetMenuNameFromNode(ndeParent)
                ' sNotes is passed on, so the direct parent receives the same release note as the
                ' element.
                If AddParentToSecurity(ndeParent, sNotes) = False Then
                    'Don't return false here or you won't add the menu item if the parent can't be added due to permissions.

                End If
            End If


            If FunctionExistsIgnoreSuperUser(sCode) Then 'Improve performance, dont change the super user if menu exists
                bReturn = UpdateMenuSecurity(sCode, ndeCurrent.Text, sParentCode, eSecurityFunctionType, sNotes)
            Else
                bReturn = AddMenuSecurity(sCode, ndeCurrent.Text, sParentCode, eSecurityFunctionType, sNotes)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts a Function row for sCode under the row whose code is sParentCode, placing it after
    ''' every existing row in sort order. On success the code is added to both in-memory tables so
    ''' that later checks pass at once. An existing code returns True untouched; an unknown parent
    ''' code shows a message and returns False.
    ''' </summary>
    Public Function AddMenuSecurity(ByVal sCode As String, ByVal sDescription As String, ByVal sParentCode As String, ByVal eType As LANTAVIA.Enums.enumFunctionType, Optional ByVal sNotes As String = "") As Boolean Implements CentralHandlerLibrary.ISecurityInterface.AddMenuSecurity
        Dim bReturn As Boolean
        Try
            'Check for ff exists
            Dim mclsFunction As New LANTAVIA.Entities.cls_Function
            Dim mclsFunction_Parent As New LANTAVIA.Entities.cls_Function
            Dim sSQL As String = ""
            Dim ds As DataSet
            Dim ch As LANTAVIA.Enums.TrueFalseErrorType

            mclsFunction = clsFunction.GetFunction("WHERE Code = " & gdbcConnector.Str2SQL(sCode))
            ' An existing code counts as success without touching the row; UpdateMenuSecurity is
            ' the path that changes it.
            If mclsFunction.ID > 0 Then
                'Already exists so no need to add it again.  Just leave it
                Return True
            End If

            'Get the parent function
            If sParentCode <> "" Then
                mclsFunction_Parent = clsFunction.GetFunction("WHERE Code = " & gdbcConnector.Str2SQL(sParentCode))
                ' A named parent that is missing shows ParentNotFound. Exit Try then returns
                ' bReturn, which has never been set and so is False.
                If mclsFunction_Parent.ID = 0 Then
                    gchlHandler.MLMsg_Handler("clsSecurity_ParentNotFound", MsgBoxStyle.Exclamation, sParentCode)
                    Exit Try
                End If
            End If

            ' Reads the highest SortingPosition so that the new row sorts after everything else.
            sSQL = "SELECT MAX(SortingPosition) AS SortingPosition FROM [Function] "
            ds = gdbcConnector.GetDataSet(sSQL)
            ch = gdbcConnector.DatasetIsEmpty(ds)
            Select Case ch
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                Case LANTAVIA.Enums.TrueFalseErrorType.True

                Case LANTAVIA.Enums.TrueFalseErrorType.False

            End Select


            'Insert the function into the table
            mclsFunction.Code = sCode
            mclsFunction.Description = sDescription
            mclsFunction.ParentID = mclsFunction_Parent.ID
            ' MAX over an empty table, or over all-NULL values, gives DBNull, hence the fallback
            ' of 1. Otherwise the gap is 500: a maximum of 1200 gives 1700.
            If Not IsDBNull(ds.Tables(0).Rows(0)("SortingPosition")) Then
                mclsFunction.SortingPosition = ds.Tables(0).Rows(0)("SortingPosition") + 500
            Else
                mclsFunction.SortingPosition = 1
            End If
            ' Empty notes leave the entity's Notes as created.
            If sNotes <> "" Then
                mclsFunction.Notes = sNotes
            End If
            mclsFunction.Type = eType
            mclsFunction.UserID = gchlHandler.UserID
            bReturn = clsFunction.InsertFunction(mclsFunction)

            If bReturn = True Then
                'Add to the permission hashtable so that the security check will pass
                _hstPermission(sCode.ToLower) = True
                _hstFunctions(sCode.ToLower) = True
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Rewrites the existing row for sCode with a new description, parent, type, notes and sort
    ''' position. The position becomes the current maximum plus 1, for example 1200 gives 1201,
    ''' which moves the row to the end. An unknown code or an unknown parent returns False, and the
    ''' in-memory tables are not touched.
    ''' </summary>
    Private Function UpdateMenuSecurity(ByVal sCode As String, ByVal sDescription As String, ByVal sParentCode As String, ByVal eType As LANTAVIA.Enums.enumFunctionType, Optional ByVal sNotes As String = "") As Boolean
        Dim bReturn As Boolean = False
        Try


            'Check for ff exists
            Dim mclsFunction As LANTAVIA.Entities.cls_Function = Nothing
            Dim mclsFunction_Parent As LANTAVIA.Entities.cls_Function = Nothing
            Dim sSQL As String = ""
            Dim ds As DataSet
            Dim ch As LANTAVIA.Enums.TrueFalseErrorType

            mclsFunction = clsFunction.GetFunction("WHERE Code = " & gdbcConnector.Str2SQL(sCode))
            ' A code that is not stored yet cannot be updated; the caller is expected to use
            ' AddMenuSecurity for it.
            If mclsFunction.ID < 1 Then Exit Try

            'Get the parent function
            If sParentCode <> "" Then
                mclsFunction_Parent = clsFunction.GetFunction("WHERE Code = " & gdbcConnector.Str2SQL(sParentCode))
                If mclsFunction_Parent.ID = 0 Then
                    gchlHandler.MLMsg_Handler("clsSecurity_ParentNotFound", MsgBoxStyle.Exclamation, sParentCode)
                    Exit Try
                End If
            End If

            sSQL = "SELECT MAX(SortingPosition) AS SortingPosition FROM [Function] "
            ds = gdbcConnector.GetDataSet(sSQL)
            ch = gdbcConnector.DatasetIsEmpty(ds)
            Select Case ch
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                Case LANTAVIA.Enums.TrueFalseErrorType.True

                Case LANTAVIA.Enums.TrueFalseErrorType.False

            End Select


            'Update the function in the table
            mclsFunction.Code = sCode
            mclsFunction.Description = sDescription
            ' Still Nothing when no parent code was passed, so the row becomes top-level with
            ' ParentID 0.
            If mclsFunction_Parent Is Nothing Then
                mclsFunction.ParentID = 0
            Else
                mclsFunction.ParentID = mclsFunction_Parent.ID
            End If

            If Not IsDBNull(ds.Tables(0).Rows(0)("SortingPosition")) Then
                mclsFunction.SortingPosition = ds.Tables(0).Rows(0)("SortingPosition") + 1
            Else
                mclsFunction.SortingPosition = 1
            End If

            mclsFunction.Type = eType
            mclsFunction.UserID = gchlHandler.UserID
            If sNotes <> "" Then
                mclsFunction.Notes = sNotes
            End If

            bReturn = clsFunction.UpdateFunction(mclsFunction)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Gives every Function row coded sExistingCode the new code, description and type, while each
    ''' row keeps its own ParentID. Only the last update's result is returned, and the in-memory
    ''' tables are not refreshed. For example, rows under parents 3 and 7 are each re-read by code
    ''' and parent, then saved with sNewCode.
    ''' </summary>
    Public Function UpdateMultipleMenuSecurityItems(ByVal sExistingCode As String, ByVal sNewCode As String, ByVal sDescription As String, ByVal eType As LANTAVIA.Enums.enumFunctionType, Optional ByVal sNotes As String = "") As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim ds As DataSet
            Dim sSQL As String = ""
            Dim mclsFunction As LANTAVIA.Entities.cls_Function = Nothing
            Dim mclsFunction_Parent As LANTAVIA.Entities.cls_Function = Nothing
            Dim ch As LANTAVIA.Enums.TrueFalseErrorType

            'Does the function code already exist with the same parent. 
            'If it has the same parent it is basically just updating the menu code
            ds = gdbcConnector.GetDataSet(clsFunction.GetSQL_Function("WHERE Code = " & gdbcConnector.Str2SQL(sExistingCode)))
            ch = gdbcConnector.DatasetIsEmpty(ds)
            Select Case ch
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                Case LANTAVIA.Enums.TrueFalseErrorType.True

                Case LANTAVIA.Enums.TrueFalseErrorType.False

            End Select


            ' With no matching rows the loop does not run and the function returns False.
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1

                ' Re-reads the row as an entity, narrowed by its parent, so that UpdateFunction
                ' receives an object with every other field filled.
                mclsFunction = clsFunction.GetFunction("WHERE Code = " & gdbcConnector.Str2SQL(sExistingCode) & " AND ParentID = " & ds.Tables(0).Rows(i)("ParentID"))

                'Update the function in the table
                mclsFunction.Code = sNewCode
                mclsFunction.Description = sDescription
                ' The parent is written back unchanged, which keeps each copy under its own menu
                ' group.
                mclsFunction.ParentID = ds.Tables(0).Rows(i)("ParentID")
                mclsFunction.Type = eType
                mclsFunction.UserID = gchlHandler.UserID
                If sNotes <> "" Then
                    mclsFunction.Notes = sNotes
                End If

                bReturn = clsFunction.UpdateFunction(mclsFunction)

            Next

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Migrates every user row. The reversible Password column is brought to the form of
    ''' lower-cased username, delimiter, password, and PasswordHash is filled where it is empty.
    ''' Once all rows succeed, SystemInfo is flagged so that both steps are recorded as done.
    ''' </summary>
    Public Sub UpdatePasswords()
        Try
            Dim sSQL, sUsername, sPassword, sNewPassword As String
            Dim sArray() As String
            Dim lID As Long
            Dim bUpdated As Boolean = True

            Dim bUpdateOld As Boolean
            Dim bUpdateNew As Boolean
            Dim ds As DataSet
            Dim eResult As LANTAVIA.Enums.TrueFalseErrorType

            'get all passwords from table
            sSQL = "SELECT ID, Username, Password, PasswordHash  FROM [User] "

            ds = gdbcConnector.GetDataSet(sSQL)
            eResult = gdbcConnector.DatasetIsEmpty(ds)
            'succeeded
            If eResult <> LANTAVIA.Enums.TrueFalseErrorType.Error Then

                For Each row As DataRow In ds.Tables(0).Rows

                    ' Flags are reset for each row: the Password column is assumed correct until
                    ' checked, and the hash is assumed missing until the column shows otherwise.
                    bUpdateOld = False
                    bUpdateNew = True

                    lID = row.Item("ID")
                    sUsername = row.Item("UserName").ToString
                    sPassword = row.Item("Password").ToString

                    'check if hash is new method - hash exists for the user already 
                    If row.Item("PasswordHash").ToString <> "" Then
                        ' A non-empty hash marks a row that is already hashed, so its PasswordHash
                        ' column is left alone.
                        bUpdateNew = False
                    End If

                    'get old password - decrypt
                    gcmlEncryption.Decrypt(sPassword)

                    'check if old password is with username
                    If sPassword.IndexOf("ý"c) <= 0 Then 'new comma

                        ' IndexOf <= 0 treats a delimiter at position 0 as absent too, since a
                        ' username is expected before it.
                        If sPassword.IndexOf(Chr(253)) <= 0 Then 'old comma


                            ' For example, username "Bob" with password "secret" becomes "bob",
                            ' the delimiter, then "secret".
                            sPassword = sUsername.ToLower & "ý" & sPassword
                            bUpdateOld = True
                        Else
                            'covert old to new
                            sArray = sPassword.Split({Chr(253)}, StringSplitOptions.None)
                            'should have username at start
                            If sArray.Length = 2 Then
                                ' The old form splits into exactly two parts and is rebuilt with
                                ' the current lower-cased username. Any other number of parts
                                ' leaves the value as decrypted, and only a warning is shown.
                                sPassword = sUsername.ToLower & "ý" & sArray(1)
                                bUpdateOld = True
                            Else
                                'something wrong with array
                                gchlHandler.MLMsg_Handler("PasswordsUpdateError", MsgBoxStyle.Exclamation)

                            End If
                        End If

                    End If

                    'set new password to same value, it will not yet have been hashed yet as it would not have been updated to new method yet
                    sNewPassword = sPassword

                    'encrypt password
                    gcmlEncryption.Encrypt(sPassword)
                    'hash password
                    gcmlEncryption.HashText(sNewPassword)

                    'update if needed
                    If bUpdateOld = True Or bUpdateNew = True Then

                        'update password only and leave as same value as before
                        sSQL = "UPDATE [User] SET "

                        ' When only the hash is needed, the SET clause starts directly with
                        ' PasswordHash, so the comma is added only when both columns are written.
                        If bUpdateOld = True Then
                            'update new value in db for old pass - will be in decrypt format with username and delimiter
                            sSQL += " Password = " & gdbcConnector.Str2SQL(sPassword)
                        End If

                        'update new value in db for hashing
                        If bUpdateNew = True Then
                            If bUpdateOld = True Then
                                sSQL += ","
                            End If

                            sSQL += " PasswordHash = " & gdbcConnector.Str2SQL(sNewPassword)
                        End If

                        ' A row is written only when at least one of the two flags is set;
                        ' otherwise the loop moves on without a query.
                        sSQL += " WHERE ID = " & lID

                        bUpdated = gdbcConnector.ExecSQL(sSQL)

                        ' Stops at the first failed update, which also skips the SystemInfo flags.
                        If bUpdated = False Then
                            Exit For
                        End If

                    End If
                Next

                ' Updates the existing SystemInfo rows if any exist, otherwise inserts one, with
                ' both flags set either way.
                If bUpdated = True Then
                    'tell system it has updated the passwords
                    sSQL = "IF EXISTS(SELECT TOP 1 ID FROM  SystemInfo) " & vbCrLf
                    sSQL += "  UPDATE SystemInfo SET PasswordsUpdated = " & LANTAVIA.Enums.YesNoType.Yes
                    sSQL += ", PasswordsHashed = " & LANTAVIA.Enums.YesNoType.Yes & vbCrLf
                    sSQL += "ELSE" & vbCrLf
                    sSQL += "  INSERT INTO SystemInfo(PasswordsUpdated, PasswordsHashed) VALUES(1,1) "

                    gdbcConnector.ExecSQL(sSQL)
                End If
            Else
                'error
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
