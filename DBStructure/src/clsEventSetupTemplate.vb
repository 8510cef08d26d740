' Maps rows of the EventSetupTemplate table to cls_EventSetupTemplate objects and writes them
' back, building every SQL statement as a plain string. Reads go through
' GetSQL_EventSetupTemplate, which appends a caller's clause, then the connector's GetDataSet,
' then Populate_EventSetupTemplateList. Writes go through SaveEventSetupTemplate, which looks the
' ID up and routes to the insert or update method; those and the delete method open, commit and
' roll back their own transaction only when bInTransaction is False. Caught errors go to the
' connection's handler and are not rethrown here, so callers see them as a False, an empty list or
' a blank entity. GetDetails resolves one template by ID or by name for the iGetDetails lookup.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' Every member except GetDetails is Shared and takes the connection as a parameter; GetDetails is
''' an instance method because it implements iGetDetails, and it reaches the database through the
''' handler's DatabaseObject instead.
''' </summary>
Public Class clsEventSetupTemplate
    Implements iGetDetails

#Region "Properties"
#End Region

#Region "Methods"
#Region "Population Methods"
    ''' <summary>
    ''' Converts the first table of the dataset into entities. An empty dataset gives an empty list,
    ''' and so does a look-up error after it is reported. If one row fails to convert, the exception
    ''' is reported and the list keeps only the rows converted before it, so a partial list can be
    ''' returned.
    ''' </summary>
    Public Shared Function Populate_EventSetupTemplateList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_EventSetupTemplate)
        Dim colTemp As New List(Of cls_EventSetupTemplate)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.ErrorOccurred
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each drCurrentRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim objEventSetupTemplate As New cls_EventSetupTemplate
                        objEventSetupTemplate.ID = CType(drCurrentRow.Item("ID"), Long)
                        objEventSetupTemplate.TemplateName = drCurrentRow.Item("TemplateName").ToString()
                        ' A NULL LastUpdated leaves the entity's default in place. TemplateName
                        ' tolerates NULL through ToString, which gives an empty string. ID,
                        ' LastUserID and Active are cast directly, so a NULL in any of them throws
                        ' and ends the loop.
                        If Not IsDBNull(drCurrentRow.Item("LastUpdated")) Then
                            objEventSetupTemplate.LastUpdated = CType(drCurrentRow.Item("LastUpdated"), DateTime)
                        End If
                        objEventSetupTemplate.LastUserID = CType(drCurrentRow.Item("LastUserID"), Long)
                        ' Active is read back as a YesNoType; the insert and update builders write
                        ' the same column by concatenating .Active into the SQL.
                        objEventSetupTemplate.Active = CType(drCurrentRow.Item("Active"), YesNoType)

                        colTemp.Add(objEventSetupTemplate)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return colTemp
    End Function
#End Region

#Region "Updating Methods"
    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_EventSetupTemplate. With bInTransaction False the
    ''' method begins, commits or rolls back its own transaction. With True it only executes the
    ''' statement, and on a False result it neither rolls back nor reports, leaving both to the
    ''' caller who owns the transaction.
    ''' </summary>
    Public Shared Function UpdateEventSetupTemplate(ByVal typEventSetupTemplate As cls_EventSetupTemplate, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
        Dim bReturnCode As Boolean = False
        Try
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()
            ' If building the statement throws, the builder returns an EXEC of LogCriticalError
            ' naming itself, and that is what gets executed here.
            Dim strSQLStatment As String = GetSQL_Update_EventSetupTemplate(typEventSetupTemplate, typConnection)
            bReturnCode = typConnection.dbcConnector.ExecTransaction(strSQLStatment)
            'Commit/Rollback Transaction.
            If bReturnCode AndAlso Not bInTransaction Then bReturnCode = typConnection.dbcConnector.CommitTransaction()
            ' Reached both when the statement failed and when the commit failed, because the
            ' commit result overwrites bReturnCode. The connector's stored error is reported and
            ' then cleared before returning.
            If Not bReturnCode AndAlso Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            ' Only a transaction this method opened is rolled back here; a caller's transaction
            ' stays open for the caller to handle.
            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnCode
    End Function

    ''' <summary>
    ''' Same transaction pattern as the update method, using the INSERT built by
    ''' GetSQL_Insert_EventSetupTemplate. The new row's ID is not read back into the entity.
    ''' </summary>
    Public Shared Function InsertEventSetupTemplate(ByVal typEventSetupTemplate As cls_EventSetupTemplate, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
        Dim bReturnCode As Boolean = False
        Try
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()
            Dim strSQLStatment As String = GetSQL_Insert_EventSetupTemplate(typEventSetupTemplate, typConnection)

            bReturnCode = typConnection.dbcConnector.ExecTransaction(strSQLStatment)
            'Commit/Rollback Transaction.
            If bReturnCode AndAlso Not bInTransaction Then bReturnCode = typConnection.dbcConnector.CommitTransaction()
            If Not bReturnCode AndAlso Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnCode
    End Function

    ''' <summary>
    ''' Same transaction pattern again; only the entity's ID is used to pick the row to remove.
    ''' </summary>
    Public Shared Function DeleteEventSetupTemplate(ByVal typEventSetup As cls_EventSetupTemplate, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
        Dim bReturnCode As Boolean = False
        Try
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()
            Dim strSQLStatment As String = GetSQL_Delete_EventSetupTemplate(typEventSetup, typConnection)

            bReturnCode = typConnection.dbcConnector.ExecTransaction(strSQLStatment)
            'Commit/Rollback Transaction.
            If bReturnCode AndAlso Not bInTransaction Then bReturnCode = typConnection.dbcConnector.CommitTransaction()
            If Not bReturnCode AndAlso Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnCode
    End Function

    ''' <summary>
    ''' Example: an entity with ID 15 whose row exists is updated, while a new entity with ID 0 is
    ''' inserted unless a row with ID 0 exists. bInTransaction is passed straight through, so the
    ''' chosen method decides who owns the transaction.
    ''' </summary>
    Public Shared Function SaveEventSetupTemplate(ByVal typEventSetupTemplate As cls_EventSetupTemplate, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
        Dim bReturnCode As Boolean = False
        Try
            Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_EventSetupTemplate(typConnection, " WHERE [ID] = " & typEventSetupTemplate.ID))
            ' No row with that ID means insert and a row means update. A failed look-up is
            ' reported and nothing is saved.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case TrueFalseErrorType.ErrorOccurred
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    bReturnCode = InsertEventSetupTemplate(typEventSetupTemplate, typConnection, bInTransaction)
                Case TrueFalseErrorType.False
                    bReturnCode = UpdateEventSetupTemplate(typEventSetupTemplate, typConnection, bInTransaction)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnCode
    End Function

#End Region

#Region "SQL STATEMENTS"
    ''' <summary>
    ''' Returns an empty string, after reporting, when TemplateName is empty. TemplateName is the
    ''' one value passed through Str2SQL; LastUserID and Active are concatenated as they are.
    ''' LastUpdated comes from the server's GetDate(), not from the entity, and ID is not sent. With
    ''' LastUserID 7 the values list reads the quoted name, GetDate(), 7 and the Active value.
    ''' </summary>
    Public Shared Function GetSQL_Insert_EventSetupTemplate(ByVal typEventSetupTemplate As cls_EventSetupTemplate, ByVal typConnection As IConnectionVars) As String
        Dim strSQLStatement As String = ""

        Try
            With typEventSetupTemplate
                ' In Visual Basic a string equal to Nothing also compares equal to "", so a
                ' missing name is rejected here too.
                If .TemplateName = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[TemplateName] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQLStatement
                End If

                strSQLStatement = " INSERT INTO [EventSetupTemplate] "
                strSQLStatement += " ( "
                strSQLStatement += "  [TemplateName] "
                strSQLStatement += ", [LastUpdated] "
                strSQLStatement += ", [LastUserID] "
                strSQLStatement += ", [Active] "
                strSQLStatement += " ) "
                strSQLStatement += " VALUES "
                strSQLStatement += " ( "
                strSQLStatement += "  " & typConnection.dbcConnector.Str2SQL((.TemplateName))
                strSQLStatement += ", " & "GetDate() "
                strSQLStatement += ", " & .LastUserID
                strSQLStatement += ", " & .Active
                strSQLStatement += " ) "
            End With
        Catch ex As Exception
            ' On an exception the caller receives this call to the LogCriticalError procedure in
            ' place of the INSERT and executes it.
            strSQLStatement = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQLStatement
    End Function

    ''' <summary>
    ''' Applies the same empty-name check and value handling as the insert builder. ID is never
    ''' changed; it only selects the row in the WHERE clause, so an ID that matches no row changes
    ''' nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_EventSetupTemplate(ByVal typEventSetupTemplate As cls_EventSetupTemplate, ByVal typConnection As IConnectionVars) As String
        Dim strSQLStatement As String = ""

        Try
            With typEventSetupTemplate
                If .TemplateName = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[TemplateName] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQLStatement
                End If

                strSQLStatement = " UPDATE [EventSetupTemplate] "
                strSQLStatement += " SET "

                strSQLStatement += " [TemplateName] = " & typConnection.dbcConnector.Str2SQL(.TemplateName)
                strSQLStatement += ", [LastUpdated] = " & "GetDate() "
                strSQLStatement += ", [LastUserID] = " & .LastUserID
                strSQLStatement += ", [Active] = " & .Active

                strSQLStatement += " WHERE "
                strSQLStatement += " [ID] = " & .ID
            End With
        Catch ex As Exception
            strSQLStatement = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQLStatement
    End Function

    ''' <summary>
    ''' No field is checked here; the statement removes whatever row has the entity's ID, and an ID
    ''' of 0 removes only a row whose ID is 0.
    ''' </summary>
    Public Shared Function GetSQL_Delete_EventSetupTemplate(ByVal typEventSetupTemplate As cls_EventSetupTemplate, ByVal typConnection As IConnectionVars) As String
        Dim strSQLStatement As String = ""
        Try
            strSQLStatement = " DELETE [EventSetupTemplate] "
            strSQLStatement += " WHERE "
            strSQLStatement += " [ID] = " & typEventSetupTemplate.ID
        Catch ex As Exception
            strSQLStatement = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQLStatement
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause and its trailing space, as written and
    ''' without escaping. It can be a WHERE or ORDER BY clause, or empty to select every row.
    ''' Example: " WHERE [ID] = 5" selects the single template with ID 5.
    ''' </summary>
    Public Shared Function GetSQL_EventSetupTemplate(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQLStatement As String = ""
        Try
            strSQLStatement = " SELECT "
            strSQLStatement += "  [ID] "
            strSQLStatement += ", [TemplateName] "
            strSQLStatement += ", [LastUpdated] "
            strSQLStatement += ", [LastUserID] "
            strSQLStatement += ", [Active] "
            strSQLStatement += " FROM [EventSetupTemplate] "
            strSQLStatement += sCondition
        Catch ex As Exception
            strSQLStatement = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQLStatement
    End Function
#End Region

#Region "SEARCH METHODS"
    ''' <summary>
    ''' Builds the WHERE clause from the ID and delegates to the clause-based overload, so no
    ''' matching row gives a new blank entity.
    ''' </summary>
    Public Shared Function GetEventSetupTemplate(ByVal lEventSetupTemplateID As Long, ByVal typConnection As IConnectionVars) As cls_EventSetupTemplate
        Dim typTemp As New cls_EventSetupTemplate
        Try
            typTemp = GetEventSetupTemplate(" WHERE [ID] = " & lEventSetupTemplateID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTemp
    End Function

    ''' <summary>
    ''' When several rows match, the first row returned is used, so the clause should order or
    ''' narrow the rows if that matters. No match and a failed look-up both give a blank entity. If
    ''' an exception is caught, control reaches End Function without a Return and the caller gets
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetEventSetupTemplate(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_EventSetupTemplate
        Try

            Dim strSQLStatement As String = GetSQL_EventSetupTemplate(typConnection, sSearchClause)
            Dim lst As List(Of cls_EventSetupTemplate) = Populate_EventSetupTemplateList(typConnection.dbcConnector.GetDataSet(strSQLStatement), typConnection)
            If lst.Count > 0 Then
                Return lst.Item(0)
            Else
                Return New cls_EventSetupTemplate()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every matching entity; no match, a look-up error and a caught exception all give an
    ''' empty list.
    ''' </summary>
    Public Shared Function GetEventSetupTemplateList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_EventSetupTemplate)
        Dim lst As New List(Of cls_EventSetupTemplate)
        Try

            Dim strSQLStatement As String = GetSQL_EventSetupTemplate(typConnection, sSearchClause)
            lst = Populate_EventSetupTemplateList(typConnection.dbcConnector.GetDataSet(strSQLStatement), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Tells whether another template already uses the name. Pass the ID of the template being
    ''' edited as lExceptID so its own row is not counted: renaming template 12 with lExceptID 12
    ''' returns True only if a different row has that name. The default 0 checks against all rows
    ''' except one with ID 0. A look-up error returns False, the same as no match.
    ''' </summary>
    Public Shared Function IsExist_EventSetupTemplate(ByVal sTemplateName As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bExisits As Boolean = False
        Try
            ' The name comparison is done by the database, so case and trailing-space handling
            ' follow the column's collation.
            Dim strSQLStatement As String = GetSQL_EventSetupTemplate(typConnection, " WHERE [TemplateName] = " & typConnection.dbcConnector.Str2SQL(sTemplateName) & " AND [ID] <> " & lExceptID)
            Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(strSQLStatement)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case TrueFalseErrorType.ErrorOccurred
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bExisits
    End Function
#End Region

#Region "Implementation of GetDetails"
    ''' <summary>
    ''' Looks up one template by ID, or by name taken from sCode or sDescription, and writes ID,
    ''' code and description back through the ByRef parameters. TemplateName fills both code and
    ''' description. Returns True only when exactly one row is found.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, _
                               ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, _
                               ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim strSQLStatement As String = ""

            strSQLStatement = ""
            strSQLStatement += " SELECT "
            ' Name searches fetch at most two rows, enough to tell a single match from an
            ' ambiguous one. Example: two templates named the same return two rows, and the method
            ' returns False.
            If eSearch <> eSearchField.ID Then strSQLStatement += " TOP 2 "
            strSQLStatement += "  [EventSetupTemplate].[ID], "
            strSQLStatement += "  [EventSetupTemplate].[TemplateName], "
            strSQLStatement += "  [EventSetupTemplate].[Active] "
            strSQLStatement += " FROM [EventSetupTemplate] "
            ' For any eSearch value other than these three, no WHERE clause is added, so True
            ' comes back only if the table holds exactly one row.
            If eSearch = eSearchField.ID Then
                strSQLStatement += " WHERE [EventSetupTemplate].[ID] = " & lID
            ElseIf eSearch = eSearchField.Code Then
                strSQLStatement += "WHERE TemplateName = " & chlHandler.DatabaseObject.Str2SQL(sCode)
            ElseIf eSearch = eSearchField.Description Then
                strSQLStatement += "WHERE TemplateName = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
            End If
            Dim dtsDetails As DataSet = chlHandler.DatabaseObject.GetDataSet(strSQLStatement)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDetails)
                Case TrueFalseErrorType.ErrorOccurred
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' The ambiguity check comes before any ByRef assignment, so on False the
                    ' caller's values are left untouched.
                    If dtsDetails.Tables(0).Rows.Count > 1 Then Return False
                    sCode = CType(dtsDetails.Tables(0).Rows(0).Item("TemplateName"), String)
                    sDescription = CType(dtsDetails.Tables(0).Rows(0).Item("TemplateName"), String)
                    lID = CType(dtsDetails.Tables(0).Rows(0).Item("ID"), Long)

                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after a caught exception, with the ByRef values possibly unchanged.
        Return False
    End Function
#End Region

#End Region
End Class
