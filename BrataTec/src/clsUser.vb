' Reads, creates and updates rows of the User table by building SQL text through string
' concatenation and running it on the global connector gdbcConnector, with errors reported through
' gchlHandler. GetUser, GetSQL_User and Populate_User turn a WHERE clause into one cls_User, while
' LoadUserDetail relies on GetUserDetail, which adds country, authorisation-level and
' security-level codes and descriptions in the current language. Insert_User and Update_User first
' run ValidateUser, then write the user row, its user-group rows, its categories and its
' warehouses inside a single transaction, and commit only when every step has returned True.
' Authorisation codes go through gcmlEncryption: they are encrypted on write and decrypted on
' read. GetDetails serves the AdvancedTextBox lookup contract and reports success only when
' exactly one user matches.
Imports DBConnector
Imports CentralHandlerLibrary.Handler
Imports CentralHandlerLibrary.LanguageHandler
Imports LANTAVIA.Enums
Imports DBStructure
Imports System.Windows.Forms
Imports AdvancedTextBox
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces



''' <summary>
''' Every member is Shared except GetUserInitialiseDataset and GetDetails, which need an instance
''' because GetDetails is how AdvancedTextBox reaches this class through iGetDetails.
''' </summary>
Public Class clsUser
    Implements AdvancedTextBox.iGetDetails


    ''' <summary>
    ''' Fills a cls_User from row lRow of the first table in the dataset. An empty dataset produces
    ''' a blank cls_User with no message. A connector error is reported and still yields that blank
    ''' object. If any assignment throws (for example on a row index out of range), the exception is
    ''' reported and the object is returned with whatever fields were set before the throw.
    ''' </summary>
    Public Shared Function Populate_User(ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_User

        ' Created before the Try so the function hands back an object on every path and never
        ' Nothing.
        Dim pType As New cls_User

        Try

            ' *********************************************************************************
            '   Populates a cls_User object with data passed in a dataset
            '***********************************************************************************

            Select Case gdbcConnector.DatasetIsEmpty(dtsDataset)
                ' Tfet_False here means the dataset is not empty. Tfet_True (empty) has no branch
                ' and falls through to return the blank object.
                Case TrueFalseErrorType.Tfet_False
                    '  Records found
                    With dtsDataset.Tables(0).Rows.Item(lRow)
                        ' ID, CountryID, Active and the other ID and flag columns are assigned
                        ' without ToString, so a DBNull in any of them raises a conversion error
                        ' that lands in the Catch. Text columns use ToString, which turns DBNull
                        ' into "".
                        pType.ID = .Item("ID")
                        pType.Username = .Item("Username").ToString
                        pType.Name = .Item("Name").ToString
                        pType.Password = .Item("Password").ToString
                        pType.Address = .Item("Address").ToString
                        pType.City = .Item("City").ToString
                        pType.State = .Item("State").ToString
                        pType.PostCode = .Item("PostCode").ToString
                        pType.CountryID = .Item("CountryID")
                        pType.Phone1 = .Item("Phone1").ToString
                        pType.Phone2 = .Item("Phone2").ToString
                        pType.MobilePhone = .Item("MobilePhone").ToString
                        pType.Fax = .Item("Fax").ToString
                        pType.Email = .Item("Email").ToString
                        pType.Website = .Item("Website").ToString
                        pType.Notes = .Item("Notes").ToString
                        pType.Active = .Item("Active")
                        ' The two date columns are copied only when they are not null; otherwise
                        ' the cls_User default for those properties is left in place.
                        If Not IsDBNull(.Item("CreatedDateTime")) Then pType.CreatedDateTime = .Item("CreatedDateTime")
                        If Not IsDBNull(.Item("LastUpdatedDateTime")) Then pType.LastUpdatedDateTime = .Item("LastUpdatedDateTime")
                        pType.DefaultWarehouseID = .Item("DefaultWarehouseID")
                        pType.DefaultBranchID = .Item("DefaultBranchID")
                        pType.DefaultDepotID = .Item("DefaultDepotID")
                        pType.AuthorisationCode = .Item("AuthorisationCode").ToString
                        pType.AuthorisationLevelID = .Item("AuthorisationLevelID")
                        pType.PDAUserFlag = .Item("PDAUserFlag")
                        pType.SecurityLevelID = .Item("SecurityLevelID")
                        pType.DefaultLanguageID = .Item("DefaultLanguageID")
                        pType.DefaultWorkCentreID = .Item("DefaultWorkCentreID")
                        pType.DriverID = .Item("DriverID")
                        pType.PasswordHash = .Item("PasswordHash").ToString
                        pType.RestrictWarehouses = .Item("RestrictWarehouses")
                        ' Keeps the username as read from the database in _OrigUsername, separate
                        ' from Username, which callers may later edit.
                        pType._OrigUsername = pType.Username
                    End With

                Case TrueFalseErrorType.Error
                    ' The connector's last exception is passed on, because DatasetIsEmpty reports
                    ' failure only through its return value.
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            '  Error

            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

        ' Reached on success, on an empty result and after a caught error alike, so callers cannot
        ' tell these cases apart from the return value alone.
        Populate_User = pType

    End Function

    ''' <summary>
    ''' Builds a SELECT that lists every column Populate_User reads, including AuthorisationCode.
    ''' The two must change together, or Populate_User throws on the missing column. sCondition is
    ''' appended verbatim, so it must be empty or begin with WHERE. For example, GetUser(5) passes "
    ''' WHERE [ID] = 5" and gets back "... FROM [User]  WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_User(Optional ByVal sCondition As String = "") As String

        '************************************************************************************************
        '   Routine:            GetSQL_User
        '   Description:        Constructs the column select part of the SQL
        '   Parameters:         sCondition
        '   Returns:            The required SQL
        '
        '************************************************************************************************

        GetSQL_User = ""

        Try

            ' Each fragment carries its own leading and trailing spaces, so the pieces join
            ' without any extra separators.
            GetSQL_User = " SELECT "
            GetSQL_User &= "  [ID] "
            GetSQL_User &= ", [Username] "
            GetSQL_User &= ", [Name] "
            GetSQL_User &= ", [Password] "
            GetSQL_User &= ", [Address] "
            GetSQL_User &= ", [City] "
            GetSQL_User &= ", [State] "
            GetSQL_User &= ", [PostCode] "
            GetSQL_User &= ", [CountryID] "
            GetSQL_User &= ", [Phone1] "
            GetSQL_User &= ", [Phone2] "
            GetSQL_User &= ", [MobilePhone] "
            GetSQL_User &= ", [Fax] "
            GetSQL_User &= ", [Email] "
            GetSQL_User &= ", [Website] "
            GetSQL_User &= ", [Notes] "
            GetSQL_User &= ", [Active] "
            GetSQL_User &= ", [CreatedDateTime] "
            GetSQL_User &= ", [LastUpdatedDateTime] "
            GetSQL_User &= ", [DefaultWarehouseID] "
            GetSQL_User &= ", [DefaultBranchID] "
            GetSQL_User &= ", [DefaultDepotID] "
            GetSQL_User &= ", [AuthorisationCode] "
            GetSQL_User &= ", [AuthorisationLevelID] "
            GetSQL_User &= ", [PDAUserFlag] "
            GetSQL_User &= ", [SecurityLevelID] "
            GetSQL_User &= ", [DefaultLanguageID] "
            GetSQL_User &= ", [DefaultWorkCentreID] "
            GetSQL_User &= ", [DriverID] "
            GetSQL_User &= ", [PasswordHash] "
            GetSQL_User &= ", [RestrictWarehouses] "
            GetSQL_User &= " FROM [User] "
            GetSQL_User &= sCondition

        Catch ex As Exception
            '  Error
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns Tfet_True when a row other than user iUsrID already holds the trimmed username, and
    ''' Tfet_False when none does. For a brand-new user, pass 0 so no row is excluded. For example,
    ''' while editing user 12 and renaming it to "jsmith", the condition becomes [Username] =
    ''' 'jsmith' AND [ID] &lt;&gt; 12, which matches only other users.
    ''' </summary>
    Public Shared Function IsUserExist(Optional ByVal iUsrID As Long = 0, _
                                                   Optional ByVal sUsername As String = "") As TrueFalseErrorType

        '************************************************************************************************
        '   Routine:            IsUserExist
        '   Description:        Checks whether a username, apart from the data of the User whose ID 
        '                       is being passed already exists or not in the {User}table
        '   Parameters:         iUsrID: ID of the User being tested. Zero by default
        '                       sUsername: Username being tested
        '   Returns:            TrueFalseErrorType.Tfet_True if it returns a recordset,
        '                       TrueFalseErrorType.Tfet_False if it doesn't return a recordset and
        '                       -1 if there's an error
        '************************************************************************************************

        Try

            Dim dtsUser As DataSet
            Dim sCondition As String = ""

            ' The username is the only input that builds a condition. Supplying iUsrID alone, or a
            ' blank or whitespace-only username, leads to the message and the Error result below.
            If sUsername.Trim() <> "" Then
                sCondition &= " [Username] = " & gdbcConnector.Str2SQL(sUsername.Trim()) & " "
                ' Excluding the user's own ID lets a user be saved again under an unchanged
                ' username without counting as a duplicate.
                sCondition &= " AND [ID] <> " & CStr(iUsrID) & " "
            End If

            If sCondition.Trim() = "" Then
                gchlHandler.Msg_Handler("Condition:[Username or UserID] must be supplied.", Microsoft.VisualBasic.MsgBoxStyle.Critical, DialogResult.None)
                IsUserExist = TrueFalseErrorType.Error
            Else
                sCondition = " WHERE " & sCondition

                ' Search_User returns Nothing when it catches an exception, and that case is
                ' handled by the outer Else below.
                dtsUser = Search_User(sCondition)

                If Not dtsUser Is Nothing Then
                    If dtsUser.Tables.Count > 0 Then
                        ' The result table is looked up by the name "Table". If that name were
                        ' missing, the lookup would throw and end in the Catch, which returns
                        ' Error.
                        If dtsUser.Tables("Table").Rows.Count > 0 Then
                            IsUserExist = TrueFalseErrorType.Tfet_True
                        Else
                            IsUserExist = TrueFalseErrorType.Tfet_False
                        End If
                    Else
                        ' A dataset that comes back with no tables is treated as a database
                        ' failure, using the message from the connector's last exception.
                        gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException.Message, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                        IsUserExist = TrueFalseErrorType.Error
                    End If
                Else
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException.Message, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                    IsUserExist = TrueFalseErrorType.Error
                End If
            End If

            ' Reached on every path that does not throw, including the blank-username path where
            ' dtsUser was never assigned.
            dtsUser = Nothing

        Catch ex As Exception
            '  Error
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            ' Any exception, such as sUsername being Nothing when Trim is called, becomes an Error
            ' result.
            IsUserExist = TrueFalseErrorType.Error

        End Try

    End Function

    ''' <summary>
    ''' Builds the INSERT for one user. The column list and the VALUES list are in the same order,
    ''' so a new column must be added at the same position in both. Text values pass through
    ''' Str2SQL, while numeric and flag values are concatenated as they are. CreatedDateTime and
    ''' LastUpdatedDateTime come from the server's getdate(), not from typUser. ID and
    ''' AuthorisationCode are never written here. typConnection is used only to report an exception,
    ''' and in that case the result is "".
    ''' </summary>
    Public Shared Function GetSQL_Insert_User(ByVal typUser As cls_User, _
                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        '************************************************************************************************
        '   Routine:            GetSQL_Insert_User
        '   Description:        Creates the SQL statement which will insert the specified user.
        '   Parameters:         typUser: User data
        '                       typConnection: Connection used for error handling
        '   Returns:            SQL statement
        '************************************************************************************************
        GetSQL_Insert_User = ""

        Try

            With typUser
                GetSQL_Insert_User = " INSERT INTO [User] "
                GetSQL_Insert_User &= " ( "
                GetSQL_Insert_User &= "  [Address] "
                GetSQL_Insert_User &= ", [City] "
                GetSQL_Insert_User &= ", [CountryID] "
                GetSQL_Insert_User &= ", [CreatedDateTime] "
                GetSQL_Insert_User &= ", [Email] "
                GetSQL_Insert_User &= ", [Fax] "
                GetSQL_Insert_User &= ", [Active] "
                GetSQL_Insert_User &= ", [LastUpdatedDateTime] "
                GetSQL_Insert_User &= ", [MobilePhone] "
                GetSQL_Insert_User &= ", [Name] "
                GetSQL_Insert_User &= ", [Notes] "
                GetSQL_Insert_User &= ", [Password] "
                GetSQL_Insert_User &= ", [Phone1] "
                GetSQL_Insert_User &= ", [Phone2] "
                GetSQL_Insert_User &= ", [PostCode] "
                GetSQL_Insert_User &= ", [State] "
                GetSQL_Insert_User &= ", [Username] "
                GetSQL_Insert_User &= ", [Website]"
                GetSQL_Insert_User &= ", [DefaultWarehouseID]"
                GetSQL_Insert_User &= ", [DefaultBranchID]"
                GetSQL_Insert_User &= ", [DefaultDepotID]"
                GetSQL_Insert_User &= ", [AuthorisationLevelID]"
                GetSQL_Insert_User &= ", [PDAUserFlag]"
                GetSQL_Insert_User &= ", [SecurityLevelID]"
                GetSQL_Insert_User &= ", [DefaultLanguageID]"
                GetSQL_Insert_User &= ", [DefaultWorkCentreID]"
                GetSQL_Insert_User &= ", [DriverID]"
                GetSQL_Insert_User &= ", [PasswordHash] "
                GetSQL_Insert_User &= ", [RestrictWarehouses] "
                GetSQL_Insert_User &= " ) "
                GetSQL_Insert_User &= " VALUES "
                GetSQL_Insert_User &= " ( "
                ' The first value has no leading comma, matching the first column [Address].
                GetSQL_Insert_User &= "  " & gdbcConnector.Str2SQL(.Address)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.City)
                GetSQL_Insert_User &= ", " & .CountryID
                ' This getdate() sits in fourth place and fills CreatedDateTime. The one further
                ' down, in eighth place, fills LastUpdatedDateTime.
                GetSQL_Insert_User &= ", getdate() "
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.Email)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.Fax)
                ' Active, PDAUserFlag and RestrictWarehouses are written as CStr of the property,
                ' without quotes.
                GetSQL_Insert_User &= ", " & CStr(.Active)
                GetSQL_Insert_User &= ", getdate() "
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.MobilePhone)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.Name)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.Password)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.Phone1)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.Phone2)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.PostCode)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.State)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.Username)
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.Website)
                GetSQL_Insert_User &= ", " & .DefaultWarehouseID
                GetSQL_Insert_User &= ", " & .DefaultBranchID
                GetSQL_Insert_User &= ", " & .DefaultDepotID
                GetSQL_Insert_User &= ", " & .AuthorisationLevelID
                GetSQL_Insert_User &= ", " & CStr(.PDAUserFlag)
                GetSQL_Insert_User &= ", " & .SecurityLevelID
                GetSQL_Insert_User &= ", " & .DefaultLanguageID
                GetSQL_Insert_User &= ", " & .DefaultWorkCentreID
                GetSQL_Insert_User &= ", " & .DriverID
                GetSQL_Insert_User &= ", " & gdbcConnector.Str2SQL(.PasswordHash)
                GetSQL_Insert_User &= ", " & CStr(.RestrictWarehouses)
                GetSQL_Insert_User &= " ) "
            End With

        Catch ex As Exception
            '  Error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Adds a user in one transaction. The steps are: validate, insert the User row, read the new
    ''' identity, insert one user-group row per entry of UserGroupID from index 1 upward, then call
    ''' SaveUserCategory and SaveUserWarehouse, and finally commit. The first step that fails stops
    ''' the rest, rolls back and reports the connector's last error. Returns True only after a
    ''' successful commit.
    ''' </summary>
    Public Shared Function Insert_User(ByVal typUser As cls_User) As Boolean

        '************************************************************************************************
        '   Routine:            Insert_User()
        '   Description:        Adds a new User to the database
        '   Parameters:         typUser: The data of the new User
        '   Returns:            True or False depending on whether it was added successfuly or not.
        '************************************************************************************************

        Dim sSQL As String
        ' One record is reused for every group row; only UserGroupID and UserID are set on each
        ' pass.
        Dim typTransaction As TB_User_UserGroup
        Dim i As Integer
        Dim bolOK As Boolean
        ' Records whether a transaction is open, so the Catch rolls back only when
        ' BeginTransaction has already succeeded.
        Dim bolInTrans As Boolean = False


        Try

            ' Validation runs before the transaction opens, so invalid input never starts one;
            ' ValidateUser has already shown its own message.
            If ValidateUser(typUser) = False Then
                Insert_User = False
                Exit Function
            End If
            ' A failed BeginTransaction returns False without any message from this routine.
            If gdbcConnector.BeginTransaction = False Then Insert_User = False : Exit Function
            bolInTrans = True

            sSQL = GetSQL_Insert_User(typUser, gtypConnection)
            bolOK = gdbcConnector.ExecTransaction(sSQL)
            If bolOK Then
                ' The identity is read straight after the insert and before any other statement.
                ' It is stored on typUser, so the group rows and the category and warehouse saves
                ' below all refer to the new user.
                typUser.ID = gdbcConnector.Identity
                sSQL = ""

                typTransaction = Nothing

                ' The loop starts at 1, so element 0 of UserGroupID is never written. For example,
                ' if UBound is 3, groups at indices 1, 2 and 3 produce three insert statements
                ' that run as one batch. If UBound is 0, no statements are built. If the array is
                ' Nothing, UBound throws and the Catch rolls back.
                For i = 1 To UBound(typUser.UserGroupID)
                    typTransaction.UserGroupID = typUser.UserGroupID(i)
                    typTransaction.UserID = typUser.ID
                    sSQL &= Mod_User_UserGroup.GetSQL_Insert_User_UserGroup(typTransaction)
                Next
                ' When no group statements were built, nothing is executed and bolOK keeps the
                ' True from the user insert.
                If sSQL <> "" Then
                    bolOK = gdbcConnector.ExecTransaction(sSQL)
                End If

                ' Both saves are called while the transaction is still open, and each runs only if
                ' everything before it returned True.
                If bolOK Then bolOK = clsUserCategory.SaveUserCategory(typUser)
                If bolOK Then bolOK = clsUserWarehouse.SaveUserWarehouse(typUser, gtypConnection)
            End If

            ' A failed commit sets bolOK to False as well, so it goes down the same
            ' rollback-and-report path as any earlier failure.
            If bolOK Then
                bolOK = gdbcConnector.CommitTransaction
            End If
            If bolOK = False Then
                gdbcConnector.RollbackTransaction()
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException.Message, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                Insert_User = False : Exit Function
            End If

            Insert_User = bolOK

            Exit Function
        Catch ex As Exception
            ' Rolls back only when the transaction was actually opened; an exception from
            ' ValidateUser or BeginTransaction happens before bolInTrans is set.
            If bolInTrans Then gdbcConnector.RollbackTransaction()
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Insert_User = False
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a username is present and either a password or a password hash is
    ''' present. The password check runs first, so a user missing both sees only the password
    ''' message. The messages are looked up by key through MLMsg_Handler. If an exception occurs,
    ''' Exit Function leaves the Boolean result at its default, False.
    ''' </summary>
    Private Shared Function ValidateUser(ByVal typUser As cls_User) As Boolean
        '************************************************************************************************
        '   Routine:             ValidateUser
        '   Description:         Validates the User entries.
        '                        Returns False if...
        '                        - Password is blank (neither it nor its hash is given)
        '                        - Username is blank
        '                               
        '   Parameters:          typUser: the User to be validated
        '   Returns:             True or False depending on the validating process
        '*************************************************************************************************

        Try

            ' A Nothing string counts as blank here too, because VB string equality treats Nothing
            ' as equal to "".
            If typUser.Password = "" AndAlso typUser.PasswordHash = "" Then
                gchlHandler.MLMsg_Handler("frmUser_4", Microsoft.VisualBasic.MsgBoxStyle.Exclamation)
                Return False
            End If
            If typUser.Username = "" Then
                gchlHandler.MLMsg_Handler("frmUser_3", Microsoft.VisualBasic.MsgBoxStyle.Exclamation)
                Return False
            End If

            Return True

        Catch ex As Exception
            '  Error
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Exit Function
        End Try
    End Function


    ''' <summary>
    ''' Updates a user in one transaction. The batch holds the UPDATE, the statement from
    ''' GetSQL_Delete_User_UserGroup for this ID, and one group insert per UserGroupID entry from
    ''' index 1 upward. It then calls SaveUserCategory and SaveUserWarehouse and commits. Any step
    ''' returning False triggers a rollback and an error report. The whole batch is built before
    ''' BeginTransaction, so a failure while building it never leaves a transaction open.
    ''' </summary>
    Public Shared Function Update_User(ByVal typUser As cls_User) As Boolean

        '************************************************************************************************
        '   Routine:            Update_User()
        '   Description:        Updates the details of the specified user.
        '                       The password hash is not reset when supplied as blank.
        '   Parameters:         typUser: All the user data 
        '   Returns:            True or False depending on whether it was updated successfuly or not.
        '************************************************************************************************
        Dim sSQL As String
        Dim typTransaction As TB_User_UserGroup
        Dim iCount As Int64
        Dim bolOK As Boolean

        Try
            'validate
            If ValidateUser(typUser) = False Then
                Update_User = False
                Exit Function
            End If

            With typUser

                ' CreatedDateTime and AuthorisationCode are not in the SET list, so an update
                ' never changes them; AuthorisationCode is written only by UpdateAuthorisation.
                ' Password is always overwritten, even with a blank value.
                sSQL = " UPDATE [User] "
                sSQL &= " SET "
                sSQL &= "  [Address] = " & gdbcConnector.Str2SQL(.Address)
                sSQL &= ", [City] = " & gdbcConnector.Str2SQL(.City)
                sSQL &= ", [CountryID] = " & .CountryID
                sSQL &= ", [Email] = " & gdbcConnector.Str2SQL(.Email)
                sSQL &= ", [Fax] = " & gdbcConnector.Str2SQL(.Fax)
                sSQL &= ", [Active] = " & CStr(.Active)
                sSQL &= ", [LastUpdatedDateTime] = getdate() "
                sSQL &= ", [MobilePhone] = " & gdbcConnector.Str2SQL(.MobilePhone)
                sSQL &= ", [Name] = " & gdbcConnector.Str2SQL(.Name)
                sSQL &= ", [Notes] = " & gdbcConnector.Str2SQL(.Notes)
                sSQL &= ", [Password] = " & gdbcConnector.Str2SQL(.Password)
                sSQL &= ", [Phone1] = " & gdbcConnector.Str2SQL(.Phone1)
                sSQL &= ", [Phone2] = " & gdbcConnector.Str2SQL(.Phone2)
                sSQL &= ", [PostCode] = " & gdbcConnector.Str2SQL(.PostCode)
                sSQL &= ", [State] = " & gdbcConnector.Str2SQL(.State)
                sSQL &= ", [Username] = " & gdbcConnector.Str2SQL(.Username)
                sSQL &= ", [Website] = " & gdbcConnector.Str2SQL(.Website)
                sSQL &= ", [DefaultWarehouseID] = " & .DefaultWarehouseID
                sSQL &= ", [DefaultBranchID] = " & .DefaultBranchID
                sSQL &= ", [DefaultDepotID] = " & .DefaultDepotID
                sSQL &= ", [AuthorisationLevelID] = " & .AuthorisationLevelID
                sSQL &= ", [PDAUserFlag] = " & CStr(.PDAUserFlag)
                sSQL &= ", [SecurityLevelID] = " & .SecurityLevelID
                sSQL &= ", [DefaultLanguageID] = " & .DefaultLanguageID
                sSQL &= ", [DefaultWorkCentreID] = " & .DefaultWorkCentreID
                sSQL &= ", [DriverID] = " & .DriverID
                ' A blank PasswordHash leaves the stored hash unchanged. Any other value replaces
                ' it.
                If .PasswordHash <> "" Then sSQL &= ", [PasswordHash] = " & gdbcConnector.Str2SQL(.PasswordHash)
                sSQL &= ", [RestrictWarehouses] = " & CStr(.RestrictWarehouses)
                ' The blank lines separate the UPDATE from the group statements that follow in the
                ' same batch.
                sSQL &= " WHERE [ID] = " & CStr(.ID) & vbCrLf & vbCrLf

                ' The delete for this user's ID runs before the inserts built below, within the
                ' same ExecTransaction call, so the stored group rows end up as the UserGroupID
                ' entries from index 1.
                sSQL &= Mod_User_UserGroup.GetSQL_Delete_User_UserGroup(0, .ID, 0)
            End With

            typTransaction = Nothing

            ' Like Insert_User, element 0 of UserGroupID is skipped; a Nothing array throws and
            ' goes to the Catch.
            For iCount = 1 To UBound(typUser.UserGroupID)
                typTransaction.UserGroupID = typUser.UserGroupID(iCount)
                typTransaction.UserID = typUser.ID
                sSQL &= Mod_User_UserGroup.GetSQL_Insert_User_UserGroup(typTransaction)
            Next

            If gdbcConnector.BeginTransaction = False Then Update_User = False : Exit Function

            ' The UPDATE, the delete and every group insert are sent together as one
            ' ExecTransaction call.
            bolOK = gdbcConnector.ExecTransaction(sSQL)

            If bolOK Then bolOK = clsUserCategory.SaveUserCategory(typUser)
            If bolOK Then bolOK = clsUserWarehouse.SaveUserWarehouse(typUser, gtypConnection)
            If bolOK = True Then bolOK = gdbcConnector.CommitTransaction

            If bolOK = False Then
                gdbcConnector.RollbackTransaction()
                ' One report covers every failure: the batch, either save, or the commit.
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                Update_User = False : Exit Function
            End If

            Update_User = bolOK

            Exit Function
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Update_User = False
            Exit Function
        End Try
    End Function



    ''' <summary>
    ''' Loads the first row that GetUserDetail returns for searchOption into a new cls_User. Both a
    ''' found row and an empty result return Tfet_True, so callers must look at typUser's fields to
    ''' tell them apart. A blank SearchKey runs no query and leaves the return value at the enum's
    ''' default. searchOption is passed ByRef but is only read.
    ''' </summary>
    Public Shared Function LoadUserDetail(ByRef typUser As cls_User, _
                                                ByRef searchOption As cls_SearchUser_OptionTypes) As TrueFalseErrorType

        '************************************************************************************************
        '   Routine:            LoadUserDetail
        '   Description:        Loads the details of a User
        '   Parameters:         typUser: Receives the User data
        '                       searchOption: The search criteria
        '   Returns:            TrueFalseErrorType.Tfet_True, or TrueFalseErrorType.Error if there's an error
        '************************************************************************************************


        Try

            ' typUser is replaced before any query runs, so on error, empty result or blank key
            ' the caller gets a blank object rather than its previous one.
            typUser = New cls_User

            Dim dts As DataSet

            With searchOption

                ' Without this guard, a blank key would reach GetUserDetail, where a Code search
                ' matches every username.
                If searchOption.SearchKey <> "" Then

                    dts = GetUserDetail(searchOption)

                    Select Case gdbcConnector.DatasetIsEmpty(dts)
                        Case TrueFalseErrorType.Error
                            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                            LoadUserDetail = TrueFalseErrorType.Error
                            Exit Function

                        Case TrueFalseErrorType.Tfet_False

                            ' CountryCode, CountryDescription and the level codes and descriptions
                            ' exist only in GetUserDetail's join, which is why this routine cannot
                            ' use GetSQL_User. AuthorisationCode is not selected there, so
                            ' typUser.AuthorisationCode keeps its default.
                            With dts.Tables("Table").Rows(0)

                                typUser.Address = .Item("Address").ToString
                                typUser.City = .Item("City").ToString
                                typUser.CountryID = .Item("CountryID")
                                typUser.CountryCode = .Item("CountryCode").ToString
                                typUser.CountryDescription = .Item("CountryDescription").ToString
                                If Not IsDBNull(.Item("CreatedDateTime")) Then typUser.CreatedDateTime = .Item("CreatedDateTime")
                                typUser.Email = .Item("Email").ToString
                                typUser.Fax = .Item("Fax").ToString
                                typUser.ID = .Item("ID")
                                typUser.Active = .Item("Active")
                                If Not IsDBNull(.Item("LastUpdatedDateTime")) Then typUser.LastUpdatedDateTime = .Item("LastUpdatedDateTime")
                                typUser.MobilePhone = .Item("MobilePhone").ToString
                                typUser.Name = .Item("Name").ToString
                                typUser.Notes = .Item("Notes").ToString
                                typUser.Password = .Item("Password").ToString
                                typUser.Phone1 = .Item("Phone1").ToString
                                typUser.Phone2 = .Item("Phone2").ToString
                                typUser.PostCode = .Item("PostCode").ToString
                                typUser.State = .Item("State").ToString
                                typUser.Website = .Item("Website").ToString
                                typUser.Username = .Item("Username").ToString
                                typUser.DefaultWarehouseID = .Item("DefaultWarehouseID")
                                typUser.DefaultBranchID = .Item("DefaultBranchID")
                                typUser.DefaultDepotID = .Item("DefaultDepotID")
                                typUser.AuthorisationLevelID = .Item("AuthorisationLevelID")
                                typUser.AuthorisationLevelCode = .Item("AuthorisationLevelCode").ToString
                                typUser.AuthorisationLevelDescription = .Item("AuthorisationLevelDescription").ToString
                                typUser.PDAUserFlag = .Item("PDAUserFlag")
                                typUser.SecurityLevelID = .Item("SecurityLevelID")
                                typUser.SecurityLevelCode = .Item("SecurityLevelCode").ToString
                                typUser.SecurityLevelDescription = .Item("SecurityLevelDescription").ToString
                                typUser.DefaultLanguageID = .Item("DefaultLanguageID")
                                typUser.DefaultWorkCentreID = .Item("DefaultWorkCentreID")
                                typUser.DriverID = .Item("DriverID")
                                typUser.PasswordHash = .Item("PasswordHash").ToString
                                typUser.RestrictWarehouses = .Item("RestrictWarehouses")
                                typUser._OrigUsername = typUser.Username

                            End With

                            LoadUserDetail = TrueFalseErrorType.Tfet_True
                            Exit Function

                        ' Tfet_True means no row matched; typUser stays blank.
                        Case TrueFalseErrorType.Tfet_True
                            LoadUserDetail = TrueFalseErrorType.Tfet_True
                            Exit Function
                    End Select

                End If

            End With

            ' Reached only when SearchKey was blank, because every case of the Select above exits
            ' the function.
            dts = Nothing

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            LoadUserDetail = TrueFalseErrorType.Error

        End Try

        Exit Function

    End Function


    ''' <summary>
    ''' Returns every column of the matching User rows. sCondition is appended verbatim and must
    ''' begin with WHERE or be empty. If an exception occurs, the result is Nothing.
    ''' </summary>
    Public Shared Function Search_User(Optional ByVal sCondition As String = "") As DataSet

        '************************************************************************************************
        '   Routine:            Search_User
        '   Description:        Searches the User table
        '   Parameters:         sCondition: A string containing the search criteria
        '   Returns:            A dataset containing the User
        '************************************************************************************************

        Try

            Dim sSQL As String = " SELECT * FROM [User] "
            sSQL &= sCondition

            Search_User = gdbcConnector.GetDataSet(sSQL)
            Exit Function


        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Search_User = Nothing
            Exit Function


        End Try

    End Function

    ' ************************************************************************************************************
    ' iGetDetails interface Routines
    ' ************************************************************************************************************
    ' The interface contains one function: GetDetails
    ' 
    Public Function GetUserInitialiseDataset() As DataSet

        ' Builds an empty dataset with one table named "Table", string columns for the text
        ' fields, a Boolean Active and a Long ID. No rows are added.
        Dim dtsDataset As New DataSet

        dtsDataset.Tables.Add(New DataTable("Table"))

        With dtsDataset.Tables(0).Columns
            .Add(New DataColumn("Username", GetType(String)))
            .Add(New DataColumn("Name", GetType(String)))
            .Add(New DataColumn("Address", GetType(String)))
            .Add(New DataColumn("City", GetType(String)))
            .Add(New DataColumn("State", GetType(String)))
            .Add(New DataColumn("CountryName", GetType(String)))
            .Add(New DataColumn("Phone1", GetType(String)))
            .Add(New DataColumn("MobilePhone", GetType(String)))
            .Add(New DataColumn("Fax", GetType(String)))
            .Add(New DataColumn("Email", GetType(String)))
            .Add(New DataColumn("Website", GetType(String)))
            .Add(New DataColumn("Notes", GetType(String)))
            .Add(New DataColumn("Active", GetType(Boolean)))
            .Add(New DataColumn("ID", GetType(Long)))
        End With

        Return dtsDataset

    End Function


    ''' <summary>
    ''' Builds the detail query for LoadUserDetail and searches. Country, authorisation level and
    ''' security level each come from a Param row joined by ID, overlaid with its Param_ML row for
    ''' the current language when one exists. The WHERE clause depends on SearchType plus an
    ''' optional ActiveOnly filter, and the rows are sorted by name or username. If an exception
    ''' occurs, the result is Nothing.
    ''' </summary>
    Public Shared Function GetUserDetail(ByVal searchOption As cls_SearchUser_OptionTypes) As DataSet

        'Description:       Gets the details of the specified users, based on the specified search option
        '                   Used for Fill Details and Search functions
        '    Parameters:    searchOption
        '    Returns:       A dataset containing the users


        Try

            Dim stSQL As String
            Dim strMain As String

            ' strMain collects the WHERE and ORDER BY text separately, so that WHERE is prefixed
            ' only when at least one condition was added.
            strMain = ""
            '
            stSQL = "SELECT "
            ' vbNewLine only splits the SQL across lines for readability; the query means the same
            ' without it.
            stSQL &= "  U.ID AS [ID] " & vbNewLine
            stSQL &= ", U.Username AS [Username] " & vbNewLine
            stSQL &= ", U.Name AS [Name] " & vbNewLine
            stSQL &= ", U.Password AS [Password] " & vbNewLine
            stSQL &= ", U.Address AS [Address] " & vbNewLine
            stSQL &= ", U.City AS [City] " & vbNewLine
            stSQL &= ", U.State AS [State] " & vbNewLine
            stSQL &= ", U.PostCode AS [PostCode] " & vbNewLine
            stSQL &= ", U.CountryID AS [CountryID] " & vbNewLine

            ' Language specific Country
            stSQL &= ", CASE WHEN CT_ML.ID IS NULL THEN CT.Description ELSE CT_ML.Description END AS [CountryDescription] " & vbNewLine
            ' Falls back to the base Param value when no translation exists. For example, if a
            ' user's CountryID is 7 and Param_ML has no row with ParamID 7 for the current
            ' LanguageID, CT_ML.ID is NULL and CT.Code is returned.
            stSQL &= ", CASE WHEN CT_ML.ID IS NULL THEN CT.Code ELSE CT_ML.Code END AS [CountryCode] " & vbNewLine
            stSQL &= ", U.Phone1 AS [Phone1] " & vbNewLine
            stSQL &= ", U.Phone2 AS [Phone2] " & vbNewLine
            stSQL &= ", U.MobilePhone AS [MobilePhone] " & vbNewLine
            stSQL &= ", U.Fax AS [Fax] " & vbNewLine
            stSQL &= ", U.Email AS [Email] " & vbNewLine
            stSQL &= ", U.Website AS [Website] " & vbNewLine
            stSQL &= ", U.Notes AS [Notes] " & vbNewLine
            stSQL &= ", U.Active AS [Active] " & vbNewLine
            stSQL &= ", U.CreatedDateTime AS [CreatedDateTime] " & vbNewLine
            stSQL &= ", U.LastUpdatedDateTime AS [LastUpdatedDateTime] " & vbNewLine
            stSQL &= ", U.DefaultWarehouseID AS [DefaultWarehouseID] " & vbNewLine
            stSQL &= ", U.DefaultBranchID AS [DefaultBranchID] " & vbNewLine
            stSQL &= ", U.DefaultDepotID AS [DefaultDepotID] " & vbNewLine
            stSQL &= ", U.AuthorisationLevelID AS [AuthorisationLevelID] " & vbNewLine

            ' Language specific Authorisation Level
            stSQL &= ", CASE WHEN AL_ML.ID IS NULL THEN AL.Description ELSE AL_ML.Description END AS [AuthorisationLevelDescription] " & vbNewLine
            stSQL &= ", CASE WHEN AL_ML.ID IS NULL THEN AL.Code ELSE AL_ML.Code END AS [AuthorisationLevelCode] " & vbNewLine


            ' PDAUserFlag, DriverID, PasswordHash and RestrictWarehouses have no alias, so their
            ' source column names become the result names that LoadUserDetail reads.
            stSQL &= ", U.PDAUserFlag " & vbNewLine
            stSQL &= ", U.SecurityLevelID AS [SecurityLevelID] " & vbNewLine


            ' Language specific Security Level
            stSQL &= ", CASE WHEN SL_ML.ID IS NULL THEN SL.Description ELSE SL_ML.Description END AS [SecurityLevelDescription] " & vbNewLine
            stSQL &= ", CASE WHEN SL_ML.ID IS NULL THEN SL.Code ELSE SL_ML.Code END AS [SecurityLevelCode] " & vbNewLine

            stSQL &= ", U.DefaultLanguageID AS [DefaultLanguageID] " & vbNewLine
            stSQL &= ", U.DefaultWorkCentreID AS [DefaultWorkCentreID] " & vbNewLine
            stSQL &= ", U.DriverID " & vbNewLine
            stSQL &= ", U.PasswordHash " & vbNewLine
            stSQL &= ", U.RestrictWarehouses " & vbNewLine
            ' The User table is aliased as U; each Param join below gets its own alias pair so the
            ' same tables can be joined three times.
            stSQL &= " FROM [User] AS [U] " & vbNewLine
            ' Language specific Country
            stSQL &= " LEFT JOIN " & vbCrLf & " ( " & vbCrLf
            ' The bracketed inner LEFT JOIN pairs each Param row with its translation for the
            ' current language. The outer LEFT JOIN keeps users whose CountryID matches no Param
            ' row, and their country code and description come back NULL.
            stSQL &= "   [Param] AS [CT] LEFT JOIN [Param_ML] AS [CT_ML] " & vbCrLf
            ' The language ID is read from glngLanguage each time the query is built, so the
            ' results follow whatever language is current at that moment.
            stSQL &= "   ON ( CT.ID = CT_ML.ParamID AND CT_ML.LanguageID = " & glngLanguage.CurrentLanguageID & ") " & vbCrLf
            stSQL &= " ) " & vbCrLf
            stSQL &= " ON U.CountryID = CT.ID " & vbCrLf

            ' Language specific Authorisation Level
            stSQL &= " LEFT JOIN " & vbCrLf & " ( " & vbCrLf
            ' Same pattern as the country join, this time keyed on AuthorisationLevelID.
            stSQL &= "   [Param] AS [AL] LEFT JOIN [Param_ML] AS [AL_ML] " & vbCrLf
            stSQL &= "   ON ( AL.ID = AL_ML.ParamID AND AL_ML.LanguageID = " & glngLanguage.CurrentLanguageID & ") " & vbCrLf
            stSQL &= " ) " & vbCrLf
            stSQL &= " ON U.AuthorisationLevelID = AL.ID " & vbCrLf

            ' Language specific Security Level
            stSQL &= " LEFT JOIN " & vbCrLf & " ( " & vbCrLf
            ' Same pattern again, keyed on SecurityLevelID.
            stSQL &= "   [Param] AS [SL] LEFT JOIN [Param_ML] AS [SL_ML] " & vbCrLf
            stSQL &= "   ON ( SL.ID = SL_ML.ParamID AND SL_ML.LanguageID = " & glngLanguage.CurrentLanguageID & ") " & vbCrLf
            stSQL &= " ) " & vbCrLf
            stSQL &= " ON U.SecurityLevelID = SL.ID " & vbCrLf

            With searchOption
                ' Any SearchType not listed here adds no condition, so only ActiveOnly can then
                ' narrow the rows.
                Select Case .SearchType

                    Case SearchUser_Types.Address
                        strMain &= " ( "
                        ' The Address search matches the key against Address, City or State. The
                        ' surrounding parentheses keep the ORs together, so that an ActiveOnly AND
                        ' applies to the whole group.
                        strMain &= gdbcConnector.GenerateSearchLikeSQL("U.[Address]", .SearchKey) & vbNewLine
                        strMain &= " OR "
                        strMain &= gdbcConnector.GenerateSearchLikeSQL("U.[City]", .SearchKey) & vbNewLine
                        strMain &= " OR "
                        strMain &= gdbcConnector.GenerateSearchLikeSQL("U.[State]", .SearchKey) & vbNewLine
                        strMain &= " ) "

                    Case SearchUser_Types.Code
                        strMain &= " ( "
                        ' Prefix match on username. For example, key "ab" gives U.[Username] LIKE
                        ' 'ab%', and a blank key gives '%', which matches every user.
                        strMain &= "U.[Username] LIKE " & gdbcConnector.Str2SQL(.SearchKey & "%") & vbNewLine
                        strMain &= " ) "

                    Case SearchUser_Types.Name

                        strMain &= gdbcConnector.GenerateSearchLikeSQL("U.[Name]", .SearchKey) & vbNewLine



                    Case SearchUser_Types.ID

                        ' Val reads only the leading number. For example, "12abc" gives U.ID = 12,
                        ' while a key with no leading digits gives U.ID = 0.
                        strMain &= "U.ID = " & CStr(Val(.SearchKey))

                End Select


                ' ActiveOnly is joined to any type condition with AND, or stands alone when the
                ' type added nothing.
                If .ActiveOnly = True Then

                    If strMain.Trim() <> "" Then
                        strMain &= " AND "
                    End If

                    ' Active is compared to the integer value of Tfet_True.
                    strMain &= " U.Active = " & CInt(TrueFalseErrorType.Tfet_True) & " " & vbNewLine


                End If

                ' Without any condition the query returns the whole table, still sorted.
                If strMain.Trim() <> "" Then
                    strMain = " WHERE " & strMain
                End If

                ' An ORDER BY is always appended; every sort choice other than Name sorts by
                ' Username.
                Select Case .SortBy
                    Case SearchUser_OrderByTypes.Name
                        strMain &= " ORDER BY U.Name "

                    Case Else
                        strMain &= " ORDER BY U.Username "
                End Select

            End With


            GetUserDetail = gdbcConnector.GetDataSet(stSQL & strMain)

            Exit Function

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            GetUserDetail = Nothing
            Exit Function


        End Try

    End Function

    ''' <summary>
    ''' Encrypts the code and writes it to AuthorisationCode for one user, as a single statement
    ''' outside any transaction. Returns False without touching the database if the code is blank or
    ''' encryption fails, and False if the update fails.
    ''' </summary>
    Public Shared Function UpdateAuthorisation(ByVal lUserID As Long, _
                                                    ByVal sAuthorisation As String) As Boolean

        '************************************************************************************************
        '   Routine:            UpdateAuthorisation
        '   Description:        Puts the encrypted authorisation into the database.
        '   Parameters:         lUserID: The ID of the user who's authorisation is being changed
        '                       sAuthorisation:  The new authorisation code (unencrypted)
        '   Returns:            True if the new code was set, False otherwise.
        '************************************************************************************************
        Dim sSQL As String
        Dim bOK As Boolean
        Dim sEnc As String
        Try

            If sAuthorisation = "" Then
                ' This check shows a plain MessageBox, not a gchlHandler message like the rest of
                ' the class.
                MessageBox.Show("Authorisation code cannot be updated to be blank.")
                UpdateAuthorisation = False
                Exit Function
            End If

            ' Encrypt receives the copy in sEnc, and sEnc is what gets written; the parameter
            ' sAuthorisation itself is left as it was.
            sEnc = sAuthorisation
            If gcmlEncryption.Encrypt(sEnc) = False Then
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gcmlEncryption.GetErrorMessage, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                UpdateAuthorisation = False
                Exit Function
            End If

            sSQL = " UPDATE [User] SET AuthorisationCode = " & gdbcConnector.Str2SQL(sEnc)
            sSQL &= " WHERE ID = " & CStr(lUserID)

            ' ExecSQL runs the update directly rather than through BeginTransaction and
            ' ExecTransaction as Insert_User and Update_User do.
            bOK = gdbcConnector.ExecSQL(sSQL)

            If bOK = False Then
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                UpdateAuthorisation = False
                Exit Function
            End If

            UpdateAuthorisation = True
            Exit Function

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            UpdateAuthorisation = False
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Returns the decrypted AuthorisationCode for one user. It returns "" when the user has no
    ''' row, when the stored code is null or empty, when the query fails, when decryption fails, or
    ''' when an exception occurs, so "" alone does not tell these cases apart.
    ''' </summary>
    Public Shared Function GetUserAuthorisation(ByVal lUserID As Long) As String

        '************************************************************************************************
        '   Routine:            GetUserAuthorisation
        '   Description:        Reads the authorisation for a given user.
        '   Parameters:         lUserID: The ID of the user
        '   Returns:            The unencrypted code.
        '************************************************************************************************
        Dim sSQL As String
        Dim dts As DataSet
        GetUserAuthorisation = ""
        Try
            sSQL = "SELECT AuthorisationCode " & _
                        " FROM [User]" & _
                        " WHERE ID = " & CStr(lUserID)

            dts = gdbcConnector.GetDataSet(sSQL)

            ' There is no Tfet_True branch, so a user ID with no row simply returns "".
            Select Case gdbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)

                Case TrueFalseErrorType.Tfet_False
                    ' Successful

                    ' Return "" if no authorisation code has been set.
                    GetUserAuthorisation = dts.Tables(0).Rows(0).Item("AuthorisationCode").ToString

                    ' Empty codes are returned as "" without being passed to Decrypt.
                    If GetUserAuthorisation <> "" Then
                        ' Decrypt is handed the return value itself. If it fails, the value is
                        ' reset to "" so the stored text is not returned.
                        If gcmlEncryption.Decrypt(GetUserAuthorisation) = False Then
                            GetUserAuthorisation = ""
                            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gcmlEncryption.GetErrorMessage, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                        End If
                    End If
            End Select

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try
    End Function


    ''' <summary>
    ''' Returns a user's AuthorisationLevelID using the connector and handler in typConnection
    ''' instead of the globals, so it runs on whatever connection the caller supplies. It returns 0
    ''' when there is no row, on a query error, or on an exception.
    ''' </summary>
    Public Shared Function GetAuthorisationLevelID(ByVal lUserID As Long, _
                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long

        '************************************************************************************************
        '   Routine:            GetAuthorisationLevelID()
        '   Description:        Gets the ID of the AuthorisationLevel for the given User
        '   Parameters:         lUserID        
        '   Returns:            lAuthorisationLevelID
        '************************************************************************************************

        Try

            GetAuthorisationLevelID = 0

            ' lUserID is concatenated directly, so the clause is, for example, WHERE [ID] = 15.
            Dim sSQL As String = "SELECT [AuthorisationLevelID] FROM [User] WHERE [ID] = " & lUserID

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Tfet_False
                    ' ToString followed by Val turns a null column into 0 rather than throwing; a
                    ' stored "15" comes back as 15.
                    GetAuthorisationLevelID = Val(dtsDataset.Tables(0).Rows.Item(0).Item("AuthorisationLevelID").ToString)

                Case TrueFalseErrorType.Error
                    '  Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            '  Error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Function

#Region "Get User Details - Used in AdvancedTextBox"
    ''' <summary>
    ''' Resolves one user for an AdvancedTextBox. It matches by ID on lID, exactly by username on
    ''' sCode, or exactly by name on sDescription, depending on eSearch. Returns True only when
    ''' exactly one row matches, and then rewrites lID, sCode and sDescription from that row.
    ''' Database errors and exceptions are reported through the global gchlHandler and return False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Dim stSQL As String

        Try

            Dim dtsDataset As DataSet


            stSQL = ""
            stSQL &= " SELECT "
            stSQL &= "  [User].[ID] "
            stSQL &= ", [User].[UserName] "
            stSQL &= ", [User].[Name] "
            stSQL &= " FROM [User] "
            ' An ID search skips the permission filter below, so it can resolve any user, whatever
            ' their CountryID.
            If eSearch = eSearchField.ID Then
                stSQL &= " WHERE [User].[ID] = " & CStr(lID)
            Else
                stSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        ' An exact match, unlike the LIKE prefix match that GetUserDetail uses for
                        ' a Code search.
                        stSQL &= " [UserName] = " & gdbcConnector.Str2SQL(sCode)
                    Case eSearchField.Name
                        stSQL &= " [Name] = " & gdbcConnector.Str2SQL(sDescription)

                End Select
                'Restricts users to view only the Branch's users.
                'But Admin will be able to see all users, not only the Branch's users
                If Not gchlHandler.SecurityObject.Permission("ShowAllUsers") Then
                    'Don't show hidden branch users ie with CountryID -1/-4/-5/-7..
                    stSQL &= " AND CountryID > 0 "
                End If
            End If
            ' The query runs on the global gdbcConnector.
            dtsDataset = gdbcConnector.GetDataSet(stSQL)
            Select Case gdbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                    GetDetails = False
                    Exit Function

                ' Tfet_True means no row matched.
                Case TrueFalseErrorType.Tfet_True
                    ' No records returned
                    GetDetails = False
                    Exit Function

                Case TrueFalseErrorType.Tfet_False
                    ' Success !
                    'Return false if there is more than one record, if search is not exact ie on main control
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        ' Several matches count as failure, so the control never fills in an
                        ' arbitrary one of them.
                        GetDetails = False
                        Exit Function
                    End If

                    ' The three ByRef values are overwritten from the single row. For example, an
                    ' ID search for 12 fills in that user's username and name, and a Code search
                    ' also returns the ID.
                    sCode = dtsDataset.Tables(0).Rows(0)("UserName").ToString
                    sDescription = dtsDataset.Tables(0).Rows(0)("Name").ToString
                    ' CLng converts the row's ID, which is stored as an Object, to the Long the
                    ' caller expects.
                    lID = CLng(dtsDataset.Tables(0).Rows(0)("ID"))
                    ' Success
                    GetDetails = True
                    Exit Function

            End Select


        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            GetDetails = False
            Exit Function

        End Try

    End Function

    ''' <summary>
    ''' Builds a WHERE clause on the ID and hands it to the String overload. If no user has that ID,
    ''' the result is a blank cls_User.
    ''' </summary>
    Public Shared Function GetUser(ByVal lUserID As Long) As cls_User

        ' This object is replaced by the overload's result and is returned as it stands only if
        ' that call throws.
        Dim typUser As New cls_User

        Try

            ' Passing a String here selects the other overload, so this is not a recursive call.
            typUser = GetUser(" WHERE [ID] = " & CStr(lUserID))
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

        Return typUser
    End Function

    ''' <summary>
    ''' Runs GetSQL_User with sSearchClause, which must begin with WHERE or be empty, and fills a
    ''' cls_User from the first row only. An empty clause gives whichever row the server returns
    ''' first.
    ''' </summary>
    Public Shared Function GetUser(ByVal sSearchClause As String) As cls_User

        Dim typUser As New cls_User

        Try

            Dim sSQL As String = GetSQL_User(sSearchClause)
            Dim dtsDataset As DataSet = gdbcConnector.GetDataSet(sSQL)
            ' Populate_User reads row 0, so when the clause matches several users the rest are
            ' ignored.
            typUser = Populate_User(dtsDataset)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

        Return typUser
    End Function

#End Region

End Class
