' Builds the T-SQL batches that move manifest lines and their consignment planning rows from one
' tracking stage to the next. The public entry points build a WHERE fragment from manifest line
' IDs, planning IDs, a manifest ID and the allowed current statuses. Each one then hands the
' fragment to a builder that reuses it in every statement of its batch. Status and location IDs
' are looked up through clsParamVar at build time and embedded as literals. Every method but
' SetNotDeliveredLineToInTransit only returns SQL for the caller to run; on an exception the SQL
' builders report through the connection's handler and return a LogCriticalError call instead of
' the batch.
Imports DBStructure.clsTMS_Manifest


Imports DBStructure.RouteRunsheet
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports AdvancedTextBox
Imports CentralHandlerLibrary


Partial Public Class clsTMS_Manifest
    Implements iGetDetails

#Region "Standard Functions"

    ''' <summary>
    ''' Builds the activation batch for container lines selected either by planning ID or by
    ''' manifest line ID. Planning IDs are used when lstPlanningID is given, and a positive
    ''' lManifestID narrows them to one manifest; lstManifestLineID is then ignored. Whichever list
    ''' is used must hold at least one ID, since String.Join renders the list directly, e.g. {5, 9}
    ''' gives IN (5,9) and an empty list gives IN ().
    ''' </summary>
    Public Shared Function GetSQL_SetManifestContainerLineToActive(ByVal lstManifestLineID As List(Of Long), ByVal typConnection As IConnectionVars, Optional ByVal lstPlanningID As List(Of Long) = Nothing, Optional ByVal lManifestID As Long = -1) As String
        Dim sSQL As String
        Try
            Dim sWhere As String = ""
            sWhere = " WHERE "
            If lstPlanningID IsNot Nothing Then
                sWhere &= " MTRK.PrevPlanningID IN (" & String.Join(",", lstPlanningID) & ") "
                If lManifestID > 0 Then
                    sWhere &= " AND MTRK.ManifestID = " & lManifestID & vbCrLf
                End If
            Else
                sWhere &= " MTRK.ID IN (" & String.Join(",", lstManifestLineID) & ") " & vbCrLf

            End If
            ' Only lines still in one of these six statuses qualify, using the NumField1 value of
            ' each. The builder reuses this clause in every statement, and its final statement is
            ' the one that changes LineStatusID, so the earlier statements still see the old
            ' status and select the same lines.
            sWhere &= " AND MTRK.LineStatusID IN( " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.AtDestination, ReturnTypes.NumField1) & _
                                                ", " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.OutForDelivery, ReturnTypes.NumField1) & _
                                                ", " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForDispatch, ReturnTypes.NumField1) & _
                                                ", " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForDeparture, ReturnTypes.NumField1) & _
                                                ", " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.ToBeProcessed, ReturnTypes.NumField1) & _
                                                ", " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForLoading, ReturnTypes.NumField1) & ")" & vbCrLf
            sSQL = GetSQL_MainManifestContainerLinesToActive(sWhere, typConnection)

        Catch ex As Exception
            ' Callers execute the returned text, so on failure they run a logging call that names
            ' this method instead of a half-built batch.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Runs three statements over the same sWhere, which must refer to the manifest line as MTRK.
    ''' They close the current planning row, insert a new planning row per line, and then link each
    ''' line to its new row and advance its status. The order is required because the last statement
    ''' both changes LineStatusID, which sWhere filters on, and reads the IDs captured by the
    ''' insert.
    ''' </summary>
    Private Shared Function GetSQL_MainManifestContainerLinesToActive(ByVal sWhere As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            Dim typSB As New Text.StringBuilder

            ' Closes the planning row each line came from by marking it as an actual outbound move
            ' (OutActual 1, OutProposed 0) with status GOB.
            typSB.AppendLine(" UPDATE ")
            typSB.AppendLine("   [PRV] ")
            typSB.AppendLine(" SET ")
            'SetActual 
            typSB.AppendLine("    PRV.[OutActualFlag]   = " & 1)
            typSB.AppendLine("   ,PRV.[OutProposedFlag]   = " & 0)
            typSB.AppendLine("   ,PRV.[LastMovementDate]   = getdate() ")
            typSB.AppendLine("   ,PRV.[StatusID] = " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.GOB, ReturnTypes.NumField1))
            typSB.AppendLine(" FROM [TMS_ConsignmentPlanning] AS [PRV] ")
            typSB.AppendLine(" INNER JOIN [TMS_ManifestLine] AS [MTRK] ON PRV.ID = MTRK.PrevPlanningID ")
            typSB.AppendLine(sWhere)

            ' @NewID captures the IDs of the inserted planning rows through OUTPUT, so the later
            ' UPDATE joins only rows created by this batch.
            typSB.AppendLine(" DECLARE @NewID AS TABLE(ID Bigint) ")
            typSB.AppendLine(" INSERT INTO [TMS_ConsignmentPlanning] ")
            typSB.AppendLine(" ( ")
            typSB.Append("  [ConsignmentID] ")
            typSB.Append(", [LocationReferenceTypeID] ")
            typSB.Append(", [LocationReferenceID] ")
            typSB.Append(", [StatusID] ")
            typSB.Append(", [LastMovementDate] ")
            typSB.Append(", [CNItemLineID] ")
            typSB.Append(", [InActualFlag] ")
            typSB.Append(", [OutActualFlag] ")
            typSB.Append(", [InProposedFlag] ")
            typSB.Append(", [OutProposedFlag] ")
            typSB.AppendLine(" ) ")
            typSB.AppendLine(" OUTPUT INSERTED.ID INTO @NewID ")
            typSB.AppendLine(" SELECT ")
            typSB.AppendLine("  MTRK.[ConsignmentID] ")
            ' WHEN branches are tested in order, so the two direct-drop LastMile cases must stay
            ' above the general Linehaul/LastMile branch. Example: a LastMile line with
            ' DropOffDirectFlag 1 and an offsite return type gets ProposedDepot; with any other
            ' return type it gets DropOffCustomer; with the flag 0 it falls through to
            ' ProposedDepot. A manifest type that matches no branch leaves the column NULL.
            typSB.AppendLine(", CASE WHEN MTRK.ManifestType = " & e_ManifestType.CollectionByLinehaul & " AND TMS_ConsignmentContainer.PickupDirectFlag = 1 THEN ")
            typSB.AppendLine("      " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_LOC, e_TrackingLocation.CNP))
            typSB.AppendLine(" WHEN MTRK.ManifestType = " & e_ManifestType.InboundBackload & " THEN ")
            typSB.AppendLine("      " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_LOC, e_TrackingLocation.CNP))

            typSB.Append(" WHEN MTRK.ManifestType = " & e_ManifestType.LastMile & " AND TMS_ConsignmentContainer.DropOffDirectFlag = 1 AND TMS_ConsignmentContainer.ReturnOffsiteTypeID = ")
            typSB.Append(clsParamVar.GetID(typConnection, clsParamVar.CAT_OFFSITE_TYPE, eOffsiteType.Offsite))
            typSB.AppendLine(" THEN ")
            typSB.AppendLine("      " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_LOC, e_TrackingLocation.ProposedDepot))

            typSB.Append(" WHEN MTRK.ManifestType = " & e_ManifestType.LastMile & " AND TMS_ConsignmentContainer.DropOffDirectFlag = 1 AND TMS_ConsignmentContainer.ReturnOffsiteTypeID <> ")
            typSB.Append(clsParamVar.GetID(typConnection, clsParamVar.CAT_OFFSITE_TYPE, eOffsiteType.Offsite))
            typSB.AppendLine(" THEN ")
            typSB.AppendLine("      " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_LOC, e_TrackingLocation.DropOffCustomer))


            typSB.AppendLine(" WHEN MTRK.ManifestType = " & e_ManifestType.Linehaul & " OR MTRK.ManifestType = " & e_ManifestType.LastMile & " THEN ")
            typSB.AppendLine("    " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_LOC, e_TrackingLocation.ProposedDepot))
            typSB.AppendLine(" WHEN MTRK.ManifestType = " & e_ManifestType.CollectionByCustomer & " THEN ")
            typSB.AppendLine("    " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_LOC, e_TrackingLocation.DropOffCustomer))
            typSB.AppendLine("  END AS LocationReferenceTypeID ")
            ' The new planning row points at the manifest's destination depot and starts as
            ' WaitingForDeparture.
            typSB.AppendLine(", MNFS.ToDepotID AS LocationReferenceID ")
            typSB.AppendLine(", " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForDeparture) & " AS StatusID ")
            typSB.AppendLine(", getdate() AS LastMovementDate")

            ' The new row is only inbound-proposed. GetSQL_SetManifestLineTo below later sets
            ' InActualFlag 1 and InProposedFlag 0 on the row linked through NextPlanningID.
            typSB.AppendLine(", MTRK.CNItemLineID ")
            'New ActualLine
            typSB.AppendLine(", 0 AS InActualFlag")
            'Denotes an actual Line. It is not only awaiting confirmation from depot
            typSB.AppendLine(", 0 AS OutActualFlag")
            'New ProposedLine
            typSB.AppendLine(", 1 AS [InProposedFlag] ")
            'Denotes a proposed Line. It is not only awaiting confirmation from depot
            typSB.AppendLine(", 0 AS OutProposedFlag ")
            typSB.AppendLine(" FROM [TMS_ManifestLine] AS [MTRK] ")
            typSB.AppendLine(" INNER JOIN [TMS_Manifest] AS [MNFS] ON MTRK.ManifestID = MNFS.ID ")
            typSB.AppendLine(" INNER JOIN TMS_Consignment ON TMS_Consignment.ID = MTRK.ConsignmentID ")
            typSB.AppendLine(" LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = MTRK.CNItemLineID ")
            ' INNER JOIN means a line with no matching container record gets no new planning row,
            ' and so it is not touched by the UPDATE that joins from @NewID.
            typSB.AppendLine(" INNER JOIN TMS_ConsignmentContainer ON TMS_ConsignmentContainer.CNItemLineID = MTRK.CNItemLineID AND TMS_ConsignmentContainer.ConsignmentID = MTRK.ConsignmentID ")
            typSB.AppendLine(sWhere)
            ' Links each line to the planning row just inserted for the same consignment and item
            ' line, then sets its next status from the manifest type and the direct flags.
            typSB.AppendLine(" UPDATE [MTRK] SET ")
            typSB.AppendLine("   [NextPlanningID] = ConsPlanning.ID ")
            typSB.AppendLine("  ,[LineStatusID]   = CASE ")
            ' Example: a CollectionByLinehaul line with PickupDirectFlag 1 becomes
            ' InTransitToDepot; with the flag 0 or no container row it becomes DepotInbound.
            typSB.AppendLine("  WHEN MTRK.ManifestType = " & e_ManifestType.CollectionByLinehaul & " And ISNULL(TMS_ConsignmentContainer.PickupDirectFlag, 0) = 1 THEN " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.InTransitToDepot))
            typSB.AppendLine("  WHEN MTRK.ManifestType = " & e_ManifestType.CollectionByLinehaul & " And ISNULL(TMS_ConsignmentContainer.PickupDirectFlag, 0) = 0 THEN " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.DepotInbound))
            typSB.AppendLine("  WHEN MTRK.ManifestType = " & e_ManifestType.LastMile & " And ISNULL(TMS_ConsignmentContainer.DropOffDirectFlag, 0) = 1  THEN " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForDispatch))
            typSB.AppendLine("  WHEN MTRK.ManifestType = " & e_ManifestType.LastMile & " THEN " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForLoading))
            typSB.AppendLine("  WHEN MTRK.ManifestType = " & e_ManifestType.InboundBackload & " THEN " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForDispatch))
            typSB.AppendLine("  WHEN MTRK.ManifestType = " & e_ManifestType.CollectionByCustomer & " THEN " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForDispatch))
            typSB.AppendLine(" END ")
            typSB.AppendLine("  ,[LastMovementDate]   = getdate() ")
            'Update the Parent LineType
            '*****************Optional: ManifestType
            typSB.AppendLine("  ,[ManifestType] = CASE WHEN MTRK.ManifestType = " & e_ManifestType.CollectionByLinehaul & " And ISNULL(TMS_ConsignmentContainer.PickupDirectFlag, 0) = 1 THEN " & e_ManifestType.InboundBackload)
            typSB.AppendLine("  WHEN MTRK.ManifestType = " & e_ManifestType.LastMile & " And TMS_ConsignmentContainer.DropOffDirectFlag = 1 THEN " & e_ManifestType.CollectionByCustomer)
            typSB.AppendLine(" ELSE MTRK.ManifestType END")
            '****************************************
            typSB.AppendLine(" FROM ")
            typSB.AppendLine("     @NewID AS NewLineID ")
            typSB.AppendLine(" INNER JOIN TMS_ConsignmentPlanning AS ConsPlanning ON ConsPlanning.ID = NewLineID.ID ")
            ' The join back to the manifest line is by ConsignmentID and CNItemLineID rather than
            ' by line ID, and sWhere then restricts it to the lines selected above.
            typSB.AppendLine(" INNER JOIN [TMS_ManifestLine] AS [MTRK] ON ConsPlanning.ConsignmentID = MTRK.ConsignmentID ")
            typSB.AppendLine(" And ConsPlanning.CNItemLineID = MTRK.CNItemLineID  ")
            typSB.AppendLine(" INNER JOIN TMS_Consignment ON TMS_Consignment.ID = MTRK.ConsignmentID ")
            typSB.AppendLine(" LEFT JOIN TMS_ConsignmentContainer ON TMS_ConsignmentContainer.CNItemLineID = MTRK.CNItemLineID AND TMS_ConsignmentContainer.ConsignmentID = MTRK.ConsignmentID ")

            typSB.AppendLine(sWhere)
            sSQL = typSB.ToString
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds, but does not run, SQL that activates every Notified or Ready line on one manifest,
    ''' skipping PreManifest, GOB, DestinationDeliveryRun and DestinationPickupRun lines. The two
    ''' status IDs come from typTrackingParams rather than from clsParamVar lookups.
    ''' </summary>
    Public Shared Function SetAllReadyAndNotifiedLinesToInTransit(ByVal lManifestID As Long, ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String
        Try

            Dim sWhere As String = ""

            sWhere &= " WHERE MTRK.ManifestID = " & lManifestID
            sWhere &= " AND MTRK.ManifestType NOT IN (" & e_ManifestType.PreManifest & "," & e_ManifestType.GOB & "," & e_ManifestType.DestinationDeliveryRun & "," & e_ManifestType.DestinationPickupRun & ")" & vbCrLf

            sWhere &= " AND MTRK.LineStatusID IN( " & typTrackingParams.NotifiedStatusID & ", " & typTrackingParams.ReadyStatusID & ")" & vbCrLf

            sSQL = GetSQL_MainManifestLinesToActive(sWhere, typTrackingParams, typConnection)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Moves a single NotDelivered line back to active and executes the SQL at once. With
    ''' bUseExternalTxn the batch runs on the caller's open transaction through ExecTransaction;
    ''' otherwise CompleteTransaction handles it. The Boolean result is returned through the String
    ''' return type, so callers get its text form, and after an exception it stays False.
    ''' </summary>
    Public Shared Function SetNotDeliveredLineToInTransit(ByVal lManifestLineID As Long, ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As IConnectionVars, _
                                                          ByVal bUseExternalTxn As Boolean) As String
        Dim bSet As Boolean = False
        Dim sSQL As String = ""
        Try

            Dim sWhere As String = ""
            sWhere &= " WHERE MTRK.ID = " & lManifestLineID & vbCrLf
            ' Only a line currently in NotDelivered status is selected.
            sWhere &= " AND MTRK.LineStatusID IN( " & typTrackingParams.NotDeliveredStatusID & ")" & vbCrLf

            sSQL = GetSQL_MainManifestLinesToActive(sWhere, typTrackingParams, typConnection)
            If bUseExternalTxn Then
                bSet = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bSet = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSet
    End Function

    ''' <summary>
    ''' Single-line overload: wraps the line ID and the expected status in one-item lists and defers
    ''' to the list overload.
    ''' </summary>
    Public Shared Function GetSQL_SetManifestLineTo(ByVal lManifestLineID As Long, ByVal eStatusType As e_TrackingStatus, ByVal lExpectedStatusID As Long, ByVal lFreightTypeID As Long, ByVal typConnection As IConnectionVars, _
                                                    Optional ByVal lOverrideDepotID As Long = 0) As String
        Dim sSQL As String
        Try
            Dim lstManifestLineID As New List(Of Long) From {lManifestLineID}
            Dim lstExpectedStatusID As New List(Of Long) From {lExpectedStatusID}
            sSQL = GetSQL_SetManifestLineTo(lstManifestLineID, eStatusType, lstExpectedStatusID, lFreightTypeID, typConnection, lOverrideDepotID)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Completes the selected manifest lines and hands their freight on to the next leg. In order,
    ''' it updates the following manifest line linked through NextPlanningID/PrevPlanningID, then
    ''' the planning row that NextPlanningID points at, then optional transport package records and
    ''' tracking, and finally the lines themselves to eStatusType. Every statement shares
    ''' sManifestLineWhere, which requires each line to still be in one of lstExpectedStatusIDs. The
    ''' line status change must therefore come last, or the earlier statements would select nothing.
    ''' </summary>
    Public Shared Function GetSQL_SetManifestLineTo(ByVal lstManifestLineID As List(Of Long), ByVal eStatusType As e_TrackingStatus, ByVal lstExpectedStatusIDs As List(Of Long), ByVal lFreightTypeID As Long, ByVal typConnection As IConnectionVars, _
                                                    Optional ByVal lOverrideDepotID As Long = 0) As String
        Dim sSQL As String

        Try
            Dim typSB As New Text.StringBuilder
            Dim sNewStatusID As String = ""
            Dim sNewPlanningStatusID As String = ""
            Dim sManifestLineWhere As String = ""

            Dim sPreviousPlanningStatusID As String = ""
            Dim _freightTypeClass As cls_Param
            ' Flag field 6 of the freight type record turns on the container-specific parts below:
            ' a different InboundBackload status, the two LastMile return-type branches with their
            ' joins, and drop-off tracking.
            _freightTypeClass = clsParamVar.GetClass(typConnection, clsParamVar.CAT_FREIGHT_TYPE, lFreightTypeID)


            sNewStatusID = clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, eStatusType)
            ' The next planning row gets WaitingForDeparture for PreManifest lines and for any
            ' manifest type the CASE below does not list.
            sNewPlanningStatusID = clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForDeparture)
            '**Note: All Status vars are by definition set via a cross dock- This should not be allowed if HasFinalMile = False
            sPreviousPlanningStatusID = clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.OutForDelivery, ReturnTypes.NumField1)

            ' Filtering by both ID and expected current status means a repeated call for a line
            ' that has already advanced matches nothing. Both lists must hold at least one ID.
            sManifestLineWhere = " WHERE ManifestLine.ID IN(" & String.Join(",", lstManifestLineID) & ") " & vbCrLf
            sManifestLineWhere &= " AND ManifestLine.LineStatusID IN (" & String.Join(",", lstExpectedStatusIDs) & ")" & vbCrLf

            ' The next leg's manifest line, whose PrevPlanningID equals this line's
            ' NextPlanningID, is set to the NumField1 value of OutForDelivery.
            typSB.AppendLine(" UPDATE ")
            typSB.AppendLine("   [ManifestLine_NXT] ")
            typSB.AppendLine(" SET ")
            typSB.AppendLine("    [LineStatusID] = " & sPreviousPlanningStatusID)
            typSB.AppendLine("   ,[LastMovementDate]  = getdate() ")
            typSB.AppendLine(" FROM ")
            typSB.AppendLine("    [TMS_ManifestLine] AS [ManifestLine] ")
            typSB.AppendLine(" INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID ")

            typSB.AppendLine(sManifestLineWhere & ";")
            typSB.AppendLine()

            ' Marks the next planning row as an actual arrival (InActual 1, InProposed 0) and
            ' picks its status by manifest type.
            typSB.AppendLine(" UPDATE ")
            typSB.AppendLine("   [NXT] ")
            typSB.AppendLine(" SET ")
            typSB.AppendLine("    NXT.[InActualFlag]   = " & 1)
            typSB.AppendLine("   ,NXT.[InProposedFlag]   = " & 0)
            typSB.AppendLine("   ,[StatusID] = CASE WHEN ManifestLine.ManifestType = " & e_ManifestType.InboundBackload & " THEN ")
            ' Example: for an InboundBackload line, freight flag 6 set gives WaitingForLoading;
            ' otherwise it gets the same OutForDelivery value written to the next line above.
            If _freightTypeClass.GetFlagField(6) = 1 Then
                typSB.AppendLine(clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForLoading))
            Else
                typSB.AppendLine(sPreviousPlanningStatusID)
            End If
            typSB.AppendLine(" WHEN ManifestLine.ManifestType = " & e_ManifestType.PreManifest & " THEN ")
            typSB.AppendLine(sNewPlanningStatusID)
            typSB.AppendLine(" WHEN ManifestLine.ManifestType = " & e_ManifestType.CollectionByLinehaul & " THEN ")
            typSB.AppendLine(clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.DepotInbound))
            typSB.AppendLine(" WHEN ManifestLine.ManifestType = " & e_ManifestType.Linehaul & " THEN ")
            typSB.AppendLine(clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.CNPOperational))
            typSB.AppendLine(" WHEN ManifestLine.ManifestType = " & e_ManifestType.CollectionByCustomer & " THEN ")
            typSB.AppendLine(clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForDispatch))
            If _freightTypeClass.GetFlagField(6) = 1 Then
                ' These branches read TMS_ConsignmentContainer, which is joined only under the
                ' same flag further down, so the two flag checks must stay in step. Yard returns
                ' get WaitingForLoading and offsite returns get WaitingForDispatchOffsite.
                typSB.AppendLine(" WHEN ManifestLine.ManifestType = " & e_ManifestType.LastMile & " AND TMS_ConsignmentContainer.ReturnOffsiteTypeID = " & clsParamVar.GetID(typConnection, clsParamVar.CAT_OFFSITE_TYPE, eOffsiteType.Yard) & " THEN ")
                typSB.AppendLine(clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForLoading))
                typSB.Append(" WHEN ManifestLine.ManifestType = " & e_ManifestType.LastMile & " AND TMS_ConsignmentContainer.ReturnOffsiteTypeID = " & clsParamVar.GetID(typConnection, clsParamVar.CAT_OFFSITE_TYPE, eOffsiteType.Offsite) & " THEN ")
                typSB.AppendLine(clsParamVar.GetID(typConnection, clsParamVar.CAT_TRCK_STAT, e_TrackingStatus.WaitingForDispatchOffsite))
            End If
            typSB.AppendLine(" ELSE " & sNewPlanningStatusID & " END ")
            ' A positive override moves the planning row to that depot; the default 0 leaves
            ' LocationReferenceID unchanged.
            If lOverrideDepotID > 0 Then

                typSB.AppendLine(" , LocationReferenceID = " & lOverrideDepotID)
            End If
            typSB.AppendLine("   ,NXT.[LastMovementDate]  = getdate() ")
            typSB.AppendLine("   FROM ")
            typSB.AppendLine("     [TMS_ManifestLine] AS [ManifestLine] ")
            typSB.AppendLine("   INNER JOIN TMS_ConsignmentPlanning AS NXT ON NXT.ID = ManifestLine.NextPlanningID ")
            If _freightTypeClass.GetFlagField(6) = 1 Then
                typSB.AppendLine(" LEFT JOIN TMS_ConsignmentContainer ON TMS_ConsignmentContainer.CNItemLineID = ManifestLine.CNItemLineID AND TMS_ConsignmentContainer.ConsignmentID = ManifestLine.ConsignmentID ")
                typSB.AppendLine(" LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = ManifestLine.ConsignmentID ")
            End If
            typSB.AppendLine(sManifestLineWhere)

            '****************************
            'Generate Package Tracking
            '***************************
            If _typManifestDefaults Is Nothing Then
                ' Manifest defaults are cached in a Shared field, built from the first connection
                ' that needs them and reused by later calls.
                _typManifestDefaults = New clsDefaultValueVar(typConnection, clsParamVar.CAT_MANIFEST)
            End If
            ' With package tracking on, this adds SQL that ensures package depot records exist and
            ' sets each linked package (TransportPackageID > 0) to Staged for InboundBackload or
            ' to AllocatedtoManifest otherwise. It then creates container tracking. With package
            ' tracking off, tracking is created only for flag-6 freight being set to DroppedOff or
            ' DroppedOffSwap.
            If _typManifestDefaults.GetValue_DefaultValue(clsDefaultValueVar.Default_Manifest_TRACK_TRANSPORT_PACKAGES) = clsYesNoVar.Yes(typConnection) Then
                'Make sure the ManifestLine has an associated PackageDepot
                typSB.AppendLine(GetSQL_CreatePackageDepotRecords(sManifestLineWhere, typConnection))
                'Update the PackageStatusID
                typSB.AppendLine("UPDATE TMS_TransportPackage SET StatusID = CASE WHEN ManifestLine.ManifestType = " & e_ManifestType.InboundBackload & " THEN ")
                typSB.AppendLine(clsParamVar.GetID(typConnection, clsParamVar.CAT_TRNS_PKG_STATUS, eTransportPackageStatus.Staged))
                typSB.AppendLine(" ELSE " & clsParamVar.GetID(typConnection, clsParamVar.CAT_TRNS_PKG_STATUS, eTransportPackageStatus.AllocatedtoManifest))
                typSB.AppendLine(" END FROM TMS_ManifestLine AS ManifestLine ")
                typSB.AppendLine(" INNER JOIN TMS_TransportPackage ON TMS_TransportPackage.ID = ManifestLine.TransportPackageID ")
                typSB.AppendLine(sManifestLineWhere)
                typSB.AppendLine(" AND ManifestLine.TransportPackageID > 0 ")
                'Generate the PackageTracking
                typSB.AppendLine(clsTMS_ContainerTracking.GetSQL_CreateTrackingFromCompletedManifestLine(sManifestLineWhere, typConnection))
            Else
                If _freightTypeClass.GetFlagField(6) = 1 And (eStatusType = e_TrackingStatus.DroppedOff Or eStatusType = e_TrackingStatus.DroppedOffSwap) Then
                    typSB.AppendLine(clsTMS_ContainerTracking.GetSQL_CreateTrackingFromCompletedManifestLine(sManifestLineWhere, typConnection))
                End If
            End If

            ' Runs last so that the status guard in sManifestLineWhere still matched the same
            ' lines for every statement above.
            typSB.AppendLine(" UPDATE ")
            typSB.AppendLine("   [ManifestLine] ")
            typSB.AppendLine(" SET ")
            typSB.AppendLine("    [LineStatusID]   = " & sNewStatusID)
            typSB.AppendLine("   ,[LastMovementDate]   = getdate() ")
            typSB.AppendLine("   FROM [TMS_ManifestLine] AS [ManifestLine] ")
            typSB.AppendLine(sManifestLineWhere & ";")
            typSB.AppendLine()

            sSQL = typSB.ToString
        Catch ex As Exception

            ' Reports the error first, then returns the logging call in place of the batch.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
        End Try
        Return sSQL
    End Function

#End Region

End Class
