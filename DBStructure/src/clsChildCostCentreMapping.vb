''' <summary>
''' Reads rows of the ChildCostCentreMapping table into entity objects and builds the SQL that
''' reads, inserts, updates and deletes them. GetChildCostCentreMapping runs the SELECT from
''' GetSQL_ChildCostCentreMapping and passes the resulting view to Populate_ChildCostCentreMapping,
''' which copies one row into a new entity, including an OrigCostCentreID snapshot of the cost
''' centre as it was loaded. The save methods run the text from GetSQL_Update or GetSQL_Insert
''' through a database connector. SaveChildCostCentreMapping also opens a second connection to the
''' child company's own database and holds a transaction on each connection while it works. Errors
''' go to chlHandler.Err_Handler instead of being thrown, so callers get a default entity, a
''' LogCriticalError string or False.
''' </summary>
Public Class clsChildCostCentreMapping
    ''' <summary>
    ''' Always returns a new entity and never Nothing. If the view is missing, or lRow is at or past
    ''' the end (for example lRow 0 on an empty view), every field keeps its default value.
    ''' </summary>
    Public Shared Function Populate_ChildCostCentreMapping(ByVal dtvView As DataView _
                                 , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars _
                                 , Optional lRow As Long = 0) As LANTAVIA.Entities.cls_ChildCostCentreMapping
        Dim typChildCostCentreMapping As New LANTAVIA.Entities.cls_ChildCostCentreMapping
        Try

            ' A missing view or table has no exception of its own, so the connector's last error
            ' is reported instead, and it may belong to the query that ran before.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 , typConnection.dbcConnector.GetErrorException _
                                 , MsgBoxStyle.Critical)
            Else
                If dtvView.Count > lRow Then
                    Dim drowView As DataRowView = dtvView(CInt(lRow))
                    ' Only Code, Desc and LastUpdated are guarded against DBNull. A null ID,
                    ' CostCentreID or LastUserID fails the conversion, the Catch reports it, and
                    ' the entity comes back partly filled.
                    typChildCostCentreMapping.ID = drowView("ID")
                    typChildCostCentreMapping.CompanyChildID = drowView("CompanyChildID")
                    typChildCostCentreMapping.ChildCostCentreID = drowView("ChildCostCentreID")
                    ' ToString turns a DBNull code or description into an empty string, so these
                    ' two columns never fail on null.
                    typChildCostCentreMapping.ChildCostCentreCode = drowView("ChildCostCentreCode").ToString
                    typChildCostCentreMapping.ChildCostCentreDesc = drowView("ChildCostCentreDesc").ToString
                    typChildCostCentreMapping.CostCentreID = drowView("CostCentreID")
                    typChildCostCentreMapping.LastUserID = drowView("LastUserID")
                    If IsDBNull(drowView("LastUpdated")) = False Then
                        typChildCostCentreMapping.LastUpdated = drowView("LastUpdated")
                    End If
                    ' OrigCostCentreID exists only as the alias in GetSQL_ChildCostCentreMapping,
                    ' so a view built from any other SELECT fails here. SaveChildCostCentreMapping
                    ' compares this snapshot with CostCentreID to tell whether the mapping was
                    ' changed.
                    typChildCostCentreMapping._OrigCostCentreID = drowView("OrigCostCentreID")

                    drowView = Nothing
                End If
            End If
        Catch er As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                             , er _
                             , MsgBoxStyle.Critical)
        End Try
        Return typChildCostCentreMapping
    End Function
    ''' <summary>
    ''' Runs a single UPDATE keyed by ID on the main connection, with no transaction. If
    ''' GetSQL_Update fails, the text it returns is the LogCriticalError call, and ExecSQL runs that
    ''' instead.
    ''' </summary>
    Public Shared Function UpdateChildCostCentreMapping(ByVal typChildCostCentreMapping As LANTAVIA.Entities.cls_ChildCostCentreMapping _
                                 , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        UpdateChildCostCentreMapping = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_ChildCostCentreMapping(typChildCostCentreMapping, typConnection)

            UpdateChildCostCentreMapping = typConnection.dbcConnector.ExecSQL(sSQL)

            If UpdateChildCostCentreMapping = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 , typConnection.dbcConnector.GetErrorException _
                                 , MsgBoxStyle.Critical)
            End If
        Catch er As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                             , er _
                             , MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Upserts in one batch, keyed by the CompanyChildID and ChildCostCentreID pair. If the pair is
    ''' absent, the full INSERT runs. If it exists, only the code and description are refreshed, and
    ''' CostCentreID is left as it is. Example: the pair 5/12 already exists, so only the UPDATE
    ''' branch runs. Execution and quoting in the ELSE branch use the dbcConnector that is passed
    ''' in, while the INSERT text is quoted by typConnection.dbcConnector.
    ''' </summary>
    Public Shared Function SaveChildCostCentreMappingFromChild(ByVal typChildCostCentreMapping As LANTAVIA.Entities.cls_ChildCostCentreMapping _
                                    , ByVal dbcConnector As LANTAVIA.Interfaces.IDatabaseInterface _
                                    , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        SaveChildCostCentreMappingFromChild = False
        Try

            Dim sSQL As String = ""

            With typChildCostCentreMapping
                sSQL = " IF NOT EXISTS(SELECT ID FROM ChildCostCentreMapping WHERE CompanyChildID = " & .CompanyChildID
                sSQL &= " AND ChildCostCentreID = " & .ChildCostCentreID & " ) " & vbNewLine
                sSQL &= " BEGIN " & vbNewLine
                sSQL &= GetSQL_Insert_ChildCostCentreMapping(typChildCostCentreMapping, typConnection) & vbNewLine
                sSQL &= " END ELSE "
                sSQL &= " BEGIN " & vbNewLine
                sSQL &= "   UPDATE ChildCostCentreMapping SET ChildCostCentreCode = " & dbcConnector.Str2SQL(.ChildCostCentreCode)
                sSQL &= "   , ChildCostCentreDesc = " & dbcConnector.Str2SQL(.ChildCostCentreDesc)
                sSQL &= "   WHERE CompanyChildID = " & .CompanyChildID & " AND ChildCostCentreID = " & .ChildCostCentreID & vbNewLine
                sSQL &= " END "
                ' The return value is the ExecTransaction result. On an exception, the Catch rolls
                ' back the connector that was passed in.
                SaveChildCostCentreMappingFromChild = dbcConnector.ExecTransaction(sSQL)
            End With
        Catch er As Exception
            dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                             , er _
                             , MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Saves the mappings on the main connection and, for each changed mapping, clears a flag in
    ''' the child company's database. A transaction is held on both connections until the end.
    ''' Order: open the child connection, begin the child transaction, begin the main transaction,
    ''' loop, commit main, commit child. Any failure along the way rolls back both and returns
    ''' False.
    ''' </summary>
    Public Shared Function SaveChildCostCentreMapping(ByVal typCompanyChild As LANTAVIA.Entities.cls_CompanyChild _
                                                      , ByVal lstCostCentreMappings As List(Of LANTAVIA.Entities.cls_ChildCostCentreMapping) _
                                                      , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        SaveChildCostCentreMapping = False
        Dim dbcSQLChild As New DBConnector.SQLServer
        Try

            Dim i As Integer
            Dim sSQL As String = ""
            Dim sPassword As String = ""
            Dim objEncrypt As CommonLibrary.Encryption = New CommonLibrary.Encryption("CommonLibrary.Encryption")

            With typCompanyChild
                sPassword = .Password
                objEncrypt.Decrypt(sPassword)

                ' If the child connection cannot open, a message is shown and the method returns
                ' before any transaction has begun. The password from typCompanyChild is passed
                ' through Decrypt before it is used here.
                If dbcSQLChild.OpenConnection(.IPAddress, .PortNumber, .DatabaseName, .UserName, sPassword, "") = False Then
                    typConnection.chlHandler.MLMsg_Handler("clsChildCostCentreMapping", MsgBoxStyle.Exclamation, dbcSQLChild.GetErrorException.Message)
                    Return False
                End If

                ' This check has to come before the main transaction begins. A failure here closes
                ' only the child connection, and the main connector is left untouched.
                If dbcSQLChild.BeginTransaction = False Then
                    dbcSQLChild.CloseDatabase()
                    Return False
                End If
            End With
            ' The child transaction is already open at this point, so it is rolled back and closed
            ' before returning.
            If typConnection.dbcConnector.BeginTransaction = False Then
                dbcSQLChild.RollbackTransaction()
                dbcSQLChild.CloseDatabase()
                Return False
            End If
            ' With an empty list the loop never runs and the result stays False. Both transactions
            ' are then rolled back, so an empty save reports failure.
            For i = 0 To lstCostCentreMappings.Count() - 1
                sSQL = GetSQL_Update_ChildCostCentreMapping(lstCostCentreMappings(i), typConnection)

                SaveChildCostCentreMapping = typConnection.dbcConnector.ExecTransaction(sSQL)
                If SaveChildCostCentreMapping = False Then
                    Exit For
                Else
                    With lstCostCentreMappings(i)
                        ' Example: a mapping loaded with cost centre 7 and now set to 9 gets its
                        ' main-database update plus a RequiresApproval reset on child cost centre
                        ' ChildCostCentreID. If it is still 7, only the main update runs.
                        If SaveChildCostCentreMapping And (.CostCentreID <> ._OrigCostCentreID) Then

                            ' This statement runs on the child connection, so the ID is the cost
                            ' centre's key inside the child company's database, not the main one.
                            sSQL = "UPDATE FMS_GL_CostCentre SET RequiresApproval = 0 WHERE ID = " & .ChildCostCentreID
                            SaveChildCostCentreMapping = dbcSQLChild.ExecTransaction(sSQL)
                            If SaveChildCostCentreMapping = False Then
                                Exit For
                            End If
                        End If
                    End With
                End If
            Next
            ' The main database commits first, and the child commit is attempted only if that
            ' succeeded. If the child commit then fails, the rollbacks below run after the main
            ' commit has already happened.
            If SaveChildCostCentreMapping Then SaveChildCostCentreMapping = typConnection.dbcConnector.CommitTransaction()
            If SaveChildCostCentreMapping Then SaveChildCostCentreMapping = dbcSQLChild.CommitTransaction()
            ' Err_Handler is called only when the main connector holds an exception. A failure
            ' raised on the child connection alone rolls back without going through Err_Handler.
            If SaveChildCostCentreMapping = False Then
                dbcSQLChild.RollbackTransaction()
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
            dbcSQLChild.CloseDatabase()

        Catch er As Exception

            ' After an exception, both transactions are rolled back and the child connection is
            ' closed here, because the normal CloseDatabase call above may have been skipped.
            dbcSQLChild.RollbackTransaction()
            dbcSQLChild.CloseDatabase()
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                                                 , er _
                                                 , MsgBoxStyle.Critical)
            SaveChildCostCentreMapping = False
        Finally
            dbcSQLChild = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds an INSERT whose ID column is left out and whose LastUpdated is set by the server's
    ''' getdate(). Numeric fields are appended unquoted, and text fields go through Str2SQL. If
    ''' building fails, the text returned is an EXEC LogCriticalError call carrying this method's
    ''' name, so a caller that runs it executes that procedure instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ChildCostCentreMapping(ByVal typChildCostCentreMapping As LANTAVIA.Entities.cls_ChildCostCentreMapping _
                                 , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_ChildCostCentreMapping = ""
        Try
            With typChildCostCentreMapping
                GetSQL_Insert_ChildCostCentreMapping = " INSERT INTO [ChildCostCentreMapping] "
                GetSQL_Insert_ChildCostCentreMapping &= " ( "
                GetSQL_Insert_ChildCostCentreMapping &= "  [CompanyChildID] "
                GetSQL_Insert_ChildCostCentreMapping &= ", [ChildCostCentreID] "
                GetSQL_Insert_ChildCostCentreMapping &= ", [ChildCostCentreCode] "
                GetSQL_Insert_ChildCostCentreMapping &= ", [ChildCostCentreDesc] "
                GetSQL_Insert_ChildCostCentreMapping &= ", [CostCentreID] "
                GetSQL_Insert_ChildCostCentreMapping &= ", [LastUserID] "
                GetSQL_Insert_ChildCostCentreMapping &= ", [LastUpdated] "
                GetSQL_Insert_ChildCostCentreMapping &= " ) "
                GetSQL_Insert_ChildCostCentreMapping &= " VALUES "
                GetSQL_Insert_ChildCostCentreMapping &= " ( "
                GetSQL_Insert_ChildCostCentreMapping &= "  " & .CompanyChildID
                GetSQL_Insert_ChildCostCentreMapping &= ", " & .ChildCostCentreID
                GetSQL_Insert_ChildCostCentreMapping &= ", " & typConnection.dbcConnector.Str2SQL(.ChildCostCentreCode)
                GetSQL_Insert_ChildCostCentreMapping &= ", " & typConnection.dbcConnector.Str2SQL(.ChildCostCentreDesc)
                GetSQL_Insert_ChildCostCentreMapping &= ", " & .CostCentreID
                GetSQL_Insert_ChildCostCentreMapping &= ", " & .LastUserID
                GetSQL_Insert_ChildCostCentreMapping &= ", getdate() "
                GetSQL_Insert_ChildCostCentreMapping &= " ) "
            End With
        Catch er As Exception
            GetSQL_Insert_ChildCostCentreMapping = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                             , er _
                             , MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every column, including CompanyChildID and ChildCostCentreID, for the row whose ID
    ''' matches. Example: ID 42 ends the text with "WHERE [ID] = 42". On failure the text returned
    ''' is the LogCriticalError call, as in the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_ChildCostCentreMapping(ByVal typChildCostCentreMapping As LANTAVIA.Entities.cls_ChildCostCentreMapping _
                                 , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_ChildCostCentreMapping = ""
        Try
            With typChildCostCentreMapping
                GetSQL_Update_ChildCostCentreMapping = " UPDATE [ChildCostCentreMapping] "
                GetSQL_Update_ChildCostCentreMapping &= " SET "
                GetSQL_Update_ChildCostCentreMapping &= "  [CompanyChildID] = " & .CompanyChildID
                GetSQL_Update_ChildCostCentreMapping &= ", [ChildCostCentreID] = " & .ChildCostCentreID
                GetSQL_Update_ChildCostCentreMapping &= ", [ChildCostCentreCode] = " & typConnection.dbcConnector.Str2SQL(.ChildCostCentreCode)
                GetSQL_Update_ChildCostCentreMapping &= ", [ChildCostCentreDesc] = " & typConnection.dbcConnector.Str2SQL(.ChildCostCentreDesc)
                GetSQL_Update_ChildCostCentreMapping &= ", [CostCentreID] = " & .CostCentreID
                GetSQL_Update_ChildCostCentreMapping &= ", [LastUserID] = " & .LastUserID
                GetSQL_Update_ChildCostCentreMapping &= ", [LastUpdated] = getdate() "
                GetSQL_Update_ChildCostCentreMapping &= " WHERE "
                GetSQL_Update_ChildCostCentreMapping &= " [ID] "
                GetSQL_Update_ChildCostCentreMapping &= " = "
                GetSQL_Update_ChildCostCentreMapping &= .ID
            End With
        Catch er As Exception
            GetSQL_Update_ChildCostCentreMapping = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                             , er _
                             , MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row matching the entity's ID. Every other field of the entity is ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ChildCostCentreMapping(ByVal typChildCostCentreMapping As LANTAVIA.Entities.cls_ChildCostCentreMapping _
                                 , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_ChildCostCentreMapping = ""
        Try
            GetSQL_Delete_ChildCostCentreMapping = " DELETE [ChildCostCentreMapping] "
            GetSQL_Delete_ChildCostCentreMapping &= " WHERE "
            GetSQL_Delete_ChildCostCentreMapping &= " [ID] = " & typChildCostCentreMapping.ID
        Catch er As Exception
            GetSQL_Delete_ChildCostCentreMapping = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                             , er _
                             , MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the SELECT for mappings together with the master cost centre's code and description,
    ''' taken from GetSQL_MLField, plus the OrigCostCentreID alias. sCondition is appended verbatim
    ''' after the joins, so it needs its own leading space and keyword, for example " WHERE
    ''' CompanyChildID = 3".
    ''' </summary>
    Public Shared Function GetSQL_ChildCostCentreMapping(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars _
                                                         , Optional sCondition As String = "") As String
        GetSQL_ChildCostCentreMapping = ""
        Try
            GetSQL_ChildCostCentreMapping = " SELECT "
            GetSQL_ChildCostCentreMapping &= "  [ChildCostCentreMapping].[ID] "
            GetSQL_ChildCostCentreMapping &= ", [ChildCostCentreMapping].[CompanyChildID] "
            GetSQL_ChildCostCentreMapping &= ", [ChildCostCentreMapping].[ChildCostCentreID] "
            GetSQL_ChildCostCentreMapping &= ", [ChildCostCentreMapping].[ChildCostCentreCode] "
            GetSQL_ChildCostCentreMapping &= ", [ChildCostCentreMapping].[ChildCostCentreDesc] "
            GetSQL_ChildCostCentreMapping &= ", [ChildCostCentreMapping].[CostCentreID] "
            GetSQL_ChildCostCentreMapping &= ", [ChildCostCentreMapping].[LastUserID] "
            GetSQL_ChildCostCentreMapping &= ", [ChildCostCentreMapping].[LastUpdated] "

            GetSQL_ChildCostCentreMapping &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_CostCentre", "FMS_GL_CostCentre_ML", "CostCentreCode")
            GetSQL_ChildCostCentreMapping &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "FMS_GL_CostCentre", "FMS_GL_CostCentre_ML", "CostCentreDesc")
            ' Duplicates CostCentreID under a second name so Populate can keep the value as
            ' loaded, while the entity's CostCentreID can later be edited.
            GetSQL_ChildCostCentreMapping &= ", [ChildCostCentreMapping].[CostCentreID] AS [OrigCostCentreID] "
            GetSQL_ChildCostCentreMapping &= " FROM [ChildCostCentreMapping] "
            'other master joins go here
            GetSQL_ChildCostCentreMapping &= " LEFT JOIN FMS_GL_CostCentre ON FMS_GL_CostCentre.ID = ChildCostCentreMapping.CostCentreID "
            ' Both joins are LEFT joins, so a mapping with no matching cost centre, or with no
            ' translation, is still returned, with null code and description.
            GetSQL_ChildCostCentreMapping &= " LEFT JOIN FMS_GL_CostCentre_ML ON (FMS_GL_CostCentre_ML.GL_CostCentreID = FMS_GL_CostCentre.ID "
            ' The language filter sits inside the ON clause rather than in a WHERE clause, so rows
            ' that lack a translation in the current language are kept instead of being dropped.
            GetSQL_ChildCostCentreMapping &= " AND FMS_GL_CostCentre_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            GetSQL_ChildCostCentreMapping &= sCondition
        Catch er As Exception
            GetSQL_ChildCostCentreMapping = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                             , er _
                             , MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the entity for the first matching row only; any further rows are ignored. When
    ''' DatasetIsEmpty returns -1, the DataView created below keeps no Table. Populate then reports
    ''' an error and returns a blank entity.
    ''' </summary>
    Public Shared Function GetChildCostCentreMapping(ByVal sSearchClause As String _
                                                 , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ChildCostCentreMapping
        GetChildCostCentreMapping = New LANTAVIA.Entities.cls_ChildCostCentreMapping

        Try
            Dim sSQL As String = ""
            Dim dsDataSet As DataSet
            Dim dtvView As New DataView

            sSQL = clsChildCostCentreMapping.GetSQL_ChildCostCentreMapping(typConnection, sSearchClause)
            dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If CInt(typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)) <> -1 Then
                dtvView = New DataView(dsDataSet.Tables(0))
            End If
            GetChildCostCentreMapping = clsChildCostCentreMapping.Populate_ChildCostCentreMapping(dtvView, typConnection, 0)
        Catch er As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name _
                             , er _
                             , MsgBoxStyle.Critical)
        End Try
    End Function
End Class
