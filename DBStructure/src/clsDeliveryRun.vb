''' <summary>
''' Maps rows of the DeliveryRun table to and from the delivery run entity, builds the SQL that
''' reads and writes them, and answers scheduling questions about runs. Reads go through
''' GetSQL_DeliveryRun, then the connector's GetDataSet, then Populate_DeliveryRun. Writes build one
''' INSERT or UPDATE statement and run it inside a transaction on the connector. The same entity
''' then goes to the day, postcode, area and sender/receiver savers before the commit, and any step
''' returning False causes a rollback. Every method catches exceptions and reports them through the
''' connection's handler, then returns a fallback: an unfilled entity, False or the start date.
''' GetDetails serves a lookup text box by code, description or ID; the remaining methods compute
''' schedule dates, choose a run for a postcode, step forward over working days and test whether a
''' manifest's fleet can take an order.
''' </summary>
Public Class clsDeliveryRun
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Copies the row at index lRow of the first table (row 0 by default) into a new entity.
    ''' Callers pass a dataset built from GetSQL_DeliveryRun or an equivalent column set. When
    ''' DatasetIsEmpty reports Is_Empty, no case matches and the entity comes back unfilled. Callers
    ''' such as GetDeliveryRunFromPostcode detect that by testing ID = 0.
    ''' </summary>
    Public Shared Function Populate_DeliveryRun(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_DeliveryRun
        Dim typDeliveryRun As New LANTAVIA.Entities.cls_DeliveryRun

        Try
            ' DatasetIsEmpty gives a three-way answer: False_ means there is at least one row,
            ' Is_Empty means there are none, and Error_ means the query failed and the connector
            ' holds the exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' ID, DepotID, SubcontractorID, Active, DoNotScheduleFlag and
                        ' BusinessDaysInAdvance are assigned without a DBNull test. A NULL in any
                        ' of them raises an exception, which the Catch reports, and the entity is
                        ' returned with only the fields filled before that point.
                        typDeliveryRun.ID = .Item("ID")
                        ' ToString on a DBNull value yields an empty string, so NULL text columns
                        ' arrive as "" instead of raising.
                        typDeliveryRun.Code = .Item("Code").ToString()
                        typDeliveryRun.Description = .Item("Description").ToString()
                        typDeliveryRun.DepotID = .Item("DepotID")
                        typDeliveryRun.SubcontractorID = .Item("SubcontractorID")
                        ' Date and time columns are copied only when not NULL; otherwise the
                        ' entity keeps its own default for that property.
                        If IsDBNull(.Item("LastUpdated")) = False Then
                            typDeliveryRun.LastUpdated = .Item("LastUpdated")
                        End If
                        typDeliveryRun.Active = .Item("Active")
                        typDeliveryRun.Notes = .Item("Notes").ToString()
                        typDeliveryRun.DoNotScheduleFlag = .Item("DoNotScheduleFlag")
                        If IsDBNull(.Item("AutoManifestTimeFrom")) = False Then
                            typDeliveryRun.AutoManifestTimeFrom = .Item("AutoManifestTimeFrom")
                        End If
                        If IsDBNull(.Item("AutoManifestTimeTo")) = False Then
                            typDeliveryRun.AutoManifestTimeTo = .Item("AutoManifestTimeTo")
                        End If
                        If IsDBNull(.Item("CutOffTime")) = False Then
                            typDeliveryRun.CutOffTime = .Item("CutOffTime")
                        End If
                        typDeliveryRun.BusinessDaysInAdvance = .Item("BusinessDaysInAdvance")
                    End With
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    ' A failed query is reported using the exception stored on the connector, and
                    ' the unfilled entity is still returned.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDeliveryRun
    End Function

    ''' <summary>
    ''' Saves an existing run and all its child collections in one transaction. Returns True only
    ''' when the base update, every child saver and the commit all report success. The entity's ID
    ''' must already identify the row, because both update builders key on it.
    ''' </summary>
    Public Shared Function UpdateDeliveryRun(ByVal typDeliveryRun As LANTAVIA.Entities.cls_DeliveryRun, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            ' In display-only multilingual mode, or when the user works in the default language,
            ' Code and Description go straight into the base table. Otherwise the translated
            ' values are written later by clsDeliveryRun_ML, so the base table keeps its
            ' default-language text.
            If sysInfo.MultiLingualDisplayOnly = True Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSQL = GetSQL_Update_DeliveryRun(typDeliveryRun, typConnection)
            Else
                ' This update leaves Code and Description unchanged in the base table.
                sSQL = GetSQL_Update_DeliveryRun_NonML(typDeliveryRun, typConnection)
            End If

            ' Each following step runs only while bReturn is still True, so the first failure
            ' skips the rest and falls through to the rollback below.
            bReturn = typConnection.dbcConnector.BeginTransaction
            If bReturn = True Then bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn = True Then
                ' The child savers receive the same entity and connection, so they work from the
                ' entity's current ID and collections.
                bReturn = clsDeliveryRunDay.SaveDeliveryRunDays(typDeliveryRun, typConnection)
            End If

            If bReturn = True Then
                ' Exact opposite of the choice made when building the SQL: the multilingual row is
                ' written only on the path where the base update left Code and Description alone.
                If sysInfo.MultiLingualDisplayOnly = False And (typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID) Then
                    bReturn = clsDeliveryRun_ML.Update_DeliveryRun_ML(typDeliveryRun, typConnection)
                End If
            End If

            'now save DeliveryRunPostcode records
            If bReturn = True Then
                bReturn = clsDeliveryRunPostCode.SaveDeliveryRunPostCodes(typDeliveryRun, typConnection)
            End If

            'now save DeliveryRunAreas
            If bReturn = True Then
                bReturn = clsDeliveryRunArea.SaveDeliveryRunAreas(typDeliveryRun, typConnection)
            End If

            'now save DeliveryRunSenderReceivers
            If bReturn = True Then
                bReturn = clsDeliveryRunSenderReceiver.SaveDeliveryRunSenderReceivers(typDeliveryRun, typConnection)
            End If


            If bReturn = True Then
                ' The commit is attempted only after every step succeeded; a commit that returns
                ' False also leads to the rollback.
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If


            ' Any False result, including a failed BeginTransaction, triggers RollbackTransaction.
            ' The user is shown an error only if the connector stored an exception, so a saver
            ' that returns False without one produces no message.
            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException Is Nothing = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Creates a new run and its child rows in one transaction, in the same order and with the same
    ''' rollback rule as UpdateDeliveryRun. There is no multilingual branch, so Code and Description
    ''' are always written to the base table on insert.
    ''' </summary>
    Public Shared Function InsertDeliveryRun(ByVal typDeliveryRun As LANTAVIA.Entities.cls_DeliveryRun, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_DeliveryRun(typDeliveryRun, typConnection)

            bReturn = typConnection.dbcConnector.BeginTransaction

            If bReturn = True Then bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn = True Then
                ' The new key is read from the connector's Identity straight after the INSERT and
                ' written back into the entity before any child saver receives it, so the child
                ' rows are saved against the new run.
                typDeliveryRun.ID = typConnection.dbcConnector.Identity
                ' Save DeliveryRunDay records
                bReturn = clsDeliveryRunDay.SaveDeliveryRunDays(typDeliveryRun, typConnection)
            End If

            'now save DeliveryRunPostcode records
            If bReturn = True Then
                bReturn = clsDeliveryRunPostCode.SaveDeliveryRunPostCodes(typDeliveryRun, typConnection)
            End If

            'now save DeliveryRunAreas
            If bReturn = True Then
                bReturn = clsDeliveryRunArea.SaveDeliveryRunAreas(typDeliveryRun, typConnection)
            End If

            'now save DeliveryRunSenderReceivers
            If bReturn = True Then
                bReturn = clsDeliveryRunSenderReceiver.SaveDeliveryRunSenderReceivers(typDeliveryRun, typConnection)
            End If


            If bReturn = True Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If


            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException Is Nothing = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the INSERT by concatenation. Text goes through Str2SQL and dates through Date2SQL;
    ''' numbers and flags are appended as they are. The column list and the VALUES list must stay in
    ''' the same order, because values are matched by position.
    ''' </summary>
    Public Shared Shadows Function GetSQL_Insert_DeliveryRun(ByVal typDeliveryRun As LANTAVIA.Entities.cls_DeliveryRun, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typDeliveryRun
                sReturn = " INSERT INTO [DeliveryRun] "
                sReturn &= " ( "
                sReturn &= "  [Code] "
                sReturn &= ", [Description] "
                sReturn &= ", [DepotID] "
                sReturn &= ", [SubcontractorID] "
                sReturn &= ", [LastUpdated] "
                sReturn &= ", [Active] "
                sReturn &= ", [Notes] "
                sReturn &= ", [DoNotScheduleFlag] "
                sReturn &= ", [AutoManifestTimeFrom] "
                sReturn &= ", [AutoManifestTimeTo] "
                sReturn &= ", [CutOffTime] "
                sReturn &= ", [BusinessDaysInAdvance] "

                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sReturn &= ", " & .DepotID
                sReturn &= ", " & .SubcontractorID
                ' LastUpdated is stamped by the server's getdate() rather than taken from the
                ' entity, so any LastUpdated value on the entity is ignored on insert.
                sReturn &= ", " & "getdate() "
                sReturn &= ", " & .Active
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sReturn &= ", " & .DoNotScheduleFlag
                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.AutoManifestTimeFrom)
                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.AutoManifestTimeTo)
                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.CutOffTime)
                sReturn &= ", " & .BusinessDaysInAdvance

                sReturn &= " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError carrying this method's
            ' name instead of an empty string. A caller that executes the result therefore runs
            ' that procedure rather than the intended insert.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every writable column, including Code and Description, for
    ''' the row whose ID matches the entity. LastUpdated is again set by getdate().
    ''' </summary>
    Public Shared Shadows Function GetSQL_Update_DeliveryRun(ByVal typDeliveryRun As LANTAVIA.Entities.cls_DeliveryRun, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturn As String = ""

        Try

            With typDeliveryRun
                sReturn = " UPDATE [DeliveryRun] "
                sReturn &= " SET "
                sReturn &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sReturn &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sReturn &= ", [DepotID] = " & .DepotID
                sReturn &= ", [SubcontractorID] = " & .SubcontractorID
                sReturn &= ", [LastUpdated] = " & "getdate() "
                sReturn &= ", [Active] = " & .Active
                sReturn &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sReturn &= ", [DoNotScheduleFlag] = " & .DoNotScheduleFlag
                sReturn &= ", [AutoManifestTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.AutoManifestTimeFrom)
                sReturn &= ", [AutoManifestTimeTo] = " & typConnection.dbcConnector.Date2SQL(.AutoManifestTimeTo)
                sReturn &= ", [CutOffTime] = " & typConnection.dbcConnector.Date2SQL(.CutOffTime)
                sReturn &= ", [BusinessDaysInAdvance] = " & .BusinessDaysInAdvance
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                ' The ID is appended last, so the statement ends, for example, as "WHERE [ID] =
                ' 42" when the entity's ID is 42.
                sReturn &= .ID
            End With
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Same UPDATE as GetSQL_Update_DeliveryRun but without Code and Description, for the path
    ''' where those values live in the multilingual table. Column order inside SET has no effect.
    ''' </summary>
    Public Shared Shadows Function GetSQL_Update_DeliveryRun_NonML(ByVal typDeliveryRun As LANTAVIA.Entities.cls_DeliveryRun, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturn As String = ""

        Try

            With typDeliveryRun
                sReturn = " UPDATE [DeliveryRun] "
                sReturn &= " SET "
                sReturn &= "  [DepotID] = " & .DepotID
                sReturn &= ", [LastUpdated] = " & "getdate() "
                sReturn &= ", [Active] = " & .Active
                sReturn &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sReturn &= ", [DoNotScheduleFlag] = " & .DoNotScheduleFlag
                sReturn &= ", [SubcontractorID] = " & .SubcontractorID
                sReturn &= ", [AutoManifestTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.AutoManifestTimeFrom)
                sReturn &= ", [AutoManifestTimeTo] = " & typConnection.dbcConnector.Date2SQL(.AutoManifestTimeTo)
                sReturn &= ", [CutOffTime] = " & typConnection.dbcConnector.Date2SQL(.CutOffTime)
                sReturn &= ", [BusinessDaysInAdvance] = " & .BusinessDaysInAdvance
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                sReturn &= .ID
            End With
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Returns the base SELECT with sCondition appended after the FROM clause. The caller must
    ''' supply the whole clause, including the WHERE keyword. The FROM literal ends in a space, so a
    ''' clause without a leading space still parses, as in IsExist_DeliveryRun. The column list must
    ''' cover every column Populate_DeliveryRun reads by name.
    ''' </summary>
    Public Shared Shadows Function GetSQL_DeliveryRun(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [DepotID] "
            sSQL &= ", [SubcontractorID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [Active] "
            sSQL &= ", [Notes] "
            sSQL &= ", [DoNotScheduleFlag] "
            sSQL &= ", [AutoManifestTimeFrom] "
            sSQL &= ", [AutoManifestTimeTo] "
            sSQL &= ", [CutOffTime] "
            sSQL &= ", [BusinessDaysInAdvance] "
            sSQL &= " FROM [DeliveryRun] "
            ' sCondition is inserted verbatim; any quoting of values inside it is the caller's
            ' job, as IsExist_DeliveryRun does with Str2SQL.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overload chosen for a numeric ID. It turns the ID into a clause, e.g. 42 becomes " WHERE
    ''' [ID] = 42", and hands it to the String overload.
    ''' </summary>
    Public Shared Function GetDeliveryRun(ByVal lDeliveryRunID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_DeliveryRun
        Dim typDeliveryRun As New LANTAVIA.Entities.cls_DeliveryRun

        Try
            typDeliveryRun = GetDeliveryRun(" WHERE [ID] = " & lDeliveryRunID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typDeliveryRun
    End Function

    ''' <summary>
    ''' Finds the run that serves a postcode and suburb on a given date. If nothing matches, it
    ''' retries with the postcode alone.
    ''' </summary>
    Public Shared Function GetDeliveryRunFromPostcode(ByVal sPostCode As String, ByVal sSuburb As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal dteDeliveryDate As DateTime = Nothing) As LANTAVIA.Entities.cls_DeliveryRun
        Dim typDeliveryRun As New LANTAVIA.Entities.cls_DeliveryRun
        Try
            ' Nothing for a Date is its minimum value, so omitting the argument, or passing that
            ' minimum explicitly, makes the search start from today.
            If dteDeliveryDate = Nothing Then dteDeliveryDate = Date.Today
            ' No default run ID is passed, so only runs with a non-NULL next schedule date can be
            ' chosen here.
            typDeliveryRun = GetNextAvailDeliveryRun(sPostCode, sSuburb, dteDeliveryDate, typConnection)
            ' The retry happens only when the first search found no run (ID 0) and the postcode is
            ' not blank. It repeats the same search even if sSuburb was already empty.
            If typDeliveryRun.ID = 0 And sPostCode.Trim > "" Then
                typDeliveryRun = GetNextAvailDeliveryRun(sPostCode, "", dteDeliveryDate, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDeliveryRun
    End Function


    ''' <summary>
    ''' Runs the SELECT for the given clause and populates from row 0 only. If several rows match,
    ''' which one is used depends on the order the database returns, because no ORDER BY is added.
    ''' </summary>
    Public Shared Function GetDeliveryRun(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_DeliveryRun
        Dim typDeliveryRun As New LANTAVIA.Entities.cls_DeliveryRun

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DeliveryRun(sSearchClause, typConnection)
            typDeliveryRun = Populate_DeliveryRun(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typDeliveryRun
    End Function

    ''' <summary>
    ''' Returns True when another run already uses this code, excluding the row whose ID is lExistID
    ''' so a record being edited does not clash with itself. For example, editing run 7 with code R1
    ''' while run 3 also has R1 gives True. For a new record the caller passes an ID that matches no
    ''' row, so every row with that code counts.
    ''' </summary>
    Public Shared Function IsExist_DeliveryRun(ByVal sCode As String, ByVal lExistID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsDataSet As DataSet

            sSQL = GetSQL_DeliveryRun("WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND ID <> " & lExistID, typConnection)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Error_ is reported and then falls through to the final Return False, so a failed
            ' query is treated as "code not in use".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.Is_Empty
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Lookup used by the advanced text box. On a unique match it fills lID, sCode and sDescription
    ''' through ByRef and returns True; otherwise the outputs are left as passed and False is
    ''' returned. It builds its own connection from chlHandler instead of receiving one, so its SQL
    ''' uses the handler's current language.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim dtsCodes As DataSet
            Dim typConnection As LANTAVIA.Interfaces.IConnectionVars
            Dim typManageParameter As New ManageParameters.clsManageParameters

            typManageParameter.CentralHandler = chlHandler
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, typManageParameter)
            ' For Code or Description searches the query is wrapped in "SELECT TOP 2 * FROM
            ' (...)". At most two rows are fetched, which is enough to tell one match from
            ' several.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [DeliveryRun].[ID] "
            ' Code and Description come from GetSQL_MLField over the base and multilingual tables.
            ' The outer WHERE and the row reads refer to them as Code and Description, so the
            ' expressions built here must carry those names.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "DeliveryRun", "DeliveryRun_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "DeliveryRun", "DeliveryRun_ML", "Description")
            sSQL &= ", DeliveryRun.DepotID "

            sSQL &= ", DeliveryRun.AutoManifestTimeFrom "
            sSQL &= ", DeliveryRun.AutoManifestTimeTo "

            sSQL &= " FROM [DeliveryRun] "

            ' LEFT JOIN keeps runs that have no translation row for the current language; the ML
            ' field expressions decide what to show in that case.
            sSQL &= " LEFT JOIN [DeliveryRun_ML] "
            sSQL &= " ON [DeliveryRun_ML].[DeliveryRunID] = [DeliveryRun].[ID]"
            sSQL &= " AND [DeliveryRun_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search is neither wrapped nor restricted to active runs, so an inactive
                ' run can still be shown by its ID.
                sSQL &= " WHERE [DeliveryRun].[ID] = " & lID
            Else
                ' Code and Description searches consider active runs only. The outer WHERE
                ' compares the resolved, possibly translated, values.
                sSQL &= " WHERE DeliveryRun.Active = " & 1
                sSQL &= " ) As [DeliveryRun] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " Code = " & typConnection.dbcConnector.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " Description = " & typConnection.dbcConnector.Str2SQL(sDescription)
                End Select

                ' Val reads leading digits: "12" or "12abc" both give 12 and restrict the search
                ' to DepotID 12, while blank or non-numeric text gives 0 and leaves the depot
                ' unfiltered.
                If Val(sSearch1) > 0 Then
                    sSQL &= " AND DepotID = " & Val(sSearch1)
                End If
            End If
            dtsCodes = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCodes)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.Is_Empty
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    ' Two rows mean the code or description is ambiguous within the filter, so no
                    ' selection is made and False is returned.
                    If dtsCodes.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = dtsCodes.Tables(0).Rows(0).Item("Code")
                        sDescription = dtsCodes.Tables(0).Rows(0).Item("Description")
                        lID = dtsCodes.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If
            End Select
        Catch ex As Exception
            ' Unlike the other methods, errors here are reported with an exclamation style rather
            ' than a critical one.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Asks the database function dbo.GetNextAvailScheduleDate for the next schedulable date of one
    ''' run from dteStartDate, optionally for a warehouse. The Boolean is sent as 1 or 0; for
    ''' example, True with run 5 and warehouse 0 becomes "(5, &lt;date&gt;, 0, 1)". On an error, an
    ''' empty result or an exception, the start date itself is returned.
    ''' </summary>
    Public Shared Function GetNextAvailScheduleDate(ByVal lDeliveryRunID As Long, ByVal dteStartDate As Date, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lWarehouseID As Long = 0, Optional bDoNotUseCutOffTimes As Boolean = False) As Date
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet

            sSQL = String.Format("SELECT dbo.GetNextAvailScheduleDate({0}, {1}, {2}, {3}) AS SchedDate",
                                         lDeliveryRunID, typConnection.dbcConnector.Date2SQL(dteStartDate), lWarehouseID, If(bDoNotUseCutOffTimes = True, 1, 0))

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return dteStartDate
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    ' A NULL result returns Nothing, which for a Date is its minimum value. That
                    ' differs from the start date returned on errors, so callers must test for the
                    ' minimum date to detect that no date is available.
                    If IsDBNull(dtsData.Tables(0).Rows(0).Item("SchedDate")) Then
                        Return Nothing
                    Else
                        Return dtsData.Tables(0).Rows(0).Item("SchedDate")
                    End If
                Case LANTAVIA.Enums.TrueFalseErrorType.Is_Empty
                    Return dteStartDate
                Case Else
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dteStartDate
    End Function

    ''' <summary>
    ''' Same pattern as GetNextAvailScheduleDate but calls dbo.GetNextRecurringOrderScheduleDate and
    ''' has no cut-off flag. Here a NULL result, an empty dataset, an error or an exception all give
    ''' back dteStartDate, so "no date" cannot be told apart from the start date.
    ''' </summary>
    Public Shared Function GetNextRecurringOrderScheduleDate(ByVal lDeliveryRunID As Long, ByVal lWarehouseID As Long, ByVal dteStartDate As Date, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Date
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet

            sSQL = String.Format("SELECT dbo.GetNextRecurringOrderScheduleDate({0}, {1}, {2}) AS SchedDate",
                                         lDeliveryRunID, typConnection.dbcConnector.Date2SQL(dteStartDate), lWarehouseID)

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return dteStartDate
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    If IsDBNull(dtsData.Tables(0).Rows(0).Item("SchedDate")) Then
                        Return dteStartDate
                    Else
                        Return dtsData.Tables(0).Rows(0).Item("SchedDate")
                    End If
                Case Else
                    Return dteStartDate
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return dteStartDate
        End Try
    End Function

    ''' <summary>
    ''' Picks the active, schedulable run for a postcode (and suburb, when given) with the earliest
    ''' next schedule date from dteStartDate. The chosen date is stored in _NextAvailDate. The run
    ''' with ID lDefaultID is kept even when it has no date. If nothing qualifies, the unfilled
    ''' entity is returned.
    ''' </summary>
    Public Shared Function GetNextAvailDeliveryRun(ByVal sPostCode As String, ByVal sSuburb As String, ByVal dteStartDate As Date, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lDefaultID As Long = 0, Optional lWarehouseID As Long = 0) As LANTAVIA.Entities.cls_DeliveryRun
        Dim typDeliveryRun As New LANTAVIA.Entities.cls_DeliveryRun
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet

            sSQL &= "SELECT TOP 2 * FROM ( "
            sSQL &= "SELECT DeliveryRun.* "
            ' The fourth argument is 1, the same value GetNextAvailScheduleDate sends when
            ' bDoNotUseCutOffTimes is True. Every candidate's date is computed per row inside the
            ' query.
            sSQL &= ", dbo.GetNextavailScheduleDate(DeliveryRun.ID, " & typConnection.dbcConnector.Date2SQL(dteStartDate) & "," & lWarehouseID & ", 1) AS SchedDate"
            ' DefaultEntry is 1 only for the run whose ID equals lDefaultID. With the default of 0
            ' it marks nothing unless a run has ID 0.
            sSQL &= ", CASE WHEN DeliveryRun.ID = " & lDefaultID & " THEN 1 ELSE 0 END AS DefaultEntry "
            sSQL &= " FROM DeliveryRun "
            sSQL &= " INNER JOIN DeliveryRunPostCode ON DeliveryRunPostCode.DeliveryRunID = DeliveryRun.ID "
            sSQL &= " AND DeliveryRunPostCode.PostCode = " & typConnection.dbcConnector.Str2SQL(sPostCode)
            If sSuburb.Trim > "" Then
                ' A blank suburb drops the suburb test, so any suburb under the postcode matches;
                ' GetDeliveryRunFromPostcode relies on this for its fallback.
                sSQL &= " AND DeliveryRunPostCode.Suburb = " & typConnection.dbcConnector.Str2SQL(sSuburb)
            End If
            sSQL &= " WHERE DeliveryRun.Active = 1 AND DeliveryRun.DoNotScheduleFlag = 0 "
            ' Rows survive if they have a date or are the default. Under SQL Server ordering, NULL
            ' sorts before any date in ascending order, so a default run without a date comes
            ' first. When dates tie, DefaultEntry DESC puts the default ahead. Only the first of
            ' the two rows fetched is used.
            sSQL &= " ) AS DeliveryRuns WHERE SchedDate IS NOT NULL OR DefaultEntry = 1 ORDER BY SchedDate, DefaultEntry DESC "
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    ' DeliveryRun.* supplies every column Populate_DeliveryRun reads by name, so
                    ' the extra SchedDate and DefaultEntry columns do not disturb it.
                    typDeliveryRun = Populate_DeliveryRun(dtsData, typConnection)
                    ' When the winning row has no date, _NextAvailDate keeps the entity's default.
                    If IsDBNull(dtsData.Tables(0).Rows(0).Item("SchedDate")) = False Then
                        typDeliveryRun._NextAvailDate = dtsData.Tables(0).Rows(0).Item("SchedDate")
                    End If
                Case Else

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDeliveryRun
    End Function


    ''' <summary>
    ''' Steps forward from dteStartDate, not counting the start day, until iNumWorkingDays days that
    ''' are marked valid in the delivery cycle setup have been passed, and returns the last of them.
    ''' Example with Monday to Friday valid: starting on a Friday with 2 days skips Saturday and
    ''' Sunday, counts Monday as 1 and Tuesday as 2, and returns Tuesday. Zero or a negative count
    ''' returns the start date unchanged.
    ''' </summary>
    Public Shared Function GetAdvanceWorkingDay(ByVal dteStartDate As Date, ByVal iNumWorkingDays As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Date
        Dim dteTmpDate As Date
        Dim iWorkingDaysCount As Integer
        Try
            Dim typDeliveryCycleSetup As LANTAVIA.Entities.cls_TMS_DelivCycleSetup = clsDelivCycleSetup.GetTMS_DelivCycleSetup("", typConnection)
            ' With no cycle setup record (ID 0), the result is simply two calendar days later,
            ' whatever iNumWorkingDays is.
            If typDeliveryCycleSetup.ID = 0 Then
                Return dteStartDate.AddDays(2)
            Else
                dteTmpDate = dteStartDate
                Do While iWorkingDaysCount < iNumWorkingDays
                    dteTmpDate = dteTmpDate.AddDays(1)
                    Dim bDayValid As Boolean = False
                    Select Case dteTmpDate.DayOfWeek
                        Case DayOfWeek.Monday
                            bDayValid = typDeliveryCycleSetup.Monday_Valid = LANTAVIA.Enums.YesNoType.Yes_
                        Case DayOfWeek.Tuesday
                            bDayValid = typDeliveryCycleSetup.Tuesday_Valid = LANTAVIA.Enums.YesNoType.Yes_
                        Case DayOfWeek.Wednesday
                            bDayValid = typDeliveryCycleSetup.Wednesday_Valid = LANTAVIA.Enums.YesNoType.Yes_
                        Case DayOfWeek.Thursday
                            bDayValid = typDeliveryCycleSetup.Thursday_Valid = LANTAVIA.Enums.YesNoType.Yes_
                        Case DayOfWeek.Friday
                            bDayValid = typDeliveryCycleSetup.Friday_valid = LANTAVIA.Enums.YesNoType.Yes_
                        Case DayOfWeek.Saturday
                            bDayValid = typDeliveryCycleSetup.Saturday_valid = LANTAVIA.Enums.YesNoType.Yes_
                        Case DayOfWeek.Sunday
                            bDayValid = typDeliveryCycleSetup.Sunday_valid = LANTAVIA.Enums.YesNoType.Yes_
                    End Select

                    ' Only days whose flag equals Yes_ are counted; every other day is stepped
                    ' over.
                    If bDayValid = True Then iWorkingDaysCount += 1
                Loop

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dteTmpDate
    End Function

    ''' <summary>
    ''' Returns True when any of the run's configured days falls on the given weekday. Each run day
    ''' stores OffsetDays from the cycle setup's StartDate. For example, a Monday start with
    ''' OffsetDays 3 gives Thursday. A run with no days gives False.
    ''' </summary>
    Public Shared Function IsDayInSDeliveryRun(ByVal iDay As DayOfWeek, ByVal lDeliveryRunID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim typDeliveryCycleSetup As LANTAVIA.Entities.cls_TMS_DelivCycleSetup = clsDelivCycleSetup.GetTMS_DelivCycleSetup("", typConnection)
            Dim lstDeliveryRunDays As List(Of LANTAVIA.Entities.cls_DeliveryRunDay)
            Dim dteCalcDate As Date
            lstDeliveryRunDays = clsDeliveryRunDay.GetDeliveryRunDaysList(lDeliveryRunID, typConnection)

            For Each typDeliveryRunDay As LANTAVIA.Entities.cls_DeliveryRunDay In lstDeliveryRunDays
                dteCalcDate = typDeliveryCycleSetup.StartDate
                dteCalcDate = dteCalcDate.AddDays(typDeliveryRunDay.OffsetDays)
                If dteCalcDate.DayOfWeek = iDay Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Decides whether an order fits on an open manifest for its run on datCheckDate. When one
    ''' fits, its ID is stored in _PreferredManifestID and True is returned. No run or no lines
    ''' gives False, no open manifest gives True, and open manifests that cannot take the load give
    ''' False.
    ''' </summary>
    Public Shared Function CheckFleetCapacity(ByVal typSalesOrder As LANTAVIA.Entities.cls_SalesOrder, ByVal datCheckDate As Date, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String
            Dim dtsData As DataSet
            Dim lExcludeConsignmentID As Long
            If typSalesOrder.DeliveryRunID = 0 Then Return False
            If typSalesOrder.SalesOrderLines.Count = 0 Then Return False
            Dim iExcludeTotalWeight, iExcludeTotalCubic, iWeightToAssign, iCubicToAssign As Decimal
            Dim iAssignedWeight, iAssignedCubic, iCapacityWeight, iCapacityCubic As Decimal
            For Each typSOLine As LANTAVIA.Entities.cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                ' The per-unit volume and weight are multiplied by QtyOrdered and summed over all
                ' lines; for example, 3 units of 2.5 kg add 7.5 kg.
                iCubicToAssign += typSOLine._ProductVolume * typSOLine.QtyOrdered
                iWeightToAssign += typSOLine._ProductWeight * typSOLine.QtyOrdered
            Next
            ' The consignment to leave out of each manifest's existing load is taken from the
            ' first order line only.
            lExcludeConsignmentID = typSalesOrder.SalesOrderLines(0).ConsignmentID

            sSQL = "SELECT TMS_Manifest.ID FROM TMS_Manifest"
            sSQL &= vbCrLf & "LEFT JOIN TMS_ManifestDeliveryRun ON TMS_ManifestDeliveryRun.ManifestID = TMS_Manifest.ID"
            ' A manifest matches when the run is its own run or is linked through
            ' TMS_ManifestDeliveryRun. Because of the LEFT JOIN, a manifest with several link rows
            ' can appear more than once.
            sSQL &= vbCrLf & "WHERE (TMS_Manifest.DeliveryRunID = " & typSalesOrder.DeliveryRunID & " OR TMS_ManifestDeliveryRun.DeliveryRunID = " & typSalesOrder.DeliveryRunID & ")"
            ' Casting EstStartDateTime to DATE compares the calendar day only, so any start time
            ' on datCheckDate matches.
            sSQL &= vbCrLf & "AND CAST(EstStartDateTime AS DATE) = " & typConnection.dbcConnector.Date2SQL(datCheckDate)
            sSQL &= vbCrLf & "AND TMS_Manifest.StatusID = " & clsTMS_Manifest.GetManifestStatusID(e_ManifestStatus.Open, typConnection)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    For Each dtrData As DataRow In dtsData.Tables(0).Rows
                        Dim lManifestID As Long = dtrData.Item("ID")
                        ' Per manifest line, the item line's weight and cubic are used when
                        ' CNItemLineID is greater than 0; otherwise the consignment line's values
                        ' are used. ISNULL turns a manifest with no other lines into 0 rather than
                        ' NULL.
                        sSQL = " SELECT ISNULL(SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Weight ELSE TMS_ConsignmentLine.Weight END), 0) AS [TotalWeight] "
                        sSQL &= vbCrLf & ", ISNULL(SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Cubic ELSE TMS_ConsignmentLine.Cubic END), 0) AS [TotalCubic] "
                        sSQL &= vbCrLf & " FROM [TMS_ManifestLine] AS ManifestLine"
                        ' The extra condition CNItemLineID = 0 stops item-level manifest lines
                        ' from also pulling in whole consignment lines, which would count their
                        ' load twice.
                        sSQL &= vbCrLf & " LEFT JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = ManifestLine.ConsignmentID AND ManifestLine.CNItemLineID = 0"
                        sSQL &= vbCrLf & " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = ManifestLine.CNItemLineID"
                        sSQL &= vbCrLf & " LEFT JOIN TMS_ConsignmentLine AS CNLine ON CNLine.ID = TMS_CNItemLine.ConsignmentLineID "
                        sSQL &= vbCrLf & " WHERE ManifestLine.ManifestID = " & lManifestID
                        ' The order's own consignment is excluded so that, on a re-check, its
                        ' current load on the manifest is not added on top of the amounts being
                        ' assigned.
                        sSQL &= vbCrLf & " AND ManifestLine.ConsignmentID <> " & lExcludeConsignmentID
                        Dim dsExclude As DataSet
                        dsExclude = typConnection.dbcConnector.GetDataSet(sSQL)
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dsExclude)
                            Case LANTAVIA.Enums.TrueFalseErrorType.False_
                                iExcludeTotalWeight = dsExclude.Tables(0).Rows(0).Item("TotalWeight")
                                iExcludeTotalCubic = dsExclude.Tables(0).Rows(0).Item("TotalCubic")
                        End Select
                        ' Capacity is the sum over every fleet entry assigned to the manifest; a
                        ' manifest with no fleet gives 0 and cannot accept any positive load.
                        sSQL = "SELECT ISNULL(SUM(Fleet.WeightCapacity), 0) AS Weight"
                        sSQL &= vbCrLf & " , ISNULL(SUM(Fleet.CubicCapacity), 0) AS Cubic"
                        sSQL &= vbCrLf & "FROM TMS_ManifestFleet"
                        sSQL &= vbCrLf & " LEFT JOIN Fleet on TMS_ManifestFleet.FleetID = Fleet.ID"
                        sSQL &= vbCrLf & " WHERE ManifestID = " & DirectCast(dtrData.Item("id"), Long)
                        Dim dsFleet As DataSet
                        dsFleet = typConnection.dbcConnector.GetDataSet(sSQL)
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dsFleet)
                            Case LANTAVIA.Enums.TrueFalseErrorType.False_
                                iCapacityWeight = dsFleet.Tables(0).Rows(0).Item("Weight")
                                iCapacityCubic = dsFleet.Tables(0).Rows(0).Item("Cubic")

                        End Select
                        ' if the fleet has capacity for this item then assign to this Manifest
                        If ((iExcludeTotalWeight - iAssignedWeight) + iWeightToAssign <= iCapacityWeight AndAlso (iExcludeTotalCubic - iAssignedCubic) + iCubicToAssign <= iCapacityCubic) Then
                            ' Reached when both weight and cubic fit. For example, 800 kg from
                            ' other consignments plus 150 kg for this order is 950 kg, within a
                            ' 1000 kg capacity. The first fitting manifest in query order wins.
                            typSalesOrder._PreferredManifestID = lManifestID
                            Return True
                        End If
                    Next
                Case LANTAVIA.Enums.TrueFalseErrorType.Is_Empty
                    ' With no open manifest for that run and day, the order is accepted without
                    ' setting a preferred manifest.
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
