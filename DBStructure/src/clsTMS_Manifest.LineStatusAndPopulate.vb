' Builds and runs SQL batches that move manifest lines (tracking rows in TMS_ManifestLine) from
' one tracking status to another, and fills display fields on a cls_TMS_Manifest from related
' driver, fleet, depot, parameter and vehicle-type records. The status path works like this: a
' SetManifestLineTo overload picks a GetSQL_ builder by target status. It puts an update that
' stamps the parent manifests in front of that builder's SQL. Then it runs the whole batch either
' as its own transaction or on the caller's connection. Each builder reuses one WHERE fragment for
' all of its statements, so the order of statements inside a batch matters. Status IDs come from
' the TRACKING_STATUS parameter table at build time, never from literals.
Imports DBConnector.DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary.CentralHandlerLib
Imports System.Reflection
Imports DBConnector
Imports CommonLibrary
Imports LANTAVIA.Constants


Partial Public Class clsTMS_Manifest


#Region " Manifest Lines "
  ''' <summary>
  ''' Builds the batch that marks the listed lines Unable To Pickup and rolls their previous
  ''' planning rows back; the SQL is only returned, and the caller executes it.
  ''' </summary>
  Public Shared Function GetSQL_SetManifestLineToUnableToPickup(ByVal lstManifestLineID As List(Of Int64),
                                                                ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try

      Dim lOpenToPickupID As String = ""
      Dim lOpenToDeliverID As String = ""
      Dim lOpenToPickupLateID As String = ""
      Dim lUnableToPickupID As String = ""
      Dim lDriverWarehouseID As String
      Dim strCheckStatus As String = ""


      ' Each status is resolved to its NumField1 value and kept as a string, because it is
      ' concatenated straight into the SQL text.
      lOpenToPickupID = clsParamVar.GetID(typConnection, "TRACKING_STATUS",
                                          e_TrackingStatus.eOpenToPickup,
                                          ReturnTypes.NumField1, False)
      lOpenToDeliverID = clsParamVar.GetID(typConnection, "TRACKING_STATUS",
                                           e_TrackingStatus.eOpenToDeliver,
                                           ReturnTypes.NumField1, False)
      lOpenToPickupLateID = clsParamVar.GetID(typConnection, "TRACKING_STATUS",
                                              e_TrackingStatus.eOpenToPickupLate,
                                              ReturnTypes.NumField1, False)
      lUnableToPickupID = clsParamVar.GetID(typConnection, "TRACKING_STATUS",
                                            e_TrackingStatus.eUnableToPickup,
                                            ReturnTypes.NumField1, False)
      lDriverWarehouseID = clsParamVar.GetID(typConnection, "TRACKING_STATUS",
                                             e_TrackingStatus.eDriverWarehouse,
                                             ReturnTypes.NumField1, False)

      ' One WHERE fragment is shared by both updates, so both touch exactly the same lines: listed
      ' IDs in an open-to-pickup/deliver/pickup-late status, or driver-warehouse lines of manifest
      ' type 10 or 13. An empty list yields "IN ()", which SQL Server rejects, so at least one ID
      ' must be passed.
      strCheckStatus = " WHERE " & vbNewLine
      strCheckStatus &= " MTRK.ID IN (" & String.Join(",", lstManifestLineID) & ")" & vbNewLine
      strCheckStatus &= " AND " & vbNewLine
      strCheckStatus &= " (MTRK.LineStatusID IN (" & lOpenToPickupID & ", " & lOpenToDeliverID & ", " & lOpenToPickupLateID & ")"
      ' The extra OR branch lets lines already parked at driver warehouse qualify again, but only
      ' for those two manifest types.
      strCheckStatus &= String.Format(" OR (MTRK.ManifestType IN({0},{1}) AND MTRK.LineStatusID = {2}))",
                                      10,
                                      13,
                                      lDriverWarehouseID)
      ' -----------------------------------------------------------------------------------------------------------
      ' Part 1: Update Consignment Planning (This is the movement Manifest which contains the
      '         Actual/Proposed flags)
      ' -----------------------------------------------------------------------------------------------------------
      strSQL &= " UPDATE "
      strSQL &= "   [PREV] "
      strSQL &= " SET " & vbNewLine
      ' Proposed and Actual flags are set to 0 (This Manifest is completed)
      strSQL &= "    PREV.[OutActualFlag]   = 0 " & vbNewLine
      strSQL &= "   ,PREV.[OutProposedFlag] = 0 " & vbNewLine
      ' Set to Driver Warehouse if Manifest Type is Return Or Unable to Pick up
      strSQL &= String.Format("   ,[StatusID]              = CASE WHEN MTRK.ManifestType IN({0},{1}) THEN {2}",
                                              10,
                                              13,
                                              lDriverWarehouseID)
      ' Otherwise Reset the status to open to pickup
      strSQL &= " ELSE " & lOpenToPickupID & " END " & vbNewLine
      ' Last Movement Date! (Very Important)
      strSQL &= "   ,PREV.[LastMovementDate]  = getdate() " & vbNewLine
      ' Link
      strSQL &= "   FROM [TMS_ConsignmentPlanning] AS [PREV] " & vbNewLine
      ' Only planning rows referenced by a qualifying line's PrevPlanningID are changed; lines
      ' whose PrevPlanningID matches no planning row drop out of this join.
      strSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] " & vbNewLine
      strSQL &= "       ON PREV.ID = MTRK.PrevPlanningID " & vbNewLine
      strSQL &= strCheckStatus & ";" & vbNewLine & vbNewLine

      ' -----------------------------------------------------------------------------------------------------------
      '  Step 2: Update Manifest Line (This is the tracking Manifest)
      ' -----------------------------------------------------------------------------------------------------------
      strSQL &= " UPDATE "
      strSQL &= "   [MTRK] "
      strSQL &= " SET " & vbNewLine
      ' Set the tracking line to Unable To Pick up
      strSQL &= "    [LineStatusID]   = " & lUnableToPickupID & vbNewLine
      ' Last Movement Date! (Very Important)
      strSQL &= "   ,[LastMovementDate]   = getdate() " & vbNewLine
      ' Link
      strSQL &= "   FROM [TMS_ManifestLine] AS [MTRK] " & vbNewLine
      strSQL &= strCheckStatus & ";" & vbNewLine & vbNewLine

      ' When proposed records are created at once (client preference equals the Yes value), their
      ' deletion SQL is appended to the same batch so it runs with the status change.
      If clsClientPreferences.GetClientPrefDefaultID("CREATE_PROPOSED_IMMEDIATELY",
                                                     typConnection) = clsYesNoVar.Yes(typConnection) Then
        strSQL &= GetSQL_DeleteProposedAndRelatedRecords(lstManifestLineID, typConnection)
      End If

    Catch ex As Exception
      ' On failure the returned batch is an empty string, so callers that test for "" execute
      ' nothing.
      strSQL = ""
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return strSQL
  End Function

  ''' ---------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Returning Manifest is returning to depot... 
  ''' </summary>
  ''' <param name="lstManifestLineID"></param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks>
  ''' </remarks>
  ''' ---------------------------------------------------------------------------------------------------
  Public Shared Function GetSQL_SetManifestLineToReturning(ByVal lstManifestLineID As List(Of Int64),
                                                           ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      Dim lAtDepotStatus As String = ""
      Dim lOpenToReturnStatus As String = ""

      Dim strCheckStatus As String = ""

      ' Resolves the target statuses once. The two confirmed-return IDs used as the filter are
      ' looked up inline while the WHERE text is built.
      lAtDepotStatus = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.eAtDepot, ReturnTypes.NumField1, False)
      lOpenToReturnStatus = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.eOpenToReturn, ReturnTypes.NumField1, False)

      ' The filter limits every statement to listed lines in Confirmed Return or Confirmed Return
      ' Late, so lines in any other status are left alone.
      strCheckStatus = " WHERE " & vbNewLine
      strCheckStatus &= " MTRK.ID IN (" & String.Join(",", lstManifestLineID) & ")" & vbNewLine
      strCheckStatus &= " AND " & vbNewLine
      strCheckStatus &= " MTRK.LineStatusID IN (" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.eConfirmedReturn, ReturnTypes.NumField1, False)
      strCheckStatus &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.eConfirmedReturnLate, ReturnTypes.NumField1, False) & ")"


      ' -----------------------------------------------------------------------------------------------------------
      ' Step 1: Delete Movement (Consignment Planning) Record!!!
      ' -----------------------------------------------------------------------------------------------------------
      strSQL &= " DELETE "
      ' Deletes the planning row each qualifying line points to through NextPlanningID. This runs
      ' first, while the lines still match the filter.
      strSQL &= "   [NXT] " & vbNewLine
      strSQL &= "   FROM [TMS_ConsignmentPlanning] AS [NXT] " & vbNewLine
      strSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] " & vbNewLine
      strSQL &= "       ON NXT.ID = MTRK.NextPlanningID " & vbNewLine
      strSQL &= strCheckStatus & " " & vbNewLine
      ' -----------------------------------------------------------------------------------------------------------
      ' Part 2: Update Consignment Planning (This is the movement Manifest which contains the
      '         Actual/Proposed flags)
      ' -----------------------------------------------------------------------------------------------------------
      strSQL &= " UPDATE "
      ' The previous planning row is reopened for inbound scanning: actual off, proposed on,
      ' status At Depot.
      strSQL &= "   [PREV] "
      strSQL &= " SET " & vbNewLine
      ' Proposed Flag is set to 1 so the next Manifest can be scanned
      strSQL &= "    PREV.[InActualFlag]   = 0 " & vbNewLine
      strSQL &= "   ,PREV.[InProposedFlag]   = 1 " & vbNewLine
      ' Set Status
      strSQL &= "   ,[StatusID]              = " & lAtDepotStatus & vbNewLine
      ' Last Movement Date! (Very Important)
      strSQL &= "   ,PREV.[LastMovementDate]  = getdate() " & vbNewLine
      ' Link
      strSQL &= "   FROM [TMS_ConsignmentPlanning] AS [PREV] " & vbNewLine
      strSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] " & vbNewLine
      strSQL &= "       ON PREV.ID = MTRK.PrevPlanningID " & vbNewLine
      strSQL &= strCheckStatus & ";" & vbNewLine & vbNewLine

      ' -----------------------------------------------------------------------------------------------------------
      '  Step 3: Update Manifest Line (This is the tracking Manifest)
      ' -----------------------------------------------------------------------------------------------------------
      strSQL &= " UPDATE "
      ' Last step, because setting Open To Return takes the lines out of the confirmed-return
      ' filter that the two earlier statements rely on.
      strSQL &= "   [MTRK] "
      strSQL &= " SET " & vbNewLine
      ' Set the status to Open To Return
      strSQL &= "    [LineStatusID]   = " & lOpenToReturnStatus & vbNewLine
      ' Last Movement Date! (Very Important)
      strSQL &= "   ,[LastMovementDate]   = getdate() " & vbNewLine
      ' Link
      strSQL &= "   FROM [TMS_ManifestLine] AS [MTRK] " & vbNewLine
      strSQL &= strCheckStatus & ";" & vbNewLine & vbNewLine

    Catch ex As Exception
      ' On failure this returns a one-line batch that executes LogCriticalError with the method
      ' name rather than "". Because that text is not empty, SetManifestLineTo still runs it
      ' together with the manifest stamp.
      strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return strSQL
  End Function

  ''' <summary>
  ''' Single-line overload. It wraps the ID in a one-element list and returns the list overload's
  ''' result, or False if that call throws.
  ''' </summary>
  Public Shared Function SetManifestLineTo(ByVal lTrackingID As Int64,
                                           ByVal eTrackingStatus As e_TrackingStatus,
                                           ByVal typTrackingParams As clsTrackingParams,
                                           ByVal lFreightTypeID As Int64,
                                           ByVal typConnection As IConnectionVars,
                                           Optional ByVal bWithInTransaction As Boolean = False,
                                           Optional ByVal lOverrideDepotID As Int64 = 0) As Boolean
    ' 
    ' PARAMETERS:       lTrackingID           - ID of the Manifest Line
    '                   eTrackingStatus       - Enumerator of the status to which to set to
    '  
    ' PURPOSE:          This function modifies a Manifest Line according to the parameters that were set
    '  
    ' RETURNS:          Success/Failure
    Dim blnReturn As Boolean = False

    Try
      ' Reuse the function below = SetManifestLineTo(list of manifests)
      blnReturn = SetManifestLineTo(
          New List(Of Long) From {lTrackingID},
          eTrackingStatus,
          typTrackingParams,
          lFreightTypeID,
          typConnection,
          bWithInTransaction,
          lOverrideDepotID)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return blnReturn
  End Function

  ''' <summary>
  ''' Builds the status SQL for the target status and runs it with the manifest stamp in one batch.
  ''' Returns True only when a batch was built and its execution reported success.
  ''' </summary>
  Public Shared Function SetManifestLineTo(ByVal lstTrackingID As List(Of Int64),
                                           ByVal eTrackingStatus As e_TrackingStatus,
                                           ByVal typTrackingParams As clsTrackingParams,
                                           ByVal lFreightTypeID As Int64,
                                           ByVal typConnection As IConnectionVars,
                                           Optional ByVal bWithinTransaction As Boolean = False,
                                           Optional ByVal lOverrideDepotID As Int64 = 0) As Boolean
    ' Stays False when no builder applies or an exception is caught.
    Dim blnReturn As Boolean

    Try
      Dim strSQL As String = ""
      Dim strUpdateManifest As String = ""
      Dim strPhysicalState As String = ""
      Dim strTrackingIDs As String = ""

      strTrackingIDs = String.Join(",", lstTrackingID)

      ' Stamp the parent Manifests as updated
      strUpdateManifest = "Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = " & typConnection.chlHandler.UserID
      ' The DISTINCT subquery makes each parent manifest get its LastUpdated and UpdatedByID stamp
      ' once, however many of its lines are in the list.
      strUpdateManifest &= " FROM TMS_Manifest " & vbNewLine
      strUpdateManifest &= " INNER JOIN ( Select DISTINCT ManifestID FROM TMS_ManifestLine WHERE ID IN (" & strTrackingIDs & ")" & vbNewLine
      strUpdateManifest &= ") AS MFL ON MFL.ManifestID = TMS_Manifest.ID" & vbNewLine

      ' The target status chooses the builder. Only this block assigns strSQL, and only the
      ' confirmed-return branch adds physical-state SQL.
      Select Case eTrackingStatus
        Case e_TrackingStatus.eConfirmedReturn, e_TrackingStatus.eConfirmedReturnLate
          ' Confirmed returns activate the lines (with the optional depot override) and also reset
          ' the parent consignment's physical state in the same batch.
          strSQL = GetSQL_SetManifestLineToActive(lstTrackingID, typTrackingParams, typConnection, lOverrideDepotID, Nothing, -1, False) & vbNewLine & vbNewLine
          strPhysicalState = GetSQL_SetParentConsignmentPhisicalState(lstTrackingID, typConnection) & vbNewLine & vbNewLine
        Case e_TrackingStatus.eContainerActive, e_TrackingStatus.eContainerActiveLate
          ' Container activation has its own builder and needs no tracking parameters or depot
          ' override.
          strSQL = GetSQL_SetManifestContainerLineToActive(lstTrackingID, typConnection, Nothing, -1) & vbNewLine & vbNewLine
        Case e_TrackingStatus.eDelivered, e_TrackingStatus.ePickedUp
          ' These are the statuses a line may move from into Delivered or Picked Up: the two IDs
          ' carried in typTrackingParams plus four looked up here, six in all. The builder gets
          ' this list along with the freight type and depot override.
          Dim lstFromStatusID As New List(Of Int64)({typTrackingParams.ActiveStatusID, typTrackingParams.PickedUpStatusID})
          lstFromStatusID.Add(clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.eContainerActive, ReturnTypes.NumField1, False))
          lstFromStatusID.Add(clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.eContainerActiveLate, ReturnTypes.NumField1, False))
          lstFromStatusID.Add(clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.eContainerPickedUp, ReturnTypes.NumField1, False))
          lstFromStatusID.Add(clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.eUnableToPickup, ReturnTypes.NumField1, False))
          strSQL = GetSQL_SetManifestLineTo(lstTrackingID, eTrackingStatus, lstFromStatusID, lFreightTypeID, typConnection, lOverrideDepotID)
        Case e_TrackingStatus.eNotDelivered
          strSQL = GetSQL_SetManifestLineToNotDelivered(lstTrackingID, typConnection)
          ' _typDebtorDefaults is shared and created on first use, so later calls reuse the
          ' DEBTOR_DEFAULTS values already loaded.
          If _typDebtorDefaults Is Nothing Then
            _typDebtorDefaults = New clsDefaultValueVar(typConnection, "DEBTOR_DEFAULTS")
          End If
          ' Repricing runs right away as its own call, before and apart from the batch built
          ' above. It happens even if that batch later fails.
          If _typDebtorDefaults.GetValue_HideValue("DDEF_SHOW_CONSOLIDATED_PRICING") Then
            RepriceRemovedConsolidatedConsignments(lstTrackingID, typConnection)
          End If
        Case e_TrackingStatus.eUnableToPickup
          strSQL = GetSQL_SetManifestLineToUnableToPickup(lstTrackingID, typConnection)
        Case e_TrackingStatus.eOpenToReturn
          strSQL = GetSQL_SetManifestLineToReturning(lstTrackingID, typConnection)
        ' These statuses build no SQL, so strSQL stays "" and nothing runs; the method returns
        ' False for them and for any status not listed.
        Case e_TrackingStatus.eInTransit
        Case e_TrackingStatus.eDeliveredLate
        Case e_TrackingStatus.eCancelled
        Case e_TrackingStatus.eOpenToDeliver
        Case e_TrackingStatus.eOnHold
        Case e_TrackingStatus.eLost
      End Select

      ' An empty string means either nothing to do or a builder that failed and returned "". In
      ' both cases nothing runs.
      If strSQL <> "" Then
        ' The stamp comes first, then the status change, then any physical-state SQL, all sent as
        ' one batch.
        strSQL = strUpdateManifest & strSQL & strPhysicalState
        ' When the caller is not in a transaction, CompleteTransaction runs the batch. Otherwise
        ' ExecSQL runs it directly, and the caller handles commit or rollback.
        If Not bWithinTransaction Then
          blnReturn = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
        Else
          blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
        End If
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return blnReturn
  End Function

#End Region

#Region " VARIABLE LENGTH "
  ''' ------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Overloaded Function to Populate Driver Name and No
  ''' </summary>
  ''' <param name="typManifest"></param>
  ''' <remarks></remarks>
  ''' ------------------------------------------------------------------------------------------------
  Public Shared Sub PopulateDriver(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars)
    Try
      ' ---------------------------------------------------------------------------------------------
      ' Local Variables
      ' ---------------------------------------------------------------------------------------------
      Dim strDriver As String = ""

      ' ---------------------------------------------------------------------------------------------
      ' Get the Driver Detail
      ' ---------------------------------------------------------------------------------------------
      Dim typDriver As cls_TMS_Driver
      Dim dstDriver As DataSet
      ' Loads the driver by DriverID and reads row 0 of the result into a cls_TMS_Driver. Only the
      ' employee number and name are copied to the manifest.
      strDriver = clsDriver.GetSQL_TMS_Driver("WHERE ID = " & typManifest.DriverID,
                                                 typConnection)
      dstDriver = typConnection.dbcConnector.GetDataSet(strDriver)
      typDriver = clsDriver.Populate_TMS_Driver(dstDriver, typConnection, 0)
      ' ---------------------------------------------------------------------------------------------
      ' Populate the Manifest Driver Code and Description
      ' ---------------------------------------------------------------------------------------------
      typManifest._DriverNo = typDriver.EmployeeNo
      ' The underscore fields are written directly, filling the display values without going
      ' through the public properties.
      typManifest._DriverName = typDriver.Name

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub
#End Region

