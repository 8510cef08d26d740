' Saves driver-entered extra charges onto consignments and auto-completes manifests by building
' SQL batches and running them through the connection's connector. SaveDriverExtraCharges reads
' PDA_DriverExtraCharges rows for one POP or one PDA upload and saves each one as a consignment
' extra-charge line. AutoCompleteFinishedLocalManifests narrows a list of manifest IDs to those
' with no unfinished lines and matching from and to depots, then hands them to
' AutoCompleteManifests. AutoCompleteManifests runs the GetSQL_ builders plus a manifest status
' update inside one transaction. The builders only return SQL text; on an exception they return an
' EXEC LogCriticalError call, which is then executed in place of the update.
Imports DBConnector.DBConnector
Imports System.Text.RegularExpressions
Imports System.Web
Imports ClientSpecificInterface
Imports CommonLibrary
Imports DevExpress.XtraExport.Implementation
Imports DevExpress.Utils.Extensions
Imports LANTAVIA.Enums
Imports System.Text

Partial Public Class clsTMSPOD

    ''' <summary>
    ''' Returns True when driver charges are disabled or every attempted save succeeded, and False
    ''' after a failed save or an exception. bRepriceConsignment is reset to False and becomes True
    ''' as soon as any save is attempted, even one that fails, so callers should check the return
    ''' value before repricing.
    ''' </summary>
    Public Shared Function SaveDriverExtraCharges(sPDAUID As String, lPOPID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef bRepriceConsignment As Boolean) As Boolean
        Try
            bRepriceConsignment = False
            Dim bSuccess As Boolean = True
            Dim sSQL As String = ""

            ' When the ALLOW_DRIVER_CHARGES client preference is not Yes, nothing is read and the
            ' function returns True with bRepriceConsignment still False.
            If clsClientPreferences.GetClientPrefYesNo("ALLOW_DRIVER_CHARGES", typConnection) = YesNoType.Yes Then
                ' The aliases (Total, Comment, Quantity, Rate) and zero columns give each row the
                ' fields that Populate_TMS_ConsignmentExtraCharges is handed, and ID is fixed at
                ' -1 for every row; Total is quantity times amount, so 3 at 12.50 gives 37.50.
                sSQL = "  SELECT -1 as ID, DC.PDAUID, DC.POPID, DC.ConsignmentID, DC.ManifestID, DC.ChargeID, DC.ChargeQuantity, DC.ChargeAmount, DC.ChargeNotes, DC.UserID, DC.DriverID, " _
                     & " ExtraCharge.Code, ExtraCharge.Description , ExtraCharge.GLAccountID, ExtraCharge.ApplyFuelLevy, DC.ChargeQuantity * DC.ChargeAmount as Total, DC.ChargeNotes as Comment, " _
                     & " 0 as FixedAmount, DC.ChargeQuantity as Quantity, DC.ChargeAmount as Rate,0 as Priority, 0 as TaxID, 0 as TaxAmount, 0 as Override, 0 as GLAccountID, " _
                     & " 0 as AutoPopulated, 0 as AutoPopulatedByContext, 0 as AutoPopulatedLinkID, 0 as ConsignmentContainerID " _
                     & " FROM PDA_DriverExtraCharges DC "
                ' A positive POP ID selects the charges attached to that POP. Zero or a negative
                ' value falls back to the PDA upload ID, joined to PDA_UpdateQueue so that only
                ' charges whose upload is in the queue are read.
                If lPOPID > 0 Then
                    sSQL &= " INNER JOIN TMS_POP on DC.POPID = TMS_POP.ID "
                Else
                    sSQL &= " INNER JOIN PDA_UpdateQueue PUQ on DC.PDAUID = PUQ.PDAUID "
                End If
                sSQL &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = DC.ConsignmentID " _
                     & " LEFT JOIN [ExtraCharge] ON DC.ChargeID = ExtraCharge.ID "
                If lPOPID > 0 Then
                    sSQL &= " WHERE DC.POPID =" & lPOPID.ToString
                Else
                    ' Single quotes are doubled so the PDA ID stays inside the SQL string literal.
                    sSQL &= " WHERE DC.PDAUID='" & Replace(sPDAUID, "'", "''") & "'"
                End If

                Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                ' Only an Is_Empty result skips the loop and leaves bSuccess True.
                If typConnection.dbcConnector.DatasetIsEmpty(dsData) <> TrueFalseErrorType.Is_Empty Then
                    For Each drRow As DataRow In dsData.Tables(0).Rows
                        Dim consEC As LANTAVIA.Entities.cls_TMS_ConsignmentExtraCharges = DBStructure.clsConsignmentExtraCharge.Populate_TMS_ConsignmentExtraCharges(drRow, typConnection)
                        ' After the first failed save, the remaining rows are still populated but
                        ' not saved, and bSuccess stays False.
                        If bSuccess Then
                            bSuccess = DBStructure.clsConsignmentExtraCharge.SaveNewConsignmentExtraChargeLine(consEC, typConnection)
                            bRepriceConsignment = True
                        End If
                    Next drRow
                End If
            End If

            Return bSuccess
        Catch ex As Exception
            ' Any exception is reported through the connection's handler and failure is returned;
            ' no transaction is started here, so nothing is rolled back.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters lstManifests in place and then completes the manifests that remain. The caller's
    ''' list is cleared and refilled with only the qualifying IDs before AutoCompleteManifests runs.
    ''' </summary>
    Private Shared Function AutoCompleteFinishedLocalManifests(lstManifests As List(Of Long), typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim sUpdateSQL As New System.Text.StringBuilder
            Dim dsManifests As DataSet
            Dim manifestID As Long
            Dim hideLines As Boolean = False

            ' _typManifestDefaults is shared, created on first use and then pointed at the current
            ' connection on every call.
            If _typManifestDefaults Is Nothing Then _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")
            _typManifestDefaults.Connection = typConnection
            ' If the MANIFEST default AUTO_COMPLETE_MANIFEST is not Yes, the list is left
            ' untouched and True is returned as though nothing needed doing.
            If _typManifestDefaults.GetValue_DefaultValue("AUTO_COMPLETE_MANIFEST") <> clsYesNoVar.Yes(typConnection) Then Return True
            ' When this default is hidden, status entries 10, 5 and 14 are left out of the
            ' finished lists below, so lines in those statuses count as unfinished and block
            ' completion.
            If _typManifestDefaults.GetValue_HideValue("AUTO_COMPLETE_MANIFEST") Then hideLines = True

            sSQL = "SELECT * FROM (" + vbCrLf
            sSQL &= "SELECT TMS_Manifest.ID, TMS_Manifest.FromDepotID, TMS_Manifest.ToDepotID" + vbCrLf
            ' HasNotCompletedLine is 1 when the manifest has at least one line whose status is
            ' outside the finished list for its type. Lines with ManifestType 1 use entries 8, 12
            ' and 7 (plus 5 and 14), and other types use 6 and 7 (plus 10). ISNULL turns "no such
            ' line" into 0.
            sSQL &= " , ISNULL((SELECT TOP 1 1 FROM TMS_ManifestLine WHERE ManifestID = TMS_Manifest.ID " + vbCrLf
            sSQL &= " AND ((TMS_ManifestLine.ManifestType <> 1 AND TMS_ManifestLine.LineStatusID NOT IN(" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 6)
            If Not hideLines Then
                sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 10)
            End If
            sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7)
            sSQL &= "))" + vbCrLf
            sSQL &= " OR (TMS_ManifestLine.ManifestType = 1 AND TMS_ManifestLine.LineStatusID NOT IN("
            sSQL &= " " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 8)
            sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 12)
            sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7)
            If Not hideLines Then
                sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 5)
                sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 14)
            End If
            sSQL &= " ))" + vbCrLf
            sSQL &= ")   ), 0) AS HasNotCompletedLine "

            sSQL &= " FROM TMS_Manifest"
            sSQL &= " WHERE ID IN (" & String.Join(",", lstManifests) & ")"
            sSQL &= " ) AS Lines "
            ' Only manifests with no unfinished line and the same from and to depot survive. For
            ' example, manifest 10 running from depot 4 to depot 4, with all type-1 lines in entry
            ' 8, is kept; the same manifest running from 4 to 5 is dropped.
            sSQL &= " WHERE HasNotCompletedLine = 0 "
            sSQL &= " AND FromDepotID = ToDepotID "

            dsManifests = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Is_Not_Empty falls through to the completion step. An empty result and a query error
            ' both return False, and the error is reported without a rollback.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsManifests)
                Case TrueFalseErrorType.Is_Not_Empty
                Case TrueFalseErrorType.Error
                    '* don't want to rollback check will dealt with in centralhadler
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case Else
                    Return False
            End Select

            ' The caller's list object is reused for the filtered IDs, so after the call it holds
            ' only the manifests that were put forward for completion.
            lstManifests.Clear()
            For Each dr As DataRow In dsManifests.Tables(0).Rows
                manifestID = dr.Item("ID")
                lstManifests.Add(manifestID)
            Next

            Return AutoCompleteManifests(lstManifests, typConnection)
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs five statements in one transaction in a fixed order, each only if everything before it
    ''' succeeded, then commits. Line completion comes first because the consignment status queries
    ''' count TMS_ConsignmentPlanning rows with InActualFlag = 1, which that step sets. A
    ''' consignment matched by both status steps ends with the arrived status, because that update
    ''' runs second.
    ''' </summary>
    Public Shared Function AutoCompleteManifests(lstManifests As List(Of Long), typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bSuccess As Boolean

            ' If BeginTransaction fails, every step is skipped, and the failure path rolls back
            ' and reports the connector's error.
            bSuccess = typConnection.dbcConnector.BeginTransaction

            If bSuccess Then
                sSQL = GetSQL_UpdateManifestLinesToComplete(lstManifests, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bSuccess Then
                sSQL = GetSQL_SetManifestConsignmentsToConfirmed(lstManifests, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bSuccess Then
                sSQL = GetSQL_SetManifestConsignmentsToArrived(lstManifests, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bSuccess Then
                sSQL = GetSQL_AutoDeliverManifestPickups(lstManifests, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bSuccess Then
                ' Sets each listed manifest to MANIFEST_STATUS entry 3 and stamps the user and
                ' update time. ActFinishDateTime keeps any existing value and is filled only when
                ' it is still NULL.
                sSQL = " UPDATE [TMS_Manifest] SET " + vbCrLf
                sSQL &= "    [StatusID] = " & clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 3)
                sSQL &= ",    [LastUpdated] = getdate(), UpdatedByID = " & typConnection.chlHandler.UserID
                sSQL &= ", ActFinishDateTime = CASE WHEN ActFinishDateTime IS NULL THEN GetDate() ELSE ActFinishDateTime END"
                sSQL &= " WHERE " + vbCrLf
                sSQL &= "   [ID] IN (" & String.Join(",", lstManifests) & ")" + vbCrLf
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' A failed commit is treated like any failed step: roll back, report the connector's
            ' last error and return False.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            Return bSuccess
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds three UPDATE statements over the lines of the listed manifests whose status is entry
    ''' 6, 8, 5 or 14. The last statement moves those lines to entry 7, which is outside that set,
    ''' so it must stay last. If it ran earlier, the filter would no longer match and the first two
    ''' statements would update nothing.
    ''' </summary>
    Private Shared Function GetSQL_UpdateManifestLinesToComplete(lstManifests As List(Of Long), typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            Dim sUpdateSql As String = ""
            Dim sWhere As String = ""

            sWhere = "WHERE ManifestLine.ManifestID IN(" & String.Join(",", lstManifests) & " )"
            sWhere &= " AND ManifestLine.LineStatusID IN(" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 6)
            sWhere &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 8)
            sWhere &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 5)
            sWhere &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 14)
            sWhere &= ")"

            ' sUpdateSql is empty, so the text starts with the first UPDATE. That statement sets
            ' the following manifest line, the one whose PrevPlanningID equals this line's
            ' NextPlanningID, to entry 3. The second statement marks the next
            ' TMS_ConsignmentPlanning record as actual rather than proposed, with status entry 6
            ' when the line's ManifestType is 3 and entry 3 otherwise.
            Return sUpdateSql & " UPDATE " _
                    & "   [ManifestLine_NXT] " _
                    & " SET " & vbCrLf _
                    & "    [LineStatusID] = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3) & vbCrLf _
                    & "   ,[LastMovementDate]  = getdate() " & vbCrLf _
                    & " FROM " _
                    & "    [TMS_ManifestLine] AS [ManifestLine] " & vbCrLf _
                    & " INNER JOIN TMS_ManifestLine AS ManifestLine_NXT ON ManifestLine_NXT.PrevPlanningID = ManifestLine.NextPlanningID " & sWhere & ";" & vbCrLf & vbCrLf _
                    & " UPDATE " _
                    & "   [NXT] " _
                    & " SET " & vbCrLf _
                    & "    NXT.[InActualFlag]   = 1" & vbCrLf _
                    & "   ,NXT.[InProposedFlag]   = 0" & vbCrLf _
                    & "   ,[StatusID] = CASE WHEN ManifestLine.ManifestType = 3 THEN " & vbCrLf _
                    & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 6) & vbCrLf _
                    & " ELSE " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3) & vbCrLf _
                    & " END " & vbCrLf _
                    & "   ,NXT.[LastMovementDate]  = getdate() " & vbCrLf _
                    & "   FROM " _
                    & "     [TMS_ManifestLine] AS [ManifestLine] " & vbCrLf _
                    & "   INNER JOIN TMS_ConsignmentPlanning AS NXT ON NXT.ID = ManifestLine.NextPlanningID " & vbCrLf _
                    & sWhere _
                    & " UPDATE " _
                    & "   [ManifestLine] " _
                    & " SET " & vbCrLf _
                    & "    [LineStatusID]   = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7) & vbCrLf _
                    & "   ,[LastMovementDate]   = getdate() " & vbCrLf _
                    & "   FROM [TMS_ManifestLine] AS [ManifestLine] " & sWhere & ";" & vbCrLf & vbCrLf

        Catch ex As Exception
            ' On an exception, the returned text is a LogCriticalError call, which
            ' AutoCompleteManifests executes in place of the updates.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets PhysicalStatusID to CONSIGN_OPER_STATUS entry 2 for consignments
    ''' on type-1 lines of the listed manifests. Rows are grouped per consignment and manifest
    ''' destination depot, and IsSplit is 1 when any of those lines names an item line (CNItemLineID
    ''' &gt; 0).
    ''' </summary>
    Private Shared Function GetSQL_SetManifestConsignmentsToConfirmed(lstManifests As List(Of Long), typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            Dim sbSQL As New System.Text.StringBuilder

            sbSQL.AppendLine("DECLARE @DepotLocationID AS Bigint")
            ' @DepotLocationID holds TRACKING_LOCATION entry 3 and limits the planning count to
            ' records whose location type matches it.
            sbSQL.AppendLine("SET @DepotLocationID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3))

            sbSQL.AppendLine("UPDATE TMS_Consignment SET PhysicalStatusID = " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 2))
            sbSQL.AppendLine(" FROM TMS_Consignment ")
            sbSQL.AppendLine(" INNER JOIN ( ")
            sbSQL.AppendLine("	SELECT ManifestLines.ConsignmentID, ManifestLines.IsSplit")
            sbSQL.AppendLine("	, ISNULL((")
            ' AllItemsAtStartDepot is 1 when the consignment's item-line count is no more than its
            ' actual planning records that have an item line and sit at the manifest's ToDepotID.
            ' For example, 3 item lines with 2 such records gives 0, and with 3 records gives 1.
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
            sbSQL.AppendLine("		END), 0) AS AllItemsAtStartDepot")
            sbSQL.AppendLine("	FROM")
            sbSQL.AppendLine("		(")
            sbSQL.AppendLine("			SELECT TMS_ManifestLine.ConsignmentID, CASE WHEN MAX(TMS_ManifestLine.CNItemLineID) > 0 THEN 1 ELSE 0 END AS IsSplit, TMS_Manifest.ToDepotID")
            sbSQL.AppendLine("			FROM ")
            sbSQL.AppendLine("				TMS_ManifestLine ")
            sbSQL.AppendLine("			INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID ")
            sbSQL.AppendLine("			INNER JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID  ")
            sbSQL.AppendLine("			WHERE TMS_ManifestLine.ManifestID IN (" & String.Join(",", lstManifests) & ") ")
            sbSQL.AppendLine("			AND TMS_ManifestLine.ManifestType = 1")
            sbSQL.AppendLine("			GROUP BY TMS_ManifestLine.ConsignmentID, TMS_Manifest.ToDepotID")
            sbSQL.AppendLine("		) AS ManifestLines")
            sbSQL.AppendLine(") AS Consignments ON Consignments.ConsignmentID = TMS_Consignment.ID")
            ' A consignment that is not split is updated wherever its items are. A split one is
            ' updated only once all its items are counted at the depot.
            sbSQL.AppendLine("WHERE Consignments.IsSplit = 0 OR AllItemsAtStartDepot = 1")

            Return sbSQL.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' As in the line builder, an exception yields the LogCriticalError text instead of the
            ' update.
            Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
        End Try
    End Function

    ''' <summary>
    ''' Has the same shape as the confirmed query, with three differences. It sets entry 4, it takes
    ''' lines of ManifestType 1 or 2, and it only counts lines where the manifest ends at the
    ''' consignment's DeliveryDepotID. A manifest into any other depot therefore never marks a
    ''' consignment as arrived here.
    ''' </summary>
    Private Shared Function GetSQL_SetManifestConsignmentsToArrived(lstManifests As List(Of Long), typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            Dim sbSQL As New System.Text.StringBuilder

            sbSQL.AppendLine("DECLARE @DepotLocationID AS Bigint")
            sbSQL.AppendLine("SET @DepotLocationID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3))

            sbSQL.AppendLine("UPDATE TMS_Consignment SET PhysicalStatusID = " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 4))
            sbSQL.AppendLine(" FROM TMS_Consignment ")
            sbSQL.AppendLine(" INNER JOIN ( ")
            sbSQL.AppendLine("	SELECT ManifestLines.ConsignmentID, ManifestLines.IsSplit")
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
            ' AllItemsAtDestination uses the same count comparison against the manifest's
            ' ToDepotID, which here equals the consignment's delivery depot.
            sbSQL.AppendLine("		END), 0) AS AllItemsAtDestination")
            sbSQL.AppendLine("	FROM")
            sbSQL.AppendLine("		(")
            sbSQL.AppendLine("			SELECT TMS_ManifestLine.ConsignmentID, CASE WHEN MAX(TMS_ManifestLine.CNItemLineID) > 0 THEN 1 ELSE 0 END AS IsSplit, TMS_Manifest.ToDepotID")
            sbSQL.AppendLine("			FROM ")
            sbSQL.AppendLine("				TMS_ManifestLine ")
            sbSQL.AppendLine("			INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID ")
            sbSQL.AppendLine("			INNER JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID  ")
            sbSQL.AppendLine("			WHERE TMS_ManifestLine.ManifestID IN (" & String.Join(",", lstManifests) & ") ")
            sbSQL.AppendLine("			AND TMS_ManifestLine.ManifestType IN(1, 2)")
            sbSQL.AppendLine("			AND TMS_Manifest.ToDepotID = TMS_Consignment.DeliveryDepotID ")
            sbSQL.AppendLine("			GROUP BY TMS_ManifestLine.ConsignmentID, TMS_Manifest.ToDepotID")
            sbSQL.AppendLine("		) AS ManifestLines")
            sbSQL.AppendLine(") AS Consignments ON Consignments.ConsignmentID = TMS_Consignment.ID")
            ' Unsplit consignments on such manifests are updated at once. Split ones wait until
            ' every item line has an actual planning record at the delivery depot.
            sbSQL.AppendLine("WHERE Consignments.IsSplit = 0 OR AllItemsAtDestination = 1")

            Return sbSQL.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' As in the other builders, an exception yields the LogCriticalError text instead of
            ' the update.
            Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
        End Try
    End Function

End Class
