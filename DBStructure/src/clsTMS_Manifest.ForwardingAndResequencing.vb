' Moves the consignments of a transport package that deliver to a given depot on to the delivery
' point and, when every consignment on the package is auto-delivery, creates destination records
' and marks the consignments and the package out for delivery. Two email alerts are switched on or
' off by MANIFEST default values held in the shared, lazily loaded _typManifestDefaults. Manifest
' lines are renumbered either by a stored procedure or by walking a sorted query with a running
' counter and updating only lines out of place. Consignments removed from a completed manifest
' have their tracking removed and their status reverted according to the manifest type and current
' status. The two methods that take bWithinTxn open, commit or roll back their own transactions
' when it is False, and leave that to the caller when it is True.
Option Compare Text

Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports DBConnector
Imports CentralHandler = CentralHandlerLibrary.LANTAVIAHandler
Imports ManageParameters

Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' This will also update the Destination Manifest if the Consignment
    ''' is Auto Forwarded
    ''' </summary>
    Private Shared Function UpdateTransportPackageConsignments(ByVal typManifestLine As LANTAVIA.Entities.cls_TMS_ManifestLine, ByVal lManifestToDepotID As Long, typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' Returns False when a query fails, on an exception, or when a per-consignment forwarding
        ' step fails outside a caller's transaction; a failure in the package-level step at the
        ' end is rolled back and reported, yet the function still returns True.
        Try

            '-----------------------------------------------------------------------------
            Dim strSQL As String = "SELECT DISTINCT TMS_Consignment.ID AS ConsignmentID, " &
                                   "CASE WHEN TMS_TransportPackageLine.CNItemLineID > 0 THEN 1 ELSE 0 END AS IsSplit "
            ' IsSplit is 1 when the package line carries a CNItemLineID above zero and 0
            ' otherwise; DISTINCT removes repeated rows, but a consignment with both kinds of
            ' package line comes back twice, once per IsSplit value.
            strSQL &= ", TMS_Consignment.PhysicalStatusID, TMS_Consignment.AutoDelivery, TMS_Consignment.DeliveryDepotID "
            strSQL &= " FROM TMS_TransportPackageLine "
            strSQL &= " INNER JOIN TMS_Consignment  ON TMS_Consignment.ID = TMS_TransportPackageLine.ConsignmentID "
            strSQL &= " WHERE TMS_TransportPackageLine.TransportPackageID = " & typManifestLine.TransportPackageID
            ' Rows cover every consignment on the package, so the depot check inside the loop picks
            ' the rows for this depot.

            Dim dstConsignments As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstConsignments) 'Verify dataset is not empty
                ' A query error is reported through the handler before any change is made, so
                ' nothing needs undoing.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    ' The first row's AutoDelivery is the reference; the loop below clears the
                    ' flag at the first row that differs from it or is not Yes, so the flag
                    ' survives only when every row is Yes. Example: rows Yes, Yes, No end with
                    ' False at the third row.
                    Dim nAutoForwardStatus As Integer = CInt(dstConsignments.Tables(0).Rows(0).Item("AutoDelivery"))
                    ' The flag starts True only if at least one consignment on the package
                    ' delivers to this manifest's destination depot; the scan below can only turn
                    ' it off, never on.
                    Dim blnAllConsignmentsAutoForwarded As Boolean = dstConsignments.Tables(0).Select("DeliveryDepotID = " & lManifestToDepotID).Length > 0
                    'check if all consignments have been autoforwarded
                    For Each drConsignmentRow As DataRow In dstConsignments.Tables(0).Rows
                        If drConsignmentRow.Item("AutoDelivery") <> nAutoForwardStatus OrElse drConsignmentRow.Item("AutoDelivery") <> YesNoType.Yes Then
                            blnAllConsignmentsAutoForwarded = False
                            Exit For
                        End If
                    Next
                    Dim blnConsignmentOnManifest As Boolean
                    For Each drConsignment As DataRow In dstConsignments.Tables(0).Rows
                        ' Consignments delivering to any other depot are skipped and keep their
                        ' status.
                        If drConsignment.Item("DeliveryDepotID") = lManifestToDepotID Then
                            ' Reset for each matching row so a split check from an earlier
                            ' consignment never carries over.
                            blnConsignmentOnManifest = False
                            If drConsignment.Item("IsSplit") = YesNoType.Yes Then
                                ' A split consignment is handled only when
                                ' clsCNItemLine.CheckAllItemsAtLocation returns True for it
                                ' against the manifest location type and this depot; otherwise the
                                ' row is left as it is.
                                blnConsignmentOnManifest = clsCNItemLine.CheckAllItemsAtLocation(CLng(drConsignment.Item("ConsignmentID")),
                                                                                          e_LocationReferenceType.Manifest, lManifestToDepotID, typConnection)
                            End If

                            If drConsignment.Item("IsSplit") <> YesNoType.Yes OrElse blnConsignmentOnManifest Then
                                ' PhysicalStatusID is a parameter row ID; GetEnum maps it through
                                ' CONSIGN_OPER_STATUS to NumField1 so it can be matched against
                                ' eConsignOperStatus values. Any other status, such as one already
                                ' at the delivery point, is left untouched.
                                Dim nStatusID As Integer = clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS",
                                    CLng(drConsignment.Item("PhysicalStatusID")), ReturnTypes.NumField1, False)
                                Select Case nStatusID
                                    Case eConsignOperStatus.AtCollectionPoint,
                                            eConsignOperStatus.InTransit,
                                            eConsignOperStatus.OutForDelivery
                                        ' This update runs before any transaction this method
                                        ' opens and passes the caller's bWithinTxn flag on.
                                        Call clsConsignment.UpdateConsigmmentStatus(CLng(drConsignment.Item("ConsignmentID")),
                                                     eConsignOperStatus.AtDeliveryPoint, typConnection, eConsignFinStatus.NoChange, bWithinTxn, False, Date.MinValue, -1L)

                                        ' Forwarding to the destination happens only when the
                                        ' whole package passed the scan above, not per
                                        ' consignment, so a consignment on a mixed package stops
                                        ' at AtDeliveryPoint.
                                        If dstConsignments.Tables(0).Rows(0).Item("AutoDelivery") = YesNoType.Yes AndAlso blnAllConsignmentsAutoForwarded Then
                                            Dim lstCNItemLineIDs As New List(Of Long)
                                            Dim lConsignmentID As Long = CLng(drConsignment.Item("ConsignmentID"))
                                            ' Gathers every item line of the consignment through
                                            ' its consignment lines, not only the items on this
                                            ' package.
                                            strSQL = "SELECT TMS_CNItemLine.ID FROM TMS_CNItemLine "
                                            strSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID "
                                            strSQL &= " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID

                                            Dim dstCNItems As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
                                            ' An empty item list falls through with
                                            ' lstCNItemLineIDs empty and the destination record is
                                            ' still built; a query error returns False before this
                                            ' method opens a transaction.
                                            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstCNItems) 'Verify dataset is not empty
                                                Case TrueFalseErrorType.Error
                                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                                    Return False
                                                Case TrueFalseErrorType.False

                                                    For Each drCNItems As DataRow In dstCNItems.Tables(0).Rows
                                                        lstCNItemLineIDs.Add(CLng(drCNItems("ID")))
                                                    Next

                                            End Select

                                            'Create Destination Transaction for all CNItems on original consignment
                                            If Not bWithinTxn Then
                                                ' With no caller transaction, each forwarded
                                                ' consignment gets its own transaction, so a failure
                                                ' rolls back only that consignment's destination
                                                ' record and status change.
                                                typConnection.dbcConnector.BeginTransaction()
                                            End If
                                            ' The entity passed holds only the consignment ID and
                                            ' the destination depot.
                                            strSQL = clsConsignmentLine.GetSQL_CreateDestinationRecord(New LANTAVIA.Entities.cls_TMS_Consignment With {
                                                                                                       .ID = lConsignmentID,
                                                                                                       .DeliveryDepotID = lManifestToDepotID
                                                                                                       },
                                                                                                       lstCNItemLineIDs, typConnection)
                                            Dim blnOK As Boolean = typConnection.dbcConnector.ExecTransaction(strSQL)
                                            If blnOK Then
                                                ' True in the fifth argument, the slot that carries
                                                ' bWithinTxn in the call above, makes this status
                                                ' change run inside the transaction opened here.
                                                blnOK = clsConsignment.UpdateConsigmmentStatus(lConsignmentID,
                                                                                              eConsignOperStatus.OutForDelivery, typConnection, eConsignFinStatus.NoChange, True, False, Date.MinValue, -1L)
                                            End If
                                            ' When the caller owns the transaction, a failed step
                                            ' is neither rolled back nor reported here and the
                                            ' loop goes on to the next consignment.
                                            If Not bWithinTxn Then
                                                If blnOK Then
                                                    blnOK = typConnection.dbcConnector.CommitTransaction
                                                End If
                                                ' A failure is reported and rolled back, and the
                                                ' function returns False.
                                                If Not blnOK Then
                                                    typConnection.dbcConnector.RollbackTransaction()
                                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                                    Return False
                                                End If
                                            End If
                                        End If
                                End Select
                            End If
                        End If
                    Next

                    ' The package-level step runs once per call, after all consignments, and uses
                    ' the same flag that gated the per-consignment forwarding.
                    If blnAllConsignmentsAutoForwarded Then
                        If Not bWithinTxn Then
                            typConnection.dbcConnector.BeginTransaction()
                        End If
                        'Create Delivery Journey record for Transport Package.
                        strSQL = clsTransportPackage.GetSQL_CreateDestinationRecord(typManifestLine.TransportPackageID, lManifestToDepotID, typConnection)
                        Dim blnOK As Boolean = typConnection.dbcConnector.ExecTransaction(strSQL)
                        If blnOK Then
                            ' The True argument makes the package status update join this
                            ' transaction; it is skipped when the destination insert fails.
                            blnOK = clsTransportPackage.UpdateTMS_TransportPackageStatus(typManifestLine.TransportPackageID, eTransportPackageStatus.OutForDelivery, typConnection, True)
                        End If
                        If Not bWithinTxn Then
                            If blnOK Then
                                blnOK = typConnection.dbcConnector.CommitTransaction
                            End If
                            ' A failure here is rolled back and reported, but execution still
                            ' reaches the Return True below.
                            If Not blnOK Then
                                typConnection.dbcConnector.RollbackTransaction()
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                 typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            End If
                        End If
                    End If
            End Select

            ' An empty result, or a package with no consignment for this depot, also ends here
            ' and returns True with nothing changed.
            Return True
        Catch ex As Exception
            ' Any exception, including one from the called status or SQL builders, is reported as
            ' critical and gives False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sends the unscanned-consignment alert for a manifest only when the MANIFEST default
    ''' EMAILALERT_UNSCANNED_CONSIGNMENTS matches the Yes ID; returns True when the alert is
    ''' switched off as well as when it is sent, and False only after an exception.
    ''' </summary>
    Private Shared Function EmailAlertUnscannedConsignments(ByVal lManifestID As Long, typConnection As IConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try

            ' _typManifestDefaults is a shared field, loaded on first use by either email method
            ' and then reused by both, even when a later call passes a different connection.
            If _typManifestDefaults Is Nothing Then _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")

            ' Both sides go through Val, so the setting is compared as a number against the Yes
            ' row's ID; text that is not numeric becomes 0.
            If Val(_typManifestDefaults.GetValue("EMAILALERT_UNSCANNED_CONSIGNMENTS", EnumReturnValue.Value)) =
                Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)) Then

                ' Using disposes the email object even when sending throws; the exception then
                ' lands in the Catch below.
                Using clsEmail = New clsEmailLog.ManifestNonScannedAlert(typConnection)
                    clsEmail.EmailConsignmentNonScannedAlert(lManifestID)
                End Using
            End If
            blnOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnOK
    End Function
    ''' <summary>
    ''' Same gate as the unscanned alert, read from EMAIL_CONSIGNMENT_AUDITLOG, but keyed by a
    ''' manifest queue ID rather than a manifest ID.
    ''' </summary>
    Private Shared Function EmailConsignmentAuditLog(ByVal lManifestQueueID As Long, typConnection As IConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try

            If _typManifestDefaults Is Nothing Then _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")

            If Val(_typManifestDefaults.GetValue("EMAIL_CONSIGNMENT_AUDITLOG", EnumReturnValue.Value)) =
                Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)) Then

                Using clsEmail = New clsEmailLog.ConsignmentAuditLog(typConnection)
                    clsEmail.EmailConsignmentAuditLog(lManifestQueueID)
                End Using
            End If
            blnOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnOK
    End Function
    ''' <summary>
    ''' Leaves the renumbering to the ReorderManifestLinesDG stored procedure instead of reading
    ''' lines here; the result is ExecSQL's, with a failure reported before returning False.
    ''' </summary>
    Public Shared Function ResequenceManifestConsignmentsDG(lManifestID As Long, typConnection As IConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_ManifestLineSequenceDG(lManifestID, typConnection)
            blnOK = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not blnOK Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            blnOK = False
        End Try
        Return blnOK
    End Function
    Private Shared Function GetSQL_ManifestLineSequenceDG(lManifestID As Long, typConnection As IConnectionVars) As String
        ' The manifest ID is appended as plain digits; nothing is read from typConnection.
        Return " EXEC dbo.[ReorderManifestLinesDG] " & lManifestID.ToString
    End Function
    ''' <summary>
    ''' Reads the manifest's lines in the required order and numbers them 1, 2, 3 and so on, writing
    ''' only lines whose stored OrderPosition differs. Example: stored positions 1, 3, 4 in that
    ''' order leave the first line alone and set the others to 2 and 3.
    ''' </summary>
    Public Shared Function ResequenceManifestConsignments(lManifestID As Long, typConnection As IConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try

            Dim strSQL As String = ""
            Dim dsRecord As DataSet
            Dim nOrderPosition As Integer = 0

            strSQL = GetSQL_ManifestLineSequence(lManifestID, typConnection)
            dsRecord = typConnection.dbcConnector.GetDataSet(strSQL)
            ' There is no Case True: a manifest with no lines returns False without reporting
            ' anything, while a query error is reported and also gives False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsRecord)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    strSQL = ""
                    For Each drRow As DataRow In dsRecord.Tables(0).Rows
                        ' nOrderPosition counts rows in query order, so it is the position each
                        ' line should hold.
                        nOrderPosition += 1
                        If drRow.Item("OrderPosition") = nOrderPosition Then
                            'Do nothing
                        Else
                            ' All changed lines are batched into one newline-separated string and
                            ' sent in a single ExecSQL call below.
                            strSQL &= " UPDATE TMS_ManifestLine "
                            strSQL &= "   SET OrderPosition = " & nOrderPosition
                            ' Only renumbered lines get LastMovementDate set to the database
                            ' server's time.
                            strSQL &= " ,LastMovementDate = GetDate() "
                            strSQL &= " WHERE ID = " & drRow.Item("ID") & vbNewLine
                        End If
                    Next
                    ' When every line already sits in place nothing is written and the call counts
                    ' as success.
                    If strSQL <> "" Then
                        blnOK = typConnection.dbcConnector.ExecSQL(strSQL)
                        If Not blnOK Then
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        End If
                    Else
                        blnOK = True
                    End If
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            blnOK = False
        End Try
        Return blnOK
    End Function
    ''' <summary>
    ''' Builds the ordering query from manifest lines with their item, consignment and receiver
    ''' through LEFT JOINs, so a line with no matching item line still appears with NULL columns.
    ''' </summary>
    Private Shared Function GetSQL_ManifestLineSequence(lManifestID As Long, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL &= " SELECT " & vbNewLine
            strSQL &= "     ML.ID " & vbNewLine
            strSQL &= " " & vbTab & ", REC.DeliveryRunID " & vbNewLine
            strSQL &= " " & vbTab & ", REC.DropSequence " & vbNewLine
            strSQL &= " " & vbTab & ", CN.Consignment_Number " & vbNewLine
            strSQL &= " " & vbTab & ", CNIL.ItemNo " & vbNewLine
            strSQL &= " " & vbTab & ", ML.OrderPosition " & vbNewLine
            strSQL &= " FROM TMS_ManifestLine ML " & vbNewLine
            strSQL &= " LEFT JOIN TMS_CNItemLine CNIL ON CNIL.ID = ML.CNItemLineID " & vbNewLine
            strSQL &= " LEFT JOIN TMS_ConsignmentLine CNL ON CNL.ID = CNIL.ConsignmentLineID " & vbNewLine
            strSQL &= " LEFT JOIN TMS_Consignment CN ON CN.ID = CNL.ConsignmentID " & vbNewLine
            strSQL &= " LEFT JOIN SenderReceiver REC ON REC.ID = CN.ReceiverID " & vbNewLine
            strSQL &= " WHERE ML.ManifestID = " & lManifestID & vbNewLine
            strSQL &= " ORDER BY " & vbNewLine
            ' GetClientPrefYesNo is asked with No as the fallback; when ORDER_BY_MANIFEST_LINE is
            ' Yes the line ID leads the sort ascending and the DESC preference is not consulted,
            ' otherwise the DESC preference can make it lead descending.
            If clsClientPreferences.GetClientPrefYesNo("ORDER_BY_MANIFEST_LINE", typConnection, YesNoType.No) = YesNoType.Yes Then
                strSQL &= " " & vbTab & " ML.ID, " & vbNewLine
            ElseIf clsClientPreferences.GetClientPrefYesNo("ORDER_BY_MANIFEST_LINE_DESC", typConnection, YesNoType.No) = YesNoType.Yes Then
                strSQL &= " " & vbTab & " ML.ID DESC, " & vbNewLine
            End If
            ' The remaining keys are the receiver's delivery run and drop sequence, then receiver
            ' code, consignment number and item number; ISNULL turns missing values into 0 or
            ' empty text so they sort as those. Example: two lines on run 5 with drops 2 and 1
            ' come out drop 1 first.
            strSQL &= "     ISNULL(REC.DeliveryRunID, 0) " & vbNewLine
            strSQL &= " " & vbTab & ", ISNULL(REC.DropSequence, 0) " & vbNewLine
            strSQL &= " " & vbTab & ", ISNULL(REC.Code, '') " & vbNewLine
            strSQL &= " " & vbTab & ", ISNULL(CN.Consignment_Number, '') " & vbNewLine
            strSQL &= " " & vbTab & ", ISNULL(CNIL.ItemNo, 0) " & vbNewLine

        Catch ex As Exception
            ' On an exception the returned text is an EXEC of LogCriticalError with this method's
            ' name instead of the SELECT, and the caller runs that in its place.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Each key is a consignment ID and its value the manifest line IDs to remove for it.
    ''' Consignments are handled in turn, each in its own transaction when bWithinTxn is False, so
    ''' ones already committed stay committed if a later one fails. An empty dictionary returns
    ''' False because blnOK is never set.
    ''' </summary>
    Public Shared Function RemoveConsignmentsFromCompletedManifest(ByVal dicConsignments As Dictionary(Of Long, List(Of Long)), typConnection As IConnectionVars,
                                        typTrackingParams As clsTrackingParams, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim blnOK As Boolean
            Dim strSQL As String = ""
            For Each lConsignID As Long In dicConsignments.Keys
                Dim bMLRevert, bCNRevert, bParentMLRevert As Boolean
                ' Variables declared inside a VB loop keep their value between iterations, so the
                ' flags are reset here for every consignment.
                bMLRevert = False
                bCNRevert = False
                bParentMLRevert = False
                ' Only the first manifest line in the list is read, and its ManifestType decides
                ' the revert for the whole consignment; an empty list throws and the Catch returns
                ' False.
                Dim cls_TMS_ManifestLine = clsManifestLine.GetTMS_ManifestLine(CLng(dicConsignments(lConsignID)(0)), typConnection)
                ' A ConsigClass line takes the full consignment revert without reading the status.
                If cls_TMS_ManifestLine.ManifestType = LANTAVIA.Enums.e_LocationReferenceType.ConsigClass Then
                    bCNRevert = True
                Else
                    ' A Manifest line sets the parent revert and still reads the status, so a
                    ' second flag can be set as well.
                    If cls_TMS_ManifestLine.ManifestType = LANTAVIA.Enums.e_LocationReferenceType.Manifest Then
                        bParentMLRevert = True
                    End If
                    Dim dsCN As DataSet
                    strSQL = "SELECT PhysicalStatusID FROM TMS_Consignment WHERE ID = " & lConsignID
                    dsCN = typConnection.dbcConnector.GetDataSet(strSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCN)
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                        ' Case Else also takes an empty result, where Rows(0) throws and the Catch
                        ' returns False.
                        Case Else
                            Dim nStatus = clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", CLng(dsCN.Tables(0).Rows(0).Item("PhysicalStatusID")), ReturnTypes.NumField1, False)
                            ' Any other status leaves both flags off, so only the manifest-level
                            ' SQL below runs, plus the parent revert if set.
                            Select Case nStatus
                                Case eConsignOperStatus.AtDeliveryPoint
                                    bMLRevert = True
                                Case eConsignOperStatus.InTransit, eConsignOperStatus.OutForDelivery, eConsignOperStatus.AtCollectionPoint
                                    bCNRevert = True
                            End Select
                    End Select
                End If

                Dim strCNItems = ""
                ' strCNItemList holds the manifest line IDs joined by commas for the IN clause.
                Dim strCNItemList = String.Join(",", dicConsignments(lConsignID))

                ' Item line IDs are read before the tracking rows are removed, keeping only
                ' positive CNItemLineID values; an error or empty result leaves strCNItems empty,
                ' which skips the item PODID reset.
                Dim dsCNItems = typConnection.dbcConnector.GetDataSet($"SELECT CNItemLineID from TMS_ManifestLine where ID in ({strCNItemList}) AND CNItemLineID>0")
                If typConnection.dbcConnector.DatasetIsEmpty(dsCNItems) = TrueFalseErrorType.False Then
                    strCNItems = String.Join(",", dsCNItems.Tables(0).AsEnumerable().Select(Function(dr) dr(0).ToString()).ToList())
                End If

                ' A failed BeginTransaction is reported and stops the whole call, leaving earlier
                ' consignments committed.
                If Not bWithinTxn Then
                    If Not typConnection.dbcConnector.BeginTransaction() Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    End If
                End If

                strSQL = ""
                If bParentMLRevert Then
                    ' For Manifest-type lines, planning rows for these item lines are deleted
                    ' where LocationReferenceTypeID equals the tracking parameters' destination
                    ' location.
                    strSQL = " DELETE FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & lConsignID & " AND CNItemLineID IN(SELECT CNItemLineID FROM TMS_ManifestLine WHERE ID IN("
                    strSQL &= String.Join(",", dicConsignments(lConsignID))
                    strSQL &= " )) AND LocationReferenceTypeID = " & typTrackingParams.DestinationLocationID & vbNewLine

                End If
                ' The manifest header gets a fresh LastUpdated and the current user; the manifest
                ' is found through the first line ID only.
                strSQL &= " Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = " &
                                typConnection.chlHandler.UserID

                strSQL &= " FROM TMS_Manifest " & vbNewLine
                strSQL &= " INNER JOIN ( Select DISTINCT ManifestID FROM TMS_ManifestLine WHERE ID IN (" & dicConsignments(lConsignID)(0) & ")" & vbNewLine
                strSQL &= ") AS MFL ON MFL.ManifestID = TMS_Manifest.ID" & vbNewLine
                ' The delete, header update and tracking removal go to the database as one batch
                ' in a single ExecTransaction call, and the status updates run only if it
                ' succeeds.
                strSQL &= GetSQL_RemoveCompletedTrackingFromManifest(dicConsignments(lConsignID), typConnection)
                blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                If blnOK Then
                    If bCNRevert Then
                        ' Status IDs are looked up through GetID when the SQL is built:
                        ' AtDriverStock when pickup and delivery depots differ, InputAtDepot when
                        ' they match. PODID is cleared on the consignment, then on its item lines,
                        ' and a linked customer order goes back to its input-at-depot status.
                        strSQL = "UPDATE TMS_Consignment SET PhysicalStatusID = CASE WHEN PickupDepotID <> DeliveryDepotID THEN " & vbNewLine
                        strSQL &= clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.AtDriverStock, ReturnTypes.NumField1, False) & vbNewLine
                        strSQL &= " ELSE " & vbNewLine
                        strSQL &= clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.InputAtDepot, ReturnTypes.NumField1, False) & vbNewLine
                        strSQL &= " END, PODID=0 "
                        strSQL &= " FROM TMS_Consignment WHERE ID = " & lConsignID & vbNewLine & vbNewLine
                        If strCNItems <> "" Then
                            strSQL &= " UPDATE TMS_CNItemLine SET PODID=0 "
                            strSQL &= " WHERE ID in (" & strCNItems & ")" & vbNewLine
                        End If
                        strSQL &= " UPDATE CustomerOrder SET OperationalStatusID = " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.InputAtDepot, typConnection)
                        strSQL &= " FROM CustomerOrder " & vbNewLine
                        strSQL &= " INNER JOIN TMS_Consignment ON CustomerOrder.ID = TMS_Consignment.CustomerOrderID "
                        strSQL &= " WHERE TMS_Consignment.ID = " & lConsignID & " AND TMS_Consignment.CustomerOrderID > 0 "

                        blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If
                    ' bMLRevert and bCNRevert come from different statuses or from the ConsigClass
                    ' branch, so at most one of them runs.
                    If bMLRevert Then
                        strSQL = "UPDATE TMS_Consignment SET PhysicalStatusID = " & vbNewLine
                        strSQL &= clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.AtDriverStock, ReturnTypes.NumField1, False) & vbNewLine
                        strSQL &= " FROM TMS_Consignment WHERE ID = " & lConsignID & vbNewLine & vbNewLine
                        blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If
                    ' Runs after either revert above, so its InputAtDepot is the status that
                    ' remains. Example: a Manifest-type line whose consignment is AtDeliveryPoint
                    ' is first set to AtDriverStock, then to InputAtDepot here.
                    If bParentMLRevert Then
                        strSQL = "UPDATE TMS_Consignment SET PhysicalStatusID = " & vbNewLine
                        strSQL &= clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.InputAtDepot, ReturnTypes.NumField1, False) & vbNewLine
                        strSQL &= " FROM TMS_Consignment WHERE ID = " & lConsignID & vbNewLine & vbNewLine
                        blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If
                End If

                ' Each consignment commits on its own; with bWithinTxn True nothing is committed
                ' here and the loop moves on.
                If Not bWithinTxn Then
                    If blnOK Then
                        blnOK = typConnection.dbcConnector.CommitTransaction
                    End If
                    If Not blnOK Then
                        typConnection.dbcConnector.RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    End If
                End If
            Next

            ' The result reflects the last consignment processed.
            Return blnOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
