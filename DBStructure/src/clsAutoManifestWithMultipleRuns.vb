' Picks consignments that are due for automatic manifesting and groups them by delivery run,
' delivery date and depot. Each group is then attached to an open manifest that already exists, or
' to a new manifest built from a template. ManifestConsignents is the entry point: it loads
' candidate rows with GetSQL_ConsignmentsWithManifestingInfo and maps each row through
' PopulateManifestConsign. It then decides pickup or delivery from the planning lines, checks runs
' with ValidateDeliveryRun, and files each consignment into a DelRunChunk through PopulateChunks.
' DisplayPrompt summarises the chunks and asks the user, or for a task writes to the results,
' before ManifestConsignments creates or loads the manifests and adds the lines. The shared
' defaults object is created only by the entry method, and the later steps read it, so that method
' must run first.
Imports System.IO
Imports System.Runtime.InteropServices
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsAutoManifestWithMultipleRuns
    ''' <summary>
    ''' Shared MANIFEST defaults, created on the first call to ManifestConsignents and reused by
    ''' every later call. PopulateChunks and ManifestConsignments read it without creating it.
    ''' </summary>
    Private Shared _typManifestDefaults As clsDefaultValueVar

    ''' <summary>
    ''' Working state for one candidate consignment. It carries the row values, the chosen manifest
    ''' type and depot, and the planning lines to be placed on the manifest.
    ''' </summary>
    Private Class cls_ManifestConsign
        Public ConsignmentID As Long
        Public PickupRunList As String
        Public DeliveryRunList As String
        ''' <summary>
        ''' Run IDs parsed from PickupRunList or DeliveryRunList, in the order the query's Sequence
        ''' column gives.
        ''' </summary>
        Public CurrentDeliveryRuns As List(Of Long) = New List(Of Long)
        Public ConsignmentNumber As String = ""
        ''' <summary>
        ''' Set from the last accepted planning line: the sender location for a pickup, or the
        ''' delivery depot for a delivery.
        ''' </summary>
        Public DepotID As Long
        Public DeliveryDate As Date
        Public PhysStatus As eConsignOperStatus
        Public lstConsignmentTracking As List(Of cls_TMS_ConsignmentPlanning)
        Public eManifestType As e_ManifestType
        Public AutoDelivery As Boolean
        Public PickupDepotID As Long
        Public DeliveryDepotID As Long
        Public SenderDropSequence As Integer
        Public ReceiverDropSequence As Integer
        ''' <summary>
        ''' Copied from SenderDropSequence or ReceiverDropSequence to match the manifest type.
        ''' ManifestConsignments orders a chunk's consignments by this value.
        ''' </summary>
        Public DropSequence As Integer
        ''' <summary>
        ''' Once set, the consignment is dropped at every later stage of ManifestConsignents.
        ''' </summary>
        Public SkipConsignment As Boolean
    End Class

    ''' <summary>
    ''' One group of consignments that share a delivery run, delivery date and depot. ManifestID
    ''' &gt; 0 means lines are added to that existing manifest; otherwise ManifestTemplateID is used
    ''' to create one. TemplateOrManifestFound is False for placeholder groups that are only
    ''' reported.
    ''' </summary>
    Private Class DelRunChunk
        Public DeliveryRunID As Long
        Public DeliveryRunDepotID As Long
        Public DeliveryDate As Date
        Public ManifestID As Long
        Public ManifestTemplateID As Long
        Public TemplateOrManifestFound As Boolean
        Public lstConsignments As List(Of cls_ManifestConsign) = New List(Of cls_ManifestConsign)
    End Class

    ''' <summary>
    ''' Cache entry for one delivery run, with its validity fixed when the run is first looked up.
    ''' </summary>
    Private Class cls_ManifestDeliveryRun
        Public DeliveryRun As cls_DeliveryRun
        Public IsInvalid As Boolean
    End Class

    ''' <summary>
    ''' ByRef results are created here when the caller passes Nothing, so the caller receives the
    ''' counts and messages. Without a task header, messages go to dialogs instead of the results
    ''' text.
    ''' </summary>
    Private Shared Sub ManifestConsignents(ByVal lstConIDs As List(Of Long), ByVal typConnection As IConnectionVars, Optional ByVal typTaskHeader As cls_TaskHeader = Nothing,
      Optional ByRef typAutoManifestResults As clsAutoManifest.AutoManifestResults = Nothing)

        Try
            If _typManifestDefaults Is Nothing Then _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")

            Dim bIsTask As Boolean = IIf(typTaskHeader Is Nothing, False, True)
            ' Days from today to the first delivery date picked up. A value of 0 turns off the
            ' date filters in the query.
            Dim iDelayManifest As Integer = CType(_typManifestDefaults.GetValue_DefaultValue("NUM_DAYS_BEFORE_AUTO_MANIFEST"), Integer)
            Dim iCreateManifestNumDays As Integer = CType(_typManifestDefaults.GetValue_DefaultValue("CREATE_NUM_DAYS_IN_ADVANCE"), Integer)
            Dim iCreateManifestNumDaysPickup As Integer = CType(_typManifestDefaults.GetValue_DefaultValue("CREATE_NUM_DAYS_IN_ADVANCE_PICKUP"), Integer)
            ' The Friday extension only applies when this setting's hide flag is on.
            Dim bHideDelPeriod As Boolean = _typManifestDefaults.GetValue_HideValue("NUM_DAYS_BEFORE_AUTO_MANIFEST")

            If iDelayManifest > 0 And bHideDelPeriod Then
                ' Check day of week
                Dim dtToday As Date = Today
                ' Skips the weekend. For example, a delay of 1 on a Friday becomes 3, so
                ' Today.AddDays(3) targets Monday's deliveries.
                If dtToday.DayOfWeek = DayOfWeek.Friday Then iDelayManifest += 2
            End If

            If typAutoManifestResults Is Nothing Then typAutoManifestResults = New clsAutoManifest.AutoManifestResults

            ' List of manifesting delivery runs
            Dim dicDeliveryRuns As New Dictionary(Of Long, cls_ManifestDeliveryRun)
            Dim lstAllConsignments As New List(Of cls_ManifestConsign)
            Dim typConsign As cls_ManifestConsign
            Dim lstChunks As New List(Of DelRunChunk)

            Dim dsConsignments As DataSet
            Dim lstCPs As List(Of cls_TMS_ConsignmentPlanning)
            Dim sCPWherePhrase As String
            Dim bPreventBackOrder As Boolean = False

            ' An empty or missing ID list would produce an invalid IN () clause, so it stops here.
            If lstConIDs Is Nothing OrElse lstConIDs.Count = 0 Then
                ' No consignments to process
                If Not bIsTask Then typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_2", MsgBoxStyle.ApplicationModal, "")
                Exit Sub
            End If

            ' Deliveries
            dsConsignments = typConnection.dbcConnector.GetDataSet(GetSQL_ConsignmentsWithManifestingInfo(lstConIDs, typConnection, iDelayManifest, iCreateManifestNumDays, iCreateManifestNumDaysPickup))
            ' A database error is reported and cleared. An empty result gets the same "nothing to
            ' process" message as an empty input list.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsConsignments)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                      typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                    Exit Sub
                Case TrueFalseErrorType.True
                    ' No consignments to process
                    If Not bIsTask Then typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_2", MsgBoxStyle.ApplicationModal, "")
                    Exit Sub
            End Select

            ' Passed to GetConsignmentPlanning to change which planning lines it returns.
            If clsClientPreferences.GetClientPrefDefaultID("PREVENT_AUTO_MANIFEST_BACKORDER", typConnection) = clsYesNoVar.Yes(typConnection) Then bPreventBackOrder = True

            ' Populate consignment entites, delivery run entities and validate delivery runs
            For Each row As DataRow In dsConsignments.Tables(0).Rows
                typConsign = PopulateManifestConsign(row, typConnection)
                If typConsign.SkipConsignment Then Continue For

                ' Get consignment planning
                lstCPs = New List(Of cls_TMS_ConsignmentPlanning)
                ' Keeps only planning lines whose InActualFlag exceeds OutProposedFlag plus
                ' OutActualFlag.
                sCPWherePhrase = " WHERE ConsignmentID = " & typConsign.ConsignmentID & " AND InActualFlag > (OutProposedFlag + OutActualFlag)"
                typConsign.lstConsignmentTracking = clsConsignmentPlanning.GetConsignmentPlanning(sCPWherePhrase, typConnection, bPreventBackOrder)

                If typConsign.lstConsignmentTracking.Count > 0 Then
                    ' Each sender line marks a pickup, and each receiver line at the consignment's
                    ' own delivery depot marks a delivery. Receiver lines at other depots are
                    ' ignored. Later matches overwrite the type, depot and drop sequence, so the
                    ' last accepted line decides.
                    For Each cpline As cls_TMS_ConsignmentPlanning In typConsign.lstConsignmentTracking
                        Select Case clsParamVar.GetEnum(typConnection, "TRACKING_LOCATION", cpline.LocationReferenceTypeID, ReturnTypes.NumField1, False)
                            Case e_TrackingLocation.Sender
                                typConsign.eManifestType = e_ManifestType.PICKUP
                                typConsign.DepotID = cpline.LocationReferenceID
                                typConsign.DropSequence = typConsign.SenderDropSequence

                                ' The skip flag is set, but the loop goes on, so a later receiver
                                ' line can still change the type. The skip itself is not undone.
                                If _typManifestDefaults.GetValue_DefaultValue("DO_NOT_AUTO_MANIFEST_PICKUPS") = clsYesNoVar.Yes(typConnection) Then
                                    typConsign.SkipConsignment = True
                                Else
                                    lstCPs.Add(cpline)
                                End If
                            Case e_TrackingLocation.Receiver
                                If cpline.LocationReferenceID = typConsign.DeliveryDepotID Then
                                    lstCPs.Add(cpline)
                                    typConsign.eManifestType = e_ManifestType.DELIVERY
                                    typConsign.DepotID = cpline.LocationReferenceID
                                    typConsign.DropSequence = typConsign.ReceiverDropSequence
                                End If
                        End Select
                    Next

                    ' No usable planning line means there is nothing to manifest.
                    If lstCPs.Count = 0 Then
                        typConsign.SkipConsignment = True
                    End If

                    ' Consignments marked AutoDelivery are not manifested as deliveries.
                    If typConsign.eManifestType = e_ManifestType.DELIVERY And typConsign.AutoDelivery Then
                        typConsign.SkipConsignment = True
                    End If

                    ' Only the accepted lines are kept; ManifestConsignments sends their IDs to
                    ' SetConsignmentToManifest.
                    typConsign.lstConsignmentTracking = lstCPs
                Else
                    ' Missing consignment planning data
                    typConsign.SkipConsignment = True
                End If

                If Not typConsign.SkipConsignment Then
                    ' Remove whitespaces
                    Dim sArrRuns As String() = If(typConsign.eManifestType = e_ManifestType.PICKUP, typConsign.PickupRunList.Split(","), typConsign.DeliveryRunList.Split(","))
                    typConsign.CurrentDeliveryRuns = sArrRuns.Select(Function(s) CLng(Val(s))).ToList

                    Dim blnAnyValidRun As Boolean = False
                    ' Validate delivery runs
                    For Each lRun As Long In typConsign.CurrentDeliveryRuns
                        If ValidateDeliveryRun(lRun, typConsign, dicDeliveryRuns, typConnection) Then blnAnyValidRun = True
                        If blnAnyValidRun Then Exit For
                    Next
                    ' If no valid delivery run, skip consignment
                    If Not blnAnyValidRun Then typConsign.SkipConsignment = True
                End If

                If Not typConsign.SkipConsignment Then
                    ' Populate and categorise consignments by delivery runs and delivery date
                    PopulateChunks(lstChunks, typConsign, dicDeliveryRuns, typConnection)
                End If
            Next

            ' Returns False when no chunk has a template or manifest, when the user answers No, or
            ' on error. In those cases nothing is written.
            If Not DisplayPrompt(lstChunks, dicDeliveryRuns, bIsTask, typAutoManifestResults, typConnection) Then Exit Sub

            ManifestConsignments(lstChunks, dicDeliveryRuns, bIsTask, typAutoManifestResults, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a per-run summary of the chunks. It returns True only when at least one chunk can be
    ''' manifested and the user (or task mode) accepts.
    ''' </summary>
    Private Shared Function DisplayPrompt(ByVal lstChunks As List(Of DelRunChunk), ByVal dicDeliveryRun As Dictionary(Of Long, cls_ManifestDeliveryRun),
      ByVal bIsTask As Boolean, ByVal typAutoManifestResults As clsAutoManifest.AutoManifestResults, ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim sConsignmentCount As String = ""
            Dim sWarningMsg As String = ""
            Dim iNumOfChunks As Integer
            Dim typDelivery As cls_DeliveryRun
            Dim lManifestTemplateID As Long
            Dim lManifestID As Long
            Dim sMsgNumberOfConsignments As String

            ' Build warning message
            For Each chunk As DelRunChunk In lstChunks
                Dim iConsignmentCount As Integer = 0
                Dim iConNoManifestFound As Integer = 0

                ' A chunk's consignments count either toward the manifestable summary or toward
                ' the missing-template warning, never both.
                If chunk.TemplateOrManifestFound Then
                    iConsignmentCount = chunk.lstConsignments.Count
                Else
                    iConNoManifestFound = chunk.lstConsignments.Count
                End If

                ' Every chunk's run was added to the dictionary by ValidateDeliveryRun before the
                ' chunk was created, so this lookup finds it.
                typDelivery = dicDeliveryRun(chunk.DeliveryRunID).DeliveryRun
                If iConsignmentCount > 0 Then
                    sConsignmentCount = sConsignmentCount & String.Format("Delivery Run: {0}, {1} consignment(s)", typDelivery.Code, iConsignmentCount) & vbNewLine
                ElseIf iConNoManifestFound > 0 Then
                    ' The first warning is preceded by an extra line break, which separates the
                    ' warnings from the consignment counts.
                    If sWarningMsg = "" Then sWarningMsg = sWarningMsg & vbNewLine
                    sWarningMsg = sWarningMsg & String.Format("(Delivery Run: {0}, missing Manifest template for {1} consignment(s))", typDelivery.Code, iConNoManifestFound) & vbNewLine
                End If
            Next

            ' Counts chunks, not consignments. For example, two chunks with templates and one
            ' without give 2.
            iNumOfChunks = lstChunks.Where(Function(x) x.TemplateOrManifestFound = True).Count
            sMsgNumberOfConsignments = ""

            If iNumOfChunks > 0 Then
                sMsgNumberOfConsignments = typConnection.chlHandler.GetMLMessage("clsAutoManifest_5", iNumOfChunks)
            End If

            If iNumOfChunks > 0 Then
                ' Display prompt
                ' Task auto includes all selected delivery runs
                If bIsTask Then
                    typAutoManifestResults.sMessage &= vbNewLine & typConnection.chlHandler.GetMLMessage("clsAutoManifest_7", sMsgNumberOfConsignments, sConsignmentCount & sWarningMsg)
                Else
                    If typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_1", MsgBoxStyle.YesNo, sMsgNumberOfConsignments, sConsignmentCount & sWarningMsg) = MsgBoxResult.No Then
                        Return False
                    End If
                End If

            Else
                ' Nothing is manifestable, so only the warnings, if any, are shown.
                If Not bIsTask Then typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_2", MsgBoxStyle.ApplicationModal, sWarningMsg)
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        DisplayPrompt = True

    End Function

    ''' <summary>
    ''' For each manifestable chunk, it opens the target manifest and adds each consignment's
    ''' planning lines at increasing drop positions. Processed and failed consignments are counted
    ''' in the results.
    ''' </summary>
    Private Shared Sub ManifestConsignments(ByVal lstChunks As List(Of DelRunChunk), ByVal dicDeliveryRun As Dictionary(Of Long, cls_ManifestDeliveryRun),
      ByVal bIsTask As Boolean, ByVal typAutoManifestResults As clsAutoManifest.AutoManifestResults, ByVal typConnection As IConnectionVars)

        Try
            For Each chunk As DelRunChunk In lstChunks
                Dim typManifest As New cls_TMS_Manifest
                Dim iDropIDSeq As Integer
                Dim bAddedToExistingManifest As Boolean = False
                Dim sMessageID As String = ""
                Dim lstConsignmentPlanningIDs As List(Of Long)
                Dim typTrackingParams As New clsTrackingParams(typConnection)
                Dim iNumDaysInAdvance As Integer = CType(_typManifestDefaults.GetValue_DefaultValue("CREATE_NUM_DAYS_IN_ADVANCE"), Integer)
                Dim iDelayManifest As Integer = CType(_typManifestDefaults.GetValue_DefaultValue("NUM_DAYS_BEFORE_AUTO_MANIFEST"), Integer)
                Dim bUpdateCNDelDate As Boolean = _typManifestDefaults.GetValue_DefaultValue("UPDATE_CN_DEL_DATE") = clsYesNoVar.Yes(typConnection)

                ' If manifest template ID is blank, then skip this chunk
                If Not chunk.TemplateOrManifestFound Then Continue For

                ' For an existing manifest, new lines go after its largest order position. For
                ' example, if that position is 7, they start at 8.
                If chunk.ManifestID > 0 Then
                    bAddedToExistingManifest = True
                    iDropIDSeq = clsManifestLine.GetManifestLargestOrderPosition(chunk.ManifestID, typConnection)
                    iDropIDSeq += 1
                Else
                    Dim dtManifestEnteredDate As Date
                    ' For a new manifest, the entered date is today when
                    ' CREATE_NUM_DAYS_IN_ADVANCE is 0. Otherwise it is the delivery date minus the
                    ' delay; for example, a delivery on the 10th with a delay of 2 gives the 8th.
                    If iNumDaysInAdvance = 0 Then
                        dtManifestEnteredDate = Today()
                    Else
                        dtManifestEnteredDate = chunk.DeliveryDate.AddDays(-1 * iDelayManifest)
                    End If

                    ' Create new manifest
                    If Not clsTMS_ManifestTemplate.CreateManifest(chunk.ManifestTemplateID, dtManifestEnteredDate, typConnection, chunk.ManifestID, False, False) Then
                        Continue For
                    End If
                End If

                typManifest = clsTMS_Manifest.GetTMS_Manifest(chunk.ManifestID, typConnection, True)
                ' A new manifest starts numbering its lines at 0.
                If Not bAddedToExistingManifest Then iDropIDSeq = 0
                typManifest._UpdateDocumentDeliveryDates = bUpdateCNDelDate

                If bAddedToExistingManifest Then
                    sMessageID = "clsAutoManifest_6"
                Else
                    sMessageID = "clsAutoManifest_8"
                End If

                If bIsTask Then
                    typAutoManifestResults.sMessage &= vbNewLine & typConnection.chlHandler.GetMLMessage(sMessageID, typManifest.ManifestNumber)
                Else
                    typConnection.chlHandler.MLMsg_Handler(sMessageID, MsgBoxStyle.Information, typManifest.ManifestNumber)
                End If

                ' Add consignments to manifest
                For Each consign As cls_ManifestConsign In chunk.lstConsignments.OrderBy(Function(x) x.DropSequence)
                    lstConsignmentPlanningIDs = consign.lstConsignmentTracking.Select(Function(p) p.ID).ToList

                    If clsTMS_Manifest.SetConsignmentToManifest(iDropIDSeq, lstConsignmentPlanningIDs, chunk.ManifestID,
                      0, consign.eManifestType, typTrackingParams, typConnection, False, 0, False, False, 0) Then

                        typAutoManifestResults.iConsignmentsProcessed += 1

                        If bIsTask Then
                            typAutoManifestResults.sMessage &= vbNewLine & vbTab & typConnection.chlHandler.GetMLMessage("clsAutoManifest_9", consign.ConsignmentNumber)
                        End If
                    Else
                        typAutoManifestResults.iConsignmentsError += 1
                        Continue For
                    End If

                    ' Each planning line takes one position. For example, position 5 with 3 lines
                    ' moves the next consignment to 8. A failed consignment does not advance the
                    ' position.
                    iDropIDSeq += lstConsignmentPlanningIDs.Count
                Next

                ' Update document delivery dates
                clsTMS_Manifest.UpdateDocumentDeliveryDates(typManifest, typConnection, False, False)

                ' Update manifests processed
                If Not typAutoManifestResults.lstManifests.Contains(typManifest.ID) Then typAutoManifestResults.lstManifests.Add(typManifest.ID)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Puts the consignment into the first chunk that matches one of its runs, date and depot,
    ''' trying the runs in order. Failing that, it builds a chunk from the first run that has an
    ''' open manifest or a template.
    ''' </summary>
    Private Shared Sub PopulateChunks(ByVal lstChunks As List(Of DelRunChunk), ByVal typConsignment As cls_ManifestConsign,
      ByVal dicDeliveryRuns As Dictionary(Of Long, cls_ManifestDeliveryRun), ByVal typConnection As IConnectionVars)

        Try
            Dim blnSameRunFound As Boolean
            Dim typChunk As DelRunChunk
            Dim typEndDel As cls_TMS_Manifest
            Dim typEndDelTemp As cls_TMS_ManifestTemplate
            Dim iNumDaysInAdvance As Integer
            Dim iDelayManifest As Integer
            Dim dtManifestEnteredDate As Date
            Dim bAddToExistingManifest As Boolean = False

            ' Lambda queries below capture this local copy of the parameter.
            Dim typConsignmentLocal As cls_ManifestConsign = typConsignment

            typEndDel = New cls_TMS_Manifest
            typEndDelTemp = New cls_TMS_ManifestTemplate

            ' Only with ADD_TO_EXISTING_MANIFEST is an open manifest searched for; otherwise a
            ' template is always used.
            If _typManifestDefaults.GetValue_DefaultValue("ADD_TO_EXISTING_MANIFEST") = clsYesNoVar.Yes(typConnection) Then bAddToExistingManifest = True

            For Each DelRun As Long In typConsignmentLocal.CurrentDeliveryRuns
                Dim lRunLocal As Long = DelRun

                typChunk = lstChunks.Where(Function(x) x.DeliveryRunID = lRunLocal And x.DeliveryDate = typConsignmentLocal.DeliveryDate _
                  And x.DeliveryRunDepotID = typConsignmentLocal.DepotID).Cast(Of DelRunChunk).FirstOrDefault

                ' A chunk whose run ID is 0 is treated as no match.
                If typChunk Is Nothing OrElse typChunk.DeliveryRunID = 0 Then
                    If Not ValidateDeliveryRun(lRunLocal, typConsignmentLocal, dicDeliveryRuns, typConnection) Then Continue For

                    ' Types previously may have been populated
                    typEndDel = New cls_TMS_Manifest
                    typEndDelTemp = New cls_TMS_ManifestTemplate

                    If bAddToExistingManifest Then
                        iNumDaysInAdvance = CType(_typManifestDefaults.GetValue_DefaultValue("CREATE_NUM_DAYS_IN_ADVANCE"), Integer)
                        iDelayManifest = CType(_typManifestDefaults.GetValue_DefaultValue("NUM_DAYS_BEFORE_AUTO_MANIFEST"), Integer)

                        ' Manifests and templates are matched on the run, with both From and To
                        ' depot equal to the consignment's depot.
                        Dim sManifestWherePhrase As String = " WHERE DeliveryRunID = " & lRunLocal & " AND FromDepotID = " & typConsignmentLocal.DepotID & " AND ToDepotID = " & typConsignmentLocal.DepotID
                        ' Check if an available manifest
                        If iNumDaysInAdvance = 0 Then
                            dtManifestEnteredDate = Today()
                        Else
                            dtManifestEnteredDate = typConsignmentLocal.DeliveryDate.AddDays(-1 * iDelayManifest)
                        End If

                        ' Get empty manifest without print count already created for the selected date
                        typEndDel = clsTMS_Manifest.GetTMS_Manifest(sManifestWherePhrase & " AND DateEntered > " & typConnection.dbcConnector.Date2SQL(dtManifestEnteredDate) _
                          & " AND DateEntered < " & typConnection.dbcConnector.Date2SQL(dtManifestEnteredDate.AddDays(1)) & " AND StatusID = " _
                          & clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0, ReturnTypes.NumField1, False) & " AND PickListPrintCount = 0 " _
                          & " ORDER BY ID DESC ", typConnection, True)
                    End If

                    ' If available manifest not found
                    If typEndDel.ID = 0 Then
                        ' Get manifest template from delivery run and depots
                        typEndDelTemp = clsTMS_ManifestTemplate.GetTMS_Manifest(" WHERE DeliveryRunID = " & lRunLocal & " AND FromDepotID = " & typConsignmentLocal.DepotID & " AND ToDepotID = " & typConsignmentLocal.DepotID, typConnection)
                    End If

                    ' Check if manifest can be created or an available manifest is there.
                    If typEndDelTemp.ID > 0 Or typEndDel.ID > 0 Then
                        ' Create a new chunk
                        Dim DRC As New DelRunChunk
                        DRC.DeliveryDate = typConsignmentLocal.DeliveryDate
                        DRC.DeliveryRunID = lRunLocal
                        DRC.ManifestID = typEndDel.ID
                        DRC.ManifestTemplateID = typEndDelTemp.ID
                        DRC.TemplateOrManifestFound = True
                        DRC.DeliveryRunDepotID = typConsignmentLocal.DepotID
                        DRC.lstConsignments.Add(typConsignmentLocal)
                        lstChunks.Add(DRC)
                        Exit For
                    End If
                Else
                    ' Chunk exists
                    typChunk.lstConsignments.Add(typConsignmentLocal)
                    ' Joining an existing chunk ends the method, which also skips the placeholder
                    ' check below.
                    Exit Sub
                End If
            Next

            ' Reached when the last run examined found neither a manifest nor a template. A
            ' placeholder chunk on the first run records the gap for DisplayPrompt, and later
            ' consignments with the same run, date and depot match it and are not manifested.
            If typEndDelTemp.ID = 0 And typEndDel.ID = 0 Then
                Dim RC As New DelRunChunk
                RC.DeliveryDate = typConsignment.DeliveryDate
                RC.DeliveryRunID = typConsignment.CurrentDeliveryRuns(0)
                RC.DeliveryRunDepotID = typConsignment.DepotID
                RC.ManifestID = typEndDel.ID
                RC.ManifestTemplateID = typEndDelTemp.ID
                RC.TemplateOrManifestFound = False
                lstChunks.Add(RC)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Maps one query row to a cls_ManifestConsign. Any conversion error marks it skipped instead
    ''' of stopping the whole batch.
    ''' </summary>
    Private Shared Function PopulateManifestConsign(ByVal rowConsign As DataRow, ByVal typConnection As IConnectionVars) As cls_ManifestConsign
        Dim typConsign As New cls_ManifestConsign

        Try
            With typConsign
                .ConsignmentID = CLng(rowConsign("ID"))
                .PickupRunList = rowConsign("PickupRunList").ToString
                .DeliveryRunList = rowConsign("DeliveryRunList").ToString
                .ConsignmentNumber = rowConsign("Consignment_Number").ToString
                .DeliveryDate = CDate(rowConsign("DeliveryDate"))
                .PhysStatus = CType(rowConsign("PhysicalStatusEnum"), eConsignOperStatus)
                .PickupDepotID = CLng(rowConsign("PickupDepotID"))
                .DeliveryDepotID = CLng(rowConsign("DeliveryDepotID"))
                ' True only when the column equals YesNoType.YES.
                .AutoDelivery = rowConsign("AutoDelivery") = YesNoType.YES
                .SenderDropSequence = CInt(rowConsign("SenderDropSequence"))
                .ReceiverDropSequence = CInt(rowConsign("ReceiverDropSequence"))

                ' Only consignments awaiting manifest, on backorder, or planned or part-planned
                ' for pickup or delivery go on; every other status is skipped.
                Select Case .PhysStatus
                    Case eConsignOperStatus.AWAITING_MANIFEST, eConsignOperStatus.BACKORDER, eConsignOperStatus.PLANNED_For_PickupOrDelivery, eConsignOperStatus.PART_PLANNED_For_PickupOrDelivery
                        ' Process consignment
                    Case Else
                        .SkipConsignment = True
                End Select
            End With
        Catch ex As Exception
            typConsign.SkipConsignment = True
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        PopulateManifestConsign = typConsign

    End Function

    ''' <summary>
    ''' Decides whether a run may be auto-manifested now and caches the answer per run ID. Later
    ''' checks in the same batch reuse the first answer, even if the time window has since been
    ''' passed.
    ''' </summary>
    Private Shared Function ValidateDeliveryRun(ByVal lDeliveryRun As Long, ByVal typConsign As cls_ManifestConsign, ByVal dicDeliveryRuns As Dictionary(Of Long, cls_ManifestDeliveryRun), ByVal typConnection As IConnectionVars) As Boolean

        Try
            If dicDeliveryRuns.ContainsKey(lDeliveryRun) Then
                Return Not dicDeliveryRuns(lDeliveryRun).IsInvalid
            Else
                Dim typDelRun As New cls_ManifestDeliveryRun
                typDelRun.DeliveryRun = clsDeliveryRun.GetDeliveryRun(lDeliveryRun, typConnection)

                ' Get auto manifest to and from time of current day
                Dim dtManFromTime As Date = Date.Now.Date
                Dim dtManToTime As Date = Date.Now.Date.AddDays(1).AddSeconds(-1)

                ' A year above 1 means a time was set, because an unset Date has year 1. Only the
                ' hour and minute are applied to today's date. For example, a window of
                ' 06:00–14:00 makes a run invalid at 15:00.
                If typDelRun.DeliveryRun.AutoManifestTimeFrom.Year > 1 Then dtManFromTime = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, typDelRun.DeliveryRun.AutoManifestTimeFrom.Hour, typDelRun.DeliveryRun.AutoManifestTimeFrom.Minute, 0)
                If typDelRun.DeliveryRun.AutoManifestTimeTo.Year > 1 Then dtManToTime = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, typDelRun.DeliveryRun.AutoManifestTimeTo.Hour, typDelRun.DeliveryRun.AutoManifestTimeTo.Minute, 0)

                ' If current time not in 'auto manifest from time' and 'auto manifest to time', then invalid delivery run
                If Now < dtManFromTime Or Now > dtManToTime Then typDelRun.IsInvalid = True

                ' Invalid runs are cached too, so they are not loaded again.
                dicDeliveryRuns.Add(lDeliveryRun, typDelRun)

                Return Not typDelRun.IsInvalid
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' A lookup error counts as an invalid run but is not cached.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the candidate query for the given IDs, keeping only consignments whose delivery,
    ''' pre-delivery booking or pickup date falls in the configured window.
    ''' </summary>
    Private Shared Function GetSQL_ConsignmentsWithManifestingInfo(ByVal lstConIDs As List(Of Long), ByVal typConnection As IConnectionVars,
      ByVal iDaysBeforeDelivery As Integer, ByVal iDaysInAdvanceDelivery As Integer, ByVal iDaysInAdvancePickup As Integer) As String

        Dim sSQL As String = ""

        Try
            sSQL &= " SELECT " & vbNewLine
            sSQL &= "	  Lines.* " & vbNewLine
            sSQL &= "	, PSTATUS.Code AS PhysicalStatusCode " & vbNewLine
            sSQL &= "	, PSTATUS.Description AS PhysicalStatusDesc " & vbNewLine
            sSQL &= "	, PSTATUS.Numfield1 AS PhysicalStatusEnum " & vbNewLine
            sSQL &= " FROM (" & vbNewLine
            sSQL &= "	SELECT " & vbNewLine
            sSQL &= "         CN.ID " & vbNewLine
            sSQL &= "		, CN.Consignment_Number " & vbNewLine
            sSQL &= "		, CN.DeliveryDate " & vbNewLine
            sSQL &= "		, CN.SenderID " & vbNewLine
            sSQL &= "		, CN.AutoPickup " & vbNewLine
            sSQL &= "		, CN.PickupDepotID " & vbNewLine
            sSQL &= "		, CN.DeliveryDepotID " & vbNewLine
            sSQL &= "		, CN.ReceiverID " & vbNewLine
            sSQL &= "		, CN.AutoDelivery " & vbNewLine
            sSQL &= "		, CN.PhysicalStatusID " & vbNewLine
            sSQL &= "		, ISNULL(Sndr.DropSequence, 0) AS SenderDropSequence " & vbNewLine
            sSQL &= "		, ISNULL(Rcvr.DropSequence, 0) AS ReceiverDropSequence " & vbNewLine
            sSQL &= "  		, CASE WHEN CN.StockOrderID > 0 OR CN.AutoDelivery = 1 THEN Sndr.Code ELSE Rcvr.Code END AS SRCode " & vbNewLine
            ' FOR XML PATH joins the run IDs in Sequence order as ", a, b". STUFF then removes the
            ' leading comma, and an empty subquery result becomes an empty string.
            sSQL &= "       , STUFF(ISNULL((SELECT ', ' + CAST(TMS_ConsignmentDeliveryRun.DeliveryRunID AS Varchar(4)) FROM TMS_ConsignmentDeliveryRun "
            sSQL &= "           WHERE ConsignmentID = CN.ID AND IsPickup = 1  ORDER BY Sequence FOR XML PATH('')),' '),1,1,'') AS PickupRunList " & vbNewLine
            sSQL &= "       , STUFF(ISNULL((SELECT ', ' + CAST(TMS_ConsignmentDeliveryRun.DeliveryRunID AS Varchar(4)) FROM TMS_ConsignmentDeliveryRun "
            sSQL &= "           WHERE ConsignmentID = CN.ID AND IsPickup = 0  ORDER BY Sequence FOR XML PATH('')),' '),1,1,'') AS DeliveryRunList " & vbNewLine
            sSQL &= "	FROM TMS_Consignment CN " & vbNewLine
            sSQL &= "	LEFT JOIN SenderReceiver Rcvr ON Rcvr.ID = CN.ReceiverID  " & vbNewLine
            sSQL &= "	LEFT JOIN SenderReceiver Sndr ON Sndr.ID = CN.SenderID " & vbNewLine
            sSQL &= "	WHERE CN.ID IN (" & String.Join(",", lstConIDs) & ") " & vbNewLine

            ' For consignments with no pre-delivery, the delivery date must fall between today +
            ' delay and today + advance days. With a delay of 1 and an advance of 3 on the 10th,
            ' that is the 11th to the 13th. Without an advance value, the date must equal today +
            ' delay, and with a delay of 0 there is no date limit.
            sSQL &= "	AND ((CN.RequiresPreDelivery = 0 "
            If iDaysBeforeDelivery > 0 And iDaysInAdvanceDelivery > 0 Then
                sSQL &= " AND CAST(CN.DeliveryDate AS Date) >= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery)) & " AND CAST(CN.DeliveryDate AS Date) <= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysInAdvanceDelivery))
            ElseIf iDaysBeforeDelivery > 0 Then
                sSQL &= " AND CAST(CN.DeliveryDate AS Date) = " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery))
            End If
            sSQL &= ")" & vbNewLine

            ' For consignments whose pre-delivery is complete, the booking date uses the same
            ' window. With a delay of 0, any booking date from today onward qualifies.
            sSQL &= "        OR (CN.PreDeliveryCompleted = 1 AND CAST(PreDeliveryBookinDate AS Date) "
            If iDaysBeforeDelivery > 0 And iDaysInAdvanceDelivery > 0 Then
                sSQL &= " >= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery)) & " AND CAST(PreDeliveryBookinDate AS Date) <= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysInAdvanceDelivery))
            ElseIf iDaysBeforeDelivery > 0 Then
                sSQL &= " = " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery))
            Else
                sSQL &= " >= " & typConnection.dbcConnector.Date2SQL(Today)
            End If
            sSQL &= ")" & vbNewLine

            ' AutoDelivery consignments are filtered on pickup date, using the separate pickup
            ' advance setting.
            sSQL &= "	OR (CN.AutoDelivery = 1 "
            If iDaysBeforeDelivery > 0 And iDaysInAdvancePickup > 0 Then
                sSQL &= " AND CAST(CN.PickupDate AS Date) >= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery)) & " AND CAST(CN.PickupDate AS Date) <= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysInAdvancePickup))
            ElseIf iDaysBeforeDelivery > 0 Then
                sSQL &= " AND CAST(CN.PickupDate AS Date) = " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery))
            End If
            sSQL &= "))" & vbNewLine

            sSQL &= " ) AS Lines " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Depot PKDEP ON PKDEP.ID = Lines.PickupDepotID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Depot DELDEP ON DELDEP.ID = Lines.DeliveryDepotID " & vbNewLine
            sSQL &= " LEFT JOIN Param PSTATUS ON PSTATUS.Param = 'CONSIGN_OPER_STATUS' AND PSTATUS.ID = Lines.PhysicalStatusID " & vbNewLine
            ' Rows with neither a pickup nor a delivery run list are dropped, so every returned
            ' row has at least one run.
            sSQL &= " WHERE ISNULL(Lines.PickupRunList, '') <> '' OR ISNULL(Lines.DeliveryRunList, '') <> '' "
        Catch ex As Exception
            ' On error, a statement that logs a critical error is returned in place of the query.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_ConsignmentsWithManifestingInfo = sSQL

    End Function

End Class
