''' <summary>
''' Builds or extends delivery-run manifests for a list of consignment IDs.
''' CreateManifestsWithDeliveryRuns loads the consignments with the SQL from
''' GetSQL_ConsignmentsWithManifestingInfo. It filters each one by its run's auto-manifest time
''' window, its existing manifest lines and its open plans (GetConsignmentPlans), then groups the
''' rest into DelRunChunk objects per delivery run and delivery date, split by pickup or delivery
''' job and by whether a template was found through GetManTemplateQuery. After a confirmation, it
''' reuses a matching open manifest (if configured) or creates one from a template for each chunk
''' with valid consignments, and attaches their tracking IDs in drop-sequence order. When a task
''' header is passed, all text goes into the by-reference AutoManifestResults and no dialogs are
''' shown.
''' </summary>
Public Class clsAutoManifest
    ''' <summary>
    ''' Holds the consignments of one delivery run for one delivery date. Each job type keeps two
    ''' lists: consignments whose template lookup found a template, and those whose lookup returned
    ''' ID 0. A job type's key must exist before its lists are read or added to, which is why keys
    ''' are added through the constructor or SetManifestJobType.
    ''' </summary>
    Private Class DelRunChunk
        ''' <summary>
        ''' Per-consignment data. The first fields are copied from the query row. OnManifestID is
        ''' set by the scan of existing manifest lines, eManifestType by the physical-status
        ''' mapping, and the tracking list and common location type by GetConsignmentPlans.
        ''' </summary>
        Class ConsignDetail
            Public ID As Long
            Public DropSequence As Integer
            Public ConsignmentNumber As String = ""
            Public PickupDepotID As Long
            Public DeliveryDepotID As Long
            Public DeliveryRunID As Long
            Public DeliveryDate As Date
            Public PhysStatus As eConsignOperStatus
            ''' <summary>
            ''' Stays Nothing until GetConsignmentPlans succeeds. Both attach loops skip a detail
            ''' whose list is Nothing.
            ''' </summary>
            Public lstConsignmentTrackingID As List(Of Long)
            Public eCommonLocationRefType As e_LocationReferenceType
            ''' <summary>
            ''' Zero means the consignment is treated as not sitting on a pickup-or-delivery
            ''' manifest. Only a pickup-or-delivery line on a non-auto-delivery consignment sets it
            ''' to a manifest ID.
            ''' </summary>
            Public OnManifestID As Long
            Public eManifestType As e_ManifestType
            Public AutoPickup As Boolean
            Public AutoDelivery As Boolean
        End Class
        Public DeliveryRunID As Long
        Public DeliveryRunCode As String
        Public DeliveryRunDepotID As Long
        Public DeliveryDate As Date

        ''' <summary>
        ''' Keyed by job type. Indexing a job type that was never added throws KeyNotFoundException,
        ''' so callers set SetManifestJobType before reading or adding.
        ''' </summary>
        Public dicValidConsignment As New Dictionary(Of e_ManifestJobType, List(Of ConsignDetail))
        Public dicTemplateNotFound As New Dictionary(Of e_ManifestJobType, List(Of ConsignDetail))

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Seeds both dictionaries with an empty list for the first job type, so the first
        ''' consignment can be added straight away. A second Add of the same key would throw, so
        ''' later job types go through SetManifestJobType instead.
        ''' </summary>
        Public Sub New(ByVal eManJobType As e_ManifestJobType)
            If dicValidConsignment Is Nothing Then
                dicValidConsignment = New Dictionary(Of e_ManifestJobType, List(Of ConsignDetail))
            End If
            If dicTemplateNotFound Is Nothing Then
                dicTemplateNotFound = New Dictionary(Of e_ManifestJobType, List(Of ConsignDetail))
            End If
            dicValidConsignment.Add(eManJobType, New List(Of ConsignDetail))
            dicTemplateNotFound.Add(eManJobType, New List(Of ConsignDetail))
        End Sub

        ''' <summary>
        ''' Write-only and idempotent: assigning a job type adds an empty list to whichever
        ''' dictionary lacks it and leaves existing lists untouched. Assigning both emjPickup and
        ''' emjDelivery guarantees all four lists exist before counts are read.
        ''' </summary>
        Public WriteOnly Property SetManifestJobType() As e_ManifestJobType
            Set(value As e_ManifestJobType)
                If Not dicTemplateNotFound.Keys.Contains(value) Then
                    dicTemplateNotFound.Add(value, New List(Of ConsignDetail))
                End If
                If Not dicValidConsignment.Keys.Contains(value) Then
                    dicValidConsignment.Add(value, New List(Of ConsignDetail))
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Accumulates across calls when the same instance is passed in again. Within
    ''' CreateManifestsWithDeliveryRuns, only iConsignmentsProcessed, iConsignmentsError,
    ''' lstManifests and sMessage are written.
    ''' </summary>
    Public Class AutoManifestResults
        Public Property iConsignmentsProcessed As Integer
        Public Property iConsignmentsSkipped As Integer
        Public Property iConsignmentsError As Integer
        Public Property iConsignmentsCompleted As Integer
        ''' <summary>
        ''' Holds the distinct IDs of the manifests that consignments were attached to, whether
        ''' newly created or reused.
        ''' </summary>
        Public Property lstManifests As New List(Of Long)
        Public Property sMessage As String = ""
    End Class

    ''' <summary>
    ''' Returns one row per listed consignment that resolves to a delivery run, with localized run
    ''' and depot names and the physical status enum taken from the Param NumField1. A consignment
    ''' passes if any one of three branches holds: no pre-delivery and delivery date in the window;
    ''' pre-delivery completed and book-in date in the window; or auto-delivery and pickup date in
    ''' the window.
    ''' </summary>
    Private Shared Function GetSQL_ConsignmentsWithManifestingInfo(lstConIDs As List(Of Long), typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                            iDaysBeforeDelivery As Integer, iDaysInAdvanceDelivery As Integer, iDaysInAdvancePickup As Integer) As String
        Dim sql As String = ""
        Try
            ' The derived DeliveryDate uses the pre-delivery book-in date when pre-delivery is
            ' required. The run, drop sequence and code come from the sender for stock orders or
            ' auto-delivery consignments, and from the receiver otherwise.
            sql += " SELECT 
	  Lines.* 
	, ISNULL(DR_ML.Code, DR.Code) AS DeliveryRunCode
	, ISNULL(DR_ML.Description, DR.Description) AS DeliveryRunDesc 
	, DR.DepotID AS DeliveryRunDepotID 
	, ISNULL(PKDEP_ML.Code, PKDEP.Code) AS PickupDepotCode 
	, ISNULL(PKDEP_ML.Name, PKDEP.Name) AS PickupDepotName 
	, ISNULL(DELDEP_ML.Code, DELDEP.Code) AS DeliveryDepotCode 
	, ISNULL(DELDEP_ML.Name, DELDEP.Name) AS DeliveryDepotName 
	, PSTATUS.Code AS PhysicalStatusCode 
	, PSTATUS.Description AS PhysicalStatusDesc 
	, PSTATUS.Numfield1 AS PhysicalStatusEnum 
 FROM (
	SELECT 
         CN.ID 
		, CN.Consignment_Number 
		, CN.Consignment_Reference 
		, CASE WHEN CN.RequiresPreDelivery = 0 THEN CN.DeliveryDate ELSE CAST(PreDeliveryBookinDate AS Date) END AS DeliveryDate 
		, CN.PickupDate 
		, CN.SenderID 
		, CN.AutoPickup 
		, CN.PickupDepotID 
		, CN.DeliveryDepotID 
		, CN.ReceiverID 
		, CN.AutoDelivery 
		, CN.PhysicalStatusID 
		, CASE WHEN CN.StockOrderID > 0 OR CN.AutoDelivery = 1 THEN Sndr.DeliveryRunID ELSE Rcvr.DeliveryRunID END AS DeliveryRunID 
		, CASE WHEN CN.StockOrderID > 0 OR CN.AutoDelivery = 1 THEN Sndr.DropSequence ELSE Rcvr.DropSequence END AS DropSequence 
  		, CASE WHEN CN.StockOrderID > 0 OR CN.AutoDelivery = 1 THEN Sndr.Code ELSE Rcvr.Code END AS SRCode 
	FROM TMS_Consignment CN 
	LEFT JOIN SenderReceiver Rcvr ON Rcvr.ID = CN.ReceiverID  
	LEFT JOIN SenderReceiver Sndr ON Sndr.ID = CN.SenderID 
	WHERE CN.ID IN (" & String.Join(",", lstConIDs) & ") 
	AND ((CN.RequiresPreDelivery = 0 "
            ' Delivery window. With days-before 1 and days-in-advance 3 on a Monday, it keeps
            ' Tuesday to Thursday inclusive. With only days-before set, it keeps exactly that day.
            ' With days-before 0, no date condition is added, so every non-pre-delivery
            ' consignment in the list matches this branch.
            If iDaysBeforeDelivery > 0 And iDaysInAdvanceDelivery > 0 Then
                sql += " AND CAST(CN.DeliveryDate AS Date) >= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery)) & " AND CAST(CN.DeliveryDate AS Date) <= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysInAdvanceDelivery))
            ElseIf iDaysBeforeDelivery > 0 Then
                sql += " AND CAST(CN.DeliveryDate AS Date) = " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery))
            End If
            ' Closes the non-pre-delivery branch and opens the completed pre-delivery branch,
            ' which tests the book-in date instead of the delivery date.
            sql += ")
        OR (CN.PreDeliveryCompleted = 1 AND CAST(PreDeliveryBookinDate AS Date) "
            ' Uses the same window rules as the delivery date, except that with days-before 0 it
            ' keeps book-in dates from today onward instead of adding no condition.
            If iDaysBeforeDelivery > 0 And iDaysInAdvanceDelivery > 0 Then
                sql += " >= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery)) & " AND CAST(PreDeliveryBookinDate AS Date) <= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysInAdvanceDelivery))
            ElseIf iDaysBeforeDelivery > 0 Then
                sql += " = " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery))
            Else
                sql += " >= " & typConnection.dbcConnector.Date2SQL(Today)
            End If
            ' Auto-delivery branch. It applies the pickup advance setting to the pickup date but
            ' starts from the same days-before offset as the delivery window.
            sql += ")
	OR (CN.AutoDelivery = 1 "
            ' With days-before 1 and pickup advance 2 on a Monday, pickups dated Tuesday or
            ' Wednesday are kept. With days-before 0, no pickup-date condition is added.
            If iDaysBeforeDelivery > 0 And iDaysInAdvancePickup > 0 Then
                sql += " AND CAST(CN.PickupDate AS Date) >= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery)) & " AND CAST(CN.PickupDate AS Date) <= " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysInAdvancePickup))
            ElseIf iDaysBeforeDelivery > 0 Then
                sql += " AND CAST(CN.PickupDate AS Date) = " & typConnection.dbcConnector.Date2SQL(Today.AddDays(iDaysBeforeDelivery))
            End If
            ' The outer filter drops rows whose run is null or 0. Consignments whose chosen sender
            ' or receiver has no delivery run therefore never reach the grouping loop.
            sql += "))
 ) AS Lines 
 LEFT JOIN DeliveryRun DR ON DR.ID = Lines.DeliveryRunID 
 LEFT JOIN DeliveryRun_ML DR_ML ON DR_ML.DeliveryRunID = DR.ID AND DR_ML.LanguageID = " & sysInfo.CurrentLanguageID & "
 LEFT JOIN TMS_Depot PKDEP ON PKDEP.ID = Lines.PickupDepotID 
 LEFT JOIN TMS_Depot_ML PKDEP_ML ON PKDEP_ML.DepotID = PKDEP.ID AND PKDEP_ML.LanguageID = " & sysInfo.CurrentLanguageID & "
 LEFT JOIN TMS_Depot DELDEP ON DELDEP.ID = Lines.DeliveryDepotID 
 LEFT JOIN TMS_Depot_ML DELDEP_ML ON DELDEP_ML.DepotID = DELDEP.ID AND DELDEP_ML.LanguageID = " & sysInfo.CurrentLanguageID & "
 LEFT JOIN Param PSTATUS ON PSTATUS.Param = 'CONSIGN_OPER_STATUS' AND PSTATUS.ID = Lines.PhysicalStatusID 
 WHERE ISNULL(Lines.DeliveryRunID, 0) > 0 "
            ' Ordering by run ID first keeps rows of the same run together. This lets the caller
            ' reload its cached delivery run only when the ID changes.
            sql += " ORDER BY ISNULL(Lines.DeliveryRunID, 0) "
            ' When both advance settings are positive, the delivery-date order wins and pickup
            ' date is not used for sorting.
            If iDaysInAdvanceDelivery > 0 Then
                sql += ", DeliveryDate "
            ElseIf iDaysInAdvancePickup > 0 Then
                sql += ", PickupDate "
            End If
            ' Drop sequence and sender/receiver code give the final order inside a run and date.
            ' Nulls sort as 0 and as an empty code.
            sql += " , ISNULL(Lines.DropSequence, 0), ISNULL(Lines.SRCode, '') "
        Catch ex As Exception
            ' On failure, returns a call to LogCriticalError in place of the query, so the
            ' caller's dataset request runs that statement with the method name. The exception
            ' also goes to Err_Handler.
            sql = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sql
    End Function

    ''' <summary>
    ''' Returns True only after every chunk has been handled. Empty input, no matching rows, a query
    ''' error, the operator answering No, no valid chunk, or an exception all leave it False.
    ''' </summary>
    Private Shared Function CreateManifestsWithDeliveryRuns(ByVal lstConIDs As List(Of Long), typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                            Optional ByVal typTaskHeader As LANTAVIA.Entities.cls_TaskHeader = Nothing,
                                                            Optional ByRef typAutoManifestResults As AutoManifestResults = Nothing) As Boolean
        Dim bRtn As Boolean = False
        Try
            ' Passing a task header marks a scheduled run: message boxes are suppressed and the
            ' texts are appended to typAutoManifestResults.sMessage.
            Dim bRunningInScheduler As Boolean = If(typTaskHeader Is Nothing, False, True)
            Dim clsDefVar As New clsDefaultValueVar(typConnection, "MANIFEST")
            ' Days-before is the offset from today used by both the query window and the date on
            ' which manifests are searched for or created.
            Dim iNumDaysbeforeAutoManifest As Integer = clsDefVar.GetValue_DefaultValue("NUM_DAYS_BEFORE_AUTO_MANIFEST")
            Dim iDefNumDaysInAdvance As Integer = clsDefVar.GetValue_DefaultValue("CREATE_NUM_DAYS_IN_ADVANCE")
            Dim iDayInAdvancePickup As Integer = clsDefVar.GetValue_DefaultValue("CREATE_NUM_DAYS_IN_ADVANCE_PICKUP")
            Dim bHide_NUM_DAYS_BEFORE_AUTO_MANIFEST As Boolean = clsDefVar.GetValue_HideValue("NUM_DAYS_BEFORE_AUTO_MANIFEST")

            ' When days-before is positive and its hide flag is set, Friday adds two days. For
            ' example, 1 becomes 3, so a Friday run targets Monday.
            If iNumDaysbeforeAutoManifest > 0 And bHide_NUM_DAYS_BEFORE_AUTO_MANIFEST = True Then
                If Today.DayOfWeek = DayOfWeek.Friday Then iNumDaysbeforeAutoManifest += 2
            End If

            ' Caches the last delivery run loaded. Because rows arrive ordered by run ID, a reload
            ' happens only when the run ID changes.
            Dim typPreviousDeliveryRunCached As New LANTAVIA.Entities.cls_DeliveryRun
            ' The parameter is ByRef, so a results object created here is visible to the caller.
            If typAutoManifestResults Is Nothing Then typAutoManifestResults = New AutoManifestResults
            ' An empty or missing list shows clsAutoManifest_2 when interactive and returns False
            ' through ExitPoint.
            If lstConIDs Is Nothing OrElse lstConIDs.Count = 0 Then
                ' nothing to do
                ' show error that no consignments need to have auto manifest run
                If Not bRunningInScheduler Then typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_2", vbOKOnly + vbApplicationModal)
                GoTo ExitPoint
            Else
                ' get consignments list
                Dim dsConsignments As DataSet =
                    typConnection.dbcConnector.GetDataSet(GetSQL_ConsignmentsWithManifestingInfo(lstConIDs, typConnection,
                                                                                                iNumDaysbeforeAutoManifest, iDefNumDaysInAdvance, iDayInAdvancePickup))
                ' DatasetIsEmpty is tri-state. True_ means nothing fell inside the date windows
                ' and gives the same message as empty input. Error_ reports the connector's stored
                ' exception and then clears it on the connector.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsConsignments)
                    Case LANTAVIA.Enums.TrueFalseErrorType.True_
                        If Not bRunningInScheduler Then typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_2", vbOKOnly + vbApplicationModal)
                        GoTo ExitPoint
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                        typConnection.dbcConnector.ClearErrorException()
                        GoTo ExitPoint
                End Select
                Dim bPreventAutoManifestBackorder As Boolean
                ' This client preference is passed to GetConsignmentPlans as its
                ' backorder-exclusion flag.
                If clsClientPreferences.GetClientPrefDefaultID("PREVENT_AUTO_MANIFEST_BACKORDER", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    bPreventAutoManifestBackorder = True
                End If
                ' Copied onto each manifest before its document delivery dates are updated.
                Dim bUpdateDeliveryDoc As Boolean = (clsDefVar.GetValue_DefaultValue("UPDATE_CN_DEL_DATE") = clsYesNoVar.Yes(typConnection))

                ' Chunks are matched on run ID plus delivery date, so one run spread over several
                ' dates yields several chunks and possibly several manifests.
                Dim lstDelRuns As New List(Of DelRunChunk)
                For Each rowConsignment As DataRow In dsConsignments.Tables(0).Rows
                    Dim conDetails As New DelRunChunk.ConsignDetail

                    ' The consignment's existing manifest lines. These decide whether it already
                    ' sits on a manifest that blocks re-manifesting.
                    Dim dr() As DataRow =
                        clsManifestLine.GetManifestLinesAsDataRows(" ConsignmentID = " & rowConsignment("ID").ToString(), typConnection)

                    ' These are direct casts from the row. A DBNull in any of these columns raises
                    ' an exception, which the outer Catch handles by ending the whole run.
                    conDetails.ID = rowConsignment("ID")
                    conDetails.DropSequence = rowConsignment("DropSequence")
                    conDetails.PhysStatus = rowConsignment("PhysicalStatusEnum")
                    conDetails.ConsignmentNumber = rowConsignment("Consignment_Number")
                    conDetails.DeliveryDepotID = rowConsignment("DeliveryDepotID")
                    conDetails.DeliveryDate = rowConsignment("DeliveryDate")
                    conDetails.PickupDepotID = rowConsignment("PickupDepotID")
                    conDetails.DeliveryRunID = rowConsignment("DeliveryRunID")
                    conDetails.AutoPickup = rowConsignment("AutoPickup")
                    conDetails.AutoDelivery = rowConsignment("AutoDelivery")

                    ' Reloads the run only on an ID change, which relies on the query's ordering
                    ' by run ID.
                    If typPreviousDeliveryRunCached.ID <> conDetails.DeliveryRunID Then
                        typPreviousDeliveryRunCached = clsDeliveryRun.GetDeliveryRun(conDetails.DeliveryRunID, typConnection)
                    End If

                    ' cns98329
                    ' Set the start time for auto manifest on the delivery run
                    '   when it is a daily delivery run then it will only manifest on deliveries between
                    '   a certain time of day
                    Dim dtTimeNow As Date = Now
                    ' The default window is the whole current day. A run's AutoManifestTimeFrom/To
                    ' contribute only their time of day, joined to today's date. For example, with
                    ' 06:00 to 14:00, a call at 15:10 skips every consignment of that run.
                    Dim dtTimeFrom As Date = CDate(Format(dtTimeNow, "yyyy/MM/dd") & " 00:00:00")
                    Dim dtTimeTo As Date = CDate(Format(dtTimeNow, "yyyy/MM/dd") & " 23:59:59")
                    If gcmlFunction.ValidDate(typPreviousDeliveryRunCached.AutoManifestTimeFrom) Then dtTimeFrom = CDate(Format(dtTimeNow, "yyyy/MM/dd") & " " & Format(typPreviousDeliveryRunCached.AutoManifestTimeFrom, "HH:mm:ss"))
                    If gcmlFunction.ValidDate(typPreviousDeliveryRunCached.AutoManifestTimeTo) Then dtTimeTo = CDate(Format(dtTimeNow, "yyyy/MM/dd") & " " & Format(typPreviousDeliveryRunCached.AutoManifestTimeTo, "HH:mm:ss"))
                    If dtTimeNow < dtTimeFrom Or dtTimeNow > dtTimeTo Then Continue For

                    ' Lines are scanned in ascending numeric ManifestType. A delivery line, or a
                    ' pickup-or-delivery line on an auto-delivery consignment, resets OnManifestID
                    ' to 0 and stops the scan. A pickup line resets it and continues. Any other
                    ' pickup-or-delivery line stores its ManifestID, which a later line can still
                    ' overwrite.
                    If dr.ToList.Count > 0 Then
                        conDetails.OnManifestID = 0
                        For Each mlRow In dr.OrderBy(Function(x) x.Field(Of Integer)("ManifestType"))
                            ' to allow manifesting of pickups across midnight
                            ' rowConsignments are created off the underlying physical Status 
                            '  but 
                            '  if any manifests are in Depot or Driver status ignore all pickups in a Task, do not look for others
                            '  but we are generating tasks off the physical position there not the enum_tracking position.
                            '  So a consignemnt can be assigned to a pickup task and have status 0 (pickup) but its tracking status may be enum_tracking_status.inwarehouse
                            Dim sConSTatus As String =
                                clsParamVar.GetEnum(typConnection, "TRACKING_STATUS", mlRow("LineStatusID"), LANTAVIA.Enums.ReturnTypes.NumField1)
                            Select Case CType(mlRow("ManifestType"), e_ManifestType)
                                Case e_ManifestType.emtDelivery
                                    conDetails.OnManifestID = 0
                                    Exit For
                                Case e_ManifestType.emtPickup
                                    conDetails.OnManifestID = 0
                                Case e_ManifestType.emtPickupOrDelivery
                                    If conDetails.AutoDelivery = True Then
                                        conDetails.OnManifestID = 0
                                        Exit For
                                    End If
                                    conDetails.OnManifestID = mlRow("ManifestID")
                                Case Else
                            End Select
                        Next

                        ' Applies only when the consignment sits on a manifest and its pickup and
                        ' delivery depots differ. If that manifest is in transit or arrived at the
                        ' consignment's own delivery depot, a non-auto-delivery consignment is
                        ' skipped entirely, while an auto-delivery one carries on to be manifested
                        ' for delivery.
                        If conDetails.OnManifestID > 0 AndAlso Not conDetails.PickupDepotID = conDetails.DeliveryDepotID Then
                            Dim typMan As LANTAVIA.Entities.cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(conDetails.OnManifestID, typConnection)
                            If (typMan._StatusNumeric = e_ManifestStatus.InTransit Or typMan._StatusNumeric = e_ManifestStatus.Arrived) _
                                And typMan.ToDepotID = conDetails.DeliveryDepotID Then
                                If conDetails.AutoDelivery = True Then
                                    ' start of cns89162 - if consignment is auto delivery then  
                                    ' do not flag backorder for these consignments
                                    ' just manifest on delivery, exclude from this manifest 
                                Else
                                    ' end of cns89162 -                              
                                    ' Consignment has been delivered, do not manifest again to depot
                                    ' show error and skip
                                    ' need to run a physical status fixup process if this has happened
                                    Continue For
                                End If
                            End If
                        End If
                    End If
                    ' cns89162
                    ' prevent auto manifest backorder
                    If Not GetConsignmentPlans(typConnection, conDetails, bPreventAutoManifestBackorder) Then
                        ' cns61936
                        ' this consignment is preventing other consignments from processing
                        ' it must exit
                        clsCommonFunctions.DebugWriteline("Hmmmmm lConsignmentTrackingIDs not found for Consignment ID " & conDetails.ID & "  Number " & conDetails.ConsignmentNumber)
                        ' GetConsignmentPlans returned False, either because there are no open
                        ' plans or because they span more than one location reference type. The
                        ' consignment is left out and the loop moves on, so one such consignment
                        ' does not stop the others.
                        Continue For
                    Else
                        Dim eManJobType As e_ManifestJobType
                        ' Maps physical status to line type and job. Delivery, InWarehouse and
                        ' Void become pickup-or-delivery lines on a delivery job. Pickup becomes a
                        ' pickup line on a pickup job. Any other status is skipped.
                        Select Case conDetails.PhysStatus
                            Case eConsignOperStatus.Delivery '   = 2,
                                ' if consignment is on a delivery and the items' current location
                                ' is that of its delivery depot do not auto Manifest - 
                                ' it will already have a delivery physical status
                                ' only Create the Manifest if the current depot does not equal the delivery depot
                                If conDetails.PickupDepotID = conDetails.DeliveryDepotID Then Continue For
                                ' Reached only when the pickup and delivery depots differ.
                                ' Same-depot delivery consignments are skipped one line above.
                                conDetails.eManifestType = e_ManifestType.emtPickupOrDelivery
                                eManJobType = e_ManifestJobType.emjDelivery

                            Case eConsignOperStatus.InWarehouse, eConsignOperStatus.Void '  = 3   = 4
                                ' return or change location CNS49239
                                conDetails.eManifestType = e_ManifestType.emtPickupOrDelivery
                                eManJobType = e_ManifestJobType.emjDelivery
                            Case eConsignOperStatus.Pickup  '   = 0
                                ' The DO_NOT_AUTO_MANIFEST_PICKUPS setting drops every
                                ' pickup-status consignment before it is grouped.
                                If clsDefVar.GetValue_DefaultValue("DO_NOT_AUTO_MANIFEST_PICKUPS") = clsYesNoVar.Yes(typConnection) Then Continue For

                                ' set the Manifest type for a consignment into the dictionary of consignment details
                                conDetails.eManifestType = e_ManifestType.emtPickup
                                eManJobType = e_ManifestJobType.emjPickup
                            Case Else
                                Continue For
                        End Select

                        ' The template filter depends on the job type (see GetManTemplateQuery). A
                        ' template with ID 0 routes the consignment to dicTemplateNotFound instead
                        ' of dicValidConsignment.
                        Dim sTemplateQuery As String = GetManTemplateQuery(typConnection, eManJobType, conDetails.DeliveryRunID, Val(rowConsignment("DeliveryRunDepotID").ToString()))
                        Dim typManifestTemplate As LANTAVIA.Entities.cls_TMS_ManifestTemplate =
                                clsTMS_ManifestTemplate.GetTMS_Manifest(sTemplateQuery, typConnection)
                        ' Finds the chunk for this run and delivery date. If there is none, the
                        ' run ID is treated as missing and a new chunk is built from the row.
                        Dim typDelRunChunk As DelRunChunk =
                                (From x As DelRunChunk In lstDelRuns
                                 Where x.DeliveryRunID = conDetails.DeliveryRunID And
                                       x.DeliveryDate = conDetails.DeliveryDate).FirstOrDefault
                        If typDelRunChunk Is Nothing OrElse typDelRunChunk.DeliveryRunID = 0 Then
                            ' missing delivery run,  add a chunk with code
                            Dim newDelRunChunk As New DelRunChunk(eManJobType)
                            newDelRunChunk.DeliveryRunID = conDetails.DeliveryRunID
                            newDelRunChunk.DeliveryRunDepotID = Val(rowConsignment("DeliveryRunDepotID").ToString())
                            newDelRunChunk.DeliveryRunCode = rowConsignment("DeliveryRunCode").ToString()
                            newDelRunChunk.DeliveryDate = conDetails.DeliveryDate.Date

                            ' A consignment without a template is still grouped, so its run can be
                            ' reported, but it is never attached.
                            If typManifestTemplate.ID = 0 Then
                                ' MANIFEST TEMPLATE NOT FOUND
                                ' show message that Manifest template was not found for a particular consignment
                                newDelRunChunk.dicTemplateNotFound(eManJobType).Add(conDetails)
                            Else
                                newDelRunChunk.dicValidConsignment(eManJobType).Add(conDetails)
                            End If
                            lstDelRuns.Add(newDelRunChunk)
                        Else
                            ' Ensures this job type's lists exist on a chunk created for the other
                            ' job type. Otherwise the Add below would throw KeyNotFoundException.
                            typDelRunChunk.SetManifestJobType = eManJobType
                            If typManifestTemplate.ID = 0 Then
                                ' MANIFEST TEMPLATE NOT FOUND
                                ' show message that Manifest template was not found for a particular consignment
                                typDelRunChunk.dicTemplateNotFound(eManJobType).Add(conDetails)
                            Else
                                typDelRunChunk.dicValidConsignment(eManJobType).Add(conDetails)
                            End If
                        End If

                    End If
                Next

                ' Builds one summary line per chunk that has valid consignments, plus
                ' template-missing notes for chunks that have none.
                Dim sMissingDeliveryRuns As String = ""
                Dim sMissingManifestTemplates As String = ""
                ' Now construct the message to the operator showing results

                ' cns88820 - moved to add to existing manifest
                Dim eStatus As Long =
                    clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0, LANTAVIA.Enums.ReturnTypes.NumField1)

                ' When this setting is off, every chunk gets a newly created manifest.
                Dim bAddManifestsToExisting As Boolean = False
                If clsDefVar.GetValue_DefaultValue("ADD_TO_EXISTING_MANIFEST") = clsYesNoVar.Yes(typConnection) Then
                    bAddManifestsToExisting = True
                End If

                ' Setting both job types first guarantees all four list lookups below succeed.
                For Each typDelRun As DelRunChunk In lstDelRuns
                    typDelRun.SetManifestJobType = e_ManifestJobType.emjPickup
                    typDelRun.SetManifestJobType = e_ManifestJobType.emjDelivery

                    Dim iDeliveryCount As Integer = typDelRun.dicValidConsignment(e_ManifestJobType.emjDelivery).Count
                    Dim iDeliveryCountNOTValid As Integer = typDelRun.dicTemplateNotFound(e_ManifestJobType.emjDelivery).Count
                    Dim iPickupCount As Integer = typDelRun.dicValidConsignment(e_ManifestJobType.emjPickup).Count
                    Dim iPickupCountNOTValid As Integer = typDelRun.dicTemplateNotFound(e_ManifestJobType.emjPickup).Count
                    ' For example, 3 valid deliveries and 2 valid pickups give "Delivery Run: X, 5
                    ' consignment(s)". Template-missing counts are reported only for chunks with
                    ' no valid consignment.
                    Dim iCount As Integer = iDeliveryCount + iPickupCount
                    Dim iCountNotValid As Integer = iDeliveryCountNOTValid + iPickupCountNOTValid
                    If iCount > 0 Then
                        sMissingDeliveryRuns += String.Format("Delivery Run: {0}, {1} consignment(s)", typDelRun.DeliveryRunCode, iCount) & vbCrLf
                    Else
                        ' the else condition may never occur
                        If iCountNotValid > 0 Then
                            ' The first template note is preceded by a blank line, which separates
                            ' it from the run list.
                            If sMissingManifestTemplates = "" Then sMissingManifestTemplates += vbCrLf
                            sMissingManifestTemplates += String.Format("(Delivery Run: {0}, missing Manifest template for {1} consignment(s))", typDelRun.DeliveryRunCode, iCountNotValid) & vbCrLf
                        End If
                    End If
                Next
                ' These count chunks, not consignments. For example, two runs with deliveries and
                ' one with pickups give 2 and 1, which selects clsAutoManifest_3.
                Dim iDeliveryCountOK As Integer = lstDelRuns.Where(Function(x) x.dicValidConsignment(e_ManifestJobType.emjDelivery).Count > 0).Count
                Dim iPickupCountOK As Integer = lstDelRuns.Where(Function(x) x.dicValidConsignment(e_ManifestJobType.emjPickup).Count > 0).Count

                Dim sManifestCounts As String = ""
                If iDeliveryCountOK > 0 And iPickupCountOK > 0 Then
                    sManifestCounts = typConnection.chlHandler.GetMLMessage("clsAutoManifest_3", iPickupCountOK, iDeliveryCountOK)
                Else
                    If iDeliveryCountOK > 0 Then
                        sManifestCounts = typConnection.chlHandler.GetMLMessage("clsAutoManifest_4", iDeliveryCountOK)
                    ElseIf iPickupCountOK > 0 Then
                        sManifestCounts = typConnection.chlHandler.GetMLMessage("clsAutoManifest_5", iPickupCountOK)
                    End If
                End If

                ' Interactive runs ask Yes/No, and No exits with False. Scheduled runs append the
                ' summary and proceed. If no chunk has a valid consignment, both modes exit, and
                ' only interactive runs show the template notes.
                If iDeliveryCountOK > 0 Or iPickupCountOK > 0 Then
                    Dim nVal As MsgBoxResult
                    If bRunningInScheduler Then
                        typAutoManifestResults.sMessage += vbCrLf & typConnection.chlHandler.GetMLMessage("clsAutoManifest_7",
                                                                            sManifestCounts, sMissingDeliveryRuns & sMissingManifestTemplates)
                    Else
                        nVal = typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_1", vbYesNo, sManifestCounts, sMissingDeliveryRuns & sMissingManifestTemplates)
                    End If
                    ' nVal is set only in interactive mode, which is why the test also checks that
                    ' the run is not scheduled.
                    If Not bRunningInScheduler AndAlso nVal = vbNo Then GoTo ExitPoint
                Else
                    ' no Manifest should be created ?
                    If Not bRunningInScheduler Then typConnection.chlHandler.MLMsg_Handler("clsAutoManifest_2", vbOKOnly + vbApplicationModal, sMissingManifestTemplates)
                    GoTo ExitPoint
                End If

                ' From here on, manifests are written.
                clsCommonFunctions.DebugWriteline("Manifests to be created " & vbCrLf & sMissingDeliveryRuns & sMissingManifestTemplates)
                ' if there are deliveryRow(s) and/or PickupRow(s) AND the user has said they want them to be manifested
                '   create Manifest Headers and assign the lines to the associated Manifest headers

                Dim tp As New clsTrackingParams(typConnection)
                ' Carries the target manifest across the steps for each chunk. It is filled by the
                ' reuse search or by CreateManifest.
                Dim lManifestID As Long
                For Each typDelRun As DelRunChunk In lstDelRuns
                    Dim dbMan As New LANTAVIA.Entities.cls_TMS_Manifest
                    Dim bNewManCreated As Boolean = False

                    ' Skips chunks whose consignments all lacked templates.
                    If typDelRun.dicValidConsignment(e_ManifestJobType.emjDelivery).Count = 0 And
                    typDelRun.dicValidConsignment(e_ManifestJobType.emjPickup).Count = 0 Then Continue For
                    ' can make creation of Manifest header take newest time stamp of all lines assigned to the delivery RUN,
                    '   Manifest as a max datestamp column and just update the date
                    Dim iSeqNum As Integer = 0
                    For Each cd As DelRunChunk.ConsignDetail In typDelRun.dicValidConsignment(e_ManifestJobType.emjPickup).OrderBy(Function(x) x.DropSequence)
                        If cd.lstConsignmentTrackingID IsNot Nothing Then
                            If clsTMS_Manifest.SetConsignmentToManifest(iSeqNum, cd.lstConsignmentTrackingID, lManifestID, 0, cd.eManifestType, tp, typConnection) Then
                                iSeqNum += cd.lstConsignmentTrackingID.Count

                            End If
                        End If
                    Next

                    ' Reset before the reuse search so that a miss falls through to creating a new
                    ' manifest.
                    lManifestID = 0
                    ' Reuse looks for a manifest on the same run with both From and To depot equal
                    ' to the run depot, entered on dDate, in status eStatus, with a pick list
                    ' never printed. The newest ID wins.
                    If bAddManifestsToExisting Then
                        Dim dDate As Date
                        Dim DeliveryRunDateWhereClause As String = " WHERE DeliveryRunID = " & CStr(typDelRun.DeliveryRunID) &
                            " AND FromDepotID = " & CStr(typDelRun.DeliveryRunDepotID) & " AND ToDepotID = " & CStr(typDelRun.DeliveryRunDepotID)
                        ' get the current active Manifest, with current date = Today for the delivery run
                        Select Case iDefNumDaysInAdvance
                            ' A zero advance setting uses today. Otherwise the date is the
                            ' delivery date minus days-before, including any Friday adjustment.
                            ' For example, a Thursday delivery with days-before 1 searches
                            ' Wednesday.
                            Case 0
                                dDate = Today

                            Case Else
                                dDate = typDelRun.DeliveryDate.AddDays(-1 * iNumDaysbeforeAutoManifest)
                        End Select
                        dbMan = clsTMS_Manifest.GetTMS_Manifest(DeliveryRunDateWhereClause &
                        " AND DateEntered > " & typConnection.dbcConnector.Date2SQL(dDate) &
                            " AND DateEntered < " & typConnection.dbcConnector.Date2SQL(dDate.AddDays(1)) &
                            " AND StatusID = " & eStatus & " AND PickListPrintCount = 0 " &
                            " ORDER BY ID DESC ", typConnection, True)

                        lManifestID = dbMan.ID
                        ' New lines continue after the existing ones. For example, if the largest
                        ' order position is 12, the first attached line starts at 13.
                        If lManifestID > 0 Then
                            iSeqNum = clsManifestLine.GetManifestLargestOrderPosition(lManifestID, typConnection)
                            iSeqNum += 1
                        End If
                    End If

                    ' No manifest to reuse, so one is created from the run's delivery template for
                    ' the run depot, dated by the same rule as the reuse search.
                    If lManifestID = 0 Then
                        bNewManCreated = True

                        ' Create a manifest template for this delivery run and the depot = delivery run depot
                        Dim typManifestTemplate As LANTAVIA.Entities.cls_TMS_ManifestTemplate =
                                clsTMS_ManifestTemplate.GetTMS_Manifest(GetManTemplateQuery(typConnection, e_ManifestJobType.emjDelivery, typDelRun.DeliveryRunID, typDelRun.DeliveryRunDepotID), typConnection)
                        ' Without a template, the chunk is skipped with no message and nothing
                        ' added to the results.
                        If typManifestTemplate.ID <= 0 Then Continue For

                        ' NOTE - cns88822
                        ' This line should never be executed as it should
                        ' should not be possible when manifesting manifesting existing if another manifest exists for this run then appending to that 
                        ' maybe there should be an option to create a new manifest besides the existing manifest for that run
                        ' because if the dateentered already exists then we dont put them on another manifest
                        ' Remark added as part of christmass change 2017

                        ' ok so new functionality should be assigned to an existing  manifest template
                        ' but maybe it is not added to the manifest that contains the lines but first manifest assigned on the template
                        ' perhaps control here to show a but as a second manifest created for a delivery run

                        Dim dDate As Date
                        Select Case iDefNumDaysInAdvance
                            Case 0
                                dDate = Today
                            Case Else
                                dDate = typDelRun.DeliveryDate.AddDays(-1 * iNumDaysbeforeAutoManifest)
                        End Select
                        ' If creation fails, this chunk is skipped and the next one is tried.
                        If Not clsTMS_ManifestTemplate.CreateManifest(typManifestTemplate.ID, dDate, typConnection, lManifestID) Then
                            Continue For
                        End If
                        ' Reloads the new manifest by ID so its number can be shown and its
                        ' delivery dates updated.
                        dbMan = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, True)
                        iSeqNum = 0
                    End If

                    ' Tells the document update below whether consignment delivery dates should
                    ' follow the manifest.
                    dbMan._UpdateDocumentDeliveryDates = bUpdateDeliveryDoc

                    Dim sMessageCode As String
                    ' clsAutoManifest_6 reports a new manifest and clsAutoManifest_8 reports
                    ' consignments added to an existing one.
                    If bNewManCreated = True Then
                        sMessageCode = "clsAutoManifest_6"
                    Else
                        sMessageCode = "clsAutoManifest_8"
                    End If
                    If bRunningInScheduler Then
                        typAutoManifestResults.sMessage += vbCrLf & typConnection.chlHandler.GetMLMessage(sMessageCode, dbMan.ManifestNumber)
                    Else
                        typConnection.chlHandler.MLMsg_Handler(sMessageCode, vbInformation, dbMan.ManifestNumber)
                    End If
                    ' Attaches valid delivery consignments in drop-sequence order. Each success
                    ' counts as processed and, when scheduled, lists the consignment number. Each
                    ' failure counts as an error and does not advance the sequence.
                    For Each cd As DelRunChunk.ConsignDetail In typDelRun.dicValidConsignment(e_ManifestJobType.emjDelivery).OrderBy(Function(x) x.DropSequence)
                        If cd.lstConsignmentTrackingID IsNot Nothing Then
                            If clsTMS_Manifest.SetConsignmentToManifest(iSeqNum, cd.lstConsignmentTrackingID, lManifestID, 0, cd.eManifestType, tp, typConnection) Then
                                typAutoManifestResults.iConsignmentsProcessed += 1
                                If bRunningInScheduler Then
                                    typAutoManifestResults.sMessage += vbCrLf & vbTab &
                                        typConnection.chlHandler.GetMLMessage("clsAutoManifest_9", cd.ConsignmentNumber)
                                End If
                            Else
                                typAutoManifestResults.iConsignmentsError += 1
                                Continue For
                            End If
                            ' The sequence advances by the number of tracking IDs attached. For
                            ' example, starting at 13, a consignment with 3 tracking IDs moves the
                            ' next one to 16.
                            iSeqNum += cd.lstConsignmentTrackingID.Count

                        End If
                    Next

                    ' Updates the documents' delivery dates from the manifest, using the flag set
                    ' above.
                    If Not clsTMS_Manifest.UpdateDocumentDeliveryDates(dbMan, typConnection, False) Then
                        bRtn = False
                    End If

                    ' Records each manifest only once, even when several chunks, such as one run
                    ' on different dates, land on the same reused manifest.
                    If Not typAutoManifestResults.lstManifests.Contains(dbMan.ID) Then
                        typAutoManifestResults.lstManifests.Add(dbMan.ID)
                    End If
                Next
                bRtn = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try

