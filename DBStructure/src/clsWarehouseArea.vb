' Reads, checks and writes warehouse-area rows in the WMS_WHArea table. It builds SQL text, runs
' it through the connection's dbcConnector and resolves area codes for an AdvancedTextBox lookup
' through iGetDetails. Reads go from GetSQL_WMS_WHArea to GetDataSet to Populate_WMS_WHArea; the
' string overload of GetWMS_WHArea then fills the underscore display fields from the warehouse,
' parameter, principal and debtor lookups. Writes pass text from the GetSQL_ builders to ExecSQL.
' Most methods catch their own exceptions, report them through Err_Handler and return a default
' (blank entity, False, 0 or empty string), so callers must check results.
Imports AdvancedTextBox

Public Class clsWarehouseArea
    Implements iGetDetails
#Region "SELECT"

    ''' <summary>
    ''' Turns the numeric ID into a WHERE clause and defers to the string overload; for example 42
    ''' becomes " WHERE [ID] = 42". The string overload catches its own errors, so this Catch only
    ''' sees failures while building the clause.
    ''' </summary>
    Public Shared Function GetWMS_WHArea(ByVal lWMS_WHAreaID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_WHArea
        Dim typWMS_WHArea As New LANTAVIA.Entities.cls_WMS_WHArea
        Try
            typWMS_WHArea = GetWMS_WHArea(" WHERE [ID] = " & lWMS_WHAreaID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_WHArea
    End Function

    ''' <summary>
    ''' The clause is appended verbatim after FROM [WMS_WHArea], so it must carry its own leading
    ''' space and WHERE. Only the first returned row is mapped and extra matches are ignored. When
    ''' nothing matches, the entity stays blank and the four lookups below still run with its
    ''' default IDs.
    ''' </summary>
    Public Shared Function GetWMS_WHArea(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_WHArea
        Dim typWMS_WHArea As New LANTAVIA.Entities.cls_WMS_WHArea
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_WHArea(typConnection, sSearchClause)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typWMS_WHArea = Populate_WMS_WHArea(dtsDataset, typConnection)

            ' These must follow Populate_WMS_WHArea because they read WarehouseID,
            ' TemperatureZoneID, PrincipalID and DGClassID from the mapped entity. Each lookup
            ' catches its own errors, so one failing leaves only its own display fields unset and
            ' the rest still run.
            PopulateWarehouse(typWMS_WHArea, typConnection)
            PopulateTemperatureZone(typWMS_WHArea, typConnection)
            PopulatePrincipal(typWMS_WHArea, typConnection)
            PopulateDGClass(typWMS_WHArea, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_WHArea
    End Function

    ''' <summary>
    ''' Returns True when another row with the same AreaCode exists in the same warehouse. Pass the
    ''' edited row's ID as lExceptID so the row does not match itself; the default 0 gives "ID
    ''' &lt;&gt; 0". Example: "A1", warehouse 5, except 12 gives WHERE AreaCode = (Str2SQL of "A1")
    ''' AND ID &lt;&gt; 12 AND WarehouseID = 5.
    ''' </summary>
    Public Shared Function IsExist_WarehouseArea(ByVal sAreaCode As String, ByVal lWarehouseID As Long _
                                       , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars _
                                       , Optional lExceptID As Long = 0) As Boolean
        Try
            Dim sSQL As String = ""
            Dim sCond As String = ""

            sCond = " WHERE AreaCode = " & typConnection.dbcConnector.Str2SQL(sAreaCode)
            sCond &= " AND ID <> " & lExceptID
            sCond &= " AND WarehouseID = " & lWarehouseID
            sSQL = GetSQL_WMS_WHArea(typConnection, sCond)

            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty is three-valued, so the sense is inverted: a non-empty result (False)
            ' means a duplicate exists. After the Error case is reported, control falls through to
            ' Return False, so a failed query reads as "no duplicate".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return (True)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return (False)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (False)
    End Function

    ''' <summary>
    ''' Maps row lRow (default 0) of the first table into a new entity. An empty dataset exits the
    ''' Try and returns the blank entity. An lRow past the row count raises before any field is set,
    ''' so the Catch also returns a blank entity.
    ''' </summary>
    Public Shared Function Populate_WMS_WHArea(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_WMS_WHArea
        Dim typWMS_WHArea As New LANTAVIA.Entities.cls_WMS_WHArea
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Exit Try
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' AreaCode and Description go through ToString, and only LastUpdated is
                    ' checked for DBNull. The other columns are assigned as they come, so a
                    ' conversion failure part way leaves the fields set before it and is reported
                    ' by the Catch.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typWMS_WHArea.ID = .Item("ID")
                        typWMS_WHArea.WarehouseID = .Item("WarehouseID")
                        typWMS_WHArea.AreaCode = .Item("AreaCode").ToString
                        typWMS_WHArea.Description = .Item("Description").ToString
                        typWMS_WHArea.TemperatureZoneID = .Item("TemperatureZoneID")
                        typWMS_WHArea.PrincipalID = .Item("PrincipalID")
                        typWMS_WHArea.DGClassID = .Item("DGClassID")
                        typWMS_WHArea.Active = .Item("Active")
                        ' A null LastUpdated leaves whatever value the new entity already carries.
                        If IsDBNull(.Item("LastUpdated")) = False Then typWMS_WHArea.LastUpdated = .Item("LastUpdated")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_WHArea
    End Function

    ''' <summary>
    ''' Fetches the warehouse whose ID is the area's WarehouseID and copies its Code and Description
    ''' into the area's display-only fields.
    ''' </summary>
    Public Shared Sub PopulateWarehouse(ByVal typWMS_WHArea As LANTAVIA.Entities.cls_WMS_WHArea, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typWh As LANTAVIA.Entities.cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE ID = " & typWMS_WHArea.WarehouseID, False, False)
            typWMS_WHArea._WarehouseCode = typWh.Code
            typWMS_WHArea._WarehouseDescription = typWh.Description

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the TEMPERATURE_ZONE parameter by TemperatureZoneID and copies its code and
    ''' description onto the area.
    ''' </summary>
    Public Shared Sub PopulateTemperatureZone(ByVal typWMS_WHArea As LANTAVIA.Entities.cls_WMS_WHArea, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typTZ As LANTAVIA.Entities.cls_Param = typConnection.prmParameters.GetParamClass("TEMPERATURE_ZONE", typWMS_WHArea.TemperatureZoneID)
            typWMS_WHArea._TemperatureZoneCode = typTZ.Code
            typWMS_WHArea._TemperatureZoneDescription = typTZ.Description

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Takes two queries: the principal row by PrincipalID, then the debtor row by that principal's
    ''' CustomerID. The area's principal code and name come from the debtor's DebtorNo and
    ''' DebtorName, not from the principal row.
    ''' </summary>
    Public Shared Sub PopulatePrincipal(ByVal typWMS_WHArea As LANTAVIA.Entities.cls_WMS_WHArea, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim sSQL As String = ""
            sSQL = clsPrincipal.GetSQL_WMS_Principal(typConnection, " WHERE ID = " & typWMS_WHArea.PrincipalID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim typWMS_Principal As LANTAVIA.Entities.cls_WMS_Principal = clsPrincipal.Populate_WMS_Principal(typConnection, dtsDataset, 0)

            ' CustomerID is only known once the principal above has been populated, so the debtor
            ' query must come second.
            sSQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & typWMS_Principal.CustomerID, typConnection, False)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typWMS_Principal.Customer = clsDebtor.Populate_Debtor(dtsDataset, typConnection, 0, False)

            typWMS_WHArea._PrincipalCode = typWMS_Principal.Customer.DebtorNo
            typWMS_WHArea._PrincipalDescription = typWMS_Principal.Customer.DebtorName

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the temperature zone, keyed on the DG_CLASS parameter category and
    ''' DGClassID.
    ''' </summary>
    Public Shared Sub PopulateDGClass(ByVal typWMS_WHArea As LANTAVIA.Entities.cls_WMS_WHArea, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typDGClass As LANTAVIA.Entities.cls_Param = typConnection.prmParameters.GetParamClass("DG_CLASS", typWMS_WHArea.DGClassID)
            typWMS_WHArea._DGClassCode = typDGClass.Code
            typWMS_WHArea._DGClassDescription = typDGClass.Description

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "CUD"

    ''' <summary>
    ''' Builds the full UPDATE and returns True only when ExecSQL reports success; otherwise it
    ''' reports the connector's last error. When AreaCode is empty, the builder reports that and
    ''' returns an empty string, which is still handed to ExecSQL.
    ''' </summary>
    Public Shared Function UpdateWMS_WHArea(ByVal typWMS_WHArea As LANTAVIA.Entities.cls_WMS_WHArea, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Assigning to the function name sets the result for every path that does not reach Return
        ' True, including the Catch.
        UpdateWMS_WHArea = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_WMS_WHArea(typWMS_WHArea, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                Return True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the update but with INSERT text. The entity's ID is not written, since the
    ''' statement lists every column except [ID].
    ''' </summary>
    Public Shared Function InsertWMS_WHArea(ByVal typWMS_WHArea As LANTAVIA.Entities.cls_WMS_WHArea, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        InsertWMS_WHArea = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_WMS_WHArea(typWMS_WHArea, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                Return True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "SQL"


    ''' <summary>
    ''' Rejects an empty AreaCode by reporting it and returning an empty string. Text fields pass
    ''' through Str2SQL, LastUpdated through Date2SQL, and the ID columns and Active are
    ''' concatenated directly. On an exception, the returned text becomes an EXEC LogCriticalError
    ''' call naming this method, so executing it runs that procedure rather than a partial INSERT.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_WHArea(ByVal typWMS_WHArea As LANTAVIA.Entities.cls_WMS_WHArea, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_WHArea
                ' In VB string comparison, Nothing equals "", so an unset AreaCode is rejected
                ' here too.
                If .AreaCode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[AreaCode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " INSERT INTO [WMS_WHArea] "
                sSQL &= " ( "
                sSQL &= "  [WarehouseID] "
                sSQL &= ", [AreaCode] "
                sSQL &= ", [Description] "
                sSQL &= ", [TemperatureZoneID] "
                sSQL &= ", [PrincipalID] "
                sSQL &= ", [DGClassID] "
                sSQL &= ", [Active] "
                sSQL &= ", [LastUpdated] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The VALUES order must match the column list above, one value per column.
                sSQL &= "  " & .WarehouseID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AreaCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .TemperatureZoneID
                sSQL &= ", " & .PrincipalID
                sSQL &= ", " & .DGClassID
                sSQL &= ", " & .Active
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every column except ID for the row whose ID matches the entity's; for ID 7, the
    ''' statement ends " WHERE [ID] = 7". The empty-AreaCode check and the LogCriticalError fallback
    ''' behave as in the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_WHArea(ByVal typWMS_WHArea As LANTAVIA.Entities.cls_WMS_WHArea, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_WHArea
                If .AreaCode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[AreaCode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [WMS_WHArea] "
                sSQL &= " SET "
                sSQL &= " [WarehouseID] = " & .WarehouseID & ", "
                sSQL &= " [AreaCode] = " & typConnection.dbcConnector.Str2SQL(.AreaCode) & ", "
                sSQL &= " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & ", "
                sSQL &= " [TemperatureZoneID] = " & .TemperatureZoneID & ", "
                sSQL &= " [PrincipalID] = " & .PrincipalID & ", "
                sSQL &= " [DGClassID] = " & .DGClassID & ", "
                sSQL &= " [Active] = " & .Active & ", "
                sSQL &= " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Same as GetSQL_Update_WMS_WHArea but leaves AreaCode and Description untouched. It still
    ''' refuses an entity whose AreaCode is empty.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_WHArea_NonML(ByVal typWMS_WHArea As LANTAVIA.Entities.cls_WMS_WHArea, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_WHArea
                If .AreaCode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[AreaCode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [WMS_WHArea] "
                sSQL &= " SET "
                sSQL &= " [WarehouseID] = " & .WarehouseID & ", "
                sSQL &= " [TemperatureZoneID] = " & .TemperatureZoneID & ", "
                sSQL &= " [PrincipalID] = " & .PrincipalID & ", "
                sSQL &= " [DGClassID] = " & .DGClassID & ", "
                sSQL &= " [Active] = " & .Active & ", "
                sSQL &= " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Base SELECT over all nine columns that the mapper reads by name. sCondition is appended with
    ''' no separator added, so it must start with a space; callers here pass " WHERE ...". An empty
    ''' condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_WHArea(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [AreaCode] "
            sSQL &= ", [Description] "
            sSQL &= ", [TemperatureZoneID] "
            sSQL &= ", [PrincipalID] "
            sSQL &= ", [DGClassID] "
            sSQL &= ", [Active] "
            sSQL &= ", [LastUpdated] "
            sSQL &= " FROM [WMS_WHArea] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

    ''' <summary>
    ''' Resolves an area through ByRef values: either by lID, or by sCode or sDescription,
    ''' optionally limited to the warehouse whose ID is in sSearch1. For example, a Code search with
    ''' sSearch1 "5" and sCode "A1" wraps the inner select and appends WHERE WarehouseID = 5 AND
    ''' AreaCode = (Str2SQL of "A1"). Queries run through chlHandler.DatabaseObject rather than a
    ''' connection object.
    ''' </summary>
    Public Overloads Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            If eSearch <> eSearchField.ID Then
                ' For code or description searches, the inner select becomes a derived table so
                ' its columns can be filtered by name. TOP 2 is enough to tell a unique match from
                ' an ambiguous one.
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            ' No comma is added between this generated text and [ID], so the generated text must
            ' supply its own separators. It must also yield columns named AreaCode and
            ' Description, because the outer WHERE and the reads below use those names.
            sSQL &= chlHandler.GenerateMLFieldStatement("AreaCode", "WMS_WHArea", "WMS_WHArea_ML", "")
            sSQL &= chlHandler.GenerateMLFieldStatement("Description", "WMS_WHArea", "WMS_WHArea_ML", "")
            sSQL &= "  [WMS_WHArea].[ID] "
            sSQL &= ", [WMS_WHArea].[WarehouseID] "
            sSQL &= " FROM [WMS_WHArea] "
            ' A LEFT JOIN keeps areas that have no row for the current language.
            sSQL &= " LEFT JOIN [WMS_WHArea_ML] ON [WMS_WHArea_ML].[WMS_WHAreaID] = [WMS_WHArea].[ID]"
            sSQL &= " AND [WMS_WHArea_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbCrLf
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [WMS_WHArea].[ID] = " & lID
            Else
                sSQL &= " ) As [WMS_WHArea] "
                ' Val parses a leading number, so "12abc" gives 12, while an empty or non-numeric
                ' sSearch1 gives 0 and adds no warehouse filter.
                If Val(sSearch1) > 0 Then sSQL &= " WHERE WarehouseID = " & Val(sSearch1) & " AND " Else sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " AreaCode = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If
            Dim dsItems As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsItems)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' Two rows mean the code or description is ambiguous. The function returns
                    ' False without changing any ByRef value; a single row overwrites all three.
                    If dsItems.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dsItems.Tables(0).Rows(0).Item("AreaCode")
                    sDescription = dsItems.Tables(0).Rows(0).Item("Description")
                    lID = dsItems.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Create default WHArea of current warehouse
    ''' </summary>
    Public Shared Function SaveDefaultWHArea(ByVal typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            SaveDefaultWHArea = False
            Dim typWHArea As New LANTAVIA.Entities.cls_WMS_WHArea

            ' The warehouse is reloaded by Code, so the caller's entity only needs Code set; the
            ' area takes the stored ID and Description. Reassigning this ByVal parameter does not
            ' change the caller's variable.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE Code = " & typConnection.dbcConnector.Str2SQL(typWarehouse.Code), True, False)

            ' GetDefaultWHArea finds the area by the literal code DEFAULT. TemperatureZoneID,
            ' PrincipalID and DGClassID keep the new entity's defaults. IsExist_WarehouseArea is
            ' not consulted before inserting.
            typWHArea.AreaCode = "DEFAULT"
            typWHArea.Description = typWarehouse.Description
            typWHArea.WarehouseID = typWarehouse.ID
            typWHArea.Active = 1
            typWHArea.LastUpdated = Now()
            SaveDefaultWHArea = InsertWMS_WHArea(typWHArea, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the warehouse's DEFAULT area through the string overload, which also runs
    ''' the four display lookups. If several DEFAULT rows exist, the first returned wins. If none
    ''' exists, the result is the blank entity's ID; 0 is only kept when an exception escapes.
    ''' </summary>
    Public Shared Function GetDefaultWHArea(ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
        GetDefaultWHArea = 0
        Try
            GetDefaultWHArea = GetWMS_WHArea(" WHERE WarehouseID = " & lWarehouseID & " AND AreaCode = 'DEFAULT' ", typConnection).ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
