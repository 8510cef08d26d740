' Handles depot scanning and manifest planning: it processes queued scan-into-depot and
' scan-onto-manifest requests, moves manifest lines through their tracking statuses up to
' Delivered, builds the SQL batches that put planning records on a manifest and make them active,
' and finds current planning records by barcode or transport package. A queue row gives the
' manifest and user, and its BarcodeScanLog rows are read one by one. Each scan is matched to a
' manifest line or planning record by the lookup functions, then attached with
' SetConsignmentToActiveManifest and finished with DeliverManifestLine.
' SetConsignmentToActiveManifest joins the GetSQL_SetConsignmentToManifest and
' GetSQL_SetManifestLineToActive batches into one execution and then renumbers line positions with
' CheckOrderPosition. Every member is Shared and keeps no state of its own, so transaction state
' lives only on typConnection.dbcConnector. Errors are reported through typConnection.chlHandler.
Imports System.Data.SqlTypes
Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.InterfacesWin
Imports Newtonsoft.Json
Imports System.Net.Http
Imports DBStructure.clsConsignment
Imports DBStructure.clsBarcodeScanLog
Imports LANTAVIA.Interfaces

Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

#Region "Properties and Variables"

#End Region

#Region "Functions"

#Region "Consignment to Manifest LInking Logic (SetConsignmentToActiveManifest etc)"
#Region "Scanning"

    ' only process: 
    ' A. Barcodes that should be on the manifest, that arenrt. 
    ' B. Barcodes that shouldnt be on the manifest, but are. 
    ' C. Barcodes that are on the manifest. (or should be). 
    Private Shared Function ProcessScanIntoDepotRequest(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, rowManifestQueue As DataRow) As Boolean
        ' Handles one scan-into-depot queue entry. It first moves the manifest itself on
        ' (InTransit becomes AtDestination), then walks the entry's scans in order. Each scan is
        ' either taken off its tracking (scan-on action) or matched to a line on this manifest, an
        ' open line on another manifest, or a current planning record at the manifest's from
        ' depot, and is then delivered at the manifest's to depot.
        Dim dsScanLog As DataSet
        Dim typManifest As LANTAVIA.Entities.cls_TMS_Manifest
        Dim vwNewManifestLines As New DataView
        Dim strSQL As String = ""
        Dim typScan As LANTAVIA.Entities.cls_BarcodeScanLog
        Dim rowManifestLine As DataRow
        ' Created once and shared by every tracking call in the loop; it supplies the status and
        ' location IDs the SQL builders read, such as ReadyStatusID, ActiveStatusID and
        ' DepotLocationID.
        Dim typTracking As New clsTrackingParams(typConnection)
        Dim iTrackingID As Long
        Dim to_add As Boolean
        Dim bScanOK As Boolean = True
        Dim manifest_type As e_ManifestType
        Dim trackingPlanningIDs As New List(Of Long)
        Dim lUserId As Long = 0
        ' lPrevConsignmentID and lPrevTPID hold the consignment and package of the last scan that
        ' produced events. Only the delivery branch near the end of the loop sets them, and the
        ' check before each scan reads them to decide whether to start a new event group.
        Dim lPrevConsignmentID As Long = 0
        Dim lPrevTPID As Long = 0
        ' Shared by the consignment events of consecutive scans, so scans of the same consignment
        ' are grouped under one parent scan ID until the check in the loop issues a new GUID.
        Dim gNewParentCNScanId As Guid
        Dim lCurrPlanID As Long
        Dim outstandingPackageLines As DataView = Nothing
        Dim packageToBeUpdated As LANTAVIA.Entities.cls_TMS_TransportPackage = Nothing
        Dim bIsSplit As Boolean

        Try
            ' The queue row's ManifestID is kept in iTrackingID, so every later use of iTrackingID
            ' means the manifest ID, not a planning record ID.
            iTrackingID = rowManifestQueue("ManifestID")
            lUserId = rowManifestQueue("UserID")
            gNewParentCNScanId = Guid.NewGuid()
            typManifest = GetTMS_Manifest(iTrackingID, typConnection, True)
            ' A manifest whose from depot equals its to depot is treated as a provisional
            ' sign-off, and any other as a standard departure. This type is used for every line
            ' the loop attaches to the manifest.
            If typManifest.FromDepotID = typManifest.ToDepotID Then
                manifest_type = e_ManifestType.ProvisionalSignOff
            Else
                manifest_type = e_ManifestType.StandardDeparture
            End If
            ' The manifest is read a second time, and the status checks and updates below use this
            ' second copy.
            typManifest = GetTMS_Manifest(iTrackingID, typConnection, True)
            ' The status before this call is kept so the audit entry can show old and new when
            ' InTransit moves to AtDestination.
            Dim lManOldStatusID As Long = typManifest.StatusID
            ' The stored status ID is mapped back to the e_ManifestStatus enum through NumField1
            ' of the MANIFEST_STATUS parameter list before the cases are compared.
            Select Case clsParamVar.GetEnum(typConnection, "MANIFEST_STATUS", typManifest.StatusID, ReturnTypes.NumField1, False)
                ' An open or closed manifest cannot take depot scans. The message names the
                ' manifest number, its status description and the queue user, and the function
                ' returns True without reading any scan of the entry.
                Case e_ManifestStatus.Open, e_ManifestStatus.Closed
                    Dim strstatus As String = ""
                    Dim strUpdatedBy As String = ""

                    strstatus = clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ReturnTypes.ID, typManifest.StatusID, ReturnTypes.Description, False, False)
                    strUpdatedBy = clsUser.GetUserUName(rowManifestQueue("UserID"), typConnection)
                    'fail: cannot scan into a manifest that is not in transit. 
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.chlHandler.GetMLMessage("clsTMS_Manifest_6", New String() {typManifest.ManifestNumber, strstatus, strUpdatedBy}), MsgBoxStyle.Critical)
                    ' True here reports the entry as handled even though no scan was applied.
                    Return True

                Case e_ManifestStatus.InTransit
                    'now update manifest status and close the manifest. 
                    typManifest.StatusID = GetManifestStatusID(e_ManifestStatus.AtDestination, typConnection)
                    typManifest.ActFinishDateTime = Now
                    typManifest.LastUpdated = Now
                    typManifest.UpdatedByID = lUserId
                    ' The complete flag is set only for the ScanIntoDepotComplete action; other
                    ' depot-scan actions leave it as stored.
                    If rowManifestQueue("UpdateType") = e_ManifestQueueAction.ScanIntoDepotComplete Then
                        typManifest.ScanIntoDepotCompleteFlag = YesNoType.Yes
                    End If
                    UpdateTMS_Manifest(typManifest, typConnection, False, False, False, True)
                    ' make the fleet available again
                    UpdateFleetStatus(iTrackingID, eFleetStatus.Available, typConnection)
                    AdManifestStatusChangeToAuditLog(iTrackingID, typManifest.ManifestNumber, typManifest.StatusID, lManOldStatusID, typConnection, False)
                ' A manifest already at its destination keeps its status but gets its finish time,
                ' updater and complete flag stamped again, and its fleet is released once more. No
                ' audit entry is written because the status does not change. Any other status
                ' matches no case, and its scans are still processed.
                Case e_ManifestStatus.AtDestination
                    typManifest.ActFinishDateTime = Now
                    typManifest.LastUpdated = Now
                    typManifest.UpdatedByID = lUserId
                    If rowManifestQueue("UpdateType") = e_ManifestQueueAction.ScanIntoDepotComplete Then
                        typManifest.ScanIntoDepotCompleteFlag = YesNoType.Yes
                    End If
                    UpdateTMS_Manifest(typManifest, typConnection, False, False, False, True)
                    ' make the fleet available again
                    UpdateFleetStatus(iTrackingID, eFleetStatus.Available, typConnection)

            End Select
            ' The entry's scans are chosen by the queue row's ID, which is joined into the WHERE
            ' text, and are read in the order the scan-log query returns them.
            strSQL = GetSQL_BarcodeScanLog(typConnection, "WHERE ManifestQueueID = " & rowManifestQueue("ID"))
            dsScanLog = typConnection.dbcConnector.GetDataSet(strSQL)
            ' for each barcode:
            If typConnection.dbcConnector.DatasetIsEmpty(dsScanLog) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            Else
                For lngScanIndex As Integer = 0 To dsScanLog.Tables(0).Rows.Count - 1
                    ' Reset for each scan, so a failure on one scan does not stop the next scan
                    ' from attaching or delivering.
                    bScanOK = True
                    typScan = Populate_BarcodeScanLog(dsScanLog, typConnection, lngScanIndex)
                    ' A scan counts as an add when its action ID equals the BARCODE_SCAN_ACTION ID
                    ' whose NumField1 is ScanOn. Every other action goes through the delivery
                    ' branch.
                    to_add = typScan.ScanActionID = clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", e_ManifestQueueAction.ScanOn, ReturnTypes.NumField1, False)
                    ' CN Line and package are currently bound together 

                    rowManifestLine = GetManifestLineDataRow(typScan.Barcode, iTrackingID, typConnection, typScan.TransportPackageID)
                    ' A new parent scan GUID is taken when the previous event scan was a package
                    ' (lPrevTPID not 0), or when the previous consignment differs from this line's
                    ' consignment or package. For example, previous consignment 10 with package 0
                    ' followed by a line of consignment 10 with package 0 keeps the GUID, while a
                    ' line of consignment 11 gets a new one.
                    If rowManifestLine IsNot Nothing AndAlso (lPrevTPID <> 0 OrElse (lPrevConsignmentID <> 0 AndAlso (rowManifestLine("ConsignmentID") <> lPrevConsignmentID Or rowManifestLine("TransportPackageID") <> lPrevTPID))) Then
                        gNewParentCNScanId = Guid.NewGuid()
                    End If

                    ' For a scan-on, a line found on this manifest has the tracking of its
                    ' planning record removed, and for a package scan duplicate scan logs are
                    ' written for the package. With no line found, this scan does nothing further.
                    If to_add Then ''or should be on the manifest. 
                        ' if the barcode SHOULD be on the manifest, but is not. Add it. 
                        trackingPlanningIDs.Clear()
                        If rowManifestLine IsNot Nothing Then
                            trackingPlanningIDs.Add(rowManifestLine("CurrentPlanningID"))
                            RemoveAnyStatusTrackingFromManifest(trackingPlanningIDs, 0, typTracking, typConnection, False)
                            If typScan.TransportPackageID > 0 Then
                                typConnection.dbcConnector.ExecSQL(GetSQL_DuplicateBarcodeScanLogsForPackage(typScan, typConnection))
                            End If
                        End If
                    Else
                        ' check to see if this consignment SHOULD be on the Manifest. if it is(should be on a different manifest). remove From manifest.
                        ' otherwise, just take the tracking status off of it. (can happen if you disembark a load.)

                        If typScan.TransportPackageID = 0 Then
                            outstandingPackageLines = clsTransportPackage.GetOutstandingTransportPackageLines(typScan.Barcode, typConnection)

                            If outstandingPackageLines IsNot Nothing AndAlso outstandingPackageLines.Count > 0 Then
                                ' only fetch the package object again if it is a different package
                                If packageToBeUpdated Is Nothing OrElse packageToBeUpdated.ID <> outstandingPackageLines(0)("TransportPackageID") Then
                                    packageToBeUpdated = clsTransportPackage.GetTMS_TransportPackage(outstandingPackageLines(0)("TransportPackageID"), typConnection, True)
                                End If

                                ' The package removal runs in its own transaction. It is committed
                                ' only when RemoveConsignmentLinesFromPackage reports success, and
                                ' an exception rolls back and is rethrown to the outer Catch,
                                ' which ends the whole run with False.
                                typConnection.dbcConnector.BeginTransaction()
                                Dim bUpdatePackage As Boolean
                                Try
                                    bUpdatePackage = clsTransportPackageLine.RemoveConsignmentLinesFromPackage(ePackageAuditSource.Manifest,
                                                        New List(Of Long) From {outstandingPackageLines(0)("TransportPackageLineID")},
                                                        New List(Of Long) From {outstandingPackageLines(0)("CurrentPlanningID")},
                                                        outstandingPackageLines(0)("LocationReferenceID"),
                                                        outstandingPackageLines(0)("ManifestType"),
                                                        packageToBeUpdated,
                                                typConnection)


                                    If bUpdatePackage Then
                                        bUpdatePackage = typConnection.dbcConnector.CommitTransaction
                                    End If
                                Catch
                                    typConnection.dbcConnector.RollbackTransaction()
                                    Throw
                                End Try

                                ' A failed removal or commit is rolled back and logged, but the
                                ' loop goes on to deliver the scan anyway.
                                If (Not bUpdatePackage) Then
                                    typConnection.dbcConnector.RollbackTransaction()
                                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                End If
                            End If
                        End If

                        ' The barcode is already on this manifest, so its line is delivered at
                        ' this manifest's to depot. A line with an item line ID above 0 counts as
                        ' a split consignment.
                        If rowManifestLine IsNot Nothing Then
                            bIsSplit = rowManifestLine("CNItemLineID") > 0
                            DeliverManifestLine(rowManifestLine("CurrentPlanningID"), rowManifestLine("ConsignmentID"), typConnection, Val(rowManifestLine("FreightTypeID").ToString()), typTracking, typManifest.ToDepotID, bIsSplit)
                        Else

                            ' There is no line on this manifest, so the oldest open line for the
                            ' package or barcode on any manifest is looked up (the view is ordered
                            ' by manifest line ID).
                            If typScan.TransportPackageID > 0 Then
                                vwNewManifestLines = GetOutstandingPackageManifestLines(typScan.TransportPackageID, typConnection)
                            Else
                                vwNewManifestLines = GetOutstandingManifestLines(typScan.Barcode, typConnection)
                            End If
                            ' If more than 1 in different manifests has the same CN or package. Scan Logs are connected to the wrong manifest cn or package, so always search for a manifest line with the same manifest so it can be used correctly
                            If vwNewManifestLines IsNot Nothing AndAlso vwNewManifestLines.Count > 0 Then
                                ' Status can be Scanned into depot or scanned onto stage, Ignore all other statuses.
                                rowManifestLine = vwNewManifestLines(0).Row
                                Dim bSameToDepot As Boolean = False

                                ' The other manifest's line is already in a depot (ScanIntoDepot
                                ' or ScanOntoStage), so it is delivered on its own manifest at
                                ' that manifest's to depot. It is moved to this manifest only when
                                ' the to depots differ and the from depots match. When the to
                                ' depots match, bSameToDepot stays False, the row is kept, no
                                ' attach happens, and the events below still use that row.
                                If vwNewManifestLines(0)("StatusID") = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.ScanIntoDepot, ReturnTypes.NumField1, False) OrElse vwNewManifestLines(0)("StatusID") = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.ScanOntoStage, ReturnTypes.NumField1, False) Then
                                    bIsSplit = vwNewManifestLines(0)("CNItemLineID") > 0
                                    DeliverManifestLine(vwNewManifestLines(0)("ManifestLineID"), vwNewManifestLines(0)("ConsignmentID"), typConnection, Val(vwNewManifestLines(0)("FreightTypeID").ToString()), typTracking, vwNewManifestLines(0)("ToDepotID"), bIsSplit)
                                    If vwNewManifestLines(0)("ToDepotID") <> typManifest.ToDepotID Then
                                        If vwNewManifestLines(0)("FromDepotID") = typManifest.FromDepotID Then
                                            bSameToDepot = True
                                        Else
                                            ' Dont append this cn line to the new manifest if it does not have a the same from and major to depot
                                            rowManifestLine = Nothing
                                        End If
                                    End If
                                Else
                                    ' For any other status the line's tracking is taken off the
                                    ' other manifest, and the result decides bScanOK. The row is
                                    ' kept for attaching only when both manifests share a from
                                    ' depot.
                                    bScanOK = RemoveTrackingFromManifest(vwNewManifestLines(0)("ManifestLineID"), 0, vwNewManifestLines(0)("ManifestType"), typTracking, 0, typConnection, False)
                                    If vwNewManifestLines(0)("FromDepotID") = typManifest.FromDepotID Then
                                        bSameToDepot = True
                                    Else
                                        ' Dont append this cn line to the new manifest if it does not have a the same from and major to depot
                                        rowManifestLine = Nothing
                                    End If
                                End If

                                ' Attaches the other line's planning record (CurrentPlanningID in
                                ' GetManifestLinesView is the line's PrevPlanningID) to this
                                ' manifest at order position 0. The result of this call is not
                                ' stored, so bScanOK still holds its earlier value.
                                If bScanOK And bSameToDepot Then
                                    ' Attach cn line to the Manifest 
                                    SetConsignmentToActiveManifest(0, rowManifestLine("CurrentPlanningID"), iTrackingID, 0, manifest_type, typTracking, typConnection, False, 0, False, False, 0)

                                    If bScanOK Then
                                        ' The newly made line is read back from this manifest; if
                                        ' it cannot be found, the scan is marked failed and not
                                        ' delivered.
                                        rowManifestLine = GetManifestLineDataRow(typScan.Barcode, iTrackingID, typConnection, typScan.TransportPackageID)
                                        If rowManifestLine IsNot Nothing Then
                                            lCurrPlanID = rowManifestLine("CurrentPlanningID")
                                        Else
                                            bScanOK = False
                                        End If
                                    End If

                                    If bScanOK Then
                                        bIsSplit = rowManifestLine("CNItemLineID") > 0
                                        DeliverManifestLine(lCurrPlanID, rowManifestLine("ConsignmentID"), typConnection, Val(rowManifestLine("FreightTypeID")), typTracking, typManifest.ToDepotID, bIsSplit)
                                    End If
                                End If
                            End If
                        End If

                        ' Nothing matched on any manifest, so the current planning record of the
                        ' package or barcode at this manifest's from depot is used instead.
                        If rowManifestLine Is Nothing Then
                            ' Attach cn line to the manifest 

                            If typScan.TransportPackageID > 0 Then
                                rowManifestLine = GetCurrentTransportPackagePlanningID(typScan.TransportPackageID, typManifest.FromDepotID, typConnection)
                            Else
                                ' The location type and depot are both checked here (the two flags
                                ' are False), so only a record at the from depot as a Depot
                                ' location matches.
                                rowManifestLine = GetCurrentPlanningRecordDataRow(typScan.Barcode, typManifest.FromDepotID, typConnection, False, False)
                            End If


                            If rowManifestLine IsNot Nothing Then
                                If bScanOK Then
                                    ' A successful attach is followed by reading the connector's
                                    ' Identity, which becomes the ID handed to
                                    ' DeliverManifestLine.
                                    bScanOK = SetConsignmentToActiveManifest(0, rowManifestLine("CurrentPlanningID"), iTrackingID, 0, manifest_type, typTracking, typConnection, False, 0, False, False, 0)

                                    If bScanOK Then
                                        lCurrPlanID = typConnection.dbcConnector.Identity
                                    End If
                                End If

                                If bScanOK Then
                                    bIsSplit = rowManifestLine("CNItemLineID") > 0
                                    DeliverManifestLine(lCurrPlanID, rowManifestLine("ConsignmentID"), typConnection, Val(rowManifestLine("FreightTypeID")), typTracking, typManifest.ToDepotID, bIsSplit)
                                End If
                            ElseIf Not String.IsNullOrEmpty(typScan.Barcode) Then
                                ' A non-empty barcode that matches no line and no planning record
                                ' is recorded as unmatched, with its scan log ID and scan date.
                                ' Empty barcodes are skipped without a record.
                                clsUnmatchedBarcodes.InsertUnmatchedBarcodes(New LANTAVIA.Entities.cls_UnmatchedBarcodes With {.Barcode = typScan.Barcode, .BarcodeScanLogID = typScan.ID, .ScanWhen = typScan.ScanDate}, typConnection)
                            End If
                        End If

                        ' Add Audit Log for Transport Package Only if all the lines were Delivered
                        ' No Line Dilivered Audit Log will be added if only one line needs to be delivered
                        If rowManifestLine IsNot Nothing Then
                            If typScan.TransportPackageID > 0 Then
                                ' A package scan writes events for the package's consignments as
                                ' one call. A loose scan writes one consignment event tied to the
                                ' current parent scan GUID.
                                clsEvent.CreateTransportPackageConsignmentEvents(eEventType.ScannedIntoDepot, typScan.TransportPackageID, iTrackingID, typConnection, False)
                            Else
                                clsEvent.CreateConsignmentEvent(eEventType.ScannedIntoDepot, rowManifestLine("ConsignmentID"), rowManifestLine("CNItemLineID"), iTrackingID, gNewParentCNScanId, typConnection, False, 0, 0)
                            End If

                            If typScan.TransportPackageID > 0 Then
                                clsTMS_FleetTracking.CreateLatestTrackingRecordForFleetFromPackage(typConnection, typScan.TransportPackageID, Now, typManifest.ID, typManifest.ToDepotID, False)
                            Else
                                clsTMS_FleetTracking.CreateLatestTrackingRecordForFleet(typConnection, rowManifestLine("ConsignmentID"), Now, typManifest.ID, typManifest.ToDepotID, 0)
                            End If

                            ' Remembered for the grouping check at the start of the next scan.
                            lPrevConsignmentID = rowManifestLine("ConsignmentID")
                            lPrevTPID = rowManifestLine("TransportPackageID")
                        End If
                    End If
                Next
            End If
            ' True means the loop finished; scans that failed on their own do not change the
            ' result.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Only the view last assigned in the loop is disposed here.
            If vwNewManifestLines IsNot Nothing Then
                vwNewManifestLines.Dispose()
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds one batch with a fleet status update for each fleet on the manifest and runs the
    ''' whole batch as a single transaction, so all the fleets change together or none do.
    ''' </summary>
    Private Shared Function UpdateFleetStatus(lManifestID As Long, eFleetStatus As eFleetStatus, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim strSQL As String = String.Empty
        Dim lstManifestFleet As List(Of LANTAVIA.Entities.cls_TMS_ManifestFleet) = clsTMS_ManifestFleet.GetManifestFleets(lManifestID, typConnection)

        For i = 0 To lstManifestFleet.Count - 1
            strSQL = strSQL & clsFleet.GetSQL_SetFleetStatus(lstManifestFleet(i).FleetID, eFleetStatus, typConnection)
        Next

        ' This function already handles BEGIN and START of transaction and does it's return statement appropriately 
        Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
    End Function

    ''' <summary>
    ''' Marks one manifest line Delivered and, when the whole consignment has arrived, moves the
    ''' consignment's status on. lManifestToDepotID is the depot the delivery is judged against.
    ''' With bWithinTxn every step joins the caller's open transaction instead of opening one here.
    ''' </summary>
    Private Shared Function DeliverManifestLine(ByVal lManifestLineID As Long, ByVal lConsignmentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal lFreightTypeID As Long, ByVal typTracking As clsTrackingParams, ByVal lManifestToDepotID As Long, bIsSplit As Boolean, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim typManifestLine As LANTAVIA.Entities.cls_TMS_ManifestLine
        Dim strSQL As String = ""
        Dim bSuccess As Boolean
        Dim dsCreateDest As DataSet

        Dim lDestCNID As Long
        Dim colDestCNLineIDs As New List(Of Long)
        Dim bDeliver As Boolean

        Try


            typManifestLine = clsManifestLine.GetTMS_ManifestLine(lManifestLineID, typConnection)
            ' Lines still moving or staged (Loaded, InTransit, OnStageAtDepot or the NM scan
            ' statuses) are first set to ScanIntoDepot. The result of that step is overwritten by
            ' the Delivered step below.
            Select Case clsParamVar.GetEnum(typConnection, "TRACKING_STATUS", typManifestLine.LineStatusID, ReturnTypes.NumField1, False)
                Case e_TrackingStatus.Loaded, e_TrackingStatus.InTransit, e_TrackingStatus.OnStageAtDepot, e_TrackingStatus.ScanIntoDepotNM, e_TrackingStatus.ScanOntoStageNM
                    bSuccess = SetManifestLineTo(lManifestLineID, e_TrackingStatus.ScanIntoDepot, typTracking, lFreightTypeID, typConnection, bWithinTxn, 0)
                Case e_TrackingStatus.Undelivered
                    'first set the undelivered line to armed, then do a scan into depot. 
                    RemoveAnyStatusTrackingFromManifest(New List(Of Long) From {typManifestLine.ID}, 0, typTracking, typConnection, bWithinTxn)
                    Dim objManifestType As e_ManifestType
                    objManifestType = typManifestLine.ManifestType
                    SetConsignmentToActiveManifest(0, typManifestLine.PrevPlanningID, typManifestLine.ManifestID, 0, objManifestType, typTracking, typConnection, bWithinTxn, 0, False, False, 0)
                    typManifestLine = clsManifestLine.GetTMS_ManifestLine(String.Format(" WHERE ManifestID = {0} AND PrevPlanningID = {1}", typManifestLine.ManifestID, typManifestLine.PrevPlanningID), typConnection)
                    lManifestLineID = typManifestLine.ID
            End Select

            ' Every status, including ones no case covers, ends with an attempt to set the line to
            ' Delivered, and this result is the success that the rest of the method depends on.
            bSuccess = SetManifestLineTo(lManifestLineID, e_TrackingStatus.Delivered, typTracking, lFreightTypeID, typConnection, bWithinTxn, 0)

            If bSuccess Then
                ' Package lines hand the rest of the work to UpdateTransportPackageConsignments
                ' and return its result, so the consignment status logic below runs only for loose
                ' lines.
                If typManifestLine.TransportPackageID > 0 Then
                    Return UpdateTransportPackageConsignments(typManifestLine, lManifestToDepotID, typConnection, bWithinTxn)
                Else
                    ' An unsplit consignment is delivered at once. A split one is delivered only
                    ' when CheckAllItemsAtLocation finds every item at this depot.
                    If bIsSplit = False Then
                        bDeliver = True
                    Else
                        ' if all other items on this consignment are  AT lManifestToDepotID, 
                        bDeliver = clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Depot, lManifestToDepotID, typConnection)
                    End If
                End If
            End If

            ' The consignment is updated only when the line was delivered, the consignment counts
            ' as arrived, and a real consignment ID (above 0) was given.
            If bSuccess And bDeliver And lConsignmentID > 0 Then
                'Rule 1
                If typManifestLine.ManifestType = e_ManifestType.Delivery Then
                    UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.OutForDelivery,
                                        typConnection, eConsignFinStatus.None, bWithinTxn,
                                        False, DateTime.MinValue, -1)
                End If
                ' part 2 - if this is an outstanding consignment. create a new Cn and generate a new desthub to go there. 
                strSQL = "SELECT DeliveryDepotID, AutoDelivery FROM TMS_Consignment WHERE ID = " & lConsignmentID
                dsCreateDest = typConnection.dbcConnector.GetDataSet(strSQL)

                ' step3. 
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCreateDest)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.False
                        lDestCNID = dsCreateDest.Tables(0).Rows(0)("DeliveryDepotID")
                        ' The consignment becomes Delivered only when this depot is its delivery
                        ' depot and the manifest is neither proof of delivery nor an inter-depot
                        ' transfer. For example, to depot 5 with delivery depot 5 on a standard
                        ' departure is delivered, but to depot 4 leaves the status alone.
                        If lManifestToDepotID = lDestCNID And typManifestLine.ManifestType <> e_ManifestType.ProofOfDelivery And typManifestLine.ManifestType <> e_ManifestType.Inter_Depot_Transfer Then
                            bSuccess = clsConsignment.UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.Delivered,
                                                typConnection, eConsignFinStatus.None, bWithinTxn, False, DateTime.MinValue, -1)

                            ' With AutoDelivery set to Yes, the IDs of all the consignment's item
                            ' lines are collected (joined through its consignment lines) for the
                            ' destination record.
                            If bSuccess And dsCreateDest.Tables(0).Rows(0)("AutoDelivery") = YesNoType.Yes Then
                                strSQL = "SELECT TMS_CNItemLine.ID FROM TMS_CNItemLine "
                                strSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID "
                                strSQL &= " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID

                                dsCreateDest = typConnection.dbcConnector.GetDataSet(strSQL)
                                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCreateDest)
                                    Case TrueFalseErrorType.Error
                                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                        Return False
                                    ' An empty item result leaves the list empty, and the
                                    ' destination record SQL is still built and run.
                                    Case TrueFalseErrorType.False

                                        For Each row As DataRow In dsCreateDest.Tables(0).Rows
                                            colDestCNLineIDs.Add(row("ID"))
                                        Next
                                End Select

                                ' A transaction is opened only when the caller has none, and
                                ' ExecTransaction runs inside whichever transaction is open.
                                If Not bWithinTxn Then
                                    typConnection.dbcConnector.BeginTransaction()
                                End If

                                strSQL = clsConsignmentLine.GetSQL_CreateDestinationRecord(New LANTAVIA.Entities.cls_TMS_Consignment With {.ID = lConsignmentID, .DeliveryDepotID = lDestCNID}, colDestCNLineIDs, typConnection)
                                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                                If bSuccess Then
                                    ' The status change is passed True for within-transaction so
                                    ' it joins the open transaction and commits or rolls back with
                                    ' the destination record.
                                    bSuccess = UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.OutStanding, typConnection, eConsignFinStatus.None, True, False, DateTime.MinValue, -1)
                                End If

                                ' Inside the caller's transaction nothing is committed or rolled
                                ' back here; a failure only comes back as False for the caller to
                                ' handle.
                                If Not bWithinTxn Then
                                    If bSuccess Then
                                        bSuccess = typConnection.dbcConnector.CommitTransaction
                                    End If

                                    If Not bSuccess Then
                                        typConnection.dbcConnector.RollbackTransaction()
                                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                    End If
                                End If
                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        ' When the consignment did not count as arrived, the result is still the Delivered step's
        ' success.
        Return bSuccess


    End Function
#End Region
#End Region

#End Region

#Region "Current planning records"

    ''' <summary>
    ''' The current planning record (actually in, not yet out) of the item line with this barcode,
    ''' or of the unsplit consignment with this number, at the depot; bAnyLocationType and
    ''' bAnyDepot drop the location type and the depot from the match. Columns CurrentPlanningID,
    ''' ConsignmentID, CNItemLineID, LocationReferenceTypeID, LocationReferenceID,
    ''' TransportPackageID, FreightTypeID. Nothing when none matches.
    ''' </summary>
    Public Shared Function GetCurrentPlanningRecordDataRow(ByVal sBarcode As String, ByVal iDepotID As Long, ByVal typConnectionVars As IConnectionVars,
                                                           Optional ByVal bAnyLocationType As Boolean = False, Optional ByVal bAnyDepot As Boolean = False) As DataRow
        ' @LocationID is always supplied, but the SQL refers to it only when the depot filter is
        ' on. With both flags True the match is any current record for the barcode, wherever it
        ' is.
        Dim sLocation As String = ""
        Dim htParameters As New Hashtable From {{"@LocationID", iDepotID}}
        ' The Depot location type ID comes from TRACKING_LOCATION through NumField1, the same
        ' lookup the manifest lookups use for Manifest.
        If Not bAnyLocationType Then htParameters.Add("@LocationTypeID", clsParamVar.GetID(typConnectionVars, "TRACKING_LOCATION", CInt(e_LocationReferenceType.Depot), ReturnTypes.NumField1, False))
        If Not bAnyLocationType Then sLocation &= " AND P.[LocationReferenceTypeID] = @LocationTypeID"
        If Not bAnyDepot Then sLocation &= " AND P.[LocationReferenceID] = @LocationID"
        Return GetPlanningRecordDataRow(sBarcode, 0, sLocation, typConnectionVars, htParameters)
    End Function

    ''' <summary>
    ''' The current planning record on the manifest (location type Manifest) of the item line with
    ''' this barcode, or of the unsplit consignment with this number; Nothing when none.
    ''' </summary>
    Public Shared Function GetCurrentManifestLinePlanningRecord(ByVal sBarcode As String, ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As DataRow
        ' Same lookup as GetManifestLineDataRow with no package, so the barcode alone decides the
        ' match.
        Return GetPlanningRecordDataRow(sBarcode, 0, " AND P.[LocationReferenceTypeID] = @LocationTypeID AND P.[LocationReferenceID] = @LocationID", typConnection,
                                        New Hashtable From {{"@LocationTypeID", clsParamVar.GetID(typConnection, "TRACKING_LOCATION", CInt(e_LocationReferenceType.Manifest), ReturnTypes.NumField1, False)}, {"@LocationID", lManifestID}})
    End Function

    ''' <summary>
    ''' As GetCurrentManifestLinePlanningRecord, for the item lines of the transport package when a
    ''' package ID is given.
    ''' </summary>
    Public Shared Function GetManifestLineDataRow(ByVal sBarcode As String, ByVal lManifestID As Long, ByVal typConnection As IConnectionVars, ByVal lTransportPackageID As Long) As DataRow
        ' A package ID above 0 replaces the barcode match with every item line in that package,
        ' and the latest current record among them on this manifest is returned.
        Return GetPlanningRecordDataRow(sBarcode, lTransportPackageID, " AND P.[LocationReferenceTypeID] = @LocationTypeID AND P.[LocationReferenceID] = @LocationID", typConnection,
                                        New Hashtable From {{"@LocationTypeID", clsParamVar.GetID(typConnection, "TRACKING_LOCATION", CInt(e_LocationReferenceType.Manifest), ReturnTypes.NumField1, False)}, {"@LocationID", lManifestID}})
    End Function

    ''' <summary>
    ''' The current planning record of the transport package itself (ConsignmentID 0) at the depot;
    ''' Nothing when none.
    ''' </summary>
    Public Shared Function GetCurrentTransportPackagePlanningID(ByVal lTransportPackageID As Long, ByVal lDepotID As Long, ByVal typConnection As IConnectionVars) As DataRow
        ' Package-level records carry ConsignmentID 0, so there is no consignment to join and
        ' FreightTypeID is returned as 0. Only the location ID is checked, not its type, and the
        ' newest record by ID wins.
        Dim sSQL As String = "SELECT TOP 1 P.[ID] AS [CurrentPlanningID], P.[ConsignmentID], P.[CNItemLineID], P.[LocationReferenceTypeID], P.[LocationReferenceID], P.[TransportPackageID], 0 AS [FreightTypeID] " &
                             " FROM [TMS_ConsignmentPlanning] AS P WHERE P.[ConsignmentID] = 0 AND P.[TransportPackageID] = @TransportPackageID" &
                             " AND P.[InActualFlag] = 1 AND P.[OutActualFlag] = 0 AND P.[LocationReferenceID] = @DepotID ORDER BY P.[ID] DESC"
        Return GetFirstRow(sSQL, typConnection, New Hashtable From {{"@TransportPackageID", lTransportPackageID}, {"@DepotID", lDepotID}})
    End Function

    ''' <summary>
    ''' Shared core of the lookups: current means actually in and not yet out, and the newest
    ''' matching record by ID is returned. The inner join on TMS_Consignment means package-level
    ''' records with ConsignmentID 0 never match here. The caller's hashtable is changed by adding
    ''' the barcode or package parameter.
    ''' </summary>
    Private Shared Function GetPlanningRecordDataRow(ByVal sBarcode As String, ByVal lTransportPackageID As Long, ByVal sLocation As String, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As DataRow
        Dim sMatch As String
        If lTransportPackageID > 0 Then
            sMatch = " P.[CNItemLineID] IN (SELECT [CNItemLineID] FROM [TMS_TransportPackageLine] WHERE [TransportPackageID] = @TransportPackageID)"
            htParameters.Add("@TransportPackageID", lTransportPackageID)
        Else
            ' A Nothing barcode is sent as an empty string parameter.
            htParameters.Add("@Barcode", If(sBarcode, ""))
            ' An item-level record matches on its item line's barcode, and a consignment-level
            ' record (CNItemLineID 0) matches on the consignment number, so one scanned value can
            ' hit either kind.
            sMatch = " ((P.[CNItemLineID] > 0 AND I.[Barcode] = @Barcode) OR (P.[CNItemLineID] = 0 AND CN.[Consignment_Number] = @Barcode))"
        End If
        Dim sSQL As String = "SELECT TOP 1 P.[ID] AS [CurrentPlanningID], P.[ConsignmentID], P.[CNItemLineID], P.[LocationReferenceTypeID], P.[LocationReferenceID], P.[TransportPackageID], CN.[FreightTypeID] " &
                             " FROM [TMS_ConsignmentPlanning] AS P INNER JOIN [TMS_Consignment] AS CN ON CN.[ID] = P.[ConsignmentID] " &
                             " LEFT JOIN [TMS_CNItemLine] AS I ON I.[ID] = P.[CNItemLineID] " &
                             " WHERE P.[InActualFlag] = 1 AND P.[OutActualFlag] = 0 AND " & sMatch & sLocation & " ORDER BY P.[ID] DESC"
        Return GetFirstRow(sSQL, typConnection, htParameters)
    End Function

    ''' <summary>
    ''' Returns the first row, or Nothing when the result is empty, the query fails or an exception
    ''' is thrown. Failures are logged before Nothing is returned.
    ''' </summary>
    Private Shared Function GetFirstRow(ByVal sSQL As String, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As DataRow
        Try
            Dim dtsRows As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRows)
                Case TrueFalseErrorType.False
                    Return dtsRows.Tables(0).Rows(0)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
#End Region


#Region "Order positions, audit and consolidated repricing"

    ''' <summary>
    ''' Renumbers the manifest's lines 1, 2, 3... in order position order, so that the line just
    ''' placed at iOrderPosition (lManifestLineID, or the line made from that planning record) comes
    ''' before any line that already held that position.
    ''' </summary>
    Public Shared Function CheckOrderPosition(ByVal iOrderPosition As Integer, ByVal lManifestLineID As Long, ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Renumbers every line of the manifest 1, 2, 3 and so on by current OrderPosition.
            ' Ties go first to the line whose ID or PrevPlanningID equals @LineID, then to the
            ' lower ID. For example, A at position 1, B at 2 and a new line C at 2 made from
            ' planning record @LineID become A=1, C=2, B=3.
            Dim sSQL As String = "UPDATE ML SET ML.[OrderPosition] = X.[RN] FROM [TMS_ManifestLine] AS ML INNER JOIN " &
                                 " (SELECT [ID], ROW_NUMBER() OVER (ORDER BY [OrderPosition], CASE WHEN [ID] = @LineID OR [PrevPlanningID] = @LineID THEN 0 ELSE 1 END, [ID]) AS [RN] " &
                                 "  FROM [TMS_ManifestLine] WHERE [ManifestID] = @ManifestID) AS X ON X.[ID] = ML.[ID]"
            Dim htParameters As New Hashtable From {{"@LineID", lManifestLineID}, {"@ManifestID", lManifestID}}
            ' When the connector already has a transaction open, the update runs inside it;
            ' otherwise it runs on its own.
            If typConnection.dbcConnector.IsInTransaction Then Return typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Return typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Records a manifest's status change (old and new status) in the audit log.
    ''' </summary>
    Public Shared Function AdManifestStatusChangeToAuditLog(ByVal lManifestID As Long, ByVal sManifestNo As String, ByVal lNewStatusID As Long, ByVal lOldStatusID As Long,
                                                            ByVal typConnection As IConnectionVars, ByVal bWithinTxn As Boolean) As Boolean
        Try
            ' An unchanged status writes nothing and counts as success.
            If lNewStatusID = lOldStatusID Then Return True
            ' Both status IDs are turned into their MANIFEST_STATUS descriptions, so the audit
            ' text reads as old description followed by new description.
            Dim sOld As String = clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ReturnTypes.ID, lOldStatusID, ReturnTypes.Description, False, False)
            Dim sNew As String = clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ReturnTypes.ID, lNewStatusID, ReturnTypes.Description, False, False)
            Return clsAuditLog.AuditLog(ENumAuditLog_SourceName.Manifest, EnumAuditLog_Action.Change_Status, CStr(lManifestID),
                                        $"Manifest No: {sManifestNo} status {sOld} -> {sNew}", typConnection, bWithinTxn)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Queues for repricing the consolidated-priced consignments of the manifest lines being taken
    ''' off a manifest, since their consolidation changes.
    ''' </summary>
    Public Shared Function RepriceRemovedConsolidatedConsignments(ByVal lstManifestLineIDs As List(Of Int64), ByVal typConnection As IConnectionVars) As Boolean
        ' Nothing to reprice is success. The line IDs are joined straight into the IN list.
        If lstManifestLineIDs Is Nothing OrElse lstManifestLineIDs.Count = 0 Then Return True
        Return QueueConsolidatedForReprice(" WHERE CN.[ID] IN (SELECT [ConsignmentID] FROM [TMS_ManifestLine] WHERE [ID] IN (" & String.Join(",", lstManifestLineIDs) & "))", typConnection)
    End Function

    ''' <summary>
    ''' Queues for repricing the consolidated-priced consignments on the manifest.
    ''' </summary>
    Public Shared Function RePriceConsolidatedConsignments(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Return QueueConsolidatedForReprice(" WHERE CN.[ID] IN (SELECT [ConsignmentID] FROM [TMS_ManifestLine] WHERE [ManifestID] = @ManifestID)", typConnection, New Hashtable From {{"@ManifestID", lManifestID}})
    End Function

    Private Shared Function QueueConsolidatedForReprice(ByVal sWhere As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As Boolean
        Try
            ' sWhere must begin with WHERE because the consolidated-pricing test is appended with
            ' AND. DISTINCT queues each consignment once even when it has several lines.
            Dim dtsConsignments As DataSet = typConnection.dbcConnector.GetDataSet("SELECT DISTINCT CN.[ID] FROM [TMS_Consignment] AS CN " & sWhere & " AND CN.[ConsolidatedPricingFlag] = 1", "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsConsignments)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    For Each drwConsignment As DataRow In dtsConsignments.Tables(0).Rows
                        ' Queuing stops at the first failure and returns False, and consignments
                        ' queued before it stay queued.
                        If Not clsConsignment.QueueForReprice(CLng(drwConsignment("ID")), typConnection) Then Return False
                    Next
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region


#Region "Adding consignments to a manifest"

    ''' <summary>
    ''' The batch that puts the planning records (lstTrackingID) on the manifest: one manifest line
    ''' each, Ready, numbered on from iStartOrderPosition, remembering its planning record as
    ''' PrevPlanningID; the planning records are then marked proposed out and Scheduled.
    ''' sExtraWhere narrows the planning records further. The delivery run options take no part
    ''' here.
    ''' </summary>
    Public Shared Function GetSQL_SetConsignmentToManifest(ByVal iStartOrderPosition As Integer, ByVal lstTrackingID As List(Of Int64), ByVal lManifestID As Long, ByVal lManifestFleetID As Long,
                                                           ByVal eManifestType As e_ManifestType, ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As IConnectionVars,
                                                           Optional ByVal lLocalManifestCalculationMethodID As Long = 0, Optional ByVal bAddToDeliveryRuns As Boolean = False,
                                                           Optional ByVal bPreventAddToNonSchedRuns As Boolean = False, Optional ByVal sExtraWhere As String = "",
                                                           Optional ByVal lDestinationDepotID As Long = 0) As String
        Dim sSQL As String = ""
        Try
            ' No planning records gives an empty batch, which callers join to other SQL as is.
            If lstTrackingID Is Nothing OrElse lstTrackingID.Count = 0 Then Return ""
            Dim sIDs As String = String.Join(",", lstTrackingID)
            sSQL = " INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID], [LineStatusID], [OrderPosition], [LocalManifestCalculationMethodID]" &
                   ", [ManifestType], [ManifestFleetID], [PrevPlanningID], [NextPlanningID], [LastMovementDate], [TransportPackageID], [DestinationDepotID]) " & vbNewLine
            ' Positions run on from the start position in planning ID order: start 5 with three
            ' records gives 5, 6 and 7. NextPlanningID stays 0 until the line is made active.
            sSQL &= " SELECT " & lManifestID & ", P.[ConsignmentID], P.[CNItemLineID], " & typTrackingParams.ReadyStatusID &
                    ", " & iStartOrderPosition & " + ROW_NUMBER() OVER (ORDER BY P.[ID]) - 1, " & lLocalManifestCalculationMethodID &
                    ", " & CInt(eManifestType) & ", " & lManifestFleetID & ", P.[ID], 0, GetDate(), P.[TransportPackageID], " & lDestinationDepotID & vbNewLine
            ' sExtraWhere is written against the alias P and must begin with AND, since it follows
            ' the IN list.
            sSQL &= " FROM [TMS_ConsignmentPlanning] AS P WHERE P.[ID] IN (" & sIDs & ") " & sExtraWhere & vbNewLine
            ' The UPDATE has no alias, so every "P.[" in sExtraWhere is cut to "[". For example, "
            ' AND P.[StatusID] = @X" becomes " AND [StatusID] = @X" and filters the same records.
            sSQL &= " UPDATE [TMS_ConsignmentPlanning] SET [OutProposedFlag] = 1, [StatusID] = " & typTrackingParams.ScheduledStatusID &
                    ", [LastMovementDate] = GetDate() WHERE [ID] IN (" & sIDs & ") " & sExtraWhere.Replace("P.[", "[") & vbNewLine
        Catch ex As Exception
            ' On an exception the returned batch logs a critical error when run, instead of doing
            ' any planning work.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Puts the planning record on the manifest and makes its new line active (in transit) at once.
    ''' </summary>
    Public Shared Function SetConsignmentToActiveManifest(ByVal iOrderPosition As Integer, ByVal lTrackingID As Long, ByVal lManifestID As Long, ByVal lManifestFleetID As Long,
                                                          ByVal eManifestType As e_ManifestType, ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As IConnectionVars,
                                                          Optional ByVal bUseExternalTxn As Boolean = False, Optional ByVal lLocalManifestCalculationMethodID As Long = 0,
                                                          Optional ByVal bAddToDeliveryRuns As Boolean = False, Optional ByVal bPreventAddToNonSchedRuns As Boolean = False,
                                                          Optional ByVal lDestinationDepotID As Long = 0) As Boolean
        ' Single-record form: wraps the planning record ID in a list and uses the list overload.
        Return SetConsignmentToActiveManifest(iOrderPosition, New List(Of Int64) From {lTrackingID}, lManifestID, lManifestFleetID, eManifestType, typTrackingParams, typConnection,
                                              bUseExternalTxn, lLocalManifestCalculationMethodID, bAddToDeliveryRuns, bPreventAddToNonSchedRuns, lDestinationDepotID)
    End Function

    ''' <summary>
    ''' Puts the planning records on the manifest and makes their new lines active (in transit) in
    ''' the same batch. With bUseExternalTxn the batch runs in the caller's open transaction.
    ''' </summary>
    Public Shared Function SetConsignmentToActiveManifest(ByVal iOrderPosition As Integer, ByVal lstTrackingID As List(Of Int64), ByVal lManifestID As Long, ByVal lManifestFleetID As Long,
                                                          ByVal eManifestType As e_ManifestType, ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As IConnectionVars,
                                                          Optional ByVal bUseExternalTxn As Boolean = False, Optional ByVal lLocalManifestCalculationMethodID As Long = 0,
                                                          Optional ByVal bAddToDeliveryRuns As Boolean = False, Optional ByVal bPreventAddToNonSchedRuns As Boolean = False,
                                                          Optional ByVal lDestinationDepotID As Long = 0) As Boolean
        Dim bResult As Boolean = False
        Try
            ' An empty list fails with False and runs nothing.
            If lstTrackingID Is Nothing OrElse lstTrackingID.Count = 0 Then Return False
            Dim sSQL As String = GetSQL_SetConsignmentToManifest(iOrderPosition, lstTrackingID, lManifestID, lManifestFleetID, eManifestType, typTrackingParams, typConnection,
                                                                 lLocalManifestCalculationMethodID, bAddToDeliveryRuns, bPreventAddToNonSchedRuns, "", lDestinationDepotID)
            ' Adding and activating are joined into one batch, so they run in one execution
            ' against the same planning records.
            sSQL &= GetSQL_SetManifestLineToActive(Nothing, typTrackingParams, typConnection, 0, lstTrackingID, lManifestID)
            If bUseExternalTxn Then
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                ' Without an outer transaction, the batch runs in its own transaction through
                ' CompleteTransaction.
                bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If
            ' Order positions are renumbered whether or not the batch succeeded, using the first
            ' planning record as the tie-break line. Its result does not affect the return value.
            CheckOrderPosition(iOrderPosition, lstTrackingID(0), lManifestID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' The batch that makes the manifest lines picked by sWhere (over MTRK, the line) active: each
    ''' line's previous planning record is closed (actually out, status Active), a proposed planning
    ''' record is opened at the manifest's destination depot (or, with lOverrideFromDepotID, at that
    ''' depot), and the line moves to Active with that record as NextPlanningID. bCreateProposedOnly
    ''' opens the proposed records and leaves the previous ones and the lines as they are.
    ''' </summary>
    Public Shared Function GetSQL_MainManifestLinesToActive(ByVal sWhere As String, ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As IConnectionVars,
                                                            Optional ByVal lOverrideFromDepotID As Long = 0, Optional ByVal bCreateProposedOnly As Boolean = False) As String
        Dim sSQL As String = ""
        Try
            Dim typSB As New Text.StringBuilder
            ' The new proposed record goes to the override depot when one is given, or otherwise
            ' to each line's manifest to depot, taken from the MNFS.ToDepotID column.
            Dim sDepot As String = If(lOverrideFromDepotID > 0, CStr(lOverrideFromDepotID), "MNFS.ToDepotID")
            typSB.AppendLine(" DECLARE @NewID AS TABLE(ID Bigint) ")
            typSB.AppendLine(" INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID], [LastMovementDate], [CNItemLineID]")
            typSB.AppendLine(", [InActualFlag], [OutActualFlag], [InProposedFlag], [OutProposedFlag], [TransportPackageID]) ")
            ' The IDs of the new planning records are captured so the last statement can link each
            ' line to its new record.
            typSB.AppendLine(" OUTPUT INSERTED.ID INTO @NewID ")
            ' Each new record is a Depot location with Proposed status, only InProposedFlag set,
            ' and the line's consignment, item line and package copied over.
            typSB.AppendLine(" SELECT MTRK.[ConsignmentID], " & typTrackingParams.DepotLocationID & ", " & sDepot & ", " & typTrackingParams.ProposedStatusID & ", GetDate(), MTRK.[CNItemLineID]")
            typSB.AppendLine(", 0, 0, 1, 0, MTRK.[TransportPackageID] ")
            typSB.AppendLine(" FROM [TMS_ManifestLine] AS [MTRK] INNER JOIN [TMS_Manifest] AS [MNFS] ON MTRK.ManifestID = MNFS.ID ")
            ' sWhere is inserted into three statements, and the second and third do not join
            ' TMS_Manifest. It must therefore use only the MTRK alias and begin with WHERE.
            typSB.AppendLine(sWhere)
            If Not bCreateProposedOnly Then
                ' The line's previous planning record is closed as actually out, no longer
                ' proposed out, and given Active status.
                typSB.AppendLine(" UPDATE [PRV] SET PRV.[OutActualFlag] = 1, PRV.[OutProposedFlag] = 0, PRV.[LastMovementDate] = GetDate(), PRV.[StatusID] = " & typTrackingParams.ActiveStatusID)
                typSB.AppendLine(" FROM [TMS_ConsignmentPlanning] AS [PRV] INNER JOIN [TMS_ManifestLine] AS [MTRK] ON PRV.ID = MTRK.PrevPlanningID ")
                typSB.AppendLine(sWhere)
                typSB.AppendLine(" UPDATE [MTRK] SET [NextPlanningID] = ConsPlanning.ID, [LineStatusID] = " & typTrackingParams.ActiveStatusID & ", [LastMovementDate] = GetDate() ")
                typSB.AppendLine(" FROM @NewID AS NewLineID INNER JOIN [TMS_ConsignmentPlanning] AS ConsPlanning ON ConsPlanning.ID = NewLineID.ID ")
                ' New records are matched back to lines by consignment and item line, so the line
                ' takes the proposed record made for its own consignment item.
                typSB.AppendLine(" INNER JOIN [TMS_ManifestLine] AS [MTRK] ON ConsPlanning.ConsignmentID = MTRK.ConsignmentID AND ConsPlanning.CNItemLineID = MTRK.CNItemLineID ")
                typSB.AppendLine(sWhere)
            End If
            sSQL = typSB.ToString
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region


