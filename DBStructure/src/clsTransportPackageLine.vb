' Keeps the lines of transport packages in step with consignment planning, package manifest lines
' and the package audit trail. Populate_TMS_TransportPackageLineList turns a query result into
' line objects, and the GetTMS_ readers feed it SELECTs from GetSQL_TMS_TransportPackageLine.
' SaveTransportPackageLines picks the insert, update or delete builder for each line and runs it.
' AddConsignmentLinesToPackage and RemoveConsignmentLinesFromPackage do the same work in bulk for
' lists of IDs. Each writer records an audit action and changes consignment planning rows with the
' line, so the status and location IDs read from clsParamVar must agree with those used by other
' callers.
Imports System.Text
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Every member is Shared, and each database step goes through the IConnectionVars passed in.
''' Errors go to its chlHandler, so a failing method usually returns False, an empty object or an
''' empty list rather than throwing.
''' </summary>
Public Class clsTransportPackageLine

#Region " Populate Function "

    '   --------------------------------------------------------------------------------
    '   Method          : Populate_TMS_TransportPackageLineList   
    '   Arguments       : dtsDataset - Dataset containing the data.
    '                     typConnection - Connection to the database.
    '   Return          : tTable()                  
    '   Description     : To populate Table objects from a given SQL Statement's Dataset.
    '                     It is probably more efficient to substitute this procedure 
    '                     with your own Populate function.
    '   Creation        : Tuesday, November 19, 2002   
    '   --------------------------------------------------------------------------------

    Public Shared Function Populate_TMS_TransportPackageLineList(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_TMS_TransportPackageLine)

        Dim tTMS_TransportPackageLineList As New List(Of cls_TMS_TransportPackageLine)

        Try

            ' DatasetIsEmpty has three outcomes. Error goes to the handler, False means there are
            ' rows to read, and True leaves the list empty.
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If eResult <> TrueFalseErrorType.Error Then

                ' Only the first table of the DataSet is read.
                If eResult = TrueFalseErrorType.False Then

                    'Loop through the records in the DataSet.
                    For Each drwMyRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTMS_TransportPackageLine As New cls_TMS_TransportPackageLine

                        ' CLng on a DBNull throws, so a NULL in ID or a mandatory column reaches
                        ' the Catch. The rows added before it are still returned.
                        typTMS_TransportPackageLine.ID = CLng(drwMyRow("ID"))

                        '   ** The following fields are mandatory and cannot be NULL **
                        typTMS_TransportPackageLine.TransportPackageID = CLng(drwMyRow("TransportPackageID"))
                        typTMS_TransportPackageLine.ConsignmentID = CLng(drwMyRow("ConsignmentID"))
                        typTMS_TransportPackageLine.CNItemLineID = CLng(drwMyRow("CNItemLineID"))

                        '   ** The following fields are optional and may be NULL **	
                        If Not IsDBNull(drwMyRow("PrevPlanningID")) Then typTMS_TransportPackageLine.PrevPlanningID = CLng(drwMyRow("PrevPlanningID"))
                        ' When these columns are NULL, the properties keep whatever value a new
                        ' cls_TMS_TransportPackageLine starts with.
                        If Not IsDBNull(drwMyRow("IsScanned")) Then typTMS_TransportPackageLine.IsScanned = CInt(drwMyRow("IsScanned"))

                        '   Add the element to the collection.
                        tTMS_TransportPackageLineList.Add(typTMS_TransportPackageLine)
                    Next
                End If

            Else
                '   Raise an error to the error handler.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
            End If

        Catch ex As Exception
            ' The handler is called instead of rethrowing, so the caller gets the list as far as
            ' it was built.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        ' This returns an empty list for an empty DataSet, an error result or an exception on the
        ' first row.
        Return tTMS_TransportPackageLineList

    End Function

#End Region

    ''' <summary>
    ''' Saves each line of typTransportPackage with its own ExecTransaction call and logs an audit
    ''' action for each removed or added line. It stops at the first audit or SQL failure, and lines
    ''' already saved stay saved.
    ''' </summary>
    Public Shared Function SaveTransportPackageLines(typTransportPackage As cls_TMS_TransportPackage, eSource As ePackageAuditSource, typConnection As IConnectionVars) As Boolean
        ' The function name is the result variable, so a package with no lines returns True.
        SaveTransportPackageLines = True
        Try
            'Set the logging scope to the actual depot if it is unknown, otherwise 
            'item lines with mixed depots will just show a 0-4 difference
            If typTransportPackage._CurrentDepotID = 0 Then typTransportPackage._CurrentDepotID = typTransportPackage.FromDepotID
            For Each tmsPackageLine In typTransportPackage.TransportPackageLines
                Dim strSQL As String
                ' Line IDs are forced to the package's ID before any SQL is built, so the insert
                ' and update statements always point at this package.
                tmsPackageLine.TransportPackageID = typTransportPackage.ID
                ' _IsDeleted is checked before ID, so a line flagged deleted is deleted even if it
                ' also has a positive ID. The removal audit is written before the delete runs.
                If tmsPackageLine._IsDeleted Then
                    SaveTransportPackageLines = clsTransportPackageAudit.LogRemoveConsignAuditAction(typTransportPackage.ID, eSource, New List(Of Long) From {tmsPackageLine.ID}, typTransportPackage._CurrentDepotID, typConnection, typTransportPackage._WebUserID)
                    If Not SaveTransportPackageLines Then Return False
                    strSQL = GetSQL_Delete_TMS_TransportPackageLine(tmsPackageLine, typConnection)
                ElseIf tmsPackageLine.ID > 0 Then
                    strSQL = GetSQL_Update_TMS_TransportPackageLine(tmsPackageLine, typConnection)
                Else
                    ' The insert SQL is built first, and the Add audit is logged before that SQL
                    ' is executed.
                    strSQL = GetSQL_Insert_TMS_TransportPackageLine(tmsPackageLine, typTransportPackage, typConnection)
                    SaveTransportPackageLines = clsTransportPackageAudit.LogAuditAction(typTransportPackage.ID, eSource, ePackageAuditAction.Add, tmsPackageLine.ConsignmentID, tmsPackageLine.CNItemLineID, typTransportPackage._CurrentDepotID, typConnection, typTransportPackage._WebUserID)
                    If Not SaveTransportPackageLines Then Return False
                End If

                ' This result overwrites any audit result. A False here ends the loop through Exit
                ' For.
                SaveTransportPackageLines = typConnection.dbcConnector.ExecTransaction(strSQL)
                If SaveTransportPackageLines Then
                    ' Only newly inserted lines take the connector's Identity value. Updated and
                    ' deleted lines keep their ID, so calling this again updates the line rather
                    ' than inserting it twice.
                    If Not tmsPackageLine._IsDeleted AndAlso tmsPackageLine.ID <= 0 Then tmsPackageLine.ID = typConnection.dbcConnector.Identity
                Else
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' The exception path returns False even if earlier lines were already committed.
            SaveTransportPackageLines = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Removes the package lines in lstPackageLineIDs and puts their consignment items back in
    ''' planning in a single transaction. Afterwards the items go back to the active manifest or are
    ''' auto delivered. lstPackageLineIDs must hold at least one ID, because it is joined into
    ''' several IN lists.
    ''' </summary>
    Public Shared Function RemoveConsignmentLinesFromPackage(eSource As ePackageAuditSource, lstPackageLineIDs As List(Of Long),
                                                             lstPlanningIDs As List(Of Long), lLocationReferenceID As Long, eManifestType As e_ManifestType,
                                                             typTransportPackage As cls_TMS_TransportPackage,
                                                             typConnection As IConnectionVars) As Boolean
        Try
            Dim sbSQL As New StringBuilder
            Dim bResult As Boolean
            Dim dtsAutoDeliver As DataSet = Nothing

            'Set the logging scope to the actual depot if it is unknown, otherwise 
            'item lines with mixed depots will just show a 0-4 difference
            If typTransportPackage._CurrentDepotID = 0 Then typTransportPackage._CurrentDepotID = typTransportPackage.FromDepotID
            ' The audit for every line is written before any SQL runs, and a failed audit returns
            ' False with nothing changed.
            bResult = clsTransportPackageAudit.LogRemoveConsignAuditAction(typTransportPackage.ID, eSource, lstPackageLineIDs, typTransportPackage._CurrentDepotID, typConnection, typTransportPackage._WebUserID)
            If Not bResult Then Return bResult

            ' Two cases. If the current depot is unknown (still 0 after the fallback) or matches
            ' lLocationReferenceID, the original planning rows are reopened. At any other depot,
            ' new planning rows are created for that depot.
            If typTransportPackage._CurrentDepotID = 0 OrElse typTransportPackage._CurrentDepotID = lLocationReferenceID Then
                ' The reopened row gets TRACKING_STATUS index 1 when its LocationReferenceTypeID
                ' equals TRACKING_LOCATION index 1, and TRACKING_STATUS index 3 otherwise.
                ' OutActualFlag 0 marks it as not yet out again.
                sbSQL.Append("UPDATE TMS_ConsignmentPlanning SET OutActualFlag = 0, StatusID = CASE WHEN LocationReferenceTypeID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 1, ReturnTypes.NumField1, False))
                sbSQL.AppendLine(" THEN " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 1, ReturnTypes.NumField1, False))
                sbSQL.AppendLine(" ELSE " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3, ReturnTypes.NumField1, False))
                sbSQL.AppendLine(" END")
                sbSQL.AppendLine(" FROM TMS_ConsignmentPlanning")
                ' The join on PrevPlanningID reaches the planning row each package line was taken
                ' from when it was added.
                sbSQL.AppendLine(" INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.PrevPlanningID = TMS_ConsignmentPlanning.ID")
                sbSQL.AppendLine(" WHERE TMS_TransportPackageLine.ID IN (" & String.Join(",", lstPackageLineIDs) & ")")
                sbSQL.AppendLine()
                ' This deletes the planning rows the package created, matched on consignment, item
                ' line and package. The package lines must still exist for this join, so they are
                ' deleted last.
                sbSQL.AppendLine("DELETE TMS_ConsignmentPlanning FROM TMS_TransportPackageLine ")
                sbSQL.AppendLine(" INNER JOIN TMS_ConsignmentPlanning ON TMS_TransportPackageLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID ")
                sbSQL.AppendLine(" AND TMS_TransportPackageLine.CNItemLineID = TMS_ConsignmentPlanning.CNItemLineID ")
                sbSQL.AppendLine(" AND TMS_TransportPackageLine.TransportPackageID = TMS_ConsignmentPlanning.TransportPackageID ")
                sbSQL.AppendLine(" WHERE TMS_TransportPackageLine.ID IN (" & String.Join(",", lstPackageLineIDs) & ")")
                sbSQL.AppendLine()
                ' In this case every package manifest line for the same consignment and item line
                ' is deleted, whatever its manifest line status.
                sbSQL.AppendLine("DELETE TMS_TransportPackageManifestLine FROM TMS_TransportPackageManifestLine ")
                sbSQL.AppendLine("INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.ConsignmentID = TMS_TransportPackageManifestLine.ConsignmentID")
                sbSQL.AppendLine(" AND TMS_TransportPackageLine.CNItemLineID = TMS_TransportPackageManifestLine.CNItemLineID ")
                sbSQL.AppendLine(" WHERE TMS_TransportPackageLine.ID IN(" & String.Join(",", lstPackageLineIDs) & ")")
                sbSQL.AppendLine("DELETE FROM TMS_TransportPackageLine WHERE ID IN(" & String.Join(",", lstPackageLineIDs) & ")")
            Else
                ' The auto-delivery candidates must be read before the batch below deletes the
                ' package lines they join on. Only consignments flagged AutoDelivery whose
                ' delivery depot is the current depot are picked.
                Dim strSQL As String = "SELECT CNItemLineID, ConsignmentID, TMS_Consignment.PhysicalStatusID FROM TMS_TransportPackageLine "
                strSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_TransportPackageLine.ConsignmentID "
                strSQL &= $" WHERE TMS_TransportPackageLine.ID IN({String.Join(", ", lstPackageLineIDs)})"
                strSQL &= $" AND TMS_Consignment.AutoDelivery = 1 AND TMS_Consignment.DeliveryDepotID = {typTransportPackage._CurrentDepotID}"
                ' The grouping loop after the transaction needs the rows sorted by ConsignmentID.
                strSQL &= " ORDER BY TMS_TransportPackageLine.ConsignmentID"
                dtsAutoDeliver = typConnection.dbcConnector.GetDataSet(strSQL)
                ' A failed read is only reported to the handler, and the removal still goes ahead.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsAutoDeliver) = TrueFalseErrorType.Error Then _
    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())

                ' Each removed line gets a new planning row at TRACKING_LOCATION index 3 with the
                ' current depot as LocationReferenceID, already in and with TRACKING_STATUS index
                ' 3. In this case the previous planning rows are left as they are.
                sbSQL.AppendLine("INSERT INTO TMS_ConsignmentPlanning(ConsignmentID, CNItemLineID, LocationReferenceTypeID, LocationReferenceID, InActualFlag, StatusID, LastMovementDate)")
                sbSQL.AppendLine($"SELECT TMS_TransportPackageLine.ConsignmentID, TMS_TransportPackageLine.CNItemLineID, {clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3, ReturnTypes.NumField1, False)}")
                sbSQL.AppendLine($", {typTransportPackage._CurrentDepotID}, 1 AS InActualFlag")
                sbSQL.AppendLine($", {clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3, ReturnTypes.NumField1, False)}, GetDate() AS LastMovementDate")
                sbSQL.AppendLine(  "FROM TMS_TransportPackageLine ")
                sbSQL.AppendLine($" WHERE TMS_TransportPackageLine.ID IN({String.Join(", ", lstPackageLineIDs)})")

                ' Only package manifest lines whose manifest line is in the listed TRACKING_STATUS
                ' indexes are deleted, and the others are kept.
                sbSQL.AppendLine("DELETE TMS_TransportPackageManifestLine FROM TMS_TransportPackageManifestLine ")
                sbSQL.AppendLine("INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.ConsignmentID = TMS_TransportPackageManifestLine.ConsignmentID")
                sbSQL.AppendLine(" AND TMS_TransportPackageLine.CNItemLineID = TMS_TransportPackageManifestLine.CNItemLineID ")
                sbSQL.AppendLine(" INNER JOIN TMS_ManifestLine ON TMS_ManifestLine.ID = TMS_TransportPackageManifestLine.ManifestLineID ")
                sbSQL.AppendLine(" WHERE TMS_TransportPackageLine.ID IN(" & String.Join(",", lstPackageLineIDs) & ")")
                sbSQL.AppendLine($" AND TMS_ManifestLine.LineStatusID IN({clsParamVar.GetID(typConnection, "TRACKING_STATUS", 2, ReturnTypes.NumField1, False)}")
                sbSQL.Append(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3, ReturnTypes.NumField1, False))
                sbSQL.Append(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 5, ReturnTypes.NumField1, False))
                sbSQL.Append(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 11, ReturnTypes.NumField1, False))
                sbSQL.Append(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 15, ReturnTypes.NumField1, False))
                sbSQL.Append(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 1, ReturnTypes.NumField1, False))
                sbSQL.AppendLine(")")

                sbSQL.AppendLine("DELETE FROM TMS_TransportPackageLine WHERE ID IN(" & String.Join(",", lstPackageLineIDs) & ")")
            End If

            ' The two cases build one SQL batch, and it runs as a single transaction.
            bResult = typConnection.dbcConnector.ExecTransaction(sbSQL.ToString)

            ' The ElseIf below runs when the transaction failed or no manifest is active. So when
            ' the client preference is Yes and a manifest is active, neither the re-manifest step
            ' nor auto delivery happens.
            If bResult AndAlso typTransportPackage._ActiveManifestID > 0 Then
                'if we are setting consignments in and out of packages in the present of a manifest, then they should be returned back to the manifest
                If clsClientPreferences.GetClientPrefDefaultID("PACKAGE_REMOVE_ACTIVE_MANIFEST_FROMDEPOT", typConnection) <> clsYesNoVar.Yes(typConnection) Then
                    Dim trkParam As New clsTrackingParams(typConnection)
                    ' Here lstPlanningIDs is passed on to put the items back on the active
                    ' manifest. Its result replaces the transaction result.
                    bResult = clsTMS_Manifest.SetConsignmentToActiveManifest(1, lstPlanningIDs, typTransportPackage._ActiveManifestID, 0, eManifestType, trkParam, typConnection, True, 0, False, False, 0)
                End If
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsAutoDeliver) = TrueFalseErrorType.False Then
                Dim lstAutoDelivery As New List(Of Long)
                Dim bhasCNItem As Boolean
                Dim lConID As Long
                Dim lPhysicalStatus As Long
                For Each drwMyRow As DataRow In dtsAutoDeliver.Tables(0).Rows
                    ' lConID starts at 0, so the first row never sends a group. The comparisons
                    ' use late-bound DataRow values.
                    If drwMyRow("ConsignmentID") <> lConID And lConID > 0 Then
                        bResult = clsConsignment.DeliverAutoConsignment(lstAutoDelivery, lConID, bhasCNItem, typTransportPackage._CurrentDepotID, lPhysicalStatus, typConnection)
                        lstAutoDelivery.Clear()
                    End If
                    ' bhasCNItem and lPhysicalStatus come from the last row read for the
                    ' consignment.
                    bhasCNItem = (drwMyRow("CNItemLineID") > 0)
                    lstAutoDelivery.Add(drwMyRow("CNItemLineID"))
                    lPhysicalStatus = drwMyRow("PhysicalStatusID")
                    lConID = drwMyRow("ConsignmentID")
                Next
                ' This sends the last group. bResult keeps only the last DeliverAutoConsignment
                ' result, so an earlier False can be overwritten.
                If lstAutoDelivery.Count > 0 Then bResult = clsConsignment.DeliverAutoConsignment(lstAutoDelivery, lConID, bhasCNItem, typTransportPackage._CurrentDepotID, lPhysicalStatus, typConnection)
            End If
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the planning rows in lstPlanningIDs into the package and links them to the manifest
    ''' lines of the package. The add is then audited. lstPlanningIDs must hold at least one ID.
    ''' </summary>
    Public Shared Function AddConsignmentLinesToPackage(eSource As ePackageAuditSource, lstPlanningIDs As List(Of Long), lstManifestLineIDs As List(Of Long), typPackage As cls_TMS_TransportPackage, typConnection As IConnectionVars) As Boolean
        Try

            Dim bResult As Boolean
            Dim sbSQL As New StringBuilder

            ' With an active manifest, status tracking for lstManifestLineIDs is cleared first, in
            ' the same batch.
            If typPackage._ActiveManifestID > 0 Then
                sbSQL.AppendLine(clsTMS_Manifest.GetSQL_RemoveAnyStatusTrackingFromManifest(lstManifestLineIDs, Nothing, New clsTrackingParams(typConnection), typConnection))
            End If

            ' Each planning row that is in and not yet out gets a package line. PrevPlanningID
            ' keeps the source row so that removal can reopen it.
            sbSQL.AppendLine(" INSERT INTO [TMS_TransportPackageLine] ")
            sbSQL.AppendLine(" ( ")
            sbSQL.AppendLine("  [TransportPackageID] ")
            sbSQL.AppendLine(", [ConsignmentID] ")
            sbSQL.AppendLine(", [CNItemLineID] ")
            sbSQL.AppendLine(", [PrevPlanningID] ")
            sbSQL.AppendLine(" ) ")
            sbSQL.AppendLine(" SELECT " & typPackage.ID & " AS TransportPackageID ")
            sbSQL.AppendLine(", TMS_ConsignmentPlanning.[ConsignmentID] ")
            sbSQL.AppendLine(", TMS_ConsignmentPlanning.[CNItemLineID] ")
            sbSQL.AppendLine(", TMS_ConsignmentPlanning.ID")
            sbSQL.AppendLine(" FROM TMS_ConsignmentPlanning WHERE ID IN (" & String.Join(",", lstPlanningIDs) & ")")
            sbSQL.AppendLine(" AND TMS_ConsignmentPlanning.InActualFlag = 1 AND OutActualFlag = 0 ")
            sbSQL.AppendLine()

            ' This adds a matching planning row inside the package with TRACKING_STATUS index 7,
            ' copying the location and marking it in and out.
            sbSQL.AppendLine("INSERT INTO [TMS_ConsignmentPlanning] ")
            sbSQL.AppendLine("( ")
            sbSQL.AppendLine("	  [ConsignmentID] ")
            sbSQL.AppendLine("	, [StatusID] ")
            sbSQL.AppendLine("	, [LocationReferenceTypeID] ")
            sbSQL.AppendLine("	, [LocationReferenceID] ")
            sbSQL.AppendLine("	, [InProposedFlag] ")
            sbSQL.AppendLine("	, [OutProposedFlag] ")
            sbSQL.AppendLine("	, [InActualFlag] ")
            sbSQL.AppendLine("	, [OutActualFlag] ")
            sbSQL.AppendLine("	, [LastMovementDate] ")
            sbSQL.AppendLine("	, [CNItemLineID] ")
            sbSQL.AppendLine(" , [TransportPackageID] ")
            sbSQL.AppendLine(") ")
            sbSQL.AppendLine("SELECT")
            sbSQL.AppendLine("	  TMS_ConsignmentPlanning.ConsignmentID")
            sbSQL.AppendLine("	, " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7, ReturnTypes.NumField1, False))
            sbSQL.AppendLine("	, TMS_ConsignmentPlanning.LocationReferenceTypeID")
            sbSQL.AppendLine("	, TMS_ConsignmentPlanning.LocationReferenceID")
            sbSQL.AppendLine("	, 0 AS InProposedFlag")
            sbSQL.AppendLine("	, 0 AS OutProposedFlag")
            sbSQL.AppendLine("	, 1 AS InActualFlag")
            sbSQL.AppendLine("	, 1 AS OutActualFlag")
            sbSQL.AppendLine("	, GetDate() AS LastMovementDate")
            sbSQL.AppendLine("	, TMS_ConsignmentPlanning.CNItemLineID")
            sbSQL.AppendLine(" , " & typPackage.ID)
            sbSQL.AppendLine("FROM TMS_ConsignmentPlanning")
            sbSQL.AppendLine("WHERE ID IN (" & String.Join(",", lstPlanningIDs) & ")")
            sbSQL.AppendLine(" AND TMS_ConsignmentPlanning.InActualFlag = 1 AND OutActualFlag = 0 ")
            sbSQL.AppendLine()
            ' The source rows are closed last. Both INSERTs filter on OutActualFlag = 0 and would
            ' match nothing if this UPDATE ran first.
            sbSQL.AppendLine($" UPDATE TMS_ConsignmentPlanning SET OutActualFlag = 1, StatusID = {clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7, ReturnTypes.NumField1, False)}")
            sbSQL.AppendLine("WHERE ID IN (" & String.Join(",", lstPlanningIDs) & ")")
            sbSQL.AppendLine(" AND TMS_ConsignmentPlanning.InActualFlag = 1 AND OutActualFlag = 0 ")
            ' The batch runs through ExecSQL, not ExecTransaction.
            bResult = typConnection.dbcConnector.ExecSQL(sbSQL.ToString)
            ' The manifest link and the audit run only after the previous step succeeded, each as
            ' its own call.
            If bResult Then bResult = AddToPackageLineManifest(lstPlanningIDs, typPackage, typConnection)
            If bResult Then
                'Set the logging scope to the actual depot if it is unknown, otherwise 
                'item lines with mixed depots will just show a 0-4 difference
                If typPackage._CurrentDepotID = 0 Then typPackage._CurrentDepotID = typPackage.FromDepotID
                bResult = clsTransportPackageAudit.LogAddConsignAuditAction(typPackage.ID, eSource, lstPlanningIDs, typPackage._CurrentDepotID, typConnection)
            End If
            ' Any failure, including a failed audit, is reported with the connector's last error
            ' exception.
            If Not bResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds package manifest lines for lstPlanningIDs. The manifest lines of the package whose
    ''' status is in the listed TRACKING_STATUS indexes are collected into a table variable, and
    ''' clsTransportPackageManifestLine builds the insert from them.
    ''' </summary>
    Private Shared Function AddToPackageLineManifest(lstPlanningIDs As List(Of Long), typPackage As cls_TMS_TransportPackage, typConnection As IConnectionVars) As Boolean
        Try
            Dim sbSQL As New StringBuilder

            'The manifest lines need to be updated so that the package is added
            sbSQL.AppendLine("DECLARE @ManifestLines AS Table(ID Bigint)")
            ' The table variable only exists within one batch, so filling it and the insert that
            ' reads it must go to the same ExecSQL call.
            sbSQL.AppendLine("INSERT INTO @ManifestLines")
            sbSQL.AppendLine("SELECT TMS_ManifestLine.ID")
            sbSQL.AppendLine("FROM TMS_ManifestLine")
            sbSQL.Append($"WHERE TransportPackageID = {typPackage.ID} AND LineStatusID IN({clsParamVar.GetID(typConnection, "TRACKING_STATUS", 2, ReturnTypes.NumField1, False)}")
            sbSQL.Append(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3, ReturnTypes.NumField1, False))
            sbSQL.Append(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 5, ReturnTypes.NumField1, False))
            sbSQL.Append(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 11, ReturnTypes.NumField1, False))
            sbSQL.Append(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 15, ReturnTypes.NumField1, False))
            sbSQL.Append(", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 1, ReturnTypes.NumField1, False))
            sbSQL.AppendLine(")")
            sbSQL.AppendLine(clsTransportPackageManifestLine.GetSQL_Insert_TMS_TransportPackageManifestLineFromManifest("@ManifestLines", typConnection, lstPlanningIDs))

            ' Returns the ExecSQL result. An exception while building the SQL returns False.
            Return typConnection.dbcConnector.ExecSQL(sbSQL.ToString())

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try
    End Function

#Region " GetSQL Functions "

    '   --------------------------------------------------------------------------------
    '   Method          : GetSQL_Insert_TMS_TransportPackageLine
    '   Arguments       : typTMS_TransportPackageLine - Populated Table object
    '                     typTransportPackage - The package the line belongs to.
    '                     typConnection - Connection to the database.
    '   Return          : String   
    '   Description     : Returns the SQL statement to create the given record.
    '                     Use this procedure also to create entirely new records
    '                     as it handles the required values.
    '                     
    '   Creation        : Tuesday, November 19, 2002         
    '   --------------------------------------------------------------------------------

    Public Shared Function GetSQL_Insert_TMS_TransportPackageLine(typTMS_TransportPackageLine As cls_TMS_TransportPackageLine, typTransportPackage As cls_TMS_TransportPackage, typConnection As IConnectionVars) As String
        Dim sbSQL As New Text.StringBuilder
        Try
            ' If a manifest is active, the status tracking for the line's _ManifestLineID is
            ' cleared first.
            If typTransportPackage._ActiveManifestID > 0 Then
                sbSQL.AppendLine(clsTMS_Manifest.GetSQL_RemoveAnyStatusTrackingFromManifest(New List(Of Long) From {typTMS_TransportPackageLine._ManifestLineID}, Nothing, New clsTrackingParams(typConnection), typConnection))
            End If
            ' The line is read from the planning row PrevPlanningID. The new in-package planning
            ' row is created only while that row is in and not out, and it gets TRACKING_STATUS
            ' index 7.
            sbSQL.AppendLine("INSERT INTO [TMS_ConsignmentPlanning] ")
            sbSQL.AppendLine("( ")
            sbSQL.AppendLine("	  [ConsignmentID] ")
            sbSQL.AppendLine("	, [StatusID] ")
            sbSQL.AppendLine("	, [LocationReferenceTypeID] ")
            sbSQL.AppendLine("	, [LocationReferenceID] ")
            sbSQL.AppendLine("	, [InProposedFlag] ")
            sbSQL.AppendLine("	, [OutProposedFlag] ")
            sbSQL.AppendLine("	, [InActualFlag] ")
            sbSQL.AppendLine("	, [OutActualFlag] ")
            sbSQL.AppendLine("	, [LastMovementDate] ")
            sbSQL.AppendLine("	, [CNItemLineID] ")
            sbSQL.AppendLine("   , [TransportPackageID] ")
            sbSQL.AppendLine(") ")
            sbSQL.AppendLine("SELECT")
            sbSQL.AppendLine("	  TMS_ConsignmentPlanning.ConsignmentID")
            sbSQL.AppendLine("	, " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7, ReturnTypes.NumField1, False))
            sbSQL.AppendLine("	, TMS_ConsignmentPlanning.LocationReferenceTypeID")
            sbSQL.AppendLine("	, TMS_ConsignmentPlanning.LocationReferenceID")
            sbSQL.AppendLine("	, 0 AS InProposedFlag")
            sbSQL.AppendLine("	, 0 AS OutProposedFlag")
            sbSQL.AppendLine("	, 1 AS InActualFlag")
            sbSQL.AppendLine("	, 1 AS OutActualFlag")
            sbSQL.AppendLine("	, GetDate() AS LastMovementDate")
            sbSQL.AppendLine("	, TMS_ConsignmentPlanning.CNItemLineID")
            ' TransportPackageID comes from the line itself, which SaveTransportPackageLines sets
            ' to the package ID before calling this.
            sbSQL.AppendLine("   , " & typTMS_TransportPackageLine.TransportPackageID)
            sbSQL.AppendLine("FROM TMS_ConsignmentPlanning")
            sbSQL.AppendLine("WHERE ID = " & typTMS_TransportPackageLine.PrevPlanningID & " And InActualFlag = 1 And OutActualFlag = 0")
            sbSQL.AppendLine()
            ' The package line copies its consignment and item line from the planning row, not
            ' from the object. Only TransportPackageID and IsScanned come from the line.
            sbSQL.AppendLine(" INSERT INTO [TMS_TransportPackageLine] ")
            sbSQL.AppendLine(" ( ")
            sbSQL.AppendLine("  [TransportPackageID] ")
            sbSQL.AppendLine(", [ConsignmentID] ")
            sbSQL.AppendLine(", [CNItemLineID] ")
            sbSQL.AppendLine(", [PrevPlanningID] ")
            sbSQL.AppendLine(", [IsScanned] ")
            sbSQL.AppendLine(" ) ")
            sbSQL.AppendLine(" SELECT ")
            sbSQL.AppendLine(typTMS_TransportPackageLine.TransportPackageID & " AS TransportPackageID")
            sbSQL.AppendLine(", TMS_ConsignmentPlanning.ConsignmentID")
            sbSQL.AppendLine(", TMS_ConsignmentPlanning.CNItemLineID")
            sbSQL.AppendLine(", TMS_ConsignmentPlanning.ID ")
            sbSQL.AppendLine(", " & typTMS_TransportPackageLine.IsScanned & " AS IsScanned")
            sbSQL.AppendLine("FROM TMS_ConsignmentPlanning")
            sbSQL.AppendLine("WHERE ID = " & typTMS_TransportPackageLine.PrevPlanningID)
            sbSQL.AppendLine("And InActualFlag = 1")
            sbSQL.AppendLine("And OutActualFlag = 0")
            sbSQL.AppendLine()
            ' This closes the source row last, because the two INSERTs above need OutActualFlag =
            ' 0 to select it.
            sbSQL.Append(" UPDATE TMS_ConsignmentPlanning SET OutActualFlag = 1, StatusID = ")
            sbSQL.Append(clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7, ReturnTypes.NumField1, False) & $" WHERE ID = {typTMS_TransportPackageLine.PrevPlanningID}")
            sbSQL.AppendLine(" AND OutActualFlag = 0")

        Catch ex As Exception
            ' If an exception occurs while building, whatever SQL was built so far is returned
            ' with a LogCriticalError call appended.
            sbSQL.AppendLine("EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'")
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sbSQL.ToString
    End Function

    '   --------------------------------------------------------------------------------
    '   Method          : GetSQL_Update_TMS_TransportPackageLine
    '   Arguments       : typTMS_TransportPackageLine - Populated Table object
    '                     typConnection - Connection to the database.
    '   Return          : String   
    '   Description     : Returns the SQL statement to update the given record.                          
    '   Creation        : Tuesday, November 19, 2002         
    '   --------------------------------------------------------------------------------

    Public Shared Function GetSQL_Update_TMS_TransportPackageLine(typTMS_TransportPackageLine As cls_TMS_TransportPackageLine, typConnection As IConnectionVars) As String
        ' Builds a single UPDATE by ID that writes every column from the object.
        Dim sSQL As String = ""

        Try
            With typTMS_TransportPackageLine
                sSQL = " UPDATE [TMS_TransportPackageLine] "
                sSQL &= " SET "

                '   ** The following fields are mandatory and cannot be NULL **
                sSQL &= " [TransportPackageID] = " & .TransportPackageID
                sSQL &= ", [ConsignmentID] = " & .ConsignmentID
                sSQL &= ", [CNItemLineID] = " & .CNItemLineID

                '   ** The following fields are optional and may be NULL **	
                sSQL &= ", [PrevPlanningID] = " & .PrevPlanningID
                sSQL &= ", [IsScanned] = " & .IsScanned

                sSQL &= " WHERE "
                sSQL &= " [ID] = " & .ID
            End With
        Catch ex As Exception
            ' On an exception the returned statement only calls LogCriticalError, so the row
            ' itself is not updated.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    '   --------------------------------------------------------------------------------
    '   Method          : GetSQL_Delete_TMS_TransportPackageLine
    '   Arguments       : typTMS_TransportPackageLine - Populated Table object
    '                     typConnection - Connection to the database.
    '   Return          : String   
    '   Description     : Returns the SQL statement to delete the given record.
    '                     
    '   Creation        : Tuesday, November 19, 2002         
    '   --------------------------------------------------------------------------------

    Public Shared Function GetSQL_Delete_TMS_TransportPackageLine(typTMS_TransportPackageLine As cls_TMS_TransportPackageLine, typConnection As IConnectionVars) As String
        '   Initialize
        Dim sSQL As String

        Try
            sSQL = " DELETE [TMS_TransportPackageLine] "
            sSQL += " WHERE "
            ' This deletes by ID alone. The SaveTransportPackageLines delete path builds no SQL
            ' for related planning or manifest lines.
            sSQL = sSQL & " [ID] = " & typTMS_TransportPackageLine.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    '   --------------------------------------------------------------------------------
    '   Method          : GetSQL_TMS_TransportPackageLine
    '   Arguments       : typConnection - Connection to the database.
    '                     sCondition - Optional clause appended to the statement.
    '   Return          : String                   
    '   Description     : Return an SQL SELECT statement for the Table.
    '   Creation        : Tuesday, November 19, 2002			
    '   --------------------------------------------------------------------------------

    Public Shared Function GetSQL_TMS_TransportPackageLine(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Try
            GetSQL_TMS_TransportPackageLine = " SELECT "
            GetSQL_TMS_TransportPackageLine &= "  [ID] "
            GetSQL_TMS_TransportPackageLine &= ", [TransportPackageID] "
            GetSQL_TMS_TransportPackageLine &= ", [ConsignmentID] "
            GetSQL_TMS_TransportPackageLine &= ", [CNItemLineID] "
            GetSQL_TMS_TransportPackageLine &= ", [PrevPlanningID] "
            GetSQL_TMS_TransportPackageLine &= ", [IsScanned] "
            GetSQL_TMS_TransportPackageLine &= " FROM [TMS_TransportPackageLine] "

            ' sCondition is appended unchanged straight after the table name, so it needs its own
            ' leading space and keyword, such as " WHERE [ID] = 5". An empty value selects every
            ' row.
            GetSQL_TMS_TransportPackageLine &= sCondition

        Catch ex As Exception
            ' On an exception the caller gets a LogCriticalError call in place of the SELECT.
            GetSQL_TMS_TransportPackageLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

#End Region

#Region " GetTMS_TransportPackageLine Functions "


    '   --------------------------------------------------------------------------------
    '   Method          : GetTMS_TransportPackageLine
    '   Arguments       : ID - ID of the Table to select.
    '                     typConnection - Connection to the database.
    '   Return          : cls_TMS_TransportPackageLine                  
    '   Description     : To return a single Table object from a given ID.
    '   Creation        : Tuesday, November 19, 2002         
    '   --------------------------------------------------------------------------------

    Public Shared Function GetTMS_TransportPackageLine(lTMS_TransportPackageLineID As Long, typConnection As IConnectionVars) As cls_TMS_TransportPackageLine

        '   Return an empty object for an invalid ID.
        GetTMS_TransportPackageLine = New cls_TMS_TransportPackageLine

        '   Implementation
        Try
            ' The String argument picks the search-clause overload. For example, ID 42 becomes the
            ' clause " WHERE [ID] = 42".
            GetTMS_TransportPackageLine = GetTMS_TransportPackageLine(" WHERE [ID] = " & lTMS_TransportPackageLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    '   --------------------------------------------------------------------------------
    '   Method          : GetTMS_TransportPackageLine
    '   Arguments       : sSearchClause - the search criteria.
    '                     typConnection - The current database connection
    '   Return          : cls_TMS_TransportPackageLine                  
    '                                                 
    '   Description     : To return a single Table object from a given SQL search clause.
    '   Creation        : Tuesday, November 19, 2002         
    '   --------------------------------------------------------------------------------

    Public Shared Function GetTMS_TransportPackageLine(sSearchClause As String, typConnection As IConnectionVars) As cls_TMS_TransportPackageLine
        Dim tTable As Generic.List(Of cls_TMS_TransportPackageLine)
        Dim sSQL As String

        Try
            sSQL = GetSQL_TMS_TransportPackageLine(typConnection, sSearchClause)
            tTable = Populate_TMS_TransportPackageLineList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' Only the first matching row is returned, and no match gives a new empty object.
            If tTable.Count > 0 Then Return tTable.Item(0)
            Return New cls_TMS_TransportPackageLine
        Catch ex As Exception
            ' On an exception, nothing is assigned to the result, so this overload returns
            ' Nothing.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function

    '   --------------------------------------------------------------------------------
    '   Method          : GetTMS_TransportPackageLineList
    '   Arguments       : sSearchClause - The SQL search criteria.
    '                     typConnection - Connection to the database.
    '   Return          : List(Of cls_TMS_TransportPackageLine)                    
    '   Description     : To populate a collection of Table objects from a given searc.
    '   Creation        : Tuesday, November 19, 2002  

    Public Shared Function GetTMS_TransportPackageLineList(sSearchClause As String, typConnection As IConnectionVars) As Generic.List(Of cls_TMS_TransportPackageLine)
        '   Declaration
        Dim tTable As New Generic.List(Of cls_TMS_TransportPackageLine)
        Dim sSQL As String

        '   Implementation
        Try
            sSQL = GetSQL_TMS_TransportPackageLine(typConnection, sSearchClause)
            ' Returns every matching row. An exception leaves the empty list created above.
            tTable = Populate_TMS_TransportPackageLineList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return tTable
    End Function

#End Region

End Class