#Region " Populate TMS_Manifest Track Line Functions "
  ''' <summary>
  ''' Loads the fleet record by TruckID and copies its fleet number, registration, vehicle type,
  ''' required licence and weight capacity into the manifest's truck display fields.
  ''' </summary>
  Public Shared Sub PopulateTruck(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars)
    Try
      ' ---------------------------------------------------------------------------------------------
      ' Local Variables
      ' ---------------------------------------------------------------------------------------------
      Dim strTruck As String = ""
      Dim strLicence As String = ""

      Dim typTruck As cls_Fleet
      Dim dstTruck As DataSet

      strTruck = clsFleet.GetSQL_Fleet("WHERE ID = " & typManifest.TruckID, typConnection)
      dstTruck = typConnection.dbcConnector.GetDataSet(strTruck)
      typTruck = clsFleet.Populate_Fleet(dstTruck, typConnection, 0)

      typManifest._TruckCode = typTruck.FleetNo
      typManifest._TruckDescription = typTruck.RegistrationNo
      ' Both the truck description and the registration field take RegistrationNo, so the two
      ' always show the same text after this call.
      typManifest._TruckRegistrationNo = typTruck.RegistrationNo
      ' The vehicle type is looked up a second time by the truck's VehicleTypeID. Only its
      ' Description is kept here; PopulateVehicleType handles the manifest's own VehicleTypeID.
      typManifest._TruckVehicleType = clsVehicleType.GetTMS_VehicleType(typTruck.VehicleTypeID, typConnection).Description
      ' The licence text comes from the LICENSE_TYPE parameters, found by the truck's
      ' LicenseTypeRequiredID and returned as the parameter code.
      strLicence = typConnection.prmParameters.GetParamID("LICENSE_TYPE",
                                                                SearchParam_Types.eParaCode,
                                                                typTruck.LicenseTypeRequiredID,
                                                                SearchParam_SortByTypes.ParaCode)
      typManifest._TruckLicenceTypeRequired = strLicence
      ' Convert.ToInt64 converts the capacity to a whole number for the manifest field; a value it
      ' cannot convert throws and goes to the handler below.
      typManifest._TruckWeightCapacity = Convert.ToInt64(typTruck.WeightCapacity)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub
