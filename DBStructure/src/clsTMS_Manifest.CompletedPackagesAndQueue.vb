' Undoes completed manifest work for transport packages, reads manifest consignment cost rows for
' analysis, processes queued barcode scans that move consignments between depots, and raises a
' next-job SMS after a pickup or delivery. Every method works through the connection object's
' dbcConnector for SQL and its chlHandler for error reporting. A NotSet dataset result or an
' exception becomes an Err_Handler call. RemovePackagesFromCompletedManifest runs one database
' transaction per package, while the scan processing issues its statements one at a time through
' ExecSQL. GetDataAnalysisManifests uses GetSQL_GetDataAnalysisManifests when no start date filter
' applies, and the scan processing creates the shared _typConsignmentDefaults on first need and
' then reuses it.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports LANTAVIA
Imports LANTAVIA.BusinessLogic
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Business
Imports LANTAVIA.BusinessLogic.Code.BatchConsignments
Imports DBStructure.clsParamVar

Partial Public Class clsTMS_Manifest
    Implements iGetDetails

    ''' <summary>
    ''' Takes a dictionary keyed by transport package ID whose value is the manifest line ID that
    ''' package sits on. For each package it opens a transaction, stamps the owning manifest as
    ''' updated and appends the SQL from GetSQL_RemoveCompletedTrackingFromManifest for that one
    ''' line. It then resets each consignment's physical status and deletes its depot planning rows.
    ''' Each package commits on its own, so a failure on a later package rolls back only that
    ''' package and leaves earlier ones committed. An empty dictionary returns False because
    ''' bHasWorked is never set.
    ''' </summary>
    Public Shared Function RemovePackagesFromCompletedManifest(dicPackages As Dictionary(Of Long, Long), typConnection As IConnectionVars, typTrackingParams As clsTrackingParams) As Boolean
        Try
            Dim typPackage As cls_TMS_TransportPackage
            Dim typLine As cls_TMS_TransportPackageLine
            Dim strSql As String
            Dim datSet As DataSet
            Const cCRLF = vbCrLf
            Dim bHasWorked As Boolean
            Dim bUndelivered As Boolean
            Dim bCompletedPicked As Boolean
            Dim lstCnItem As New List(Of Long)
            For Each lPackage As Long In dicPackages.Keys
                ' Read before the batch runs so that ManifestType and ManifestID stay available
                ' for the rest of this package.
                Dim typManifestLine = clsManifestLine.GetTMS_ManifestLine(dicPackages(lPackage), typConnection)
                bUndelivered = False
                ' Outbound manifests mark the package as undelivered. Its consignments are then
                ' sent back to Entered, and their depot planning rows are deleted without
                ' filtering by the manifest's destination depot.
                If typManifestLine.ManifestType = e_ManifestType.Outbound Then
                    bUndelivered = True
                End If
                typPackage = clsTransportPackage.GetTMS_TransportPackage(lPackage, typConnection, False)
                ' The ORDER BY ConsignmentID lets the loop below find the last line of each
                ' consignment by comparing it with the next line. Without it, one consignment
                ' could be split into several groups and handled more than once.
                typPackage.TransportPackageLines = clsTransportPackageLine.GetTMS_TransportPackageLineList($"WHERE TransportPackageID = {lPackage} ORDER BY ConsignmentID, CNItemLineID", typConnection)
                If Not typConnection.dbcConnector.BeginTransaction Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                End If
                ' The UPDATE ... FROM joined to the distinct ManifestID of this manifest line
                ' stamps only the manifest that owns the line, using the handler's UserID.
                strSql = $" Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = {typConnection.chlHandler.UserID}"
                strSql &= " FROM TMS_Manifest " & vbCrLf
                strSql &= " INNER JOIN ( Select DISTINCT ManifestID FROM TMS_ManifestLine WHERE ID =" & dicPackages(lPackage) & vbCrLf
                strSql &= ") AS MFL ON MFL.ManifestID = TMS_Manifest.ID" & vbCrLf

                ' The removal SQL is appended to the same batch, so the manifest stamp and the
                ' tracking removal succeed or fail together in one ExecTransaction call.
                strSql &= GetSQL_RemoveCompletedTrackingFromManifest(New List(Of Long)(New Long() {dicPackages(lPackage)}), typConnection)
                bHasWorked = typConnection.dbcConnector.ExecTransaction(strSql)
                If bHasWorked Then


                    ' Lines of one consignment are handled as a group: item line IDs are gathered
                    ' into lstCnItem, and the status and planning work runs once, at the group's
                    ' last line. Example: lines with ConsignmentIDs 5, 5, 9 end groups at index 1
                    ' and index 2.
                    For i = 0 To typPackage.TransportPackageLines.Count - 1
                        typLine = typPackage.TransportPackageLines(i)
                        ' Only positive item line IDs are gathered, so lines without an item line
                        ' never appear in the IN list.
                        If typLine.CNItemLineID > 0 Then
                            lstCnItem.Add(typLine.CNItemLineID)
                        End If


                        ' The first test stops the i + 1 lookup from running past the end of the
                        ' list.
                        If i = typPackage.TransportPackageLines.Count - 1 OrElse typLine.ConsignmentID <> typPackage.TransportPackageLines(i + 1).ConsignmentID Then
                            bCompletedPicked = False
                            strSql = "SELECT PhysicalStatusID FROM TMS_Consignment WHERE ID = " & typLine.ConsignmentID
                            datSet = typConnection.dbcConnector.GetDataSet(strSql)
                            ' An empty result leaves bCompletedPicked False, so no Available reset
                            ' happens for that consignment.
                            Select Case typConnection.dbcConnector.DatasetIsEmpty(datSet)
                                Case LANTAVIA.Enums.TrueFalseErrorType.NotSet
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                                    Return False

                                Case LANTAVIA.Enums.TrueFalseErrorType.False

                                    ' GetEnum maps the stored parameter ID back to an
                                    ' eConsignOperStatus value through the CONSIGN_OPER_STATUS
                                    ' parameter's NumField1, so the check compares enum values
                                    ' rather than database IDs.
                                    Dim eCnStatus = GetEnum(typConnection, "CONSIGN_OPER_STATUS", datSet.Tables(0).Rows(0).Item("PhysicalStatusID"), ReturnTypes.NumField1, False)

                                    Select Case eCnStatus
                                        Case eConsignOperStatus.PickedUp
                                            bCompletedPicked = True

                                    End Select

                            End Select
                            ' A picked-up consignment goes back to Available. GetID does the
                            ' reverse mapping, from enum value to stored parameter ID.
                            If bCompletedPicked Then
                                strSql = "UPDATE TMS_Consignment SET PhysicalStatusID = " & cCRLF
                                strSql &= GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Available, ReturnTypes.NumField1, False) & cCRLF
                                strSql &= " FROM TMS_Consignment WHERE ID = " & typLine.ConsignmentID & cCRLF & vbCrLf
                                If bHasWorked Then bHasWorked = typConnection.dbcConnector.ExecTransaction(strSql)
                            End If

                            ' This runs after the Available reset, so on an outbound manifest a
                            ' picked-up consignment ends as Entered.
                            If bUndelivered Then
                                strSql = "UPDATE TMS_Consignment SET PhysicalStatusID = " & cCRLF
                                strSql &= GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Entered, ReturnTypes.NumField1, False) & cCRLF
                                strSql &= " FROM TMS_Consignment WHERE ID = " & typLine.ConsignmentID & cCRLF & vbCrLf
                                If bHasWorked Then bHasWorked = typConnection.dbcConnector.ExecTransaction(strSql)

                            End If

                            If bUndelivered Then
                                strSql = "DELETE FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & typLine.ConsignmentID
                                If typLine.CNItemLineID > 0 Then
                                    strSql &= " AND CNItemLineID IN(" & String.Join(",", lstCnItem) & ")"
                                End If
                                strSql &= " AND LocationReferenceTypeID = " & GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.Depot, ReturnTypes.NumField1, False)
                                bHasWorked = typConnection.dbcConnector.ExecTransaction(strSql)
                            Else
                                ' The batch above has deleted the manifest line, so its manifest is found by the ID read before it.
                                strSql = "SELECT TMS_Manifest.ToDepotID FROM TMS_Manifest WHERE TMS_Manifest.ID = @ManifestID"
                                ' Reads ToDepotID so the delete below removes only depot planning
                                ' rows located at this manifest's destination depot.
                                datSet = typConnection.dbcConnector.GetDataSet(strSql, "Table", New Hashtable From {{"@ManifestID", typManifestLine.ManifestID}})

                                strSql = "DELETE FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & typLine.ConsignmentID
                                If typLine.CNItemLineID > 0 Then
                                    strSql &= " AND CNItemLineID IN(" & String.Join(",", lstCnItem) & ")"
                                End If
                                strSql &= " AND LocationReferenceTypeID = " & GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.Depot, ReturnTypes.NumField1, False)
                                strSql &= " AND LocationReferenceID = " & datSet.Tables(0).Rows(0).Item("ToDepotID")
                                bHasWorked = typConnection.dbcConnector.ExecTransaction(strSql)
                            End If


                            ' A failed step leaves the remaining consignment groups unprocessed,
                            ' and the check after the loop rolls the package back.
                            If Not bHasWorked Then
                                Exit For
                            End If

                            ' Clearing after each group keeps one consignment's item IDs out of
                            ' the next consignment's IN list.
                            lstCnItem.Clear()
                        End If

                    Next
                End If

                ' The commit runs only after every step worked, and a failed commit is treated
                ' like a failed step.
                If bHasWorked Then bHasWorked = typConnection.dbcConnector.CommitTransaction
                ' A rollback ends the whole method, so packages after this one in the dictionary
                ' are not processed.
                If Not bHasWorked Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                End If
            Next

            Return bHasWorked

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a dictionary keyed by ManifestID whose list holds the cost rows for that manifest, in
    ''' query order. With bFindAllRelatedManifests set and a start date given, rows come from
    ''' GetManifestConsignmentCostUpdatedSince; otherwise the full GetManifestConsignmentCost
    ''' function is used. An empty result gives an empty dictionary. A NotSet result is reported and
    ''' also gives an empty dictionary. An exception is reported and the function returns Nothing.
    ''' </summary>
    Public Shared Function GetDataAnalysisManifests(bFindAllRelatedManifests As Boolean, typConnection As IConnectionVars, Optional dteStartDate As Date = Nothing) As Dictionary(Of Long, List(Of cls_TMS_ManifestConsignmentCost))
        Try
            Dim datSet As DataSet
            Dim typItem As cls_TMS_ManifestConsignmentCost
            Dim dicManifestCostSummary As New Dictionary(Of Long, List(Of cls_TMS_ManifestConsignmentCost))

            ' An omitted dteStartDate is Nothing, which for a VB Date has Year 1, so Year > 1
            ' means a date was passed.
            If bFindAllRelatedManifests And dteStartDate.Year > 1 Then
                datSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM dbo.[GetManifestConsignmentCostUpdatedSince](" & typConnection.dbcConnector.Date2SQL(dteStartDate) & ")")
            Else
                datSet = typConnection.dbcConnector.GetDataSet(GetSQL_GetDataAnalysisManifests(typConnection))
            End If
            Select Case typConnection.dbcConnector.DatasetIsEmpty(datSet)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    For Each row As DataRow In datSet.Tables(0).Rows
                        typItem = New cls_TMS_ManifestConsignmentCost
                        typItem.ID = row.Item("ID")
                        typItem.ConsignmentID = row.Item("ConsignmentID")
                        typItem.ManifestID = row.Item("ManifestID")
                        typItem.Cost = row.Item("Cost")
                        typItem.Override = row.Item("Override")
                        typItem._SubcontractorCost = row.Item("SubcontractorCost")
                        typItem._ConsignmentRevenue = row.Item("ConsignmentRevenue")
                        typItem._ConsignmentChargeWeight = row.Item("ConsignmentChargeWeight")
                        typItem._Valid = row.Item("Valid")
                        typItem._Status = row.Item("Status")
                        typItem._AllItemsManifested = row.Item("AllItemsManifested")
                        typItem._ConsignmentWeight = row.Item("ConsignmentWeight")
                        typItem._ItemsChargeWeight = row.Item("ItemsChargeWeight")
                        typItem._ManifestNumber = row.Item("ManifestNumber").ToString
                        ' The column is checked first, so a result set without
                        ' ConsignmentTotalCosts leaves that field unset instead of throwing.
                        If datSet.Tables(0).Columns.Contains("ConsignmentTotalCosts") Then
                            typItem._ConsignmentTotalCosts = row.Item("ConsignmentTotalCosts")
                        End If
                        ' The first row for a manifest creates its list. Example: rows for
                        ' manifests 3, 3, 8 give two keys, with two items under 3 and one under 8.
                        If Not dicManifestCostSummary.ContainsKey(typItem.ManifestID) Then
                            dicManifestCostSummary.Add(typItem.ManifestID, New List(Of cls_TMS_ManifestConsignmentCost))
                        End If
                        dicManifestCostSummary(typItem.ManifestID).Add(typItem)
                    Next

                Case LANTAVIA.Enums.TrueFalseErrorType.NotSet
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select

            Return dicManifestCostSummary

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the query text for the full cost analysis. If building it throws, the returned text
    ''' instead executes LogCriticalError with this method's name, so running it logs rather than
    ''' reading data.
    ''' </summary>
    Public Shared Function GetSQL_GetDataAnalysisManifests(typConnection As IConnectionVars) As String
        Dim strSql As New Text.StringBuilder("")
        Try
            strSql.AppendLine("select * from [dbo].[GetManifestConsignmentCost]()")

        Catch ex As Exception
            strSql = New Text.StringBuilder($"EXEC LogCriticalError '{System.Reflection.MethodBase.GetCurrentMethod().Name}'")
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return strSql.ToString()

    End Function

#Region "Queue"

    ''' <summary>
    ''' Processes every barcode scan logged against one manifest queue entry. Each scan is resolved
    ''' to a consignment, an item line and planning rows, and those planning rows may be moved to
    ''' the scanning depot. The scan may also reassign the consignment's pickup or delivery depot
    ''' and remove the item from active manifests that leave other depots. Exceptions are reported
    ''' and give False.
    ''' </summary>
    Private Shared Function CheckForUpdateDepot(lManifestQueueID As Long, typConnection As clsConnectionVars, eQueueType As e_ManifestQueueAction) As Boolean
        Try
            Dim datLoadingSet As New DataSet
            Dim strSql As String = clsBarcodeScanLog.GetSQL_BarcodeScanLog(typConnection, "WHERE ManifestQueueID = " & lManifestQueueID)
            Dim datBarcodeScanLogSet = typConnection.dbcConnector.GetDataSet(strSql)
            ' Only NotSet stops the method; an empty scan set skips the loop and returns True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(datBarcodeScanLogSet)
                Case LANTAVIA.Enums.TrueFalseErrorType.NotSet
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
            End Select

            For i = 0 To datBarcodeScanLogSet.Tables(0).Rows.Count - 1
                Dim lConsignmentID As Long = 0
                Dim lCNItemLineID As Long
                Dim lstPickupDeliveryPlanningIDs As New List(Of Long)
                Dim typBSL As cls_BarcodeScanLog = clsBarcodeScanLog.Populate_BarcodeScanLog(datBarcodeScanLogSet, typConnection, i)

                Dim bAddedNewConsignment As Boolean = False

                Dim typDepot = clsTMS_Depot.GetTMS_Depot(typBSL.DepotID, typConnection, True)
                ' Scans at virtual depots are skipped entirely.
                If typDepot.VirtualDepot = YesNoType.Yes Then
                    Continue For
                End If

                ' A scan with no ManifestID is matched by barcode against consignment item lines.
                ' A scan on a manifest is matched through its manifest line in the Else branch.
                If typBSL.ManifestID = 0 Then
                    strSql = "SELECT TMS_Consignment.ID AS ConsignmentID, TMS_CNitemLine.ID AS CNItemLineID, TMS_Consignment.ActualDeliveryDate "
                    strSql &= " FROM TMS_Consignment "
                    strSql &= " INNER JOIN TMS_ConsignmentLine ON TMS_Consignment.ID = TMS_ConsignmentLine.ConsignmentID "
                    strSql &= " INNER JOIN TMS_CNItemLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID "
                    strSql &= " WHERE TMS_CNItemLine.Barcode = " & typConnection.dbcConnector.Str2SQL(typBSL.Barcode)
                    datLoadingSet = typConnection.dbcConnector.GetDataSet(strSql)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(datLoadingSet)
                        Case LANTAVIA.Enums.TrueFalseErrorType.NotSet
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                            Return False
                    End Select
                    ' No item line has this barcode. When the CONSIGNMENT default
                    ' CREATE_CONSIGNMENT_NOTE_SCAN is Yes, the barcode is looked up as a
                    ' consignment number and then as a consignment reference.
                    If datLoadingSet.Tables(0).Rows.Count = 0 Then
                        ' The defaults object is created once and kept in the shared field for
                        ' later scans and later calls.
                        If _typConsignmentDefaults Is Nothing Then _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
                        If (_typConsignmentDefaults.GetValue_DefaultValue("CREATE_CONSIGNMENT_NOTE_SCAN") = clsYesNoVar.Yes(typConnection)) Then bAddedNewConsignment = True

                        If bAddedNewConsignment Then
                            clsCommonFunctions.GetDetail(lConsignmentID, typBSL.Barcode, "", eSearchField.Barcode, "TMS_Consignment", "Consignment_Number", "Consignment_Reference", False, "", typConnection.chlHandler, "")
                            If lConsignmentID = 0 Then
                                clsCommonFunctions.GetDetail(lConsignmentID, typBSL.Barcode, typBSL.Barcode, eSearchField.ConsignmentReference, "TMS_Consignment", "Consignment_Number", "Consignment_Reference", False, "", typConnection.chlHandler, "")
                            End If

                        End If

                        ' A consignment found this way gets barcode records and planning IDs from
                        ' GenerateBarcodeRecordsFromConsignmentScan, and its scan log row is
                        ' deleted. Otherwise the barcode is recorded as unmatched and the scan is
                        ' skipped.
                        If lConsignmentID > 0 And bAddedNewConsignment Then
                            lstPickupDeliveryPlanningIDs = GenerateBarcodeRecordsFromConsignmentScan(lConsignmentID, typBSL, typConnection)
                            typConnection.dbcConnector.ExecSQL(clsBarcodeScanLog.GetSQL_Delete_BarcodeScanLog(typBSL, typConnection))
                        Else
                            clsUnmatchedBarcodes.InsertUnmatchedBarcodes(New cls_UnmatchedBarcodes() With {.Barcode = typBSL.Barcode,
                                                                        .BarcodeScanLogID = typBSL.ID,
                                                                        .ScanWhen = typBSL.ScanDate}, typConnection)
                            Continue For
                        End If

                    Else
                        ' If the barcode matches several item lines, only the first returned row
                        ' is used.
                        lConsignmentID = datLoadingSet.Tables(0).Rows(0).Item("ConsignmentID")
                        lCNItemLineID = datLoadingSet.Tables(0).Rows(0).Item("CNItemLineID")

                        ' A scan dated before the consignment's ActualDeliveryDate is ignored and
                        ' changes no depot or planning data.
                        If Not IsDBNull(datLoadingSet.Tables(0).Rows(0).Item("ActualDeliveryDate")) AndAlso typBSL.ScanDate < datLoadingSet.Tables(0).Rows(0).Item("ActualDeliveryDate") Then
                            Continue For
                        End If

                        ' The current planning record for this barcode at the scanning depot, if
                        ' there is one, is the record moved further down.
                        Dim datCurrentPlanningRow = GetCurrentPlanningRecordDataRow(typBSL.Barcode, typBSL.DepotID, typConnection, False, False)
                        If datCurrentPlanningRow IsNot Nothing Then
                            lstPickupDeliveryPlanningIDs.Add(datCurrentPlanningRow.Item("CurrentPlanningID"))
                        End If
                    End If

                Else
                    ' When no manifest line matches, lConsignmentID stays 0 and no planning ID is
                    ' collected.
                    Dim datManifestLine = GetManifestLineDataRow(typBSL.Barcode, typBSL.ManifestID, typConnection, 0)
                    If datManifestLine IsNot Nothing Then
                        lConsignmentID = datManifestLine.Item("ConsignmentID")
                        lCNItemLineID = datManifestLine.Item("CNItemLineID")
                        lstPickupDeliveryPlanningIDs.Add(datManifestLine.Item("CurrentPlanningID"))
                    End If
                End If

                ' Allocation scans are identified by comparing the scan action with the stored ID
                ' of AllocateBarcodeFromToDepot.
                Dim lAllocateAction As Long = GetID(typConnection, "BARCODE_SCAN_ACTION", eBarcodeScanAction.AllocateBarcodeFromToDepot, ReturnTypes.NumField1, False)
                Dim bAllocateSuccess As Boolean = typBSL.ScanActionID = lAllocateAction

                ' ManifestID is the first manifest with a line for this consignment whose
                ' FromDepotID differs from its own ToDepotID, or -1 when there is none. The pickup
                ' and delivery depots and the sender and receiver areas come from the consignment.
                strSql = "SELECT  " &
                    " ISNULL((    SELECT TOP 1 tms_manifest.id" &
                    "    FROM tms_manifestline" &
                    "         INNER JOIN tms_manifest ON tms_manifest.id = tms_manifestline.manifestid" &
                    "    WHERE tms_manifestline.consignmentID = Cn.ID" &
                    "          AND tms_manifest.FromDepotID <> TMS_Manifest.ToDepotID), -1) AS ManifestID, " &
                    "             PickupDepotID,DeliveryDepotID,SenderAreaID,ReceiverAreaID" &
                    " FROM TMS_Consignment AS Cn" &
                    " WHERE cn.id = " & lConsignmentID

                datLoadingSet = typConnection.dbcConnector.GetDataSet(strSql)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(datLoadingSet)
                    Case LANTAVIA.Enums.TrueFalseErrorType.NotSet
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                        Return False
                End Select

                ' When no consignment row is found, the whole method ends with True and later
                ' scans in the set are not visited.
                If datLoadingSet.Tables(0).Rows.Count = 0 Then
                    Return True
                End If

                Dim datCnRow = datLoadingSet.Tables(0).Rows(0)
                ' bHasManifestID tells which leg the consignment is on. Without an inter-depot
                ' manifest the expected depot is PickupDepotID; with one it is DeliveryDepotID.
                Dim bHasManifestID As Boolean = datCnRow.Item("ManifestID") <> -1

                ' An allocation scan moves planning rows only when it is made at that expected
                ' depot; every other scan moves them.
                Dim bPickupDeliveryProcessEnabled = True

                If bAllocateSuccess Then
                    If Not bHasManifestID And typBSL.DepotID <> datCnRow.Item("PickupDepotID") Then
                        bPickupDeliveryProcessEnabled = False
                    End If
                    If bHasManifestID And typBSL.DepotID <> datCnRow.Item("DeliveryDepotID") Then
                        bPickupDeliveryProcessEnabled = False
                    End If
                End If

                If bPickupDeliveryProcessEnabled Then
                    For Each lPickupDeliveryPlanningID In lstPickupDeliveryPlanningIDs
                        ' Each planning row is placed at the scanning depot with OutProposedFlag
                        ' cleared. The location type ID is looked up from the TRACKING_LOCATION
                        ' parameter by NumField1.
                        strSql = $"UPDATE TMS_ConsignmentPlanning SET LocationReferenceID = {typBSL.DepotID}, OutProposedFlag = 0, LocationReferenceTypeID = {ManageParameters.clsParam.GetParam($"WHERE Param = {typConnection.dbcConnector.Str2SQL("TRACKING_LOCATION")} AND NumField1 = 3", typConnection.chlHandler).ID} WHERE ID = {lPickupDeliveryPlanningID}"
                        typConnection.dbcConnector.ExecSQL(strSql)
                    Next
                End If

                ' A non-allocation scan at a depot other than the pickup depot, before any
                ' inter-depot manifest, makes the scanning depot the pickup depot if it serves the
                ' sender's area. A non-zero ID from GetPickupDeliveryAreaDepot counts as True.
                If Not bHasManifestID And typBSL.DepotID <> datCnRow.Item("PickupDepotID") AndAlso Not bAllocateSuccess Then
                    If clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE DepotID = " & typBSL.DepotID & " AND PickupDeliveryAreaID = " & datCnRow.Item("SenderAreaID"), typConnection).ID Then
                        strSql = "UPDATE TMS_Consignment SET PickupDepotID = " & typBSL.DepotID & " WHERE ID = " & lConsignmentID
                        typConnection.dbcConnector.ExecSQL(strSql)
                    End If
                End If

                ' And binds tighter than Or here, so the test is a mismatch with the expected
                ' depot for the current leg. datCnRow still holds the values read before the
                ' pickup update, so one scan can change both depots. Example: with no manifest,
                ' PickupDepotID 4 and a scan at depot 6 that serves both areas, PickupDepotID and
                ' DeliveryDepotID both become 6.
                If (Not bHasManifestID And typBSL.DepotID <> datCnRow.Item("PickupDepotID") Or
                        bHasManifestID And typBSL.DepotID <> datCnRow.Item("DeliveryDepotID")) AndAlso
                        Not bAllocateSuccess Then
                    If clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE DepotID = " & typBSL.DepotID & " AND PickupDeliveryAreaID = " & datCnRow.Item("ReceiverAreaID"), typConnection).ID Then
                        strSql = "UPDATE TMS_Consignment SET DeliveryDepotID = " & typBSL.DepotID & " WHERE ID = " & lConsignmentID
                        typConnection.dbcConnector.ExecSQL(strSql)
                    End If

                End If

                ' Removes this item line from active manifests that start at a different depot,
                ' leaving lines whose status is already Completed.
                strSql = "DELETE TMS_ManifestLine "
                strSql &= "    FROM TMS_ManifestLine "
                strSql &= "         INNER JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID "
                strSql &= $"    WHERE TMS_ManifestLine.ConsignmentID = {lConsignmentID}"
                strSql &= $"    AND TMS_ManifestLine.CNItemLineID = {lCNItemLineID}"
                strSql &= $"          AND TMS_Manifest.FromDepotID <> {typBSL.DepotID}"
                strSql &= $"    AND TMS_Manifest.StatusID = {DBStructure.clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.Active, ReturnTypes.NumField1, False)}"
                strSql &= $"    AND TMS_ManifestLine.LineStatusID <> {DBStructure.clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.Completed, ReturnTypes.NumField1, False)}"

                typConnection.dbcConnector.ExecSQL(strSql)
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Returns True without doing anything when the SMS module is not installed. Otherwise it asks
    ''' GetNextManifestLineIDToPickupDeliver for the manifest's next line and logs a next-job SMS
    ''' for that line's consignment. An empty or NotSet result also returns True without an SMS;
    ''' only an exception is reported and returns False.
    ''' </summary>
    Public Shared Function CheckForNextJobSMSAfterPickupOrDelivery(lManifestID As Long, typConnection As IConnectionVars) As Boolean
        Try
            If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.SMS, typConnection, False) = False Then
                ' Exit Try jumps past the Catch to the final Return True.
                Exit Try
            End If

            Dim strSql As String = ""

            strSql = "SELECT ID, ManifestID, ConsignmentID FROM TMS_ManifestLine WHERE ID = dbo.GetNextManifestLineIDToPickupDeliver(" & lManifestID.ToString & ") "

            Dim datSet As DataSet = typConnection.dbcConnector.GetDataSet(strSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(datSet)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Dim datTable As DataTable = datSet.Tables(0)
                    If datTable.Rows.Count > 0 Then
                        Dim lConsignmentID = CLng(datTable.Rows(0).Item("ConsignmentID"))
                        Call clsSendSMS.CreateNextJobSMSLog(typConnection, lConsignmentID, lManifestID, False)
                    End If

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

        Return True

    End Function

#End Region

End Class
