''' <summary>
''' The manifest templates (TMS_ManifestTemplate): the standing route, depots, run and vehicle a
''' manifest is created from, for instance by the automatic manifesting.
''' </summary>
Public Class clsTMS_ManifestTemplate

    ''' <summary>
    ''' The first template matching sSearchClause (a complete clause with its own WHERE); a new one
    ''' (ID 0) when none.
    ''' </summary>
    Public Shared Function GetTMS_Manifest(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As cls_TMS_ManifestTemplate
        Dim typTemplate As New cls_TMS_ManifestTemplate
        Try
            ' sSearchClause is appended as it stands, and htParameters, when given, supply its @
            ' values. When no row matches, the read fails or an exception occurs, the new template
            ' with ID 0 is returned, and callers test that ID as the not-found signal.
            Dim dtsTemplate As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [TMS_ManifestTemplate] " & sSearchClause, "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemplate)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only the first row is used, even when the clause selects several.
                    Dim drwTemplate As DataRow = dtsTemplate.Tables(0).Rows(0)
                    ' Text returns "" for a column the result lacks and for a NULL value, so each
                    ' numeric field falls back to Val("") = 0 instead of throwing.
                    Dim Text = Function(sColumn As String) If(drwTemplate.Table.Columns.Contains(sColumn) AndAlso Not IsDBNull(drwTemplate(sColumn)), drwTemplate(sColumn).ToString, "")
                    With typTemplate
                        .ID = Val(Text("ID"))
                        .Code = Text("Code")
                        .Description = Text("Description")
                        .FromDepotID = Val(Text("FromDepotID"))
                        .ToDepotID = Val(Text("ToDepotID"))
                        .DeliveryRunID = Val(Text("DeliveryRunID"))
                        .RouteCodeID = Val(Text("RouteCodeID"))
                        .VehicleTypeID = Val(Text("VehicleTypeID"))
                        .LoadTypeID = Val(Text("LoadTypeID"))
                        .DriverID = Val(Text("DriverID"))
                        .FleetID = Val(Text("FleetID"))
                        .TruckID = Val(Text("TruckID"))
                        .DebtorID = Val(Text("DebtorID"))
                        .SubcontractorID = Val(Text("SubcontractorID"))
                        .CarrierID = Val(Text("CarrierID"))
                        .AutoCreate = Val(Text("AutoCreate"))
                        .AutoCreate_DaysPriorToPickup = Val(Text("AutoCreate_DaysPriorToPickup"))
                        ' Each date is set only when present; a NULL start or end date leaves the
                        ' template's default Date in place.
                        If Text("AutoCreate_StartDate") <> "" Then .AutoCreate_StartDate = CDate(drwTemplate("AutoCreate_StartDate"))
                        If Text("AutoCreate_EndDate") <> "" Then .AutoCreate_EndDate = CDate(drwTemplate("AutoCreate_EndDate"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTemplate
    End Function

    ''' <summary>
    ''' Creates a new manifest (status New, numbered automatically) from the template, entered and
    ''' starting on dtDate; lManifestID gets its ID. The template's driver, fleet unit and truck come
    ''' along unless bCopyDriverAndFleet is False. With bWithinTxn in the caller's open transaction.
    ''' </summary>
    Public Shared Function CreateManifest(ByVal lTemplateID As Long, ByVal dtDate As Date, ByVal typConnection As IConnectionVars, ByRef lManifestID As Long,
                                          Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bCopyDriverAndFleet As Boolean = True) As Boolean
        Try
            ' The template is read again by ID with a parameter, so lTemplateID reaches the SQL as
            ' a value.
            Dim typTemplate As cls_TMS_ManifestTemplate = GetTMS_Manifest(" WHERE [ID] = @ID", typConnection, New Hashtable From {{"@ID", lTemplateID}})
            ' ID 0 covers both an unknown template and a failed read; lManifestID is left
            ' untouched in both cases.
            If typTemplate.ID = 0 Then Return False
            Dim typManifest As New cls_TMS_Manifest
            With typManifest
                ' All three dates take only the day part of dtDate, so a dtDate at 14:30 gives an
                ' entered, start and finish time of midnight on that day.
                .DateEntered = dtDate.Date
                .EstStartDateTime = dtDate.Date
                .EstFinishDateTime = dtDate.Date
                ' The status ID is not stored on the template; it is looked up through clsParamVar
                ' for the MANIFEST_STATUS group and the NEW_MANIFEST value.
                .StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.NEW_MANIFEST)
                .FromDepotID = typTemplate.FromDepotID
                .ToDepotID = typTemplate.ToDepotID
                .DeliveryRunID = typTemplate.DeliveryRunID
                .RouteCodeID = typTemplate.RouteCodeID
                .VehicleTypeID = typTemplate.VehicleTypeID
                .LoadTypeID = typTemplate.LoadTypeID
                .DebtorID = typTemplate.DebtorID
                .SubcontractorID = typTemplate.SubcontractorID
                .CarrierID = typTemplate.CarrierID
                .EnteredByID = typConnection.chlHandler.UserID
                ' With bCopyDriverAndFleet False, DriverID, FleetID and TruckID keep the new
                ' manifest's defaults. Only these single fields are copied; no ManifestDriver or
                ' ManifestFleet list is built.
                If bCopyDriverAndFleet Then
                    .DriverID = typTemplate.DriverID
                    .FleetID = typTemplate.FleetID
                    .TruckID = typTemplate.TruckID
                End If
            End With
            ' bWithinTxn is passed on, so the insert joins the caller's transaction when it is
            ' set.
            If Not clsTMS_Manifest.InsertTMS_Manifest(typManifest, typConnection, bWithinTxn, True) Then Return False
            lManifestID = typManifest.ID
            ' Success also requires the insert to have produced a positive ID.
            Return lManifestID > 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
