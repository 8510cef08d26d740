' Maps rows of the LoyaltyCustomer table to cls_LoyaltyCustomer objects and builds the SQL text
' that reads, inserts, updates, deletes, looks up and activates those rows. Reads go the same way
' each time: GetSQL_LoyaltyCustomer builds a SELECT with a clause from the caller,
' typConnection.dbcConnector.GetDataSet runs it, and Populate_LoyaltyCustomerList turns the rows
' into objects. The single-record getter then also loads the customer's address and card. Inserts
' and updates wrap the generated statement in BeginTransaction, ExecTransaction and then
' CommitTransaction, and roll back when any of these fails. Errors are reported through
' chlHandler.Err_Handler instead of being rethrown, so callers see an empty list, a blank object,
' an empty string or False.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports AdvancedTextBox
Imports CentralHandlerLibrary

''' <summary>
''' All members are Shared except GetDetails, which is an instance method because it implements
''' iGetDetails for generic code and description lookups.
''' </summary>
Public Class clsLoyaltyCustomer
    Implements iGetDetails

#Region "Populate List"
    'Takes the dataset and populates the list with the rows 
    Public Shared Function Populate_LoyaltyCustomerList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_LoyaltyCustomer)
        ' Stays empty when the dataset holds no rows or an error occurs, so callers always get a
        ' list and never Nothing.
        Dim lstList_LoyaltyCustomer As New List(Of cls_LoyaltyCustomer)

        Try
            ' DatasetIsEmpty gives three outcomes. True (no rows) falls through with the empty
            ' list, False reads every row of the first table only, and Error reports the
            ' connector's stored exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typLoyaltyCustomer As New cls_LoyaltyCustomer

                        ' Columns are read by name, so the SELECT from GetSQL_LoyaltyCustomer (or
                        ' any other caller's query) must return every one of these names. Text
                        ' columns go through ToString, which turns a DBNull into an empty string;
                        ' the other columns are assigned as stored.
                        typLoyaltyCustomer.ID = drwRow("ID")
                        typLoyaltyCustomer.Code = drwRow("Code").ToString
                        typLoyaltyCustomer.FirstName = drwRow("FirstName").ToString
                        typLoyaltyCustomer.Surname = drwRow("Surname").ToString
                        typLoyaltyCustomer.AddressID = drwRow("AddressID")
                        typLoyaltyCustomer.Points = drwRow("Points")
                        typLoyaltyCustomer.PreferredStaffID = drwRow("PreferredStaffID")
                        ' The stored integer is cast to YesNoType. TaxExempt, Business and Active
                        ' all use this mapping, and the SQL builders below write the same enum
                        ' values back.
                        typLoyaltyCustomer.TaxExempt = CType(drwRow("TaxExempt"), LANTAVIA.Enums.YesNoType)
                        typLoyaltyCustomer.Business = CType(drwRow("Business"), LANTAVIA.Enums.YesNoType)
                        typLoyaltyCustomer.Notes = drwRow("Notes").ToString
                        typLoyaltyCustomer.DebtorID = drwRow("DebtorID")
                        typLoyaltyCustomer.Active = CType(drwRow("Active"), LANTAVIA.Enums.YesNoType)
                        ' DateCreated and LastUpdated are the only columns checked for DBNull.
                        ' When the database holds null, the property keeps the value the new
                        ' object starts with.
                        If IsDBNull(drwRow("DateCreated")) = False Then
                            typLoyaltyCustomer.DateCreated = drwRow("DateCreated")
                        End If
                        typLoyaltyCustomer.CreatedByID = drwRow("CreatedByID")

                        If IsDBNull(drwRow("LastUpdated")) = False Then
                            typLoyaltyCustomer.LastUpdated = drwRow("LastUpdated")
                        End If
                        typLoyaltyCustomer.UpdatedByID = drwRow("UpdatedByID")
                        lstList_LoyaltyCustomer.Add(typLoyaltyCustomer)
                    Next
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    ' Reports the connector's error and still returns the empty list, so an error
                    ' is handled the same way as an empty result.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            ' If a row fails part way through, the rows already added are kept and returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstList_LoyaltyCustomer

    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Appends sAdditionalSQL after a space to the generated UPDATE and runs both in one
    ''' ExecTransaction call, so they commit or roll back together. With ID 42 the text ends "WHERE
    ''' [ID] = 42" followed by the extra statement. The function name serves as the result variable
    ''' and starts False.
    ''' </summary>
    Public Shared Function UpdateLoyaltyCustomer(ByVal typLoyaltyCustomer As cls_LoyaltyCustomer, ByVal typConnection As IConnectionVars, ByVal sAdditionalSQL As String) As Boolean
        UpdateLoyaltyCustomer = False

        Try
            Dim sSQL As String = ""

            ' The transaction must be opened before ExecTransaction. CommitTransaction runs only
            ' when execution succeeded, and its own result replaces the return value, so a failed
            ' commit also leads to the rollback below.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_LoyaltyCustomer(typLoyaltyCustomer, typConnection)
            UpdateLoyaltyCustomer = typConnection.dbcConnector.ExecTransaction(sSQL & " " & sAdditionalSQL)

            If UpdateLoyaltyCustomer = True Then
                UpdateLoyaltyCustomer = typConnection.dbcConnector.CommitTransaction
            End If

            ' Covers both a failed execution and a failed commit: the open transaction is rolled
            ' back before the connector's stored exception is reported.
            If UpdateLoyaltyCustomer = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' A thrown exception also rolls back, so no transaction is left open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same begin, execute, commit or roll back sequence as the overload above, but runs only the
    ''' generated UPDATE.
    ''' </summary>
    Public Shared Function UpdateLoyaltyCustomer(ByVal typLoyaltyCustomer As cls_LoyaltyCustomer, ByVal typConnection As IConnectionVars) As Boolean
        UpdateLoyaltyCustomer = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_LoyaltyCustomer(typLoyaltyCustomer, typConnection)
            UpdateLoyaltyCustomer = typConnection.dbcConnector.ExecTransaction(sSQL)

            If UpdateLoyaltyCustomer = True Then
                UpdateLoyaltyCustomer = typConnection.dbcConnector.CommitTransaction
            End If

            If UpdateLoyaltyCustomer = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Insert"
    ''' <summary>
    ''' Follows the same transaction sequence as the updates, and returns True only when both the
    ''' execution and the commit succeed.
    ''' </summary>
    Public Shared Function InsertLoyaltyCustomer(ByVal typLoyaltyCustomer As cls_LoyaltyCustomer, ByVal typConnection As IConnectionVars) As Boolean
        InsertLoyaltyCustomer = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_LoyaltyCustomer(typLoyaltyCustomer, typConnection)
            InsertLoyaltyCustomer = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertLoyaltyCustomer = True Then
                InsertLoyaltyCustomer = typConnection.dbcConnector.CommitTransaction
            End If

            If InsertLoyaltyCustomer = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Unlike the update overloads, calls ClearErrorException once the failure has been
                ' reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the INSERT text without running it. An empty Code is reported and the preset empty
    ''' string is returned. LastUpdated and UpdatedByID are not part of the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_LoyaltyCustomer(ByVal typLoyaltyCustomer As cls_LoyaltyCustomer, ByVal typConnection As IConnectionVars) As String

        GetSQL_Insert_LoyaltyCustomer = ""

        Try
            With typLoyaltyCustomer
                ' This check runs before any text is built, so the early Exit Function returns
                ' exactly the empty string from the line above.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                GetSQL_Insert_LoyaltyCustomer = " INSERT INTO [LoyaltyCustomer] "
                GetSQL_Insert_LoyaltyCustomer &= " ( "
                GetSQL_Insert_LoyaltyCustomer &= "  [Code] "
                GetSQL_Insert_LoyaltyCustomer &= ", [FirstName] "
                GetSQL_Insert_LoyaltyCustomer &= ", [Surname] "
                GetSQL_Insert_LoyaltyCustomer &= ", [AddressID] "
                GetSQL_Insert_LoyaltyCustomer &= ", [Points] "
                GetSQL_Insert_LoyaltyCustomer &= ", [PreferredStaffID] "
                GetSQL_Insert_LoyaltyCustomer &= ", [TaxExempt] "
                GetSQL_Insert_LoyaltyCustomer &= ", [Business] "
                GetSQL_Insert_LoyaltyCustomer &= ", [Notes] "
                GetSQL_Insert_LoyaltyCustomer &= ", [DebtorID] "
                GetSQL_Insert_LoyaltyCustomer &= ", [Active] "
                GetSQL_Insert_LoyaltyCustomer &= ", [DateCreated] "
                GetSQL_Insert_LoyaltyCustomer &= ", [CreatedByID] "
                GetSQL_Insert_LoyaltyCustomer &= " ) "
                GetSQL_Insert_LoyaltyCustomer &= " VALUES "
                GetSQL_Insert_LoyaltyCustomer &= " ( "
                ' Text values pass through Str2SQL, while numbers and enums are concatenated
                ' directly, and enums give their underlying number. AddressID 12 and Points 40
                ' produce ", 12, 40" in the VALUES list.
                GetSQL_Insert_LoyaltyCustomer &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_LoyaltyCustomer &= ", " & typConnection.dbcConnector.Str2SQL(.FirstName)
                GetSQL_Insert_LoyaltyCustomer &= ", " & typConnection.dbcConnector.Str2SQL(.Surname)
                GetSQL_Insert_LoyaltyCustomer &= ", " & .AddressID
                GetSQL_Insert_LoyaltyCustomer &= ", " & .Points
                GetSQL_Insert_LoyaltyCustomer &= ", " & .PreferredStaffID
                GetSQL_Insert_LoyaltyCustomer &= ", " & .TaxExempt
                GetSQL_Insert_LoyaltyCustomer &= ", " & .Business
                GetSQL_Insert_LoyaltyCustomer &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_LoyaltyCustomer &= ", " & .DebtorID
                GetSQL_Insert_LoyaltyCustomer &= ", " & .Active
                ' DateCreated comes from the database server's clock through GETDATE(), not from
                ' the object. CreatedByID is the handler's current UserID.
                GetSQL_Insert_LoyaltyCustomer &= ", GETDATE() "
                GetSQL_Insert_LoyaltyCustomer &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_LoyaltyCustomer &= " ) "
            End With

        Catch ex As Exception
            ' On an exception the result becomes an EXEC LogCriticalError call that carries this
            ' method's name. A caller that executes the result then runs that procedure instead of
            ' a partial statement.
            GetSQL_Insert_LoyaltyCustomer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Builds the UPDATE for the row whose ID matches the object, with the same empty-Code rule as
    ''' the insert. DateCreated and CreatedByID are left out, so they keep their original values.
    ''' </summary>
    Public Shared Function GetSQL_Update_LoyaltyCustomer(ByVal typLoyaltyCustomer As cls_LoyaltyCustomer, ByVal typConnection As IConnectionVars) As String

        GetSQL_Update_LoyaltyCustomer = ""

        Try
            With typLoyaltyCustomer
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                GetSQL_Update_LoyaltyCustomer = " UPDATE [LoyaltyCustomer] "
                GetSQL_Update_LoyaltyCustomer &= " SET "
                GetSQL_Update_LoyaltyCustomer &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Update_LoyaltyCustomer &= ", [FirstName] = " & typConnection.dbcConnector.Str2SQL(.FirstName)
                GetSQL_Update_LoyaltyCustomer &= ", [Surname] = " & typConnection.dbcConnector.Str2SQL(.Surname)
                GetSQL_Update_LoyaltyCustomer &= ", [AddressID] = " & .AddressID
                GetSQL_Update_LoyaltyCustomer &= ", [Points] = " & .Points
                GetSQL_Update_LoyaltyCustomer &= ", [PreferredStaffID] = " & .PreferredStaffID
                GetSQL_Update_LoyaltyCustomer &= ", [TaxExempt] = " & .TaxExempt
                GetSQL_Update_LoyaltyCustomer &= ", [Business] = " & .Business
                GetSQL_Update_LoyaltyCustomer &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_LoyaltyCustomer &= ", [DebtorID] = " & .DebtorID
                GetSQL_Update_LoyaltyCustomer &= ", [Active] = " & .Active
                ' The audit columns are stamped with the server time and the current UserID, and
                ' the object's own LastUpdated and UpdatedByID values are ignored.
                GetSQL_Update_LoyaltyCustomer &= ", [LastUpdated] = GETDATE() "
                GetSQL_Update_LoyaltyCustomer &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_LoyaltyCustomer &= " WHERE "
                GetSQL_Update_LoyaltyCustomer &= " [ID] "
                GetSQL_Update_LoyaltyCustomer &= " = "
                ' The ID is appended as a bare number. ID 42 gives " WHERE  [ID]  = 42".
                GetSQL_Update_LoyaltyCustomer &= .ID
            End With

        Catch ex As Exception
            GetSQL_Update_LoyaltyCustomer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Returns the DELETE text without running it. Only ID is used and Code is not checked. ID 7
    ''' gives " DELETE [LoyaltyCustomer]  WHERE  [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_LoyaltyCustomer(ByVal typLoyaltyCustomer As cls_LoyaltyCustomer, ByVal typConnection As IConnectionVars) As String

        GetSQL_Delete_LoyaltyCustomer = ""

        Try
            GetSQL_Delete_LoyaltyCustomer = " DELETE [LoyaltyCustomer] "
            GetSQL_Delete_LoyaltyCustomer &= " WHERE "
            GetSQL_Delete_LoyaltyCustomer &= " [ID] = " & typLoyaltyCustomer.ID
        Catch ex As Exception
            GetSQL_Delete_LoyaltyCustomer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get"
    ''' <summary>
    ''' Lists the columns that Populate_LoyaltyCustomerList reads by name. sCondition is appended as
    ''' given, so it must carry its own keyword, such as " WHERE [ID] = 5" or an ORDER BY. The
    ''' default empty string selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_LoyaltyCustomer(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_LoyaltyCustomer = ""

        Try
            GetSQL_LoyaltyCustomer = " SELECT "
            GetSQL_LoyaltyCustomer &= "  [ID] "
            GetSQL_LoyaltyCustomer &= ", [Code] "
            GetSQL_LoyaltyCustomer &= ", [FirstName] "
            GetSQL_LoyaltyCustomer &= ", [Surname] "
            GetSQL_LoyaltyCustomer &= ", [AddressID] "
            GetSQL_LoyaltyCustomer &= ", [Points] "
            GetSQL_LoyaltyCustomer &= ", [PreferredStaffID] "
            GetSQL_LoyaltyCustomer &= ", [TaxExempt] "
            GetSQL_LoyaltyCustomer &= ", [Business] "
            GetSQL_LoyaltyCustomer &= ", [Notes] "
            GetSQL_LoyaltyCustomer &= ", [DebtorID] "
            GetSQL_LoyaltyCustomer &= ", [Active] "
            GetSQL_LoyaltyCustomer &= ", [DateCreated] "
            GetSQL_LoyaltyCustomer &= ", [CreatedByID] "
            GetSQL_LoyaltyCustomer &= ", [LastUpdated] "
            GetSQL_LoyaltyCustomer &= ", [UpdatedByID] "
            GetSQL_LoyaltyCustomer &= " FROM [LoyaltyCustomer] "
            GetSQL_LoyaltyCustomer &= sCondition
        Catch ex As Exception
            GetSQL_LoyaltyCustomer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause and passes it to the string overload. The object created
    ''' first is returned only if building that call throws.
    ''' </summary>
    Public Shared Function GetLoyaltyCustomer(ByVal lLoyaltyCustomerID As Long, ByVal typConnection As IConnectionVars) As cls_LoyaltyCustomer
        GetLoyaltyCustomer = New cls_LoyaltyCustomer

        Try
            GetLoyaltyCustomer = GetLoyaltyCustomer(" WHERE [ID] = " & lLoyaltyCustomerID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the first matching row is used. It is filled further with its Address, loaded through
    ''' clsAddress.GetAddress from AddressID, and with its LoyaltyCustomerCard. No match or an
    ''' exception returns a new blank object.
    ''' </summary>
    Public Shared Function GetLoyaltyCustomer(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_LoyaltyCustomer

        Dim lstLoyaltyCustomer As New List(Of cls_LoyaltyCustomer)

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_LoyaltyCustomer(typConnection, sSearchClause)
            lstLoyaltyCustomer = Populate_LoyaltyCustomerList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstLoyaltyCustomer.Count > 0 Then
                clsAddress.GetAddress(typConnection, lstLoyaltyCustomer.Item(0).AddressID, lstLoyaltyCustomer.Item(0).Address)
                ' The card is looked up by LoyaltyCustomerID equal to this customer's ID, so it
                ' has to run after the row has been read.
                lstLoyaltyCustomer.Item(0).LoyaltyCustomerCard = clsLoyaltyCustomerCard.GetLoyaltyCustomerCard(" WHERE LoyaltyCustomerID = " & lstLoyaltyCustomer.Item(0).ID, typConnection)
                Return lstLoyaltyCustomer.Item(0)
            End If
            Return New cls_LoyaltyCustomer
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return New cls_LoyaltyCustomer
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetLoyaltyCustomer, loads neither Address nor LoyaltyCustomerCard for the returned
    ''' objects.
    ''' </summary>
    Public Shared Function GetLoyaltyCustomerList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_LoyaltyCustomer)
        Dim lstList_LoyaltyCustomer As New List(Of cls_LoyaltyCustomer)

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_LoyaltyCustomer(typConnection, sSearchClause)
            lstList_LoyaltyCustomer = Populate_LoyaltyCustomerList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstList_LoyaltyCustomer
    End Function

#End Region

#Region "Get Details"
    ''' <summary>
    ''' Returns the match through the ByRef lID, sCode and sDescription, and is True only for
    ''' exactly one row. Searching by ID queries directly with no Active filter. Other searches
    ''' filter to active rows inside a subquery that is wrapped in SELECT TOP 2, so a second row
    ''' shows the match is not unique.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        '* SEARCH DETAILS

        Try
            Dim sSQL As String = ""

            '* Check we have what we are searching for!
            If eSearch = eSearchField.Code And sCode = "" Then Return False

            ' The parenthesis opened here is closed by the alias on the Active filter line, so the
            ' two lines must change together.
            If eSearch <> eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            '* Get default Statement first
            sSQL &= " SELECT "
            sSQL &= "  [LoyaltyCustomer].[ID] "
            sSQL &= ", [LoyaltyCustomer].[Code] "
            sSQL &= ", [LoyaltyCustomer].[FirstName] "
            sSQL &= ", [LoyaltyCustomer].[Surname] "
            sSQL &= ", [DebtorID] "
            sSQL &= " FROM [LoyaltyCustomer] "

            ' An ID search uses only lID and ignores sCode, sDescription and both search strings.
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [LoyaltyCustomer].[ID] = " & lID
            Else
                ' When nothing at all is given, returns False without querying. sSearch2 is only
                ' used in this check.
                If sCode = "" And sDescription = "" And sSearch1 = "" And sSearch2 = "" Then Return False
                sSQL &= " WHERE [LoyaltyCustomer].[Active] = " & LANTAVIA.Enums.YesNoType.Yes & " ) As [LoyaltyCustomer] "

                sSQL &= " WHERE "

                ' Code searches match Code, while Description searches compare sDescription to
                ' Surname, and both use exact equality.
                Select Case eSearch
                    Case eSearchField.Code      '* Find Code, return one
                        sSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case eSearchField.Description
                        sSQL &= " [Surname] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                ' GetValue is called with -1 as its fallback argument. When it yields a number
                ' above 0, such as 15, the condition " AND ([DebtorID] = 15 OR [DebtorID] = 0)"
                ' keeps customers of that debtor plus those with no debtor.
                If gcmlFunction.GetValue(sSearch1, -1) > 0 Then
                    sSQL &= " AND ([DebtorID] = " & CLng(gcmlFunction.GetValue(sSearch1, -1)) & " OR [DebtorID] = 0)"
                End If
            End If

            ' Queries through chlHandler.DatabaseObject, because this method gets a Handler
            ' instead of an IConnectionVars.
            Dim dtsHldr As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsHldr)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' Two rows, possible only through the TOP 2 wrapper, mean the search is
                    ' ambiguous. For example, two active customers with Surname "Smith" return
                    ' False and leave the ByRef outputs unchanged.
                    If dtsHldr.Tables(0).Rows.Count > 1 Then Return False
                    ' The ByRef outputs are overwritten with the stored row, so Surname replaces
                    ' whatever description was passed in.
                    sCode = dtsHldr.Tables(0).Rows(0).Item("Code")
                    sDescription = dtsHldr.Tables(0).Rows(0).Item("Surname")
                    lID = dtsHldr.Tables(0).Rows(0).Item("ID")
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    '* else return error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

        Catch ex As Exception
            ' Reported with Exclamation instead of Critical, then falls through to return False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try

        '* shouldnt get to here
        Return False
    End Function
#End Region

#Region "Is Exist"
    ''' <summary>
    ''' Returns True when any row other than lExceptID has this Code. When editing ID 42 with Code
    ''' "A1", pass 42 so the row itself is not counted. The default 0 compares against every row
    ''' whose ID is not 0. A query error returns False.
    ''' </summary>
    Public Shared Function IsExist_LoyaltyCustomer(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        IsExist_LoyaltyCustomer = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_LoyaltyCustomer(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)

            Dim dtsHldr As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsHldr)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        '* shouldnt get to here
        Return IsExist_LoyaltyCustomer
    End Function

#End Region

#Region "Set Active"
    ''' <summary>
    ''' Sets Active to the YesNoType for bActive, with LastUpdated and UpdatedByID stamped, in one
    ''' ExecSQL call and with no transaction.
    ''' </summary>
    Public Shared Function SetActive(ByVal lLoyaltyCustomerID As Long, ByVal bActive As Boolean, ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim iActive As Integer = LANTAVIA.Enums.YesNoType.Yes
            If bActive = False Then
                iActive = LANTAVIA.Enums.YesNoType.No
            End If

            Dim sSQL As String = ""

            ' A zero or negative ID returns False before any SQL is built.
            If lLoyaltyCustomerID <= 0 Then Return False

            sSQL = "UPDATE LoyaltyCustomer SET Active = " & iActive
            sSQL &= ", [LastUpdated] = GETDATE() "
            sSQL &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
            sSQL &= " WHERE ID = " & lLoyaltyCustomerID
            ' Limits the update to rows whose Active value differs, so a row already in the
            ' requested state keeps its LastUpdated and UpdatedByID.
            sSQL &= " AND Active <> " & iActive
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returns the result of ExecSQL. When an exception is caught it stays at its starting
        ' value of False.
        Return bReturn
    End Function

#End Region

End Class
