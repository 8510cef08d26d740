' Builds and runs T-SQL batches that move tracking state for manifest lines and for consignment
' planning rows. The GetSQL_ functions only produce text: tracking status and location IDs are
' resolved through clsParamVar.GetID and pasted in as literals. The Set functions pass that text
' to dbcConnector.ExecTransaction or to clsCommonFunctions.CompleteTransaction, chosen by
' bUseExternalTxn. Status changes on manifest lines are guarded, so a line moves only while its
' current LineStatusID equals the expected status. On an exception, a builder reports through
' chlHandler.Err_Handler and yields an EXEC LogCriticalError call that carries the method name.
Imports CommonLibrary
Imports DBConnector
Imports LANTAVIA
Imports LANTAVIA.Interfaces
Imports LANTAVIA.ControlList

Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

#Region " TMS_Manifest"

#Region "   TMS_Manifest CREATE PROCEDURES"


    Private Shared Function GetSQL_CreatePackageDepotRecords(sWhere As String, typConnection As IConnectionVars) As String
        ' sWhere is pasted unchanged into both subqueries, right before AND
        ' ManifestLine.TransportPackageID > 0. It must therefore be empty, in which case the AND
        ' extends the last join's ON, or a full WHERE clause that the AND can continue. Lines with
        ' a package ID of zero or less are never touched.
        Dim sSQL As String
        ' The location type is chosen per line: a collection manifest maps to the InHub location
        ' ID, a delivery manifest maps to OutForDelivery, and any other type also maps to InHub.
        ' For example, a package on a delivery manifest to depot 7 is matched or inserted with
        ' LocationReferenceID 7 and the OutForDelivery ID. The insert subquery also joins
        ' TMS_Consignment, which the match step does not. The OUTPUT rows added to @NewID carry
        ' zero key columns.
        Try
            'could have issues, where a package was added and then removed again from a Collection Manifest, causing a pickup records to be deleted. When adding the package again into the load, the pickup,
            'when it gets auto-created, the tracking status may not be updated to IN HUB
            'In other Words if PKG OnBoard and then added to Collection Manifest - This Delivery record shoudl have been deleted and now when PKG off again this pickup is auto created. This will occur where OFF loading device.

            sSQL = "" _
                & " DECLARE @NewID AS TABLE(ID Bigint, LocationReferenceID Bigint, LocationReferenceTypeID Bigint, ConsignmentID Bigint, CNItemLineID Bigint, TransportPackageID Bigint) " &
                  " INSERT INTO @NewID " & vbNewLine &
                  " SELECT TMS_ConsignmentPlanning.ID " &
                  ", TMS_ConsignmentPlanning.LocationReferenceID " &
                  ", TMS_ConsignmentPlanning.LocationReferenceTypeID " &
                  ", TMS_ConsignmentPlanning.ConsignmentID " &
                  ", TMS_ConsignmentPlanning.CNItemLineID" &
                  ", TMS_ConsignmentPlanning.TransportPackageID" &
                  " FROM (" & vbNewLine &
                  "   SELECT" & vbNewLine &
                  "     TMS_TransportPackageLine.[ConsignmentID] " & vbNewLine &
                  "   , TMS_TransportPackageLine.CNItemLineID " & vbNewLine &
                  "   , CASE WHEN ManifestLine.ManifestType = " & e_ManifestType.CollectionManifest & " THEN" & vbNewLine &
                  "    " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.InHub) & vbNewLine &
                  "   ELSE " &
                  "    CASE WHEN ManifestLine.ManifestType = " & e_ManifestType.DeliveryManifest & " THEN " & vbNewLine &
                  "      " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.OutForDelivery) & vbNewLine &
                  "    ELSE " & vbNewLine &
                  "      " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.InHub) & vbNewLine &
                  "    END " & vbNewLine &
                  "   END AS LocationReferenceTypeID " & vbNewLine &
                  "   , MNFS.ToDepotID AS LocationReferenceID " & vbNewLine &
                  "   , ManifestLine.TransportPackageID " & vbNewLine &
                  " FROM [TMS_ManifestLine] AS [ManifestLine] " & vbNewLine &
                  " INNER JOIN [TMS_Manifest] AS [MNFS] ON ManifestLine.ManifestID = MNFS.ID " & vbNewLine &
                  " INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = ManifestLine.TransportPackageID " & sWhere & vbNewLine &
                  " AND ManifestLine.TransportPackageID > 0 " &
                  " ) AS Lines" & vbNewLine &
                  " INNER JOIN TMS_ConsignmentPlanning ON TMS_ConsignmentPlanning.LocationReferenceID = Lines.LocationReferenceID " &
                  " AND TMS_ConsignmentPlanning.LocationReferenceTypeID = Lines.LocationReferenceTypeID " &
                  " AND TMS_ConsignmentPlanning.ConsignmentID = Lines.ConsignmentID " &
                  " AND TMS_ConsignmentPlanning.CNItemLineID = Lines.CNItemLineID " &
                  " AND TMS_ConsignmentPlanning.TransportPackageID = Lines.TransportPackageID " &
                  " WHERE TMS_ConsignmentPlanning.InActualFlag = 0 " &
                  " UPDATE TMS_ConsignmentPlanning SET InProposedFlag = 0, OutProposedFlag = 0, InActualFlag = 1, OutActualFlag = 0, StatusID = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.InTransit) &
                  " FROM TMS_ConsignmentPlanning" &
                  " INNER JOIN @NewID AS NewID ON NewID.ID = TMS_ConsignmentPlanning.ID " &
                  " INSERT INTO [TMS_ConsignmentPlanning] " & vbNewLine &
                  " ( " & vbNewLine &
                    "  [ConsignmentID] " & vbNewLine &
                    ", [TransportPackageID] " & vbNewLine &
                    ", [LocationReferenceTypeID] " & vbNewLine &
                    ", [LocationReferenceID] " & vbNewLine &
                    ", [StatusID] " & vbNewLine &
                    ", [LastMovementDate] " & vbNewLine &
                    ", [CNItemLineID] " &
                    ", [InActualFlag] " & vbNewLine &
                    ", [OutActualFlag] " & vbNewLine &
                    ", [InProposedFlag] " & vbNewLine &
                    ", [OutProposedFlag] " & vbNewLine &
                    " ) " & vbNewLine &
                    " OUTPUT INSERTED.ID, 0, 0, 0, 0, 0 INTO @NewID " &
                  " SELECT " & vbNewLine &
                    " Lines.* FROM (" &
                  " SELECT " &
                  "  TMS_TransportPackageLine.[ConsignmentID] " & vbNewLine &
                  ", TMS_TransportPackageLine.[TransportPackageID] " & vbNewLine &
                  " , CASE " &
                  "  WHEN ManifestLine.ManifestType = " & e_ManifestType.CollectionManifest & " THEN" &
                  "    " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.InHub) & vbNewLine &
                                  "  ELSE " &
                  "    CASE WHEN ManifestLine.ManifestType = " & e_ManifestType.DeliveryManifest & " THEN " & vbNewLine &
                  "      " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.OutForDelivery) & vbNewLine &
                  "    ELSE " & vbNewLine &
                  "      " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.InHub) & vbNewLine &
                  "    END " & vbNewLine &
                  "  END AS LocationReferenceTypeID " & vbNewLine &
                  ", MNFS.ToDepotID AS LocationReferenceID " & vbNewLine &
                  ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.InTransit) & " AS StatusID " & vbNewLine &
                  ", getdate() AS LastMovementDate" & vbNewLine &
                  ", TMS_TransportPackageLine.CNItemLineID " & vbNewLine &
                  ", 1 AS InActualFlag" & vbNewLine &
                  ", 0 AS OutActualFlag" & vbNewLine &
                  ", 0 AS InProposedFlag" & vbNewLine &
                  ", 0 AS OutProposedFlag " & vbNewLine &
                  " FROM [TMS_ManifestLine] AS [ManifestLine] " & vbNewLine &
                  " INNER JOIN [TMS_Manifest] AS [MNFS] ON ManifestLine.ManifestID = MNFS.ID " & vbNewLine &
                  " INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = ManifestLine.TransportPackageID " &
                  " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_TransportPackageLine.ConsignmentID " & sWhere & vbNewLine &
                  " AND ManifestLine.TransportPackageID > 0 " &
                  " ) AS Lines " &
                  " LEFT JOIN @NewID AS NewID ON NewID.LocationReferenceID = Lines.LocationReferenceID " &
                  " AND NewID.LocationReferenceTypeID = Lines.LocationReferenceTypeID " &
                  " AND NewID.ConsignmentID = Lines.ConsignmentID " &
                  " AND NewID.CNItemLineID = Lines.CNItemLineID " &
                  " AND NewID.TransportPackageID = Lines.TransportPackageID " &
                  " WHERE NewID.ID IS NULL "

        Catch ex As Exception
            ' After reporting, the batch is replaced by a LogCriticalError call naming this
            ' method, so a caller that runs the result logs the failure instead of changing
            ' planning rows.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Moves the lines of one manifest that have the given manifest type from
    ''' eExpectedTrackingStatusID to eNewTrackingStatus, using the batch from the single-manifest
    ''' builder.
    ''' </summary>
    Public Shared Function SetManifestLinesTrackingStatusTo(lManifestID As Long, eNewTrackingStatus As e_TrackingStatus, eExpectedTrackingStatusID As e_TrackingStatus, eManifestType As e_ManifestType, typConnection As IConnectionVars, Optional bUseExternalTxn As Boolean = False) As Boolean

        ' Stays False only if something in this method throws. A failure inside the builder is
        ' caught there, and its LogCriticalError text is executed here, with that run's result
        ' returned.
        Dim bReturn As Boolean = False
        Try
            Dim sbSQL As New Text.StringBuilder
            sbSQL.AppendLine(GetSQL_SetManifestLinesTrackingStatusTo(lManifestID, eNewTrackingStatus, eExpectedTrackingStatusID, eManifestType, typConnection))
            If sbSQL.ToString <> "" Then
                ' Picks the runner: ExecTransaction on the connector when True,
                ' clsCommonFunctions.CompleteTransaction otherwise; both receive the same text.
                If bUseExternalTxn Then
                    bReturn = typConnection.dbcConnector.ExecTransaction(sbSQL.ToString)
                Else
                    bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sbSQL.ToString)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Single-manifest form: wraps the ID in a one-item list and delegates, so both forms emit
    ''' identical SQL.
    ''' </summary>
    Public Shared Function GetSQL_SetManifestLinesTrackingStatusTo(lManifestID As Long, eNewTrackingStatus As e_TrackingStatus, eExpectedTrackingStatusID As e_TrackingStatus, eManifestType As e_ManifestType, typConnection As IConnectionVars) As String

        Dim sbSQL As New Text.StringBuilder
        Try
            Dim lstManifestIDs As New List(Of Long)
            lstManifestIDs.Add(lManifestID)
            sbSQL.AppendLine(GetSQL_SetManifestLinesTrackingStatusTo(lstManifestIDs, eNewTrackingStatus, eExpectedTrackingStatusID, eManifestType, typConnection))
        Catch ex As Exception
            ' Clears whatever the list overload produced, so only the log call is returned.
            sbSQL.Clear.AppendLine(" EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'")
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbSQL.ToString
    End Function

    ''' <summary>
    ''' Builds one guarded UPDATE over TMS_ManifestLine for all listed manifests. A line changes
    ''' only if its ManifestType equals eManifestType and its LineStatusID still equals the expected
    ''' ID. Lines in any other state are left alone, and a second run of the same batch changes
    ''' nothing further.
    ''' </summary>
    Public Shared Function GetSQL_SetManifestLinesTrackingStatusTo(lstManifestID As List(Of Long), eNewTrackingStatus As e_TrackingStatus, eExpectedTrackingStatusID As e_TrackingStatus, eManifestType As e_ManifestType, typConnection As IConnectionVars) As String

        Dim sbSQL As New Text.StringBuilder
        Try
            ' Both statuses are resolved to stored parameter IDs, and the SQL compares and writes
            ' those IDs rather than the enum values.
            Dim lNewTrackingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eNewTrackingStatus) 'typically, for being delivered, it would be ATPOD
            Dim lExpectedTrackingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eExpectedTrackingStatusID) 'typically, for being delivered, it would be OutForDelivery
            sbSQL.AppendLine(" DECLARE @NewTrackingStatusID AS INT = " & lNewTrackingStatusID)
            sbSQL.AppendLine(" DECLARE @ExpectedTrackingStatusID AS INT = " & lExpectedTrackingStatusID)
            ' Unlike the statuses, the manifest type is compared using the enum's numeric value.
            sbSQL.AppendLine(" DECLARE @ManifestTypeEnum AS INT = " & eManifestType)
            sbSQL.AppendLine(" UPDATE TMS_ManifestLine ")
            sbSQL.AppendLine(" SET LineStatusID = @NewTrackingStatusID ")
            sbSQL.AppendLine(" WHERE ")
            sbSQL.AppendLine(" ManifestType = @ManifestTypeEnum ")
            ' IDs {10, 11} render as ManifestID IN (10,11). An empty list renders IN (), which SQL
            ' Server rejects, so callers must pass at least one ID.
            sbSQL.AppendLine(" AND ManifestID IN (" & String.Join(",", lstManifestID) & ") ")
            sbSQL.AppendLine(" AND LineStatusID = @ExpectedTrackingStatusID ")
            sbSQL.Append(" ; ")
        Catch ex As Exception
            ' Here the log call is appended after any text already built, whereas the single-ID
            ' wrapper clears first.
            sbSQL.AppendLine(" EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'")
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbSQL.ToString
    End Function

    ''' <summary>
    ''' Same flow as SetManifestLinesTrackingStatusTo, but keyed by consignment. That consignment's
    ''' lines of the given type that are in the expected status are moved, on whichever manifest
    ''' they sit.
    ''' </summary>
    Public Shared Function SetConsignmentManifestLineTrackingStatusTo(lConsignmentID As Long, eNewTrackingStatus As e_TrackingStatus, eExpectedTrackingStatusID As e_TrackingStatus, eManifestType As e_ManifestType, typConnection As IConnectionVars, Optional bUseExternalTxn As Boolean = False) As Boolean

        Dim bReturn As Boolean = False
        Try
            Dim sbSQL As New Text.StringBuilder
            sbSQL.AppendLine(GetSQL_SetConsignmentManifestLineTrackingStatusTo(lConsignmentID, eNewTrackingStatus, eExpectedTrackingStatusID, eManifestType, typConnection))
            If sbSQL.ToString <> "" Then
                If bUseExternalTxn Then
                    bReturn = typConnection.dbcConnector.ExecTransaction(sbSQL.ToString)
                Else
                    bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sbSQL.ToString)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Wraps the one consignment ID in a list and delegates; on failure the builder holds only the
    ''' log call.
    ''' </summary>
    Public Shared Function GetSQL_SetConsignmentManifestLineTrackingStatusTo(lConsignmentID As Long, eNewTrackingStatus As e_TrackingStatus, eExpectedTrackingStatusID As e_TrackingStatus, eManifestType As e_ManifestType, typConnection As IConnectionVars) As String

        Dim sbSQL As New Text.StringBuilder
        Try
            Dim lstConsignmentIDs As New List(Of Long)
            lstConsignmentIDs.Add(lConsignmentID)
            sbSQL.AppendLine(GetSQL_SetConsignmentManifestLineTrackingStatusTo(lstConsignmentIDs, eNewTrackingStatus, eExpectedTrackingStatusID, eManifestType, typConnection))
        Catch ex As Exception
            sbSQL.Clear.AppendLine(" EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'")
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbSQL.ToString
    End Function

    ''' <summary>
    ''' Same guarded UPDATE as the manifest-list builder, but filtered on
    ''' TMS_ManifestLine.ConsignmentID instead of ManifestID, so it is not confined to one manifest.
    ''' </summary>
    Public Shared Function GetSQL_SetConsignmentManifestLineTrackingStatusTo(lstConsignmentID As List(Of Long), eNewTrackingStatus As e_TrackingStatus, eExpectedTrackingStatusID As e_TrackingStatus, eManifestType As e_ManifestType, typConnection As IConnectionVars) As String

        Dim sbSQL As New Text.StringBuilder
        Try
            Dim lNewTrackingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eNewTrackingStatus) 'typically, for being delivered, it would be ATPOD
            Dim lExpectedTrackingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eExpectedTrackingStatusID) 'typically, for being delivered, it would be OutForDelivery
            sbSQL.AppendLine(" DECLARE @NewTrackingStatusID AS INT = " & lNewTrackingStatusID)
            sbSQL.AppendLine(" DECLARE @ExpectedTrackingStatusID AS INT = " & lExpectedTrackingStatusID)
            sbSQL.AppendLine(" DECLARE @ManifestTypeEnum AS INT = " & eManifestType)
            sbSQL.AppendLine(" UPDATE TMS_ManifestLine ")
            sbSQL.AppendLine(" SET LineStatusID = @NewTrackingStatusID ")
            sbSQL.AppendLine(" WHERE ")
            sbSQL.AppendLine(" ManifestType = @ManifestTypeEnum ")
            ' {3} renders as ConsignmentID IN (3). As with the manifest filter, an empty list
            ' gives an invalid IN ().
            sbSQL.AppendLine(" AND ConsignmentID IN (" & String.Join(",", lstConsignmentID) & ") ")
            sbSQL.AppendLine(" AND LineStatusID = @ExpectedTrackingStatusID ")
            sbSQL.Append(" ; ")
        Catch ex As Exception
            sbSQL.AppendLine(" EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'")
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbSQL.ToString
    End Function

    ''' <summary>
    ''' Moves one transport package's line on one manifest and stamps that manifest, all in a single
    ''' batch run by the chosen runner.
    ''' </summary>
    Public Shared Function SetTransportPackageManifestLineTrackingStatusTo(lTransportPackageID As Long, eNewTrackingStatus As e_TrackingStatus, eExpectedTrackingStatusID As e_TrackingStatus, eManifestType As e_ManifestType, lManifestID As Long, typConnection As IConnectionVars, Optional bUseExternalTxn As Boolean = False) As Boolean

        Dim bReturn As Boolean = False
        Try
            Dim sbSQL As New Text.StringBuilder

            'we should update the manifest as well, since each manifest is 1 vehicle assigned. This causes issues on the Docuemnt Template report
            sbSQL.AppendLine("Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = " & typConnection.chlHandler.UserID)
            ' The manifest's LastUpdated and UpdatedByID are written ahead of the line update and
            ' without any status guard. The manifest is therefore stamped even when no line is in
            ' the expected status.
            sbSQL.AppendLine(" FROM TMS_Manifest WHERE ID = " & lManifestID)

            ' The single package ID goes straight into a one-item list. A caller that uses the
            ' list builder directly does not get the manifest stamp above.
            sbSQL.AppendLine(GetSQL_SetTransportPackageManifestLineTrackingStatusTo(New List(Of Long)(New Long() {lTransportPackageID}), eNewTrackingStatus, eExpectedTrackingStatusID, eManifestType, lManifestID, typConnection))
            If sbSQL.ToString <> "" Then
                If bUseExternalTxn Then
                    bReturn = typConnection.dbcConnector.ExecTransaction(sbSQL.ToString)
                Else
                    bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sbSQL.ToString)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Guarded UPDATE like the other builders, narrowed both by package IDs and by lManifestID. The
    ''' same package on another manifest keeps its status.
    ''' </summary>
    Public Shared Function GetSQL_SetTransportPackageManifestLineTrackingStatusTo(lstTransportPackageID As List(Of Long), eNewTrackingStatus As e_TrackingStatus, eExpectedTrackingStatusID As e_TrackingStatus, eManifestType As e_ManifestType, lManifestID As Long, typConnection As IConnectionVars) As String

        Dim sbSQL As New Text.StringBuilder
        Try
            Dim lNewTrackingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eNewTrackingStatus) 'typically, for being delivered, it would be ATPOD
            Dim lExpectedTrackingStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eExpectedTrackingStatusID) 'typically, for being delivered, it would be OutForDelivery
            sbSQL.AppendLine(" DECLARE @NewTrackingStatusID AS INT = " & lNewTrackingStatusID)
            sbSQL.AppendLine(" DECLARE @ExpectedTrackingStatusID AS INT = " & lExpectedTrackingStatusID)
            sbSQL.AppendLine(" DECLARE @ManifestTypeEnum AS INT = " & eManifestType)
            sbSQL.AppendLine(" UPDATE TMS_ManifestLine ")
            sbSQL.AppendLine(" SET LineStatusID = @NewTrackingStatusID ")
            sbSQL.AppendLine(" WHERE ")
            sbSQL.AppendLine(" ManifestType = @ManifestTypeEnum ")
            sbSQL.AppendLine(" AND TransportPackageID IN (" & String.Join(",", lstTransportPackageID) & ") ")
            sbSQL.AppendLine(" AND LineStatusID = @ExpectedTrackingStatusID ")
            ' This manifest filter is added after the status guard, so a line must pass the type,
            ' package, status and manifest tests together.
            sbSQL.AppendLine(" AND TMS_ManifestLine.ManifestID = " & lManifestID)
            sbSQL.Append(" ; ")

        Catch ex As Exception
            sbSQL.AppendLine(" EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'")
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbSQL.ToString
    End Function

    ''' <summary>
    ''' Undoes a completed state for the given manifest lines in three statements. It deletes the
    ''' planning row each line points to through NextPlanningID, and resets the row it points to
    ''' through PrevPlanningID to arrived with the IN_HUB status. It then sets the line itself to
    ''' the TRAILER_RECEIVED status.
    ''' </summary>
    Public Shared Function GetSQL_SetManifestLineToNotDelivered(lstManifestLineID As List(Of Long), typConnection As IConnectionVars) As String
        Dim sbSQL As String = ""

        Try
            ' These are string-typed and receive the IDs from GetID as text. The first is written
            ' to the previous planning row's StatusID, and the second to the manifest line's
            ' LineStatusID.
            Dim lDeliveredTrakingStatusID As String = ""
            Dim lRemovedTrakingStatusID As String = ""
            Dim sTempWhere As String = ""

            lDeliveredTrakingStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.IN_HUB)
            lRemovedTrakingStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.TRAILER_RECEIVED)

            ' One filter is shared by all three statements. Only listed line IDs whose
            ' LineStatusID is Delivered, RemovedFromBreakBulkBins or TrailerClosed qualify. For
            ' example, lines {5, 9} render as MTRK.ID IN (5,9), and an empty list renders an
            ' invalid IN ().
            sTempWhere = " WHERE " & vbNewLine
            sTempWhere &= " MTRK.ID IN (" & String.Join(",", lstManifestLineID) & ")" & vbNewLine
            sTempWhere &= " AND " & vbNewLine
            sTempWhere &= " MTRK.LineStatusID IN (" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Delivered)
            sTempWhere &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.RemovedFromBreakBulkBins)
            sTempWhere &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.TrailerClosed) & ")"

            ' Order matters, because each statement re-reads LineStatusID through the shared
            ' filter. The planning DELETE and UPDATE must run before the line's own status
            ' changes; if the line update came first, every line would drop out of the filter and
            ' the other two would match nothing.
            sbSQL &= " DELETE "
            sbSQL &= "   [NXT] " & vbNewLine
            sbSQL &= "   FROM [TMS_ConsignmentPlanning] AS [NXT] " & vbNewLine
            sbSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            sbSQL &= "       ON NXT.ID = MTRK.NextPlanningID " & vbNewLine
            sbSQL &= sTempWhere & " " & vbNewLine

            sbSQL &= " UPDATE "
            sbSQL &= "   [PREV] "
            sbSQL &= " SET " & vbNewLine
            ' Only the actual-in side is set here, and OutProposedFlag is left as it is; StatusID
            ' and LastMovementDate are refreshed with it.
            sbSQL &= "    PREV.[OutActualFlag]   = 0 " & vbNewLine
            sbSQL &= "   ,PREV.[InActualFlag]   = 1 " & vbNewLine
            sbSQL &= "   ,PREV.[InProposedFlag]   = 0 " & vbNewLine
            sbSQL &= "   ,[StatusID]              = " & lDeliveredTrakingStatusID & vbNewLine
            sbSQL &= "   ,PREV.[LastMovementDate]  = getdate() " & vbNewLine
            sbSQL &= "   FROM [TMS_ConsignmentPlanning] AS [PREV] " & vbNewLine
            sbSQL &= "   INNER JOIN [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            sbSQL &= "       ON PREV.ID = MTRK.PrevPlanningID " & vbNewLine
            sbSQL &= sTempWhere & ";" & vbNewLine & vbNewLine

            ' Runs last because it changes the very column that the shared filter tests.
            sbSQL &= " UPDATE "
            sbSQL &= "   [MTRK] "
            sbSQL &= " SET " & vbNewLine
            sbSQL &= "    [LineStatusID]   = " & lRemovedTrakingStatusID & vbNewLine
            sbSQL &= "   ,[LastMovementDate]   = getdate() " & vbNewLine
            sbSQL &= "   FROM [TMS_ManifestLine] AS [MTRK] " & vbNewLine
            sbSQL &= sTempWhere & ";" & vbNewLine & vbNewLine

        Catch ex As Exception
            ' Replaces the whole batch with the log call, so none of the three statements run when
            ' the caller executes the result.
            sbSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbSQL

    End Function

#End Region

#End Region


End Class
