' Reads and writes transport package records and moves a package through its life: creating and
' updating it together with its lines, its package-level planning rows and its pickup and
' destination addresses, changing its status, deconstructing it, and applying queued handheld
' scans to it. Every database call goes through the connection object's connector. SQL is built as
' strings, and each status, location or action enum is turned into a Param ID through
' clsParamVar.GetID first. Methods that take bWithinTxn begin, commit and roll back their own
' transaction only when it is False, which lets ProcessTransportPackagesScanningRequest run
' UpdateTMS_TransportPackage inside its own transaction. Failures are mostly reported through the
' connection's handler and reach callers as False, an empty object or Nothing.
Imports LANTAVIA
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Text

''' <summary>
''' Apart from GetDetails, which serves the AdvancedTextBox.iGetDetails lookup, every member is
''' Shared and takes the connection object as a parameter, so the class keeps no state of its own
''' between calls.
''' </summary>
Public Class clsTransportPackage
    Implements AdvancedTextBox.iGetDetails

#Region "Populate Procedures"
    ''' <summary>
    ''' Turns the first table of a dataset into package objects, one per row, and reads each column
    ''' by name, so the dataset must carry the columns that GetSQL_TMS_TransportPackage selects. An
    ''' empty dataset gives an empty list. An error state from DatasetIsEmpty is reported and also
    ''' gives an empty list. If a conversion throws partway through, the exception is reported and
    ''' the packages built before that row are still returned.
    ''' </summary>
    Public Shared Function Populate_TMS_TransportPackageList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_TransportPackage)

        Dim lstCollection As New List(Of cls_TMS_TransportPackage)

        Try
            ' DatasetIsEmpty has three outcomes here: True_ skips the loop as having no rows,
            ' False_ fills the list, and Error_ reports the connector's stored exception.
            Dim tTrueFalse As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tTrueFalse <> TrueFalseErrorType.Error_ Then
                If tTrueFalse = TrueFalseErrorType.False_ Then

                    ' Only the first table is read; any further tables in the dataset are ignored.
                    For Each row As DataRow In dtsDataset.Tables(0).Rows

                        Dim  typTMS_TransportPackage As New cls_TMS_TransportPackage
                        ' Numeric columns are assigned straight from the row, so a DBNull in any
                        ' of them throws and ends the loop through the Catch below. Only
                        ' WhenCreated and LastUpdated are guarded against DBNull, and the text
                        ' columns use ToString, which turns DBNull into an empty string.
                        typTMS_TransportPackage.ID = row("ID")
                        typTMS_TransportPackage.PackageNumber = row("PackageNumber").ToString
                        typTMS_TransportPackage.FromDepotID = row("FromDepotID")
                        typTMS_TransportPackage.ToDepotID = row("ToDepotID")
                        typTMS_TransportPackage.PickupAddressID = row("PickupAddressID")
                        typTMS_TransportPackage.PickupAreaID = row("PickupAreaID")
                        typTMS_TransportPackage.DestinationAddressID = row("DestinationAddressID")
                        typTMS_TransportPackage.DestinationAreaID = row("DestinationAreaID")
                        If Not IsDBNull(row("WhenCreated")) Then typTMS_TransportPackage.WhenCreated = row("WhenCreated")
                        typTMS_TransportPackage.CreatedByID = row("CreatedByID")
                        typTMS_TransportPackage.LastUserID = row("LastUserID")
                        If Not IsDBNull(row("LastUpdated")) Then typTMS_TransportPackage.LastUpdated = row("LastUpdated")
                        typTMS_TransportPackage.StatusID = row("StatusID")
                        typTMS_TransportPackage.ContainerID = row("ContainerID")
                        typTMS_TransportPackage.PackageTypeID = row("PackageTypeID")
                        typTMS_TransportPackage.Notes = row("Notes").ToString
                        typTMS_TransportPackage.FleetID = row("FleetID")
                        typTMS_TransportPackage.DebtorID = row("DebtorID")
                        ' Both flags are cast to YesNoType, and the insert and update builders
                        ' write them back as the same enum values.
                        typTMS_TransportPackage.PrintedFlag = CType(row("PrintedFlag"), LANTAVIA.Enums.YesNoType)
                        typTMS_TransportPackage.DeliverAsPackage = CType(row("DeliverAsPackage"), LANTAVIA.Enums.YesNoType)
                        typTMS_TransportPackage.ExternalCommodityID = row("ExternalCommodityID")
                        typTMS_TransportPackage.BookingReference = row("BookingReference").ToString

                        lstCollection.Add(typTMS_TransportPackage)
                        row = Nothing
                    Next

                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstCollection

    End Function


#End Region

