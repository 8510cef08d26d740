' Builds T-SQL batch text that takes manifest lines off a manifest, cleans up the planning and
' next-leg records linked to them, and sets manifest, sub-manifest and consignment statuses. Every
' method returns SQL as a string and runs nothing itself, so the caller decides when and in what
' batch the text is executed. Lines link to planning through PrevPlanningID and NextPlanningID,
' and the next leg of a line is the manifest line whose PrevPlanningID equals this line's
' NextPlanningID. Within each batch, statements that read those links come before the statement
' that deletes the lines holding them. Status and location IDs come from clsParamVar.GetID or
' clsTrackingParams and are embedded as literals while the text is built.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Runtime.CompilerServices
Imports System.Text
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces.Tracking
Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

#Region "Private Members"
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Produces six statements in order: reduce fleet totals by the next-leg loads, delete the
    ''' next-leg lines, delete the next planning rows, reopen the previous planning rows, delete the
    ''' given lines, and drop their transport package links.
    ''' </summary>
    Public Shared Function GetSQL_RemoveCompletedTrackingFromManifest(ByVal lstManifestLineID As List(Of Int64), ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Dim strIn As String = ""
            ' The IDs are inlined as a comma-separated list, for example 12,15,40, and the same
            ' text is reused by every IN clause in the batch.
            strIn = String.Join(",", lstManifestLineID)

            ' MFlt is the alias from the LEFT JOIN further down, so each fleet found in the
            ' derived table has its figures reduced by the summed loads of the next-leg lines of
            ' the given lines. Consignments drops by exactly 1 per fleet group.
            strSQL &= " UPDATE [MFlt] "
            strSQL &= " SET " & vbCrLf
            strSQL &= "   [Weight] = [Weight] - ItemTotals.[TotalWeight] " & vbCrLf
            strSQL &= " , [Cubic] = [Cubic] - ItemTotals.[TotalCubic] " & vbCrLf
            strSQL &= " , [Items] = [Items] - ItemTotals.[TotalItems] " & vbCrLf
            strSQL &= " , [Pallets] = [Pallets] - ItemTotals.[TotalPallets] " & vbCrLf
            strSQL &= " , [PalletSpaces] = [PalletSpaces] - ItemTotals.[TotalPalletSpaces] " & vbCrLf
            strSQL &= " , [Consignments] = [Consignments] - 1 " & vbCrLf
            strSQL &= " FROM " & vbCrLf
            strSQL &= " (SELECT  " & vbCrLf
            ' When a next-leg line points at an item line (CNItemLineID > 0), that item line's
            ' figures are used. Otherwise the consignment's lines are used. For example,
            ' CNItemLineID 57 takes TMS_CNItemLine row 57's Weight, while CNItemLineID 0 sums the
            ' Weight of every consignment line of that consignment.
            strSQL &= "       SUM(CASE WHEN ManifestLine_NXT.CNItemLineID > 0 THEN TMS_CNItemLine.Weight ELSE TMS_ConsignmentLine.Weight END) AS [TotalWeight] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN ManifestLine_NXT.CNItemLineID > 0 THEN TMS_CNItemLine.Cubic ELSE TMS_ConsignmentLine.Cubic END) AS [TotalCubic] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN ManifestLine_NXT.CNItemLineID > 0 THEN TMS_CNItemLine.Items ELSE TMS_ConsignmentLine.Items END) AS [TotalItems] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN ManifestLine_NXT.CNItemLineID > 0 THEN TMS_CNItemLine.Pallets ELSE TMS_ConsignmentLine.Pallets END) AS [TotalPallets] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN ManifestLine_NXT.CNItemLineID > 0 THEN TMS_CNItemLine.PalletSpaces ELSE TMS_ConsignmentLine.PalletSpaces END) AS [TotalPalletSpaces] " & vbCrLf
            strSQL &= "     , ManifestLine.ManifestFleetID "
            strSQL &= "   FROM " & vbCrLf
            strSQL &= "       [TMS_ManifestLine] AS [ManifestLine] " & vbCrLf
            strSQL &= "   INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID "
            ' The extra condition CNItemLineID = 0 stops consignment lines from joining when an
            ' item line is used, so an item-level line never also adds its whole consignment's
            ' totals.
            strSQL &= "   LEFT JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = ManifestLine_NXT.ConsignmentID AND ManifestLine_NXT.CNItemLineID = 0 " & vbCrLf
            strSQL &= "   LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = ManifestLine_NXT.CNItemLineID " & vbCrLf
            ' Lines with ManifestFleetID 0 or below are excluded, so lines not assigned to a fleet
            ' adjust no fleet row.
            strSQL &= "   WHERE [ManifestLine].ID IN(" & strIn & ") AND ManifestLine.ManifestFleetID > 0 " & vbCrLf
            strSQL &= "   GROUP BY ManifestLine.ManifestFleetID " & vbCrLf
            strSQL &= " ) AS ItemTotals " & vbCrLf
            strSQL &= " LEFT JOIN [TMS_ManifestFleet] AS [MFlt] ON [MFlt].[ID] = ItemTotals.ManifestFleetID AND ItemTotals.ManifestFleetID > 0 " & vbCrLf
            ' This delete must follow the fleet update, because that update reads these same
            ' next-leg rows to compute its totals.
            strSQL &= " DELETE "
            strSQL &= "   [ManifestLine_NXT] "
            strSQL &= " FROM "
            strSQL &= "    [TMS_ManifestLine] AS [ManifestLine] " & vbCrLf
            strSQL &= " INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID "
            strSQL &= " WHERE ManifestLine.ID IN(" & strIn & ");" & vbCrLf & vbCrLf
            ' The given manifest lines still exist at this point, so their NextPlanningID can
            ' still locate the planning rows to remove.
            strSQL &= " DELETE "
            strSQL &= "   [TMS_ConsignmentPlanning] "
            strSQL &= " FROM "
            strSQL &= "    [TMS_ManifestLine] AS [ManifestLine] " & vbCrLf
            strSQL &= " INNER JOIN TMS_ConsignmentPlanning AS Planning ON Planning.ID = ManifestLine.NextPlanningID " & vbCrLf
            strSQL &= " WHERE ManifestLine.ID IN(" & strIn & ");" & vbCrLf & vbCrLf
            ' The planning row each line came from (matched on PrevPlanningID) is reopened. Its
            ' out flag is cleared, its movement date is stamped, and its status is reset depending
            ' on whether it sits at a manifest location.
            strSQL &= " UPDATE "
            strSQL &= "   [PRV] "
            strSQL &= " SET " & vbCrLf
            strSQL &= "    PRV.[OutActualFlag]   = " & 0 & vbCrLf
            strSQL &= "   ,PRV.[LastMovementDate]   = getdate() " & vbCrLf
            ' GetID is called with the connection while the string is built, so the resulting IDs
            ' are fixed numbers in the text rather than lookups done by SQL.
            strSQL &= "   ,PRV.[StatusID] = CASE WHEN PRV.LocationReferenceTypeID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.Manifest, ReturnTypes.NumField1, False) & " THEN " & vbCrLf
            strSQL &= "           " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.FIRSTAVAIL, ReturnTypes.NumField1, False) & vbCrLf
            strSQL &= "   ELSE " & vbCrLf
            strSQL &= "           " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.TASK_COMPLETED_AWAITING_LOADING, ReturnTypes.NumField1, False) & vbCrLf
            strSQL &= "   END" & vbCrLf
            strSQL &= " FROM [TMS_ConsignmentPlanning] AS [PRV] "
            strSQL &= " INNER JOIN [TMS_ManifestLine] AS [MTRK] ON PRV.ID = MTRK.PrevPlanningID "
            strSQL &= " WHERE MTRK.ID IN(" & strIn & ") " & vbCrLf
            ' The lines themselves are deleted only after every statement that joins through their
            ' PrevPlanningID or NextPlanningID has run.
            strSQL &= " DELETE [MTRK] "
            strSQL &= " FROM [TMS_ManifestLine] AS [MTRK] "
            strSQL &= " WHERE MTRK.ID IN(" & strIn & ") " & vbCrLf

            ' The package link rows are removed by manifest line ID. They are the only rows here
            ' not reached through a join.
            strSQL &= String.Format(" DELETE FROM TMS_TransportPackageManifestLine WHERE ManifestLineID IN({0})", strIn)
        Catch exError As Exception
            ' On failure the caller receives a call to LogCriticalError carrying this method's
            ' name instead of a partial batch, and the exception is also passed to the
            ' connection's handler.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Removes lines whatever their status. Unlike the completed-removal method, it leaves fleet
    ''' totals alone and also clears OutProposedFlag. It chooses the restored status from the
    ''' tracking parameters, the manifest type and the line status.
    ''' </summary>
    Public Shared Function GetSQL_RemoveAnyStatusTrackingFromManifest(ByVal lstManifestLineID As List(Of Int64), ByVal lManifestFleetID As Int64, ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As IConnectionVars) As String
        Try

            Dim strIn As String = ""
            Dim sb As New StringBuilder
            strIn = String.Join(",", lstManifestLineID)


            ' Next planning rows and next-leg lines are both found through
            ' ManifestLine.NextPlanningID, so both deletes need the given lines to still be
            ' present.
            sb.AppendLine(" DELETE ")
            sb.AppendLine("   [TMS_ConsignmentPlanning] ")
            sb.AppendLine(" FROM ")
            sb.AppendLine("    [TMS_ManifestLine] AS [ManifestLine] ")
            sb.AppendLine(" INNER JOIN TMS_ConsignmentPlanning AS Planning ON Planning.ID = ManifestLine.NextPlanningID ")
            sb.AppendLine(" WHERE ManifestLine.ID IN(" & strIn & ");")
            sb.AppendLine(" DELETE ")
            sb.AppendLine("   [ManifestLine_NXT] ")
            sb.AppendLine(" FROM ")
            sb.AppendLine("    [TMS_ManifestLine] AS [ManifestLine] ")
            sb.AppendLine(" INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID ")
            sb.AppendLine(" WHERE ManifestLine.ID IN(" & strIn & ");")


            sb.AppendLine(" UPDATE ")
            sb.AppendLine("   [PRV] ")
            sb.AppendLine(" SET ")
            sb.AppendLine("    PRV.[OutActualFlag]   = " & 0)
            sb.AppendLine("   ,PRV.[OutProposedFlag]   = " & 0)
            sb.AppendLine("   ,PRV.[LastMovementDate]   = getdate() ")
            ' The CASE branches are tested top-down and the first match wins. For example, a row
            ' at the pickup location on a Load manifest gets PickupStatusID, not
            ' SUB_MANIFEST_LOADED, because the location branch comes first.
            sb.AppendLine("  ,PRV.[StatusID] = CASE WHEN PRV.LocationReferenceTypeID = " & typTrackingParams.PickupLocationID & " THEN ")
            sb.AppendLine("       " & typTrackingParams.PickupStatusID)
            ' A row already awaiting return keeps its status, ahead of every manifest-type branch.
            sb.AppendLine(String.Format("    WHEN PRV.StatusID = {0} THEN ", clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.TASK_COMPLETED_AWAITING_RETURN, ReturnTypes.NumField1, False)))
            sb.AppendLine("        PRV.StatusID ")
            ' Concatenating the enum members embeds their numeric values, which are compared
            ' directly with ManifestType.
            sb.AppendLine("    WHEN MTRK.ManifestType IN(" & e_TrackingLocation.Delivery & "," & e_TrackingLocation.Collection & ") THEN ")
            sb.AppendLine("       " & typTrackingParams.ReadyStatusID)


            sb.AppendLine("    WHEN MTRK.ManifestType = " & e_TrackingLocation.Remove & " THEN ")
            sb.AppendLine("       " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.DEPOT_RUN_COMPLETED, ReturnTypes.NumField1, False))
            sb.AppendLine("    WHEN MTRK.ManifestType = " & e_TrackingLocation.Load & " THEN ")
            sb.AppendLine("       " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.SUB_MANIFEST_LOADED, ReturnTypes.NumField1, False))
            sb.AppendLine("    WHEN MTRK.ManifestType = " & e_TrackingLocation.Unload & " THEN ")
            sb.AppendLine("       " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.SUB_MANIFEST_UNLOADED, ReturnTypes.NumField1, False))
            sb.AppendLine("    WHEN MTRK.ManifestType = " & e_TrackingLocation.Through & " THEN ")
            sb.AppendLine("       " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.SUB_MANIFEST_THROUGH_COMPLETE, ReturnTypes.NumField1, False))

            ' This test applies only to manifest types not matched by the branches above, and
            ' returns an active line's source to the ready status.
            sb.AppendLine("    WHEN MTRK.LineStatusID = " & typTrackingParams.ActiveStatusID & " THEN ")
            sb.AppendLine("       " & typTrackingParams.ReadyStatusID)
            sb.AppendLine("    WHEN MTRK.ManifestType IN(" & e_TrackingLocation.Deliver & ", " & e_TrackingLocation.Runsheet & ", " & e_TrackingLocation.Collect & ") THEN ")


            sb.AppendLine("       " & typTrackingParams.ReadyStatusID)
            ' Rows matching no branch keep their current status unchanged.
            sb.AppendLine("    ELSE ")
            sb.AppendLine("       PRV.StatusID ")
            sb.AppendLine("    End ")
            ' RemovedFromActiveManifestFlag is set to 1 only when the removed line had the active
            ' status. Otherwise the existing value is written back.
            sb.AppendLine("   ,PRV.[RemovedFromActiveManifestFlag] = Case When MTRK.LineStatusID = " & typTrackingParams.ActiveStatusID & " THEN ")
            sb.AppendLine("       " & 1)
            sb.AppendLine("    ELSE ")
            sb.AppendLine("       PRV.[RemovedFromActiveManifestFlag] ")
            sb.AppendLine("    END ")
            sb.AppendLine(" FROM [TMS_ConsignmentPlanning] As [PRV] ")
            sb.AppendLine(" INNER JOIN [TMS_ManifestLine] As [MTRK] On PRV.ID = MTRK.PrevPlanningID ")
            sb.AppendLine(" WHERE MTRK.ID In(" & strIn & ")")
            sb.AppendLine(" DELETE [MTRK] ")
            sb.AppendLine(" FROM [TMS_ManifestLine] As [MTRK] ")
            sb.AppendLine(" WHERE MTRK.ID In(" & strIn & ")")

            sb.AppendLine(String.Format(" DELETE FROM TMS_TransportPackageManifestLine WHERE ManifestLineID In({0})", strIn))


            ' If building the text throws, the handler is told and a LogCriticalError call is
            ' returned instead.
            Return sb.ToString()
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
            Return "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
        End Try
    End Function
    ''' <summary>
    ''' Builds two deletes, one for the next planning rows and one for the next-leg lines, but
    ''' leaves the given lines in place. On an exception it returns an empty string rather than a
    ''' LogCriticalError call.
    ''' </summary>
    Public Shared Function GetSQL_DeleteProposedAndRelatedRecords(ByVal lstManifestLineID As List(Of Int64), ByVal typConnection As IConnectionVars) As String
        Dim strSQL = ""
        Try
            Dim strIn As String = ""
            Dim sb As New StringBuilder
            Dim lstIDs As New List(Of Long)
            ' lstIDs is a separate list filled before AddToListWithFutureManifests is called, so
            ' it holds only the IDs as they were on entry.
            lstIDs.AddRange(lstManifestLineID)
            strIn = String.Join(",", lstManifestLineID)

            ' strIn has already been built at this point, so the planning delete below uses the ID
            ' text produced before this call.
            AddToListWithFutureManifests(lstManifestLineID, typConnection)



            sb.AppendLine(" DELETE ")
            sb.AppendLine("   [TMS_ConsignmentPlanning] ")
            sb.AppendLine(" FROM ")
            sb.AppendLine("    [TMS_ManifestLine] AS [ManifestLine] ")
            sb.AppendLine(" INNER JOIN TMS_ConsignmentPlanning AS Planning ON Planning.ID = ManifestLine.NextPlanningID ")
            sb.AppendLine(" WHERE ManifestLine.ID IN(" & strIn & ");")

            ' The next-leg delete takes its IDs from the lstIDs copy made before the call above.
            strIn = String.Join(",", lstIDs)
            sb.AppendLine(" DELETE ")
            sb.AppendLine("   [ManifestLine_NXT] ")
            sb.AppendLine(" FROM ")
            sb.AppendLine("    [TMS_ManifestLine] AS [ManifestLine] ")
            sb.AppendLine(" INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID ")
            sb.AppendLine(" WHERE ManifestLine.ID IN(" & strIn & ");")

            Return sb.ToString()


        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
        End Try
        Return strSQL
    End Function
    Public Shared Function GetSQL_UnlinkBarcodeScanLogsManifestQueueID(ByVal lstManifestLineID As List(Of Int64), ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try

            Dim strIn As String = ""
            Dim sb As New StringBuilder
            strIn = String.Join(",", lstManifestLineID)

            sb.AppendLine(" DECLARE @ManifestID BigInt")
            ' Only the first manifest in @Manifests is used. If the table is empty, @ManifestID
            ' stays NULL and the IF below is false, so nothing is updated.
            sb.AppendLine(" SELECT TOP 1 @ManifestID = ID FROM @Manifests")
            sb.AppendLine(" DECLARE @ManifestQueueID BigInt ")
            sb.AppendLine(" IF @ManifestID > 0 ")
            sb.AppendLine(" BEGIN ")
            sb.AppendLine(" 	IF EXISTS (SELECT TOP 1 ID FROM PDA_ManifestQueue ")
            sb.AppendLine(" 			  WHERE ManifestID = @ManifestID ")
            ' Both queue actions are embedded as their numeric values. The IF EXISTS guard ensures
            ' @ManifestQueueID is only set when such a queue entry exists.
            sb.AppendLine(" 			  AND UpdateType IN (" & CStr(e_ManifestQueueAction.ForceClosure) & ", " & e_ManifestQueueAction.Removal & "))  ")
            sb.AppendLine(" 	BEGIN ")
            sb.AppendLine(" 		SELECT TOP 1 @ManifestQueueID = ID  ")
            sb.AppendLine(" 		FROM PDA_ManifestQueue ")
            sb.AppendLine(" 		WHERE ManifestID = @ManifestID ")
            sb.AppendLine(" 		AND UpdateType IN  (" & CStr(e_ManifestQueueAction.ForceClosure) & ", " & e_ManifestQueueAction.Removal & ") ")
            sb.AppendLine(" 		UPDATE BarcodeScanLog ")
            sb.AppendLine(" 			SET BarcodeScanLog.ManifestQueueID = 0 ")
            sb.AppendLine(" 		FROM ( ")
            sb.AppendLine(" 			SELECT BarcodeScanLog.ID ")
            sb.AppendLine(" 			FROM BarcodeScanLog ")
            ' The first branch matches scan logs directly by the line's CNItemLineID.
            sb.AppendLine(" 			INNER JOIN TMS_ManifestLine ML ON BarcodeScanLog.CNItemLineID = ML.CNItemLineID ")
            sb.AppendLine(" 			WHERE BarcodeScanLog.ManifestQueueID = @ManifestQueueID ")
            sb.AppendLine(" 			AND BarcodeScanLog.ManifestID = @ManifestID ")
            sb.AppendLine(" 			AND ML.ID IN (" & strIn & ") ")
            ' The second branch reaches items packed in a transport package carried by the line.
            ' UNION ALL may list an ID twice, but the join below still updates each scan log row
            ' once.
            sb.AppendLine("           UNION ALL ")
            sb.AppendLine(" 			SELECT BarcodeScanLog.ID ")
            sb.AppendLine(" 			FROM TMS_ManifestLine ")
            sb.AppendLine("           INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = TMS_ManifestLine.TransportPackageID ")
            sb.AppendLine("           INNER JOIN BarcodeScanLog ON BarcodeScanLog.CNItemLineID = TMS_TransportPackageLine.CNItemLineID AND TMS_TransportPackageLine.CNItemLineID > 0  ")
            sb.AppendLine(" 			WHERE BarcodeScanLog.ManifestQueueID = @ManifestQueueID ")
            sb.AppendLine(" 			AND BarcodeScanLog.ManifestID = @ManifestID ")
            sb.AppendLine(" 			AND TMS_ManifestLine.ID IN (" & strIn & ") ")
            sb.AppendLine(" 			AND TMS_ManifestLine.TransportPackageID > 0 ")
            sb.AppendLine("   ) UnlinkIDs  ")
            ' Joining the derived table back on ID limits the update to the collected scan logs,
            ' setting their ManifestQueueID to 0.
            sb.AppendLine(" 		WHERE UnlinkIDs.ID = BarcodeScanLog.ID ")
            sb.AppendLine(" 	END ")
            sb.AppendLine(" END ")

            Return sb.ToString()

        Catch exError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Ends with a semicolon and a line break so several of these statements can be concatenated
    ''' into one batch.
    ''' </summary>
    Public Shared Function GetSQL_SetTMS_ManifestFinStatus(ByVal lManifestID As Int64, ByVal lFinStatusID As Int64, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String
        Try
            strSQL = " UPDATE TMS_Manifest SET [FinancialStatusID] = " & lFinStatusID & " WHERE [ID] = " & lManifestID & "; " & vbCrLf
        Catch exError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Same shape as the financial status statement, but sets StatusID instead.
    ''' </summary>
    Public Shared Function GetSQL_SetTMS_ManifestStatus(ByVal lManifestID As Int64, ByVal lStatusID As Int64, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String
        Try
            strSQL = " UPDATE TMS_Manifest SET [StatusID] = " & lStatusID & " WHERE [ID] = " & lManifestID & "; " & vbCrLf
        Catch exError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Joins one status UPDATE per sub-manifest. An empty list gives an empty string, and an
    ''' exception also yields an empty string.
    ''' </summary>
    Public Shared Function GetSQL_SetSubManifestStatus(ByVal lstSubManifest As List(Of cls_TMS_Manifest), ByVal lStatusID As Int64, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Dim strAll As String = ""
            For Each sub_man As cls_TMS_Manifest In lstSubManifest
                strAll &= GetSQL_SetTMS_ManifestStatus(sub_man.ID, lStatusID, typConnection) & vbCrLf

            Next
            strSQL = strAll
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Sets the multi-load parent consignments of the lines' consignments to the UNLOADED_ONPALLET
    ''' physical status. Only children with MultiLoadFlag &lt;&gt; 0 count, and DISTINCT collapses
    ''' several lines that share one parent into a single ID.
    ''' </summary>
    Public Shared Function GetSQL_SetParentConsignmentPhisicalState(ByVal lstManifestLineID As List(Of Long), ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String
        Try
            strSQL = " UPDATE TMS_Consignment SET PhysicalStatusID = " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.UNLOADED_ONPALLET, ReturnTypes.NumField1, False)
            strSQL = strSQL & " WHERE TMS_Consignment.ID IN ( " & vbCrLf
            strSQL = strSQL & " SELECT DISTINCT(ParentC.ID) FROM TMS_ManifestLine ML " & vbCrLf
            strSQL = strSQL & " INNER JOIN TMS_Consignment ChildC ON ChildC.ID = ML.ConsignmentID And ChildC.MultiLoadFlag <> 0 AND ML.ID IN (" & String.Join(",", lstManifestLineID) & ") " & vbCrLf
            strSQL = strSQL & " INNER JOIN TMS_Consignment ParentC ON ParentC.ID = ChildC.MultiLoadParentConsignmentID ) " & vbCrLf
        Catch exError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Builds a WHERE clause over manifest lines aliased MTRK and passes it to
    ''' GetSQL_MainManifestLinesToActive along with the depot override and proposed-only flag. That
    ''' method receives no line ID list of its own, so this clause is its only filter.
    ''' </summary>
    Public Shared Function GetSQL_SetManifestLineToActive(ByVal lstManifestLineID As List(Of Int64),
                                                          ByVal typTrackingParams As clsTrackingParams,
                                                          ByVal typConnection As IConnectionVars,
                                                          Optional ByVal lOverrideFromDepotID As Int64 = 0,
                                                          Optional ByVal lstPlanningID As List(Of Int64) = Nothing,
                                                          Optional ByVal lManifestID As Int64 = -1,
                                                          Optional bCreateProposedOnly As Boolean = False) As String
        Dim strSQL As String
        Try
            Dim strIn As String = ""
            ' The clause names MTRK, so it is only valid inside SQL that aliases the manifest line
            ' table as MTRK.
            strIn = " WHERE "
            ' When planning IDs are given, lines are chosen by PrevPlanningID and
            ' lstManifestLineID is ignored. The manifest filter applies only when lManifestID > 0,
            ' so the default of -1 leaves it off.
            If lstPlanningID IsNot Nothing Then
                strIn &= " MTRK.PrevPlanningID IN (" & String.Join(",", lstPlanningID) & ") "
                If lManifestID > 0 Then
                    strIn &= " AND MTRK.ManifestID = " & lManifestID & vbCrLf
                End If
            Else
                strIn &= " MTRK.ID IN (" & String.Join(",", lstManifestLineID) & ") " & vbCrLf
            End If
            ' With bCreateProposedOnly False this yields "AND MTRK.LineStatusID IN( n, r, p, s,
            ' i)". With True, the proposed status ID is added before the closing bracket, so
            ' proposed lines are also picked up.
            strIn &= " AND MTRK.LineStatusID IN( " & typTrackingParams.NotifiedStatusID & ", " & typTrackingParams.ReadyStatusID & ", " & typTrackingParams.PickupStatusID & ", " & typTrackingParams.ScheduledStatusID & ", " & typTrackingParams.PickupInProgressStatusID
            If bCreateProposedOnly Then
                strIn &= ", " & typTrackingParams.ProposedStatusID
            End If
            strIn &= ")" & vbCrLf

            strSQL = GetSQL_MainManifestLinesToActive(strIn, typTrackingParams, typConnection, lOverrideFromDepotID, bCreateProposedOnly)

        Catch exError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
        End Try
        Return strSQL
    End Function

#End Region

End Class
