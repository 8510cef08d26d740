' Turns one queued handheld delivery, identified by its PDAUID, into a proof-of-delivery record,
' then updates manifests, consignments, events and audit data to match. ProcessDelivery first
' calls EnsureTransportPackagesAreComplete so that every transport package in the queue holds
' exactly its recorded lines. It then reads the queue rows and inserts the POD, or only clears the
' queue if a matching POD already exists. After that it walks every queue item, and then every
' consignment seen, before applying condition flags and extra charges.
' DeleteRecordFromPDAUpdateQueueTables clears the three queue tables only after all of that
' succeeds.
Imports System.Reflection
Imports System.Text
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsTMSPOD

    ''' <summary>
    ''' Returns True only when every step succeeds. The new POD ID is appended to lstPODIDs, and
    ''' lstRepriceConsignments is replaced with the consignments the caller must reprice. Any
    ''' failure returns False and leaves the queue rows in place, so the delivery can be processed
    ''' again.
    ''' </summary>
    Private Shared Function ProcessDelivery(sPDAUID As String, rowQueue As DataRow, ByRef lstPODIDs As List(Of Long), ByRef lstRepriceConsignments As List(Of Long),
                                            typConnection As IConnectionVars, Optional bFromServer As Boolean = False) As Boolean
        ' Passed to GetManifestLineID for each row with a manifest. The value it holds after the
        ' loop is the one used by the arrival-date and audit checks for every consignment.
        Dim eLineManifestType As e_ManifestType
        ' Filled per consignment from TMS_Consignment and compared with the InTransitToCustomer
        ' status when choosing the final operational status.
        Dim lPhysicalStatusID As Long
        Try
            Dim sSQL As String = ""
            Dim bStatus As Boolean
            Dim lNewID As Long
            ' Name of the SQL parameter that carries the raw signature bytes into the POD insert.
            Dim sParam As String = "@Parameter1"
            Dim hshParams As New Hashtable
            Dim lstManifestIDs As New List(Of Long)
            ' Maps consignment ID to the manifest type, as Long, recorded when the consignment's
            ' first item row is processed. Its keys drive the per-consignment pass after the loop.
            Dim dictConsignments As New Dictionary(Of Long, Long)
            Dim lstPhysicalStatusIDs As New List(Of Long)
            ' Groups manifest line IDs by the consignment's freight type, because
            ' SetManifestLineTo is called once per freight type.
            Dim dictConsignFreightTypeManifestLines As New Dictionary(Of Long, List(Of Long))
            ' Manifest lines whose queue rows are flagged RemoveFromManifest; their tracking is
            ' removed after the loop.
            Dim lstLinesToRemove As New List(Of Long)
            Dim typTrackingParams As New clsTrackingParams(typConnection)
            Dim dsQueueItems As DataSet
            Dim lLowerFreightTypeID As Long
            Dim lUserID As Long = 0
            Dim sConsignmentNumber As String = ""
            Dim sUsername As String = ""
            Dim bExtraChargesCreated As Boolean = False
            Dim trow_CNItemLine As New cls_TMS_POD_CNItemLine
            ' One GUID per consignment, so all DeliveryCompleted events for that consignment's
            ' item lines share one identifier.
            Dim dictGUID As New Dictionary(Of Long, Guid)
            ' Consignment ID to its delivered CN item line IDs, passed to the delivery audit log
            ' later.
            Dim dictConsignLines = New Dictionary(Of Long, List(Of Long))

            ' The caller's list is replaced rather than appended to, so it holds only this
            ' delivery's consignments. lstPODIDs, by contrast, is appended to.
            lstRepriceConsignments = New List(Of Long)

            ' In rare instances it's possible for drivers to scan an incomplete transport package
            ' This should be very infrequent, so simply remove the package rather than syncing as much as possible.
            If Not EnsureTransportPackagesAreComplete(sPDAUID, typConnection) Then
                Return False
            End If

            ' The consignment's own tail-lift and side-loader flags are aliased so each row can
            ' compare them with the flags the driver reported on the handheld.
            sSQL = " SELECT PUQI.*, PUQ.*, TMS_Consignment.FreightTypeID "
            sSQL &= ", TMS_Consignment.TailLiftOnDeliveryFlag AS ConsignTailLiftOnDeliveryFlag, TMS_Consignment.SideLoaderOnDeliveryFlag AS ConsignSideLoaderOnDeliveryFlag "
            sSQL &= " FROM PDA_UpdateQueueItems PUQI INNER JOIN PDA_UpdateQueue PUQ on PUQI.PDAUID = PUQ.PDAUID "
            sSQL &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = PUQI.ConsignmentID "
            sSQL &= " WHERE PUQI.PDAUID=" & typConnection.dbcConnector.Str2SQL(sPDAUID)

            dsQueueItems = typConnection.dbcConnector.GetDataSet(sSQL)
            ' With no queued items there is nothing to deliver, so this returns False and leaves
            ' the queue header untouched.
            If typConnection.dbcConnector.DatasetIsEmpty(dsQueueItems) Then
                Return False
            End If

            ' Make sure the POD doesn't already exist
            Dim tmpPOD As New cls_TMS_POD
            ' The POD header comes from the queue header row. Consignment and manifest come from
            ' the first queue item, so a multi-consignment delivery stores only that first pair on
            ' the POD itself.
            tmpPOD.DriverID = CLng(rowQueue.Item("DriverID"))
            tmpPOD.DateSigned = CDate(rowQueue.Item("DateSigned"))
            tmpPOD.ReceivedBy = CStr(rowQueue.Item("ReceivedBy"))
            tmpPOD.ConditionID = CLng(rowQueue.Item("ConditionID"))
            tmpPOD.ConditionNote = CStr(rowQueue.Item("ConditionNote"))
            tmpPOD.Latitude = CDbl(rowQueue.Item("Latitude"))
            tmpPOD.Longitude = CDbl(rowQueue.Item("Longitude"))
            tmpPOD.PDAUID = sPDAUID
            tmpPOD.ConsignmentID = CLng(dsQueueItems.Tables(0).Rows(0).Item("ConsignmentID"))
            tmpPOD.ManifestID = CLng(dsQueueItems.Tables(0).Rows(0).Item("ManifestID"))
            ' When Arrived is NULL, DateArrived keeps its default year-1 value, which the
            ' arrival-date update later tests for.
            If Not IsDBNull(rowQueue.Item("Arrived")) Then
                tmpPOD.DateArrived = CDate(rowQueue.Item("Arrived"))
            End If

            ' Used later as DestinationArrivedUserID when the arrival date is stamped on a
            ' consignment.
            lUserID = GetUserID_FromDriver(tmpPOD.DriverID, typConnection)

            ' Looks for an existing POD with the same PDAUID, driver, consignment and manifest,
            ' which detects a queue entry that was already processed.
            Dim tmpTMS_POD = GetTMSPOD(String.Format(" WHERE PDAUID = {0} AND DriverID = {1} AND ConsignmentID = {2} AND ManifestID = {3}",
                                                           typConnection.dbcConnector.Str2SQL(sPDAUID), tmpPOD.DriverID, tmpPOD.ConsignmentID, tmpPOD.ManifestID),
                                         typConnection, False, True)

            ' Treats a missing result and an ID of zero alike as "not yet processed". A match only
            ' clears the queue, so a resent upload does not create a second POD.
            If If(tmpTMS_POD Is Nothing, False, tmpTMS_POD.ID > 0) Then
                'The POD and details already exists. Just delete the data from PDA tables
                bStatus = True
                bStatus = DeleteRecordFromPDAUpdateQueueTables(sPDAUID, typConnection)

                Return bStatus
            End If

            ' Without a signature the POD is inserted with no parameter. Otherwise the bytes are
            ' bound to @Parameter1 and the insert SQL refers to that name.
            If IsDBNull(rowQueue.Item("SignatureImage")) Then
                sSQL = GetSQL_Insert_POD(tmpPOD, typConnection, "")
                bStatus = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                tmpPOD.SignatureImage = clsImages.BytesToImage(CType(rowQueue.Item("SignatureImage"), Byte()), typConnection)
                hshParams.Item(sParam) = rowQueue.Item("SignatureImage")
                sSQL = GetSQL_Insert_POD(tmpPOD, typConnection, sParam)
                bStatus = typConnection.dbcConnector.ExecTransaction(sSQL, hshParams)
            End If
            If Not bStatus Then Return False

            ' The identity is read straight after the insert, in the same connector. A zero is
            ' treated as a failed insert.
            lNewID = typConnection.dbcConnector.Identity()
            If lNewID = 0 Then Return False
            lstPODIDs.Add(lNewID)
            ' Passed to CheckLock below for each consignment.
            Dim lMinutesToUnlock As Long = clsClientPreferences.GetClientPrefDefaultID("MINUTES_TO_UNLOCK_CONSIGNMENT_BY_SERVER", typConnection)
            ' Each queue item is one scanned item line. It becomes a POD item line, a scan log
            ' entry and a delivery event, unless the row is flagged for removal from the manifest.
            For Each rowData As DataRow In dsQueueItems.Tables(0).Rows
                Dim dsManifestLine As DataSet
                Dim lManifestLineID As Long = 0
                trow_CNItemLine = New cls_TMS_POD_CNItemLine
                trow_CNItemLine.PODID = lNewID
                trow_CNItemLine.ConsignmentID = CLng(rowData.Item("ConsignmentID"))
                trow_CNItemLine.CNItemLineID = CLng(rowData.Item("CNItemLineID"))
                ' A ManifestID of 0 means the item was not on a manifest, so ManifestLineID stays
                ' 0.
                If rowData.Item("ManifestID") <> 0 Then
                    lManifestLineID = CLng(GetManifestLineID(CLng(rowData.Item("ManifestID")), CLng(rowData.Item("ConsignmentID")), CLng(rowData.Item("CNItemLineID")),
                                                             CLng(rowData.Item("TransportPackageID")),
                                                             typConnection, eLineManifestType))
                    ' Fallback lookup: a pickup manifest line for the same driver, consignment,
                    ' item line and transport package, whose status is not UnableToPickup. Only
                    ' the first match is used.
                    If lManifestLineID = 0 Then
                        ' This is a last ditch effort to match a manifest line if it exists.
                        sSQL = "SELECT TMS_ManifestLine.ID FROM TMS_ManifestLine LEFT JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID "
                        sSQL &= "WHERE ManifestType = " & CInt(e_ManifestType.Pickup) & " "
                        sSQL &= "AND LineStatusID NOT IN (SELECT ID FROM Param WHERE Param = " & typConnection.dbcConnector.Str2SQL("TRACKING_STATUS") & " AND Code='UnableToPickup') "
                        sSQL &= "AND TMS_Manifest.DriverID = " & rowQueue.Item("DriverID") & " "
                        sSQL &= "AND TMS_ManifestLine.CNItemLineID = " & rowData.Item("CNItemLineID")
                        sSQL &= "AND TMS_ManifestLine.ConsignmentID = " & rowData.Item("ConsignmentID")
                        sSQL &= "AND TMS_ManifestLine.TransportPackageID = " & rowData.Item("TransportPackageID")
                        dsManifestLine = typConnection.dbcConnector.GetDataSet(sSQL)
                        If typConnection.dbcConnector.DatasetIsEmpty(dsManifestLine) = TrueFalseErrorType.False Then
                            lManifestLineID = CLng(Val(dsManifestLine.Tables(0).Rows(0).Item("ID").ToString))
                        End If
                    End If
                End If
                trow_CNItemLine.ManifestLineID = lManifestLineID

                ' Removal rows skip flag changes, scan logging, events and POD line inserts. Their
                ' transport package status and consignment line list are still updated at the end
                ' of the iteration.
                If rowData.Item("RemoveFromManifest") = True Then
                    If lstLinesToRemove.Contains(lManifestLineID) = False Then lstLinesToRemove.Add(lManifestLineID)
                Else
                    ' Unload flags are compared only when the tail-lift preference is on. A
                    ' consignment already in the reprice list is skipped, so later rows for it are
                    ' not compared again.
                    If clsClientPreferences.GetClientPrefDefaultID("PDA_SHOW_TAIL_LIFT_CHECKBOXES", typConnection) = clsYesNoVar.Yes(typConnection) _
                                            AndAlso Not lstRepriceConsignments.Contains(CLng(rowData.Item("ConsignmentID"))) Then
                        ' A change is made only when the driver's flag differs from the
                        ' consignment's. ChangeDeliveryUnloadFlags receives bExtraChargesCreated
                        ' and the reprice list.
                        If rowData.Item("TailLiftOnDeliveryFlag") <> rowData.Item("ConsignTailLiftOnDeliveryFlag") Then
                            If bStatus Then bStatus = ChangeDeliveryUnloadFlags("TailLiftOnDeliveryFlag", CLng(rowData.Item("ConsignmentID")),
                                                                                  CType(rowData.Item("TailLiftOnDeliveryFlag"), YesNoType),
                                                                                  typConnection, bExtraChargesCreated, lstRepriceConsignments)
                        End If

                        If rowData.Item("SideLoaderOnDeliveryFlag") <> rowData.Item("ConsignSideLoaderOnDeliveryFlag") Then
                            If bStatus Then bStatus = ChangeDeliveryUnloadFlags("SideLoaderOnDeliveryFlag", CLng(rowData.Item("ConsignmentID")),
                                                                                  CType(rowData.Item("SideLoaderOnDeliveryFlag"), YesNoType),
                                                                                  typConnection, bExtraChargesCreated, lstRepriceConsignments)
                        End If
                    End If

                    ' bStatus here holds the insert result or a flag-change result, and must be
                    ' True before scan logging.
                    If Not bStatus Then Return False
                    bStatus = InsertBarcodeScanLogAndUpdateCNItemLine(lNewID, rowData, typConnection)
                    If Not bStatus Then Return False
                    ' Only rows on a manifest add their line under the consignment's freight type.
                    ' Duplicate line IDs are skipped.
                    If rowData.Item("ManifestID") <> 0 Then
                        lLowerFreightTypeID = CLng(rowData.Item("FreightTypeID"))
                        If Not dictConsignFreightTypeManifestLines.ContainsKey(lLowerFreightTypeID) Then dictConsignFreightTypeManifestLines.Add(lLowerFreightTypeID, New List(Of Long))
                        If Not dictConsignFreightTypeManifestLines(lLowerFreightTypeID).Contains(lManifestLineID) Then dictConsignFreightTypeManifestLines(lLowerFreightTypeID).Add(lManifestLineID)
                    End If
                    ' Runs once per consignment. It stores the manifest type and rejects the whole
                    ' delivery if the consignment is locked by another user. For example, with
                    ' rows for consignments 10, 10, 11, the lock check runs for 10 and then for
                    ' 11.
                    If Not dictConsignments.ContainsKey(CLng(rowData.Item("ConsignmentID"))) Then
                        dictConsignments.Add(CLng(rowData.Item("ConsignmentID")), CLng(eLineManifestType))
                        If clsRecordLock.CheckLock(_lConsignmentRecordLockTypeID, CLng(rowData.Item("ConsignmentID")), False, typConnection, sUsername, "", lMinutesToUnlock) = TrueFalseErrorType.True Then
                            ' Looks up the consignment number only so the lock error message can
                            ' name it.
                            clsCommonFunctions.GetDetail(rowData("ConsignmentID"), sConsignmentNumber, "", eSearchField.ConsignmentNumber, "TMS_Consignment", "Consignment_Number", "Consignment_Number", False, "", typConnection.chlHandler, "")
                            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "Cannot process delivery for consignment " & sConsignmentNumber & " as it is locked to " & sUsername, MsgBoxStyle.Critical)
                            Return False
                        End If
                    End If
                    'Make sure that there are no duplication
                    If Not lstManifestIDs.Contains(CLng(rowData.Item("ManifestID"))) Then lstManifestIDs.Add(CLng(rowData.Item("ManifestID")))

                    ' The GUID is created on a consignment's first non-removal row and reused for
                    ' its other rows.
                    If Not dictGUID.ContainsKey(CLng(rowData.Item("ConsignmentID"))) Then
                        dictGUID.Add(CLng(rowData.Item("ConsignmentID")), Guid.NewGuid())
                    End If

                    ' The event result is kept in bStatus. It is tested at the next row's status
                    ' check, or after the loop.
                    bStatus = clsEvent.CreateConsignmentEvent(eEventType.DeliveryCompleted, CLng(rowData.Item("ConsignmentID")), CLng(rowData.Item("CNItemLineID")),
                                                              CLng(rowData.Item("ManifestID")), dictGUID(CLng(rowData.Item("ConsignmentID"))),
                                                              typConnection, typConnection.dbcConnector.IsInTransaction(), 0, 0)
                    clsPOD_CNItemLine.InsertTMS_POD_CNItemLine(trow_CNItemLine, typConnection)
                End If
                ' The transport package is marked Delivered for every row that has one, including
                ' removal rows.
                If rowData.Item("TransportPackageId") > 0 Then
                    clsTransportPackage.UpdateTMS_TransportPackageStatus(CLng(rowData.Item("TransportPackageId")),
                                                                         eTransportPackageStatus.Delivered,
                                                                         typConnection,
                                                                         True)
                End If
                ' Rows without an item line are not added, so a consignment with only such rows
                ' gets no entry here.
                If rowData.Item("CNItemLineID") > 0 Then
                    If Not dictConsignLines.ContainsKey(CLng(rowData.Item("ConsignmentID"))) Then dictConsignLines.Add(CLng(rowData.Item("ConsignmentID")), New List(Of Long))
                    dictConsignLines(CLng(rowData.Item("ConsignmentID"))).Add(CLng(rowData.Item("CNItemLineID")))
                End If
            Next

            ' Tracking is removed only for lines from removal rows, and before the remaining lines
            ' are set to Delivered.
            If lstLinesToRemove.Count > 0 Then
                If bStatus Then bStatus = clsTMS_Manifest.RemoveAnyStatusTrackingFromManifest(lstLinesToRemove, 0, typTrackingParams, typConnection, True)
                If Not bStatus Then Return False
            End If

            If dictConsignFreightTypeManifestLines.Count > 0 Then
                For Each lLowerFreightTypeID In dictConsignFreightTypeManifestLines.Keys
                    ' Each freight type's lines are first set to Delivered and then to
                    ' TransportValueAdded. Any failure stops processing.
                    If bStatus Then bStatus = clsTMS_Manifest.SetManifestLineTo(dictConsignFreightTypeManifestLines(lLowerFreightTypeID), e_TrackingStatus.Delivered, typTrackingParams, lLowerFreightTypeID, typConnection, True, 0)
                    If Not bStatus Then Return False
                    If bStatus Then bStatus = clsTMS_Manifest.SetManifestLineTo(dictConsignFreightTypeManifestLines(lLowerFreightTypeID), e_TrackingStatus.TransportValueAdded, typTrackingParams, lLowerFreightTypeID, typConnection, True, 0)
                    If Not bStatus Then Return False
                Next lLowerFreightTypeID
            End If

            ' Per-consignment pass. It decides whether the consignment is fully delivered, sets
            ' its status, stamps the arrival date, writes the audit log and creates a fleet
            ' tracking record.
            For Each lConsignmentID As Long In dictConsignments.Keys
                Dim bCheckAllAtDepot As Boolean
                If Not bStatus Then Return False
                ' IsSplit returns any item line ID belonging to the consignment's lines. A value
                ' above 0 means the consignment has item lines, which must then all be checked for
                ' location.
                sSQL = "SELECT DeliveryDepotID, FreightTypeID, PhysicalStatusID, (SELECT TOP 1 TMS_CNItemLine.ID FROM TMS_ConsignmentLine INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID "
                sSQL &= " WHERE TMS_ConsignmentLine.ConsignmentID = TMS_Consignment.ID) As IsSplit"
                sSQL &= " FROM TMS_Consignment WHERE ID=" & lConsignmentID
                Dim dsSplit As DataSet
                dsSplit = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsSplit)
                    Case TrueFalseErrorType.False
                        lLowerFreightTypeID = CLng(dsSplit.Tables(0).Rows(0).Item("FreightTypeID"))
                        lPhysicalStatusID = CLng(dsSplit.Tables(0).Rows(0).Item("PhysicalStatusID"))
                        If Val(dsSplit.Tables(0).Rows(0).Item("IsSplit").ToString) > 0 Then
                            ' Transfer and receival manifests check that all containers are at
                            ' their final location at the delivery depot. Other types check that
                            ' all items are at that depot.
                            If dictConsignments(lConsignmentID) = e_ManifestType.Transfer Or dictConsignments(lConsignmentID) = e_ManifestType.Receival Then
                                bCheckAllAtDepot = clsCNItemLine.CheckAllContainersAtFinalLocation(lConsignmentID, CLng(dsSplit.Tables(0).Rows(0).Item("DeliveryDepotID")), typConnection)
                            Else
                                bCheckAllAtDepot = clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Depot, CLng(dsSplit.Tables(0).Rows(0).Item("DeliveryDepotID")), typConnection)
                            End If
                        Else
                            ' A consignment without item lines is treated as complete.
                            bCheckAllAtDepot = True
                        End If
                    Case TrueFalseErrorType.True
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "This returned no records, that shouldn't happen:" & vbCrLf & sSQL, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.ErrorOccurred
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Return False
                End Select
                If bCheckAllAtDepot Then
                    Dim eConsignStatus As eConsignOperStatus = eConsignOperStatus.Delivered
                    ' The DeliverConsignment procedure runs only when no manifest lines were
                    ' recorded for any freight type, meaning the delivery was not made through
                    ' manifest lines.
                    If dictConsignFreightTypeManifestLines.Count = 0 Then If bStatus Then bStatus = typConnection.dbcConnector.ExecSQL("EXEC DeliverConsignment " & lConsignmentID)
                    If bStatus Then
                        ' Status choice: InTransitToCustomer becomes InTransit; otherwise transfer
                        ' or receival waits for a transfer manifest; otherwise a freight type
                        ' flagged for pallets wrapped in plastic waits for that delivery;
                        ' otherwise it stays Delivered.
                        If lPhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.InTransitToCustomer, ReturnTypes.NumField1, False) Then
                            eConsignStatus = eConsignOperStatus.InTransit
                        ElseIf dictConsignments(lConsignmentID) = e_ManifestType.Transfer Or dictConsignments(lConsignmentID) = e_ManifestType.Receival Then
                            eConsignStatus = eConsignOperStatus.AwatingConsignmentTransferManifest
                        ElseIf clsParamVar.GetClass(typConnection, "FREIGHT_TYPE", lLowerFreightTypeID, False).GetFlagField(FreightTypeFlagIndex.dlvByPalletsWrappedinPlastic) = 1 Then
                            eConsignStatus = eConsignOperStatus.AwatingDeliveryByPalletsWrappedInPlastic
                        End If
                    End If

                    ' The POD's signed date is passed with the new status.
                    If bStatus Then bStatus = clsConsignment.UpdateConsigmmentStatus(lConsignmentID, eConsignStatus, typConnection, eConsignFinStatus.NotApplicable, True, True, tmpPOD.DateSigned, -1)
                    If Not bStatus Then Return False
                End If

                ' Year above 1 means an arrival time came from the handheld. IS NULL in the update
                ' keeps an arrival date that was already stamped. The manifest type tested is the
                ' one left from the item loop.
                If tmpPOD.DateArrived.Year > 1 And eLineManifestType <> e_ManifestType.Receival And eLineManifestType <> e_ManifestType.VanTransfer Then
                    sSQL = "Update TMS_Consignment Set DestinationArrivedDate = '" & Format(tmpPOD.DateArrived, "yyyy/MM/dd HH:mm:ss") & "'"
                    sSQL &= ", DestinationArrivedUserID = " & CStr(lUserID)
                    sSQL &= " Where ID = " & lConsignmentID.ToString & " AND DestinationArrivedDate IS NULL"
                    bStatus = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not bStatus Then Return False
                End If

                ' The delivery audit log covers only the item lines gathered for this consignment,
                ' and is skipped for receival and van transfer.
                If eLineManifestType <> e_ManifestType.Receival And eLineManifestType <> e_ManifestType.VanTransfer Then
                    sSQL = clsAuditLog.GetSQL_InsertConsignmentDeliveryAuditLog(lConsignmentID, dictConsignLines(lConsignmentID), typConnection)
                    bStatus = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                ' Records the latest fleet position for the consignment, using the arrival time
                ' and the POD's manifest.
                clsTMS_FleetTracking.CreateLatestTrackingRecordForFleet(typConnection, lConsignmentID, tmpPOD.DateArrived,
                                                                        tmpPOD.ManifestID, 0, 0)
            Next lConsignmentID

            If bStatus Then
                ' The POD condition is mapped through PDA_POD_SIGNATURE_CONDITIONS, NumField2, to
                ' a delivery condition ID. That ID is then matched against the damaged, late and
                ' short IDs.
                Dim conditionID As Long = CLng(clsParamVar.GetClass(typConnection, "PDA_POD_SIGNATURE_CONDITIONS", tmpPOD.ConditionID, False).NumField2)
                If conditionID = _lDlvDamagedID Then
                    ' The IN list is built from every consignment in this delivery. For example,
                    ' keys 12 and 15 give IN(12,15).
                    bStatus = typConnection.dbcConnector.ExecTransaction("UPDATE TMS_Consignment SET IsDamaged = 1 WHERE ID IN(" & String.Join(",", dictConsignments.Keys) & ")")
                ElseIf conditionID = _lDlvLateID Then
                    bStatus = typConnection.dbcConnector.ExecTransaction("UPDATE TMS_Consignment SET IsLate = 1 WHERE ID IN(" & String.Join(",", dictConsignments.Keys) & ")")
                ElseIf conditionID = _lDlvShortID Then
                    bStatus = typConnection.dbcConnector.ExecTransaction("UPDATE TMS_Consignment SET IsShort = 1 WHERE ID IN(" & String.Join(",", dictConsignments.Keys) & ")")
                End If
            End If

            ' Add extra charges
            If bStatus Then bStatus = SaveDriverExtraCharges(sPDAUID, 0, typConnection, bExtraChargesCreated)

            If bStatus Then
                ' The queue is cleared only when everything before succeeded, so a failed delivery
                ' can be retried from the same rows.
                bStatus = DeleteRecordFromPDAUpdateQueueTables(sPDAUID, typConnection)
            End If

            ' Extra charges, whether from unload flags or from driver charges, mark every
            ' consignment in the delivery for repricing, even where bStatus is False.
            If bExtraChargesCreated Then
                For Each lConsignmentID As Long In dictConsignments.Keys
                    lstRepriceConsignments.Add(lConsignmentID)
                Next
            End If
            Return bStatus

        Catch ex As Exception
            ' Any exception is reported and returns False, leaving the queue rows for another
            ' attempt.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Removes history that is bad including empty transport packages, or transport packages with items that don't exist
    ''' anymore
    ''' </summary>
    ''' <param name="sPDAUID">The PDAUID</param>
    ''' <param name="typConnection">The connection container.</param>
    ''' <returns>True on success or no data found</returns>
    Private Shared Function EnsureTransportPackagesAreComplete(ByVal sPDAUID As String, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' When transport packages are not tracked there is nothing to reconcile, and the check
            ' passes.
            If clsClientPreferences.GetClientPrefDefaultID("TRACK_TRANSPORT_PACKAGES", typConnection) <> clsYesNoVar.Yes(typConnection) Then Return True
            ' collect all missing entries
            Dim sSQL As New StringBuilder
            ' First statement: for each transport package already in this queue, inserts queue
            ' rows for package lines the driver did not scan. They use the same manifest and are
            ' not flagged for removal.
            sSQL.AppendLine("INSERT INTO PDA_UpdateQueueItems(PDAUID, Barcode, ManifestID, RemoveFromManifest, ConsignmentID, CNItemLineID, NotDeliveredReasonID, NotDeliveredReasonNote, TransportPackageID)")
            sSQL.AppendLine(String.Format("SELECT {0} AS PDAUID", typConnection.dbcConnector.Str2SQL(sPDAUID)))
            ' Uses the item line barcode when there is one, otherwise the consignment number.
            sSQL.AppendLine(vbTab & ", ISNULL(TMS_CNItemLine.Barcode, TMS_Consignment.Consignment_Number) AS Barcode")
            sSQL.AppendLine(vbTab & ", UpdateQueueItems.ManifestID")
            sSQL.AppendLine(vbTab & ", 0 AS RemoveFromManifest")
            sSQL.AppendLine(vbTab & ", TMS_TransportPackageLine.ConsignmentID")
            sSQL.AppendLine(vbTab & ", TMS_TransportPackageLine.CNItemLineID")
            sSQL.AppendLine(vbTab & ", 0 AS NotDeliveredReasonID")
            sSQL.AppendLine(vbTab & ", '' AS NotDeliveredReasonNote")
            sSQL.AppendLine(vbTab & ", TMS_TransportPackageLine.TransportPackageID")
            sSQL.AppendLine("FROM ")
            sSQL.AppendLine(vbTab & "(")
            ' Distinct package and manifest pairs seen on this PDAUID, so each package's lines are
            ' added once per manifest.
            sSQL.AppendLine(String.Format(vbTab & vbTab & "SELECT DISTINCT TransportPackageID, ManifestID FROM PDA_UpdateQueueItems WHERE TransportPackageID > 0 AND PDAUID = {0}", typConnection.dbcConnector.Str2SQL(sPDAUID)))
            sSQL.AppendLine(vbTab & ") AS UpdateQueueItems")
            sSQL.AppendLine(vbTab & "INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = UpdateQueueItems.TransportPackageID")
            ' The left join against existing queue rows, together with the ID IS NULL filter,
            ' keeps only package lines not already queued.
            sSQL.AppendLine(String.Format(vbTab & "LEFT JOIN PDA_UpdateQueueItems ON TMS_TransportPackageLine.TransportPackageID = PDA_UpdateQueueItems.TransportPackageID AND PDA_UpdateQueueItems.PDAUID = {0}", typConnection.dbcConnector.Str2SQL(sPDAUID)))
            sSQL.AppendLine(vbTab & "AND TMS_TransportPackageLine.ConsignmentID = PDA_UpdateQueueItems.ConsignmentID")
            sSQL.AppendLine(vbTab & "AND TMS_TransportPackageLine.CNItemLineID = PDA_UpdateQueueItems.CNItemLineID")
            sSQL.AppendLine("LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_TransportPackageLine.CNItemLineID")
            sSQL.AppendLine("LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_TransportPackageLine.ConsignmentID")
            sSQL.AppendLine("WHERE PDA_UpdateQueueItems.ID IS NULL")
            ' and then remove all data that is not in the transport package table (no barcode would have been scanned)
            sSQL.AppendLine("DELETE PDA_UpdateQueueItems FROM PDA_UpdateQueueItems")
            sSQL.AppendLine("LEFT JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = PDA_UpdateQueueItems.TransportPackageID")
            sSQL.AppendLine(vbTab & "AND TMS_TransportPackageLine.ConsignmentID = PDA_UpdateQueueItems.ConsignmentID")
            sSQL.AppendLine(vbTab & "AND TMS_TransportPackageLine.CNItemLineID = PDA_UpdateQueueItems.CNItemLineID")
            sSQL.AppendLine(String.Format("WHERE PDA_UpdateQueueItems.PDAUID = {0}", typConnection.dbcConnector.Str2SQL(sPDAUID)))
            sSQL.AppendLine("AND PDA_UpdateQueueItems.TransportPackageID > 0")
            sSQL.AppendLine("AND TMS_TransportPackageLine.ID IS NULL")

            ' Both statements go in one batch, so the insert runs before the delete sees the
            ' table.
            Return typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the queue header, its items and the driver extra charges for one PDAUID in a single
    ''' transaction. This is used both after a successful delivery and when the POD already exists.
    ''' </summary>
    Public Shared Function DeleteRecordFromPDAUpdateQueueTables(sPDAUID As String, typConnection As IConnectionVars) As Boolean
        Dim sSQL As String = ""
        sSQL = "DELETE FROM PDA_UpdateQueue WHERE PDAUID= " & typConnection.dbcConnector.Str2SQL(sPDAUID) & vbCrLf
        sSQL &= "DELETE FROM PDA_UpdateQueueItems WHERE PDAUID= " & typConnection.dbcConnector.Str2SQL(sPDAUID) & vbCrLf
        sSQL &= "DELETE FROM PDA_DriverExtraCharges WHERE PDAUID= " & typConnection.dbcConnector.Str2SQL(sPDAUID)
        Return typConnection.dbcConnector.ExecTransaction(sSQL)
    End Function

End Class