#Region " Database Manipulation Procedures"


    ''' <summary>Updates record: TMS_TransportPackage.</summary>
    ''' <param name="typConnection">The current connection object.</param>
    ''' <returns>True/False</returns>
    Public Shared Function UpdateTMS_TransportPackage(ByVal typTMS_TransportPackage As cls_TMS_TransportPackage, ByVal eSource As ePackageAuditSource, _
                                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        ' Saves the header first, then the lines, then the package planning row, and finally the
        ' derived addresses, stopping at the first step that returns False. The address step reads
        ' the saved lines back from the database, so it has to follow SaveTransportPackageLines.
        ' With bWithinTxn False the method owns the transaction: it commits only when every step
        ' succeeded and otherwise rolls back and reports. With bWithinTxn True it leaves commit
        ' and rollback to the caller and only returns the result.
        Dim bReturn As Boolean = False
        Try
            ' A transaction is begun only when the caller hasn't opened one, and the commit and
            ' rollback below test the same flag.
            If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()

            Dim strSQL As String = GetSQL_Update_TMS_TransportPackage(typTMS_TransportPackage, typConnection)

            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' Each later step runs only when all earlier steps returned True, so a failed header
            ' update leaves the lines, the planning row and the addresses unwritten.
            If bReturn = True Then bReturn = clsTransportPackageLine.SaveTransportPackageLines(typTMS_TransportPackage, eSource, typConnection)
            If bReturn = True Then bReturn = SavePlanningRecord(typTMS_TransportPackage, typConnection)

            ' UpdatePackageAddresses rewrites PickupAddressID, PickupAreaID, DestinationAddressID,
            ' DestinationAreaID and DeliverAsPackage on both the row and the object, so values the
            ' header update just wrote for those fields can be replaced here.
            If bReturn = True Then bReturn = UpdatePackageAddresses(typTMS_TransportPackage, typConnection)

            If bWithinTxn = False Then
                If bReturn = True Then bReturn = typConnection.dbcConnector.CommitTransaction()
                If bReturn = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

          
        Catch ex As Exception
            ' In the Catch, rollback happens only for a transaction this method began. Inside a
            ' caller's transaction the exception is only reported and False returned, and the
            ' caller is left to roll back.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bReturn

    End Function

    ''' <summary>Inserts record TMS_TransportPackage.</summary>
    ''' <param name="typConnection">The connection object.</param>
    ''' <returns>True/False</returns>
    Public Shared Function InsertTMS_TransportPackage(ByVal typTMS_TransportPackage As cls_TMS_TransportPackage, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal eSource As ePackageAuditSource) As Boolean


        ' Creates a package in a transaction of its own. It fills in a default status, inserts the
        ' header (generating the package number in SQL when none is given), and reads back the new
        ' identity. It then logs a Created audit, saves the lines, creates the package planning
        ' row and derives the addresses. Any step that returns False rolls back everything, and
        ' the connector's stored error is cleared once it has been reported.
        Dim bReturn As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim strSQL As String = ""
            ' A StatusID of 0 means no status was set; the package then starts with the Param ID
            ' that the TRANSPORT_PACKAGE_STATUS group holds for Open.
            If typTMS_TransportPackage.StatusID = 0 Then typTMS_TransportPackage.StatusID = clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", eTransportPackageStatus.Open, ReturnTypes.NumField1, False)

            ' With no package number, the batch begins by declaring @PackageNumber and setting it
            ' from the SQL expression that GenerateNumber returns.
            ' GetSQL_Insert_TMS_TransportPackage writes @PackageNumber into VALUES under the same
            ' blank-number test. The two tests must stay identical, or the batch refers to an
            ' undeclared variable or declares one it never uses.
            If typTMS_TransportPackage.PackageNumber = "" Then
                strSQL = "DECLARE @PackageNumber AS NVarchar(20) "
                strSQL &= " SET @PackageNumber = (" & clsCommonFunctions.GenerateNumber(typConnection, "TRANSPORT_PACKAGE", "", "", True, "", 0, False) & ")" & vbNewLine
            End If

            ' Appending to strSQL keeps the declaration and the INSERT in one batch, so the
            ' variable is still in scope when the VALUES list uses it.
            strSQL &= GetSQL_Insert_TMS_TransportPackage(typTMS_TransportPackage, typConnection)

            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' The identity is copied to the object before the later steps because the audit, the
            ' lines, the planning row and the address update all use the package ID.
            If bReturn = True Then typTMS_TransportPackage.ID = typConnection.dbcConnector.Identity

            ' The creation audit is recorded at the package's FromDepotID and carries the web user
            ' held on the object.
            If bReturn = True Then bReturn = clsTransportPackageAudit.LogAuditAction(typTMS_TransportPackage.ID, eSource, ePackageAuditAction.Created, 0, 0, typTMS_TransportPackage.FromDepotID, typConnection, typTMS_TransportPackage._WebUserID)
            If bReturn = True Then bReturn = clsTransportPackageLine.SaveTransportPackageLines(typTMS_TransportPackage, eSource, typConnection)
            If bReturn = True Then bReturn = SavePlanningRecord(typTMS_TransportPackage, typConnection)
            If bReturn = True Then bReturn = UpdatePackageAddresses(typTMS_TransportPackage, typConnection)

            ' Commit is tried only after every step succeeded. A failed commit also falls into the
            ' rollback branch below.
            If bReturn = True Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Derives the package's pickup and destination from where its items were before they were
    ''' packed. It reads one line's previous planning row, turns that location into a manifest type,
    ''' and picks addresses to match. It then writes the four address fields and DeliverAsPackage
    ''' back to the package row, changing the passed object as well. A package with no saved lines
    ''' returns True without writing, and a failed read returns False.
    ''' </summary>
    Public Shared Function UpdatePackageAddresses(ByVal typPackage As cls_TMS_TransportPackage, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bGetDestination As Boolean
        ' ynDeliverAsPackage starts at the YesNoType default and becomes Yes only when a single
        ' receiver is found. Whatever it holds is written back, overriding the package's own
        ' DeliverAsPackage.
        Dim ynDeliverAsPackage As YesNoType

        Try

            Dim strSQL As New StringBuilder
            strSQL.AppendLine("SELECT TOP 1")
            ' The CASE yields 1, 2 or 3 from the previous planning row. It gives 1 when that row's
            ' location type Param has NumField1 = 1, otherwise 3 when the row's location is the
            ' consignment's DeliveryDepotID, otherwise 2. The number is cast to e_ManifestType
            ' below.
            strSQL.AppendLine("	  CASE WHEN P_LocationType.NumField1 = 1 THEN ")
            strSQL.AppendLine("			1 ")
            strSQL.AppendLine("		WHEN TRK.LocationReferenceID = TMS_Consignment.DeliveryDepotID THEN ")
            strSQL.AppendLine("			3 ")
            strSQL.AppendLine("		ELSE  ")
            strSQL.AppendLine("			2 ")
            strSQL.AppendLine("		END AS ManifestType")
            strSQL.AppendLine("	, TMS_Consignment.SenderAddressID")
            strSQL.AppendLine("	, TMS_Consignment.SenderAreaID ")
            strSQL.AppendLine("	, TMS_Consignment.ReceiverAddressID ")
            strSQL.AppendLine("	, TMS_Consignment.ReceiverAreaID ")
            strSQL.AppendLine("FROM TMS_TransportPackageLine")
            strSQL.AppendLine("INNER JOIN TMS_ConsignmentPlanning AS TRK ON TRK.ID = TMS_TransportPackageLine.PrevPlanningID")
            strSQL.AppendLine("INNER JOIN Param AS P_LocationType ON P_LocationType.ID = TRK.LocationReferenceTypeID")
            strSQL.AppendLine("INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TRK.ConsignmentID")
            ' Each line is joined through PrevPlanningID to the planning row its item came from
            ' and on to its consignment. The query therefore sees the lines already saved in the
            ' database, not the object's line list.
            strSQL.AppendLine("WHERE TMS_TransportPackageLine.TransportPackageID = " & typPackage.ID)

            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            ' Only False_ (rows found) carries on. An empty result means there are no saved lines
            ' and nothing to derive.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case LANTAVIA.Enums.TrueFalseErrorType.True_
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    '-------
                Case Else
                    Return False
            End Select

            ' Only the first row decides the manifest type and supplies the sender and receiver
            ' values used below. A manifest type other than the three handled leaves the pickup as
            ' it is and doesn't look up a destination.
            Dim eManifestType As e_ManifestType = CType(dstData.Tables(0).Rows(0)("ManifestType"), e_ManifestType)
            Select Case eManifestType
                Case e_ManifestType.FirstLeg
                    'Set pickup address to the package's original origin address
                    typPackage.PickupAddressID = dstData.Tables(0).Rows(0)("SenderAddressID")
                    typPackage.PickupAreaID = dstData.Tables(0).Rows(0)("SenderAreaID")
                    ' The destination is still open at this point and is settled by the
                    ' distinct-receiver query further down.
                    bGetDestination = True

                Case e_ManifestType.Unloading, e_ManifestType.Intransit
                    'Set the pickup location to the origin depot
                    Dim typDepot As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(typPackage.FromDepotID, typConnection, True)
                    ' The area lookup takes its WHERE clause as text, and YesNoType.Yes is
                    ' concatenated into it as its numeric value.
                    Dim typArea As cls_PickupDeliveryArea = clsPickupDeliveryArea.GetPickupDeliveryArea("WHERE DepotID = " & typDepot.ID & " AND DepotFlag = " & YesNoType.Yes, typConnection)
                    typPackage.PickupAddressID = typDepot.AddressID
                    typPackage.PickupAreaID = typArea.ID

                    ' An in-transit package takes its destination straight from this first row's
                    ' receiver and is marked to deliver as a package, so it skips the second
                    ' query. An unloading package goes on to that query.
                    If eManifestType = e_ManifestType.Intransit Then
                        'Set destination address to the original destination address for the package
                        typPackage.DestinationAddressID = dstData.Tables(0).Rows(0)("ReceiverAddressID")
                        typPackage.DestinationAreaID = dstData.Tables(0).Rows(0)("ReceiverAreaID")
                        ynDeliverAsPackage = YesNoType.Yes
                    Else
                        bGetDestination = True
                    End If

            End Select

            ' Runs for FirstLeg and Unloading. Example: lines for two consignments that are both
            ' addressed to receiver address 501 in area 12 give one distinct row, so the
            ' destination becomes 501/12 and DeliverAsPackage is Yes. A third consignment
            ' addressed to 640 makes two rows, and the ToDepot default is used instead.
            If bGetDestination = True Then
                'Get package's original destination surface address
                strSQL.Clear()
                strSQL.AppendLine("SELECT DISTINCT")
                strSQL.AppendLine("	  TMS_Consignment.ReceiverAddressID")
                strSQL.AppendLine("	, TMS_Consignment.ReceiverAreaID")
                strSQL.AppendLine("FROM TMS_TransportPackageLine")
                strSQL.AppendLine("INNER JOIN TMS_ConsignmentPlanning AS TRK ON TRK.ID = TMS_TransportPackageLine.PrevPlanningID")
                strSQL.AppendLine("INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TRK.ConsignmentID")
                strSQL.AppendLine("WHERE TMS_TransportPackageLine.TransportPackageID = " & typPackage.ID)

                dstData = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
                ' Only an error stops here. An empty result carries on and, with a row count of 0,
                ' takes the ToDepot default below.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                        Return False
                End Select

                ' DISTINCT works on the address and area pair, so two consignments with the same
                ' address but different areas count as two destinations.
                If dstData.Tables(0).Rows.Count = 1 Then
                    typPackage.DestinationAddressID = dstData.Tables(0).Rows(0)("ReceiverAddressID")
                    typPackage.DestinationAreaID = dstData.Tables(0).Rows(0)("ReceiverAreaID")
                    ynDeliverAsPackage = YesNoType.Yes
                Else
                    'If the package holds consignments for more than one destination then the default
                    'destination address (for the To Depot) will have to do
                    Dim typDepot As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(typPackage.ToDepotID, typConnection, True)
                    ' The ToDepot's area is found by DepotID with DepotFlag = Yes.
                    ' DeliverAsPackage keeps its default in this branch.
                    Dim typArea As cls_PickupDeliveryArea = clsPickupDeliveryArea.GetPickupDeliveryArea("WHERE DepotID = " & typDepot.ID & " AND DepotFlag = " & YesNoType.Yes, typConnection)
                    typPackage.DestinationAddressID = typDepot.AddressID
                    typPackage.DestinationAreaID = typArea.ID

                End If

            End If


            strSQL.Clear()
            ' The update goes through ExecTransaction, the same call the callers use for their
            ' other writes inside the transaction they opened.
            strSQL.AppendLine("UPDATE TMS_TransportPackage SET PickupAddressID = " & typPackage.PickupAddressID)
            strSQL.AppendLine(", PickupAreaID = " & typPackage.PickupAreaID)
            strSQL.AppendLine(", DestinationAddressID = " & typPackage.DestinationAddressID)
            strSQL.AppendLine(", DestinationAreaID = " & typPackage.DestinationAreaID)
            strSQL.AppendLine(", DeliverAsPackage = " & ynDeliverAsPackage)
            strSQL.AppendLine(" WHERE ID = " & typPackage.ID)

            Return typConnection.dbcConnector.ExecTransaction(strSQL.ToString)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            Return False
        End Try

    End Function


    ''' <summary>Updates the status of a TMS_TransportPackage record.</summary>
    ''' <param name="lTransportPackageId">The record to udpate.</param>
    ''' <param name="ePackageStatus">The status to update to.</param>
    ''' <param name="typConnection">The current connection.</param>
    ''' <returns>True/False</returns>
    Public Shared Function UpdateTMS_TransportPackageStatus(lTransportPackageId As Long, ePackageStatus As eTransportPackageStatus, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        ' Sets only the StatusID column, turning the status enum into its TRANSPORT_PACKAGE_STATUS
        ' Param ID first. When this method owns the transaction, a failed BeginTransaction is
        ' reported and returns False before any SQL runs. With bWithinTxn True the caller's
        ' transaction is used and nothing is committed here.
        Dim bReturn As Boolean = False

        Try

            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            End If

            ' Example: passing eTransportPackageStatus.Closed stores the ID that GetID returns for
            ' Closed in that group, not the enum value itself.
            Dim lStatusID As Long = clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", ePackageStatus, ReturnTypes.NumField1, False)

            Dim strSQL As String = GetSQL_Update_TMS_TransportPackageStatus(lTransportPackageId, lStatusID, typConnection)

            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bWithinTxn = False Then
                ' A failed commit flows into the rollback-and-report branch just below, so when
                ' this method owns the transaction a False result always comes with a report.
                If bReturn = True Then bReturn = typConnection.dbcConnector.CommitTransaction()
                If bReturn = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Updates the status of all consignments with items on the transport package.
    ''' </summary>
    ''' <param name="bIsRemove">If true then the transport package is being removed, otherwise packages are being added</param>
    Public Shared Function UpdatePackageConsignnmentStatus(lTransportPackageID As Long, eManifestType As e_ManifestType, bIsRemove As Boolean, lFromDepotID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Sets PhysicalStatusID on every consignment that has a line on the package. The
        ' operational status depends on the manifest type and on whether the package is being
        ' added or removed. FirstLeg gives Outgoing on add and In_ on remove; Unloading gives
        ' Arrived on add and IsAtDepot on remove. Every other manifest type returns True without
        ' writing anything. The statement runs through ExecSQL, not ExecTransaction.
        Try

            Dim strSql As String
            Dim lOperationalStatusID As Long

            Select Case eManifestType
                Case e_ManifestType.FirstLeg
                    If bIsRemove = True Then
                        lOperationalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.In_, ReturnTypes.NumField1, False)
                    Else
                        lOperationalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Outgoing, ReturnTypes.NumField1, False)
                    End If

                Case e_ManifestType.Unloading
                    If bIsRemove = True Then
                        lOperationalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.IsAtDepot, ReturnTypes.NumField1, False)
                    Else
                        lOperationalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Arrived, ReturnTypes.NumField1, False)
                    End If

                Case Else
                    Return True

            End Select

            ' Because this is an UPDATE ... FROM join, a consignment with several lines on the
            ' package still ends up with the single chosen status.
            strSql = "UPDATE TMS_Consignment SET PhysicalStatusID = " & lOperationalStatusID
            strSql &= " FROM TMS_TransportPackageLine "
            strSql &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_TransportPackageLine.ConsignmentID "
            strSql &= " WHERE TMS_TransportPackageLine.TransportPackageID = " & lTransportPackageID

            ' When removing from an Unloading manifest, only consignments whose PickupDepotID
            ' equals lFromDepotID change. Example: with lFromDepotID 4, a consignment picked up at
            ' depot 4 becomes IsAtDepot, while one picked up at depot 9 keeps its status.
            If eManifestType = e_ManifestType.Unloading And bIsRemove = True Then
                strSql &= " AND TMS_Consignment.PickupDepotID = " & lFromDepotID

            End If

            Return typConnection.dbcConnector.ExecSQL(strSql)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Checks if any of the consignment's items are on an active, non-empty and non-closed package.
    ''' </summary>
    ''' <param name="lConsignmentID">The consignment to check.</param>
    ''' <param name="typConnection">The current connection.</param>
    ''' <returns>True if any items are still on a package</returns>
    Public Shared Function IsConsignmentInActivePackage(lConsignmentID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Looks for any package line of the consignment on a package whose status is neither Empty
        ' nor Closed; TOP 1 is enough because only existence matters. A match returns True and no
        ' match returns False. A query error is reported and returns False; an exception is
        ' reported and returns True.
        Try
            Dim strSql As String = "SELECT TOP 1 TMS_TransportPackage.ID"
            strSql &= " FROM TMS_TransportPackageLine "
            strSql &= " INNER JOIN TMS_TransportPackage ON TMS_TransportPackage.ID = TMS_TransportPackageLine.TransportPackageID "
            strSql &= " WHERE TMS_TransportPackageLine.ConsignmentID = " & lConsignmentID
            strSql &= " AND TMS_TransportPackage.StatusID NOT IN (" & clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", eTransportPackageStatus.Empty, ReturnTypes.NumField1, False)
            strSql &= ", " & clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", eTransportPackageStatus.Closed, ReturnTypes.NumField1, False)
            strSql &= ")"

            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(strSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.True_
                    Return False
                ' False_ means a row was found. Control leaves the Select and reaches the final
                ' Return True.
                Case TrueFalseErrorType.False_

                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Creates the initial planning record (with no consignment) for a package that has lines but no such record yet.
    ''' </summary>
    Private Shared Function SavePlanningRecord(typTransportPackage As cls_TMS_TransportPackage, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' The lookup asks for a package-level planning row (ConsignmentID 0), and an ID of 0 on
        ' the returned object is taken to mean none exists. The insert also needs at least one
        ' line, because it copies its location from the first line's previous planning row.
        Try

            If clsConsignmentPlanning.GetTMS_ConsignmentPlanning("WHERE TMS_ConsignmentPlanning.TransportPackageID = " & typTransportPackage.ID _
                                                                & " AND TMS_ConsignmentPlanning.ConsignmentID = 0 " _
                                                                & "  ORDER BY TMS_ConsignmentPlanning.ID", typConnection).ID = 0 AndAlso Not typTransportPackage.TransportPackageLines Is Nothing _
                                                                AndAlso typTransportPackage.TransportPackageLines.Count > 0 Then

                'The initial planning record should not be recreated if an existing record for this package exists that has the consignment as null

                Dim strSql As String = " INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID] , [LocationReferenceTypeID], [LocationReferenceID] "
                strSql &= ", [StatusID], [InActualFlag], [LastMovementDate], [TransportPackageID] "
                strSql &= " ) "
                strSql &= " SELECT 0 AS ConsignmentID "
                strSql &= ", TRK.LocationReferenceTypeID "
                strSql &= ", TRK.LocationReferenceID "
                ' The status depends on where the first line's item was. If that row's location
                ' type is the StartDepot Param ID, the new row gets the at-depot status; otherwise
                ' it gets Delivered. InActualFlag 1 marks the package as arrived at that location.
                strSql &= ", CASE WHEN TRK.LocationReferenceTypeID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.StartDepot, ReturnTypes.NumField1, False) & " THEN "
                strSql &= "  " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.eAtDepot, ReturnTypes.NumField1, False)
                strSql &= " ELSE " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Delivered, ReturnTypes.NumField1, False)
                strSql &= " END AS StatusID "
                strSql &= ", 1 AS InActualFlag, GetDate() AS LastMovementDate"
                strSql &= ", " & typTransportPackage.ID & " AS TransportPackageID "
                strSql &= " FROM TMS_ConsignmentPlanning AS TRK "
                ' Only TransportPackageLines(0) is read, so the package's starting location
                ' follows whichever line is first in the object's list.
                strSql &= " WHERE ID = " & typTransportPackage.TransportPackageLines(0).PrevPlanningID

                Return typConnection.dbcConnector.ExecTransaction(strSql)

            End If

            ' True is returned when a row already exists or there are no lines, so the save
            ' sequence in the callers carries on.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Create barcode scan logs for all items in the package.
    ''' </summary>
    ''' <returns>True/False</returns>
    Public Shared Function CreateBarcodeScanLogs(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, lTransportPackageID As Long _
                                                 , eAction As eBarcodeScanAction, lManifestID As Long, lUserID As Long) As Boolean

        ' Writes one BarcodeScanLog row per package line in a single INSERT ... SELECT. Each row
        ' is stamped with the current time, the given user, manifest and scan action, and has
        ' WarehouseID and DepotID fixed at 0.
        Try


            Dim strSQL As New StringBuilder
            strSQL.AppendLine("INSERT INTO BarcodeScanLog(")
            strSQL.AppendLine("   Barcode ")
            strSQL.AppendLine(" , ScanDate ")
            strSQL.AppendLine(" , WarehouseID ")
            strSQL.AppendLine(" , UserID ")
            strSQL.AppendLine(" , DepotID ")
            strSQL.AppendLine(" , ManifestID ")
            strSQL.AppendLine(" , ScanActionID ")
            strSQL.AppendLine(" , DateCreated ")
            strSQL.AppendLine(")")
            ' A line with no item line finds no TMS_CNItemLine row through the LEFT JOIN, so
            ' ISNULL falls back to the consignment number. Example: a package with two item lines
            ' and one whole-consignment line gives three log rows, two with item barcodes and one
            ' with the consignment number.
            strSQL.AppendLine("SELECT ISNULL(TMS_CNItemLine.Barcode, TMS_Consignment.Consignment_Number) ")
            strSQL.AppendLine(", GetDate() AS ScanDate ")
            strSQL.AppendLine(", 0 AS WarehouseID")
            strSQL.AppendLine((String.Format(",{0}  AS UserID ", lUserID)))
            strSQL.AppendLine(", 0 AS DepotID")
            strSQL.AppendLine(String.Format(",{0} AS ManifestID ", lManifestID))
            ' The action enum is turned into its BARCODE_SCAN_ACTION Param ID before it is written
            ' to ScanActionID.
            strSQL.AppendLine(String.Format(", {0}", clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", eAction, ReturnTypes.NumField1, False)))
            strSQL.AppendLine(", GetDate() AS DateCreated ")
            strSQL.AppendLine(" FROM TMS_TransportPackageLine ")
            strSQL.AppendLine(" INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_TransportPackageLine.ConsignmentID ")
            strSQL.AppendLine(" LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_TransportPackageLine.CNItemLineID ")
            strSQL.AppendLine(" WHERE TMS_TransportPackageLine.TransportPackageID = " & lTransportPackageID)

            Return typConnection.dbcConnector.ExecSQL(strSQL.ToString)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
#End Region

#Region "SQL Get Procedures"

    ''' <summary>Returns a insert SQL statement to insert a TMS_TransportPackage record.</summary>
    ''' <param name="typConnection">The current connection object.</param>
    ''' <returns>Database record.</returns>
    Public Shared Function GetSQL_Insert_TMS_TransportPackage(ByVal typTMS_TransportPackage As cls_TMS_TransportPackage, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' Builds the INSERT text only and runs nothing. The column list and the values below must
        ' stay in the same order. WhenCreated and LastUpdated come from the server's GetDate(),
        ' and CreatedByID and LastUserID both come from the handler's current user, not from the
        ' object.
        Dim strSQL As String = ""

        Try
            With typTMS_TransportPackage

                strSQL = " INSERT INTO [TMS_TransportPackage] "
                strSQL &= " ( "
                strSQL &= "  [PackageNumber] "
                strSQL &= ", [FromDepotID] "
                strSQL &= ", [ToDepotID] "
                strSQL &= ", [PickupAddressID] "
                strSQL &= ", [PickupAreaID] "
                strSQL &= ", [DestinationAddressID] "
                strSQL &= ", [DestinationAreaID] "
                strSQL &= ", [WhenCreated] "
                strSQL &= ", [CreatedByID] "
                strSQL &= ", [LastUserID] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [StatusID] "
                strSQL &= ", [ContainerID] "
                strSQL &= ", [PackageTypeID] "
                strSQL &= ", [Notes] "
                strSQL &= ", [FleetID] "
                strSQL &= ", [DebtorID] "
                strSQL &= ", [PrintedFlag] "
                strSQL &= ", [DeliverAsPackage] "
                strSQL &= ", [ExternalCommodityID] "
                strSQL &= ", [BookingReference] "

                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "

                ' A blank number writes the @PackageNumber variable that
                ' InsertTMS_TransportPackage declares ahead of this statement. On its own, the
                ' returned text is only complete when PackageNumber is set.
                If .PackageNumber <> "" Then
                    strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.PackageNumber)
                Else
                    strSQL &= "  @PackageNumber "

                End If

                strSQL &= ", " & .FromDepotID
                strSQL &= ", " & .ToDepotID
                strSQL &= ", " & .PickupAddressID
                strSQL &= ", " & .PickupAreaID
                strSQL &= ", " & .DestinationAddressID
                strSQL &= ", " & .DestinationAreaID
                strSQL &= ", GetDate() "
                strSQL &= ", " & typConnection.chlHandler.UserID
                strSQL &= ", " & typConnection.chlHandler.UserID
                strSQL &= ", GetDate() "
                strSQL &= ", " & .StatusID
                strSQL &= ", " & .ContainerID
                strSQL &= ", " & .PackageTypeID
                ' Text columns go through Str2SQL, while numeric and enum fields are concatenated
                ' as they are.
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", " & .FleetID
                strSQL &= ", " & .DebtorID
                strSQL &= ", " & .PrintedFlag
                strSQL &= ", " & .DeliverAsPackage
                strSQL &= ", " & .ExternalCommodityID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BookingReference)

                strSQL &= " ) "

            End With

        Catch ex As Exception
            ' If building fails, the returned text becomes an EXEC of LogCriticalError with this
            ' method's name. A caller that executes it records the failure instead of inserting a
            ' row.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>Returns a update SQL statement to update an TMS_TransportPackage record.</summary>
    ''' <param name="typConnection">The current connection object.</param>
    ''' <returns>Database update.</returns>
    Public Shared Function GetSQL_Update_TMS_TransportPackage(ByVal typTMS_TransportPackage As cls_TMS_TransportPackage, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' Rewrites every editable column of the row with that ID and stamps LastUserID and
        ' LastUpdated. WhenCreated, CreatedByID and PrintedFlag are not in the SET list, so an
        ' update leaves them as they are. In this class PrintedFlag changes only through the
        ' insert and SetPrintedFlag.
        Dim strSQL As String = ""

        Try
            With typTMS_TransportPackage

                strSQL = " UPDATE [TMS_TransportPackage] "
                strSQL &= " SET "
                strSQL &= " [PackageNumber] = " & typConnection.dbcConnector.Str2SQL(.PackageNumber)
                strSQL &= ", [FromDepotID] = " & .FromDepotID
                strSQL &= ", [ToDepotID] = " & .ToDepotID
                strSQL &= ", [PickupAddressID] = " & .PickupAddressID
                strSQL &= ", [PickupAreaID] = " & .PickupAreaID
                strSQL &= ", [DestinationAddressID] = " & .DestinationAddressID
                strSQL &= ", [DestinationAreaID] = " & .DestinationAreaID
                strSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                strSQL &= ", [LastUpdated] = GetDate() "
                strSQL &= ", [StatusID] = " & .StatusID
                strSQL &= ", [ContainerID] = " & .ContainerID
                strSQL &= ", [PackageTypeID] = " & .PackageTypeID
                strSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", [FleetID] = " & .FleetID
                strSQL &= ", [DebtorID] = " & .DebtorID
                ' DeliverAsPackage is written from the object here. UpdateTMS_TransportPackage
                ' then runs UpdatePackageAddresses, which writes its own derived value over it.
                strSQL &= ", [DeliverAsPackage] = " & .DeliverAsPackage
                strSQL &= ", [ExternalCommodityID] = " & .ExternalCommodityID
                strSQL &= ", [BookingReference] = " & typConnection.dbcConnector.Str2SQL(.BookingReference)
                strSQL &= " WHERE "

                ' The row is chosen by ID, so the object must carry the ID of an existing package;
                ' an ID with no row updates nothing.
                strSQL &= " [ID] = " & .ID

            End With

        Catch ex As Exception
            ' Failure returns the same LogCriticalError EXEC text as the insert builder.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>Returns a delete SQL statement to delete an TMS_TransportPackage record.</summary>
    ''' <param name="typConnection">The current connection object.</param>
    ''' <returns>Database record.</returns>
    Public Shared Function GetSQL_Delete_TMS_TransportPackage(ByVal typTMS_TransportPackage As cls_TMS_TransportPackage, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' Deletes only the header row, by ID. Package lines and planning rows are not part of this
        ' statement.
        Dim strSQL As String

        Try

            strSQL = " DELETE [TMS_TransportPackage] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typTMS_TransportPackage.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>Returns a SELECT SQL statement to select records based on passed search condition.</summary>
    ''' <param name="typConnection">The current connection object.</param>
    ''' <returns>SQL Query.</returns>
    Public Shared Function GetSQL_TMS_TransportPackage(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        ' This column list is the set that Populate_TMS_TransportPackageList reads by name, so a
        ' new column must be added in both places. sCondition is appended as given, so it carries
        ' its own WHERE or ORDER BY keyword; an empty condition selects every package.
        Dim strSQL As String

        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [PackageNumber] "
            strSQL &= ", [FromDepotID] "
            strSQL &= ", [ToDepotID] "
            strSQL &= ", [PickupAddressID] "
            strSQL &= ", [PickupAreaID]"
            strSQL &= ", [DestinationAddressID] "
            strSQL &= ", [DestinationAreaID] "
            strSQL &= ", [WhenCreated] "
            strSQL &= ", [CreatedByID] "
            strSQL &= ", [LastUserID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [StatusID] "
            strSQL &= ", [ContainerID] "
            strSQL &= ", [PackageTypeID] "
            strSQL &= ", [Notes] "
            strSQL &= ", [FleetID] "
            strSQL &= ", [DebtorID] "
            strSQL &= ", [PrintedFlag] "
            strSQL &= ", [DeliverAsPackage] "
            strSQL &= ", [ExternalCommodityID] "
            strSQL &= ", [BookingReference] "

            strSQL &= " FROM [TMS_TransportPackage] "

            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>Returns a udpate SQL statement to update a TMS_TransportPackages's status.</summary>
    ''' <param name="lTransportPackageId">The record to update.</param>
    ''' <param name="lStatusID">The id of the parameter record from the TRANSPORT_PACKAGE_STATUS variable for the required status</param>
    ''' <param name="typConnection">The current connection object.</param>
    ''' <returns>Database record.</returns>
    Public Shared Function GetSQL_Update_TMS_TransportPackageStatus(lTransportPackageId As Long, lStatusID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' Example: package 42 with status ID 17 gives UPDATE [TMS_TransportPackage] SET [StatusID]
        ' = 17 WHERE [ID] = 42. Nothing else on the row changes.
        Dim strSQL As String = ""

        Try

            strSQL = " UPDATE [TMS_TransportPackage] "
            strSQL &= " SET "
            strSQL &= " [StatusID] = " & lStatusID
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & lTransportPackageId

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

#End Region

#Region "GET Procedures"

    Public Shared Function GetTMS_TransportPackage(ByVal lTMS_TransportPackageID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_TMS_TransportPackage

        ' Loads a package by ID and fills three working fields that the package row doesn't hold:
        ' _CurrentDepotID, _ActiveManifestID and _ManifestToDepotID. When nothing matches the ID,
        ' the returned object is the empty one from the search overload, and the two extra queries
        ' still run against the requested ID. Query errors are reported, but the object is still
        ' returned.
        Dim typTMS_TransportPackage As New cls_TMS_TransportPackage
        Try

            typTMS_TransportPackage = GetTMS_TransportPackage(" WHERE [ID] = " & lTMS_TransportPackageID, typConnection)
            If bHeaderOnly = False Then typTMS_TransportPackage.TransportPackageLines = clsTransportPackageLine.GetTMS_TransportPackageLineList("WHERE [TransportPackageID] = " & typTMS_TransportPackage.ID, typConnection)

            ' The current depot is the location of the package-level planning row (ConsignmentID
            ' 0) that has arrived (InActualFlag 1) and not yet left (OutActualFlag 0).
            Dim strSQL As String = String.Format("SELECT TOP 1 LocationReferenceID FROM TMS_ConsignmentPlanning WHERE TransportPackageID = {0} AND InActualFlag = 1 AND OutActualFlag = 0 AND ConsignmentID = 0 ", lTMS_TransportPackageID)
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.True_
                    '--No search results
                Case TrueFalseErrorType.False_
                    typTMS_TransportPackage._CurrentDepotID = dstData.Tables(0).Rows(0)("LocationReferenceID")
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            ' A manifest line for this package in Bagging, Palletised, ForSortation, Loaded or
            ' InTransit status marks the active manifest. Its FromDepotID becomes the current
            ' depot only when the planning query found none, and its ToDepotID is kept as
            ' _ManifestToDepotID. Example: with no open planning row and a Loaded line on a
            ' manifest from depot 3 to depot 8, _CurrentDepotID becomes 3 and _ManifestToDepotID
            ' becomes 8.
            strSQL = "SELECT TOP 1 ManifestID, TMS_Manifest.FromDepotID, TMS_Manifest.ToDepotID FROM TMS_ManifestLine "
            strSQL &= " INNER JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID "
            strSQL &= String.Format(" WHERE TransportPackageID = {0} AND LineStatusID IN(", lTMS_TransportPackageID) & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Bagging, ReturnTypes.NumField1, False)
            strSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Palletised, ReturnTypes.NumField1, False)
            strSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.ForSortation, ReturnTypes.NumField1, False)
            strSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Loaded, ReturnTypes.NumField1, False)
            strSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.InTransit, ReturnTypes.NumField1, False) & ")"
            dstData = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.True_
                    '--No search results
                Case TrueFalseErrorType.False_
                    typTMS_TransportPackage._ActiveManifestID = dstData.Tables(0).Rows(0)("ManifestID")
                    If typTMS_TransportPackage._CurrentDepotID = 0 Then typTMS_TransportPackage._CurrentDepotID = dstData.Tables(0).Rows(0)("FromDepotID")
                    typTMS_TransportPackage._ManifestToDepotID = dstData.Tables(0).Rows(0)("ToDepotID")
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_TransportPackage

    End Function

    ''' <summary>Gets a TMS_TransportPackage record.</summary>
    ''' <param name="typConnection">The current connection object.</param>
    ''' <returns>LANTAVIA.TMS_TransportPackage.</returns>
    Public Shared Function GetTMS_TransportPackage(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_TransportPackage

        ' Returns the first package the search clause matches, with its lines loaded. When nothing
        ' matches it returns a new package object. The clause goes straight to
        ' GetSQL_TMS_TransportPackage, so it carries its own WHERE.
        Try

            Dim strSQL As String = GetSQL_TMS_TransportPackage(typConnection, sSearchClause)
            Dim lstTMS_TransportPackage As List(Of cls_TMS_TransportPackage) = Populate_TMS_TransportPackageList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            If lstTMS_TransportPackage.Count > 0 Then
                lstTMS_TransportPackage(0).TransportPackageLines = clsTransportPackageLine.GetTMS_TransportPackageLineList("WHERE TransportPackageID = " & lstTMS_TransportPackage(0).ID, typConnection)
                Return lstTMS_TransportPackage(0)
            Else
                Return New cls_TMS_TransportPackage
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>Gets a collection of TMS_TransportPackage records.</summary>
    ''' <param name="typConnection">The current connection object.</param>
    ''' <returns>Collection of TMS_TransportPackage objects.</returns>
    Public Shared Function GetTMS_TransportPackageByContainer(lContainerID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lExceptID As Long = 0) As List(Of cls_TMS_TransportPackage)

        ' Lists the packages in a container other than the one with lExceptID, leaving out Empty
        ' and Closed packages. Example: container 7 with lExceptID 42 returns every other package
        ' in container 7 that is neither Empty nor Closed. No match, or a query error, gives an
        ' empty list.
        Dim lstCollection As New List(Of cls_TMS_TransportPackage)
        Try

            Dim strWhere As String = String.Format(" WHERE [ID] <> {0} AND ContainerID = {1} And StatusID Not In ({2},{3})", lExceptID, lContainerID _
                                                   , clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", eTransportPackageStatus.Empty, ReturnTypes.NumField1, False) _
                                                   , clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", eTransportPackageStatus.Closed, ReturnTypes.NumField1, False))

            Dim strSQL As String = GetSQL_TMS_TransportPackage(typConnection, strWhere)
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.True_
                    '--No search results

                Case TrueFalseErrorType.False_
                    ' Populate runs only when rows exist; the empty case keeps the list created
                    ' above.
                    lstCollection = Populate_TMS_TransportPackageList(dstData, typConnection)
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstCollection

    End Function


#End Region

#Region "Exist Procedures"

    ''' <summary>
    ''' Tests whether another transport package with the passed package number exists.
    ''' </summary>
    ''' <param name="sCode">The package number to check.</param>
    ''' <param name="lExceptID">The package to leave out of the check.</param>
    ''' <returns>True if such a package exists</returns>
    Public Shared Function IsExist_TMS_TransportPackage(sCode As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lExceptID As Long = 0) As Boolean

        ' Str2SQL quotes the number for the comparison, and the ID filter lets an edit skip its
        ' own row. Example: while editing package 42 numbered P100, passing lExceptID 42 makes
        ' only a different package numbered P100 return True. A query error, or an exception,
        ' returns False.
        Dim bReturn As Boolean = False

        Try

            Dim strSQL As String = GetSQL_TMS_TransportPackage(typConnection, " WHERE [PackageNumber] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)

                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True_
                    '--No search results
                    Return False
                Case TrueFalseErrorType.False_
                    '--Record exists
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bReturn


    End Function

#End Region

#Region " GetDetails interface"

    Public Function GetDetails(ByRef lID As Int64, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        ' Delegates to clsCommonFunctions.GetDetail against TMS_TransportPackage, using
        ' PackageNumber as both the code column and the description column.
        Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "TMS_TransportPackage", "PackageNumber", "PackageNumber", False, "", chlHandler, "")

    End Function

#End Region

#Region " DeconstructTransportPackage "


    ''' <summary>
    ''' Deconstructs a transport package. If the package is located at the final destination then all consignments are delivered
    ''' </summary>
    Public Shared Function DeconstructTransportPackage(lTransportPackageID As Long, _
                             typConnection As LANTAVIA.Interfaces.IConnectionVars, eSource As ePackageAuditSource, Optional bAlwaysDeconstruct As Boolean = False _
                             , Optional lWebUserID As Long = 0) As Boolean

        ' Empties a package and closes it in one transaction. It works out from the package-level
        ' planning rows whether the package is at its end point, then rewrites or completes those
        ' rows and writes the audits. It sets the status to Closed, delivers eligible
        ' auto-delivery consignments, clears non-final manifest lines and deletes the package
        ' lines. A package already in Closed status returns True at once. One on an active
        ' manifest, or locked, returns False with a message.
        Dim blnProceed As Boolean, bIsFinalDestination As Boolean
        Dim strSQL As New System.Text.StringBuilder
        Try

            Dim dstCurrentLocation As DataSet, dstConsigns As DataSet = Nothing, lCurrentDepotID As Long = -1, rowCurrentTracking As DataRow
            Dim typPackage As cls_TMS_TransportPackage = GetTMS_TransportPackage(lTransportPackageID, typConnection, False)
            ' A package already in Closed status returns True with no change, so a repeated call
            ' leaves it as it is.
            If typPackage.StatusID = clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", eTransportPackageStatus.Closed, ReturnTypes.NumField1, False) Then Return True

            ' The validity check runs before any transaction, so a refusal leaves nothing to roll
            ' back.
            If IsPackageValidForDeconstruct(typPackage, typConnection) = False Then Return False

            'Get the package's current depot
            strSQL.AppendLine("SELECT TOP 2 * FROM TMS_ConsignmentPlanning WHERE TransportPackageID =" & lTransportPackageID & " AND ConsignmentID = 0 ORDER BY LastMovementDate DESC, ID DESC")
            ' Package-level rows (ConsignmentID 0) are read newest first. The newest gives the
            ' current depot, and a second row sets bIsFinalDestination. Example: a package with
            ' only the row that SavePlanningRecord made gives one row and is not treated as at its
            ' end; once another such row exists there are two, and the newest row's
            ' LocationReferenceID is the delivery depot. With no rows, lCurrentDepotID stays -1.
            dstCurrentLocation = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstCurrentLocation)

                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True_

                Case TrueFalseErrorType.False_
                    rowCurrentTracking = dstCurrentLocation.Tables(0).Rows(0)
                    lCurrentDepotID = rowCurrentTracking("LocationReferenceID")
                    If dstCurrentLocation.Tables(0).Rows.Count > 1 Then
                        bIsFinalDestination = True

                    End If

            End Select

            If bIsFinalDestination = True Then
                strSQL.Clear()

                'If the package is at the final destination then get all consignments with items on the package but which are set to be auto delivered
                strSQL.AppendLine("SELECT DISTINCT TMS_TransportPackageLine.ConsignmentID, CASE WHEN TMS_TransportPackageLine.CNItemLineID > 0 THEN 1 ELSE 0 END AS IsSplit ")
                strSQL.AppendLine(" FROM TMS_TransportPackageLine ")
                strSQL.AppendLine(" INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_TransportPackageLine.ConsignmentID ")
                strSQL.AppendLine(" WHERE TMS_TransportPackageLine.TransportPackageID = " & lTransportPackageID)
                strSQL.AppendLine(" AND TMS_Consignment.AutoDelivery = 1 AND TMS_Consignment.DeliveryDepotID = " & lCurrentDepotID)
                dstConsigns = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstConsigns)

                    Case TrueFalseErrorType.Error_
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    Case TrueFalseErrorType.True_

                    Case TrueFalseErrorType.False_

                End Select

            End If

            ' A failed begin leaves blnProceed False, which skips every step guarded by it.
            blnProceed = typConnection.dbcConnector.BeginTransaction()

            strSQL.Clear()
            'Update the current location record to be the last planning movement
            If bIsFinalDestination = False Then
                ' Not at the end point: the items' previous planning rows are reopened
                ' (OutActualFlag 0), with the at-depot status for a StartDepot location and
                ' Delivered otherwise. Then every planning row tagged with this package is
                ' deleted, so the items read as being where they were before packing.
                strSQL.Append("UPDATE TMS_ConsignmentPlanning SET OutActualFlag = 0, StatusID = CASE WHEN LocationReferenceTypeID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.StartDepot, ReturnTypes.NumField1, False))
                strSQL.AppendLine(" THEN " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.eAtDepot, ReturnTypes.NumField1, False))
                strSQL.AppendLine(" ELSE " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Delivered, ReturnTypes.NumField1, False))
                strSQL.AppendLine(" END")
                strSQL.AppendLine(" FROM TMS_ConsignmentPlanning")
                strSQL.AppendLine(" INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.PrevPlanningID = TMS_ConsignmentPlanning.ID")
                strSQL.AppendLine(" WHERE TMS_TransportPackageLine.TransportPackageID = " & lTransportPackageID)
                'Delete all the package planning records
                strSQL.AppendLine()
                strSQL.AppendLine("DELETE TMS_ConsignmentPlanning FROM TMS_ConsignmentPlanning WHERE TransportPackageID =  " & lTransportPackageID)

            Else
                'If the package is at the destination then add a completed planning record to represent the package is actually completed e.g. opened by recipient
                strSQL.AppendLine("INSERT INTO TMS_ConsignmentPlanning(ConsignmentID, CNItemLineID, LocationReferenceTypeID, LocationReferenceID, InActualFlag, StatusID, LastMovementDate)")
                ' At the end point, each package line gets its own Delivered row at the EndDepot
                ' location for the current depot. The row carries the line's consignment and item
                ' IDs but no package ID.
                strSQL.AppendLine(String.Format("SELECT TMS_TransportPackageLine.ConsignmentID, TMS_TransportPackageLine.CNItemLineID, {0}", clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.EndDepot, ReturnTypes.NumField1, False)))
                strSQL.AppendLine(String.Format(", {0}, 1 AS InActualFlag", lCurrentDepotID))
                strSQL.AppendLine(String.Format(", {0}, GetDate() AS LastMovementDate", clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Delivered, ReturnTypes.NumField1, False)))
                strSQL.AppendLine("FROM TMS_TransportPackageLine ")
                strSQL.AppendLine(String.Format(" WHERE TransportPackageID = {0}", lTransportPackageID))
                'Update the current location record to have a status of 'Completed'
                strSQL.Append(String.Format("UPDATE TMS_ConsignmentPlanning SET OutActualFlag = 1, StatusID = {0}", clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Completed, ReturnTypes.NumField1, False)))
                strSQL.AppendLine(String.Format(" WHERE TransportPackageID = {0} AND ConsignmentID = 0", lTransportPackageID))
            End If


            ' Both branches build a multi-statement batch that runs as one ExecTransaction call.
            If blnProceed = True Then blnProceed = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)

            'Create the Manifest audit trail
            If blnProceed = True Then blnProceed = clsTransportPackageAudit.LogRemoveAllConsignsAuditAction(lTransportPackageID, eSource, typPackage._CurrentDepotID, typConnection, lWebUserID)

            'Create the transport package audit
            If blnProceed = True Then blnProceed = clsTransportPackageAudit.LogAuditAction(lTransportPackageID, eSource, ePackageAuditAction.Deconstructed, 0, 0, typPackage._CurrentDepotID, typConnection, lWebUserID)

            'Update the package status to closed
            If blnProceed = True Then
                strSQL.Clear()
                ' Closing the package also stamps LastUpdated and the handler's user alongside the
                ' Closed status ID.
                strSQL.AppendLine("UPDATE TMS_TransportPackage SET StatusID = " & clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", eTransportPackageStatus.Closed, ReturnTypes.NumField1, False))
                strSQL.AppendLine(", LastUpdated = GetDate(), LastUserID = " & typConnection.chlHandler.UserID & " WHERE ID = " & typPackage.ID)
                blnProceed = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
            End If

            ' Delivery uses the list read before the transaction, which has rows only when the
            ' package was at its end point. For a split consignment, CheckAllItemsAtLocation for
            ' the current depot decides; whole-consignment lines go straight to DeliverConsign.
            If typConnection.dbcConnector.DatasetIsEmpty(dstConsigns) = TrueFalseErrorType.False_ Then
                Dim bFullLeg As Boolean
                For Each rowConsign As DataRow In dstConsigns.Tables(0).Rows
                    If rowConsign("IsSplit") = YesNoType.Yes Then
                        'Only applies to split consignments. If items from the consignment are on another package which isn't completed yet then
                        'don't attempt to deliver this consignment
                        bFullLeg = clsCNItemLine.CheckAllItemsAtLocation(rowConsign("ConsignmentID"), e_LocationReferenceType.Depot, lCurrentDepotID, typConnection)
                    Else
                        bFullLeg = True
                    End If

                    If bFullLeg = True Then DeliverConsign(rowConsign("ConsignmentID"), lCurrentDepotID, typConnection)
                Next
            End If

            'Delete all active manifest data
            If blnProceed = True And (bAlwaysDeconstruct Or bIsFinalDestination = False) Then

                strSQL.Clear()
                ' Manifest lines are removed when the package isn't at its end point, or when
                ' bAlwaysDeconstruct forces it. Lines in Completed, PartDelivered, Received,
                ' ReturnedToRecipient or ReadyToPick status are kept. The Manifest lock under the
                ' package ID is released afterwards, whatever the delete returned.
                strSQL.AppendLine("DELETE TMS_ManifestLine FROM TMS_ManifestLine ")
                strSQL.AppendLine("INNER JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID")
                strSQL.AppendLine("WHERE TMS_ManifestLine.TransportPackageID = " & typPackage.ID)
                strSQL.Append("AND TMS_ManifestLine.LineStatusID NOT IN (" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Completed, ReturnTypes.NumField1, False))
                strSQL.Append("," & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.PartDelivered, ReturnTypes.NumField1, False))
                strSQL.Append("," & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Received, ReturnTypes.NumField1, False))
                strSQL.Append("," & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.ReturnedToRecipient, ReturnTypes.NumField1, False))
                strSQL.Append("," & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.ReadyToPick, ReturnTypes.NumField1, False))
                strSQL.AppendLine(")")
                blnProceed = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                'Unlock the record
                Call clsRecordLock.UnLockRecord(eRecordLockType.Manifest, typPackage.ID, typConnection)

            End If

            'Remove all consignment items from the package
            If blnProceed = True Then
                strSQL.Clear()
                ' The lines are deleted last, so the earlier statements that join or select from
                ' TMS_TransportPackageLine still find the package's contents.
                strSQL.AppendLine("DELETE FROM TMS_TransportPackageLine WHERE TransportPackageID = " & lTransportPackageID)
                blnProceed = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
            End If

            If blnProceed = True Then blnProceed = typConnection.dbcConnector.CommitTransaction()
            ' A failed commit also ends up in this branch, which reports the error and then rolls
            ' back.
            If blnProceed = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.RollbackTransaction()
            End If

            Return blnProceed

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typConnection.dbcConnector.RollbackTransaction()
            Return False
        End Try

    End Function

    Private Shared Function DeliverConsign(lConsignmentID As Long, lDestinationDepotID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Marks a whole consignment delivered at the given depot. It gathers the IDs of all its
        ' item lines and has clsConsignmentLine build the destination planning SQL for a
        ' consignment object that carries only the ID and, as DeliveryDepotID, the given depot. It
        ' runs that SQL through ExecTransaction and then sets the operational status to Delivered.
        ' A consignment with no item lines passes an empty list. A failed item query returns False
        ' before anything is written.
        Dim bReturn As Boolean
        Try
            Dim lstCNItemLines As New List(Of Long)
            Dim strSQL As String = "SELECT TMS_CNItemLine.ID FROM TMS_CNItemLine "
            strSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID "
            strSQL &= " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)

                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True_
                    '--No results
                Case TrueFalseErrorType.False_

                    For Each row As DataRow In dstData.Tables(0).Rows
                        lstCNItemLines.Add(row("ID"))
                    Next

            End Select

            strSQL = clsConsignmentLine.GetSQL_CreateDestinationRecord(New cls_TMS_Consignment With {.ID = lConsignmentID, .DeliveryDepotID = lDestinationDepotID}, lstCNItemLines, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bReturn = True Then
                bReturn = clsConsignment.UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.Delivered, typConnection, eConsignFinStatus.NoChange, True, False, DateTime.MinValue, -1)
            End If
            Return bReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Private Shared Function IsPackageValidForDeconstruct(typPackage As cls_TMS_TransportPackage, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Blocks deconstruction in two cases and shows a message for each. The first is a package
        ' on an active manifest; the message names the package number and the manifest number
        ' looked up by its ID. The second is any CheckLock result other than False_ for the
        ' Manifest lock type under the package's ID, so an error from the lock check also blocks.
        Try
            Dim strRecordID As String = ""


            If typPackage._ActiveManifestID > 0 Then
                Dim strManifest As String = ""
                Call clsCommonFunctions.GetDetail(typPackage._ActiveManifestID, strManifest, "", AdvancedTextBox.eSearchField.ID, "TMS_Manifest", "ManifestNumber", "ManifestNumber", False, "", typConnection.chlHandler, "")
                typConnection.chlHandler.MLMsg_Handler("clsTransportPackage_1", MsgBoxStyle.Exclamation, typPackage.PackageNumber, strManifest)

                Return False
            End If

            If clsRecordLock.CheckLock(clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.Manifest, ReturnTypes.NumField1, False), typPackage.ID, False, typConnection, strRecordID, "", 0) <> TrueFalseErrorType.False_ Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


#End Region

#Region "Set Printed Flag"


    Public Shared Function SetPrintedFlag(lPackageID As Long, ynValue As LANTAVIA.Enums.YesNoType, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Wraps the single ID in a one-element list, so both overloads build the same UPDATE.
        Try
            Return SetPrintedFlag(New List(Of Long) From {lPackageID}, ynValue, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Public Shared Function SetPrintedFlag(lstPackageIDs As List(Of Long), ynValue As LANTAVIA.Enums.YesNoType, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Try

            ' Example: IDs 12 and 15 join to WHERE ID IN (12,15), and PrintedFlag is set to the
            ' YesNoType value as a number.
            Dim strSql As String = "UPDATE TMS_TransportPackage SET PrintedFlag = " & ynValue & " WHERE ID IN " & "(" & String.Join(",", lstPackageIDs) & ")"
            Return typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try


    End Function

#End Region

#Region " ProcessTransportPackagesScanningRequest"

    Public Shared Function ProcessTransportPackagesScanningRequest(typConnection As clsConnectionVars, rowManifestQueue As DataRow) As Boolean

        ' Applies the handheld scans queued for one package. It loads the package, rejects
        ' finished packages and reads the queue row's scan logs in scan order. For each barcode it
        ' decides whether the item is already on the package, must come off a delivered manifest,
        ' must move from another package, must drop into a sort bin, or must be added from its
        ' current planning row. Changes are gathered on the in-memory package and saved at the end
        ' through UpdateTMS_TransportPackage, inside the one transaction this method opens.
        Dim strSQL As String = ""

        Dim dtDeliveries As DataView = New DataView()
        Dim dtMultiItemsManifestLine As New DataView()
        Dim dtPackageLines As New DataView

        Try

            Dim strConFltr As String
            Dim dstScanLogs As DataSet = Nothing, dstCreatedToDepotPlanning As DataSet = Nothing

            Dim bSuccess As Boolean, lPackageID As Long

            Dim iRowNo As Integer
            Dim typCurrentPackage As cls_TMS_TransportPackage
            Dim lLastConsignmentID As Long, tracking As DataRow
            Dim typScanLog As cls_BarcodeScanLog, bIs_ScanBin As Boolean

            ' The tracking parameters object is built once and passed to
            ' RemoveConsignmentsFromCompletedManifest for every scan.
            Dim typTRKParams As New clsTrackingParams(typConnection)

            Dim lstConsignment As New List(Of Long)
            Dim lstManifestLine As New List(Of Long)
            Dim DictConsignmentLines As New Dictionary(Of Long, List(Of Long))

            lPackageID = rowManifestQueue("TransportPackageID")
            typCurrentPackage = GetTMS_TransportPackage(lPackageID, typConnection, False)

            ' A package with no open planning row and no active manifest is treated as being at
            ' its FromDepotID.
            If typCurrentPackage._CurrentDepotID = 0 Then typCurrentPackage._CurrentDepotID = typCurrentPackage.FromDepotID

            ' Closed, Collected and Empty packages can't take scans. The request is reported as an
            ' error naming the package, the description of its current status and the queue user;
            ' the queue row is marked Processed and True is returned.
            Select Case clsParamVar.GetEnum(typConnection, "TRANSPORT_PACKAGE_STATUS", typCurrentPackage.StatusID, ReturnTypes.NumField1, False)
                Case eTransportPackageStatus.Closed, eTransportPackageStatus.Collected, eTransportPackageStatus.Empty
                    'Update queue record to be processed once at least one scan has been carried out to indicate that the request was processed
                    Dim strOldStatus, strUser As String
                    strOldStatus = ""
                    strUser = ""
                    strOldStatus = clsParamVar.GetValue(typConnection, "TRANSPORT_PACKAGE_STATUS", ReturnTypes.Description, typCurrentPackage.StatusID, ReturnTypes.ID, False, False)
                    strUser = clsUser.GetUserUName(rowManifestQueue("UserID"), typConnection)
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.chlHandler.GetMLMessage("clsTMS_Manifest_7", typCurrentPackage.PackageNumber, strOldStatus, strUser), MsgBoxStyle.Critical)
                    strSQL = "UPDATE PDA_ManifestQueue SET Processed = 1 WHERE ID = " & rowManifestQueue("ID")
                    typConnection.dbcConnector.ExecSQL(strSQL)
                    Return True
            End Select


            'update the ManifestID on the queue table to update the timestamp for replication to their device
            bSuccess = typConnection.dbcConnector.ExecSQL(String.Format("UPDATE PDA_ManifestQueue SET ManifestID = ManifestID WHERE ID = {0}", rowManifestQueue("ID")))

            ' A failed touch returns False before the transaction begins, so there is nothing to
            ' roll back.
            If bSuccess = False Then Return False

            ' Scans are taken in ScanDate order, then by package and item line, so a later scan of
            ' the same barcode is applied after an earlier one.
            strSQL = clsBarcodeScanLog.GetSQL_BarcodeScanLog(typConnection, "WHERE ManifestQueueID = " & rowManifestQueue("ID") & " ORDER BY ScanDate, TransportPackageID, CNItemLineID ASC")
            dstScanLogs = typConnection.dbcConnector.GetDataSet(strSQL)
            ' No scan logs means there is nothing to apply; True is returned without opening a
            ' transaction.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstScanLogs)
                Case TrueFalseErrorType.True_
                    'No lines to process
                    Return True
                Case TrueFalseErrorType.False_

                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select


            Dim lLastPackageID As Long = 0
            lLastConsignmentID = 0
            Dim doCancel As Boolean , doCancelPackage As Boolean
            Dim bAlreadyAtDepot As Boolean = False
            Dim bScannedToBin As Boolean = False
            Dim bFullLeg As Boolean

            If typCurrentPackage._CurrentDepotID = 0 Then typCurrentPackage._CurrentDepotID = typCurrentPackage.FromDepotID

            ' The transaction starts only after the reads and the queue touch, and it covers every
            ' change made while applying the scans.
            If typConnection.dbcConnector.BeginTransaction() = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            If Not dstScanLogs Is Nothing Then
                If dstScanLogs.Tables.Count > 0 AndAlso dstScanLogs.Tables(0).Rows.Count > 0 Then
                    Dim lstConsignentIDs As New List(Of Long)
                    'Loops thru the recordset of scanlog
                    For iRowNo = 0 To dstScanLogs.Tables(0).Rows.Count - 1
                        ' The dictionary and the manifest-line list belong to one scan, so they
                        ' are emptied at the start of every iteration.
                        DictConsignmentLines.Clear()
                        lstManifestLine.Clear()
                        typScanLog = clsBarcodeScanLog.Populate_BarcodeScanLog(dstScanLogs, typConnection, iRowNo)

                        ' A Sort_Bin scan takes the removal path below even when the item is
                        ' already on this package; other actions only add or move items.
                        bIs_ScanBin = (typScanLog.ScanActionID = clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", eBarcodeScanAction.Sort_Bin, ReturnTypes.NumField1, False))
                        doCancel = False

                        'Search Package Lines for this Scan Log
                        dtPackageLines = GetTransportPackageLinesForBarcode(lPackageID, typScanLog.Barcode, typConnection)

                        ' A match means the scanned item already has a line on this package. Only
                        ' the in-memory line is flagged IsScanned, and the delivered-manifest
                        ' lookup is skipped, as is the outstanding-line search unless this is a
                        ' bin scan.
                        If dtPackageLines IsNot Nothing AndAlso dtPackageLines.Table.Rows.Count > 0 Then
                            'The item is already on this package so mark it as scanned
                            doCancel = True

                            For Each line As cls_TMS_TransportPackageLine In typCurrentPackage.TransportPackageLines
                                ' Only the first matching row's line ID is used; the lookup can
                                ' return up to two rows for each of its three searches.
                                If line.ID = dtPackageLines(0)("ID") Then
                                    line.IsScanned = YesNoType.Yes
                                    Exit For
                                End If
                            Next

                        End If

                        If doCancel = False Then


                            'Search the current tracking movement for a Manifest record with Consignment.ManifestDeliveryDepotID = Tracking.ToDepotID
                            ' matching the tracking record for the correct transport package
                            dtDeliveries = clsTMS_Manifest.GetDeliveredConsignmentsForBarcode(typScanLog.Barcode, typConnection)
                            ' Rows are grouped into a dictionary of consignment ID to manifest
                            ' line IDs by watching for a change of ConsignmentID, so rows for one
                            ' consignment must arrive together. Example: rows for consignments 5,
                            ' 5, 8 give {5: [a, b], 8: [c]}. A row order of 5, 8, 5 would add key
                            ' 5 twice and throw, which ends the request through the Catch with a
                            ' rollback.
                            If dtDeliveries IsNot Nothing AndAlso dtDeliveries.Table.Rows.Count > 0 Then
                                Dim LastId As Long, iConDeli_CurRowNo As Integer
                                LastId = dtDeliveries(0)("ConsignmentID")

                                For iConDeli_CurRowNo = 0 To dtDeliveries.Table.Rows.Count - 1
                                    'add inside ManifestLine noted that Delivery (ManifestDeliveryDepotID > 0) has been completed .
                                    'this code section group together consignment spanning multiple manifest but actually ship together and being use to mark that manifest as complete if 
                                    'the consignments are completed.
                                    If LastId = dtDeliveries(iConDeli_CurRowNo)("ConsignmentID") Then
                                        'use ManifestType possibly return two different type of manifest line
                                        lstManifestLine.Add(dtDeliveries(iConDeli_CurRowNo)("ManifestLineID"))
                                    Else
                                        ' When the consignment changes, the finished list is
                                        ' stored and a new list is started, so each key keeps its
                                        ' own list.
                                        DictConsignmentLines.Add(LastId, lstManifestLine)
                                        LastId = dtDeliveries(iConDeli_CurRowNo)("ConsignmentID")
                                        lstManifestLine = New List(Of Long)
                                        lstManifestLine.Add(dtDeliveries(iConDeli_CurRowNo)("ManifestLineID"))
                                    End If
                                Next

                                'adding the Last Consignlines
                                DictConsignmentLines.Add(LastId, lstManifestLine)

                                ' A failed removal rolls back the whole request and returns False.
                                bSuccess = clsTMS_Manifest.RemoveConsignmentsFromCompletedManifest(DictConsignmentLines, typConnection, typTRKParams, True)
                                If bSuccess = False Then
                                    typConnection.dbcConnector.RollbackTransaction()
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                    Return False
                                End If


                            End If
                        End If

                        ' Is scan Off for return/Tranfer Back to client then Must call ScanOff
                        If doCancel = False Or bIs_ScanBin Then
                            'search for a manifest line with status = Palletised (in pallet or bag), 

                            dtMultiItemsManifestLine = GetOutstandingTransportPackageLines(typScanLog.Barcode, typConnection)

                            ' Outstanding lines are lines for the barcode on any package that is
                            ' neither Empty nor Closed. The filter then checks whether any of them
                            ' belong to this package.
                            If dtMultiItemsManifestLine IsNot Nothing AndAlso dtMultiItemsManifestLine.Table.Rows.Count > 0 Then

                                strConFltr = "TransportPackageID = " & lPackageID
                                dtMultiItemsManifestLine.RowFilter = strConFltr
                                ' With none on this package and no bin scan, the item sits on
                                ' another package. The filter is cleared so that row 0 is that
                                ' other package's line, and a new line for this package is built
                                ' from it.
                                If dtMultiItemsManifestLine.Count = 0 AndAlso bIs_ScanBin = False Then
                                    dtMultiItemsManifestLine.RowFilter = ""
                                    'Dont add Package to Manifest as this will be done by the clsManifest_TMS.ProcessTransportPackagesScanningRequest after this function. 
                                    'due to ProcessTransportPackagesScanningRequest may return empty list.
                                    bAlreadyAtDepot = False
                                    lstConsignment.Clear()
    
                                    ' With the filter cleared, Count covers outstanding lines on
                                    ' every package; only the first row is used.
                                    If dtMultiItemsManifestLine.Count > 0 Then

                                        With dtMultiItemsManifestLine(0)
                                            lstConsignment.Add(.item("TransportPackageLineID"))
                                            'if the Package is for Dispatch - Still At depot / Pending Collected / Collected before being loaded must reject the scanOn
                                            'find transport package and found the condition was set to LoadDefaultIfSet 
                                            Select Case clsParamVar.GetEnum(typConnection, "TRANSPORT_PACKAGE_STATUS", .item("StatusID"), ReturnTypes.NumField1, False)
                                                ' The other package counts as still at the depot
                                                ' when its status is Open, ReadyForCollection or
                                                ' Collected. Its line is then removed from it before
                                                ' the item is added here.
                                                Case eTransportPackageStatus.Open, eTransportPackageStatus.ReadyForCollection, eTransportPackageStatus.Collected
                                                    bAlreadyAtDepot = True
                                            End Select

                                            ' EnsureDepotRecordExists runs unless the other
                                            ' package is past those statuses and is a leg with
                                            ' different From and To depots that ends at this
                                            ' package's ToDepot but starts elsewhere. Example:
                                            ' with this package going 2→8, another package 5→8
                                            ' skips it, while another package 5→5, 5→6 or 2→8 runs
                                            ' it.
                                            If bAlreadyAtDepot OrElse Not (.Item("FromDepotID") <> .Item("ToDepotID") AndAlso .Item("ToDepotID") = typCurrentPackage.ToDepotID AndAlso typCurrentPackage.FromDepotID <> .Item("FromDepotID")) Then
                                                If bAlreadyAtDepot Then

                                                    'Remove existing consignments to create a new package.
                                                    bSuccess = clsTransportPackageLine.RemoveConsignmentLinesFromPackage(ePackageAuditSource.EziLogisticNG, _
                                                                                                      New List(Of Long) From {.item("TransportPackageLineID")} _
                                                                                                      , New List(Of Long) From {.item("CurrentPlanningID")} _
                                                                                                      , dtMultiItemsManifestLine(0)("LocationReferenceID") _
                                                                                                      , dtMultiItemsManifestLine(0)("ManifestType"), CType(GetTMS_TransportPackage(.Item("TransportPackageID"), typConnection), cls_TMS_TransportPackage), typConnection)
                                                    ' Any failed removal rolls back the whole request,
                                                    ' which also undoes the scans already applied in
                                                    ' this batch.
                                                    If bSuccess = False Then
                                                        typConnection.dbcConnector.RollbackTransaction()
                                                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                                        Return False
                                                    End If

                                                End If
                                                'Add or update ManifestLine with differrent dept.
                                                Call clsTMS_Manifest.EnsureDepotRecordExists(.Item("ConsignmentID"), .Item("CNItemLineID"), typCurrentPackage._CurrentDepotID, typConnection, 0, True)

                                            End If

                                            'convert to CN_ManifestLine as it will be use to logs TrackingMovement
                                            Dim typPackLine As New cls_TMS_TransportPackageLine
                                            ' The new line points at the other package's line's
                                            ' previous planning row (CurrentPlanningID), not at a
                                            ' new row. It is saved with the rest when the package
                                            ' is updated at the end.
                                            typPackLine.TransportPackageID = typCurrentPackage.ID
                                            typPackLine.ConsignmentID = .Item("ConsignmentID")
                                            typPackLine.CNItemLineID = .Item("CNItemLineID")
                                            typPackLine.PrevPlanningID = .Item("CurrentPlanningID")
                                            typPackLine.IsScanned = YesNoType.Yes

                                            typCurrentPackage.TransportPackageLines.Add(typPackLine)

                                        End With
                                    End If

                                ElseIf bIs_ScanBin Then

                                    'deleted the Package from Manifest as this is a ScanOff point
                                    'the Package is available for Client to Collected.
                                    If dtMultiItemsManifestLine.Count > 0 Then

                                        ' On a bin scan of this package, the matching in-memory
                                        ' line is flagged _IsDeleted so the final save leaves it
                                        ' out. Its consignment is remembered for the delivery
                                        ' check after the loop, and its removal is applied now.
                                        Dim tPack As cls_TMS_TransportPackageLine = typCurrentPackage.TransportPackageLines.FirstOrDefault(Function(pack) pack.ID = dtMultiItemsManifestLine(0)("TransportPackageLineID"))
                                        If tPack IsNot Nothing AndAlso tPack.ID > 0 Then

                                            If lstConsignentIDs.Contains(tPack.ConsignmentID) = False Then lstConsignentIDs.Add(tPack.ConsignmentID)

                                            tPack._IsDeleted = True
                                            bSuccess = clsTransportPackageLine.RemoveConsignmentLinesFromPackage(ePackageAuditSource.EziLogisticNG, New List(Of Long) From {tPack.ID} _
                                                                                         , New List(Of Long) From {tPack.PrevPlanningID} _
                                                                                         , dtMultiItemsManifestLine(0)("LocationReferenceID") _
                                                                                         , CType(dtMultiItemsManifestLine(0)("ManifestType"), e_ManifestType), typCurrentPackage, typConnection)


                                            If bSuccess = False Then
                                                typConnection.dbcConnector.RollbackTransaction()
                                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                                Return False
                                            End If

                                        End If

                                        ' The flag is set whenever a row on this package was
                                        ' found, even if no in-memory line matched its ID.
                                        bScannedToBin = True

                                    End If

                                ElseIf dtMultiItemsManifestLine IsNot Nothing AndAlso dtMultiItemsManifestLine.Count > 0 AndAlso bIs_ScanBin = False Then

                                    ' An item already on this package under a non-bin scan only
                                    ' updates the last package and consignment IDs; nothing is
                                    ' added.
                                    Dim rowPackageLine As DataRowView = dtMultiItemsManifestLine(0)
                                    If typScanLog.TransportPackageID <> lLastPackageID Or rowPackageLine("ConsignmentID") <> lLastConsignmentID Then
                                        lLastPackageID = typScanLog.TransportPackageID
                                        lLastConsignmentID = rowPackageLine("ConsignmentID")
                                    End If

                                End If

                            ElseIf bIs_ScanBin = False Then
                                'If not found then insert new record on the
                                'Determine what state the tracking record should be in
                                tracking = Nothing
                                ' With no outstanding line anywhere, the item's planning row comes
                                ' from the active manifest if there is one, and otherwise from its
                                ' current planning row at the current depot.
                                If typCurrentPackage._ActiveManifestID > 0 Then tracking = clsTMS_Manifest.GetCurrentManifestLinePlanningRecord(typScanLog.Barcode, typCurrentPackage._ActiveManifestID, typConnection)
                                If tracking Is Nothing Then
                                    tracking = clsTMS_Manifest.GetCurrentPlanningRecordDataRow(typScanLog.Barcode, typCurrentPackage._CurrentDepotID, typConnection, True, True)
                                    ' An item found in a sort bin is auto-confirmed with the
                                    ' status update, and its planning row is then read again so
                                    ' that the new row is the one used.
                                    If Not tracking Is Nothing AndAlso tracking("LocationReferenceTypeID") = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.SortBin, ReturnTypes.NumField1, False) Then
                                        'Deemed to have been removed from pallet
                                        AutoConfirmConsignItems(tracking, typConnection, False)
                                        tracking = clsTMS_Manifest.GetCurrentPlanningRecordDataRow(typScanLog.Barcode, typCurrentPackage._CurrentDepotID, typConnection, True, True)
                                    End If
                                    ' At the StartDepot, the ASSUME_SCAN_ONTO_PACKAGE_AT_DEPOT
                                    ' client preference decides whether the items are first
                                    ' auto-confirmed, without changing the consignment status,
                                    ' before the planning row is read again.
                                    If tracking IsNot Nothing AndAlso tracking("LocationReferenceTypeID") = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.StartDepot, ReturnTypes.NumField1, False) Then
                                        If clsClientPreferences.GetClientPrefDefaultID("ASSUME_SCAN_ONTO_PACKAGE_AT_DEPOT", typConnection) = clsYesNoVar.Yes(typConnection) Then
                                            AutoConfirmConsignItems(tracking, typConnection, True)
                                            tracking = clsTMS_Manifest.GetCurrentPlanningRecordDataRow(typScanLog.Barcode, typCurrentPackage._CurrentDepotID, typConnection, True, True)
                                        Else
                                            'will scan onto package regardless of whether items are on the pallet
                                        End If
                                    End If
                                End If

                                ' A barcode that matches no planning row is passed over without
                                ' adding anything.
                                If Not tracking Is Nothing Then
                                    'Add or update ManifestLine with differrent dept.
                                    Dim typPackLine As New cls_TMS_TransportPackageLine
                                    typPackLine.TransportPackageID = typCurrentPackage.ID
                                    typPackLine.ConsignmentID = tracking("ConsignmentID")
                                    typPackLine.CNItemLineID = tracking("CNItemLineID")
                                    typPackLine.PrevPlanningID = tracking("CurrentPlanningID")
                                    typPackLine.IsScanned = YesNoType.Yes

                                    typCurrentPackage.TransportPackageLines.Add(typPackLine)

                                    If typScanLog.TransportPackageID <> lLastPackageID Or tracking("ConsignmentID") <> lLastConsignmentID Then
                                        lLastPackageID = typScanLog.TransportPackageID
                                        lLastConsignmentID = tracking("ConsignmentID")
                                    End If
                                End If

                            End If

                        End If
                    Next

                    ' After all the scans, each consignment taken off into a bin is delivered at
                    ' the current depot if it is AutoDelivery with that depot as its
                    ' DeliveryDepotID. The same split check as in DeconstructTransportPackage
                    ' applies.
                    If bScannedToBin AndAlso lstConsignentIDs.Count > 0 Then

                        For Each lConsignID As Long In lstConsignentIDs
                            'Continue to completed the Delivery 
                            Dim lCurrentDepotId1 As Long = typCurrentPackage._CurrentDepotID
                            Dim strSql1 As New System.Text.StringBuilder

                            strSql1.Clear()
                            ' Here IsSplit comes from whether the consignment has any item lines
                            ' at all, found through the LEFT JOIN, not from the package line.
                            strSql1.AppendLine("SELECT DISTINCT TMS_Consignment.ID as ConsignmentID, CASE WHEN ISNULL(TMS_CNItemLine.ID,0) > 0 THEN 1 ELSE 0 END AS IsSplit ")
                            strSql1.AppendLine(" FROM TMS_Consignment ")
                            strSql1.AppendLine(" INNER JOIN TMS_ConsignmentLine ON TMS_Consignment.ID = TMS_ConsignmentLine.ConsignmentID")
                            strSql1.AppendLine(" LEFT JOIN TMS_CNItemLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID ")
                            strSql1.AppendLine(String.Format(" WHERE TMS_Consignment.ID = {0} ", lConsignID))
                            strSql1.AppendLine(" And TMS_Consignment.AutoDelivery = 1 And TMS_Consignment.DeliveryDepotID = " & lCurrentDepotId1)

                            dstCreatedToDepotPlanning = typConnection.dbcConnector.GetDataSet(strSql1.ToString)

                            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstCreatedToDepotPlanning)

                                Case TrueFalseErrorType.Error_
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            End Select
                            ' A query error has already been reported just above; only a non-empty
                            ' result goes on to delivery.
                            If typConnection.dbcConnector.DatasetIsEmpty(dstCreatedToDepotPlanning) = TrueFalseErrorType.False_ Then

                                For Each rowConsign1 As DataRow In dstCreatedToDepotPlanning.Tables(0).Rows
                                    If rowConsign1("IsSplit") = YesNoType.Yes Then
                                        'Only applies to split consignments. If items from the consignment are on another package which isn't completed yet then
                                        'don't attempt to deliver this consignment
                                        bFullLeg = clsCNItemLine.CheckAllItemsAtLocation(rowConsign1("ConsignmentID"), e_LocationReferenceType.Depot, lCurrentDepotId1, typConnection)
                                    Else
                                        bFullLeg = True
                                    End If

                                    If bFullLeg = True Then DeliverConsign(rowConsign1("ConsignmentID"), lCurrentDepotId1, typConnection)
                                Next
                            End If
                        Next

                    End If

                End If
            End If

            ' Lines flagged _IsDeleted are dropped, and the rest, old and newly added, are saved
            ' through UpdateTMS_TransportPackage with bWithinTxn True so that its writes join this
            ' transaction.
            If doCancelPackage = False Then
                'Logging the consignmentLineID(ManifestLine) INTO AuditTrail in the FUNCTION UpdateTMS_Manifests
                'creating TrackingMovement(ConsignLinePlanning) and Update ManifestLine.LineStatus in the FUNCTION ProcessManifestsScanningRequest
                Dim lstRemoveLines As New List(Of cls_TMS_TransportPackageLine)

                For Each line As cls_TMS_TransportPackageLine In typCurrentPackage.TransportPackageLines
                    If line._IsDeleted = False Then lstRemoveLines.Add(line)
                Next

                typCurrentPackage.TransportPackageLines = lstRemoveLines

                bSuccess = UpdateTMS_TransportPackage(typCurrentPackage, ePackageAuditSource.EziLogisticNG, typConnection, True)

            End If

            ' bSuccess now holds the result of the final save, so the commit happens only if that
            ' save succeeded.
            If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


            Return bSuccess

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        Finally
            ' The three DataViews are disposed on every exit, including early returns and
            ' exceptions.
            If dtDeliveries IsNot Nothing Then
                dtDeliveries.Dispose()
            End If
            If dtMultiItemsManifestLine IsNot Nothing Then
                dtMultiItemsManifestLine.Dispose()
            End If
            If dtPackageLines IsNot Nothing Then
                dtPackageLines.Dispose()
            End If

        End Try

    End Function

    Private Shared Function AutoConfirmConsignItems(rowTracking As DataRow, _
                                        typConnection As clsConnectionVars, bDoNotUpdateStatus As Boolean) As Boolean

        ' Closes every planning row for the consignment item as Completed, then adds a Delivered
        ' row at the EndDepot location for the consignment's PickupDepotID, with no package.
        ' rowTracking must supply ConsignmentID, CNItemLineID and PickupDepotID. The batch goes
        ' through ExecTransaction, so it joins the caller's transaction.
        Dim strSQL As New System.Text.StringBuilder

        Try
            Dim lConsignID As Long = rowTracking("ConsignmentID")
            Dim lCNItemID As Long = rowTracking("CNItemLineID")
            Dim lPickupDepotID As Long = rowTracking("PickupDepotID")

            strSQL.AppendLine(String.Format("UPDATE TMS_ConsignmentPlanning SET OutActualFlag = 1, StatusID = {0} WHERE ConsignmentID = {1} AND CNItemLineID = {2}", clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Completed, ReturnTypes.NumField1, False), lConsignID, lCNItemID))
            strSQL.AppendLine("     INSERT INTO TMS_ConsignmentPlanning(ConsignmentID, CNItemLineID, LocationReferenceTypeID, LocationReferenceID, InActualFlag, StatusID, TransportPackageID)")
            strSQL.AppendLine(String.Format("    VALUES({0}, {1}, {2}", lConsignID, lCNItemID, clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.EndDepot, ReturnTypes.NumField1, False)))
            strSQL.AppendLine(String.Format("     , {0}, 1, {1}, 0) ", lPickupDepotID, clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Delivered, ReturnTypes.NumField1, False)))

            'Only update the consignment status if there is a record for the consignment in a location other than sort bin
            If bDoNotUpdateStatus = False Then
                ' The consignment becomes IsAtDepot only if none of its planning rows is still
                ' open (OutActualFlag 0) at a SortBin or StartDepot location. Example: a
                ' consignment with two items, one still open at the StartDepot, keeps its status.
                strSQL.Append(String.Format("IF NOT EXISTS(SELECT ID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = {0} AND LocationReferenceTypeID IN ({1} ", lConsignID _
                                            , clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.SortBin, ReturnTypes.NumField1, False)))
                strSQL.AppendLine(String.Format(", {0}) AND OutActualFlag = 0) ", clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.StartDepot, ReturnTypes.NumField1, False)))
                strSQL.AppendLine("BEGIN ")
                strSQL.AppendLine(String.Format("     UPDATE TMS_Consignment SET PhysicalStatusID = {0} WHERE ID = {1}", clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.IsAtDepot, ReturnTypes.NumField1, False), lConsignID))
                strSQL.AppendLine("END ")
            End If

            Return typConnection.dbcConnector.ExecTransaction(strSQL.ToString)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Public Shared Function GetOutstandingTransportPackageLines(sBarcode As String, typConnection As clsConnectionVars) As DataView

        ' Finds package lines for a barcode on any package that is neither Empty nor Closed, for
        ' consignments dated within the last year. Three SELECTs are joined by UNION ALL: item
        ' barcode, then consignment number, then consignment reference, the last two only for
        ' whole-consignment lines (CNItemLineID 0). Each takes at most two rows, so up to six come
        ' back. A blank barcode, no match or an error gives Nothing.
        Try

            If String.IsNullOrEmpty(sBarcode) Then Return Nothing

            Dim strSql As String = ""
            Dim dstData As DataSet
            For iSearch As Integer = 1 To 3
                strSql &= "SELECT TOP 2 PackageLine.ConsignmentID, PackageLine.PrevPlanningID As CurrentPlanningID, PackageLine.TransportPackageID, PackageLine.CNItemLineID, TMS_TransportPackage.StatusID " & vbNewLine
                strSql &= ", PackageLine.ID As TransportPackageLineID, TMS_TransportPackage.FromDepotID, TMS_TransportPackage.ToDepotID " & vbNewLine
                strSql &= ", TMS_Consignment.FreightTypeID "
                ' ManifestType uses the same 1/2/3 classification as UpdatePackageAddresses, but
                ' with ISNULL. A line whose previous planning row is missing falls to 2 unless its
                ' consignment's DeliveryDepotID is 0.
                strSql &= " , CASE WHEN ISNULL(P_LocationType.NumField1,0) = 1 THEN" & vbNewLine
                strSql &= "			1" & vbNewLine
                strSql &= "		WHEN ISNULL(TMS_ConsignmentPlanning.LocationReferenceID, 0) = TMS_Consignment.DeliveryDepotID THEN " & vbNewLine
                strSql &= "			3 " & vbNewLine
                strSql &= "		ELSE " & vbNewLine
                strSql &= "			2" & vbNewLine
                strSql &= "		END AS ManifestType"
                ' When the previous planning row is missing, this column falls back to the ID of
                ' the newest arrived package-level planning row (ConsignmentID 0) of the line's
                ' package, and then to 0.
                strSql &= "    , ISNULL(TMS_ConsignmentPlanning.LocationReferenceID, ISNULL((SELECT TOP 1 ID FROM TMS_ConsignmentPlanning WHERE TransportPackageID = PackageLine.TransportPackageID AND ConsignmentID = 0 AND InActualFlag = 1 ORDER BY ID DESC),0)) AS LocationReferenceID"
                strSql &= " FROM TMS_TransportPackageLine AS PackageLine " & vbNewLine

                strSql &= " LEFT JOIN TMS_CNItemLine ON PackageLine.CNItemLineID = TMS_CNItemLine.ID" & vbNewLine
                strSql &= " LEFT JOIN TMS_TransportPackage ON TMS_TransportPackage.ID = PackageLine.TransportPackageID " & vbNewLine
                strSql &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = PackageLine.ConsignmentID " & vbNewLine
                strSql &= " LEFT JOIN TMS_ConsignmentPlanning ON TMS_ConsignmentPlanning.ID = PackageLine.PrevPlanningID " & vbNewLine
                strSql &= " LEFT JOIN Param AS P_LocationType ON P_LocationType.ID = TMS_ConsignmentPlanning.LocationReferenceTypeID " & vbNewLine

                strSql &= " WHERE "

                Select Case iSearch
                    Case 1
                        strSql &= " TMS_CNItemLine.Barcode = " & typConnection.dbcConnector.Str2SQL(sBarcode) & " AND " & typConnection.dbcConnector.Str2SQL(sBarcode) & " <> '' " & vbNewLine
                    Case 2
                        strSql &= " PackageLine.CNItemLineID = 0 AND TMS_Consignment.Consignment_Number = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
                    Case 3
                        strSql &= " PackageLine.CNItemLineID = 0 AND TMS_Consignment.Consignment_Reference = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
                End Select

                strSql &= " AND TMS_TransportPackage.StatusID NOT IN (" & clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", eTransportPackageStatus.Empty, ReturnTypes.NumField1, False)
                strSql &= ", " & clsParamVar.GetID(typConnection, "TRANSPORT_PACKAGE_STATUS", eTransportPackageStatus.Closed, ReturnTypes.NumField1, False)
                strSql &= " )" & vbNewLine

                strSql &= " AND TMS_Consignment.Consignment_Date > DATEADD(year, -1, GETDATE()) "
                ' UNION ALL keeps every row, so a line found by more than one search is returned
                ' more than once.
                If iSearch <> 3 Then strSql &= " UNION ALL "
            Next


            dstData = typConnection.dbcConnector.GetDataSet(strSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)

                'Do Nothing in Transaction rollback in Calling Function
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False_
                    ' The view wraps the first table of the result. An error is reported and falls
                    ' through to Nothing.
                    Return New DataView(dstData.Tables(0))

            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function

    Public Shared Function GetTransportPackageLinesForBarcode(lPackageID As Long, sBarcode As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView

        ' Uses the same three-way barcode search as GetOutstandingTransportPackageLines, but
        ' limited to one package and without the status filter. The line ID is returned twice, as
        ' ID and as PackageLineID. A blank barcode, no match or a failed query gives Nothing; only
        ' exceptions are reported.
        Try

            If String.IsNullOrEmpty(sBarcode) Then Return Nothing

            Dim strSql As String = ""
            Dim dstData As DataSet
            For iSearch As Integer = 1 To 3
                strSql &= "SELECT TOP 2 PackageLine.ID, PackageLine.ConsignmentID, PackageLine.PrevPlanningID AS CurrentPlanningID, PackageLine.TransportPackageID, PackageLine.CNItemLineID, TMS_TransportPackage.StatusID " & vbNewLine
                strSql &= ", PackageLine.ID AS PackageLineID, TMS_TransportPackage.FromDepotID, TMS_TransportPackage.ToDepotID  " & vbNewLine
                strSql &= ", TMS_Consignment.FreightTypeID "
                strSql &= " , CASE WHEN P_LocationType.NumField1 = 1 THEN" & vbNewLine
                strSql &= "			1" & vbNewLine
                strSql &= "		WHEN TMS_ConsignmentPlanning.LocationReferenceID = TMS_Consignment.DeliveryDepotID THEN " & vbNewLine
                strSql &= "			3 " & vbNewLine
                strSql &= "		ELSE " & vbNewLine
                strSql &= "			2" & vbNewLine
                strSql &= "		END AS ManifestType"
                strSql &= " FROM TMS_TransportPackageLine AS PackageLine " & vbNewLine

                strSql &= " LEFT JOIN TMS_CNItemLine ON PackageLine.CNItemLineID = TMS_CNItemLine.ID" & vbNewLine
                strSql &= " LEFT JOIN TMS_TransportPackage ON TMS_TransportPackage.ID = PackageLine.TransportPackageID " & vbNewLine
                strSql &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = PackageLine.ConsignmentID " & vbNewLine
                strSql &= " LEFT JOIN TMS_ConsignmentPlanning ON TMS_ConsignmentPlanning.ID = PackageLine.PrevPlanningID " & vbNewLine
                strSql &= " LEFT JOIN Param AS P_LocationType ON P_LocationType.ID = TMS_ConsignmentPlanning.LocationReferenceTypeID " & vbNewLine

                strSql &= " WHERE TMS_TransportPackage.ID = " & lPackageID.ToString


                Select Case iSearch
                    Case 1
                        strSql &= " AND TMS_CNItemLine.Barcode = " & typConnection.dbcConnector.Str2SQL(sBarcode) & " AND " & typConnection.dbcConnector.Str2SQL(sBarcode) & " <> '' " & vbNewLine
                    Case 2
                        'Search Consignment.Consignment_Number if CNItem.Barcode = vbNullString
                        strSql &= " AND PackageLine.CNItemLineID = 0 AND TMS_Consignment.Consignment_Number = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
                    Case 3
                        'Search Consignment.Consignment_Reference if CNItem.Barcode = vbNullString
                        strSql &= " AND PackageLine.CNItemLineID = 0 AND TMS_Consignment.Consignment_Reference = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine

                End Select

                ' data within a year
                strSql &= " AND TMS_Consignment.Consignment_Date > DATEADD(year, -1, GETDATE()) "
                If iSearch <> 3 Then strSql &= " UNION ALL "

            Next

            dstData = typConnection.dbcConnector.GetDataSet(strSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.False_
                    Return New DataView(dstData.Tables(0))
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function


    Public Shared Function GetSQL_CreateDestinationRecord(lTransportPackageID As Long, lToDepotID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' Builds, without running, a batch that records a package as completed at lToDepotID. It
        ' inserts a package-level planning row (ConsignmentID 0, CNItemLineID 0) at that depot,
        ' with the destination location type and completed status from clsTrackingParams. It then
        ' marks every other package-level row that isn't of that location type as left and
        ' completed.
        Dim strSQL As String = ""

        Dim typTrackingParams As New clsTrackingParams(typConnection)
        Try

            strSQL = " INSERT INTO [TMS_ConsignmentPlanning] ( "
            strSQL &= "  [ConsignmentID] "
            strSQL &= ", [StatusID] "
            strSQL &= ", [LocationReferenceTypeID] "
            strSQL &= ", [LocationReferenceID] "
            strSQL &= ", [InProposedFlag] "
            strSQL &= ", [OutProposedFlag] "
            strSQL &= ", [InActualFlag] "
            strSQL &= ", [OutActualFlag] "
            strSQL &= ", [LastMovementDate] "
            strSQL &= ", [CNItemLineID] "
            strSQL &= ", [ActualArrivalTime] "
            strSQL &= ", [TransportPackageID] "
            strSQL &= " ) " & vbNewLine
            strSQL &= "SELECT "
            strSQL &= "  0 AS ConsignmentID "
            ' The status and location type come from the clsTrackingParams instance created at the
            ' start of this method.
            strSQL &= ", " & typTrackingParams.CompletedStatusID
            strSQL &= ", " & typTrackingParams.DestinationLocationID
            strSQL &= ", " & lToDepotID
            strSQL &= ", 0 AS InProposedFlag "
            strSQL &= ", 0 AS OutProposedFlag "
            strSQL &= ", " & 1 & " AS InActualFlag "
            strSQL &= ", 0 AS OutActualFlag "
            strSQL &= ", GetDate() AS LastMovementDate "
            strSQL &= ", 0 AS CNItemLineID"
            strSQL &= ", NULL AS ActualArrivalTime " & vbNewLine
            strSQL &= ", " & lTransportPackageID & " AS TransportPackageID " & vbNewLine

            strSQL &= " FROM TMS_TransportPackage "
            strSQL &= " WHERE ID = " & lTransportPackageID
            ' The NOT IN guard makes the insert happen once per package and depot. Example:
            ' running the batch twice for package 42 and depot 9 inserts one row, and the second
            ' run only repeats the UPDATE. Selecting FROM TMS_TransportPackage also means no row
            ' is inserted for an unknown package ID.
            strSQL &= " AND ID NOT IN(SELECT TransportPackageID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = 0 AND TransportPackageID = " & lTransportPackageID
            strSQL &= " AND CNItemLineID = 0 " & vbNewLine
            strSQL &= " AND LocationReferenceTypeID = " & typTrackingParams.DestinationLocationID
            strSQL &= " AND LocationReferenceID = " & lToDepotID
            strSQL &= " ) " & vbNewLine

            'Update the other planning rows for the package to show they aren't the most recent status
            strSQL &= " UPDATE TMS_ConsignmentPlanning SET "
            strSQL &= "  OutActualFlag = " & 1
            strSQL &= ", OutProposedFlag = 0 "
            strSQL &= ", StatusID = " & typTrackingParams.CompletedStatusID
            strSQL &= " WHERE ConsignmentID = 0 AND TransportPackageID = " & lTransportPackageID
            ' Rows already at the destination location type, including the one just inserted, are
            ' left as they are.
            strSQL &= " AND LocationReferenceTypeID <> " & typTrackingParams.DestinationLocationID
            strSQL &= " AND CNItemLineID = 0 "


        Catch ex As Exception
            ' On failure the LogCriticalError EXEC text is returned in place of the batch.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function


#End Region

End Class
