' Puts a TMS manifest into In Transit, either from a queued request row or from a direct call, and
' holds the checks that guard that change. SetManifestToInTransit runs the steps in order: an
' optional driver swap, lock handling, a check for Proposed lines, validation, order status
' checks, then a chain of updates in one transaction, a commit, and finally events and email
' alerts. The bDoNotValidate flag marks the queue path. On that path locks are cleared instead of
' checked, ValidateManifestInTransit is skipped, and failed order status checks end quietly with
' True. The shared defaults fields _typConsignmentDefaults and _typManifestDefaults are created on
' first use and reused by later calls.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports LANTAVIA
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces.AppTypes.ClientFileTypes
Imports System.Data.SqlClient
Imports LANTAVIA.Interfaces.AppTypes
Imports LANTAVIA.Collections
Imports LANTAVIA.Entities

Partial Public Class clsTMS_Manifest
    Implements iGetDetails

#Region "Manifest Status updates"

    ''' <summary>
    ''' Set Manifest Status to In-Transit again when it is from Cancelled In Transit
    ''' </summary>
    Private Shared Function ProcessManifestInTransitRequest(ByVal typConnection As IConnectionVars, ByVal rowManifestQueue As DataRow,
                                                            ByVal bUpdateDriver As Boolean) As Boolean
        Try
            ' Handles a queued request, so validation is switched off and the queue row's user
            ' decides the driver when bUpdateDriver is set. The row's values are cast to Long by
            ' implicit conversion. If the conversion or the call throws, the error is reported and
            ' the function falls through to the default Boolean result, False.
            Return SetManifestToInTransit(typConnection, rowManifestQueue("ManifestID"), bUpdateDriver:=bUpdateDriver,
                lQueueUserID:=rowManifestQueue("UserID"), bDoNotValidate:=True)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Returns True when the manifest is In Transit or the request is treated as done. It also
    ''' returns True when a manifest ID of 0 is passed or when the queue path hits a blocking
    ''' condition. The function name holds the running result, and each database step after the
    ''' transaction starts runs only while it is still True. With bWithinTxn set, the caller owns
    ''' the transaction and must commit or roll it back. A caller that already holds the manifest
    ''' passes it in typManifest, which skips the reload and the status gate.
    ''' </summary>
    Public Shared Function SetManifestToInTransit(ByVal typConnection As IConnectionVars, ByVal lManifestID As Long,
                                                  Optional ByVal bWithinTxn As Boolean = False,
                                                  Optional bUpdateDriver As Boolean = False,
                                                  Optional ByVal lQueueUserID As Long = Nothing,
                                                  Optional ByVal bDoNotValidate As Boolean = Nothing,
                                                  Optional ByVal typManifest As cls_TMS_Manifest = Nothing,
                                                  Optional bDoNotValidateRecordlock As Boolean = False) As Boolean

        Dim sSQL As String = ""
        Dim datManifest As DataSet
        Dim lRecordLockTypeID As Long
        Dim sManifestLineIDs As New List(Of Long)
        Dim lInTransitStatus As Long
        Dim typTrackingParams As clsTrackingParams
        Dim typDriver As cls_TMS_Driver
        Dim lDriverID As Long
        Dim lCurrentManifestDriverID As Long
        Dim bIsCurrentDriverExist As Boolean
        Dim typManifestDriver As cls_TMS_ManifestDriver
        Dim sLockUser As String = ""
        Dim bTxnOpen As Boolean

        Try

            typTrackingParams = New clsTrackingParams(typConnection)

            ' The shared defaults object is built once, with the first connection that reaches
            ' here, and is read later for SHOW_DIRECT_AS_TWO_RECORDS.
            If _typConsignmentDefaults Is Nothing Then
                _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If

            ' Long compared with Nothing is a comparison with 0, so an unset ID succeeds without
            ' touching anything.
            If lManifestID = Nothing Then
                Return True
            End If

            ' When no manifest object is supplied, it is loaded here, and any status other than
            ' Planned stops the request with False.
            If typManifest Is Nothing Then
                typManifest = GetTMS_Manifest(lManifestID, typConnection, True)

                If Not typManifest.StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", CInt(e_ManifestStatus.ManifestPlanned), ReturnTypes.NumField1, False) Then
                    Return False
                Else
                    Select Case clsParamVar.GetEnum(typConnection, "MANIFEST_STATUS", typManifest.StatusID, ReturnTypes.NumField1, False)
                        Case -1,
                             e_ManifestStatus.ManifestInTransit,
                             e_ManifestStatus.ManifestCompleted,
                             e_ManifestStatus.ManifestCancelled
                            Return True
                    End Select
                End If
            End If


            ' Driver swap for queued requests. The queue user's driver replaces the manifest
            ' driver only when the user has a driver (ID > 0) and it differs from the current one.
            ' For example, current driver 12 and user driver 15 leads to DriverID 15 and a reload
            ' of the manifest's driver list.
            If bUpdateDriver Then
                'check driver
                lDriverID = clsUser.GetUserDriverID(lQueueUserID, typConnection)
                lCurrentManifestDriverID = typManifest.DriverID

                If lDriverID > 0 And lDriverID <> typManifest.DriverID Then
                    typManifest.DriverID = lDriverID
                    ' The driver list is reloaded from the database before it is edited, so the
                    ' entry for the old driver can be found and swapped in place rather than
                    ' duplicated.
                    typManifest.ManifestDriver = clsTMS_ManifestDriver.GetManifestDrivers(typManifest.ID, typConnection)
                    typDriver = clsDriver.GetTMS_Driver(lDriverID, typConnection)
                    'add driver to manifest driver table if the drivers tab is shown
                    If clsClientPreferences.GetClientPrefHide("MF_DRIVERS_TAB", typConnection) = False Then
                        For Each typManifestDriver In typManifest.ManifestDriver
                            If typManifestDriver.DriverID = lCurrentManifestDriverID Then
                                bIsCurrentDriverExist = True
                                typManifestDriver.DriverID = lDriverID
                                Exit For
                            End If
                        Next
                        If bIsCurrentDriverExist = False Then
                            typManifest.ManifestDriver.Add(New cls_TMS_ManifestDriver With {
                                .DriverID = lDriverID,
                                .ManifestID = typManifest.ID
                            })
                        End If
                    End If

                    ' A driver linked to a subcontractor carries that subcontractor onto the
                    ' manifest. This matters to ValidateManifestInTransit, which only demands
                    ' fleet for manifests without a subcontractor unless fleet is always required.
                    If typDriver.SubcontractorID > 0 Then
                        typManifest.SubcontractorID = typDriver.SubcontractorID
                    End If
                End If
            End If
            ' The queue path removes the manifest's own lock and the locks on all its fleet
            ' records outright, so a lock left by an interactive user cannot stall the queue.
            If bDoNotValidate Then
                lRecordLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                                                                           SearchParam_Types.RecordLockTypes,
                                                                           eRecordLockType.Manifest,
                                                                           SearchParam_SortByTypes.ID)
                'UnLock the manifest
                sSQL = "DELETE FROM RecordLock WHERE RefTypeID = " & lRecordLockTypeID & " AND ReferenceID = " & lManifestID
                typConnection.dbcConnector.ExecSQL(sSQL)
                sSQL = "DELETE FROM RecordLock "
                sSQL &= " WHERE RefTypeID = " & clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", CInt(eRecordLockType.ManifestFleet), ReturnTypes.NumField1, False)
                sSQL &= String.Format(" AND ReferenceID IN(SELECT FleetID FROM TMS_ManifestFleet WHERE ManifestID = {0})", lManifestID)
                typConnection.dbcConnector.ExecSQL(sSQL)

            Else
                ' Interactive callers are stopped when another user holds the manifest lock,
                ' unless bDoNotValidateRecordlock tells them to skip this check. The lock holder's
                ' name is shown in the message.
                If Not bDoNotValidateRecordlock Then
                    Dim sRecordLockUser As String = ""
                    If Not clsRecordLock.CheckLock(eRecordLockType.Manifest, lManifestID, False, typConnection, sRecordLockUser) = TrueFalseErrorType.OK Then
                        typConnection.chlHandler.MLMsg_Handler("stdLocked", MsgBoxStyle.Exclamation, sRecordLockUser)
                        Return False
                    End If
                End If
            End If

            ' Fleet record locks are checked only on the interactive path, because the queue path
            ' has already deleted them.
            If Not bDoNotValidate Then
                If IsAnyManifestFleetRecordLocked(typManifest.ID, typConnection, sLockUser) Then
                    typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_38", MsgBoxStyle.Exclamation, sLockUser)
                    Return False
                End If
            End If

            ' Looks for any line still in Proposed tracking status. With
            ' SHOW_DIRECT_AS_TWO_RECORDS set to Yes, the self join finds another line on the same
            ' manifest with the same consignment and item line. Only Proposed lines without such a
            ' partner count. For example, an item present on two lines, one of them Proposed, does
            ' not block, while the same item on a single Proposed line does.
            sSQL = "SELECT TOP 1 TMS_ManifestLine.ID FROM TMS_ManifestLine "
            If _typConsignmentDefaults.GetValue_DefaultValue("SHOW_DIRECT_AS_TWO_RECORDS") = clsYesNoVar.Yes(typConnection) Then
                sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID "
                sSQL &= " LEFT JOIN TMS_ManifestLine AS OtherLine ON OtherLine.ManifestID = TMS_ManifestLine.ManifestID "
                sSQL &= " AND OtherLine.ConsignmentID = TMS_ManifestLine.ConsignmentID AND OtherLine.CNItemLineID = TMS_ManifestLine.CNItemLineID "
                sSQL &= " AND OtherLine.ID <> TMS_ManifestLine.ID "
            End If
            sSQL &= " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
            sSQL &= " AND TMS_ManifestLine.LineStatusID = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.Proposed), ReturnTypes.NumField1, False)
            If _typConsignmentDefaults.GetValue_DefaultValue("SHOW_DIRECT_AS_TWO_RECORDS") = clsYesNoVar.Yes(typConnection) Then
                sSQL &= " AND OtherLine.ID IS NULL "
            End If
            datManifest = typConnection.dbcConnector.GetDataSet(sSQL)

            ' False from DatasetIsEmpty means rows came back: here an unpaired Proposed line still
            ' exists. Queue runs with suppressed
            ' messages log it and return True without changing anything. Interactive runs show the
            ' message and return False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(datManifest)
                ' A query error is reported, but the Select then ends and processing continues as
                ' though no Proposed line was found.
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    If typConnection.chlHandler.SuppressMessages Then
                        typConnection.chlHandler.LogError(
                            System.Reflection.MethodInfo.GetCurrentMethod.Name,
                            typConnection.chlHandler.GetMLMessage("clsTMS_Manifest_4", typManifest.ManifestNumber))
                        Return True
                    Else
                        typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_4",
                                                                MsgBoxStyle.Exclamation, typManifest.ManifestNumber)
                        Return False
                    End If
                Case Else
            End Select

            ' The full rule set, covering vehicle type, fleet, availability and partial saves,
            ' applies only to interactive calls.
            If Not bDoNotValidate Then
                If Not ValidateManifestInTransit(typManifest, typConnection) Then
                    Return False
                End If
            End If

            ' On the queue path a failed customer order check ends the request with True and no
            ' changes made. Interactive calls get False.
            If Not ValidateCustomerOrderStatus(lManifestID, typManifest.ManifestNumber, typConnection) Then
                If bDoNotValidate Then
                    Return True
                Else
                    Return False
                End If
            End If

            If Not ValidateSalesOrderStatus(lManifestID, typManifest.ManifestNumber, typConnection) Then
                If bDoNotValidate Then
                    Return True
                Else
                    Return False
                End If
            End If

            ' The line IDs are collected before the transaction opens. They are used later to mark
            ' those lines active, and that step is skipped when the list is empty.
            sManifestLineIDs = GetManifestLineIDs(lManifestID, typConnection, {3L, 4L})

            If Not bWithinTxn Then
                ' bTxnOpen records whether this call opened a transaction, so the Catch block
                ' rolls back only a transaction it owns.
                SetManifestToInTransit = typConnection.dbcConnector.BeginTransaction
                bTxnOpen = SetManifestToInTransit
            Else
                SetManifestToInTransit = True
            End If

            If SetManifestToInTransit Then
                ' The start time and the In Transit status are set on the object first, because
                ' GetSQL_Update_TMS_Manifest builds its update statement from the object's current
                ' values.
                typManifest.ActStartDateTime = Now
                typManifest.StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", CInt(e_ManifestStatus.ManifestInTransit), ReturnTypes.NumField1)
                sSQL = GetSQL_Update_TMS_Manifest(typManifest, typConnection)
                SetManifestToInTransit = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If SetManifestToInTransit = True AndAlso typManifest.ManifestDriver.Count > 0 Then
                clsTMS_ManifestDriver.SaveManifestDriver(typManifest, typConnection)
            End If

            ' Every fleet record attached to the manifest is moved to the On Road vehicle status,
            ' the reverse of the Available status that CheckFleetAvailability demanded.
            If SetManifestToInTransit Then
                lInTransitStatus = clsParamVar.GetID(typConnection, "VEHICLE_STATUS",
                                               eFleetStatus.OnRoad, ReturnTypes.NumField1)
                sSQL = " UPDATE [Fleet] "
                sSQL &= " SET [FleetStatusID] = " & lInTransitStatus & vbNewLine
                sSQL &= " FROM TMS_ManifestFleet "
                sSQL &= " INNER JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID "
                sSQL &= " WHERE TMS_ManifestFleet.[ManifestID] = " & lManifestID & vbNewLine

                SetManifestToInTransit = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If SetManifestToInTransit = True And sManifestLineIDs.Count > 0 Then
                sSQL = GetSQL_SetManifestLineToActive(sManifestLineIDs, typTrackingParams, typConnection) & vbCrLf & vbCrLf
                SetManifestToInTransit = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If SetManifestToInTransit Then
                sSQL = SetAllReadyEquivContainerLinesToInTransit(lManifestID, typConnection)
                SetManifestToInTransit = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' A one-item list, because the status SQL builder takes a list of manifest IDs.
            Dim manifestlist As New List(Of Long)
            manifestlist.Add(lManifestID)
            'Set To InTransit all manifest lines in Cancelled In Transit.
            If SetManifestToInTransit Then
                sSQL = GetSQL_SetManifestLinesTrackingStatusTo(manifestlist, e_TrackingStatus.Active, e_TrackingStatus.CancelledInTransit, e_ManifestType.Delivery, typConnection)
                SetManifestToInTransit = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Set To InTransit all manifest lines in Cancelled In Transit.
            If SetManifestToInTransit Then
                sSQL = GetSQL_SetManifestLinesTrackingStatusTo(manifestlist, e_TrackingStatus.Active, e_TrackingStatus.CancelledInTransit, e_ManifestType.DirectDel, typConnection)
                SetManifestToInTransit = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Set pending cancellation manifest lines to Completed 
            If SetManifestToInTransit Then
                sSQL = GetSQL_SetManifestLinesTrackingStatusTo(manifestlist, e_TrackingStatus.Completed, e_TrackingStatus.PendingCancellation, e_ManifestType.PickUp, typConnection)
                SetManifestToInTransit = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Set pickups back to Active
            If SetManifestToInTransit Then
                sSQL = GetSQL_SetManifestLinesTrackingStatusTo(manifestlist, e_TrackingStatus.PartialActive, e_TrackingStatus.PartialCompleted, e_ManifestType.PickUp, typConnection)
                SetManifestToInTransit = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Repricing and the consignment state change run inside the same transaction as the
            ' status updates, and a failure in either leads to a rollback of everything here when
            ' this call owns the transaction.
            If SetManifestToInTransit Then
                SetManifestToInTransit = RePriceConsolidatedConsignments(lManifestID, typConnection)
            End If

            If SetManifestToInTransit Then
                SetManifestToInTransit = ChangeConsignmentStateOfManifestConsignmentsInTransitToWithOnforwarder(lManifestID, True, typConnection)
            End If

            If SetManifestToInTransit And typManifest.ActStartDateTime.Year = 1 Then
                typManifest.ActStartDateTime = Now
                SetManifestToInTransit = typConnection.dbcConnector.ExecSQL(String.Format("UPDATE TMS_Manifest SET ActStartDateTime = GetDate() WHERE ID = {0}", typManifest.ID))
            End If

            ' Only a transaction opened here is committed or rolled back. A failed commit is
            ' treated like a failed step: the transaction is rolled back and the connector's last
            ' error is reported.
            If Not bWithinTxn Then
                If SetManifestToInTransit Then SetManifestToInTransit = typConnection.dbcConnector.CommitTransaction
                If Not SetManifestToInTransit Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
                bTxnOpen = False
            End If

            ' Events and alerts come after the commit. IsInTransaction tells the event helpers
            ' whether a caller's transaction is still open when bWithinTxn was set. The Using
            ' blocks release each alert sender once its emails are queued.
            If SetManifestToInTransit Then

                'Create In Transit Events for Deliveries
                clsEvent.CreateInTransitEventsForManifestDeliveries(lManifestID, 0, 0, typConnection, typConnection.dbcConnector.IsInTransaction)

                'Create In Transit Events for PickUps
                clsEvent.CreateInTransitEventsForManifestPickups(lManifestID, 0, 0, typConnection, typConnection.dbcConnector.IsInTransaction)

                'Call to base to send deliveries notifications
                Using clsItem As New clsEmailLog.ConsignmentInTransitAlert(typConnection)
                    clsItem.EmailManifestConsignmentsInTransitAlert(lManifestID)
                End Using

                'Call to base to send pickups notifications
                Using clsItem As New clsEmailLog.ConsignmentPickupInTransitAlert(typConnection)
                    clsItem.EmailManifestConsignmentPickupsInTransitAlert(lManifestID)
                End Using

            End If

        Catch ex As Exception
            ' A transaction opened by this call is rolled back before the error is reported, and
            ' the result is forced to False.
            If bTxnOpen Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            SetManifestToInTransit = False
        End Try
    End Function


    ''' <summary>
    ''' Returns True when a fleet record on the manifest is locked and the change must stop;
    ''' sExistUser receives the lock holder's name. A query error or an exception also counts as
    ''' locked. No rows means not locked.
    ''' </summary>
    Private Shared Function IsAnyManifestFleetRecordLocked(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars, ByRef sExistUser As String) As Boolean
        Dim datRecords As DataSet
        Dim sSQL As String
        Dim typRecordLock As cls_RecordLock
        Dim lUserID As Long
        Dim lMinits As Integer
        Dim lClientPrefMinits As Integer
        Dim sTableName As String = ""

        Try

            sSQL = "SELECT * FROM RecordLock "
            sSQL &= " WHERE RefTypeID = " & clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", CInt(eRecordLockType.ManifestFleet), ReturnTypes.NumField1, False)
            sSQL &= String.Format(" AND ReferenceID IN(SELECT FleetID FROM TMS_ManifestFleet WHERE ManifestID = {0})", lManifestID)

            datRecords = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(datRecords)
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True 'Return locked
                Case TrueFalseErrorType.False
                    ' Builds one lock record from the result set and judges the whole manifest by
                    ' that lock.
                    typRecordLock = clsRecordLock.Populate_RecordLock(datRecords, typConnection)
                    lUserID = typRecordLock.UserID
                    sExistUser = clsRecordLock.GetUserName(lUserID, typConnection)
                    sTableName = typRecordLock.ReferenceCode
                    ' A lock whose holder is still connected always blocks. A disconnected
                    ' holder's lock blocks only when the user declines the prompt.
                    If typRecordLock.IsDisconnected = 1 Then
                        ' Minutes since the lock holder disconnected, truncated and clamped at 0
                        ' if DisconnectedDate lies in the future. For example, 47.9 minutes gives
                        ' 47. With AUTO_RELEASE_TIME 30 the lock is released and the other locks
                        ' are checked again.
                        lMinits = Int(Now.Subtract(typRecordLock.DisconnectedDate).TotalMinutes)
                        If lMinits < 0 Then lMinits = 0
                        lClientPrefMinits = clsClientPreferences.GetClientPrefDefaultID("AUTO_RELEASE_TIME", typConnection)

                        ' AUTO_RELEASE_TIME 0 or less turns auto release off. When the lock is old
                        ' enough, it is removed and the query runs again, so each further lock is
                        ' judged the same way until none is left. If the unlock fails, the result
                        ' is still not locked.
                        If lClientPrefMinits > 0 AndAlso lMinits >= lClientPrefMinits Then
                            If clsRecordLock.UnLockRecord(typRecordLock, typConnection, False) Then
                                Return IsAnyManifestFleetRecordLocked(lManifestID, typConnection, sExistUser)
                            End If
                            Return False
                        Else
                            ' With messages suppressed there is no one to ask, so a disconnected
                            ' lock that has not expired is ignored.
                            If typConnection.chlHandler.SuppressMessages Then
                                Return False
                            Else
                                ' Yes on the prompt means the user accepts working past the lock,
                                ' so the result is not locked.
                                If typConnection.chlHandler.MLMsg_Handler("RecordLock_2", MsgBoxStyle.Question Or MsgBoxStyle.YesNo,
                                                                               sExistUser, lMinits, typRecordLock.ReferenceCode) = MsgBoxResult.Yes Then
                                    Return False
                                Else
                                    Return True
                                End If
                            End If
                        End If
                    Else
                        Return True
                    End If
                Case Else
                    Return False
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Runs the interactive rules in order, showing the first failure's message and returning
    ''' False. The rules are vehicle type, no Proposed lines on this manifest or its children, pre
    ''' pickup and delivery confirmation, partial save records, fleet presence and fleet
    ''' availability. Exceptions also give False.
    ''' </summary>
    Private Shared Function ValidateManifestInTransit(typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars) As Boolean
        Dim sCurrentStatus As String

        Try
            ' The description of the In Transit status is loaded once and filled into several of
            ' the messages below.
            sCurrentStatus = clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ReturnTypes.NumField1, e_ManifestStatus.ManifestInTransit, ReturnTypes.Description, False,
                                                                False)

            If _typManifestDefaults Is Nothing Then _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")
            ' Any REQUIRE_VEHICLE_TYPE value other than No, including an unset one, makes a
            ' vehicle type mandatory.
            If _typManifestDefaults.GetValue_DefaultValue("REQUIRE_VEHICLE_TYPE") <> clsYesNoVar.No(typConnection) Then
                If typManifest.VehicleTypeID = 0 Then
                    typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_138", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If

            If IsExist_TrackingStatus_Proposed(typManifest.ID, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_15", MsgBoxStyle.Exclamation, sCurrentStatus)
                Return False
            End If
            Dim sConsignFreightThresholdMTV As String = ""
            If Not clsPreDeliveryConfirmation.ValidatePrePickupDelivConfirmation(typManifest.ID, sConsignFreightThresholdMTV, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_105", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, sConsignFreightThresholdMTV)
                Return False
            End If

            ' Partial save records only prompt the user, with No as the default button. Answering
            ' Yes lets the change go on.
            If clsManifestQueue.DoesPartialSaveRecordsExist(typManifest.ID, e_ManifestStatus.ManifestInTransit, typConnection) Then
                If typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_108", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                    Return False
                End If
            End If

            ' Fleet is required when ALWAYS_REQUIRE_FLEET is Yes, or when the manifest has no
            ' subcontractor. A manifest with a subcontractor and no fleet passes unless fleet is
            ' always required.
            If (_typManifestDefaults.GetValue_DefaultValue("ALWAYS_REQUIRE_FLEET") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)) AndAlso
                Not HaveFleet(typManifest, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_97", MsgBoxStyle.Exclamation, sCurrentStatus)
                Return False
            Else
                If typManifest.SubcontractorID = Nothing Then
                    If Not HaveFleet(typManifest, typConnection) Then
                        typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_32", MsgBoxStyle.Exclamation, sCurrentStatus)
                        Return False
                    End If
                End If
            End If

            ' Every attached fleet record must be Available before the manifest can go on the
            ' road.
            If Not CheckFleetAvailability(typManifest, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_33", MsgBoxStyle.Exclamation, clsParamVar.GetValue(typConnection, "MANIFEST_STATUS",
                                                                ReturnTypes.NumField1, e_ManifestStatus.ManifestInTransit, ReturnTypes.Description,
                                                                False,
                                                                False))
                Return False
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the in-memory fleet list first and asks the database only when that list is empty, so
    ''' fleet that was saved but not loaded still counts. A query error or an exception gives False.
    ''' </summary>
    Private Shared Function HaveFleet(typManifest As cls_TMS_Manifest, typConnection As IConnectionVars) As Boolean
        Dim datRecords As DataSet
        Dim sSQL As String

        Try

            If typManifest.ManifestFleet.Count > 0 Then
                Return True
            End If

            sSQL = String.Format(" SELECT TOP 1 ID FROM TMS_ManifestFleet WHERE ManifestID = {0}", typManifest.ID)
            datRecords = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(datRecords)
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case Else
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fails if any attached fleet record has a status other than Available. The
    ''' IGNORE_FLEET_AVAILABILITY preference set to Yes skips the check, and a manifest with no
    ''' fleet passes. Query errors and exceptions give False.
    ''' </summary>
    Private Shared Function CheckFleetAvailability(typManifest As cls_TMS_Manifest, typConnection As IConnectionVars) As Boolean
        Dim datRecords As DataSet
        Dim sSQL As String = ""

        Try
            If clsClientPreferences.GetClientPrefDefaultID("IGNORE_FLEET_AVAILABILITY", typConnection) = clsYesNoVar.Yes(typConnection) Then
                Return True
            End If

            sSQL = "SELECT TOP 1 Fleet.FleetNo FROM TMS_ManifestFleet "
            sSQL &= " INNER JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID "
            sSQL &= String.Format(" WHERE TMS_ManifestFleet.ManifestID = {0}", typManifest.ID)
            sSQL &= String.Format(" AND FleetStatusID <> {0}", clsParamVar.GetID(typConnection, "VEHICLE_STATUS", eFleetStatus.Available, ReturnTypes.NumField1))

            datRecords = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(datRecords)
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return False
                Case Else
                    Return True
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches the manifest and any manifest whose ParentID points to it for a Proposed line. An
    ''' error or exception returns True, so a failed lookup blocks the change instead of letting it
    ''' through.
    ''' </summary>
    Private Shared Function IsExist_TrackingStatus_Proposed(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim datLines As DataSet
        Dim sSQL As String
        Dim bShowDirectAsTwoRecords As Boolean

        Try
            ' This reads SHOW_DIRECT_AS_TWO_RECORDS from client preferences, while
            ' SetManifestToInTransit reads the same key from the consignment defaults.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_DIRECT_AS_TWO_RECORDS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                bShowDirectAsTwoRecords = True
            End If

            sSQL = "SELECT TOP 1 TMS_ManifestLine.ID FROM TMS_ManifestLine "
            If bShowDirectAsTwoRecords Then
                sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID "
            End If
            sSQL &= String.Format(" WHERE ManifestID IN(SELECT ID FROM TMS_Manifest WHERE ID = {0} OR ParentID = {1})", lManifestID, lManifestID)
            sSQL &= String.Format(" AND LineStatusID = {0}", clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.Proposed), ReturnTypes.NumField1, False))
            If bShowDirectAsTwoRecords Then
                ' With the setting on, Proposed lines of direct delivery consignments whose
                ' ManifestType is 3 are left out. The join to TMS_Consignment is added only then,
                ' because only this filter needs it.
                sSQL &= " AND NOT (TMS_Consignment.DirectDeliveryFlag  = 1 AND TMS_ManifestLine.ManifestType = 3)"
            End If

            datLines = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(datLines)
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case Else
                    Return False
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try
    End Function

#End Region 'Manifest Status Updates

End Class
