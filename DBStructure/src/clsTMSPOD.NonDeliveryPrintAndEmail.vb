' Handles the server side of PDA delivery updates for clsTMSPOD in three parts: a batch that
' auto-delivers consignments picked up on given manifests, the processing of a PDA's queued
' non-delivery items, and POD output as PDF files or customer emails. ProcessNonDelivery reads the
' queued items for one PDAUID. It updates consignments, manifest lines, scan logs and events, then
' clears that PDAUID from the queue and hands back the consignments that need repricing through a
' ByRef list. The print and email routines take POD IDs, resolve each one to its consignments and
' act on each consignment. Several methods share the class-level _typConsignmentDefaults and
' create it on first use. The print routine also caches its output folder and filename format in
' shared fields.
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Imports DBStructure.clsTMSPOD
Imports System.Text
Imports LANTAVIA_DX_Controls.clsLANTAVIAPrintDocument
Imports System.Drawing.Printing
Imports DBStructure.clsTrackingParams

Partial Public Class clsTMSPOD

    ''' <summary>
    ''' Returns a T-SQL batch rather than running it. The batch selects the auto-delivery
    ''' consignments on the given manifests and runs dbo.DeliverConsignment once for each selected
    ''' consignment ID.
    ''' </summary>
    Private Shared Function GetSQL_AutoDeliverManifestPickups(lstManifests As List(Of Long), typConnection As IConnectionVars) As String
        Try

            Dim sbSQL As New StringBuilder

            sbSQL.AppendLine("DECLARE @DepotLocationID AS Bigint")
            sbSQL.AppendLine("DECLARE @DeliveredID AS Bigint")
            sbSQL.AppendLine("DECLARE @PODID AS Bigint")
            sbSQL.AppendLine("DECLARE @Consignments TABLE (ID Bigint, IsSplit Int)")
            sbSQL.AppendLine("DECLARE @ConsignmentID AS Bigint")
            ' The depot location type and the Delivered and POD status IDs are looked up in VB and
            ' written into the batch as literals, so the SQL itself needs no joins to the
            ' parameter tables.
            sbSQL.AppendLine("SET @DepotLocationID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3, ReturnTypes.NumField1))
            sbSQL.AppendLine("SET @DeliveredID = " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", CInt(eConsignOperStatus.Delivered), ReturnTypes.NumField1))
            sbSQL.AppendLine("SET @PODID = " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", CInt(eConsignOperStatus.POD), ReturnTypes.NumField1))

            sbSQL.AppendLine("INSERT INTO @Consignments")
            sbSQL.AppendLine("SELECT ConsignmentID, IsSplit FROM")
            sbSQL.AppendLine("( ")
            sbSQL.AppendLine("	SELECT ManifestLines.ConsignmentID, ManifestLines.IsSplit, ManifestLines.PhysicalStatusID")
            ' AllItemsAtFinalDepot is 1 when the consignment's item-line count is no more than its
            ' actual planning rows for items at the manifest's destination depot. For example, 3
            ' item lines with 3 such planning rows gives 1, and with only 2 rows gives 0. ISNULL
            ' defaults the value to 0.
            sbSQL.AppendLine("	, ISNULL((")
            sbSQL.AppendLine("		SELECT CASE WHEN")
            sbSQL.AppendLine("		(")
            sbSQL.AppendLine("			SELECT COUNT(*) FROM TMS_CNItemLine ")
            sbSQL.AppendLine("			INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID")
            sbSQL.AppendLine("			WHERE TMS_ConsignmentLine.ConsignmentID = ManifestLines.ConsignmentID")
            sbSQL.AppendLine("		)")
            sbSQL.AppendLine("	<= (")
            sbSQL.AppendLine("			select COUNT(*) FROM TMS_ConsignmentPlanning ")
            sbSQL.AppendLine("			WHERE ConsignmentID = Manifestlines.ConsignmentID")
            sbSQL.AppendLine("			AND CNItemLineID > 0")
            sbSQL.AppendLine("			AND InActualFlag = 1")
            sbSQL.AppendLine("			AND LocationReferenceTypeID = @DepotLocationID")
            sbSQL.AppendLine("			AND LocationReferenceID = ManifestLines.ToDepotID")
            sbSQL.AppendLine("		)")
            sbSQL.AppendLine("		THEN")
            sbSQL.AppendLine("			1")
            sbSQL.AppendLine("		ELSE")
            sbSQL.AppendLine("			0")
            sbSQL.AppendLine("		END), 0) AS AllItemsAtFinalDepot")
            sbSQL.AppendLine("	FROM")
            sbSQL.AppendLine("		(")
            ' Grouping collapses a consignment's manifest lines into one row. ToDepotID must equal
            ' the consignment's delivery depot, and the status comes from the consignment, so each
            ' group is one consignment. IsSplit is 1 when any of those lines names an individual
            ' item line (CNItemLineID > 0).
            sbSQL.AppendLine("			SELECT TMS_ManifestLine.ConsignmentID, CASE WHEN MAX(TMS_ManifestLine.CNItemLineID) > 0 THEN 1 ELSE 0 END AS IsSplit, TMS_Manifest.ToDepotID")
            sbSQL.AppendLine("			, TMS_Consignment.PhysicalStatusID")
            sbSQL.AppendLine("			FROM")
            sbSQL.AppendLine("				TMS_ManifestLine ")
            sbSQL.AppendLine("			INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID ")
            sbSQL.AppendLine("			INNER JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID ")
            sbSQL.AppendLine("			WHERE TMS_ManifestLine.ManifestID IN (" & String.Join(",", lstManifests) & ")")
            sbSQL.AppendLine("			AND TMS_ManifestLine.ManifestType IN(1, 2)")
            ' Only pickups qualify whose manifest ends at the consignment's delivery depot, whose
            ' consignment is flagged AutoDelivery, and whose status is not yet Delivered or POD.
            sbSQL.AppendLine("			AND TMS_Manifest.ToDepotID = TMS_Consignment.DeliveryDepotID ")
            sbSQL.AppendLine("			AND TMS_Consignment.AutoDelivery = 1")
            sbSQL.AppendLine("			AND TMS_Consignment.PhysicalStatusID NOT IN (@DeliveredID, @PODID)")
            sbSQL.AppendLine("			GROUP BY TMS_ManifestLine.ConsignmentID, TMS_Manifest.ToDepotID, TMS_Consignment.PhysicalStatusID")
            sbSQL.AppendLine("		) AS ManifestLines")
            'Only want to auto deliver consignments where there are no split items lines linked to the pickup manifest, or all items are at the final depot.
            sbSQL.AppendLine(") AS Consignments ")
            sbSQL.AppendLine("WHERE Consignments.IsSplit = 0 OR AllItemsAtFinalDepot = 1 ")

            ' A local cursor walks the chosen IDs so that the stored procedure runs once per row
            ' of @Consignments.
            sbSQL.AppendLine("DECLARE Csr Cursor LOCAL FOR")
            sbSQL.AppendLine("	SELECT ID FROM @Consignments")
            sbSQL.AppendLine("OPEN Csr")
            sbSQL.AppendLine("FETCH NEXT FROM Csr INTO @ConsignmentID")
            sbSQL.AppendLine("WHILE @@FETCH_STATUS = 0")
            sbSQL.AppendLine("BEGIN")
            sbSQL.AppendLine("	EXEC dbo.DeliverConsignment @consignmentID")
            sbSQL.AppendLine("	FETCH NEXT FROM Csr INTO @ConsignmentID")
            sbSQL.AppendLine("END")
            sbSQL.AppendLine("CLOSE Csr")
            sbSQL.AppendLine("DEALLOCATE Csr")

            GetSQL_AutoDeliverManifestPickups = sbSQL.ToString()

        Catch ex As Exception
            ' Even on failure the caller still gets executable SQL: a call that logs a critical
            ' error under this method's name instead of delivering anything.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
        End Try
    End Function

    ''' <summary>
    ''' Applies one PDA's queued non-delivery update, identified by sPDAUID. rowQueue is the header
    ''' row that supplies UserID, Arrived and DateSigned. Returns False on an empty queue, on a
    ''' failed step or on an exception. On success the queue rows are deleted, and
    ''' lstRepriceConsignments, which is reset to a new list at the start, holds the consignments to
    ''' reprice.
    ''' </summary>
    Private Shared Function ProcessNonDelivery(sPDAUID As String _
                                              , ByRef lstRepriceConsignments As List(Of Long) _
                                              , rowQueue As DataRow _
                                              , typConnection As IConnectionVars) As Boolean
        ' Captured before the Try so that both the normal exit and the Finally block can restore
        ' the caller's user after it has been swapped for the driver.
        Dim lCurrentUserID As Long = typConnection.chlHandler.UserID
        Try
            Dim lManifestLineID As Long
            Dim sSQL As String = ""
            Dim bOK As Boolean = True
            Dim lstManifestsToCheck As New List(Of Long)
            Dim typTrackingParams As New clsTrackingParams(typConnection)
            Dim dsManifestLinesNonDelivery As DataSet
            Dim lCurrentManifest As Long = 0
            Dim lLastManifest As Long = 0
            Dim lPodUserID As Long = rowQueue("UserID")
            Dim lstConsArrivedDateTimeSet As New List(Of Long)
            Dim lstConsSigned As New List(Of Long)
            Dim bRepriceRequired As Boolean = False

            lstRepriceConsignments = New List(Of Long)

            ' While processing, the connection's user is switched to the driver on the queue row
            ' so audit fields record the driver. The original user is restored on every return.
            If lPodUserID > 0 Then
                typConnection.chlHandler.UserID = lPodUserID
            End If

            ' The shared defaults object is created once and rebound to this connection on every
            ' call, so the lookups below run on the current connection.
            If _typConsignmentDefaults Is Nothing Then
                _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If
            _typConsignmentDefaults.Connection = typConnection

            ' The join supplies FreightTypeID, which the tracking-status change further down
            ' passes on for each row.
            sSQL = " SELECT PDA_UpdateQueueItems.*, TMS_Consignment.FreightTypeID FROM PDA_UpdateQueueItems "
            sSQL = sSQL & " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = PDA_UpdateQueueItems.ConsignmentID "
            sSQL = sSQL & " where PDAUID=" & typConnection.dbcConnector.Str2SQL(sPDAUID)

            dsManifestLinesNonDelivery = typConnection.dbcConnector.GetDataSet(sSQL)

            ' This would happen if a consignment has been marked POD (manually) & has PDA update
            If typConnection.dbcConnector.DatasetIsEmpty(dsManifestLinesNonDelivery) Then
                Return False
            End If

            ' One GUID per call ties together all the DeliveryCompleted events raised for this PDA
            ' update.
            Dim gNonDelGuidGroup As System.Guid = Guid.NewGuid
            ' OK, lets loop thru each individual consignment / item selected for delivery
            For Each row As DataRow In dsManifestLinesNonDelivery.Tables(0).Rows

                lCurrentManifest = CLng(row("ManifestID"))
                ' Looks up the manifest line matching this row's manifest, consignment, item line
                ' and transport package. That ID drives the removal, the status change and the
                ' reason record below.
                lManifestLineID = GetManifestLineID(CLng(row("ManifestID")), CLng(row("ConsignmentID")), CLng(row("CNItemLineID")), CLng(row("TransportPackageID")), typConnection)

                ' The arrival time from the header is written once per consignment.
                ' lstConsArrivedDateTimeSet prevents repeats when a consignment has several item
                ' rows, and it later feeds the reprice list.
                If Not IsDBNull(rowQueue("Arrived")) AndAlso lstConsArrivedDateTimeSet.Contains(CLng(row("ConsignmentID"))) = False Then
                    sSQL = "Update TMS_Consignment Set DestinationArrivedDate = '" & Format(CDate(rowQueue("Arrived")), "yyyy/MM/dd HH:mm:ss") & "'"
                    sSQL &= ", DestinationArrivedUserID = " & rowQueue("UserID")
                    sSQL &= " Where ID = " & row("ConsignmentID")
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If Not bOK Then

                        Return False

                    End If

                    lstConsArrivedDateTimeSet.Add(CLng(row("ConsignmentID")))

                End If

                ' When re-attempts are disallowed, the consignment goes straight to LossNoAuth,
                ' once per consignment as tracked in lstConsSigned. It is also added to the
                ' reprice list without duplicates.
                If _typConsignmentDefaults.GetValue_DefaultValue("DISALLOW_CONSIGNMENT_REATTEMPT") = clsYesNoVar.Yes(typConnection) AndAlso lstConsSigned.Contains(CLng(row("ConsignmentID"))) = False Then

                    bOK = clsConsignment.UpdateConsigmmentStatus(CLng(row("ConsignmentID")), eConsignOperStatus.LossNoAuth, typConnection, eConsignFinStatus.NA, True)

                    If Not bOK Then

                        Return False

                    End If

                    If Not lstRepriceConsignments.Contains(CLng(row("ConsignmentID"))) Then

                        lstRepriceConsignments.Add(CLng(row("ConsignmentID")))

                    End If

                    lstConsSigned.Add(CLng(row("ConsignmentID")))

                End If

                ' The manifest's last-updated stamp is refreshed whenever the manifest ID differs
                ' from the previous row's, which means once per run of consecutive rows on the
                ' same manifest.
                If lCurrentManifest <> lLastManifest Then

                    sSQL = clsTMS_Manifest.GetSQLManifest_SetLastUpdated(lCurrentManifest, typConnection)
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If Not bOK Then

                        Return False

                    End If

                    lLastManifest = lCurrentManifest

                End If

                ' Removal takes priority over a reason. Removed lines are only collected here and
                ' are taken off the manifest in one call after the loop. Rows with neither the
                ' flag nor a reason get no manifest-line change.
                If row("RemoveFromManifest") = True Then

                    lstManifestsToCheck.Add(lManifestLineID)

                ElseIf Val(row("NotDeliveredReasonID")) <> 0 Then

                    ' Next is to update ManifestLine with Reason, and New status (3) - new tracking record.
                    If CLng(clsClientPreferences.GetClientPrefDefaultID("USE_RETURNING_NON_DELIVERY", typConnection)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes)) Then
                        ' When the client's USE_RETURNING_NON_DELIVERY preference is Yes, the line
                        ' becomes RedeliveryinProgress; otherwise it becomes ItemNonDelivered.
                        bOK = clsTMS_Manifest.SetManifestLineTo(lManifestLineID, LANTAVIA.Enums.e_TrackingStatus.RedeliveryinProgress, typTrackingParams, CLng(row("FreightTypeID")), typConnection)
                    Else
                        bOK = clsTMS_Manifest.SetManifestLineTo(lManifestLineID, LANTAVIA.Enums.e_TrackingStatus.ItemNonDelivered, typTrackingParams, CLng(row("FreightTypeID")), typConnection)
                    End If

                    If Not bOK Then

                        Return False

                    End If

                    If bOK Then
                        Dim sbNonDel As New StringBuilder()
                        ' The IF NOT EXISTS guard records each line and reason pair only once, so
                        ' processing the same update again adds no duplicate reason row. The note
                        ' and user are quoted through Str2SQL, and the signed date is written
                        ' through Date2SQL.
                        sbNonDel.AppendLine(String.Format("IF NOT EXISTS(SELECT TOP 1 1 FROM TMS_ManifestLineNotDeliveredReason WHERE ManifestLineID = {0} AND ReasonID = {1})", lManifestLineID, row("NotDeliveredReasonID")))
                        sbNonDel.AppendLine("BEGIN")
                        sbNonDel.AppendLine("INSERT INTO TMS_ManifestLineNotDeliveredReason (ManifestLineID, ReasonID, ReasonNote, CreatedDateTime, CreatedUserID)")
                        sbNonDel.AppendLine("VALUES (")
                        sbNonDel.AppendLine(lManifestLineID)
                        sbNonDel.AppendLine(", " & row("NotDeliveredReasonID"))
                        sbNonDel.AppendLine(", " & typConnection.dbcConnector.Str2SQL(row("NotDeliveredReasonNote").ToString))
                        sbNonDel.AppendLine(", " & typConnection.dbcConnector.Date2SQL(CDate(rowQueue("DateSigned").ToString)))
                        sbNonDel.AppendLine(", " & typConnection.dbcConnector.Str2SQL(rowQueue("UserID").ToString))
                        sbNonDel.AppendLine(")")
                        sbNonDel.AppendLine("END")

                        bOK = typConnection.dbcConnector.ExecTransaction(sbNonDel.ToString)

                        If bOK = False Then

                            Return False

                        End If

                    End If

                    'Add lManifestLineID to the list of NonDelivered.
                    _lManifestLineIDsNotDelivered.Add(lManifestLineID)

                End If

                'Insert the item, into the TMS_BarcodeScanLog
                If bOK Then

                    ' A scan-log entry with the tracking-delivered action and the driver's user ID
                    ' is written for the row, joining any open transaction.
                    bOK = InsertBarcodeScanLog(New cls_BarcodeScanLog() With {.Barcode = row("Barcode"), .ScanDate = Date.Now, .UserID = lPodUserID, .WarehouseID = 0, .DepotID = 0, .ManifestID = row("ManifestID"), .ScanActionID = clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", CInt(eBarcodeScanAction.iTrackingDelivered), ReturnTypes.NumField1)}, typConnection, typConnection.dbcConnector.IsInTransaction)

                End If

                If bOK Then

                    clsEvent.CreateConsignmentEvent(eEventType.DeliveryCompleted, CLng(row("ConsignmentID")), CLng(row("CNItemLineID")), CLng(row("ManifestID")), gNonDelGuidGroup, typConnection, typConnection.dbcConnector.IsInTransaction)

                End If

                ' A failed scan log stops processing only while a transaction is open. Outside a
                ' transaction the loop carries on to the next row.
                If typConnection.dbcConnector.IsInTransaction AndAlso bOK = False Then

                    Return False

                End If

            Next

            'remove the consignment item or consignment from the manifest      
            If lstManifestsToCheck.Count > 0 And bOK = True Then

                ' Removes all the collected manifest lines in a single call, after the loop has
                ' written tracking for the other rows.
                bOK = clsTMS_Manifest.RemoveAnyStatusTrackingFromManifest(lstManifestsToCheck, Nothing, typTrackingParams, typConnection)

                If Not bOK Then

                    Return False

                End If

            End If

            If bOK Then

                ' Driver extra charges for this PDAUID are saved next. bRepriceRequired is not
                ' otherwise assigned in this method, so the reprice step below depends on what
                ' this call leaves in it.
                bOK = SaveDriverExtraCharges(sPDAUID, Nothing, typConnection, bRepriceRequired)

            End If

            If bOK Then

                ' Delete any records for this PDAUID from the queue.
                sSQL = "DELETE FROM PDA_UpdateQueue WHERE PDAUID= " & typConnection.dbcConnector.Str2SQL(sPDAUID) & vbNewLine
                sSQL = sSQL & "DELETE FROM PDA_UpdateQueueItems WHERE PDAUID= " & typConnection.dbcConnector.Str2SQL(sPDAUID)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If

            'Add consignmentID to cached idList 
            If bRepriceRequired Then

                ' When repricing is required, every consignment whose arrival time was set is
                ' added on top of any LossNoAuth ones. No duplicate check is made here, so an ID
                ' can appear twice.
                For Each lngID As Long In lstConsArrivedDateTimeSet

                    lstRepriceConsignments.Add(lngID)

                Next

            End If

            'restore user ID
            typConnection.chlHandler.UserID = CInt(lCurrentUserID)

            Return bOK

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Exceptions are reported through the handler and are returned as False.
            ProcessNonDelivery = False
        Finally
            ' Runs on every exit, including the early Returns inside the loop and exceptions, so
            ' the driver's ID does not remain on the shared handler.
            typConnection.chlHandler.UserID = CInt(lCurrentUserID)
        End Try

    End Function

    ''' <summary>
    ''' Selects the newest POD IDs, highest ID first: the top iPrintCount when it is positive, or
    ''' all of them for 0 or less. The IDs are then sent through the file-printing path.
    ''' </summary>
    Public Shared Sub TestPDAPODPrintingToFile(typconnection As IConnectionVars, Optional iPrintCount As Integer = 0)

        Try

            Dim lstPODIDs As New List(Of Long)
            Dim sSQL As String = ""
            Dim ds As DataSet

            sSQL = "select "
            If iPrintCount > 0 Then
                sSQL &= " TOP " & CStr(iPrintCount)
            End If
            sSQL &= " ID from tms_pod order by id desc "
            ds = typconnection.dbcConnector.GetDataSet(sSQL)
            ' Rows are read only when the result is a definite non-empty (False). Empty and error
            ' results leave the list empty, so nothing is printed.
            If typconnection.dbcConnector.DatasetIsEmpty(ds) = LANTAVIA.Enums.TrueFalseErrorType.False Then
                For Each row As DataRow In ds.Tables(0).Rows
                    lstPODIDs.Add(CLng(row.Item("ID")))
                Next
            End If

            If lstPODIDs.Count > 0 Then
                PrintPDAPODToFile(lstPODIDs, typconnection)
            End If

        Catch ex As Exception
            typconnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one PDF per POD and consignment pair when the PDAPOD_PRINTTOFILE default is Yes.
    ''' Returns True whenever no exception occurs, including when the setting is off or no folder is
    ''' configured.
    ''' </summary>
    Private Shared Function PrintPDAPODToFile(ByRef lstPODIDs As List(Of Long),
                                              typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False

        Try

            If _typConsignmentDefaults Is Nothing Then
                _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If

            If Val(_typConsignmentDefaults.GetValue("PDAPOD_PRINTTOFILE", EnumReturnValue.ID)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes)) Then
                ' The folder and filename format come from the POD_IMAGE_LOCATION parameter (code
                ' PDA_POD) and are cached in shared fields. The cache counts as empty while the
                ' folder is blank, so a blank setting is read again on each call.
                If _sPODPrintLocation = "" Then
                    Dim typParam = clsParamVar.GetClass(typConnection, "POD_IMAGE_LOCATION", ReturnTypes.Code, "PDA_POD")
                    _sPODPrintLocation = typParam.TextField1
                    If _sPODPrintLocation <> "" Then
                        ' A trailing backslash is appended when missing so that the filename can
                        ' be concatenated directly onto the folder.
                        If Right(_sPODPrintLocation, 1) <> "\" Then
                            _sPODPrintLocation = _sPODPrintLocation & "\"
                        End If
                    End If
                    _sPODFileNameFormat = typParam.TextField2
                    If _sPODFileNameFormat = "" Then
                        _sPODFileNameFormat = "<ConsignmentNo>_<DateTime>"
                    End If
                End If
                If _sPODPrintLocation <> "" Then
                    Dim lstConsignmentIDs As New List(Of Long)
                    Dim sFilename As String = ""
                    For Each lngPODID As Long In lstPODIDs
                        lstConsignmentIDs = clsCNItemLine.GetConsignmentListForPODs(lngPODID, typConnection)
                        For Each lngConsignmentID In lstConsignmentIDs
                            ' Each consignment's report gets its own cloned connection and a new
                            ' report form. The form is disposed after printing.
                            Dim typTempConnection = clsCommonFunctions.CloneConnection(typConnection)
                            Dim typForm = New clsLANTAVIAForms(typTempConnection _
                                                           , enumLANTAVIAFormsReportItem.rptPOD_Image)
                            ' The <PODID>, <DateTime>, <ConsignmentNo> and <ConsignmentRef>
                            ' placeholders are substituted into the format. For example, the
                            ' default format yields the consignment number, an underscore and the
                            ' time as yyyyMMdd-HHmmss, with .pdf added below. Any other token
                            ' stays in the name as written.
                            sFilename = _sPODFileNameFormat
                            sFilename = Replace(sFilename, "<PODID>", lngPODID.ToString)
                            sFilename = Replace(sFilename, "<DateTime>", Now.ToString("yyyyMMdd-HHmmss"))
                            'Do we need to look up the Consignment Number or Consignment Ref on the consignment?
                            If sFilename.Contains("<ConsignmentNo>") _
                                Or sFilename.Contains("<ConsignmentRef>") Then
                                ' The consignment is loaded only when its number or reference is
                                ' actually used in the name.
                                Dim typConsignment = clsConsignment.GetConsignment(lngConsignmentID, typTempConnection)
                                sFilename = Replace(sFilename, "<ConsignmentNo>", typConsignment.Consignment_Number)
                                sFilename = Replace(sFilename, "<ConsignmentRef>", typConsignment.Consignment_Reference)
                            End If
                            typForm.Criteria("PODID") = lngPODID
                            typForm.Criteria("ConsignmentID") = lngConsignmentID
                            typForm.ReportDestination = enumLANTAVIAFormsOutputDestination.File
                            typForm.ReportFilename = _sPODPrintLocation & sFilename & ".pdf"
                            typForm.Print()
                            typForm.Dispose()
                        Next
                    Next
                End If
            End If
            bOK = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Emails PODs to customers when the EMAILPODTOCUSTOMER default is Yes, handing each POD's
    ''' qualifying consignments to the ConsignmentPOD mailer. Returns True unless an exception
    ''' occurs.
    ''' </summary>
    Private Shared Function EmailPODToCustomer(ByRef lstPODIDs As List(Of Long),
                                               typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False

        Try

            If _typConsignmentDefaults Is Nothing Then
                _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If

            'Check default and send email to customer
            If Val(_typConsignmentDefaults.GetValue("EMAILPODTOCUSTOMER", EnumReturnValue.ID)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes)) Then
                ' A single mailer serves all the PODs and is disposed by the Using block when
                ' done.
                Using typPOD = New clsEmailLog.ConsignmentPOD(typConnection)
                    Dim lstConID As New List(Of Long)
                    For Each lngPOD As Long In lstPODIDs
                        'Get Consignment IDs against a POD
                        Dim lstPODConsignmentIDs As List(Of Long) = clsCNItemLine.GetConsignmentListForPODs(lngPOD, typConnection)
                        Dim lstConsignmentIDs As List(Of Long) = New List(Of Long)
                        'Check DebtorCommsDetails
                        lstConsignmentIDs = GetConsignmentsToEmail(lstPODConsignmentIDs, typConnection)
                        ' One consignment uses the single-ID overload and more than one uses the
                        ' list overload. A POD with no qualifying consignments sends nothing.
                        If lstConsignmentIDs.Count = 1 Then
                            typPOD.EmailConsignmentPOD(lstConsignmentIDs.Item(0))
                        ElseIf lstConsignmentIDs.Count > 1 Then
                            typPOD.EmailConsignmentPOD(lstConsignmentIDs)
                        End If
                    Next
                End Using
            End If
            bOK = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    'Get Consignments that have to be emailed
    Public Shared Function GetConsignmentsToEmail(ByVal lstConsignmentIDs As List(Of Long) _
                                                  , typConnection As IConnectionVars) As List(Of Long)
        ' Keeps only the consignments whose debtor has a comms detail whose mailing type's
        ' NumField1 equals Consignment_POD, with one query per consignment. One entry is added per
        ' matching row, so the same ID can appear more than once. An exception returns whatever
        ' was gathered so far.
        Dim lstConIDstoEmail As New List(Of Long)
        Try
            Dim strSQL As String = ""

            For Each lngconsignmentID In lstConsignmentIDs

                strSQL = " SELECT [c].[ID] AS ConsignmentID "
                strSQL = strSQL & " FROM [TMS_Consignment] [c] "
                strSQL = strSQL & " INNER JOIN [DebtorCommsDetails] [dcd] ON [c].[DebtorID] = [dcd].[DebtorID] "
                strSQL = strSQL & " INNER JOIN [Param] [p] ON [dcd].[ExportMailingTypeID] = [p].[ID] "
                strSQL = strSQL & " WHERE [c].[ID] = " & lngconsignmentID
                strSQL = strSQL & " AND [p].[NumField1] = " & CInt(EnumEmailAndExportType.Consignment_POD)

                Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
                ' DatasetIsEmpty returns three values. On an error the connector's exception is
                ' logged and the consignment is skipped; a plain empty result is simply skipped.
                If typConnection.dbcConnector.DatasetIsEmpty(ds) <> LANTAVIA.Enums.TrueFalseErrorType.False Then
                    If typConnection.dbcConnector.DatasetIsEmpty(ds) = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Continue For
                    Else
                        Continue For        'no POD casual documents for customer
                    End If
                End If

                With ds.Tables(0)
                    For iCount = 0 To .Rows.Count - 1
                        lstConIDstoEmail.Add(Val(.Rows(iCount).Item("ConsignmentID").ToString))
                    Next
                End With

            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstConIDstoEmail
    End Function
End Class
