' Pushes a manifest's dates onto its consignments and customer orders, and works through pending
' PDA manifest queue rows. UpdateDocumentDeliveryDates reads the manifest lines joined to customer
' orders and keeps one target date per consignment and per customer order. It drops any record
' whose lock check does not come back False, then runs the gathered UPDATE statements as one
' batch, opening and committing its own transaction unless the caller already holds one.
' ProcessPDA_ManifestQueue reads unprocessed queue rows oldest first, switches the shared
' handler's UserID to each row's user, and dispatches on UpdateType. It then runs follow-up steps
' gated by one bContinue flag and finally deletes the row, marks it processed, or stores its last
' error. StartProcessPDA_ManifestQueue runs the processor, then closes and disposes the
' connection, and raises ProcessingComplete from its Finally block.
Imports DBConnector
Imports CommonLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Connections
Imports LANTAVIA.Enums
Imports LANTAVIA.InterfacesWin


Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

#Region "Member variables"

#End Region

#Region "Static Functions"

    ''' <summary>
    ''' Returns True without touching the database when there is nothing to do or every candidate is
    ''' locked, returns the transaction outcome when statements were built, and returns False after
    ''' reporting any exception.
    ''' </summary>
    Public Shared Function UpdateDocumentDeliveryDates(ByVal typManifest As LANTAVIA.Entities.cls_TMS_Manifest, ByVal typConnection As IConnectionVars, ByVal bWithinTxn As Boolean, Optional ByVal bFromServer As Boolean = False) As Boolean
        Dim strSQL As String
        Dim objDR As DataRow
        Dim dtblPreDelivery As New DataTable
        Try
            ' An ID of 0 or a cleared _UpdateDocumentDeliveryDates flag short-circuits with
            ' success, so callers cannot tell "skipped" from "updated".
            If typManifest.ID = 0 OrElse typManifest._UpdateDocumentDeliveryDates = False Then Return True
            ' A manifest whose StatusID equals the MANIFEST_STATUS value returned by this lookup
            ' is left alone and also reports success.
            If typManifest.StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", -1, ReturnTypes.NumField1, False) Then
                Return True
            Else
                ' strSQL collects one update statement per consignment or customer order,
                ' separated by newlines, and is sent as a single batch further down.
                strSQL = String.Empty
                ' Each returned row carries ConsignmentID, ConsignmentDeliveryDate,
                ' CustomerOrderID and CustomerOrderDeliveryDate, which the loop below reads.
                dtblPreDelivery = clsManifestLine.GetManifestLinesJoinCustOrders("ManifestID = " & typManifest.ID, typConnection)

                'get record type ids
                Dim lRECORD_LOCK_TYPE_CONSIGNMENT As Long = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.RecordLock, 1, SearchParam_SortByTypes.Value) 'consignment
                ' These lock type IDs are passed to clsRecordLock.CheckLock to select which kind
                ' of record is checked in each of the two lock loops.
                Dim lRECORD_LOCK_TYPE_CUSTOMERORDERS As Long = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.RecordLock, 33, SearchParam_SortByTypes.Value) 'Customer Order

                ' CheckLock fills these by reference, and the same two variables are reused for
                ' every check in both loops.
                Dim strMessage As String = ""
                Dim strMessageNum As String = ""

                'create dictionaries to store pre delivery confirmation ids and delivery date
                Dim dicPreDelivery As New Dictionary(Of Long, Date)
                ' Keying by ID means a consignment or order that appears on several manifest lines
                ' gets only one update, taken from the first row that qualifies.
                Dim dicCustomerOrders As New Dictionary(Of Long, Date)

                'get default values
                If _typConsignmentDefaults Is Nothing Then _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
                ' The defaults live in shared fields and are built only when still Nothing, so
                ' later calls reuse the first objects created, whatever connection they are given.
                If _typManifestDefaults Is Nothing Then _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")

                'get client preference value
                Dim iDefaultDays As Integer = CInt(_typManifestDefaults.GetValue_DefaultValue("NUM_DAYS_BEFORE_AUTO_MANIFEST"))

                ' Rows are changed in place, so a date chosen in the consignment block is what the
                ' customer-order block reads from the same row.
                For Each objDR In dtblPreDelivery.Rows

                    'include home deliveries in the update consignment delivery date when Depot Update is enabled
                    If objDR("ConsignmentID") > 0 Then
                        ' When USE_ACTUAL_PICKUP_DELIVERY_DATES matches the Yes ID, the
                        ' consignment's own date is kept, or the current time is used if it has
                        ' none. Otherwise the date is pulled into the manifest's estimated window.
                        If Not dicPreDelivery.Keys.Contains(objDR("ConsignmentID")) Then
                            If _typConsignmentDefaults.GetValue_DefaultValue("USE_ACTUAL_PICKUP_DELIVERY_DATES") = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                                If Not IsDBNull(objDR("ConsignmentDeliveryDate")) Then
                                    ' An existing date is still added, so it is written back even
                                    ' though it does not change.
                                    dicPreDelivery.Add(objDR("ConsignmentID"), objDR("ConsignmentDeliveryDate"))
                                Else
                                    Dim dtNow As Date = Now
                                    dicPreDelivery.Add(objDR("ConsignmentID"), dtNow)
                                    ' Writing dtNow into the row lets the customer-order check
                                    ' below compare against the new date instead of DBNull.
                                    objDR("ConsignmentDeliveryDate") = dtNow
                                End If
                            Else
                                If Not IsDBNull(objDR("ConsignmentDeliveryDate")) Then
                                    ' Example: a window from the 3rd to the 5th with a delivery on
                                    ' the 4th adds nothing and sends no update. A delivery on the
                                    ' 7th is added with the 3rd, and the row is changed to match.
                                    If Not (CDate(typManifest.EstStartDateTime).Date <= objDR("ConsignmentDeliveryDate") And CDate(typManifest.EstFinishDateTime).Date >= objDR("ConsignmentDeliveryDate")) Then
                                        dicPreDelivery.Add(objDR("ConsignmentID"), CDate(typManifest.EstStartDateTime).Date)
                                        objDR("ConsignmentDeliveryDate") = CDate(typManifest.EstStartDateTime).Date
                                    End If
                                Else
                                    ' A consignment with no delivery date always takes the
                                    ' manifest's estimated start date, truncated to midnight.
                                    dicPreDelivery.Add(objDR("ConsignmentID"), CDate(typManifest.EstStartDateTime).Date)
                                    objDR("ConsignmentDeliveryDate") = CDate(typManifest.EstStartDateTime).Date
                                End If
                            End If
                        End If
                    End If

                    'customer orders
                    If objDR("CustomerOrderID") > 0 Then
                        ' An order is queued only when it has no date or its date differs from the
                        ' row's consignment date, and it is then given that consignment date.
                        If Not dicCustomerOrders.Keys.Contains(objDR("CustomerOrderID")) Then
                            If Not IsDBNull(objDR("CustomerOrderDeliveryDate")) Then
                                If Not objDR("CustomerOrderDeliveryDate") = objDR("ConsignmentDeliveryDate") Then
                                    dicCustomerOrders.Add(objDR("CustomerOrderID"), objDR("ConsignmentDeliveryDate"))
                                End If
                            Else
                                dicCustomerOrders.Add(objDR("CustomerOrderID"), objDR("ConsignmentDeliveryDate"))
                            End If
                        End If
                    End If

                Next

                ' The lock timeout is read only for server calls and stays 0 otherwise. It is
                ' passed unchanged to every CheckLock call.
                Dim lServerMinutesToLock As Long = 0
                If bFromServer Then
                    lServerMinutesToLock = clsClientPreferences.GetClientPrefDefaultID("MINUTES_TO_UNLOCK_CONSIGNMENT_BY_SERVER", typConnection)
                End If

                'check consignment record lock
                For Each kvpPredelivery As KeyValuePair(Of Long, Date) In dicPreDelivery
                    ' Only a False result lets the update go ahead. True or Error shows message
                    ' clsTMS_Manifest_2 and skips just this consignment, so the others are still
                    ' updated.
                    Dim iStatus As TrueFalseErrorType = clsRecordLock.CheckLock(lRECORD_LOCK_TYPE_CONSIGNMENT, kvpPredelivery.Key, True, typConnection, strMessage, strMessageNum, lServerMinutesToLock)

                    If iStatus <> TrueFalseErrorType.False Then
                        typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_2", MsgBoxStyle.Exclamation, New String() {strMessageNum, strMessage})
                        Continue For
                    End If

                    ' Each statement comes from clsConsignment, and the date is the one settled in
                    ' the row loop.
                    strSQL &= clsConsignment.GetSQL_Update_DeliveryDate(kvpPredelivery.Key, kvpPredelivery.Value, typConnection) & vbNewLine

                Next

                'check customer order record lock
                For Each kvpCustomerOrders As KeyValuePair(Of Long, Date) In dicCustomerOrders
                    ' Same lock rule as for consignments; a locked order shows clsTMS_Manifest_3
                    ' and is skipped.
                    Dim iStatus As TrueFalseErrorType = clsRecordLock.CheckLock(lRECORD_LOCK_TYPE_CUSTOMERORDERS, kvpCustomerOrders.Key, True, typConnection, strMessage, strMessageNum, lServerMinutesToLock)

                    If iStatus <> TrueFalseErrorType.False Then
                        typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_3", MsgBoxStyle.Exclamation, New String() {strMessageNum, strMessage})
                        Continue For
                    End If

                    ' The customer order update SQL is built by clsPreDeliveryConfirmation from
                    ' the order ID and the consignment date chosen above.
                    strSQL &= clsPreDeliveryConfirmation.GetSQL_Update_DeliveryDate(kvpCustomerOrders.Key, kvpCustomerOrders.Value, typConnection) & vbNewLine
                Next

                ' An empty batch means no changes or every record locked. Both return True without
                ' opening a transaction.
                If strSQL <> "" Then
                    ' Inside a caller's transaction this method neither begins, commits nor rolls
                    ' back, so the caller owns the outcome.
                    If bWithinTxn Then
                        UpdateDocumentDeliveryDates = True
                    Else
                        'begin txn
                        UpdateDocumentDeliveryDates = typConnection.dbcConnector.BeginTransaction
                    End If

                    'process if transaction successful
                    If UpdateDocumentDeliveryDates Then
                        ' Runs only if the transaction began or was already open. A failure here
                        ' leaves the result False for the rollback block.
                        UpdateDocumentDeliveryDates = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If

                    'commit or rollback txn if not within txn
                    If bWithinTxn = False Then
                        'commit or rollback txn
                        If UpdateDocumentDeliveryDates Then
                            ' A failed commit also turns the result False, which sends it to the
                            ' rollback and error report below.
                            UpdateDocumentDeliveryDates = typConnection.dbcConnector.CommitTransaction
                        End If
                    End If

                    'error encountered
                    If UpdateDocumentDeliveryDates = False And bWithinTxn = False Then
                        ' Rollback and reporting happen only for a transaction this method opened.
                        ' Inside a caller's transaction, the False return is the only signal.
                        typConnection.dbcConnector.RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        typConnection.dbcConnector.ClearErrorException()
                    End If

                Else
                    Return True

                End If

            End If

        Catch ex As Exception
            ' Any exception, including a failed date conversion in the row loop, is reported and
            ' turns into False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        Finally
            ' Runs on every exit, including the early returns near the top, because they sit
            ' inside the Try.
            dtblPreDelivery.Dispose()
        End Try
    End Function

#Region "Auto Manifest Processing Queue"

    ''' <summary>
    ''' Raised by StartProcessPDA_ManifestQueue on every exit path, so listeners learn when a run
    ''' has ended even if it failed.
    ''' </summary>
    Public Event ProcessingComplete As EventHandler

    ''' <summary>Function is ONLY used by Auto-Manifester on the Router to activate ProcessPDA_ManifestQueue</summary>
    Public Sub StartProcessPDA_ManifestQueue(ByVal typConnection As IConnectionVars)
        Try
            ' The whole queue is processed before the connection is touched, so nothing may use
            ' typConnection after this method returns.
            ProcessPDA_ManifestQueue(typConnection)
            ' The connection is closed and disposed here, so a caller cannot reuse the same
            ' connection object for a second run.
            If typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                ' Without a connector, the problem goes to the Windows Application event log under
                ' the LANTAVIA source, which is created first if it does not exist.
                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    ' Create the source, if it does not already exist.
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If

                Dim eventLogInstance As EventLog = New EventLog("Application", ".", "LANTAVIA")
                eventLogInstance.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod().Name & vbNewLine & My.Application.Info.DirectoryPath & vbNewLine & " Connection was already disposed", EventLogEntryType.Error)
            End If
        Catch ex As Exception
            ' The event log is the fallback when there is no handler to report through. The
            ' message says whether the connection itself was Nothing and includes the full
            ' exception text.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim strMsg As String = ""
                strMsg = System.Reflection.MethodBase.GetCurrentMethod().Name & vbNewLine & My.Application.Info.DirectoryPath & vbNewLine & " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    strMsg &= " is not nothing "
                Else
                    strMsg &= " is nothing "
                End If
                strMsg &= $", error received is: {Environment.NewLine}{ex.ToString}"
                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    ' Create the source, if it does not already exist.
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If

                Dim eventLogInstance As EventLog = New EventLog("Application", ".", "LANTAVIA")
                eventLogInstance.WriteEntry(strMsg, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If
        Finally
            ' Raised from Finally so ProcessingComplete fires after success, after a handled
            ' error, and after a failed report alike.
            RaiseEvent ProcessingComplete(Me, New EventArgs())
        End Try
    End Sub

    ''' <summary>
    ''' Links scan log rows of one queue entry to an item line by matching barcode, touching only
    ''' rows with CNItemLineID 0, a non-empty barcode and a scan date within the last month.
    ''' </summary>
    Private Shared Function UpdateBarcodeScanLogCNItemIDs(ByVal typConnection As IConnectionVars, ByVal lManifestQueueID As Long) As Boolean
        Try
            Dim strSQL As String = "UPDATE Barcodescanlog SET CNItemLineID = Lines.CNItemLineID "
            strSQL &= " FROM BarcodeScanLog "
            strSQL &= " INNER JOIN ( "
            ' When several TMS_CNItemLine rows share a barcode, TOP 1 with no ORDER BY takes
            ' whichever row the server returns first.
            strSQL &= " 	select BarcodeScanLog.ID, (SELECT TOP 1 ID FROM TMS_CNItemLine WHERE Barcode = BarcodeScanLog.Barcode) AS CNItemLineID "
            strSQL &= " 	FROM BarcodeScanLog  "
            strSQL &= " 	WHERE BarcodeScanLog.CNItemLineID = 0  "
            strSQL &= " 	AND BarcodeScanLog.ScanDate >= DATEADD(month,-1,GETDATE())  "
            ' The queue ID is a Long concatenated into the text, so only a number can reach the
            ' statement here.
            strSQL &= " 	AND BarcodeScanLog.ManifestQueueID =  " & lManifestQueueID
            strSQL &= "   AND BarcodeScanLog.Barcode <> '' "
            strSQL &= " ) AS Lines ON Lines.ID = BarcodeScanLog.ID "
            ' Scans with no matching barcode give NULL and are filtered out, so their CNItemLineID
            ' stays 0.
            strSQL &= "  WHERE Lines.CNItemLineID IS NOT NULL "

            ' The caller uses this result as bContinue, so a failed update stops the row from
            ' being deleted or marked processed.
            Return typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>Function processes PDA_ManifestQueue entries created by creation of manifests using a PDA.  To be tied to a scheduled event in IA so that manifests are processed on a regular basis</summary>
    Public Shared Sub ProcessPDA_ManifestQueue(ByVal typConnection As IConnectionVars)
        ' Exceptions are reported once in the Catch below, which also ends the run for all
        ' remaining rows.
        Try
            Dim strSQL As String = ""
            Dim dsetDataSet As DataSet
            ' bContinue gates every step for the current row and is set back to True at the end of
            ' each pass.
            Dim bContinue As Boolean = True
            Dim iUserID As Long

            'cache details about the router
            iUserID = typConnection.chlHandler.UserID

            ''get a list of requests which need to be processed, excluding any that need to reach the server
            strSQL = "SELECT * FROM PDA_ManifestQueue WHERE Processed = 0 AND (WhenQueued IS NULL OR DATEDIFF(SECOND, WhenQueued, GETDATE()) > 0) order by WhenQueued ASC"

            dsetDataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty is three-valued: Error is reported, True means the queue is empty,
            ' and anything else is processed.
            Dim iDatasetStatus As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsetDataSet)
            If iDatasetStatus = TrueFalseErrorType.Error Then
                'if error encountered with the select proc then throw an error msg

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Returning here is safe for UserID, because it has not been changed yet.
                Return

            ElseIf iDatasetStatus = TrueFalseErrorType.True Then
                'nothing to process
                Return

            Else
                'pass each record to appropriate function based on what needs to be processed
                For Each objDR As DataRow In dsetDataSet.Tables(0).Rows
                    ' When set, a successful row is kept with Processed = 1 instead of being
                    ' deleted.
                    Dim bConfirmUnsavedBarcodes As Boolean = False

                    ' Downstream calls read the shared handler's UserID, so each row runs as the
                    ' user who queued it. The cached router ID is put back after the loop.
                    typConnection.chlHandler.UserID = objDR.Item("UserID") 'set to the ID of the user who queued the manifest

                    'when draft consignments are included, confirm the draft barcodes for these queue types first
                    If (objDR.Item("UpdateType") = e_ManifestQueueAction.ReturnConsForInvestigation OrElse
                            objDR.Item("UpdateType") = e_ManifestQueueAction.OffloadConsFromManifest OrElse
                            objDR.Item("UpdateType") = e_ManifestQueueAction.AddConsToManifest OrElse
                            objDR.Item("UpdateType") = e_ManifestQueueAction.RejectConsFromManifest) And
                        clsClientPreferences.GetClientPrefYesNo("INCLUDE_DRAFT_CONSIGNMENTS", typConnection, YesNoType.No) = YesNoType.Yes Then
                        ' A failure here skips the dispatch below and goes straight to the
                        ' LastError handling.
                        bContinue = ConfirmDraftBarcodes(typConnection, objDR)
                    End If

                    'process record if processing of previous step was successful
                    If bContinue Then
                        ' OffloadConsFromManifest and ReturnConsForInvestigation have no branch
                        ' here, so they go straight to the follow-up steps with bContinue
                        ' unchanged.
                        If objDR.Item("UpdateType") = e_ManifestQueueAction.IntransitToDestination Then
                            bContinue = ProcessManifestInTransitRequest(typConnection, objDR, False)
                        ElseIf objDR.Item("UpdateType") = e_ManifestQueueAction.ArrivedAtDestination Then
                            bContinue = ProcessManifestArrivedRequest(typConnection, objDR)

                        ElseIf objDR.Item("UpdateType") = e_ManifestQueueAction.AddConsToManifest Then
                            bContinue = UpdateManifestQueueForUnsavedBarcodes(typConnection, objDR.Item("ManifestID"), objDR.Item("UpdateType"), 0)
                            ' bContinue keeps only this call's result; the return value of the
                            ' unsaved barcode update just above is replaced.
                            bContinue = ProcessScanOntoManifestRequest(typConnection, objDR, False)
                            'part loaded
                        ElseIf objDR.Item("UpdateType") = e_ManifestQueueAction.ScannedIntoWarehouse Then
                            bContinue = UpdateManifestQueueForUnsavedBarcodes(typConnection, objDR.Item("ManifestID"), objDR.Item("UpdateType"), 0)
                            ' As with AddConsToManifest, only the depot request's result decides
                            ' whether the row continues.
                            bContinue = ProcessScanIntoDepotRequest(typConnection, objDR)
                        ElseIf objDR.Item("UpdateType") = e_ManifestQueueAction.RejectConsFromManifest Then
                            bContinue = UpdateManifestQueueForUnsavedBarcodes(typConnection, objDR.Item("ManifestID"), objDR.Item("UpdateType"), 0)
                            ' Without PROCESS_PART_SAVED_MANIFESTS the reject stays queued. No
                            ' LastError is written for this type, so it is simply read again on
                            ' the next run.
                            If clsClientPreferences.GetClientPrefYesNo("PROCESS_PART_SAVED_MANIFESTS", typConnection, YesNoType.No) = YesNoType.Yes Then
                                bConfirmUnsavedBarcodes = True
                                bContinue = ProcessScanOntoManifestRequest(typConnection, objDR, bConfirmUnsavedBarcodes)
                            Else
                                bContinue = False
                            End If
                        ElseIf objDR.Item("UpdateType") = e_ManifestQueueAction.AcceptConsAfterTransfer Then
                            ' No work is done for this type here. With the preference it goes on
                            ' to barcode linking and is marked processed; otherwise it stays
                            ' queued untouched.
                            If clsClientPreferences.GetClientPrefYesNo("PROCESS_PART_SAVED_MANIFESTS", typConnection, YesNoType.No) = YesNoType.Yes Then
                                bConfirmUnsavedBarcodes = True
                                bContinue = True
                            Else
                                bContinue = False
                            End If
                        ElseIf objDR.Item("UpdateType") = e_ManifestQueueAction.DeconstructForTransit Then
                            'don't try processing the delete if it's already been deleted itself
                            bContinue = False
                        ElseIf objDR.Item("UpdateType") = e_ManifestQueueAction.DeliveredToConsignee Or objDR.Item("UpdateType") = e_ManifestQueueAction.ReturnToSender Then
                            'skip here because we want to mark them as processed manually... we won't get that opportunity later on
                            bConfirmUnsavedBarcodes = True

                        ElseIf objDR.Item("UpdateType") = e_ManifestQueueAction.AddTransportPackageToManifest Then
                            ' Transport package types pass ManifestID 0 and the row's
                            ' TransportPackageID to the unsaved barcode update.
                            bContinue = UpdateManifestQueueForUnsavedBarcodes(typConnection, 0, objDR.Item("UpdateType"), objDR.Item("TransportPackageID"))
                            bContinue = clsTransportPackage.ProcessTransportPackagesScanningRequest(typConnection, objDR)
                        ElseIf objDR.Item("UpdateType") = e_ManifestQueueAction.DeconstructTransportPackage Then
                            bContinue = UpdateManifestQueueForUnsavedBarcodes(typConnection, 0, objDR.Item("UpdateType"), objDR.Item("TransportPackageID"))
                            ' The deconstruct result alone decides the outcome. Because this type
                            ' is not in the barcode-link list and sets no flag, a success deletes
                            ' the row.
                            bContinue = clsTransportPackage.DeconstructTransportPackage(objDR.Item("TransportPackageID"), typConnection, ePackageAuditSource.PDA, True, 0)
                        End If

                    End If

                    If bContinue Then
                        'check for depot NOT to be updated if flagged to do so, update the BarcodeScanLog with the CNItemID 
                        If objDR.Item("UpdateType") = LANTAVIA.Enums.e_ManifestQueueAction.ScannedIntoWarehouse Then
                            ' ScannedIntoWarehouse always runs the depot check. The four types in
                            ' the next branch run it only when UPDATE_DEPOT_FROM_SCAN is Yes.
                            bContinue = CheckForUpdateDepot(objDR.Item("ID"), typConnection, objDR.Item("UpdateType"))
                        ElseIf (objDR.Item("UpdateType") = LANTAVIA.Enums.e_ManifestQueueAction.ReturnToSender Or objDR.Item("UpdateType") = LANTAVIA.Enums.e_ManifestQueueAction.OffloadConsFromManifest Or objDR.Item("UpdateType") = LANTAVIA.Enums.e_ManifestQueueAction.ReturnConsForInvestigation Or objDR.Item("UpdateType") = LANTAVIA.Enums.e_ManifestQueueAction.DeliveredToConsignee) AndAlso
                            clsClientPreferences.GetClientPrefYesNo("UPDATE_DEPOT_FROM_SCAN", typConnection, YesNoType.No) = YesNoType.Yes Then

                            bContinue = CheckForUpdateDepot(objDR.Item("ID"), typConnection, objDR.Item("UpdateType"))

                        End If
                    End If

                    If bContinue Then
                        ' A reject reaches this point only when the preference set
                        ' bConfirmUnsavedBarcodes, so the extra test matches the dispatch above.
                        If (objDR.Item("UpdateType") = LANTAVIA.Enums.e_ManifestQueueAction.ScannedIntoWarehouse Or objDR.Item("UpdateType") = e_ManifestQueueAction.AcceptConsAfterTransfer Or (bConfirmUnsavedBarcodes AndAlso objDR.Item("UpdateType") = e_ManifestQueueAction.RejectConsFromManifest) Or objDR.Item("UpdateType") = e_ManifestQueueAction.AddConsToManifest Or objDR.Item("UpdateType") = e_ManifestQueueAction.OffloadConsFromManifest Or objDR.Item("UpdateType") = e_ManifestQueueAction.ReturnToSender Or objDR.Item("UpdateType") = e_ManifestQueueAction.ReturnConsForInvestigation Or objDR.Item("UpdateType") = e_ManifestQueueAction.DeliveredToConsignee Or objDR.Item("UpdateType") = e_ManifestQueueAction.AddTransportPackageToManifest) Then
                            bContinue = UpdateBarcodeScanLogCNItemIDs(typConnection, objDR.Item("ID"))
                        End If
                    End If

                    ' Offloads alone may send the audit email, and having
                    ' EMAIL_CONSIGNMENT_AUDITLOG switched off counts as success.
                    If bContinue AndAlso objDR("UpdateType") = e_ManifestQueueAction.OffloadConsFromManifest Then
                        'the offloaded email currently is an automatic email so there are times where we do not need to email the consignment audit log
                        If clsClientPreferences.GetClientPrefYesNo("EMAIL_CONSIGNMENT_AUDITLOG", typConnection, YesNoType.No) = YesNoType.Yes Then
                            bContinue = EmailConsignmentAuditLog(objDR.Item("ID"), typConnection)
                        Else
                            bContinue = True
                        End If
                    End If

                    ' A step that leaves a transaction open fails the row: its work is rolled back
                    ' and the report names the queue ID and UpdateType.
                    If typConnection.dbcConnector.IsInTransaction Then
                        bContinue = False
                        typConnection.dbcConnector.RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Transaction not committed for ManfestQueue Entry ID: " & objDR.Item("ID") & ", UpdateType: " & objDR.Item("UpdateType")), MsgBoxStyle.Critical)
                    End If

                    If bContinue Then
                        ' The flag is set for Delivered, ReturnToSender, and Reject or Accept
                        ' under the preference. Those rows stay with Processed = 1 so the select
                        ' skips them, and every other success is deleted.
                        If bConfirmUnsavedBarcodes Then
                            strSQL = "UPDATE PDA_ManifestQueue SET Processed = 1 WHERE ID = " & objDR.Item("ID")
                            typConnection.dbcConnector.ExecSQL(strSQL)
                        Else
                            strSQL = "DELETE FROM PDA_ManifestQueue WHERE ID = " & objDR.Item("ID")
                            typConnection.dbcConnector.ExecSQL(strSQL)
                        End If
                    Else
                        ' Reject, Accept and DeconstructForTransit can fail by design, so no
                        ' LastError is stored for them. Any failed row keeps Processed = 0 and is
                        ' read again on the next run.
                        If objDR("UpdateType") <> e_ManifestQueueAction.RejectConsFromManifest AndAlso objDR("UpdateType") <> e_ManifestQueueAction.AcceptConsAfterTransfer AndAlso objDR("UpdateType") <> e_ManifestQueueAction.DeconstructForTransit Then
                            Dim strLastError As String = typConnection.chlHandler.GetMessageHistory
                            If Not String.IsNullOrEmpty(strLastError) Then
                                ' The handler's message history is escaped with Str2SQL before
                                ' being stored, and an empty history writes nothing.
                                strSQL = String.Format("UPDATE PDA_ManifestQueue SET LastError = {0} WHERE ID = {1}", typConnection.dbcConnector.Str2SQL(strLastError), objDR("ID"))
                                typConnection.dbcConnector.ExecSQL(strSQL)
                            End If
                        End If

                    End If

                    'reset bContinue before processing next record
                    bContinue = True

                Next

            End If

            ' Puts back the router's own UserID, which each queue row replaced during the loop.
            typConnection.chlHandler.UserID = iUserID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region


#End Region

End Class
