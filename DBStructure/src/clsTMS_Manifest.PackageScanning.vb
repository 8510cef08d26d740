' Handles a package-level barcode scan that adds a transport package to a manifest or removes it
' from one. ProcessPackageScanOntoManifest is the entry point. It finds the package's line on the
' manifest, copies the scan log to every item in the package, flags the line as scanned and raises
' an add event. When the package had no line on this manifest, it also takes the package off any
' outstanding manifest and plans it onto this one. The planning record that starts the new line
' comes from GetOutstandingPackageManifestLines, or from EnsureDepotRecordExists, which either
' delivers an open inbound line into the depot or clears linehaul lines through
' RemoveInboundScannedItemFromLinehaulManifests and then reuses or inserts a depot planning row.
Imports CentralHandlerLibrary
Imports System.Text
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

#Region "Manifest processing"

    ''' <summary>
    ''' Add or remove a Barcode ScanLog item from a Manifest
    ''' </summary>
    ''' <param name="typScanLog"></param>
    ''' <param name="typManifest"></param>
    ''' <param name="bIsRemove">Are we removing this item from this manifest?</param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Shared Function ProcessPackageScanOntoManifest(ByVal typScanLog As cls_BarcodeScanLog _
                                                            , ByVal typManifest As cls_TMS_Manifest _
                                                            , bIsRemove As Boolean _
                                                            , typTracking As clsTrackingParams _
                                                            , bIsInTransit As Boolean _
                                                            , typConnection As IConnectionVars) As Boolean
        ' Any exception is passed to the connection's handler and gives False. True means the scan
        ' was handled or there was nothing to do.
        Try
            Dim iManifestLineID As Long
            Dim bFoundInTransit As Boolean
            Dim strSQL As New StringBuilder
            ' Only the first returned row is used below. It supplies the line ID and
            ' ScannedOntoManifestFlag.
            Dim dvManifestLines As DataView = GetManifestLinesForBarcode(typManifest.ID, typScanLog.Barcode, typConnection, typScanLog.TransportPackageID)

            ' A removal with no line on the manifest has nothing to undo. It returns early, before
            ' any SQL or event runs.
            If bIsRemove AndAlso (dvManifestLines Is Nothing OrElse dvManifestLines.Table.Rows.Count = 0) Then
                'Item is already removed from the manifest
                Return True
            End If

            ' On removal, the tracking on the first matching line is removed here, before the flag
            ' check below. So it runs even when that line is already flagged as scanned.
            If Not dvManifestLines Is Nothing AndAlso dvManifestLines.Table.Rows.Count > 0 Then
                'Yes we have a main item from this Package on the manifest.
                If bIsRemove Then
                    'Remove Event
                    RemoveAnyStatusTrackingFromManifest(New List(Of Long) From {dvManifestLines(0)("ID")}, 0, typTracking, typConnection, False)
                End If
            End If

            ' iManifestLineID stays 0 when no line exists. That zero later decides whether the
            ' full planning path runs.
            If Not dvManifestLines Is Nothing AndAlso dvManifestLines.Table.Rows.Count > 0 Then
                'Yes we have a main item from this Package on the manifest.
                If CInt(dvManifestLines(0)("ScannedOntoManifestFlag")) = 1 Then
                    'Return isTRUE because this code runs recursively (as we're creating duplicate BarcodeScanLogs for each item in the package).
                    Return True
                Else
                    'Update ManifestLine
                    iManifestLineID = CLng(dvManifestLines(0)("ID")) 'Used at end of function. 
                End If
            End If

            'Add Package scan to all items in the Package.
            strSQL.AppendLine(GetSQL_DuplicateBarcodeScanLogsForPackage(typScanLog, typConnection))
            ' The flag update is batched into the same ExecSQL text as the scan-log INSERT, so
            ' both go to the database in one call. It is added only when a line was found.
            If iManifestLineID > 0 Then
                strSQL.AppendLine(" UPDATE TMS_ManifestLine SET ScannedOntoManifestFlag = " & 1 & " WHERE ID = " & iManifestLineID)
            End If
            ' The result of this call is not checked. A failure here does not stop the event or
            ' planning steps.
            typConnection.dbcConnector.ExecSQL(strSQL.ToString)

            'Create the event for this change
            If Not bIsRemove Then
                Dim sEventGuid As Guid = Guid.NewGuid
                ' The event type follows the manifest's depots: different From and To depots give
                ' the outbound event, and equal depots give the linehaul event. For example, From
                ' 3 and To 3 gives linehaul.
                If typManifest.FromDepotID <> typManifest.ToDepotID Then
                    'Outbound
                    clsEvent.CreateTransportPackageConsignmentEvents(eEventType.TransportPackageAddToOutboundManifest, typScanLog.TransportPackageID, typManifest.ID, typConnection)
                Else
                    'Linehaul
                    clsEvent.CreateTransportPackageConsignmentEvents(eEventType.TransportPackageAddToLinehaulManifest, typScanLog.TransportPackageID, typManifest.ID, typConnection)
                End If
            End If

            ' A removal, or an add where the package already had a line on this manifest, ends
            ' here. Only a package with no line on this manifest goes on to be planned onto it.
            If bIsRemove OrElse iManifestLineID > 0 Then
                Return True
            End If

            'We are adding a complete Package to a Manifest and no items of that package are on the Manifest.
            'This needs processing similair to the ConsignmentScanning _processPackageItems() function.

            'Process Consignments/Items already delivered in the Depot (Only occurs when Package is already Completed.
            Dim objTransportPackage As cls_TMS_TransportPackage = clsTransportPackage.GetTMS_TransportPackage(typScanLog.TransportPackageID, typConnection, True)

            ' The package status ID is compared with the ID for TRANSPORT_PACKAGE_STATUS parameter
            ' 5. When they match, one linehaul line of this package is sought whose status is not
            ' the ID for TRACKING_STATUS parameter 10. That line is then handed to
            ' RemovePackagesFromCompletedManifest, keyed by package ID.
            If objTransportPackage.StatusID = clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", 5) Then 'Complete Status
                strSQL.Clear()
                strSQL.AppendLine("SELECT TOP 1 ID FROM TMS_ManifestLine WHERE TransportPackageID = " & typScanLog.TransportPackageID & " AND ManifestType = " & e_ManifestType.Linehaul)
                strSQL.AppendLine(" AND LineStatusID <> " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 10))
                Dim dsManifestLine As DataSet = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
                ' An empty result leaves nothing to remove. An error is reported and returns
                ' False, which abandons the add.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsManifestLine)
                    Case TrueFalseErrorType.False
                        'Remove non-completed items from a Completed Manifest.
                        RemovePackagesFromCompletedManifest(New Dictionary(Of Long, Long) From {{typScanLog.TransportPackageID, dsManifestLine.Tables(0).Rows(0)("ID")}}, typConnection, typTracking)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Return False
                End Select
            End If

            ' Up to two lines are fetched, but only the first is inspected.
            Dim dataView_Outstanding As DataView = GetOutstandingPackageManifestLines(typScanLog.TransportPackageID, typConnection)
            Dim iNextMarker As Long

            If Not dataView_Outstanding Is Nothing AndAlso dataView_Outstanding.Count > 0 Then

                Dim rowManifestLine As DataRowView = dataView_Outstanding(0)

                ' The line's status ID is mapped back to its enum code so it can be compared with
                ' e_TrackingStatus values.
                Dim iStatusCode As Integer = clsParamVar.GetEnum(typConnection, "TRACKING_STATUS", rowManifestLine("StatusID"))

                '2 - Hasn't arrived in the depot yet
                If iStatusCode = e_TrackingStatus.Collecting _
                    OrElse iStatusCode = e_TrackingStatus.Scheduled Then
                    ' A Collecting or Scheduled line has not reached a depot. Setting this flag
                    ' forces the else branch, which removes the line and ensures a depot planning
                    ' record.
                    bFoundInTransit = True
                End If

                'Added the last status check in 5.4.14 to avoid the issue when an end to end batch is in a damaged state.
                If Not bFoundInTransit AndAlso rowManifestLine("FromDepotID") <> rowManifestLine("ToDepotID") AndAlso rowManifestLine("ToDepotID") = typManifest.ToDepotID AndAlso typManifest.FromDepotID <> rowManifestLine("FromDepotID") Then
                    ' This runs when the line is not in transit, its manifest crosses depots, it
                    ' ends at this manifest's destination, and it starts elsewhere. For example, a
                    ' line on 2->5 with this manifest on 4->5 is marked DepotReceived. If this
                    ' manifest is also 2->5, the line goes to the else branch instead.
                    SetManifestLineTo(rowManifestLine("ManifestLineID"), e_TrackingStatus.DepotReceived, typTracking, rowManifestLine("FreightTypeID"), typConnection)
                    ' CurrentPlanningID is replaced with the line's NextPlanningID. The new line
                    ' then starts from the planning record after the leg that was just received.
                    dataView_Outstanding(0)("CurrentPlanningID") = dataView_Outstanding(0)("NextPlanningID")
                Else
                    'Remove from existing manifest (as it's not in transit)
                    RemoveAnyStatusTrackingFromManifest(New List(Of Long) From {dataView_Outstanding(0)("ManifestLineID")}, 0, typTracking, typConnection)
                    'Ensure there is a planning record at the depot.
                    EnsureDepotRecordExists(rowManifestLine, typManifest, typConnection)
                End If
                ' rowManifestLine is the same row as dataView_Outstanding(0). This value is either
                ' the NextPlanningID copied above or the ID written by EnsureDepotRecordExists. If
                ' that call found nothing, the value is still the line's PrevPlanningID.
                iNextMarker = dataView_Outstanding(0)("CurrentPlanningID")

            Else
                'Items are not in transit, no need to remove.

                Dim rowPlanning As DataRow = GetCurrentTransportPackagePlanningID(typScanLog.TransportPackageID, typManifest.FromDepotID, typConnection)
                ' With no outstanding line, the package's planning record at the manifest's
                ' from-depot is the start point. If none is found, iNextMarker stays 0 and nothing
                ' is added.
                If Not rowPlanning Is Nothing Then
                    iNextMarker = rowPlanning("CurrentPlanningID")
                End If

            End If

            Dim eConsignmentManifestType As e_ManifestType
            ' This uses the same depot rule as the event choice above: equal depots give Linehaul,
            ' and different depots give Outbound.
            If typManifest.FromDepotID = typManifest.ToDepotID Then
                'Linehaul
                eConsignmentManifestType = e_ManifestType.Linehaul
            Else
                eConsignmentManifestType = e_ManifestType.Outbound
            End If

            ' A zero marker means no planning record was found. The function still returns True
            ' without adding a line.
            If iNextMarker > 0 Then
                Dim iLargestOrderPosition As Integer = clsManifestLine.GetManifestLargestOrderPosition(typManifest.ID, typConnection)
                ' The new line goes after the current last position. For example, if the largest
                ' position is 7, the new line gets 8.
                iLargestOrderPosition += 1
                ' bIsInTransit chooses the active-manifest variant. Both calls receive the same
                ' arguments.
                If bIsInTransit Then
                    SetConsignmentToActiveManifest(iLargestOrderPosition, iNextMarker, typManifest.ID, Nothing, eConsignmentManifestType, typTracking, typConnection)
                Else
                    SetConsignmentToManifest(iLargestOrderPosition, iNextMarker, typManifest.ID, Nothing, eConsignmentManifestType, typTracking, typConnection)
                End If
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds, but does not run, an INSERT…SELECT that copies the given scan-log row once per
    ''' package line. For example, a package with 3 lines gives 3 new scan logs. Each copy takes the
    ''' item's barcode, or the consignment number when the item barcode is null, and the item ID, or
    ''' 0. If an exception occurs, whatever text was built so far is still returned.
    ''' </summary>
    Private Shared Function GetSQL_DuplicateBarcodeScanLogsForPackage(ByVal typScanLog As cls_BarcodeScanLog, typConnection As IConnectionVars) As String
        Dim strSQL As New StringBuilder
        Try
            strSQL.AppendLine("INSERT INTO BarcodeScanLog(Barcode, ScanDate, UserID, WarehouseID, DepotID, ManifestID, ScanActionID, DepotDockLocationID, ScanQuantity")
            strSQL.AppendLine(", CNItemLineID, DateCreated, ReceiverAreaID, ReceiverDepotID, TransportPackageID) ")
            strSQL.AppendLine("SELECT ISNULL(TMS_CNItemLine.Barcode, TMS_Consignment.Consignment_Number) AS Barcode, BarcodeScanLog.ScanDate, BarcodeScanLog.UserID ")
            strSQL.AppendLine(", BarcodeScanLog.WarehouseID, BarcodeScanLog.DepotID, BarcodeScanLog.ManifestID, BarcodeScanLog.ScanActionID, BarcodeScanLog.DepotDockLocationID ")
            strSQL.AppendLine(", BarcodeScanLog.ScanQuantity, ISNULL(TMS_CNItemLine.ID, 0), BarcodeScanLog.DateCreated, BarcodeScanLog.ReceiverAreaID")
            strSQL.AppendLine(", BarcodeScanLog.ReceiverDepotID , BarcodeScanLog.TransportPackageID ")
            strSQL.AppendLine(" FROM BarcodeScanLog ")
            strSQL.AppendLine(" INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = BarcodeScanLog.TransportPackageID ")
            strSQL.AppendLine(" INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_TransportPackageLine.ConsignmentID ")
            ' The LEFT JOIN keeps package lines that have no item line. Those rows fall back to
            ' the consignment number and item ID 0.
            strSQL.AppendLine(" LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_TransportPackageLine.CNItemLineID ")
            ' The source row is chosen by scan-log ID. The package comes from that stored row's
            ' TransportPackageID.
            strSQL.AppendLine(" WHERE BarcodeScanLog.ID = " & typScanLog.ID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL.ToString
    End Function

    ''' <summary>
    ''' Returns up to two lines of the package, excluding statuses with the IDs of TRACKING_STATUS
    ''' parameters 7 and 10. PrevPlanningID is aliased as CurrentPlanningID, so callers treat the
    ''' line's start planning record as the current one. Nothing is returned only on an error or
    ''' exception.
    ''' </summary>
    Private Shared Function GetOutstandingPackageManifestLines(ByVal lTransportPackageID As Long, typConnection As IConnectionVars) As DataView
        Try
            Dim strSQL As New StringBuilder
            strSQL.AppendLine("Select TOP 2 ManifestLine.PrevPlanningID As CurrentPlanningID, ManifestLine.NextPlanningID, ManifestID, CNItemLineID, LineStatusID As StatusID ")
            strSQL.AppendLine(", ManifestLine.ID As ManifestLineID, ManifestLine.ManifestType, TMS_Manifest.FromDepotID, TMS_Manifest.ToDepotID, ManifestLine.ConsignmentID ")
            strSQL.AppendLine(" FROM TMS_ManifestLine AS ManifestLine ")
            ' Because of the LEFT JOIN, a line without a manifest row still appears, with null
            ' depot IDs.
            strSQL.AppendLine(" LEFT JOIN TMS_Manifest ON TMS_Manifest.ID = ManifestLine.ManifestID ")
            strSQL.AppendLine(" WHERE TransportPackageID = " & lTransportPackageID)
            strSQL.AppendLine(" AND LineStatusID NOT IN (" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7))
            strSQL.AppendLine(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 10))
            strSQL.AppendLine(" )")
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return Nothing
            End Select
            Return New DataView(dsData.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes the consignment and item IDs from the row and the manifest's FromDepotID, then calls
    ''' the public overload. No package ID is passed, so that overload's default applies. A positive
    ''' result is written back into the row so the caller can read it.
    ''' </summary>
    Private Shared Function EnsureDepotRecordExists(rowManifestLine As DataRowView, ByVal typManifest As cls_TMS_Manifest, typConnection As IConnectionVars) As Boolean
        Try
            Dim lConsignmentPlanningID As Long
            lConsignmentPlanningID = EnsureDepotRecordExists(rowManifestLine("ConsignmentID"), rowManifestLine("CNItemLineID"), typManifest.FromDepotID, typConnection)

            If lConsignmentPlanningID > 0 Then
                ' This writes into the DataRowView, which changes the DataView's underlying row
                ' that ProcessPackageScanOntoManifest reads next.
                rowManifestLine("CurrentPlanningID") = lConsignmentPlanningID
                Return True
            End If
            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the planning ID from which the item continues at lFromDepotID, or 0 on failure. If
    ''' an open line inbound to that depot exists, its manifest is set in transit, the line is
    ''' delivered and its NextPlanningID is returned. Otherwise linehaul lines are removed and a
    ''' depot planning row is found, reopened or inserted. A package ID left at its default goes
    ''' into the SQL as 0.
    ''' </summary>
    Public Shared Function EnsureDepotRecordExists(lConsignmentID As Long, lCNItemLineID As Long, lFromDepotID As Long, typConnection As IConnectionVars _
                                                   , Optional ByVal lTransportPackageID As Long = Nothing, Optional ByVal bWithinTransaction As Boolean = False) As Long
        Try
            Dim strSQL As New StringBuilder
            Dim dsData As DataSet
            Dim strProcName As String

            '< exists in transit for this depot?
            Dim lTopManifestLineID As Long
            Dim lTopManifestID As Long
            Dim lTopNextPlanningID As Long
            Dim lTopFreightTypeID As Long

            strProcName = ""

            Dim typTracking As New clsTrackingParams(typConnection)

            ' _typManifestDefaults is a shared cache. It is built on the first call with that
            ' call's connection and reused by every later call.
            If _typManifestDefaults Is Nothing Then
                _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")
            End If

            Dim lOutboundStatusID As Long = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.Outbound)
            Dim lCreatedStatusID As Long = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.Created)
            Dim lCompletedStatusID As Long = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.Completed)

            Dim lPresumedDeliveredStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", 12)
            Dim lLinehaulDeliveredStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7)

            '+ Find manifest
            strSQL.AppendLine("SELECT MF.ID as ManifestID, MFL.ID as ManifestLineID, CON.FreightTypeID AS ConsignmentFreightTypeID ")
            strSQL.AppendLine("FROM TMS_ManifestLine AS MFL ")
            strSQL.AppendLine("INNER JOIN TMS_Manifest AS MF ON MF.ID = MFL.ManifestID ")
            strSQL.AppendLine("LEFT JOIN TMS_Consignment AS CON ON CON.ID = MFL.ConsignmentID ")
            strSQL.AppendLine($"WHERE MFL.ConsignmentID = {lConsignmentID} ")
            strSQL.AppendLine($"AND MFL.CNItemLineID = {lCNItemLineID} ")
            strSQL.AppendLine($"AND MFL.TransportPackageID = {lTransportPackageID} ")
            strSQL.AppendLine($"AND MF.ToDepotID = {lFromDepotID} ")
            strSQL.Append($"AND MF.StatusID in ({lCreatedStatusID}, {lCompletedStatusID} ")

            ' Unless DO_NOT_MAKE_IN_TRANSIT is Yes, lines on Outbound manifests are matched as
            ' well as Created and Completed ones.
            If _typManifestDefaults.GetValue_DefaultValue("DO_NOT_MAKE_IN_TRANSIT") <> clsYesNoVar.Yes(typConnection) Then
                strSQL.Append($",{lOutboundStatusID} ")
            End If
            strSQL.AppendLine(")")
            ' A line qualifies if it is on a cross-depot manifest and not in the
            ' linehaul-delivered status. It also qualifies if it has ManifestType 1 and is in
            ' neither that status nor the presumed-delivered status.
            strSQL.AppendLine($"AND ((MF.FromDepotID <> MF.ToDepotID AND MFL.LineStatusID <> {lLinehaulDeliveredStatusID}) ")
            strSQL.AppendLine($" OR (MFL.ManifestType = 1 AND MFL.LineStatusID NOT IN ({lPresumedDeliveredStatusID},{lLinehaulDeliveredStatusID}))) ")

            ' When ALWAYS_REMOVE_FROM_MANIFEST is Yes, the query never runs and lTopManifestID
            ' stays 0. The removal and planning path is then always taken.
            If _typManifestDefaults.GetValue_DefaultValue("ALWAYS_REMOVE_FROM_MANIFEST") <> clsYesNoVar.Yes(typConnection) Then

                dsData = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                    Case TrueFalseErrorType.True
                        'Found nothing at depot instransit
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Case Else
                        'Take top record found
                        lTopManifestID = dsData.Tables(0).Rows(0).Item("ManifestID")
                        ' Only the first row is used when several manifests match.
                        lTopManifestLineID = dsData.Tables(0).Rows(0).Item("ManifestLineID")
                        lTopFreightTypeID = dsData.Tables(0).Rows(0).Item("ConsignmentFreightTypeID")
                End Select
            End If

            If lTopManifestID > 0 Then
                'Exists.

                'Set manifest to inTransit if required.
                If SetManifestToInTransit(typConnection, lTopManifestID, bWithinTransaction, False) Then

                    ' An item-level line, one with CNItemLineID greater than 0, is delivered with
                    ' the package-consignment flag set.
                    Dim bDeliverPkgConsignment As Boolean = (lCNItemLineID > 0)
                    DeliverManifestLine(lTopManifestLineID, lConsignmentID, typConnection, lTopFreightTypeID, typTracking, lFromDepotID, bDeliverPkgConsignment, bWithinTransaction)
                    ' NextPlanningID is read after DeliverManifestLine so that any value the
                    ' delivery wrote is returned. If the line row is gone, the result stays 0.
                    strProcName = String.Format("SELECT NextPlanningID FROM TMS_ManifestLine WHERE ID = {0} ", lTopManifestLineID)
                    dsData = typConnection.dbcConnector.GetDataSet(strProcName)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                        Case TrueFalseErrorType.True
                            'Removed
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Case Else
                            lTopNextPlanningID = dsData.Tables(0).Rows(0).Item("NextPlanningID")
                    End Select
                    Return lTopNextPlanningID
                Else
                    ' Nothing converts to 0 for a Long, so callers see the same result as a
                    ' failure.
                    Return Nothing
                End If
            End If

            'Remove the item from the current linehaul manifest(s)
            RemoveInboundScannedItemFromLinehaulManifests(lConsignmentID, lCNItemLineID, lFromDepotID, typTracking, typConnection, lTransportPackageID, bWithinTransaction)

            'This is the case where everything is received at the fromDepot. Therefore we can create a planning event. If we else already are in transit to the fromDepot then a planning event would have existed.
            strSQL.Clear()
            ' The batch first reuses a depot planning row at lFromDepotID that is in-actual but
            ' not out-actual. If there is none, it closes every planning row of the item as
            ' DepotReceived. It then reopens a depot row at this depot as Scheduled, or inserts a
            ' new Scheduled one. The final SELECT returns the chosen ID.
            strSQL.AppendLine("DECLARE @NewID As BIGINT")
            strSQL.AppendLine($" SELECT TOP 1 @NewID=ID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = {lConsignmentID} AND CNItemLineID = {lCNItemLineID} AND TransportPackageID = {lTransportPackageID} ")
            strSQL.AppendLine($" AND InActualFlag = 1 And OutActualFlag=0 And LocationReferenceTypeID = {clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.Depot)} ")
            strSQL.AppendLine($" AND LocationReferenceID = {lFromDepotID}")
            strSQL.AppendLine(" IF ISNULL(@NewID,0) = 0 ")
            strSQL.AppendLine(" BEGIN ")
            strSQL.AppendLine($"   UPDATE TMS_ConsignmentPlanning Set StatusID = {clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.DepotReceived)}")
            ' This update has no location filter. It sets the actual flags on all of the item's
            ' planning rows before the row at this depot is reopened below.
            strSQL.AppendLine($"   , InActualFlag = 1, OutActualFlag = 1, InProposedFlag = 0, OutProposedFlag = 0  WHERE ConsignmentID = {lConsignmentID} And CNItemLineID = {lCNItemLineID} AND TransportPackageID = {lTransportPackageID}")
            strSQL.AppendLine($"    SET @NewID = (SELECT TOP 1 ID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = {lConsignmentID} And CNItemLineID = {lCNItemLineID} AND TransportPackageID = {lTransportPackageID} ")
            strSQL.AppendLine($"    And LocationReferenceTypeID = {clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.Depot)} ")
            strSQL.AppendLine($"    And LocationReferenceID = {lFromDepotID})")
            strSQL.AppendLine($"    IF ISNULL(@NewID,0) > 0 ")
            strSQL.AppendLine($"    BEGIN")
            strSQL.AppendLine($"    UPDATE TMS_ConsignmentPlanning Set StatusID = {clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Scheduled)}, InActualFlag = 1, OutActualFlag = 0 WHERE ID = @NewID")
            strSQL.AppendLine($"    END")
            strSQL.AppendLine($"    ELSE")
            strSQL.AppendLine($"    BEGIN")
            strSQL.AppendLine($"     INSERT INTO TMS_ConsignmentPlanning(ConsignmentID, CNItemLineID, LocationReferenceTypeID, LocationReferenceID, InActualFlag, StatusID, TransportPackageID)")
            strSQL.AppendLine($"    VALUES({lConsignmentID}, {lCNItemLineID}, {clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.Depot)}")
            strSQL.AppendLine($"     , {lFromDepotID}, 1, {clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Scheduled)}, {lTransportPackageID})")
            strSQL.AppendLine($"     SET @NewID = @@IDENTITY")
            strSQL.AppendLine($"    END")
            strSQL.AppendLine(" END ")
            strSQL.AppendLine("SELECT @NewID")
            dsData = typConnection.dbcConnector.GetDataSet(strSQL.ToString)

            ' A non-empty result returns the first column. An empty result or an error returns 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.False
                    Return dsData.Tables(0).Rows(0).Item(0)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

            Return 0

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Collects the item's lines on cross-depot manifests with Collecting, InProgress or Scheduled
    ''' status and removes their tracking in one call. Lines leaving lFromDepotID are kept only when
    ''' InProgress. For example, with depot 5, a Scheduled line on 2-&gt;5 is removed, a Scheduled
    ''' line on 5-&gt;7 is kept, and an InProgress line on 5-&gt;7 is removed.
    ''' </summary>
    Private Shared Function RemoveInboundScannedItemFromLinehaulManifests(ByVal lConsignmentID As Long, ByVal lCNItemLineID As Long, ByVal lFromDepotID As Long _
                                                                          , typTracking As clsTrackingParams, typConnection As IConnectionVars _
                                                                          , Optional ByVal lTransportPackageID As Long = Nothing, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Try
            Dim strSQL As New StringBuilder
            Dim dsData As DataSet
            Dim lAllTripIDs As New List(Of Long)

            '> exists of different consignment with shared route
            Dim lCollectingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Collecting)
            Dim lInProgressStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.InProgress)
            Dim lScheduledStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Scheduled)

            strSQL.AppendLine("SELECT MF.ID as ManifestID, MFL.ID as ManifestLineID, CON.FreightTypeID AS ConsignmentFreightTypeID ")
            strSQL.AppendLine("FROM TMS_ManifestLine AS MFL ")
            strSQL.AppendLine("INNER JOIN TMS_Manifest AS MF ON MF.ID = MFL.ManifestID ")
            ' Unlike the lookup in EnsureDepotRecordExists, this is an INNER JOIN, so lines whose
            ' consignment row is missing are not removed.
            strSQL.AppendLine("INNER JOIN TMS_Consignment AS CON ON CON.ID = MFL.ConsignmentID ")
            strSQL.AppendLine($"WHERE MFL.ConsignmentID = {lConsignmentID} ")
            strSQL.AppendLine($"AND MFL.CNItemLineID = {lCNItemLineID} ")
            strSQL.AppendLine($"AND MFL.TransportPackageID = {lTransportPackageID} ")
            strSQL.AppendLine($"AND MFL.LineStatusID in ({lCollectingStatusID}, {lInProgressStatusID}, {lScheduledStatusID}) ")
            strSQL.AppendLine("AND (MF.FromDepotID <> MF.ToDepotID) ")

            '> There's a linehaul manifest involving the same item at different dates.
            strSQL.AppendLine($"AND (MF.FromDepotID <> {lFromDepotID} OR (MF.FromDepotID = {lFromDepotID} AND MFL.LineStatusID = {lInProgressStatusID}))")
            dsData = typConnection.dbcConnector.GetDataSet(strSQL.ToString)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.False
                    For Each rowConConsignmentLinehauls As DataRow In dsData.Tables(0).Rows
                        lAllTripIDs.Add(rowConConsignmentLinehauls.Item("ManifestLineID"))
                    Next
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                ' No matching lines means nothing to remove. It returns True without calling the
                ' removal.
                Case Else
                    Return True
            End Select

            'If delivered etc.
            Return RemoveAnyStatusTrackingFromManifest(lAllTripIDs, 0, typTracking, typConnection, bWithinTransaction)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


#End Region


End Class