#End Region

#Region " Populate Common Manifest Functions "
  ''' ------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Overloaded Function to Populate from Depot Code and Description
  ''' </summary>
  ''' <param name="typManifest"></param>
  ''' <remarks></remarks>
  ''' ------------------------------------------------------------------------------------------------
  Public Shared Sub PopulateFromDepot(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars)
    Try
      ' ---------------------------------------------------------------------------------------------
      ' Local Variables
      ' ---------------------------------------------------------------------------------------------
      Dim strDepot As String = ""

      ' A zero FromDepotID means no origin, so both display fields are blanked and no lookup is
      ' made.
      If typManifest.FromDepotID = 0 Then
        typManifest._FromDepotCode = ""
        typManifest._FromDepotDescription = ""
        Return
      End If
      ' ---------------------------------------------------------------------------------------------
      ' Get the Depot Detail
      ' ---------------------------------------------------------------------------------------------
      Select Case typManifest.FromLocationType
        ' FromLocationType picks the source table: 0 depot, 1 sender/receiver, 2 pickup/delivery
        ' area. Any other value matches no branch and leaves the two fields as they were.
        Case 0 'Depot
          Dim typDepot As cls_TMS_Depot
          Dim dstDepot As DataSet
          strDepot = clsTMS_Depot.GetSQL_TMS_Depot("WHERE ID = " & typManifest.FromDepotID,
                                                   typConnection)
          dstDepot = typConnection.dbcConnector.GetDataSet(strDepot)
          typDepot = clsTMS_Depot.Populate_TMS_Depot(dstDepot, typConnection, 0)
          ' ---------------------------------------------------------------------------------------------
          ' Populate the Manifest From Depot Code and Description
          ' ---------------------------------------------------------------------------------------------
          typManifest._FromDepotCode = typDepot.Code
          typManifest._FromDepotDescription = typDepot.Name
        ' A delivery area gives its Description as the display text, where depots and customers
        ' give Name.
        Case 2 'DeliveryArea
          strDepot = clsPickupDeliveryArea.GetSQL_PickupDeliveryArea(" WHERE ID = " & typManifest.FromDepotID,
                                                                     typConnection)
          Dim typDepot As cls_PickupDeliveryArea
          Dim dstDepot As DataSet
          dstDepot = typConnection.dbcConnector.GetDataSet(strDepot)
          typDepot = clsPickupDeliveryArea.Populate_PickupDeliveryArea(dstDepot, typConnection, 0)

          typManifest._FromDepotCode = typDepot.Code
          typManifest._FromDepotDescription = typDepot.Description
        Case 1 'Customer     
          strDepot = clsSenderReceiver.GetSQL_SenderReceiver(" WHERE ID = " & typManifest.FromDepotID, typConnection)
          Dim typDepot As cls_SenderReceiver
          Dim dstDepot As DataSet
          dstDepot = typConnection.dbcConnector.GetDataSet(strDepot)
          ' The sender/receiver populate call takes no row index, unlike the depot and area calls,
          ' which read row 0.
          typDepot = clsSenderReceiver.Populate_SenderReceiver(dstDepot, typConnection)

          typManifest._FromDepotCode = typDepot.Code
          typManifest._FromDepotDescription = typDepot.Name
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub
  ''' ------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Overloaded Function to Populate To Depot Code and Description
  ''' </summary>
  ''' <param name="typManifest"></param>
  ''' <remarks></remarks>
  ''' ------------------------------------------------------------------------------------------------
  Public Shared Sub PopulateToDepot(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars)
    Try
      ' ---------------------------------------------------------------------------------------------
      ' Local Variables
      ' ---------------------------------------------------------------------------------------------
      Dim strDepot As String = ""

      ' Same rules as PopulateFromDepot, applied to ToDepotID and ToLocationType: zero blanks the
      ' fields, and the location type picks the lookup table.
      If typManifest.ToDepotID = 0 Then
        typManifest._ToDepotCode = ""
        typManifest._ToDepotDescription = ""
        Return
      End If
      ' ---------------------------------------------------------------------------------------------
      ' Get the Depot Detail
      ' ---------------------------------------------------------------------------------------------

      Select Case typManifest.ToLocationType
        Case 0 'Depot
          Dim typDepot As cls_TMS_Depot
          Dim dstDepot As DataSet

          strDepot = clsTMS_Depot.GetSQL_TMS_Depot("WHERE ID = " & typManifest.ToDepotID,
                                                   typConnection)
          dstDepot = typConnection.dbcConnector.GetDataSet(strDepot)
          typDepot = clsTMS_Depot.Populate_TMS_Depot(dstDepot, typConnection, 0)

          ' ---------------------------------------------------------------------------------------------
          ' Populate the Manifest To Depot Code and Description
          ' ---------------------------------------------------------------------------------------------
          typManifest._ToDepotCode = typDepot.Code
          typManifest._ToDepotDescription = typDepot.Name
        Case 2 'DeliveryArea
          strDepot = clsPickupDeliveryArea.GetSQL_PickupDeliveryArea(" WHERE ID = " & typManifest.ToDepotID,
                                                                     typConnection)
          Dim typDepot As cls_PickupDeliveryArea
          Dim dstDepot As DataSet
          dstDepot = typConnection.dbcConnector.GetDataSet(strDepot)
          typDepot = clsPickupDeliveryArea.Populate_PickupDeliveryArea(dstDepot, typConnection, 0)

          typManifest._ToDepotCode = typDepot.Code
          typManifest._ToDepotDescription = typDepot.Description
        Case 1 'Customer                                                                               
          strDepot = clsSenderReceiver.GetSQL_SenderReceiver(" WHERE ID = " & typManifest.ToDepotID, typConnection)
          Dim typDepot As cls_SenderReceiver
          Dim dstDepot As DataSet
          dstDepot = typConnection.dbcConnector.GetDataSet(strDepot)
          typDepot = clsSenderReceiver.Populate_SenderReceiver(dstDepot, typConnection)

          typManifest._ToDepotCode = typDepot.Code
          typManifest._ToDepotDescription = typDepot.Name
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub
  ''' <summary>
  ''' Resolves LoadTypeID through the LOAD_TYPE parameter class and copies its code and description.
  ''' </summary>
  Public Shared Sub PopulateLoadType(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars)
    Try
      Dim typParam As cls_Param

      typParam = typConnection.prmParameters.GetParamClass("LOAD_TYPE", typManifest.LoadTypeID)
      typManifest._LoadTypeCode = typParam.Code
      typManifest._LoadTypeDescription = typParam.Description

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Reads code, description and NumField1 for StatusID from the MANIFEST_STATUS parameters, one
  ''' lookup per value.
  ''' </summary>
  Public Shared Sub PopulateStatus(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars)

    Try
      typManifest._StatusCode = clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ReturnTypes.id, typManifest.StatusID, ReturnTypes.code, False, False)
      typManifest._StatusDescription = clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ReturnTypes.id, typManifest.StatusID, ReturnTypes.description, False, False)
      ' Val gives the leading numeric part of the NumField1 text and 0 when there is none, so a
      ' status without a number gets 0.
      typManifest._StatusNumeric = Val(clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ReturnTypes.ID, typManifest.StatusID, ReturnTypes.NumField1, False, False).ToString)
      ' Right after population the current and previous numeric status are equal.
      typManifest._PrevStatusNumeric = typManifest._StatusNumeric
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub
#End Region

#Region " Populate Manifest Info Functions "
  ''' <summary>
  ''' Fetches the vehicle type for the manifest's VehicleTypeID and copies its code and description.
  ''' </summary>
  Public Shared Sub PopulateVehicleType(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars)
    Try
      Dim typVehType As cls_TMS_VehicleType

      typVehType = clsVehicleType.GetTMS_VehicleType(typManifest.VehicleTypeID, typConnection)
      typManifest._VehicleTypeCode = typVehType.Code
      typManifest._VehicleTypeDescription = typVehType.Description
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub
#End Region

