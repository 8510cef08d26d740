' Holds the proof-of-delivery insert builder and the processing of driver pickup results queued in
' PDA_Pickups. StartProcessSimplePickups runs ProcessSimplePickups, then closes and disposes the
' connection and raises its events. ProcessSimplePickups reads each queued pickup with its
' consignment and switches the acting user whenever the manifest changes. It then sets
' manifest-line tracking status, may change tail-lift and side-loader flags and charges, deletes
' the handled queue rows and logs barcode scans. Consignment IDs to reprice flow back through a
' list. The shared defaults caches _typConsignmentDefaults and _typManifestDefaults are created on
' first use and kept across calls.
Imports DBStructure.clsTMSPOD
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports System.Drawing.Imaging
Imports AdvancedTextBox

Partial Public Class clsTMSPOD

    ''' <summary>
    ''' Finds the single TMS_ManifestLine row for a manifest, matched either by transport package or
    ''' by consignment and item line. It returns the row's ID as Object and passes its ManifestType
    ''' back through eManifestLineType. It returns 0 when no row or more than one row matches. On a
    ''' query error or an exception no Return runs, so the caller gets Nothing and eManifestLineType
    ''' keeps the value it came in with.
    ''' </summary>
    Private Shared Function GetManifestLineID(lManifestID As Long, lConsignmentID As Long, lCNItemLineID As Long, lTransportPackageID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByRef eManifestLineType As e_ManifestType = e_ManifestType.Security) As Object

        Dim SQL As String

        Try

            SQL = ""

            ' Creates the shared consignment defaults on first use only; this method does not
            ' rebind an existing instance to typConnection the way ProcessSimplePickups does.
            If _typConsignmentDefaults Is Nothing Then _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")

            ' A positive package ID selects package-level lines, which carry 0 for consignment and
            ' item line. For example, package 55 on manifest 10 gives "ConsignmentID = 0 AND
            ' CNItemLineID = 0 AND ManifestID = 10 AND TransportPackageID = 55".
            If lTransportPackageID > 0 Then
                SQL = "SELECT ID, ManifestType FROM TMS_ManifestLine WHERE ConsignmentID = 0 AND CNItemLineID = 0 AND ManifestID = " & lManifestID & " AND TransportPackageID = " & lTransportPackageID
            Else
                SQL = "SELECT ID, ManifestType FROM TMS_ManifestLine WHERE ConsignmentID = " & lConsignmentID & " AND CNItemLineID = " & lCNItemLineID & " AND ManifestID = " & lManifestID & " AND TransportPackageID = " & lTransportPackageID
            End If

            ' With CREATE_ALL_TRACKING_RECORDS set to Yes, only lines of the three listed manifest
            ' types can match; with it off, lines of any type match.
            If _typConsignmentDefaults.GetValue_DefaultValue("CREATE_ALL_TRACKING_RECORDS") = clsYesNoVar.Yes(typConnection) Then
                SQL &= " AND ManifestType IN (" & CInt(e_ManifestType.Tanker) & "," & CInt(e_ManifestType.WOAfterCustomerPickup) & "," & CInt(e_ManifestType.CustomerPickup) & ")"
            End If

            Dim dstManifestID As DataSet = typConnection.dbcConnector.GetDataSet(SQL)

            ' DatasetIsEmpty has three outcomes: True means no rows and returns 0, Err is reported
            ' with no return value, and False means rows were found.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstManifestID)

                Case TrueFalseErrorType.True
                    Return 0

                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False

                    ' Duplicate matches are reported together with the SQL text, and 0 is returned
                    ' instead of picking one of them.
                    If dstManifestID.Tables(0).Rows.Count > 1 Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     "More than one ManifestLineID was found which shouldn't happen. Sql was:" & SQL,
                                                     MsgBoxStyle.Critical)
                        Return 0
                    End If

                    ' The ByRef type is written only when exactly one row matched.
                    eManifestLineType = dstManifestID.Tables(0).Rows(0)("ManifestType")

                    Return dstManifestID.Tables(0).Rows(0)("ID")

            End Select

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     e,
                                                     MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Encodes the image as PNG into a memory stream and returns the bytes. The inner Try catches
    ''' any failure, such as a Nothing image or a save error, and returns Nothing without reporting
    ''' it.
    ''' </summary>
    Private Shared Function GetBytesFromImage(ByVal img As System.Drawing.Image, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Byte()

        Try
            ' This function converts an image into a byte array.
            Try
                Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream()
                img.Save(ms, ImageFormat.Png)
                Return ms.ToArray
            Catch ex1 As Exception
                Return Nothing
            End Try

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                         ex,
                                         MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds, but does not run, an INSERT statement for TMS_POD from typPOD. Dates and strings
    ''' pass through the connector's Date2SQL and Str2SQL, and numeric IDs are concatenated
    ''' directly. If an exception occurs, the error is reported and whatever text was built up to
    ''' that point is returned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POD(ByVal typPOD As cls_TMS_POD, ByVal typConnection As IConnectionVars, Optional ByVal sImageName As String = "") As String

        Dim sSQL As String = ""

        Try

            With typPOD

                sSQL = " INSERT INTO [TMS_POD] "

                sSQL &= " ( "
                sSQL &= "  [DriverID] "
                sSQL &= ", [DateSigned] "
                sSQL &= ", [ReceivedBy] "
                sSQL &= ", [ConditionID] "
                sSQL &= ", [ConditionNote] "
                sSQL &= ", [Lat] "
                sSQL &= ", [Long] "
                sSQL &= ", [ConsignmentID] "
                sSQL &= ", [ManifestID] "
                sSQL &= ", [DateArrived] "
                sSQL &= ", [PDAUID] "
                sSQL &= ", [PODReasonID] "
                ' The SignatureImage column and its value are both added only when sImageName is
                ' non-empty, so the column list and value list stay the same length. sImageName
                ' goes in unquoted, so it must already be a complete SQL expression, such as a
                ' parameter placeholder.
                If sImageName <> "" Then
                    sSQL &= ", [SignatureImage] "
                End If
                sSQL &= " ) "

                sSQL &= " VALUES "

                sSQL &= " ( "
                sSQL &= .DriverID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateSigned)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReceivedBy)
                sSQL &= ", " & .ConditionID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConditionNote)
                ' InvariantCulture keeps the decimal point, so 51.5 is written as "51.5". A
                ' comma-decimal culture would give "51,5", which the VALUES list would read as two
                ' values.
                sSQL &= ", " & .Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .ConsignmentID
                sSQL &= ", " & .ManifestID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateArrived)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PDAUID)
                sSQL &= ", " & .PODReasonID
                If sImageName <> "" Then
                    sSQL &= ", " & sImageName
                End If
                sSQL &= " ) "

            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                      ex,
                      MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Raised once at the end of StartProcessSimplePickups, on both the success path and the error
    ''' path.
    ''' </summary>
    Public Event ProcessingComplete As System.EventHandler

    ''' <summary>
    ''' Wraps ProcessSimplePickups for callers that need events. It collects the repricing list,
    ''' raises ConsignmentRepriceRequired if that list is non-empty, then closes the database and
    ''' disposes typConnection, so the caller cannot reuse the connection afterwards. It declares no
    ''' return type and returns nothing.
    ''' </summary>
    Public Function StartProcessSimplePickups(typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try

            Dim lstRepriceConsignments As New List(Of Long)

            ProcessSimplePickups(typConnection, lstRepriceConsignments)

            ' RaiseEvent runs the handlers synchronously before CloseDatabase below, so handlers
            ' get the still-open connection in the event args. Any handler that keeps it for later
            ' will find it closed.
            If lstRepriceConsignments.Count > 0 Then
                RaiseEvent ConsignmentRepriceRequired(Me, New RepriceRequiredEventArgs(lstRepriceConsignments, typConnection))
            End If

            ' A Nothing dbcConnector is treated as an already-disposed connection, so nothing is
            ' closed and the condition is written to the Windows Application event log.
            If typConnection.dbcConnector Is Nothing = False Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                ' Creating an event source needs administrative rights. Otherwise the entry is
                ' written under the existing LANTAVIA source in the Application log.
                If EventLog.SourceExists("LANTAVIA", ".") = False Then
                    EventLog.CreateEventSource(New System.Diagnostics.EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim myLog As New EventLog("Application", ".", "LANTAVIA")

                myLog.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod.Name & vbCrLf & My.Application.Info.DirectoryPath() & vbCrLf & " Connection was already disposed", EventLogEntryType.Error)
            End If
            RaiseEvent ProcessingComplete(Me, New System.EventArgs)

        Catch ex As Exception

            ' Without a usable error handler, the failure goes to the event log, with a note on
            ' whether typConnection itself was Nothing, plus the full exception text.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim sMessage As String = ""
                sMessage = System.Reflection.MethodBase.GetCurrentMethod.Name & vbCrLf & My.Application.Info.DirectoryPath() & vbCrLf & " Unable to use chlHandler, typConnection "
                If typConnection Is Nothing = False Then
                    sMessage &= " is not nothing "
                Else
                    sMessage &= " is nothing "
                End If
                sMessage &= $", error received is: {Environment.NewLine}{ex.ToString()}"

                If EventLog.SourceExists("LANTAVIA", ".") = False Then
                    EventLog.CreateEventSource(New System.Diagnostics.EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim myLog As New EventLog("Application", ".", "LANTAVIA")

                myLog.WriteEntry(sMessage, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
            End If

            ' Dispose leaves dbcConnector Nothing, so a connection already closed above is not
            ' closed again.
            If typConnection Is Nothing = False AndAlso typConnection.dbcConnector Is Nothing = False Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            End If

            RaiseEvent ProcessingComplete(Me, New System.EventArgs)

        End Try

    End Function

    ''' <summary>
    ''' Processes every row of PDA_Pickups, joined to its consignment. The Notified, Pickedup and
    ''' NotPickedUp flags are each checked independently and in that order, so one row can trigger
    ''' several actions. A queue row is deleted only when its updates succeeded, so failed rows stay
    ''' queued for the next run. IDs are appended to lstRepriceConsignments both by
    ''' ChangePickupUnloadFlags and by the final loop, so the list can hold duplicates.
    ''' </summary>
    Public Shared Function ProcessSimplePickups(typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef lstRepriceConsignments As List(Of Long))

        Dim lngUserID As Long

        Try

            Dim SQL As String = ""

            Dim bRes As Boolean

            Dim typTrackingParams As New clsTrackingParams(typConnection)

            Dim lstManifestIDs As New List(Of Long) 'Keep track of manifest ID's so that we can complete manifests if required

            Dim lngCurrentManifestID As Long = 0

            Dim strLocalDriverID As String = ""

            Dim bRepriceConsignment As Boolean

            Dim lstConsignmentsUpdated As New List(Of Long) 'Keep track of consignments updated to prevent repricing in case the status is reverted 

            If _typConsignmentDefaults Is Nothing Then _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")

            ' Rebinds the cached defaults to this call's connection, because the shared instance
            ' may have been created with an earlier connection.
            _typConsignmentDefaults.Connection = typConnection

            ' Clears any stale error so that later GetErrorException calls reflect only this run.
            typConnection.dbcConnector.ClearErrorException()

            If _typManifestDefaults Is Nothing Then _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")

            _typManifestDefaults.Connection = typConnection

            Dim bAutoCompleteManifest As Boolean
            ' AUTO_COMPLETE_MANIFEST is read once per run, not once per row.
            If _typManifestDefaults.GetValue_DefaultValue("AUTO_COMPLETE_MANIFEST") = clsYesNoVar.Yes(typConnection) Then
                bAutoCompleteManifest = True
            End If

            ' The inner join drops queued pickups whose consignment no longer exists. The
            ' consignment's own tail-lift and side-loader flags are aliased so they can be
            ' compared with the flags the driver reported.
            SQL = "SELECT PDA_Pickups.*, TMS_Consignment.FreightTypeID, TMS_Consignment.TailLiftOnPickupFlag AS ConsignTailLiftOnPickupFlag, TMS_Consignment.SideLoaderOnPickupFlag AS ConsignSideLoaderOnPickupFlag FROM PDA_Pickups"
            SQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = PDA_Pickups.ConsignmentID "

            Dim dstPickups As DataSet = typConnection.dbcConnector.GetDataSet(SQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstPickups)

                Case TrueFalseErrorType.False

                    For Each drPickup As DataRow In dstPickups.Tables(0).Rows

                        ' The driver lookup and the chlHandler.UserID switch run only when
                        ' ManifestID differs from the previous row's. The query has no ORDER BY,
                        ' so rows for manifests 7, 7, 9, 7 cause three lookups.
                        If lngCurrentManifestID <> drPickup("ManifestID") Then
                            clsCommonFunctions.GetDetail(drPickup("ManifestID"),
                                                     strLocalDriverID,
                                                     "",
                                                     eSearchField.ID,
                                                     "TMS_Manifest",
                                                     "DriverID",
                                                     "DriverID",
                                                     False, "", typConnection.chlHandler, "")

                            ' This user ID is also used for the scan logs of every later row on
                            ' the same manifest.
                            lngUserID = GetUserID_FromDriver(strLocalDriverID, typConnection)

                            lngCurrentManifestID = drPickup("ManifestID")

                            typConnection.chlHandler.UserID = lngUserID

                        End If

                        ' A distinct list of manifests seen in this run, used for auto-completion
                        ' and the SMS check after the loop.
                        If lstManifestIDs.Contains(drPickup("ManifestID")) = False Then lstManifestIDs.Add(drPickup("ManifestID"))

                        If drPickup("Notified") = True Then

                            ' A consignment with no lines on this manifest counts as success, so
                            ' its notified queue row is still deleted.
                            Dim lstManifestLineIDs As List(Of Long) = GetManifestLineIDsForAWholeConsignment(drPickup("ManifestID"), drPickup("ConsignmentID"), typConnection)

                            'Set the lines to ProcessedByController = True
                            If lstManifestLineIDs.Count > 0 Then
                                bRes = clsManifestLine.SetLineToNotified(lstManifestLineIDs, typConnection)
                            Else
                                bRes = True
                            End If

                            If bRes = True Then
                                ' The DELETE removes whole rows, including any other flags set on
                                ' them. Those other flags are still handled below from the
                                ' in-memory DataRow.
                                SQL = "DELETE FROM PDA_Pickups WHERE Notified=1 AND ConsignmentID=" & drPickup("ConsignmentID") & " AND ManifestID = " & drPickup("ManifestID")
                                typConnection.dbcConnector.ExecSQL(SQL)
                            End If

                        End If

                        ' Reset so the result of one flag branch does not carry into the next.
                        bRes = False

                        'Was the record PickedUp = True?
                        If drPickup("Pickedup") = True Then

                            'Set Pickup unload flags:
                            If clsClientPreferences.GetClientPrefDefaultID("PDA_SHOW_TAIL_LIFT_CHECKBOXES", typConnection) = clsYesNoVar.Yes(typConnection) Then

                                ' Once ChangePickupUnloadFlags has added a consignment to the
                                ' list, later rows for that consignment skip the flag comparison.
                                ' Both flags are still checked on the row that first enters this
                                ' block.
                                If lstRepriceConsignments.Contains(drPickup("ConsignmentID")) = False Then

                                    ' A flag is written only when the driver's value differs from
                                    ' the consignment's value.
                                    If drPickup("TailLiftOnPickupFlag") <> drPickup("ConsignTailLiftOnPickupFlag") Then bRes = ChangePickupUnloadFlags("TailLiftOnPickupFlag", drPickup("ConsignmentID"), drPickup("TailLiftOnPickupFlag"), typConnection, lstRepriceConsignments)
                                    If drPickup("SideLoaderOnPickupFlag") <> drPickup("ConsignSideLoaderOnPickupFlag") Then bRes = ChangePickupUnloadFlags("SideLoaderOnPickupFlag", drPickup("ConsignmentID"), drPickup("SideLoaderOnPickupFlag"), typConnection, lstRepriceConsignments)

                                End If

                            End If

                            ' With PRICE_BY_PICKUP_DATE set to Yes, a picked-up consignment is
                            ' queued for repricing. lstConsignmentsUpdated keeps each ID only
                            ' once.
                            If _typConsignmentDefaults.GetValue_DefaultValue("PRICE_BY_PICKUP_DATE") = clsYesNoVar.Yes(typConnection) Then
                                bRepriceConsignment = True
                                If lstConsignmentsUpdated.Contains(drPickup("ConsignmentID")) = False Then
                                    lstConsignmentsUpdated.Add(drPickup("ConsignmentID"))
                                End If
                            End If

                            Dim lstManifestLineIDs As List(Of Long) = GetManifestLineIDsForAWholeConsignment(drPickup("ManifestID"), drPickup("ConsignmentID"), typConnection)

                            If lstManifestLineIDs.Count > 0 Then
                                ' Sets every line of this consignment on this manifest to
                                ' PickedUpByDriver, passing the consignment's freight type.
                                bRes = clsTMS_Manifest.SetManifestLineTo(lstManifestLineIDs, e_TrackingStatus.PickedUpByDriver, typTrackingParams, drPickup("FreightTypeID"), typConnection, False, 0)
                            Else
                                bRes = True
                            End If

                            If bRes = True Then
                                SQL = "DELETE FROM PDA_Pickups WHERE Pickedup=1 AND ConsignmentID=" & drPickup("ConsignmentID") & " AND ManifestID = " & drPickup("ManifestID")
                                typConnection.dbcConnector.ExecSQL(SQL)
                            End If

                            ' A SignOff scan is logged only when lines existed and were updated.
                            ' The call is told whether the connector is currently inside a
                            ' transaction.
                            If bRes And lstManifestLineIDs.Count > 0 Then
                                InsertBarcodeScanLog(typConnection, typConnection.dbcConnector.IsInTransaction, drPickup("ConsignmentID"), drPickup("ManifestID"), eBarcodeScanAction.SignOff, lngUserID)
                            End If

                        End If

                        bRes = False

                        'Was the record NotPickedUp = True?
                        If drPickup("NotPickedUp") = True Then

                            Dim lstManifestLineIDs As List(Of Long) = GetManifestLineIDsForAWholeConsignment(drPickup("ManifestID"), drPickup("ConsignmentID"), typConnection)

                            If lstManifestLineIDs.Count > 0 Then

                                ' The consignment's operational status becomes Cancelled only
                                ' after the line update succeeds, and its financial status is left
                                ' unchanged.
                                bRes = clsTMS_Manifest.SetManifestLineTo(lstManifestLineIDs, e_TrackingStatus.Not_PickedUp_By_Driver, typTrackingParams, drPickup("FreightTypeID"), typConnection, False, 0)

                                If bRes Then
                                    bRes = clsConsignment.UpdateConsigmmentStatus(drPickup("ConsignmentID"), eConsignOperStatus.Cancelled, typConnection, eConsignFinStatus.NoChange, False, False, DateTime.MinValue, -1)
                                End If

                            Else
                                bRes = True
                            End If

                            If bRes = True Then
                                SQL = "DELETE FROM PDA_Pickups WHERE NotPickedUp=1 AND ConsignmentID=" & drPickup("ConsignmentID") & " AND ManifestID = " & drPickup("ManifestID")
                                typConnection.dbcConnector.ExecSQL(SQL)
                            End If

                            If bRes And lstManifestLineIDs.Count > 0 Then
                                InsertBarcodeScanLog(typConnection, typConnection.dbcConnector.IsInTransaction, drPickup("ConsignmentID"), drPickup("ManifestID"), eBarcodeScanAction.NotPickedUp_By_Driver, lngUserID)
                            End If

                            ' With DISALLOW_CONSIGNMENT_REATTEMPT set to Yes, the consignment is
                            ' moved to Staging, replacing the Cancelled status set above, and is
                            ' queued for repricing. This is skipped if the ID is already in
                            ' lstConsignmentsUpdated, for example from an earlier picked-up row
                            ' priced by pickup date. It runs whatever the earlier steps returned.
                            If _typConsignmentDefaults.GetValue_DefaultValue("DISALLOW_CONSIGNMENT_REATTEMPT") = clsYesNoVar.Yes(typConnection) Then
                                If lstConsignmentsUpdated.Contains(drPickup("ConsignmentID")) = False Then
                                    bRes = clsConsignment.UpdateConsigmmentStatus(drPickup("ConsignmentID"), eConsignOperStatus.Staging, typConnection, eConsignFinStatus.NoChange, False, False, DateTime.MinValue, -1)
                                    bRepriceConsignment = True
                                    lstConsignmentsUpdated.Add(drPickup("ConsignmentID"))
                                End If
                            End If

                        End If

                    Next

                    If bAutoCompleteManifest Then
                        ' Runs after all rows, over every manifest seen, including manifests whose
                        ' rows failed.
                        AutoCompleteFinishedLocalManifests(lstManifestIDs, typConnection)
                    End If

                Case TrueFalseErrorType.Err

                Case TrueFalseErrorType.True

            End Select

            ' bRepriceConsignment is a single flag for the whole run. Once any row sets it, every
            ' ID in lstConsignmentsUpdated is passed on.
            If bRepriceConsignment Then
                'Pass the consignments on so that they get repriced
                For Each lngConsignmentToReprice As Long In lstConsignmentsUpdated
                    lstRepriceConsignments.Add(lngConsignmentToReprice)
                Next

            End If

            'Check to see if the job is complete for the sign off
            'Refer to LANTAVIA-8770 for further information.
            For Each lngManifestID As Long In lstManifestIDs
                ' Runs for each distinct manifest seen. After a query error or an empty queue the
                ' list is empty, so nothing is sent.
                clsTMS_Manifest.CheckForNextJobSMSAfterPickupOrDelivery(lngManifestID, typConnection)
            Next

        Catch ex As Exception
            ' Processing stops at the failing row, and the exception does not reach
            ' StartProcessSimplePickups. Earlier rows' updates and deletions are not undone here.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Writes the integer value of ynIsAdd into the TMS_Consignment column named by sFieldName.
    ''' Only if that update succeeds does it add or remove the matching pickup extra charge. The
    ''' consignment ID is appended to the list first, so it is queued for repricing even when the
    ''' update fails. sFieldName goes into the SQL verbatim; the caller shown passes only the two
    ''' literal column names.
    ''' </summary>
    Friend Shared Function ChangePickupUnloadFlags(sFieldName As String, lConsignmentID As Long, ynIsAdd As YesNoType, typConnection As LANTAVIA.Interfaces.IConnectionVars, lstConsignmentsUpdated As List(Of Long)) As Boolean

        Try

            lstConsignmentsUpdated.Add(lConsignmentID)

            Dim Sql As String = String.Format("UPDATE TMS_Consignment SET {0} = {1} WHERE ID = {2}", sFieldName, CInt(ynIsAdd), lConsignmentID)
            ChangePickupUnloadFlags = typConnection.dbcConnector.ExecSQL(Sql)

            If ChangePickupUnloadFlags = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 typConnection.dbcConnector.GetErrorException,
                                                 MsgBoxStyle.Critical)
            End If

            Dim eCharge As enumInternalPricingCode

            ' Any column name other than TailLiftOnPickupFlag is charged as a side loader pickup.
            If sFieldName = "TailLiftOnPickupFlag" Then
                eCharge = enumInternalPricingCode.TailLift_Pickup
            Else
                eCharge = enumInternalPricingCode.SideLoader_Pickup
            End If

            If ChangePickupUnloadFlags = True Then

                ChangePickupUnloadFlags = clsConsignment.AddRemoveConsignmentExtraCharge(lConsignmentID,
                                                                                eCharge,
                                                                                ynIsAdd,
                                                                                typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                             ex,
                             MsgBoxStyle.Critical)

            ChangePickupUnloadFlags = False

        End Try

    End Function

    ''' <summary>
    ''' Delivery counterpart of ChangePickupUnloadFlags. It also sets the ByRef bRepriceConsignment
    ''' to True before anything is attempted, so repricing is requested whether or not the update or
    ''' the charge change succeeds.
    ''' </summary>
    Friend Shared Function ChangeDeliveryUnloadFlags(sFieldName As String, lConsignmentID As Long, ynIsAdd As YesNoType, typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef bRepriceConsignment As Boolean, lstConsignmentsUpdated As List(Of Long)) As Boolean

        Try

            bRepriceConsignment = True

            lstConsignmentsUpdated.Add(lConsignmentID)

            Dim Sql As String = String.Format("UPDATE TMS_Consignment SET {0} = {1} WHERE ID = {2}", sFieldName, CInt(ynIsAdd), lConsignmentID)
            ChangeDeliveryUnloadFlags = typConnection.dbcConnector.ExecSQL(Sql)

            If ChangeDeliveryUnloadFlags = False Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 typConnection.dbcConnector.GetErrorException,
                                                 MsgBoxStyle.Critical)

            End If

            Dim eCharge As enumInternalPricingCode

            ' Any column name other than TailLiftOnDeliveryFlag is charged as a side loader
            ' delivery.
            If sFieldName = "TailLiftOnDeliveryFlag" Then
                eCharge = enumInternalPricingCode.TailLift_Delivery
            Else
                eCharge = enumInternalPricingCode.SideLoader_Delivery
            End If

            If ChangeDeliveryUnloadFlags = True Then

                ChangeDeliveryUnloadFlags = clsConsignment.AddRemoveConsignmentExtraCharge(lConsignmentID,
                                                                                eCharge,
                                                                                ynIsAdd,
                                                                                typConnection)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                             ex,
                             MsgBoxStyle.Critical)

            ChangeDeliveryUnloadFlags = False

        End Try

    End Function

    ''' <summary>
    ''' Fills the caller's cls_BarcodeScanLog with the consignment number as the barcode, the
    ''' current time, the user, the manifest and the action ID looked up in BARCODE_SCAN_ACTION;
    ''' warehouse and depot are 0. The user is resolved in this order: the given lUserID, then the
    ''' user of the manifest's driver, then chlHandler.UserID. It returns True unless an exception
    ''' occurs.
    ''' </summary>
    Protected Shared Function GetBarcodeScanLog(typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef typLog As cls_BarcodeScanLog, lConsignmentID As Long, lManifestID As Long, eAction As eBarcodeScanAction, lUserID As Long) As Boolean
        GetBarcodeScanLog = True
        Try

            Dim strConsignmentNumber As String = "", strDriverID As String = "", strDescription As String = ""
            Call clsCommonFunctions.GetDetail(lConsignmentID,
                                                    strConsignmentNumber,
                                                    strDescription,
                                                    eSearchField.ID,
                                                    "TMS_Consignment",
                                                    "Consignment_Number",
                                                    "Consignment_Number",
                                                    False,
                                                    "", typConnection.chlHandler, "")
            If lUserID = 0 Then
                'User ID wasn't set - try to find it from the driver of TMS_Manifest
                strDescription = ""
                clsCommonFunctions.GetDetail(lManifestID, strDriverID, strDescription, eSearchField.ID,
                                   "TMS_Manifest", "DriverID", "DriverID", False,
                                   "", typConnection.chlHandler, "")
                ' CLng throws when the driver lookup leaves strDriverID empty or non-numeric.
                ' Control then goes to the Catch block and the function returns False.
                If lUserID = 0 Then lUserID = GetUserID_FromDriver(CLng(strDriverID), typConnection)
                If lUserID = 0 Then lUserID = typConnection.chlHandler.UserID
            End If

            With typLog
                .Barcode = strConsignmentNumber
                .ScanDate = Now
                .UserID = lUserID
                .WarehouseID = 0
                .DepotID = 0
                .ManifestID = lManifestID
                ' The action ID is looked up from the BARCODE_SCAN_ACTION parameter list by
                ' eAction, reading its NumField1 value.
                .ScanActionID = clsParamVar.GetID(typConnection,
                                                    "BARCODE_SCAN_ACTION",
                                                    eAction,
                                                    ReturnTypes.NumField1,
                                                    False)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                 ex,
                                 MsgBoxStyle.Critical)
            GetBarcodeScanLog = False
        End Try
    End Function

End Class
