' Maps web user records between the WebUser table and cls_WebUser objects by building SQL text and
' running it through the connection's dbcConnector. Reads go through GetSQL_WebUser, then
' Populate_WebUser, and GetWebUser then loads the user's emails, consignment fields and debtor
' links. Writes build one SQL batch from the user row plus the Save* helpers for child rows, and
' run it inside a single transaction that is committed or rolled back as a whole. Errors are
' reported through chlHandler instead of being thrown. SQL builders that fail return an EXEC
' LogCriticalError statement, so the batch logs the failure rather than running partial SQL.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary.IHandler
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Shared members do the loading and saving; the instance GetDetails serves the iGetDetails lookup
''' used by a text box to resolve a single user by ID or user name.
''' </summary>
Public Class clsWebUser
  Implements AdvancedTextBox.iGetDetails

  ''' <summary>
  ''' Fills a cls_WebUser from row lRow of the first table. If the dataset is empty or an error
  ''' occurs, the caller gets the default new cls_WebUser, so check its ID before trusting the
  ''' fields. Child collections are not loaded here; GetWebUser does that.
  ''' </summary>
  Public Shared Function Populate_WebUser(dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_WebUser
    Dim typRecord As New cls_WebUser

    Try
      ' DatasetIsEmpty returns a three-way result: False means there is data, True means there are
      ' no rows, and Error means the query failed. The True case falls through, leaving typRecord
      ' blank.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

        Case TrueFalseErrorType.False
          With dtsDataset.Tables(0).Rows(lRow)
            typRecord.ID = .Item("ID")
            typRecord.UserName = .Item("UserName").ToString
            typRecord.Password = .Item("Password").ToString
            typRecord.DisplayName = .Item("DisplayName").ToString
            typRecord.DebtorID = .Item("DebtorID")
            typRecord.Active = .Item("Active")
            typRecord.HidePricing = .Item("HidePricing")
            typRecord.ViewUserOwnConsignment = .Item("ViewUserOwnConsignment")
            ' LastUpdated is the only column checked for DBNull; every other column is assigned
            ' directly from its Item.
            If IsDBNull(.Item("LastUpdated")) = False Then typRecord.LastUpdated = .Item("LastUpdated")
            typRecord.ConsignPrefixID = .Item("ConsignPrefixID")
            typRecord.ReadOnlyWMS = .Item("ReadOnlyWMS")
            typRecord.ReadOnlyTMS = .Item("ReadOnlyTMS")
            typRecord.ReadOnlyIMS = .Item("ReadOnlyIMS")
            typRecord.AllowAddressEdit = .Item("AllowAddressEdit")
            typRecord.FunctionGroupID = .Item("FunctionGroupID")
            typRecord.FailedLoginAttempts = .Item("FailedLoginAttempts")
            ' The property name and the column name differ: ShowOnlyLinkedReceivers is read from
            ' ShowOnlyLinkedReceiversFlag.
            typRecord.ShowOnlyLinkedReceivers = .Item("ShowOnlyLinkedReceiversFlag")
            typRecord.ShowChildRecords = .Item("ShowChildRecords")
            typRecord.LockWarehouse = .Item("LockWarehouse")
            typRecord.SenderReceiverID = .Item("SenderReceiverID")
            typRecord.PasswordResetRequired = .Item("PasswordResetRequired")
            typRecord.TwoFactorSecret = .Item("TwoFactorSecret").ToString
            typRecord.TwoFactorEnabled = .Item("TwoFactorEnabled")
            typRecord.ByPassMFA = .Item("ByPassMFA")
          End With

        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typRecord
  End Function


  ''' <summary>
  ''' Saves an existing user by joining the email, debtor, user-row and consignment-field SQL into
  ''' one batch. All of it succeeds or all of it is rolled back. Returns True only after the commit
  ''' succeeds.
  ''' </summary>
  Public Shared Function UpdateWebUser(ByVal typWebUser As cls_WebUser, typConnection As IConnectionVars) As Boolean
    Dim sSQL As String = ""
    Dim bResult As Boolean = False

    Try
      sSQL = ""
      ' The transaction is opened before the helpers run, so any SQL they return becomes part of
      ' the same unit of work.
      typConnection.dbcConnector.BeginTransaction()

      sSQL = SaveEmails(typWebUser, typConnection) & vbNewLine

      sSQL &= SaveWebUserDebtors(typWebUser, typConnection) & vbNewLine

      sSQL &= GetSQL_Update_WebUser(typWebUser, typConnection)

      ' This SQL deletes and then re-inserts the consignment fields, so the stored set ends up
      ' matching typWebUser.WebConsignmentField exactly.
      sSQL &= SaveConsignmentField(typWebUser, typConnection) & vbNewLine

      ' If ExecTransaction fails, the commit is skipped. The rollback below then also covers a
      ' commit that itself returned False.
      bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
      If bResult = True Then
        bResult = typConnection.dbcConnector.CommitTransaction
      End If

      If bResult = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bResult
  End Function


  Public Shared Function InsertWebUser(ByVal typWebUser As cls_WebUser, ByVal typConnection As IConnectionVars) As Boolean
    Dim sSQL As String = ""
    Dim bResult As Boolean = False

    Try
      sSQL = ""
      ' Setting ID to 0 makes SaveEmails and SaveConsignmentField take their new-record paths.
      ' Those paths use the @WebUserID placeholder instead of a real ID.
      typWebUser.ID = CLng(0)
      typConnection.dbcConnector.BeginTransaction()

      sSQL = sSQL & "DECLARE @WebUserID as BigInt " & vbNewLine
      sSQL = sSQL & GetSQL_Insert_WebUser(typWebUser, typConnection)
      ' @@IDENTITY is read straight after the INSERT, so every child statement appended below it
      ' can refer to the new row. Any child SQL must stay after this line.
      sSQL = sSQL & "SET @WebUserID = @@IDENTITY " & vbNewLine

      sSQL = sSQL & SaveEmails(typWebUser, typConnection) & vbNewLine
      sSQL = sSQL & SaveWebUserDebtors(typWebUser, typConnection) & vbNewLine

      sSQL = sSQL & SaveConsignmentField(typWebUser, typConnection) & vbNewLine

      bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

      ' The commit is attempted only when the batch ran. On any failure the transaction is rolled
      ' back and the connector's last exception is reported.
      If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction()
      If bResult = True Then
        Return True
      Else
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Return False
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bResult
  End Function

  ''' <summary>
  ''' Returns SQL that replaces the user's consignment fields. If an exception occurs, it returns
  ''' the empty string assigned at the start, not a LogCriticalError statement.
  ''' </summary>
  Public Shared Function SaveConsignmentField(ByVal typWebUser As cls_WebUser, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    SaveConsignmentField = ""

    Try
      sSQL = ""
      ' Comparing a Long with Nothing compares it with 0. Existing fields are therefore deleted
      ' only for a saved user; a new user has none to remove.
      If typWebUser.ID > Nothing Then
        sSQL &= clsWebConsignmentField.GetSQL_Delete_WebConsignmentField(typWebUser.ID, typConnection)
      End If

      For Each item In typWebUser.WebConsignmentField
        ' A saved user's fields get the real ID. For a new user, the _SQL_WebUserID text
        ' "@WebUserID" is set, which the insert batch declares and fills from @@IDENTITY.
        If typWebUser.ID > CLng(0) Then
          item.WebUserID = typWebUser.ID
        Else
          item._SQL_WebUserID = "@WebUserID"
        End If
        sSQL &= clsWebConsignmentField.GetSQL_Insert_WebConsignmentField(item, typConnection)
      Next

      SaveConsignmentField = sSQL

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Builds save SQL for each entry in the Email array and tags every entry as belonging to this
  ''' web user. A Nothing array throws, and the catch turns that into the logging statement.
  ''' </summary>
  Public Shared Function SaveEmails(ByVal typWebUser As cls_WebUser, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Dim lEmailCount As Integer = Nothing

    Try
      For lEmailCount = 0 To typWebUser.Email.Length - 1
        With typWebUser.Email(lEmailCount)
          .ReferenceType = LANTAVIA.Enums.ReferenceType.WebUser
          .ReferenceID = typWebUser.ID
          ._SQL_ReferenceID = "@WebUserID"
          ' For a new user, each email ID is forced to 0. Emails copied from another record are
          ' then saved as new rows instead of updating the originals.
          If typWebUser.ID = 0 Then
            .ID = 0
          End If
        End With

        sSQL &= clsEmail.GetSQL_SaveEmail(typWebUser.Email(lEmailCount), typConnection)
      Next
    Catch ex As Exception
      ' Any SQL collected before the failure is thrown away and replaced, so the batch logs the
      ' error instead of saving only some of the emails.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function

  ''' <summary>
  ''' Copies the user's current ID into each debtor link and appends that link's save SQL. During
  ''' InsertWebUser this ID is the 0 set there.
  ''' </summary>
  Public Shared Function SaveWebUserDebtors(ByVal typWebUser As cls_WebUser, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""

    Try

      For Each WUD In typWebUser.WebUserDebtors
        WUD.WebUserID = typWebUser.ID
        sSQL &= clsWebUserDebtor.GetSQL_SaveWebUserDebtor(WUD, typConnection)
      Next

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function


  ''' <summary>
  ''' Builds the INSERT for the user row only; child rows are added by the Save* helpers. The column
  ''' list and the VALUES list are matched by position, so a column must be added or moved in both
  ''' at the same point.
  ''' </summary>
  Public Shared Function GetSQL_Insert_WebUser(ByVal typWebUser As cls_WebUser, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""

    Try
      With typWebUser
        sSQL = " INSERT INTO [WebUser] "
        sSQL &= " ( "
        sSQL &= "  [UserName] "
        sSQL &= ", [Password] "
        sSQL &= ", [DisplayName] "
        sSQL &= ", [DebtorID] "
        sSQL &= ", [Active] "
        sSQL &= ", [LastUpdated] "
        sSQL &= ", [HidePricing] "
        sSQL &= ", [ViewUserOwnConsignment] "
        sSQL &= ", [ConsignPrefixID] "
        sSQL &= ", [ReadOnlyWMS] "
        sSQL &= ", [ReadOnlyTMS] "
        sSQL &= ", [AllowAddressEdit] "
        sSQL &= ", [FunctionGroupID] "
        sSQL &= ", [FailedLoginAttempts] "
        sSQL &= ", [ShowOnlyLinkedReceiversFlag] "
        sSQL &= ", [ShowChildRecords] "
        sSQL &= ", [ReadOnlyIMS] "
        sSQL &= ", [LockWarehouse] "
        sSQL &= ", [SenderReceiverID] "
        sSQL &= ", [PasswordResetRequired] "
        sSQL &= ", [TwoFactorSecret] "
        sSQL &= ", [TwoFactorEnabled] "
        sSQL &= ", [ByPassMFA] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        ' Str2SQL formats text values for the statement. Numeric IDs such as DebtorID are appended
        ' as they are, so 12 becomes ", 12".
        sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.UserName)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Password)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DisplayName)
        sSQL &= ", " & (.DebtorID)
        ' CInt turns a VB Boolean into -1 for True and 0 for False. That number is what the SQL
        ' receives for every flag column.
        sSQL &= ", " & CInt(.Active)
        ' LastUpdated is always set from the database server clock; any LastUpdated value on the
        ' object is ignored.
        sSQL &= ", getdate() "
        sSQL &= ", " & CInt(.HidePricing)
        sSQL &= ", " & CInt(.ViewUserOwnConsignment)
        sSQL &= ", " & .ConsignPrefixID
        sSQL &= ", " & CInt(.ReadOnlyWMS)
        sSQL &= ", " & CInt(.ReadOnlyTMS)
        sSQL &= ", " & CInt(.AllowAddressEdit)
        sSQL &= ", " & .FunctionGroupID
        sSQL &= ", " & .FailedLoginAttempts
        sSQL &= ", " & CInt(.ShowOnlyLinkedReceivers)
        sSQL &= ", " & CInt(.ShowChildRecords)
        sSQL &= ", " & CInt(.ReadOnlyIMS)
        sSQL &= ", " & CInt(.LockWarehouse)
        sSQL &= ", " & .SenderReceiverID
        sSQL &= ", " & CInt(.PasswordResetRequired)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TwoFactorSecret)
        sSQL &= ", " & CInt(.TwoFactorEnabled)
        sSQL &= ", " & CInt(.ByPassMFA)
        sSQL &= " ) "

      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function


  ''' <summary>
  ''' Builds the UPDATE for the user row, matched on .ID. The text has no trailing newline, so the
  ''' caller's next fragment decides the separator.
  ''' </summary>
  Public Shared Function GetSQL_Update_WebUser(ByVal typWebUser As cls_WebUser, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""

    Try
      With typWebUser
        sSQL = " UPDATE [WebUser] "
        sSQL &= " SET "
        ' UserName is written first and has no leading comma, so the optional Password assignment
        ' below can always start with ", ".
        sSQL &= "  [UserName] = " & typConnection.dbcConnector.Str2SQL(.UserName)
        ' An empty Password leaves the stored password unchanged. The user row can be saved from a
        ' form where the password was not re-entered.
        If .Password <> "" Then
          sSQL &= ", [Password] = " & typConnection.dbcConnector.Str2SQL(.Password)
        End If
        sSQL &= ", [DisplayName] = " & typConnection.dbcConnector.Str2SQL(.DisplayName)
        sSQL &= ", [DebtorID] = " & (.DebtorID)
        sSQL &= ", [Active] = " & CInt(.Active)
        sSQL &= ", [HidePricing] = " & CInt(.HidePricing)
        sSQL &= ", [ViewUserOwnConsignment] = " & CInt(.ViewUserOwnConsignment)
        sSQL &= ", [LastUpdated] = getdate() "
        sSQL &= ", [ConsignPrefixID] = " & .ConsignPrefixID
        sSQL &= ", [ReadOnlyWMS] = " & CInt(.ReadOnlyWMS)
        sSQL &= ", [ReadOnlyTMS] = " & CInt(.ReadOnlyTMS)
        sSQL &= ", [AllowAddressEdit] = " & CInt(.AllowAddressEdit)
        sSQL &= ", [FunctionGroupID] = " & .FunctionGroupID
        sSQL &= ", [FailedLoginAttempts] = " & .FailedLoginAttempts
        sSQL &= ", [ShowOnlyLinkedReceiversFlag] = " & CInt(.ShowOnlyLinkedReceivers)
        sSQL &= ", [ShowChildRecords] = " & CInt(.ShowChildRecords)
        sSQL &= ", [ReadOnlyIMS] = " & CInt(.ReadOnlyIMS)
        sSQL &= ", [LockWarehouse] = " & CInt(.LockWarehouse)
        sSQL &= ", [SenderReceiverID] = " & .SenderReceiverID
        sSQL &= ", [PasswordResetRequired] = " & CInt(.PasswordResetRequired)
        sSQL &= ", [TwoFactorSecret] = " & typConnection.dbcConnector.Str2SQL(.TwoFactorSecret)
        sSQL &= ", [TwoFactorEnabled] = " & CInt(.TwoFactorEnabled)
        sSQL &= ", [ByPassMFA] = " & CInt(.ByPassMFA)
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        sSQL &= .ID
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function


  ''' <summary>
  ''' Returns the SELECT for every column that Populate_WebUser reads. sCondition is appended
  ''' exactly as given, so it must include its own leading space and WHERE, for example " WHERE [ID]
  ''' = 5".
  ''' </summary>
  Public Shared Function GetSQL_WebUser(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""

    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [UserName] "
      sSQL &= ", [Password] "
      sSQL &= ", [DisplayName] "
      sSQL &= ", [DebtorID] "
      sSQL &= ", [LastUpdated] "
      sSQL &= ", [ConsignPrefixID] "
      sSQL &= ", [Active] "
      sSQL &= ", [HidePricing] "
      sSQL &= ", [ViewUserOwnConsignment] "
      sSQL &= ", [ReadOnlyWMS] "
      sSQL &= ", [ReadOnlyTMS] "
      sSQL &= ", [AllowAddressEdit] "
      sSQL &= ", [FunctionGroupID] "
      sSQL &= ", [FailedLoginAttempts] "
      sSQL &= ", [ShowOnlyLinkedReceiversFlag] "
      sSQL &= ", [ShowChildRecords] "
      sSQL &= ", [ReadOnlyIMS] "
      sSQL &= ", [LockWarehouse] "
      sSQL &= ", [SenderReceiverID] "
      sSQL &= ", [PasswordResetRequired] "
      sSQL &= ", [TwoFactorSecret] "
      sSQL &= ", [TwoFactorEnabled] "
      sSQL &= ", [ByPassMFA] "
      sSQL &= " FROM [WebUser] "
      sSQL &= sCondition

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function


  ''' <summary>
  ''' Wraps the ID in a WHERE clause; for 42 that is " WHERE [ID] = 42". It then loads the user
  ''' through the string overload.
  ''' </summary>
  Public Shared Function GetWebUser(ByVal lWebUserID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_WebUser
    Dim typRecord As New cls_WebUser

    Try
      typRecord = GetWebUser(" WHERE [ID] = " & lWebUserID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typRecord
  End Function


  ''' <summary>
  ''' Loads the first matching user and then its emails, consignment fields and debtor links by that
  ''' user's ID. If nothing matches, an empty cls_WebUser comes back with no child collections
  ''' loaded.
  ''' </summary>
  Public Shared Function GetWebUser(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_WebUser
    Dim typRecord As New cls_WebUser
    Dim sSQL As String = ""
    Dim dtsDataset As DataSet

    Try
      sSQL = ""

      sSQL = GetSQL_WebUser(typConnection, sSearchClause)

      dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

        Case TrueFalseErrorType.False

          ' Only row 0 is used, so a search clause that matches several users quietly returns the
          ' first one in whatever order the database returns them.
          typRecord = Populate_WebUser(dtsDataset, typConnection, 0)

          With typRecord
            .Email = clsEmail.Populate_Email(typConnection, LANTAVIA.Enums.ReferenceType.WebUser, .ID)
            .WebConsignmentField = clsWebConsignmentField.GetWebConsignmentFields(.ID, typConnection)
            '  Get Web User Debtors
            .WebUserDebtors = clsWebUserDebtor.GetWebUserDebtorList($"WHERE WebUserID = {.ID}", typConnection)
          End With

        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typRecord
  End Function

  ''' <summary>
  ''' Sets the failed-login count of one user, chosen by record ID, back to 0. The statement runs on
  ''' its own, outside any transaction opened by the save methods.
  ''' </summary>
  Public Shared Sub ResetFailedLoginAttempts(ByVal typWebUser As cls_WebUser, typConnection As IConnectionVars)
    Dim sSQL As String = ""

    Try
      sSQL = " UPDATE WebUser SET FailedLoginAttempts = 0"
      sSQL &= " WHERE ID = " & typWebUser.ID
      typConnection.dbcConnector.ExecSQL(sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

  ''' <summary>
  ''' Same reset as above, but matched on user name. It is a private instance member, so shared code
  ''' in this class cannot call it without an instance.
  ''' </summary>
  Private Sub ResetFailedLoginAttempts(ByVal sUsername As String, ByVal typConnection As IConnectionVars)
    Dim sSQL As String = ""

    Try
      sSQL = " UPDATE WebUser SET FailedLoginAttempts = 0"
      sSQL &= " WHERE UserName = " & typConnection.dbcConnector.Str2SQL(sUsername)
      typConnection.dbcConnector.ExecSQL(sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' The count is raised inside one UPDATE instead of being read, changed and written back, so
  ''' attempts that run at the same time are each counted. An unknown user name updates no rows and
  ''' raises no error.
  ''' </summary>
  Public Shared Sub IncrementFailedLoginAttempts(ByVal sUsername As String, ByVal typConnection As IConnectionVars)
    Dim sSQL As String = ""

    Try
      sSQL = " UPDATE WebUser SET FailedLoginAttempts = FailedLoginAttempts + 1"
      sSQL &= " WHERE UserName = " & typConnection.dbcConnector.Str2SQL(sUsername)
      typConnection.dbcConnector.ExecSQL(sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub


  ''' <summary>
  ''' Returns True when another user already has sUserName. lExceptID leaves the user being edited
  ''' out of the check, so saving a user under its own name is not a clash; pass 0 when checking a
  ''' new user.
  ''' </summary>
  Public Shared Function IsExist_WebUser(ByVal sUserName As String, lExceptID As Long, typConnection As IConnectionVars) As Boolean
    Dim sSQL As String = ""
    Dim sCondition As String = ""

    Try
      sSQL = ""
      sCondition = " WHERE UserName = " & typConnection.dbcConnector.Str2SQL(sUserName)
      sCondition &= " AND ID <> " & CStr(lExceptID)
      sSQL = GetSQL_WebUser(typConnection, sCondition)

      Dim dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

        Case TrueFalseErrorType.False
          Return True

        Case TrueFalseErrorType.True
          Return False

        ' On a query error, and after a caught exception, nothing is returned explicitly, so the
        ' function ends with the Boolean default of False.
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Resolves one user for the lookup box and writes the matched ID and user name back through the
  ''' ByRef arguments. sDescription is always cleared. The handler's DatabaseObject is used instead
  ''' of an IConnectionVars connection.
  ''' </summary>
  Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
    Dim sSQL As String = ""

    Try


      sSQL &= " SELECT "
      sSQL &= "  [WebUser].[ID] "
      sSQL &= ", [WebUser].[UserName] "
      sSQL &= " FROM [WebUser] "

      Dim objDataSet As DataSet

      ' A Code search matches on the numeric lID passed in, not on sCode. A Username search
      ' matches on sCode.
      If eSearch = AdvancedTextBox.eSearchField.Code Then
        sSQL &= " WHERE [WebUser].[ID] = " & lID
      Else
        sSQL &= " WHERE "
        Select Case eSearch
          Case AdvancedTextBox.eSearchField.Username
            sSQL &= " [UserName] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
          Case AdvancedTextBox.eSearchField.Description
            ' A Description search returns False straight away, before any query runs.
            Return False
        End Select
      End If

      objDataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

      Select Case chlHandler.DatabaseObject.DatasetIsEmpty(objDataSet)

        Case TrueFalseErrorType.Error
          chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
          Return False

        Case TrueFalseErrorType.True
          Return False

        Case TrueFalseErrorType.False
          ' More than one matching row counts as no match, so the ByRef values are not overwritten
          ' when the result is ambiguous.
          If objDataSet.Tables(0).Rows.Count > 1 Then
            Return False
          Else
            sCode = objDataSet.Tables(0).Rows(0).Item("UserName").ToString
            sDescription = ""
            lID = objDataSet.Tables(0).Rows(0).Item("ID")
            Return True
          End If

      End Select

    Catch ex As Exception
      chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return False
  End Function


  ''' <summary>
  ''' Clears the PasswordResetRequired flag for the user with this ID as a single statement outside
  ''' any transaction.
  ''' </summary>
  Public Shared Sub ResetPasswordResetRequired(ByVal lID As Long, typConnection As IConnectionVars)
    Dim sSQL As String = ""

    Try
      sSQL = " UPDATE WebUser SET PasswordResetRequired = 0"
      sSQL &= " WHERE ID = " & lID
      typConnection.dbcConnector.ExecSQL(sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

End Class
