' Maps rows of the PickupDeliveryArea table to and from the cls_PickupDeliveryArea entity. Read
' paths build one SELECT in GetSQL_PickupDeliveryArea, which joins the per-language, depot and
' zone tables. Its dataset goes to Populate_PickupDeliveryArea, which depends on that query's
' column aliases. Write paths build INSERT, UPDATE or DELETE text in the GetSQL_* methods.
' InsertPickupDeliveryArea and UpdatePickupDeliveryArea run that text in one connector transaction
' together with clsPickupDeliveryAreaDepot.SaveAreaDepots, and commit only when the steps that
' follow report success. Failures are reported through the handler on typConnection and reach the
' caller as an empty entity, False, or a substitute SQL string rather than as exceptions.
Imports CommunicationVariables
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Imports VB = Microsoft.VisualBasic
Imports LANTAVIA.Utils

''' <summary>
''' Every member except GetDetails is Shared, so callers use the class without an instance; an
''' instance is needed only where it is handed over as an AdvancedTextBox.iGetDetails provider.
''' </summary>
Public Class clsPickupDeliveryArea
    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Turns row lRow of the first table into an entity. The dataset must carry the aliased columns
    ''' DepotCode, DepotName, DeliveryZoneCode and DeliveryZoneDescription that
    ''' GetSQL_PickupDeliveryArea produces; otherwise the column lookup throws and the catch returns
    ''' whatever was filled before it.
    ''' </summary>
    Public Shared Function Populate_PickupDeliveryArea(ByVal dstDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_PickupDeliveryArea
        Dim typPickupDeliveryArea As New LANTAVIA.Entities.cls_PickupDeliveryArea
        Dim typDataRow As DataRow
        Dim tfetType As LANTAVIA.Enums.TrueFalseErrorType

        Try
            ' A connector failure is reported, while an empty dataset is returned silently. In
            ' both cases the caller gets the freshly constructed entity, so "not found" is
            ' recognised by its unchanged ID, as IsExist_PickupDeliveryArea does.
            tfetType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            Select Case tfetType
                Case LANTAVIA.Enums.TrueFalseErrorType.FunctionFailure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
                    Return typPickupDeliveryArea
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    'problem!
                    Return typPickupDeliveryArea
            End Select
            ' lRow defaults to 0, so callers that pass nothing get the first row even when the
            ' query matched several.
            typDataRow = dstDataset.Tables(0).Rows(lRow)
            ' For each column in datarow
            With typPickupDeliveryArea
                ' CLng and CType throw on a DBNull, and the catch then hands back a partly
                ' populated entity. Text columns don't fail, because DBNull.ToString gives an
                ' empty string.
                .ID = CLng(typDataRow.Item("ID"))
                .Code = typDataRow.Item("Code").ToString()
                .Description = typDataRow.Item("Description").ToString()
                .DepotID = CLng(typDataRow.Item("DepotID"))
                .DeliveryZoneID = CLng(typDataRow.Item("DeliveryZoneID"))
                .Notes = typDataRow.Item("Notes").ToString()
                .Active = CType(typDataRow.Item("Active"), LANTAVIA.Enums.YesNoType)
                ' Only LastUpdated is null-checked, so a null date leaves the entity's own default
                ' in place instead of failing.
                If IsDBNull(typDataRow.Item("LastUpdated")) = False Then .LastUpdated = CDate(typDataRow.Item("LastUpdated"))
                .UserDef1 = typDataRow.Item("UserDef1").ToString()
                .UserDef2 = typDataRow.Item("UserDef2").ToString()
                .UserDef3 = typDataRow.Item("UserDef3").ToString()
                .UserDef4 = typDataRow.Item("UserDef4").ToString()
                .OnforwardFlag = CType(typDataRow.Item("OnforwardFlag"), LANTAVIA.Enums.YesNoType)
                .OnforwarderID = CLng(typDataRow.Item("OnforwarderID"))
                .DepotFlag = CType(typDataRow.Item("DepotFlag"), LANTAVIA.Enums.YesNoType)
                .SubcontractorID = CLng(typDataRow.Item("SubcontractorID"))
                .DeliveryRunID = CLng(typDataRow.Item("DeliveryRunID"))
                ' MetroLocationFlag is read as a Boolean here but written back through
                ' BooleanToYesNo in the SQL builders, so the two conversions must stay in step.
                .MetroLocationFlag = CBool(typDataRow.Item("MetroLocationFlag"))

                ' These underscore fields come from the LEFT JOINed depot and zone tables; when no
                ' depot or zone matches they arrive as null and become empty strings.
                ._DepotCode = typDataRow.Item("DepotCode").ToString()
                ._DepotName = typDataRow.Item("DepotName").ToString()
                ._DeliveryZoneCode = typDataRow.Item("DeliveryZoneCode").ToString()
                ._DeliveryZoneDesc = typDataRow.Item("DeliveryZoneDescription").ToString()
            End With
            typDataRow = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try
        Return typPickupDeliveryArea
    End Function
    ''' <summary>
    ''' Builds the full UPDATE that writes every column, including the text fields Code,
    ''' Description, Notes and UserDef1 to UserDef4, keyed on ID alone.
    ''' </summary>
    Public Shared Function GetSQL_Update_PickupDeliveryArea(ByVal typPickupDeliveryArea As LANTAVIA.Entities.cls_PickupDeliveryArea, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPickupDeliveryArea
                ' An empty Code is reported to the handler, and an empty string is returned in
                ' place of any SQL.
                If (.Code = "") Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", VB.MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [PickupDeliveryArea] "
                sSQL &= " SET "
                ' Text values go through Str2SQL, while IDs and YesNoType flags are concatenated
                ' directly without quoting.
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [DepotID] = " & .DepotID
                sSQL &= ", [DeliveryZoneID] = " & .DeliveryZoneID
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL &= ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL &= ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL &= ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL &= ", [OnforwardFlag] = " & .OnforwardFlag
                sSQL &= ", [OnforwarderID] = " & .OnforwarderID
                sSQL &= ", [DepotFlag] = " & .DepotFlag
                sSQL &= ", [SubcontractorID] = " & .SubcontractorID
                sSQL &= ", [DeliveryRunID] = " & .DeliveryRunID
                sSQL &= ", [MetroLocationFlag] = " & clsCommonFunctions.BooleanToYesNo(.MetroLocationFlag, typConnection)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = " & .ID
            End With
        Catch ex As Exception
            ' On an exception the caller receives a call to the LogCriticalError procedure named
            ' after this method, for example EXEC LogCriticalError
            ' 'GetSQL_Update_PickupDeliveryArea', so executing the result logs instead of changing
            ' data.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_PickupDeliveryArea = sSQL
    End Function
    ''' <summary>
    ''' Same UPDATE minus Code, Description, Notes and UserDef1 to UserDef4, so the base row's text
    ''' columns stay as they are. UpdatePickupDeliveryArea uses it when those texts go to the
    ''' per-language update instead.
    ''' </summary>
    Public Shared Function GetSQL_Update_PickupDeliveryArea_NonML(ByVal typPickupDeliveryArea As LANTAVIA.Entities.cls_PickupDeliveryArea, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPickupDeliveryArea
                ' Code is still required even though this statement never writes it.
                If (.Code = "") Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", VB.MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [PickupDeliveryArea] "
                sSQL &= " SET "

                ' DepotID now opens the SET list, so it alone carries no leading comma; moving it
                ' means moving that rule too.
                sSQL &= " [DepotID] = " & .DepotID
                sSQL &= ", [DeliveryZoneID] = " & .DeliveryZoneID

                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= ", [OnforwardFlag] = " & .OnforwardFlag
                sSQL &= ", [OnforwarderID] = " & .OnforwarderID
                sSQL &= ", [DepotFlag] = " & .DepotFlag
                sSQL &= ", [SubcontractorID] = " & .SubcontractorID
                sSQL &= ", [DeliveryRunID] = " & .DeliveryRunID
                sSQL &= ", [MetroLocationFlag] = " & clsCommonFunctions.BooleanToYesNo(.MetroLocationFlag, typConnection)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = " & .ID
            End With
        Catch ex As Exception
            ' As in the full update, an exception yields an EXEC LogCriticalError call carrying
            ' this method's name.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, VB.MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_PickupDeliveryArea_NonML = sSQL
    End Function
    ''' <summary>
    ''' Builds an INSERT that writes the text columns to the base row whatever the current language.
    ''' The ID column is omitted, and InsertPickupDeliveryArea reads the new key from the connector
    ''' afterwards.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PickupDeliveryArea(ByVal typPickupDeliveryArea As LANTAVIA.Entities.cls_PickupDeliveryArea, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPickupDeliveryArea
                If (.Code = "") Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", VB.MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " INSERT INTO [PickupDeliveryArea] "
                sSQL &= " ( "
                ' The column list and the VALUES list below are matched by position only, so a
                ' column added or moved here must be added or moved at the same place in both
                ' lists.
                sSQL &= "  [Code]"
                sSQL &= ", [Description]"
                sSQL &= ", [DepotID]"
                sSQL &= ", [DeliveryZoneID]"
                sSQL &= ", [Notes]"
                sSQL &= ", [Active]"
                sSQL &= ", [LastUpdated]"
                sSQL &= ", [UserDef1]"
                sSQL &= ", [UserDef2]"
                sSQL &= ", [UserDef3]"
                sSQL &= ", [UserDef4]"
                sSQL &= ", [OnforwardFlag]"
                sSQL &= ", [OnforwarderID]"
                sSQL &= ", [DepotFlag]"
                sSQL &= ", [SubcontractorID]"
                sSQL &= ", [DeliveryRunID]"
                sSQL &= ", [MetroLocationFlag]"
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .DepotID
                sSQL &= ", " & .DeliveryZoneID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .Active
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL &= ", " & .OnforwardFlag
                sSQL &= ", " & .OnforwarderID
                sSQL &= ", " & .DepotFlag
                sSQL &= ", " & .SubcontractorID
                sSQL &= ", " & .DeliveryRunID
                sSQL &= ", " & clsCommonFunctions.BooleanToYesNo(.MetroLocationFlag, typConnection)

                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_PickupDeliveryArea = sSQL
    End Function
    ''' <summary>
    ''' Deletes by ID only; Code is not validated here, and the statement names no other table.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PickupDeliveryArea(ByVal typPickupDeliveryArea As LANTAVIA.Entities.cls_PickupDeliveryArea, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [PickupDeliveryArea] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPickupDeliveryArea.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_PickupDeliveryArea = sSQL
    End Function
    ''' <summary>
    ''' Wraps the joined SELECT in a derived table, also named PickupDeliveryArea, and appends
    ''' sCondition verbatim, so the condition filters the projected columns, including aliases such
    ''' as DepotCode. sCondition must bring its own keyword and leading space; for example,
    ''' GetPickupDeliveryArea(5) produces "...) AS PickupDeliveryArea  WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_PickupDeliveryArea(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [PickupDeliveryArea].[ID]"
            ' Code, Description, Notes and UserDef1 to UserDef4 come through GetSQL_MLField with
            ' base and per-language aliases plus an output alias. A WHERE on [Code] therefore
            ' compares against that output column, not PickupDeliveryArea.[Code] directly.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "PickupDeliveryArea", "PickupDeliveryArea_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "PickupDeliveryArea", "PickupDeliveryArea_ML", "Description")
            sSQL &= ", PickupDeliveryArea.[DepotID]"
            sSQL &= ", PickupDeliveryArea.[DeliveryZoneID]"
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "PickupDeliveryArea", "PickupDeliveryArea_ML", "Notes")
            sSQL &= ", PickupDeliveryArea.[Active]"
            sSQL &= ", PickupDeliveryArea.[LastUpdated]"
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef1", "PickupDeliveryArea", "PickupDeliveryArea_ML", "UserDef1")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef2", "PickupDeliveryArea", "PickupDeliveryArea_ML", "UserDef2")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef3", "PickupDeliveryArea", "PickupDeliveryArea_ML", "UserDef3")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef4", "PickupDeliveryArea", "PickupDeliveryArea_ML", "UserDef4")
            sSQL &= ", PickupDeliveryArea.[OnforwardFlag]"
            sSQL &= ", PickupDeliveryArea.[OnforwarderID]"
            sSQL &= ", PickupDeliveryArea.[DepotFlag]"
            sSQL &= ", PickupDeliveryArea.[SubcontractorID]"
            sSQL &= ", PickupDeliveryArea.[DeliveryRunID]"
            sSQL &= ", PickupDeliveryArea.[MetroLocationFlag]"
            ' The output names DepotCode, DepotName, DeliveryZoneCode and DeliveryZoneDescription
            ' are exactly the ones Populate_PickupDeliveryArea reads, so renaming one here
            ' requires the same change there.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Depot", "Depot_ML", "DepotCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "Depot", "Depot_ML", "DepotName")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "DelZone", "DelZone_ML", "DeliveryZoneCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "DelZone", "DelZone_ML", "DeliveryZoneDescription")
            sSQL &= " FROM [PickupDeliveryArea] "
            ' Each LEFT JOIN keeps the area even when no depot, zone or per-language row matches.
            ' The language filter sits in the ON clause, so a missing per-language row does not
            ' drop the area from the result.
            sSQL &= " LEFT JOIN [PickupDeliveryArea_ML] ON [PickupDeliveryArea_ML].[PickupDeliveryAreaID] = [PickupDeliveryArea].[ID] "
            ' Chr(13) only separates the appended clauses; the next clause's own leading space
            ' keeps the SQL valid either way.
            sSQL &= "     AND [PickupDeliveryArea_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & Chr(13)

            sSQL &= " LEFT JOIN TMS_Depot AS Depot ON Depot.ID = PickupDeliveryArea.DepotID "
            sSQL &= " LEFT JOIN TMS_Depot_ML AS Depot_ML ON Depot_ML.DepotID = Depot.ID "
            sSQL &= "     AND Depot_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & Chr(13)

            ' The delivery zone is looked up in the PARAM table by DeliveryZoneID, with its
            ' per-language text joined from Param_ML.
            sSQL &= " LEFT JOIN PARAM AS DelZone ON PickupDeliveryArea.DeliveryZoneID = DelZone.ID "
            sSQL &= " LEFT JOIN Param_ML AS DelZone_ML ON DelZone_ML.ParamID = DelZone.ID "
            sSQL &= "     AND DelZone_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & Chr(13)

            sSQL &= ") AS PickupDeliveryArea "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try
        GetSQL_PickupDeliveryArea = sSQL
    End Function
    ''' <summary>
    ''' Turns the ID into a search clause and forwards it to the String overload; an unknown ID
    ''' gives back an entity with no row loaded.
    ''' </summary>
    Public Shared Function GetPickupDeliveryArea(ByVal lPickupDeliveryAreaID As Long, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_PickupDeliveryArea
        Dim typPickupDeliveryArea As New LANTAVIA.Entities.cls_PickupDeliveryArea
        Try
            typPickupDeliveryArea = GetPickupDeliveryArea(" WHERE [ID] = " & lPickupDeliveryAreaID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try
        GetPickupDeliveryArea = typPickupDeliveryArea
    End Function
    ''' <summary>
    ''' Runs GetSQL_PickupDeliveryArea with sSearchClause and loads only the first returned row. A
    ''' clause matching several areas therefore yields one of them, with no defined order.
    ''' </summary>
    Public Shared Function GetPickupDeliveryArea(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_PickupDeliveryArea
        Dim dstDataSet As DataSet
        Dim sSQL As String = ""
        Dim typPickupDeliveryArea As New LANTAVIA.Entities.cls_PickupDeliveryArea
        Dim tfetType As LANTAVIA.Enums.TrueFalseErrorType

        Try
            sSQL = GetSQL_PickupDeliveryArea(sSearchClause, typConnection)
            dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Emptiness is checked here before Populate_PickupDeliveryArea is called, so a
            ' connector failure is reported under this method's name.
            tfetType = typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
            Select Case tfetType
                Case LANTAVIA.Enums.TrueFalseErrorType.FunctionFailure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
                    Return typPickupDeliveryArea
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    'problem!
                    Return typPickupDeliveryArea
            End Select
            typPickupDeliveryArea = Populate_PickupDeliveryArea(dstDataSet, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try
        GetPickupDeliveryArea = typPickupDeliveryArea
    End Function
    Public Shared Function UpdatePickupDeliveryArea(ByVal typPickupDeliveryArea As LANTAVIA.Entities.cls_PickupDeliveryArea, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSucceeded As Boolean = False
        Dim bCommence As Boolean
        Try
            Dim sSQL As String = ""
            ' The full update runs when the display-only setting is on or the current language is
            ' the default one. Otherwise the text columns are left to the per-language update
            ' below. Exactly one of the two paths writes them, because the later condition is the
            ' exact inverse of this one.
            If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSQL = GetSQL_Update_PickupDeliveryArea(typPickupDeliveryArea, typConnection)
            Else
                sSQL = GetSQL_Update_PickupDeliveryArea_NonML(typPickupDeliveryArea, typConnection)
            End If
            ' Statements from here to the commit run inside one connector transaction, and every
            ' failure branch below rolls it back.
            typConnection.dbcConnector.BeginTransaction()
            bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSucceeded = True And (sysInfo.MultiLingualDisplayOnly = False And typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID) Then
                ' A False result from the per-language update falls into the shared
                ' rollback-and-report branch below.
                bSucceeded = clsPickupDeliveryArea_ML.Update_PickupDeliveryArea_ML(typPickupDeliveryArea, typConnection)
            End If
            If bSucceeded Then
                ' Depot links are saved only after the area row succeeded, and their result gates
                ' the commit.
                bSucceeded = clsPickupDeliveryAreaDepot.SaveAreaDepots(typPickupDeliveryArea, typConnection)
            End If
            ' Commit is attempted only when all earlier steps succeeded; a failed commit falls
            ' into the same rollback-and-report branch.
            If bSucceeded Then bSucceeded = typConnection.dbcConnector.CommitTransaction()
            If bSucceeded = True Then
                bCommence = True
            Else
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
                bCommence = False
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
            ' Exit Function returns the Boolean default, so an exception reads as False to the
            ' caller.
            Exit Function
        End Try
        UpdatePickupDeliveryArea = bCommence
    End Function
    ''' <summary>
    ''' Inserts the base row, copies the connector's Identity into the entity's ID and then saves
    ''' the depot links, all in one transaction. The ID set on the passed entity is not reset if a
    ''' later step fails.
    ''' </summary>
    Public Shared Function InsertPickupDeliveryArea(ByVal typPickupDeliveryArea As LANTAVIA.Entities.cls_PickupDeliveryArea, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSucceeded As Boolean = False
        Dim bCommence As Boolean
        Try
            Dim sSQL As String = ""
            ' A failed BeginTransaction skips the insert and goes straight to the
            ' rollback-and-report branch.
            bSucceeded = typConnection.dbcConnector.BeginTransaction()
            If bSucceeded Then
                sSQL = GetSQL_Insert_PickupDeliveryArea(typPickupDeliveryArea, typConnection)
                bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bSucceeded Then
                    ' Identity is read right after the insert, so SaveAreaDepots receives the
                    ' entity with its new key.
                    typPickupDeliveryArea.ID = typConnection.dbcConnector.Identity
                End If
            End If
            If bSucceeded Then
                bSucceeded = clsPickupDeliveryAreaDepot.SaveAreaDepots(typPickupDeliveryArea, typConnection)
            End If
            If bSucceeded Then bSucceeded = typConnection.dbcConnector.CommitTransaction()
            If bSucceeded = True Then
                bCommence = True
            Else
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
                bCommence = False
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
            Exit Function
        End Try
        InsertPickupDeliveryArea = bCommence
    End Function

    ''' <summary>
    ''' Tells whether any area other than lExceptID is marked as the depot area (DepotFlag = 1) for
    ''' lDepotID. A failed query also returns True, so a save guarded by this check is blocked
    ''' rather than allowed when the database cannot answer. An exception instead ends with False.
    ''' </summary>
    Public Shared Function IsExistDepotArea(ByVal lDepotID As Long, ByVal lExceptID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT ID FROM PickupDeliveryArea WHERE DepotID = " & lDepotID
            sSQL &= " AND DepotFlag = " & 1
            ' Passing the area's own ID keeps an edited depot area from matching itself; new
            ' records pass 0, as IsExist_PickupDeliveryArea does by default.
            sSQL &= " AND ID <> " & lExceptID

            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dstDataset))
                Case LANTAVIA.Enums.TrueFalseErrorType.FunctionFailure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
            Exit Function
        End Try
        ' Reached only when the query ran and found no rows, because the exception path leaves
        ' through Exit Function.
        IsExistDepotArea = False
    End Function
    ''' <summary>
    ''' Checks for another area with the same Code, ignoring lExceptID. The clause runs against the
    ''' derived table, so [Code] is the output column built by GetSQL_MLField for the current
    ''' language. Found means the loaded ID is above 0; any failure leaves bExist False.
    ''' </summary>
    Public Shared Function IsExist_PickupDeliveryArea(sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bExist As Boolean = False
        Try
            If GetPickupDeliveryArea(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection).ID > 0 Then
                bExist = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try
        IsExist_PickupDeliveryArea = bExist
    End Function
    ''' <summary>
    ''' Instance implementation used by AdvancedTextBox lookups. It hands the table, code and
    ''' description column names to clsCommonFunctions.GetDetail and passes the ByRef lID, sCode and
    ''' sDescription straight through. sSearch1 and sSearch2 are not passed on. Errors are shown
    ''' with the exclamation style and return False.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "PickupDeliveryArea", "Code", "Description", True, "PickupDeliveryAreaID", chlHandler)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads both areas by ID and returns True when their DepotID values are equal; any exception
    ''' returns False.
    ''' </summary>
    Public Shared Function CompareDepots(ByVal lSenderAreaID As Long, ByVal lReceiverAreaID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim typSenderArea As New LANTAVIA.Entities.cls_PickupDeliveryArea
            Dim typReceiverArea As New LANTAVIA.Entities.cls_PickupDeliveryArea
            typSenderArea = clsPickupDeliveryArea.GetPickupDeliveryArea(lSenderAreaID, typConnection)
            typReceiverArea = clsPickupDeliveryArea.GetPickupDeliveryArea(lReceiverAreaID, typConnection)
            If typSenderArea.DepotID = typReceiverArea.DepotID Then
                bResult = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Exclamation)
            Return False
        End Try
        CompareDepots = bResult
    End Function

    ''' <summary>
    ''' Finds the area flagged as the depot area for lDepotID using the same joined query as
    ''' GetPickupDeliveryArea. If several areas are flagged, only the first row is returned.
    ''' </summary>
    Public Shared Function GetDepotArea(lDepotID As Long, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_PickupDeliveryArea
        Dim dstDataSet As DataSet
        Dim sSQL As String = ""
        Dim typPickupDeliveryArea As New LANTAVIA.Entities.cls_PickupDeliveryArea
        Dim tfetType As LANTAVIA.Enums.TrueFalseErrorType

        Try
            ' YesNoType.Yes is concatenated into the filter as an enum value, in the same way the
            ' SQL builders write the flag columns.
            sSQL = GetSQL_PickupDeliveryArea("" & " WHERE DepotID = " & lDepotID & " AND   DepotFlag = " & LANTAVIA.Enums.YesNoType.Yes, typConnection)
            dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            tfetType = typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
            Select Case tfetType
                Case LANTAVIA.Enums.TrueFalseErrorType.FunctionFailure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
                    Return typPickupDeliveryArea
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    'problem!
                    Return typPickupDeliveryArea
            End Select
            typPickupDeliveryArea = Populate_PickupDeliveryArea(dstDataSet, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try
        GetDepotArea = typPickupDeliveryArea
    End Function

    ''' <summary>
    ''' Returns True when the depot is acceptable for the area by either route: a
    ''' PickupDeliveryAreaDepot row linking them with IsDefault = 1, or the area's own DepotID.
    ''' UNION ALL only has to produce some row, so duplicates between the two parts do not matter.
    ''' </summary>
    Shared Function IsDepotValidForArea(ByVal lDepotID As Long, ByVal lAreaID As Long, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT ID FROM PickupDeliveryAreaDepot WHERE PickupDeliveryAreaID = " & lAreaID & " AND DepotID = " & lDepotID & " AND IsDefault = 1"
            ' For example, area 7 stored with DepotID 3 passes for depot 3 through this second
            ' query even with no link row. Depot 4 passes only if a default link row for area 7
            ' and depot 4 exists.
            sSQL &= " UNION ALL SELECT ID FROM PickupDeliveryArea WHERE DepotID = " & lDepotID & " AND ID = " & lAreaID
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.FunctionFailure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try
        ' Also reached after an exception, so errors and missing rows both report the depot as not
        ' valid for the area.
        Return False
    End Function
End Class
