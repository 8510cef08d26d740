' Turns server queue work into SQL batches for label verification, stock reallocation and purchase
' orders. ProcessLabelVerification first waits until no bulk pick for the slip is still queued. It
' then marks the slip and its manifest as verified and despatches or prints the manifest's orders
' in one transaction. After the commit it writes audit rows. ProcessReAllocateReservations walks
' the orders flagged for reallocation, skips any that are locked, recomputes their allocations and
' saves them, and passes any new consignments back to the caller. The other helpers build or read
' bulk slip and purchase order bin SQL and report failures through the connection's error handler.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports System.Security.Cryptography
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.IO
Imports System.Text
Imports vb = Microsoft.VisualBasic

Partial Public Class clsServerQueue

#Region "Server Queue Processing functions"

    ' Builds the SQL that moves the picked stock of a bulk slip line to its destination
    ''' <summary>
    ''' Builds the SQL that moves the picked stock of a bulk slip line to its destination
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="rowBatchLine"></param>
    ''' <param name="typServerQueue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetSQL_MoveCustomerOrderBulkSlipStock(ByVal typConnection As IConnectionVars, rowBatchLine As DataRow, typServerQueue As cls_ServerQueue) As StringBuilder
        ' The builder stays empty unless the picked quantity is positive, so a zero, blank or
        ' negative QtyPicked returns an empty string instead of an EXEC.
        Dim strSQL As New StringBuilder
        Try
            With rowBatchLine
                ' Val reads the leading number of the text, so a DBNull (which becomes an empty
                ' string) or a non-numeric value gives 0 and skips the row.
                If Val(.Item("QtyPicked").ToString) > 0 Then
                    ' The arguments are positional: slip, quantity, bin, product, UOM, serial
                    ' batch, grade, use-by date, manufacture date, destination, stock bin and
                    ' user. Their order here must match the stored procedure's parameter list.
                    strSQL.Append("EXEC dbo.PickCustOrderBulkSlipkMoveStock " & .Item("BulkPickSlipID") & ", " & .Item("QtyPicked") & ", " & .Item("BinLocationID"))
                    strSQL.Append(", " & .Item("ProductID") & ", " & .Item("ProductUOMID") & ", " & typConnection.dbcConnector.Str2SQL(.Item("SerialBatch").ToString))
                    strSQL.Append(", " & .Item("GradeID"))
                    ' Missing dates are sent as a NULL literal, while present ones are formatted
                    ' by Date2SQL. The same rule applies to MfgDate below.
                    If IsDBNull(.Item("UseByDate")) = True Then
                        strSQL.Append(", NULL ")
                    Else
                        strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(.Item("UseByDate"))))
                    End If
                    If IsDBNull(.Item("MfgDate")) = True Then
                        strSQL.Append(", NULL ")
                    Else
                        strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(.Item("MfgDate"))))
                    End If
                    strSQL.Append(", " & .Item("DestinationID") & ", " & .Item("StockBinLocationID") & ", " & typServerQueue.UserID)
                End If
            End With
        Catch ex As Exception
            ' After an exception the error is logged and any partial statement appended so far is
            ' still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vb.MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    'Get the customer order lines for the passed order ID
    ''' <summary>
    ''' Get the customer order lines for the passed order ID
    ''' </summary>
    ''' <param name="lBulkPickSlipID"></param>
    ''' <param name="dtsBulkSlipDets"></param>
    ''' <param name="dtsCustOrderLines"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetCustomerOrderBulkSlipDetails(ByVal lBulkPickSlipID As Long, ByRef dtsBulkSlipDets As DataSet, ByRef dtsCustOrderLines As DataSet, ByVal typConnection As IConnectionVars) As Boolean
        ' Fills both ByRef datasets: first the staged pick header rows joined to their slip, then
        ' the staged batch lines. It returns True only when both queries return rows.
        Try
            Dim strSQL As New StringBuilder
            strSQL.AppendLine("SELECT ServerCustomerOrderBulkPick.*")
            strSQL.AppendLine(", CustomerOrderBulkSlip.PrincipalID, CustomerOrderBulkSlip.WarehouseID, CustomerOrderBulkSlip.StatusID, CustomerOrderBulkSlip.AssignedToID ")
            strSQL.AppendLine(", CustomerOrderBulkSlip.SlipNumber")
            strSQL.AppendLine("FROM ServerCustomerOrderBulkPick ")
            strSQL.AppendLine("INNER JOIN CustomerOrderBulkSlip ON CustomerOrderBulkSlip.ID = ServerCustomerOrderBulkPick.BulkPickSlipID")
            strSQL.AppendLine("WHERE ServerCustomerOrderBulkPick.BulkPickSlipID = " & lBulkPickSlipID)
            dtsBulkSlipDets = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            strSQL.Clear()
            ' DatasetIsEmpty is three-valued: True means no rows, Error means the query failed,
            ' and any other result falls through as data found.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBulkSlipDets)
                Case TrueFalseErrorType.True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception("Unable to find header pick information for Order ID " & lBulkPickSlipID), vb.MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vb.MsgBoxStyle.Critical)
                    Return False
            End Select
            ' The batch lines are read only after the header check passes, so dtsCustOrderLines is
            ' left untouched when the header is missing.
            strSQL.AppendLine("SELECT * FROM ServerCustomerOrderBulkPickBatches WHERE BulkPickSlipID = " & lBulkPickSlipID)
            dtsCustOrderLines = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            strSQL.Clear()
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCustOrderLines)
                Case TrueFalseErrorType.True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception("No pick lines found when picking bulk pick ID " & lBulkPickSlipID), vb.MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vb.MsgBoxStyle.Critical)
                    Return False
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vb.MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Completes a queued label verification for a bulk slip, or for a whole manifest when the slip
    ''' ID is 0. It returns False to leave the work for a later pass and True once the verification
    ''' is committed or needs no action.
    ''' </summary>
    Private Shared Function ProcessLabelVerification(typServerQueue As cls_ServerQueue, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim strSQL As New StringBuilder
            Dim bolSuccessfulThroughout As Boolean
            Dim strApplicationVersion As String = typConnection.chlHandler._sApplicationVersion
            ' An ID of 0 on the returned object means no ServerLabelVerification row exists for
            ' the queue item's ReferenceID.
            Dim typSerVeLbl As cls_ServerLabelVerification = clsServerLabelVerification.GetServerLabelVerification(typServerQueue.ReferenceID, typConnection)
            If typSerVeLbl.ID = 0 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception("Label Verification not found "), MsgBoxStyle.Critical)
                Return False
            End If
            Dim lngBulkSlipID As Long = typSerVeLbl.BulkSlipID
            Dim lngManifestID As Long = typSerVeLbl.ManifestID

            'Check that all physical documents have been processed by the server queue for this bulk slip
            'If something is still being processed for this slip, return false to come back again later
            If IsDocumentInQueue(eServerQueueReferenceType.CustomerOrderBulkPick, lngBulkSlipID, typConnection) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(String.Format("Customer Order Bulk Pick has not completed processing for BulkPickSlipID - {0}", lngBulkSlipID)), MsgBoxStyle.Critical)
                Return False
            End If
            ' A slip with status 3 returns True without writing anything, so the
            ' ServerLabelVerification row is not deleted on this path.
            If clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lngBulkSlipID, typConnection).StatusID = 3 Then
                'If all orders are a part ship, the Bulk slip is closed.
                'Incorrect labels cannot be recovered nor can it be verified.
                Return True
            End If
            ' The transaction opens before the batch is built. Returning here when
            ' BeginTransaction fails leaves nothing to roll back.
            bolSuccessfulThroughout = typConnection.dbcConnector.BeginTransaction
            If bolSuccessfulThroughout = False Then
                Return False
            End If
            ' A positive slip ID marks that slip, then the manifest only if it is now fully
            ' verified. Without a slip, the manifest is marked directly.
            If lngBulkSlipID > 0 Then
                strSQL.AppendLine(" UPDATE CustomerOrderBulkSlip ")
                strSQL.AppendLine(" SET LabelsVerifiedFlag = " & CInt(YesNoType.Yes))
                strSQL.AppendLine(" , ShortLabelVerifyFlag = " & typSerVeLbl.ShortLabelVerifyFlag)
                strSQL.AppendLine(" , LabelsVerifiedByUserID = " & CStr(typServerQueue.UserID))
                strSQL.AppendLine(" , LabelsVerifiedDateTime = " & typConnection.dbcConnector.Date2SQL(typServerQueue.LogWhen))
                strSQL.AppendLine(" WHERE ID = " & lngBulkSlipID)

                ' This runs in the same batch after the slip update, so the current slip already
                ' counts as verified. Example: a manifest has slips A and B; verifying A leaves B
                ' at No, so the manifest is unchanged; verifying B later finds no unverified slip
                ' and sets the manifest flag.
                strSQL.AppendLine(" IF Not EXISTS(SELECT ID FROM CustomerOrderBulkSlip WHERE ManifestID = " & lngManifestID & " And LabelsVerifiedFlag = " & CInt(YesNoType.No) & ") ")
                strSQL.AppendLine("    UPDATE TMS_Manifest SET LabelsVerifiedFlag = " & CInt(YesNoType.Yes) & " WHERE ID = " & lngManifestID)
            Else
                ' With no bulk slip, the verification covers the whole manifest, so its flag is
                ' set unconditionally.
                strSQL.AppendLine(" UPDATE TMS_Manifest SET LabelsVerifiedFlag = " & CInt(YesNoType.Yes) & " WHERE ID = " & lngManifestID)
            End If

            'Despatching the orders.
            strSQL.AppendLine(" DECLARE Csr Cursor LOCAL FOR ")
            ' The cursor lists each customer order on the manifest, limited to this slip's orders
            ' when a slip ID is given.
            strSQL.AppendLine(" SELECT ")
            strSQL.AppendLine("     CustomerOrder.ID AS CustomerOrderID ")
            strSQL.AppendLine("   , CustomerOrder.CustomerID ")
            strSQL.AppendLine(" FROM TMS_ManifestLine ")
            strSQL.AppendLine(" INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID ")
            strSQL.AppendLine(" INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID ")
            strSQL.AppendLine(" INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID ")
            ' LEFT JOINs resolve the order through the item line's order line when there is one,
            ' and otherwise fall back to the consignment's CustomerOrderID.
            strSQL.AppendLine(" LEFT JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID ")
            strSQL.AppendLine(" LEFT JOIN CustomerOrder ON (CustomerOrderLine.ID Is Not NULL And CustomerOrder.ID = CustomerOrderLine.CustomerOrderID) ")
            strSQL.AppendLine(" Or (CustomerOrderLine.ID Is NULL And CustomerOrder.ID = TMS_Consignment.CustomerOrderID) ")
            strSQL.AppendLine(" WHERE TMS_ManifestLine.ManifestID = " & lngManifestID)
            ' Consignments with no customer order are excluded, so the cursor never yields an
            ' order ID of 0.
            strSQL.AppendLine(" And TMS_Consignment.CustomerOrderID > 0 ") '1849
            If lngBulkSlipID > 0 Then
                strSQL.AppendLine(" And CustomerOrder.BulkPickSlipID = " & lngBulkSlipID)
            End If
            ' Grouping collapses many item lines for one order into a single cursor row, so each
            ' order is despatched or printed once.
            strSQL.AppendLine(" GROUP BY CustomerOrder.ID, CustomerOrder.CustomerID ")
            ' Orders are processed from the highest manifest position down, using each order's
            ' lowest OrderPosition.
            strSQL.AppendLine(" ORDER BY MIN(TMS_ManifestLine.OrderPosition) DESC ")
            strSQL.AppendLine(" DECLARE @CustomerOrderID AS Bigint ")
            strSQL.AppendLine(" DECLARE @CustomerID AS Bigint ")
            strSQL.AppendLine(" DECLARE @DocumentCopies AS Int ")
            strSQL.AppendLine(" OPEN Csr ")
            strSQL.AppendLine(" FETCH NEXT FROM Csr INTO @CustomerOrderID, @CustomerID ")
            strSQL.AppendLine(" WHILE @@FETCH_STATUS = 0 ")
            strSQL.AppendLine(" BEGIN ")

            ' The client preferences are read while the SQL is built and decide which statements
            ' go into the loop body. With both preferences off, the cursor only fetches and does
            ' nothing per order.
            If clsClientPreferences.GetClientPrefDefaultID("DESPATCH_ORDERS_VERIFICATION", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' DespatchCustOrder receives the order, the queued user and the fixed arguments 1
                ' and 0.
                strSQL.AppendLine("        EXEC dbo.DespatchCustOrder @CustomerOrderID , " & typServerQueue.UserID & ", 1, 0 ")
            End If

            If clsClientPreferences.GetClientPrefDefaultID("PDA_PRINT_THIRD_PARTY_INVOICES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' If the customer has no Debtor row, a T-SQL SELECT assignment leaves
                ' @DocumentCopies at its previous value. On the first order that value is NULL.
                strSQL.AppendLine("        SELECT @DocumentCopies = DocumentCopies FROM Debtor WHERE ID = @CustomerID ")
                strSQL.AppendLine("        INSERT INTO PrintRequest(DocumentID, DocumentType, RequestDate, UserID, PrinterAreaID, Copies, LastUpdated) ")
                strSQL.AppendLine("          VALUES(@CustomerOrderID, 10, GetDate(), " & typServerQueue.UserID & ", " & typServerQueue.PrinterAreaID & ", @DocumentCopies, GetDate() )")
            End If

            ' The fetch at the end of the body advances the cursor. @@FETCH_STATUS becomes nonzero
            ' after the last row and ends the loop.
            strSQL.AppendLine("        FETCH NEXT FROM Csr INTO @CustomerOrderID, @CustomerID ")
            strSQL.AppendLine(" END ")
            strSQL.AppendLine(" CLOSE Csr ")
            strSQL.AppendLine(" DEALLOCATE Csr ")

            ' The flag updates and the despatch loop run as one batch inside the open transaction.
            ' The commit is attempted only when the batch succeeds.
            bolSuccessfulThroughout = typConnection.dbcConnector.ExecSQL(strSQL.ToString)
            If bolSuccessfulThroughout = True Then
                bolSuccessfulThroughout = typConnection.dbcConnector.CommitTransaction
            End If

            'Audit the Completion of every Order in the Bulk slip.
            strSQL.Clear()
            ' Auditing runs after the commit, outside the transaction. A failed audit insert is
            ' only logged and does not change the method's return value.
            If bolSuccessfulThroughout Then
                strSQL.AppendLine(" INSERT INTO AuditLog (UserID, AuditTime, SourceEnum, ActionEnum, SourceIPAddress, SourcePCName, ReferenceCode, LangID, VersionNumber, Description) ")
                ' DISTINCT reduces an order with several verified item lines to one audit row,
                ' because every selected column is the same for that order.
                strSQL.AppendLine(" SELECT DISTINCT ")
                strSQL.AppendLine(CStr(typServerQueue.UserID) & ", " & typConnection.dbcConnector.Date2SQL(typServerQueue.LogWhen))
                strSQL.AppendLine(" , " & CStr(ENumAuditLog_SourceName.Customer_Order) & ", " & CStr(EnumAuditLog_Action.Verified))
                strSQL.AppendLine(" , " & typConnection.dbcConnector.Str2SQL(clsCommonFunctions.GetLocalIPAddress(typConnection, clsCommonFunctions.enumIPAddressType.SysPrefDefault)))
                strSQL.AppendLine(" , " & typConnection.dbcConnector.Str2SQL(System.Environment.MachineName.ToString()))
                strSQL.AppendLine(" , [CustomerOrder].[ID] ")
                strSQL.AppendLine(" , " & typConnection.chlHandler.Language.CurrentLanguageID)
                strSQL.AppendLine(" , " & typConnection.dbcConnector.Str2SQL(strApplicationVersion))
                ' The description is the order number and back-order number joined by a hyphen.
                strSQL.AppendLine(" , [CustomerOrder].[OrderNo] + '-' + [CustomerOrder].[BackOrderNo]")
                strSQL.AppendLine(" FROM ")
                strSQL.AppendLine("   TMS_ManifestLine ")
                strSQL.AppendLine(" INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID ")
                strSQL.AppendLine(" INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID ")
                strSQL.AppendLine(" INNER JOIN CustomerOrder ON CustomerOrderLine.CustomerOrderID = CustomerOrder.ID ")
                strSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " & lngBulkSlipID & " ")
                ' Only orders on this slip with at least one label-verified item line get an
                ' order-level audit row.
                strSQL.AppendLine(" AND TMS_CNItemLine.LabelVerified = " & CInt(YesNoType.Yes) & " ")
                If typConnection.dbcConnector.ExecSQL(strSQL.ToString) = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vb.MsgBoxStyle.Critical)
                End If
                ' The slip is read again after the commit to get its SlipNumber for the slip-level
                ' audit entry.
                Dim typBulkSlip As cls_CustomerOrderBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lngBulkSlipID, typConnection)
                typConnection.chlHandler.UserID = typServerQueue.UserID
                clsAuditLog.AuditLog(ENumAuditLog_SourceName.Customer_Order_Bulk_Slip, EnumAuditLog_Action.Verified, CStr(lngBulkSlipID), "Slip No: " + typBulkSlip.SlipNumber, typConnection, False)
            End If

            ' The queue's ServerLabelVerification row is deleted after the commit and outside the
            ' transaction, and the result of the delete is not checked.
            If bolSuccessfulThroughout = True Then
                ' The ServerLabelVerification row is deleted only when the despatch batch was
                ' committed. On failure it stays in place.
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerLabelVerification WHERE ID = " & typServerQueue.ReferenceID)
            End If
            ' This covers both a failed batch and a failed commit. The rollback is followed by
            ' logging the connector's last error.
            If bolSuccessfulThroughout = False Then
                typConnection.dbcConnector.RollbackTransaction
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vb.MsgBoxStyle.Critical)
            End If
            Return bolSuccessfulThroughout
        Catch ex As Exception
            ' Any exception rolls back whatever part of the transaction is still open before it is
            ' logged.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vb.MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Re-saves every customer order flagged NeedsReAllocationFlag so its stock allocations are
    ''' recomputed. New consignments created while saving are appended to lstRePriceList as
    ''' Consignment queue entries for the caller.
    ''' </summary>
    Public Shared Function ProcessReAllocateReservations(typServerQueue As cls_ServerQueue, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, lstRePriceList As List(Of cls_ServerQueue), typRePriceConsignment As IRepriceConsignment) As Boolean

        Try
            Dim strSQLCode As String = ""
            Dim bolReturnValue As Boolean

            ' Only flagged orders are read. Each one is fully reloaded inside the loop.
            strSQLCode = "SELECT ID, OperationalStatusID, LastUpdated FROM CustomerOrder WHERE NeedsReAllocationFlag = 1"
            Dim dtsCustomerOrders As DataSet = typConnection.dbcConnector.GetDataSet(strSQLCode)
            Dim datCustomerOrderLines As DataSet   'Dataset containing the lines for the CustomerOrder
            Dim datCustomerOrderBatchLines As DataSet     'DataSet containing the Batch Lines on the Dataset. 
            Dim lngCustomerOrderID As Long
            Dim enmReturnParamID As Long

            ' When no orders are flagged, the method returns True at once.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCustomerOrders)
                Case TrueFalseErrorType.True
                    Return True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vb.MsgBoxStyle.Critical)
                    Return False
            End Select
            ' The lock type ID for customer orders is looked up once and reused for the lock check
            ' on every order.
            enmReturnParamID = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.CustomerOrder, ReturnTypes.NumField1, False)

            'Loop through the List of CustomerOrders returned by the query
            For Each Row As DataRow In dtsCustomerOrders.Tables(0).Rows
                ' The order is reloaded and its flag checked again because it may have been
                ' cleared since the first query. Orders that are unflagged or locked are skipped,
                ' and locked ones keep their flag for a later run.
                lngCustomerOrderID = CLng(Row("ID"))

                'Check if the record is locked.
                Dim typCustomerOder As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(lngCustomerOrderID, typConnection, False)
                'Analyse if the Query was locked or not
                If typCustomerOder.NeedsReAllocationFlag = YesNoType.No Then Continue For
                If clsRecordLock.CheckLock(enmReturnParamID, lngCustomerOrderID, False, typConnection, "", "", 0) = TrueFalseErrorType.True Then Continue For

                ' The lines and batch details are loaded and bound to the order. A failure here
                ' ends the whole run, leaving later orders flagged while earlier ones are already
                ' saved.
                datCustomerOrderLines = clsCustomerOrderLine.GetCustomerLines(typCustomerOder, typConnection, False)
                datCustomerOrderBatchLines = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOder, typConnection)
                If clsCustomerOrderLine.PopulateOrderLines(typCustomerOder, datCustomerOrderLines, datCustomerOrderBatchLines, typConnection) = False Then
                    Return False
                End If
                ' Allocations and status are recalculated on the in-memory order before it is
                ' saved.
                clsCustomerOrder.PopulateAllocationsAndStatus(typCustomerOder, typConnection)

                ' Populate the datset with qty allocated 
                For Each row1 As DataRow In datCustomerOrderLines.Tables(0).Rows
                   ' Each dataset row is matched to its order line by ID so that the recomputed
                   ' SOHQtyAllocated is copied into the dataset.
                   Dim OrderLine = typCustomerOder.CustomerOrderLines.Find(Function(e) e.ID = row1("ID"))
                   row1("SOHQtyAllocated") = OrderLine.SOHQtyAllocated
                Next

                ' The flag is cleared on the object before the update, so the save writes it back
                ' as No.
                typCustomerOder.NeedsReAllocationFlag = YesNoType.No

                ' UpdateCustomerOrder saves the order with typRePriceConsignment passed through.
                ' All other options are off and the string argument is empty.
                bolReturnValue = clsCustomerOrder.UpdateCustomerOrder(typCustomerOder, False, False, typConnection, typRePriceConsignment, False, False, False, "")

                ' A saved order that produced a consignment with a positive ID adds a Consignment
                ' queue entry to the caller's list. The entry is only listed here, not saved.
                If bolReturnValue = True AndAlso (typCustomerOder._NewConsignment IsNot Nothing AndAlso typCustomerOder._NewConsignment.ID > 0) Then
                    Dim typNewServQueue As New cls_ServerQueue
                    typNewServQueue.ReferenceTypeEnum = eServerQueueReferenceType.Consignment
                    typNewServQueue.ReferenceID = typCustomerOder._NewConsignment.ID
                    lstRePriceList.Add(typNewServQueue)
                End If

                ' The loop stops at the first failed save and returns False, leaving any remaining
                ' orders still flagged.
                If bolReturnValue = False Then
                    Return False
                End If

            Next

            Return bolReturnValue

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vb.MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' If transaction failed, return the error and not the dataset.
    ''' </summary>
    ''' <param name="dtsPurchaseOrder"></param>
    ''' <param name="lPurchaseOrderID"></param>
    ''' <param name="bIsPartReceived"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SaveNewPurchaseOrderLines(dtsPurchaseOrder As DataSet, lPurchaseOrderID As Long, bIsPartReceived As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        ' This starts True and turns False when the bin line query reports an error, which blocks
        ' the save further down.
        Dim bolSuccess As Boolean = True

        Try
            ' PurchaseOrderLineID <= 0 selects staged bin lines that are not yet linked to a
            ' purchase order line.
            Dim strSQL As String = "SELECT * FROM ServerPurchaseOrderBinLine WHERE PurchaseOrderID = " & lPurchaseOrderID.ToString & " AND PurchaseOrderLineID <= 0 "
            Dim dtsBinLineData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' When the passed ID finds nothing, the query is retried with the PurchaseOrderID from
            ' the first row of dtsPurchaseOrder.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsBinLineData) = TrueFalseErrorType.True Then
                strSQL = "SELECT * FROM ServerPurchaseOrderBinLine WHERE PurchaseOrderID = " & dtsPurchaseOrder.Tables(0).Rows(0).Item("PurchaseOrderID").ToString & " AND PurchaseOrderLineID <= 0 "
                dtsBinLineData = typConnection.dbcConnector.GetDataSet(strSQL)
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsBinLineData) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vb.MsgBoxStyle.Critical)
                bolSuccess = False
            End If
            If dtsBinLineData.Tables(0).Rows.Count > 0 Then
                Dim sbdData As New Text.StringBuilder


                For Each objRow As DataRow In dtsBinLineData.Tables(0).Rows
                    ' Rows with a received quantity of 0 produce no EXEC.
                    If Val(objRow.Item("QtyReceived")) <> 0 Then

                        ' The 0 after the order ID sends no existing line ID to
                        ' SavePurchaseOrderBinLine. The arguments that follow must match the
                        ' procedure's parameter order.
                        sbdData.Append(" EXEC dbo.SavePurchaseOrderBinLine " & lPurchaseOrderID & ", 0 ")

                        sbdData.Append(", " & objRow.Item("ProductID"))
                        sbdData.Append(", " & typConnection.dbcConnector.Str2SQL(objRow.Item("SerialBatch").ToString))
                        sbdData.Append(", " & objRow.Item("QtyReceived"))
                        sbdData.Append(", " & objRow.Item("UOMID"))
                        sbdData.Append(", " & objRow.Item("GradeID"))
                        If Not IsDBNull(objRow.Item("UseByDate")) Then
                            sbdData.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(objRow.Item("UseByDate"))))
                        Else
                            sbdData.Append(", NULL")
                        End If
                        sbdData.Append(", " & objRow.Item("BinLocationID"))
                        sbdData.Append(", 0 ")

                        ' The part-received Boolean is converted to its YesNo value and sent as an
                        ' integer.
                        sbdData.Append(", " & CStr(CInt(clsCommonFunctions.BooleanToYesNo(bIsPartReceived, typConnection))))
                    End If
                Next
                If bolSuccess = True Then
                    ' All collected EXEC statements are sent in a single ExecTransaction call,
                    ' whose result becomes the return value.
                    bolSuccess = typConnection.dbcConnector.ExecTransaction(sbdData.ToString)
                    sbdData.Clear()
                End If
            End If

            'If Transaction Fails, Return the error and not the DataSet.
            Return bolSuccess

        Catch ex As Exception
            ' Any exception is logged and the method returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vb.MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

End Class
