' Reverses the picking or despatch of a customer order and returns it to a pickable physical
' status, with all database changes made in one transaction. ReverseCustomerOrder loads the order
' and asks IsOrderValidToReverse whether the reversal is allowed, showing the user a message for
' the first check that fails. It then picks a target status from the order's current physical
' status and runs a chain of SQL updates and helper calls, each gated on bResult so that the first
' failure skips everything after it. CheckAvailStock runs last and may move the order to Standby
' if stock is short. The method owns the transaction unless the caller passes bWithinTxn, in which
' case the caller commits or rolls back.
Imports CommonLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Reverses the picking of a Customer Order.
    ''' The customer order is left in a pickable state.
    ''' </summary>
    ''' <param name="lCustomerOrderID"></param>
    ''' <param name="lFinancialStatusID"></param>
    ''' <param name="lBinLocationID"></param>
    ''' <param name="bRemoveAfterDespPackages"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bWithinTxn"></param>
    ''' <param name="bFromPalletloadReverse"></param>
    ''' <param name="bIsAssignedToSecurity"></param>
    ''' <param name="lUserID"></param>
    ''' <param name="bRequiresRelease"></param>
    ''' <param name="bClearCustomerOrderShippingDetails"></param>
    ''' <param name="bCancelConsignment"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' PostPalletload to pallet - can ensure pieces are back in pickbin by using bRemovefterDepackages.
    ''' Call To RemoveAfterDepack - can ensure pieces are not removed from pickbin there by using bRemovefterDepackages.
    ''' </remarks>
    Public Shared Function ReverseCustomerOrder(ByVal lCustomerOrderID As Long, ByVal lFinancialStatusID As Long, ByVal lBinLocationID As Long, ByVal bRemoveAfterDespPackages As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bFromPalletloadReverse As Boolean = False, Optional ByVal bIsAssignedToSecurity As Boolean = False, Optional ByVal lUserID As Long = 0, Optional ByVal bRequiresRelease As Boolean = False, Optional ByVal bClearCustomerOrderShippingDetails As Boolean = True, Optional bCancelConsignment As Boolean = False, Optional ByVal bClearBulkSlipID As Boolean = True) As Boolean
        ' Starts as False and is the value returned. Every step after the first UPDATE is gated on
        ' it, so once one step fails the rest are skipped and, when this method owns the
        ' transaction, everything is rolled back.
        Dim bResult As Boolean
        Try

            Dim strSQL As String = ""
            Dim bAvailStock As Boolean
            Dim bShortStockFlag As Boolean
            Dim bClearLabelVerified As Boolean

            ' The order is loaded once, before any update. Its fields (OperationalStatusID,
            ' WasPicked, ConsignmentID, DispatchBinID) are read throughout the method, so every
            ' later decision uses the state the order had before the reversal, even after the
            ' UPDATE below changes the row.
            Dim typCustomerOrder As cls_CustomerOrder = GetCustomerOrder(lCustomerOrderID, typConnection, True)
            ' Validation runs before any transaction is opened. A refusal therefore returns False
            ' with nothing to roll back, and the validator has already shown the user why.
            If IsOrderValidToReverse(typCustomerOrder, lFinancialStatusID, typConnection) = False Then Return False

            ' When bWithinTxn is True, the caller has opened the transaction and owns it. This
            ' method then never begins, commits or rolls back, and reports only through its return
            ' value.
            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction() = False Then Return False
            End If
            Dim dtsMain As DataSet
            Dim bWasInTransit As Boolean = False
            Dim lNewStatusID As Long
            ' The target status depends on the current status. An in-transit or partially
            ' manifested order that was picked goes back to Picked_Released_Outstanding; if it was
            ' not picked, it goes to PartialPicked. Picked_Released_Outstanding goes to
            ' PartialPicked. Any other status goes to Standby if a line has its short-stock flag
            ' set, or to Unpicked otherwise.
            Dim eOrderPhysicalStatus As eCustOrdPhysicalStatus = clsCustomerOrderPhysicalStatusVariables.GetEnumValue(typCustomerOrder.OperationalStatusID, typConnection)
            Select Case eOrderPhysicalStatus
                Case eCustOrdPhysicalStatus.Partial_Intransit, eCustOrdPhysicalStatus.Partial_Manifested, eCustOrdPhysicalStatus.InTransit
                    ' Remembered so that a transfer order reversed out of transit also has its
                    ' transfer stock order cancelled after the main UPDATE.
                    bWasInTransit = True
                    If typCustomerOrder.WasPicked = YesNoType.Yes Then
                        lNewStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked_Released_Outstanding, typConnection)
                    Else
                        lNewStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.PartialPicked, typConnection)
                    End If
                Case eCustOrdPhysicalStatus.Picked_Released_Outstanding
                    lNewStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.PartialPicked, typConnection)
                    bClearLabelVerified = True
                Case Else
                    ' The loop stops at the first line with ShortStockFlag set, because one short
                    ' line is enough to send the whole order to Standby.
                    For Each typLine In typCustomerOrder.CustomerOrderLines
                        If typLine.ShortStockFlag = YesNoType.Yes Then
                            bShortStockFlag = True
                            Exit For
                        End If
                    Next
                    If bShortStockFlag Then
                        lNewStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Standby, typConnection)
                    Else
                        lNewStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Unpicked, typConnection)
                    End If
                    ' LabelVerified on the consignment item lines is cleared for this branch and
                    ' the Picked_Released_Outstanding branch, but not for the in-transit statuses.
                    bClearLabelVerified = True
            End Select

            ' This single UPDATE clears the despatch date, the print flags and the release flag,
            ' and sets the new status. The numeric values are concatenated straight into the SQL
            ' text.
            strSQL = " UPDATE CustomerOrder "
            strSQL = strSQL & " SET OperationalStatusID = " & lNewStatusID
            strSQL = strSQL & ", DespatchDate = NULL "
            strSQL = strSQL & ", OrderPrinted = " & 0
            strSQL = strSQL & ", DespatchDockedPrinted = " & 0
            ' The assignment is kept only when the order is assigned to security or needs release,
            ' and then lUserID is written. Because lUserID defaults to 0, setting either flag
            ' without passing a user still writes 0.
            If bIsAssignedToSecurity = False And bRequiresRelease = False Then
                strSQL = strSQL & ", AssignedToID = 0 "
            Else
                strSQL = strSQL & ", AssignedToID = " & lUserID
            End If
            'Should really be cleared by Dispatching as it is only assigned to the slip until it is dispatched
            If bClearBulkSlipID Then
                strSQL = strSQL & ", BulkPickSlipID = 0 "
            End If
            strSQL = strSQL & ", ReleaseForPicking = 0 "
            strSQL = strSQL & ", LastUpdated = GetDate() "
            ' WasPicked is cleared unless the target is Picked_Released_Outstanding. That target
            ' is only chosen when WasPicked is Yes, so keeping the flag leaves such an order still
            ' recorded as picked.
            If typCustomerOrder.WasPicked = LANTAVIA.Enums.YesNoType.Yes And lNewStatusID <> clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked_Released_Outstanding, typConnection) Then
                strSQL = strSQL & " , WasPicked = " & 0
            End If
            strSQL = strSQL & " WHERE ID = " & lCustomerOrderID

            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bResult Then
                ' A transfer order that was in transit has its transfer stock order cancelled.
                ' IsOrderValidToReverse has already required that stock order to be unassigned and
                ' in AUTO_CREATED or PENDING status.
                If bWasInTransit AndAlso typCustomerOrder.IsTransfer = LANTAVIA.Enums.YesNoType.Yes Then
                    'Cancel Stock Order
                    bResult = clsStockOrder.CancelStockOrder(typCustomerOrder.TransferStockOrderID, typConnection, True, False, False)
                End If
            End If

            ' Looks for any line not yet fully shipped. A non-empty result sets bAvailStock, so
            ' CheckAvailStock runs near the end. If every line has QtyShipped equal to or above
            ' QtyOrdered, the stock check is skipped.
            strSQL = "SELECT TOP 1 ID FROM CustomerOrderLine WHERE CustomerOrderID = " & lCustomerOrderID & " AND QtyShipped < QtyOrdered "
            dtsMain = typConnection.dbcConnector.GetDataSet(strSQL)
            ' DatasetIsEmpty returns three states. Error logs the problem and sets bResult to
            ' False so later gated steps are skipped. True (no rows) leaves bAvailStock False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsMain)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    bResult = False
                Case TrueFalseErrorType.False
                    bAvailStock = True
            End Select

            ' The lines are read once, before the line and batch quantity updates further down.
            ' The same DataSet is handed to CreateCancellingTransactions and to CheckAvailStock,
            ' so both work from the values as they stand at this point.
            Dim dtsLines As DataSet = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLines)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
            End Select

            ' This switches on the order's original status from the snapshot, not on lNewStatusID,
            ' to decide how stock commitments are undone.
            Select Case clsCustomerOrderPhysicalStatusVariables.GetEnumValue(typCustomerOrder.OperationalStatusID, typConnection)
                Case eCustOrdPhysicalStatus.Partial_Intransit, eCustOrdPhysicalStatus.Partial_Manifested, eCustOrdPhysicalStatus.InTransit
                    'Removes Commitmment
                    If bResult Then
                        ' In-transit orders get cancelling transactions only, with the third
                        ' argument False. RollbackCommitments is not called on this path.
                        bResult = CreateCancellingTransactions(typCustomerOrder, dtsLines, False, typConnection, lNewStatusID)
                    End If
                    ' The audit entry is written whatever the value of bResult.
                    clsAuditLog.AuditLog(ENumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.Reverse_In_Transit, typCustomerOrder.ID, "Order No: " & typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typConnection, True)
                Case eCustOrdPhysicalStatus.Picked_Released_Outstanding
                    'The Commitment does not need to be recreated, as this happens on release for the original Picking. Reverting should put this stock back into warehouse
                    'Changed again on 10/10/2008 on site. She wants qty cancelled - Illustration of Reverse
                    If bResult Then
                        ' For Picked_Released_Outstanding, commitments are first rolled back with
                        ' the second argument True and the order's dispatch bin. Cancelling
                        ' transactions are then created with the third argument True, and only if
                        ' the rollback succeeded.
                        bResult = clsCustomerOrderLine.RollbackCommitments(lCustomerOrderID, True, typCustomerOrder.DispatchBinID, typConnection, True, False, False, typCustomerOrder._OrigOperationalStatusID)
                    End If
                    If bResult Then
                        bResult = CreateCancellingTransactions(typCustomerOrder, dtsLines, True, typConnection, lNewStatusID)
                    End If
                    clsAuditLog.AuditLog(ENumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.Reverse_Despatch_To_Office, typCustomerOrder.ID, "Order No: " & typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typConnection, True)
                Case Else
                    If bResult Then
                        ' Every other status only rolls back commitments, with the second argument
                        ' False, and creates no cancelling transactions.
                        bResult = clsCustomerOrderLine.RollbackCommitments(lCustomerOrderID, False, typCustomerOrder.DispatchBinID, typConnection, True, False, False, typCustomerOrder._OrigOperationalStatusID)
                    End If
                    clsAuditLog.AuditLog(ENumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.Reverse_Despatch_To_Office, typCustomerOrder.ID, "Order No: " & typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typConnection, True)
            End Select

            If bResult AndAlso lNewStatusID <> clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked_Released_Outstanding, typConnection) Then
                ' Batch entries are removed for every target except Picked_Released_Outstanding,
                ' so an order returned to that status keeps its picked batch data.
                bResult = RemoveProductBatchEntries(typCustomerOrder, typConnection)
            End If

            If bResult Then
                ' See the remarks above: bRemoveAfterDespPackages and bFromPalletloadReverse
                ' decide whether pieces go back into the pick bin given by lBinLocationID.
                bResult = UpdateCustomerOrderPackages(typCustomerOrder, lBinLocationID, bRemoveAfterDespPackages, bFromPalletloadReverse, typConnection)
            End If

            'No shipped stock, then clear all picked data
            If bResult And lNewStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Unpicked, typConnection) Then
                ' Only for the Unpicked target, three statements are sent in one batch, separated
                ' by newlines. They zero the shipped and picked details, delete batch detail rows
                ' that carry no real batch, and reset the line quantities.
                strSQL = " UPDATE CustomerOrderBatchDetail SET QtyShipped = 0, SOHQtyShipped = 0, ProdWHBatchBinID = 0, PackageID = 0 "
                strSQL = strSQL & " WHERE CustomerOrderID = " & lCustomerOrderID & vbNewLine

                'Remove batch lines
                'not to remove lines without batches
                strSQL = strSQL & " DELETE CustomerOrderBatchDetail FROM CustomerOrderBatchDetail "
                ' Because this is a LEFT JOIN, a detail row whose SerialBatchID matches no
                ' WMS_ProdWHBatch row gets NULLs for every batch column. The ISNULL and IS NULL
                ' tests below all pass for it, so that row is deleted too.
                strSQL = strSQL & " LEFT JOIN WMS_ProdWHBatch ON WMS_ProdWHBatch.ID = CustomerOrderBatchDetail.SerialBatchID "
                ' A row is deleted if it has no grade and no serial batch, if it has a zero
                ' ordered quantity, or if its linked batch has an empty serial, no grade and no
                ' manufacture or use-by date.
                strSQL = strSQL & " WHERE ((CustomerOrderBatchDetail.GradeID = 0 and CustomerOrderBatchDetail.SerialBatchID = 0) OR QtyOrdered = 0 "
                strSQL = strSQL & " OR (ISNULL(WMS_ProdWHBatch.Serial_Batch,'') = '' AND ISNULL(WMS_ProdWHBatch.GradeID,0) = 0 AND WMS_ProdWHBatch.MfgDate IS NULL AND WMS_ProdWHBatch.UseByDate IS NULL)) "
                strSQL = strSQL & " AND CustomerOrderID = " & lCustomerOrderID & vbNewLine

                ' SOHQuantity is recomputed from the UOM conversion. For example, 3 ordered in a
                ' UOM with ConversionQty 12 gives 36. Lines whose ProductUOMID has no ProdAltUOM
                ' row are left unchanged because of the INNER JOIN.
                strSQL = strSQL & " UPDATE CustomerOrderLine SET QtyShipped = 0, SOHQuantity = QtyOrdered * ProdAltUOM.ConversionQty , BackOrderQty = 0 "
                strSQL = strSQL & " FROM CustomerOrderLine "
                strSQL = strSQL & " INNER JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID "
                strSQL = strSQL & " WHERE CustomerOrderID = " & lCustomerOrderID & vbNewLine

                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
            ' For the PartialPicked target, only the picked quantities and the picked and scanned
            ' flags are cleared. QtyShipped, PackageID and the batch links stay as they are.
            If bResult And lNewStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.PartialPicked, typConnection) Then
                strSQL = "UPDATE CustomerOrderBatchDetail SET QtyPicked = 0, PickUOMPickedQty=0, PickedFlag = 0, ScannedFlag = 0 WHERE CustomerOrderID = " & typCustomerOrder.ID
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bResult Then
                If lNewStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked_Released_Outstanding, typConnection) Then
                    'Apply partial commitments for the newly unreleased lines
                    strSQL = clsCustomerOrderLine.GetSQL_ReApplyCommittments(typCustomerOrder.ID, typConnection, False, True, typCustomerOrder.DispatchBinID, False, lNewStatusID)
                ElseIf lNewStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.PartialPicked, typConnection) Then
                    'Dont commit - order is back to being partially picked
                    strSQL = clsCustomerOrderLine.GetSQL_ReApplyCommittments(typCustomerOrder.ID, typConnection, False, False, 0, False, lNewStatusID)
                Else
                    'Apply commitments using batch detail table
                    strSQL = clsCustomerOrderLine.GetSQL_ReApplyCommittments(typCustomerOrder.ID, typConnection, True, False, 0, False, lNewStatusID)
                End If
                ' Runs whichever of the three commitment SQL strings was built above. The Standby
                ' and Unpicked targets both take the Else branch, which works from the batch
                ' detail table.
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)

            End If

            ' On by default: removes the order's shipment detail rows and clears its subcontractor
            ' and subcontractor account links in one batch.
            If bResult And bClearCustomerOrderShippingDetails Then
                strSQL = " DELETE FROM OrderShipmentDetail "
                strSQL = strSQL & " WHERE ReferenceID = " & typCustomerOrder.ID
                strSQL = strSQL & " AND ReferenceTypeID = " & LANTAVIA.Enums.ReferenceType.eCustomerOrder

                strSQL = strSQL & " UPDATE CustomerOrder  "
                strSQL = strSQL & " SET SubcontractorID = 0 "
                strSQL = strSQL & " , SubcontractorChargeAccountID = 0 "
                strSQL = strSQL & " , SubcontractorCalcAccountID = 0 "
                strSQL = strSQL & " WHERE ID = " & typCustomerOrder.ID

                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bResult And bCancelConsignment Then

                ' The consignment is fetched by the order's ConsignmentID. If no row is found,
                ' including when its PhysicalStatusID equals the excluded status ID, the dataset
                ' is empty, nothing is cancelled and bResult is unchanged.
                strSQL = "SELECT ID, Consignment_Number, FinancialStatusID, " _
                       & "PhysicalStatusID " _
                       & "FROM TMS_Consignment " _
                       & "WHERE ID = " & typCustomerOrder.ConsignmentID
                strSQL = strSQL & " AND PhysicalStatusID <> " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", -1, ReturnTypes.NumField1, False)

                dtsMain = typConnection.dbcConnector.GetDataSet(strSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsMain)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.False
                        ' A consignment whose financial status is IN_ACCOUNTS, REPROCESSED or
                        ' POSTED is not cancelled. The user is warned, and bResult is set to
                        ' False, which also fails the whole reversal.
                        Select Case clsParamVar.GetEnum(typConnection, "CONSIGN_FIN_STATUS", dtsMain.Tables(0).Rows(0)("FinancialStatusID"), ReturnTypes.NumField1, False)
                            Case eConsignFinStatus.IN_ACCOUNTS, eConsignFinStatus.REPROCESSED, eConsignFinStatus.POSTED
                                'Only Cancel a Shipment thats not completed cos the stock is in and do not want to cancel it
                                Dim strConno As String = dtsMain.Tables(0).Rows(0)("Consignment_Number").ToString
                                Dim strOrder As String = typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo

                                ' Message user 
                                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_15", MsgBoxStyle.Exclamation, strConno, strOrder)
                                bResult = False
                            Case Else
                                ' Any other consignment is set to Cancelled both operationally and
                                ' financially. The links between consignment and order are then
                                ' cleared on both sides in one batch.
                                bResult = clsConsignment.UpdateConsigmmentStatus(typCustomerOrder.ConsignmentID, eConsignOperStatus.Cancelled, typConnection, eConsignFinStatus.Cancelled, True, False, Date.MinValue, -1)
                                If bResult Then
                                    strSQL = " UPDATE TMS_Consignment SET CustomerOrderID = 0 " _
                                           & " WHERE ID = " & typCustomerOrder.ConsignmentID
                                    strSQL = strSQL & " UPDATE CustomerOrder SET ConsignmentID = 0 " _
                                           & "WHERE ID = " & typCustomerOrder.ID
                                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                                End If
                        End Select
                End Select
            End If

            ' Clears LabelVerified on this consignment's item lines that belong to this order.
            ' Item lines with CustomerOrderLineID 0 get NULL from the LEFT JOIN, fail the
            ' CustomerOrderID test and keep their flag.
            If bResult And bClearLabelVerified And typCustomerOrder.ConsignmentID > 0 Then
                strSQL = " UPDATE TMS_CNItemLine SET LabelVerified = 0 "
                strSQL = strSQL & " FROM TMS_CNItemLine "
                strSQL = strSQL & " INNER JOIN TMS_ConsignmentLine ON TMS_CNItemLine.ConsignmentLineID  = TMS_ConsignmentLine.ID "
                strSQL = strSQL & " LEFT JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID AND TMS_CNItemLine.CustomerOrderLineID > 0"
                strSQL = strSQL & " WHERE TMS_ConsignmentLine.ConsignmentID = " & typCustomerOrder.ConsignmentID
                strSQL = strSQL & " AND CustomerOrderLine.CustomerOrderID = " & typCustomerOrder.ID
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bResult And bAvailStock Then
                ' This runs after the status UPDATE above and may overwrite that status with
                ' Standby when any line is short of stock.
                bResult = CheckAvailStock(typCustomerOrder, dtsLines, typConnection)
            End If

            If bWithinTxn = False Then
                ' Commits only if every step succeeded. A failed commit also falls through to the
                ' rollback.
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
                If bResult = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The error is reported only when the connector holds an exception. Refusals
                    ' shown by message have already informed the user.
                    If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Rolls back only a transaction this method opened. With bWithinTxn the caller must
            ' handle the failure.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Validates whether the Order can be reversed.
    ''' </summary>
    ''' <param name="typCustomerOrder"></param>
    ''' <param name="lStatusID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Shared Function IsOrderValidToReverse(ByVal typCustomerOrder As cls_CustomerOrder, ByVal lStatusID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' The checks run in a fixed order. The first one that fails shows its message and returns
        ' False, and any exception is logged and also gives False.
        Try
            Dim strSQL As String = ""
            Dim strMsg As String = ""
            Dim eOrderPhysicalStatus As eCustOrdPhysicalStatus
            Dim dtsMain As DataSet
            Dim typConsignment As cls_TMS_Consignment = Nothing

            ' The record lock check is tri-state. Error returns False without a message, and True
            ' (locked) shows the lock message using the text CheckLock put in strMsg.
            Select Case clsRecordLock.CheckLock(CLng(Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, 33, SearchParam_SortByTypes.ID))), typCustomerOrder.ID, False, typConnection, strMsg, "", 0)
                Case TrueFalseErrorType.Error
                    Return False
                Case TrueFalseErrorType.True
                    typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, strMsg)
                    Return False
            End Select

            eOrderPhysicalStatus = clsCustomerOrderPhysicalStatusVariables.GetEnumValue(typCustomerOrder.OperationalStatusID, typConnection)
            ' Standby, Unpicked and Void orders have nothing to reverse. InTransit is refused with
            ' its own message.
            Select Case eOrderPhysicalStatus
                Case eCustOrdPhysicalStatus.Standby, eCustOrdPhysicalStatus.Unpicked, eCustOrdPhysicalStatus.Void
                    typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_1", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                    Return False
                Case eCustOrdPhysicalStatus.InTransit
                    typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_8", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                    Return False
            End Select
            ' The financial status passed by the caller must equal the order's current one,
            ' otherwise the reversal is refused.
            If typCustomerOrder.FinancialStatusID <> lStatusID Then
                typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_2", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                Return False
            End If

            'if in accounts then should not be changed
            If typCustomerOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", eCustOrdFinancialStatus.In_Accounts, ReturnTypes.NumField1, False) Then
                typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_4", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                Return False
            End If
            'if Posted then should not be changed
            If typCustomerOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", eCustOrdFinancialStatus.Posted, ReturnTypes.NumField1, False) Then
                typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_10", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                Return False
            End If

            '*************************************************************************
            '   Validation for any picking/despatch in the same sales document
            '   Only the last order on the same sales document can be reversed
            '*************************************************************************
            strSQL = "SELECT TOP 1 ID FROM CustomerOrder WHERE OrderNo = " & typConnection.dbcConnector.Str2SQL(typCustomerOrder.OrderNo)
            ' BackOrderNo is compared as an integer on both sides (Val and CAST), so "10" counts
            ' as later than "9". For example, reversing 1234-1 is refused while a non-void 1234-2
            ' exists.
            strSQL = strSQL & " AND CAST(BackOrderNo AS Int) > " & Val(typCustomerOrder.BackOrderNo)
            strSQL = strSQL & " AND OperationalStatusID <> " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Void, typConnection)
            dtsMain = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsMain)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_3", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                    Return False
            End Select

            ' PopulateWarehouse fills _WarehouseInStocktake, which is read on the next line.
            ' Reversal is refused while the warehouse is in stocktake.
            PopulateWarehouse(typCustomerOrder, typConnection)
            If typCustomerOrder._WarehouseInStocktake Then
                typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_5", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                Return False
            End If

            ' For delivery orders, the order's consignment is looked up, excluding consignments
            ' whose PhysicalStatusID equals the same excluded status ID as above. An ID of 0 means
            ' none was found and no consignment checks apply.
            If typCustomerOrder.DeliveryRequired = LANTAVIA.Enums.YesNoType.Yes Then
                'TMS Consignment
                Dim strWhere As String = "WHERE CustomerOrderID = " & typCustomerOrder.ID _
                                         & " AND PhysicalStatusID <> " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", -1, ReturnTypes.NumField1, False)
                typConsignment = clsConsignment.GetConsignment(strWhere, typConnection, False, False)
                If typConsignment.ID > 0 Then
                    Select Case clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", typConsignment.PhysicalStatusID, ReturnTypes.NumField1, False)
                        ' A consignment that is in transit, out on delivery or partly delivered
                        ' always blocks the reversal.
                        Case eConsignOperStatus.IN_TRANSIT, eConsignOperStatus.OUT_ON_DELIVERY, eConsignOperStatus.PART_DELIVERD
                            typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_6", MsgBoxStyle.Exclamation)
                            Return False
                        Case Else
                            'Check the manifest status - error should be left at weighing
                            strSQL = "SELECT TOP 1 TMS_Manifest.ID FROM TMS_ManifestLine "
                            strSQL = strSQL & " INNER JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID "
                            strSQL = strSQL & " WHERE ConsignmentID = " & typConsignment.ID
                            ' Looks for a manifest line for this consignment on a manifest not in
                            ' the excluded status, where the line is not DNL. If one is found, the
                            ' client preference either blocks the reversal or asks the user, and
                            ' answering No cancels.
                            strSQL = strSQL & " AND TMS_Manifest.StatusID <> " & clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0, ReturnTypes.NumField1, False)
                            strSQL = strSQL & " AND TMS_ManifestLine.LineStatusID <> " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.DNL, ReturnTypes.NumField1, False)

                            dtsMain = typConnection.dbcConnector.GetDataSet(strSQL)
                            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsMain)
                                Case TrueFalseErrorType.Error
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                                    Return False
                                Case TrueFalseErrorType.False
                                    If clsClientPreferences.GetClientPrefDefaultID("PREVENT_REVERSE_IN_TRANSIT", typConnection) = clsYesNoVar.Yes(typConnection) Then
                                        typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_9", MsgBoxStyle.Exclamation)
                                        Return False
                                    Else
                                        If typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_7", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                            Return False
                                        End If
                                    End If

                            End Select
                    End Select
                End If
            End If

            'BPD129 - Can not reverse orders when they are on the server queue
            If clsServerQueue.IsDocumentInQueue(eServerQueueReferenceType.CustomerOrder, typCustomerOrder.ID, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("frmCustomerOrder_72", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' A transfer order with a stock order is allowed only when that stock order is
            ' unassigned and is AUTO_CREATED or PENDING. The empty Case lets those two statuses
            ' through.
            If typCustomerOrder.IsTransfer = LANTAVIA.Enums.YesNoType.Yes Then
                If typCustomerOrder.TransferStockOrderID > 0 Then
                    Dim typStockOrder As cls_StockOrder
                    typStockOrder = clsStockOrder.GetStockOrder(typCustomerOrder.TransferStockOrderID, typConnection, True)

                    If typStockOrder.AssignedToID > 0 Then
                        typConnection.chlHandler.MLMsg_Handler("frmCustomerOrder_87", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                        Return False
                    End If
                    Select Case clsParamVar.GetEnum(typConnection, "STOCK_ORDER_STATUS", typStockOrder.StatusID, ReturnTypes.NumField1, False)
                        Case eStockOrderStatus.AUTO_CREATED, eStockOrderStatus.PENDING
                        Case Else
                            typConnection.chlHandler.MLMsg_Handler("frmCustomerOrder_89", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                            Return False
                    End Select

                End If
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Sets ShortStockFlag to 1 on each line whose ordered quantity exceeds the available quantity,
    ''' then sets the order to Standby if any line was flagged. It only ever sets flags and never
    ''' clears them. For example, a line with QtyOrdered 10 and AvailQty 6 is flagged, while 5
    ''' against 5 is not.
    ''' </summary>
    Private Shared Function CheckAvailStock(ByVal typCustomerOrder As cls_CustomerOrder, ByVal dtsLines As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bResult As Boolean = True
        Try

            Dim strSQL As String = ""
            Dim bShortStock As Boolean
            ' The rows come from the DataSet read before the quantity updates in
            ' ReverseCustomerOrder, so AvailQty and QtyOrdered are the values as they were at that
            ' read.
            For Each dtrRow As DataRow In dtsLines.Tables(0).Rows
                If dtrRow("QtyOrdered") > dtrRow("AvailQty") Then
                    bShortStock = True
                    bResult = typConnection.dbcConnector.ExecTransaction("UPDATE CustomerOrderLine SET ShortStockFlag= " & 1 & " WHERE ID = " & dtrRow("ID"))
                    ' The loop stops at the first failed update, and bResult stays False, so the
                    ' order status is not changed.
                    If bResult = False Then Exit For
                End If
            Next
            ' Standby is written only if every flag update succeeded and at least one line was
            ' short.
            If bResult And bShortStock Then
                strSQL = "UPDATE CustomerOrder SET OperationalStatusID = " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Standby, typConnection)
                strSQL = strSQL & " WHERE ID = " & typCustomerOrder.ID
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Starts True, so an order with no short lines returns True without any update.
        Return bResult
    End Function

End Class