#Region "Populate Functions"
#Region "Single Depot"
  ''' ------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' A collection of classes is returned called cls_TMS_Manifest. All records found in the 
  ''' dataset are assigned a class in the list.
  ''' </summary>
  ''' <param name="dstDataset">The Dataset</param>
  ''' <param name="typConnection">The Connection Class CARRIES CURRENT USER INFO</param>
  ''' <returns>List(of cls_TMS_Manifest) - List of the classes.</returns>
  ''' <remarks></remarks>
  ''' ------------------------------------------------------------------------------------------------
  Public Shared Function Populate_TMS_Manifests(ByVal dstDataset As DataSet,
                                        ByVal typConnection As IConnectionVars) As List(Of cls_TMS_Manifest)
    Try
      ' Cannot do anything without a dataset!
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
        Case TrueFalseErrorType.eError
          typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                               typConnection.dbcConnector.GetErrorException,
                                               MsgBoxStyle.Critical)
        Case TrueFalseErrorType.eFalse
          Dim lstConsignment_Tables As New List(Of cls_TMS_Manifest)

          For Each drrRow As DataRow In dstDataset.Tables(0).Rows
            Dim typConsignment_Table As New cls_TMS_Manifest
            ' Only the ID column of each row is used: every manifest is loaded again through
            ' GetTMS_Manifest, one call per row, and the New object made above is replaced by that
            ' result.
            typConsignment_Table = GetTMS_Manifest(drrRow.Item("ID"), typConnection)

            lstConsignment_Tables.Add(typConsignment_Table)
          Next
          Return lstConsignment_Tables
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

#End Region

#End Region

End Class