#Region "Removing lines from a manifest"

    ''' <summary>
    ''' The batch that takes one manifest line (lTrackingID is the line's ID) off its manifest and
    ''' reopens its previous planning record, whatever the line's status.
    ''' </summary>
    Public Shared Function GetSQL_RemoveTrackingFromManifest(ByVal lTrackingID As Int64, ByVal lManifestFleetID As Long, ByVal eManifestType As e_ManifestType,
                                                             ByVal typTrackingParams As clsTrackingParams, ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As String
        ' eManifestType and lManifestID are not passed on; the removal batch is built from the
        ' line ID, fleet ID and tracking params alone.
        Return GetSQL_RemoveAnyStatusTrackingFromManifest(New List(Of Int64) From {lTrackingID}, lManifestFleetID, typTrackingParams, typConnection)
    End Function

    ''' <summary>
    ''' As GetSQL_RemoveTrackingFromManifest, for a line that is already active: its next planning
    ''' record goes as well.
    ''' </summary>
    Public Shared Function GetSQL_RemoveActiveTrackingFromManifest(ByVal lTrackingID As Int64, ByVal lManifestFleetID As Long, ByVal eManifestType As e_ManifestType,
                                                                   ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As IConnectionVars) As String
        ' Builds the same batch as GetSQL_RemoveTrackingFromManifest, since both pass the same
        ' arguments to GetSQL_RemoveAnyStatusTrackingFromManifest.
        Return GetSQL_RemoveAnyStatusTrackingFromManifest(New List(Of Int64) From {lTrackingID}, lManifestFleetID, typTrackingParams, typConnection)
    End Function

    ''' <summary>
    ''' Deletes the manifest depots that no line of their manifest goes to or comes from any more.
    ''' </summary>
    Public Shared Function GetSQL_RemoveUnusedManifestDepots(ByVal typConnection As IConnectionVars) As String
        ' The delete covers every manifest, not one. A depot row stays only while some line of its
        ' manifest has a previous or next planning record located at that depot.
        Return " DELETE MD FROM [TMS_ManifestDepot] AS MD WHERE NOT EXISTS (SELECT 1 FROM [TMS_ManifestLine] AS ML " &
               " INNER JOIN [TMS_ConsignmentPlanning] AS P ON P.[ID] IN (ML.[PrevPlanningID], ML.[NextPlanningID]) " &
               " WHERE ML.[ManifestID] = MD.[ManifestID] AND P.[LocationReferenceID] = MD.[DepotID]) " & vbNewLine
    End Function

    ''' <summary>
    ''' The lines of the manifest for the barcode (an item line's barcode or an unsplit
    ''' consignment's number), or for the transport package when one is given, with the columns
    ''' GetOutstandingPackageManifestLines returns.
    ''' </summary>
    Private Shared Function GetManifestLinesForBarcode(ByVal lManifestID As Long, ByVal sBarcode As String, ByVal typConnection As IConnectionVars, ByVal lTransportPackageID As Long) As DataView
        Dim htParameters As New Hashtable From {{"@ManifestID", lManifestID}}
        ' Limits the barcode match to one manifest, so only that manifest's lines for the barcode
        ' or package are returned.
        Return GetManifestLinesView(" WHERE ManifestLine.ManifestID = @ManifestID AND " & BarcodeMatch(sBarcode, lTransportPackageID, typConnection, htParameters), typConnection, htParameters)
    End Function

    ''' <summary>
    ''' The open (not completed, not undelivered) manifest lines of the barcode on any manifest.
    ''' </summary>
    Private Shared Function GetOutstandingManifestLines(ByVal sBarcode As String, ByVal typConnection As IConnectionVars) As DataView
        ' Open here means any line status other than Completed or NotDelivered, so Delivered and
        ' Undelivered lines also count.
        Dim htParameters As New Hashtable From {{"@CompletedID", clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Completed)},
                                                {"@NotDeliveredID", clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.NotDelivered)}}
        Return GetManifestLinesView(" WHERE " & BarcodeMatch(sBarcode, 0, typConnection, htParameters) &
                                    " AND ManifestLine.LineStatusID NOT IN (@CompletedID, @NotDeliveredID)", typConnection, htParameters)
    End Function

    Private Shared Function BarcodeMatch(ByVal sBarcode As String, ByVal lTransportPackageID As Long, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As String
        ' The package parameter is set in every case. A package ID above 0 matches on the manifest
        ' line's own package, and the barcode is then not used at all.
        htParameters("@TransportPackageID") = lTransportPackageID
        If lTransportPackageID > 0 Then Return " ManifestLine.TransportPackageID = @TransportPackageID"
        htParameters("@Barcode") = If(sBarcode, "")
        ' An item-level line matches on its item's barcode, and a consignment-level line
        ' (CNItemLineID 0) matches on its consignment number.
        Return " ((ManifestLine.CNItemLineID > 0 AND ManifestLine.CNItemLineID IN (SELECT ID FROM TMS_CNItemLine WHERE Barcode = @Barcode))" &
               "  OR (ManifestLine.CNItemLineID = 0 AND ManifestLine.ConsignmentID IN (SELECT ID FROM TMS_Consignment WHERE Consignment_Number = @Barcode)))"
    End Function

    Private Shared Function GetManifestLinesView(ByVal sWhere As String, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As DataView
        Try
            ' PrevPlanningID is returned as CurrentPlanningID and LineStatusID as StatusID. Rows
            ' are ordered by line ID, so row 0 is the oldest line. The left join keeps lines
            ' without a manifest row, which gives null depots.
            Dim sSQL As String = "SELECT ManifestLine.PrevPlanningID AS CurrentPlanningID, ManifestLine.NextPlanningID, ManifestID, CNItemLineID, LineStatusID AS StatusID " &
                                 ", ManifestLine.ID AS ManifestLineID, ManifestLine.ManifestType, TMS_Manifest.FromDepotID, TMS_Manifest.ToDepotID, ManifestLine.ConsignmentID, ManifestLine.TransportPackageID " &
                                 " FROM TMS_ManifestLine AS ManifestLine LEFT JOIN TMS_Manifest ON TMS_Manifest.ID = ManifestLine.ManifestID " & sWhere & " ORDER BY ManifestLine.ID"
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters)
            If typConnection.dbcConnector.DatasetIsEmpty(dsData) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Only a query error gives Nothing. An empty result still gives an empty view, so
                ' callers check both Nothing and Count.
                Return Nothing
            End If
            Return New DataView(dsData.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
#End Region


#Region "Manifest queue requests"

    ''' <summary>
    ''' Processes the scans of one queued scan-onto-manifest request (or, for a reject, scan-off):
    ''' each scan of the entry is added to (or removed from) the manifest. True when every scan
    ''' went through.
    ''' </summary>
    Private Shared Function ProcessScanOntoManifestRequest(ByVal typConnection As IConnectionVars, ByVal rowManifestQueue As DataRow, ByVal bConfirmUnsavedBarcodes As Boolean) As Boolean
        Try
            Dim typManifest As cls_TMS_Manifest = GetTMS_Manifest(CLng(rowManifestQueue("ManifestID")), typConnection, True)
            ' A manifest that cannot be loaded (ID 0) fails the entry before any scan is read.
            If typManifest.ID = 0 Then Return False
            Dim typTracking As New clsTrackingParams(typConnection)
            ' Whether the manifest is already in transit is worked out once and passed to every
            ' scan.
            Dim bIsInTransit As Boolean = clsParamVar.GetEnum(typConnection, "MANIFEST_STATUS", typManifest.StatusID, ReturnTypes.NumField1, False) = e_ManifestStatus.InTransit
            ' A RejectConsFromManifest entry removes its scans; every other update type adds them.
            Dim bIsRemove As Boolean = CInt(rowManifestQueue("UpdateType")) = e_ManifestQueueAction.RejectConsFromManifest
            Dim dsScanLog As DataSet = typConnection.dbcConnector.GetDataSet(clsBarcodeScanLog.GetSQL_BarcodeScanLog(typConnection, "WHERE ManifestQueueID = @ManifestQueueID"), "Table", New Hashtable From {{"@ManifestQueueID", rowManifestQueue("ID")}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsScanLog)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    For iScan As Integer = 0 To dsScanLog.Tables(0).Rows.Count - 1
                        Dim typScan As cls_BarcodeScanLog = clsBarcodeScanLog.Populate_BarcodeScanLog(dsScanLog, typConnection, iScan)
                        ' The first scan that fails ends the entry with False, and scans handled
                        ' before it stay applied.
                        If Not ProcessPackageScanOntoManifest(typScan, typManifest, bIsRemove, typTracking, bIsInTransit, typConnection) Then Return False
                    Next
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Links the scans of the manifest (or, without a manifest, of the transport package) that no
    ''' queue entry holds yet to the latest unprocessed queue entry of that kind, so the entry's
    ''' processing sees them. True when there was nothing to link.
    ''' </summary>
    Private Shared Function UpdateManifestQueueForUnsavedBarcodes(ByVal typConnection As IConnectionVars, ByVal lManifestID As Long, ByVal eUpdateType As e_ManifestQueueAction, ByVal lTransportPackageID As Long) As Boolean
        Try
            ' A manifest ID above 0 scopes both the queue entry and the scans to the manifest;
            ' otherwise both are scoped to the transport package.
            Dim sQueueFilter As String = If(lManifestID > 0, "ManifestID = @ManifestID", "TransportPackageID = @PackageID")
            ' Scans not yet linked (ManifestQueueID 0) are given the highest unprocessed queue ID
            ' of the same update type. With no such entry, MAX gives NULL, the join finds nothing
            ' and no scan changes.
            Dim sSQL As String = "UPDATE BarcodeScanLog SET ManifestQueueID = Q.ID FROM BarcodeScanLog " &
                                 " INNER JOIN (SELECT MAX(ID) AS ID FROM PDA_ManifestQueue WHERE Processed = 0 AND UpdateType = @UpdateType AND " & sQueueFilter & ") AS Q ON Q.ID IS NOT NULL " &
                                 " WHERE BarcodeScanLog.ManifestQueueID = 0 AND BarcodeScanLog." & sQueueFilter
            Return typConnection.dbcConnector.ExecSQL(sSQL, New Hashtable From {{"@ManifestID", lManifestID}, {"@PackageID", lTransportPackageID}, {"@UpdateType", CInt(eUpdateType)}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Confirms the draft (web draft) consignments whose barcodes or numbers the queue entry
    ''' scanned, so they can go on the manifest: their status becomes Entered.
    ''' </summary>
    Private Shared Function ConfirmDraftBarcodes(ByVal typConnection As IConnectionVars, ByVal rowManifestQueue As DataRow) As Boolean
        Try
            Dim lDraftID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", CInt(eConsignOperStatus.WebDraft), ReturnTypes.NumField1, False)
            ' When no WebDraft status is configured, there is nothing to confirm and the call
            ' succeeds.
            If lDraftID <= 0 Then Return True
            ' A scan matches a consignment either by its number or by the barcode of one of its
            ' item lines, and only consignments still in draft status are picked.
            Dim sSQL As String = "SELECT DISTINCT CN.ID FROM BarcodeScanLog AS BSL " &
                                 " INNER JOIN TMS_Consignment AS CN ON CN.Consignment_Number = BSL.Barcode " &
                                 "   OR CN.ID IN (SELECT L.ConsignmentID FROM TMS_CNItemLine AS I INNER JOIN TMS_ConsignmentLine AS L ON L.ID = I.ConsignmentLineID WHERE I.Barcode = BSL.Barcode) " &
                                 " WHERE BSL.ManifestQueueID = @ManifestQueueID AND CN.PhysicalStatusID = @DraftID"
            Dim dtsDrafts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@ManifestQueueID", CLng(rowManifestQueue("ID"))}, {"@DraftID", lDraftID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDrafts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    For Each drwDraft As DataRow In dtsDrafts.Tables(0).Rows
                        ' Confirming stops at the first consignment that fails, and those
                        ' confirmed before it keep the Entered status.
                        If Not clsConsignment.UpdateConsigmmentStatus(CLng(drwDraft("ID")), eConsignOperStatus.Entered, typConnection, eConsignFinStatus.NoChange) Then Return False
                    Next
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region


#Region "In transit"

    ''' <summary>
    ''' The batch that makes the manifest's container lines that are ready (Ready, Notified, or open
    ''' to pick up, deliver or return) active, as SetAllReadyAndNotifiedLinesToInTransit does for the
    ''' other lines.
    ''' </summary>
    Public Shared Function SetAllReadyEquivContainerLinesToInTransit(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As String
        Dim lstStatusIDs As New List(Of Long)
        ' These five tracking statuses count as ready for container lines, and each is turned into
        ' its TRACKING_STATUS ID for the IN list.
        For Each eStatus As e_TrackingStatus In {e_TrackingStatus.Ready, e_TrackingStatus.Notified, e_TrackingStatus.eOpenToPickup, e_TrackingStatus.eOpenToDeliver, e_TrackingStatus.eOpenToReturn}
            lstStatusIDs.Add(clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(eStatus), ReturnTypes.NumField1, False))
        Next
        ' The manifest ID is joined into the WHERE text. The trailing line break keeps the clause
        ' apart from the next statement of the container batch.
        Return GetSQL_MainManifestContainerLinesToActive(" WHERE MTRK.ManifestID = " & lManifestID & " AND MTRK.LineStatusID IN (" & String.Join(",", lstStatusIDs) & ")" & vbCrLf, typConnection)
    End Function

    ''' <summary>
    ''' Once the manifest is in transit, its consignments that are handed to an onforwarder
    ''' (Forwarding_OnforwarderID set) and still in transit move to With Onforwarder.
    ''' </summary>
    Public Shared Function ChangeConsignmentStateOfManifestConsignmentsInTransitToWithOnforwarder(ByVal lManifestID As Long, ByVal bWithinTxn As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Only consignments whose physical status is still InTransit and that have an
            ' onforwarder ID above 0 are picked, once each.
            Dim lInTransitID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", CInt(eConsignOperStatus.InTransit), ReturnTypes.NumField1, False)
            Dim dtsConsignments As DataSet = typConnection.dbcConnector.GetDataSet("SELECT DISTINCT CN.ID FROM TMS_Consignment AS CN INNER JOIN TMS_ManifestLine AS ML ON ML.ConsignmentID = CN.ID " &
                                                                                  " WHERE ML.ManifestID = @ManifestID AND CN.Forwarding_OnforwarderID > 0 AND CN.PhysicalStatusID = @InTransitID", "Table",
                                                                                  New Hashtable From {{"@ManifestID", lManifestID}, {"@InTransitID", lInTransitID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsConsignments)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    For Each drwConsignment As DataRow In dtsConsignments.Tables(0).Rows
                        ' bWithinTxn is passed to each status change, so they can join the
                        ' caller's transaction. The first failure stops the loop with False.
                        If Not clsConsignment.UpdateConsigmmentStatus(CLng(drwConsignment("ID")), eConsignOperStatus.WithOnforwarder, typConnection, eConsignFinStatus.NoChange, bWithinTxn) Then Return False
                    Next
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The delivered manifest lines of the barcode (an item line's barcode or an unsplit
    ''' consignment's number), latest first, with the manifest's depots.
    ''' </summary>
    Public Shared Function GetDeliveredConsignmentsForBarcode(ByVal sBarcode As String, ByVal typConnection As IConnectionVars) As DataView
        ' Only lines whose status is Delivered match, through the same barcode rules as the other
        ' line lookups.
        Dim htParameters As New Hashtable From {{"@DeliveredID", clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.Delivered), ReturnTypes.NumField1, False)}}
        Dim dtvLines As DataView = GetManifestLinesView(" WHERE " & BarcodeMatch(sBarcode, 0, typConnection, htParameters) &
                                                        " AND ManifestLine.LineStatusID = @DeliveredID", typConnection, htParameters)
        ' Re-sorted by line ID descending so the newest delivery is row 0. A failed query still
        ' returns Nothing.
        If dtvLines IsNot Nothing Then dtvLines.Sort = "ManifestLineID DESC"
        Return dtvLines
    End Function
#End Region


    ''' <summary>
    ''' The line haul filter for the legs of the manifest: one " OR (...)" group per sub-manifest,
    ''' built as GetSQL_FilterForLineHaul builds it for the sub-manifest's own from and to depots.
    ''' </summary>
    Private Shared Function GetSQL_FilterForLineHaulSubManifest(ByVal lstSubManifest As List(Of cls_TMS_Manifest), ByVal typTrackingParams As clsTrackingParams, ByVal bShowAll As Boolean,
                                                                ByVal typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        For Each typSubManifest As cls_TMS_Manifest In lstSubManifest
            ' Each sub-manifest adds " OR (...)" built from its own from and to depots with an
            ' empty sub-manifest list, so the text is meant to follow an existing condition. No
            ' sub-manifests gives an empty string.
            sSql &= " OR " & GetSQL_FilterForLineHaul(New List(Of cls_TMS_Manifest), typTrackingParams, typSubManifest.FromDepotID, typSubManifest.ToDepotID, bShowAll, typConnection) & vbCrLf
        Next
        Return sSql
    End Function


    ''' <summary>
    ''' A consignment number was scanned: one scan record per item line of the consignment is
    ''' recorded in its place (same scan details, the item's barcode), and the current planning
    ''' records of those items (of the consignment itself when it has no items) are returned.
    ''' </summary>
    Private Shared Function GenerateBarcodeRecordsFromConsignmentScan(ByVal lConsignmentID As Long, ByVal typBSL As cls_BarcodeScanLog, ByVal typConnection As IConnectionVars) As List(Of Long)
        Dim lstPlanningIDs As New List(Of Long)
        Try
            ' Item lines are found through the consignment's consignment lines.
            Dim lstItems As List(Of cls_TMS_CNItemLine) = clsCNItemLine.GetTMS_CNItemLineList(" WHERE [ConsignmentLineID] IN (SELECT [ID] FROM [TMS_ConsignmentLine] WHERE [ConsignmentID] = @ConsignmentID)", typConnection, New Hashtable From {{"@ConsignmentID", lConsignmentID}})
            Dim lstBarcodes As New List(Of String)
            ' A consignment with no item lines keeps the scanned number itself as the only barcode
            ' to look up.
            If lstItems.Count = 0 Then
                lstBarcodes.Add(typBSL.Barcode)
            Else
                For Each typItem As cls_TMS_CNItemLine In lstItems
                    ' Each item gets its own scan record copied from the consignment scan, with
                    ' ScanQuantity 1 and the item's barcode and item line ID.
                    Dim typItemScan As New cls_BarcodeScanLog With {.Barcode = typItem.Barcode, .ScanDate = typBSL.ScanDate, .UserID = typBSL.UserID, .WarehouseID = typBSL.WarehouseID,
                                                                    .DepotID = typBSL.DepotID, .ManifestID = typBSL.ManifestID, .ScanActionID = typBSL.ScanActionID,
                                                                    .ManifestQueueID = typBSL.ManifestQueueID, .DepotDockLocationID = typBSL.DepotDockLocationID,
                                                                    .ScanQuantity = 1, .CNItemLineID = typItem.ID, .IsDraft = typBSL.IsDraft, .TransportPackageID = typBSL.TransportPackageID}
                    clsBarcodeScanLog.InsertBarcodeScanLog(typItemScan, typConnection)
                    lstBarcodes.Add(typItem.Barcode)
                Next
            End If
            For Each sBarcode As String In lstBarcodes
                ' The planning lookup ignores location type and depot, so any current record of
                ' the barcode counts, and barcodes with none add nothing.
                Dim drwPlanning As DataRow = GetCurrentPlanningRecordDataRow(sBarcode, typBSL.DepotID, typConnection, True, True)
                If drwPlanning IsNot Nothing Then lstPlanningIDs.Add(CLng(drwPlanning("CurrentPlanningID")))
            Next
        Catch ex As Exception
            ' On an exception the IDs found so far are still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstPlanningIDs
    End Function


End Class