' Every GoTo jumps here with bRtn still False.
ExitPoint:
        Return bRtn

    End Function
    ''' <summary>
    ''' Builds the WHERE clause for the manifest template lookup.
    ''' </summary>
    Private Shared Function GetManTemplateQuery(typConnection As LANTAVIA.Interfaces.IConnectionVars, eManJobType As e_ManifestJobType,
                                                lDeliveryRunID As Long,
                                                lDeliveryRunDepotID As Long) As String
        Dim sql As String = ""
        Try
            Select Case eManJobType
                Case e_ManifestJobType.emjDelivery

                    ' A delivery template must belong to the run, and both its From and To depot
                    ' must equal the run depot, so pickups are not manifested onto a home base.
                    sql = " WHERE DeliveryRunID = " & lDeliveryRunID.ToString()
                    ' CNS49328 - 22/11/2017 Do not look for homebases
                    '   look only for Depots. 
                    ' A consignment that is on pickup should not be manifested on to a home base
                    ' A consignment on pickup, manifested to home base, then attached to delivery manifest to Depot
                    sql += " AND FromDepotID = " & lDeliveryRunDepotID.ToString() &
                        " AND ToDepotID = " & lDeliveryRunDepotID.ToString()
                ' A pickup job adds no condition and returns the string unchanged from its initial
                ' value.
                Case e_ManifestJobType.emjPickup

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sql
    End Function
    ''' <summary>
    ''' Loads the consignment's open plans (OutActualFlag = 0), excluding backorders when asked.
    ''' Succeeds only if they all share one location reference type; then it stores that type and
    ''' every plan ID on the detail.
    ''' </summary>
    Private Shared Function GetConsignmentPlans(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                ByRef typConDetails As DelRunChunk.ConsignDetail,
                                                bExcludeBackorders As Boolean) As Boolean
        Dim bRtn As Boolean = False
        Try
            Dim lstConsignPlans As List(Of LANTAVIA.Entities.cls_TMS_ConsignmentPlanning)
            ' The backorder flag is passed straight to GetConsignmentPlanning, which applies the
            ' exclusion.
            lstConsignPlans = clsConsignmentPlanning.GetConsignmentPlanning(
            "WHERE ConsignmentID = " & typConDetails.ID &
            " AND OutActualFlag = 0 ", typConnection, bExcludeBackorders)

            ' No open plans leaves bRtn False, so the caller skips the consignment.
            If lstConsignPlans Is Nothing OrElse lstConsignPlans.Count = 0 Then Exit Function

            ' What does the list of tracking IDs contain, is there a mixture in tracking statuses, a mixture of current locations
            ' can i accumulate into a list of unique LocationReferenceTypeIDs on their current location

            Dim lstLocationReferenceTypeIDs As List(Of Long) =
                (From t1 In lstConsignPlans
                 Select t1.LocationReferenceTypeID).Distinct.ToList

            ' Mixed locations fail. For example, plans with type IDs 5, 5 and 7 give two distinct
            ' values and return False.
            If lstLocationReferenceTypeIDs.Count <> 1 Then
                clsCommonFunctions.DebugWriteline("Hmmmmm")
                bRtn = False
                Exit Function
            Else

                ' Translates the single location type ID into the enum through the
                ' TRACKING_LOCATION NumField1.
                typConDetails.eCommonLocationRefType =
                        CType(clsParamVar.GetEnum(typConnection, "TRACKING_LOCATION", lstLocationReferenceTypeIDs.First, LANTAVIA.Enums.ReturnTypes.NumField1), e_LocationReferenceType)

                ' I want a list of all tracking plans child records associated with 
                ' that common current location
                typConDetails.lstConsignmentTrackingID = New List(Of Long)
                ' Every open plan ID becomes a tracking ID to attach, since all of them share the
                ' same location type.
                typConDetails.lstConsignmentTrackingID = lstConsignPlans.Select(Function(x) x.ID).ToList
                bRtn = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bRtn
    End Function

End Class
