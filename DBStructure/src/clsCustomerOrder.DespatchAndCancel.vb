' Builds SQL for, and carries out, order-level work on customer orders: setting the
' release-for-picking flag and the assignment, despatching, building a transfer stock order,
' resolving an order for a lookup text box, and cancelling. The two GetSQL_ functions only return
' UPDATE text for the caller to run, and on an exception they return a call to LogCriticalError
' instead. DespatchOrder runs a chain of steps in which a bOK flag gates each step: stock
' transactions, stock levels, commitment rollback, an optional transfer stock order, then events.
' CancelCustomerOrder loads the order, checks whether it may be cancelled, then runs the status
' update, stock reversal, packages, transaction advices, consignment updates and audit inside one
' database transaction, which it opens itself unless the caller already has one. The only shared
' state is a cached financial-status ID.
Imports CentralHandlerLibrary
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Environment
Imports LANTAVIA.Extensions

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Financial-status ID for "cancelled". It is shared by all instances and is looked up on the
    ''' first CancelCustomerOrder call that finds it still zero, then reused for the life of the
    ''' process.
    ''' </summary>
    Private Shared _lCancelledFinStatusID As Long

#Region "Set Release for Picking Flag"

    ''' <summary>
    ''' Returns UPDATE text that sets or clears ReleaseForPicking for the given IDs; it does not run
    ''' it. Setting the flag writes dtePickingDate (now, when omitted) into PickDateWanted. Clearing
    ''' it keeps a future PickDateWanted and nulls any other. Only rows still in the OpenOriginal
    ''' physical status are touched.
    ''' </summary>
    Public Shared Function GetSQL_AlterReleaseForPickingFlag(lstCustomerOrderID As List(Of Long), bSetFlag As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars, bIsAssignedToSecurity As Boolean, Optional dtePickingDate As Date? = Nothing) As String
        ' Starts empty so that the Try block alone decides what is returned: the finished UPDATE,
        ' or the LogCriticalError call from the Catch.
        Dim sSQL As String = ""

        Try
            ' Initialise
            If dtePickingDate Is Nothing Then dtePickingDate = Date.Now

            ' The flag goes through the connection's yes/no mapping and is then written as an
            ' integer literal.
            sSQL = "UPDATE CustomerOrder SET ReleaseForPicking = " & CInt(clsCommonFunctions.BooleanToYesNo(bSetFlag, typConnection))

            ' Update the PickDateWanted
            If bSetFlag = False Then
                ' The CASE is evaluated per row against database server time. For example, a
                ' PickDateWanted of tomorrow is kept, while one of yesterday becomes NULL.
                sSQL = sSQL & ", PickDateWanted = ( CASE "
                sSQL = sSQL & " WHEN  PickDateWanted > GETDATE() THEN PickDateWanted "
                sSQL = sSQL & " ELSE NULL " & " END )  "
            Else
                ' Date2SQL formats the date as a literal for this connection's database.
                sSQL = sSQL & ", PickDateWanted = " & typConnection.dbcConnector.Date2SQL(dtePickingDate.Value)
            End If
            ' The ID list must hold at least one value, because String.Join of an empty list
            ' leaves the IN clause with nothing inside it.
            sSQL = sSQL & ", LastUpdated = GetDate() WHERE ID In(" & String.Join(",", lstCustomerOrderID) & ")"

            'only allow the "Release for Picking" flag to be set / unset if Customer Order still has its ORIGINAL status ( ie not Allocated/Partially Allocated, Queued For Picking, Awaiting Picking., Picking or Picking Complete)
            sSQL = sSQL & " And OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.OpenOriginal, ReturnTypes.NumField1, False)

            ' Ensuring only those customer orders assigned to that user may be changed
            If bIsAssignedToSecurity = False Then
                ' When the caller is not in assigned-to security mode, only unassigned orders
                ' (AssignedToID = 0) may change. In that mode, no assignment filter is added.
                sSQL = sSQL & " And AssignedToID = 0"
            End If

        Catch ex As Exception
            ' On any exception the caller still gets executable SQL, which logs the failing method
            ' name instead of updating orders.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Set IsAssignedToSecurity Mode"

    ''' <summary>
    ''' Returns UPDATE text that changes AssignedToID for the given orders, with the same
    ''' OpenOriginal status guard as the release flag. Each fragment ends in a newline so that the
    ''' text stays readable if it is logged.
    ''' </summary>
    Public Shared Function GetSQL_IsAssignedToSecurityMode(lstCustomerOrderID As List(Of Long), bSetFlag As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars, lUserID As Long) As String
        Dim sSQL As String = ""

        Try

            sSQL = "UPDATE CustomerOrder SET " & vbNewLine

            ' Update the AssignedToID
            If bSetFlag = True Then
                ' The flag's meaning is inverted relative to its name. True clears the assignment
                ' to 0, while False assigns the orders to lUserID; for example, False with user 42
                ' gives "AssignedToID = 42".
                sSQL = sSQL & " AssignedToID = 0" & vbNewLine
            Else
                sSQL = sSQL & " AssignedToID = " & lUserID & vbNewLine
            End If
            ' As with the release flag, at least one ID is needed for a valid IN list.
            sSQL = sSQL & ", LastUpdated = GetDate() WHERE ID IN(" & String.Join(",", lstCustomerOrderID) & ")" & vbNewLine

            'only allow the assignment to be changed if Customer Order still has its ORIGINAL status 
            sSQL = sSQL & " AND OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.OpenOriginal, ReturnTypes.NumField1, False) & vbNewLine

        Catch ex As Exception
            ' Same fallback as above: the caller receives a LogCriticalError call naming this
            ' method.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "Shipping / Despatching a Customer Order"

    ''' <summary>
    '''  insert Stock Transactions
    ''' </summary>
    Public Shared Function DespatchOrder(typCustomerOrder As cls_CustomerOrder, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bFromServer As Boolean = False) As Boolean
        ' False by default, so an exception before the first step completes makes the function
        ' return False.
        Dim bOK As Boolean
        Dim lstStockTransactions As List(Of cls_WMS_StockTransaction)
        ' True when the order was already despatched before this call. In that case the stock is
        ' moved again rather than despatched for the first time.
        Dim bMovingStock As Boolean

        Try
            ' Replaced by PopulateStockTransactions below; starting with an empty list keeps the
            ' variable non-null.
            lstStockTransactions = New List(Of cls_WMS_StockTransaction)
            ' Compares the original status, not the current one. This means a re-despatch skips
            ' the commitment rollback and the transfer-to-despatch-area event. The rollback's
            ' dispatch-bin test checks Count > 0 first, because TrueForAll returns True on an
            ' empty list and would otherwise report "all from the dispatch bin".
            If typCustomerOrder._OrigOperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Order_Despatched, typConnection) Then
                bMovingStock = True
            End If
            'PopulateStockTransactions
            lstStockTransactions = clsCustomerOrderLine.PopulateStockTransactions(typCustomerOrder, bMovingStock, typConnection)

            ' call InsertStockTransactions
            bOK = clsStockTransaction.InsertStockTransactions(lstStockTransactions, typConnection)

            ' call UpdateStockLevels
            If bOK Then bOK = clsProductWarehouseBatchBin.UpdateStockLevels(lstStockTransactions, typConnection, False, False, bFromServer)

            ' The despatched stock is no longer committed or reserved for the order: reserved in the
            ' dispatch bin when it all left from there, else in each batch line's own bin.
            If bOK AndAlso Not bMovingStock Then bOK = clsCustomerOrderLine.RollbackCommitments(typCustomerOrder.ID, lstStockTransactions.Count > 0 AndAlso lstStockTransactions.TrueForAll(Function(typTrans) typTrans.BinLocationID = typCustomerOrder.DispatchBinID),
                                                                                                 typCustomerOrder.DispatchBinID, typConnection, True)

            ' Each later step runs only if every earlier one succeeded, so the first failure stops
            ' the chain and its result is returned.
            If bOK Then
                ' For transfer orders, the stock order is only built and attached to the order
                ' object here. Saving it is left to the caller.
                If typCustomerOrder.IsTransfer = LANTAVIA.Enums.YesNoType.Yes Then
                    bOK = CreateTransferStockOrder(typCustomerOrder, typConnection)
                End If
            End If

            If bOK Then
                ' The despatch-area event describes stock being moved to that area, which happens
                ' only on a first despatch.
                If Not bMovingStock Then
                    clsEvent.CreateCustomerOrderEvent(eEventType.StockTransferToDespatchArea, typCustomerOrder.ID, Guid.NewGuid, typConnection, True, 0, 0)
                End If

                ' Each event gets its own new GUID.
                clsEvent.CreateCustomerOrderEvent(eEventType.CustomerOrderDespatched, typCustomerOrder.ID, Guid.NewGuid, typConnection, True, 0, 0)
            End If

        Catch ex As Exception
            ' The error is reported and bOK keeps whatever value it had when the exception was
            ' raised.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function
    ''' <summary>
    ''' create transfer stock order
    ''' </summary>
    Public Shared Function CreateTransferStockOrder(typCustomerOrder As cls_CustomerOrder, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Builds, but does not save, a transfer stock order for the receiving warehouse out of the
        ' shipped lines of a customer order. The principal's customer details become the sender.
        ' The result is left on typCustomerOrder._NewStockOrder, and True is returned unless an
        ' exception occurs.
        Dim newStockOrder As cls_StockOrder
        Dim newStockOrderLine As cls_StockOrderLine
        Dim lstOfStockOrderLines As List(Of cls_StockOrderLine)
        Dim typReceivingWH As cls_WMS_Warehouse

        Try
            newStockOrder = New cls_StockOrder
            newStockOrderLine = New cls_StockOrderLine
            lstOfStockOrderLines = New List(Of cls_StockOrderLine)

            ' The principal is loaded only if the order does not already carry one. The order's
            ' own customer replaces the principal's customer only for an order that has a database
            ' ID.
            If typCustomerOrder.Principal Is Nothing Then typCustomerOrder.Principal = clsPrincipal.GetPrincipal(typConnection, typCustomerOrder.PrincipalID, False)
            If typCustomerOrder.Customer IsNot Nothing AndAlso typCustomerOrder.ID > 0 Then typCustomerOrder.Principal.Customer = typCustomerOrder.Customer

            ' Fetches the operational address into the existing address object, and only when an
            ' address ID is set but the address text is still empty.
            If typCustomerOrder.Principal.Customer.OperationalAddressID > 0 AndAlso typCustomerOrder.Principal.Customer.OperationalAddress.Address = "" Then
                clsAddress.GetAddress(typConnection, typCustomerOrder.Principal.Customer.OperationalAddressID, typCustomerOrder.Principal.Customer.OperationalAddress)
            End If
            'get warehouse - Search is by SenderReceiverID - not the Customer ID
            typReceivingWH = clsWarehouse.GetWarehouse(typConnection, "WHERE SenderReceiverID = " & typCustomerOrder.DestinationID, False, False)

            newStockOrder.PrincipalID = typCustomerOrder.PrincipalID
            newStockOrder.WarehouseID = typReceivingWH.ID
            newStockOrder.ReceiverAddress = typReceivingWH.Address
            newStockOrder.ReceiverAddressID = typReceivingWH.AddressID

            newStockOrder.PrincipalAddressID = typCustomerOrder.Principal.Customer.OperationalAddressID
            newStockOrder.PrincipalAddress = typCustomerOrder.Principal.Customer.OperationalAddress
            newStockOrder.PrincipalName = typCustomerOrder.Principal.Customer.DebtorName
            newStockOrder.PrincipalContact = typCustomerOrder.Principal.Customer.OperationalContactPerson
            ' If several numbers are flagged default, the last one wins. For example, with [A, B
            ' default, C default] the result is C.
            For Each typTelNo As cls_Telephone In typCustomerOrder.Principal.Customer.TelephoneNumbers
                If typTelNo.IsDefault = LANTAVIA.Enums.YesNoType.Yes Then
                    newStockOrder.PrincipalTelephone = typTelNo.TelephoneNo
                End If
            Next
            ' Falls back to the first number when none is flagged default. For example, [A, B]
            ' with no default gives A, and no numbers at all leaves the telephone empty.
            If newStockOrder.PrincipalTelephone = "" AndAlso typCustomerOrder.Principal.Customer.TelephoneNumbers.Length > 0 Then newStockOrder.PrincipalTelephone = typCustomerOrder.Principal.Customer.TelephoneNumbers(0).TelephoneNo

            newStockOrder.OrderDate = Today
            newStockOrder.DateWanted = typCustomerOrder.DeliveryDate
            newStockOrder.ETADate = typCustomerOrder.DeliveryDate
            newStockOrder.Reference = typCustomerOrder.Reference
            newStockOrder.CustomerReference = typCustomerOrder.Reference
            ' Both the physical and the financial status of the new stock order start at Entered,
            ' looked up as parameter IDs.
            newStockOrder.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Entered, ReturnTypes.NumField1, False)
            newStockOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Entered, ReturnTypes.NumField1, False)
            newStockOrder.IsTransfer = LANTAVIA.Enums.YesNoType.Yes
            newStockOrder.Principal = typCustomerOrder.Principal
            newStockOrder.Customer = typCustomerOrder.Principal.Customer

            ' Only lines with shipped stock are carried over, and their line numbers are kept, so
            ' gaps can appear. A line ordered at 10 and shipped at 7 becomes a stock order line
            ' with 7 ordered and 7 confirmed.
            For Each typCustomerOrderLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                If typCustomerOrderLine.QtyShipped > 0 Then

                    ' A fresh line object per iteration is needed; otherwise every list entry
                    ' would be the same object holding the last line's values.
                    newStockOrderLine = New cls_StockOrderLine
                    newStockOrderLine.LineNumber = typCustomerOrderLine.LineNumber
                    newStockOrderLine.ProductID = typCustomerOrderLine.ProductID
                    newStockOrderLine.QtyOrdered = typCustomerOrderLine.QtyShipped
                    newStockOrderLine.ProductUOMID = typCustomerOrderLine.ProductUOMID
                    newStockOrderLine.QtyConfirmed = typCustomerOrderLine.QtyShipped
                    newStockOrderLine.SOHQtyConfirmed = typCustomerOrderLine.SOHQuantity
                    newStockOrderLine.OriginalDate = newStockOrder.DateWanted
                    newStockOrderLine.Notes = typCustomerOrderLine.Comment

                    lstOfStockOrderLines.Add(newStockOrderLine)
                End If
            Next
            newStockOrder.StockOrderLines = lstOfStockOrderLines.ToArray
            ' This is how the built stock order reaches the caller, since the function itself
            ' returns only success.
            typCustomerOrder._NewStockOrder = newStockOrder

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' On failure _NewStockOrder is left as it was before the call.
            Return False
        End Try

    End Function

#End Region

#Region "GetDetails"
    ''' <summary>
    ''' Resolves a single customer order for the lookup text box, either by ID or by code. It
    ''' returns True only when exactly one row matches, and then writes the order's ID and combined
    ''' order number back through the ByRef parameters. sSearch2, when numeric and positive,
    ''' restricts the search to that principal.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean _
        Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String
            sSQL = ""

            ' Code searches wrap the query so that the outer WHERE can filter on the computed
            ' OrderNo alias. TOP 2 fetches just enough rows to tell one match from several.
            If eSearch <> AdvancedTextBox.eSearchField.ByID Then sSQL = sSQL & " SELECT TOP 2 * FROM ("       'only sets record count to 2

            'Basic Details
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [ID] "
            ' The order number and back-order number are joined with a hyphen; for example, '1001'
            ' and '2' give '1001-2'. Code searches compare against this combined value.
            sSQL = sSQL & ", [OrderNo] + '-' + [BackOrderNo] AS [OrderNo] "
            sSQL = sSQL & ", [PrincipalID] "
            sSQL = sSQL & ", [WarehouseID] "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "   [CustomerOrder] "
            ' ID searches use a plain query with no TOP limit and no principal or warehouse
            ' filter.
            If eSearch = AdvancedTextBox.eSearchField.ByID Then
                sSQL = sSQL & " WHERE [CustomerOrder].[ID] = " & lID
            Else
                sSQL = sSQL & " ) As [CustomerOrder] "
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    ' Only ByCode is supported besides ByID. Any other search field returns False
                    ' without querying the database.
                    Case AdvancedTextBox.eSearchField.ByCode : sSQL = sSQL & " [OrderNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case Else : Return False
                End Select

                ' Val turns non-numeric text into 0, which adds no principal filter. For example,
                ' "15" filters to PrincipalID 15.
                If Val(sSearch2) > 0 Then sSQL = sSQL & " AND PrincipalID = " & Val(sSearch2)
                ' Users limited to certain warehouses can only resolve orders in those warehouses.
                If chlHandler.SecurityObject.RestrictToWarehouses Then
                    sSQL = sSQL & " AND WarehouseID IN (" & String.Join(",", chlHandler.SecurityObject.RestrictedWarehousesList) & ")"
                End If
            End If
            Dim dsDB As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' Three outcomes: a database error (reported), no match, or at least one row.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsDB)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    ' ---------------------------------------------------------
                    ' ### show error and handle it in the calling application
                    ' ---------------------------------------------------------
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)

                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    ' -------------------------------------------------------------
                    ' ### dataset is empty, no record found - let user try again
                    ' -------------------------------------------------------------
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    '   If dataset is not empty, but has more than 1 records, return false, but set the fact that there is more than one record found in the table 
                    If dsDB.Tables(0).Rows.Count > 1 Then Return False

                    ' sCode receives the combined order number (for example "1001-2") rather than
                    ' the text the user typed.
                    sCode = dsDB.Tables(0).Rows(0)("OrderNo")
                    sDescription = ""
                    lID = dsDB.Tables(0).Rows(0)("ID")

                    Return True             ' dataset has 1 record, first instance to return true
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception or an unexpected emptiness result.
        Return False        ' should never be called, but needs to be here in case an error occurs in the code above when not using a dataset
    End Function


#End Region

#Region "Cancel Customer Order"
    ''' <summary>
    ''' Returns an empty string when the order may be cancelled, and otherwise a multilingual
    ''' message for the first failing check. The checks are: already cancelled, a financial status
    ''' other than Priced or Entered, or being on a bulk pick slip that is assigned to a user and
    ''' not in Order_Despatched status. An exception's message is also returned, so any non-empty
    ''' result means the order may not be cancelled.
    ''' </summary>
    Public Shared Function CanCancelCustomerOrder(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sMessage As String = ""

        Try
            If typCustomerOrder.OperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Cancelled, typConnection) Then
                sMessage = typConnection.chlHandler.GetMLMessage("CancelCustomerOrder_1")
                Return sMessage
            End If

            ' Loads the Priced and Entered financial-status IDs that the next test compares
            ' against.
            clsWMS_Variables.Initialise(typConnection)
            If typCustomerOrder.FinancialStatusID <> clsWMS_Variables._lCustOrdFinStatusID_Priced And typCustomerOrder.FinancialStatusID <> clsWMS_Variables._lCustOrdFinStatusID_Entered Then
                sMessage = typConnection.chlHandler.GetMLMessage("CancelCustomerOrder_2")       'Cant cancel a order that's in this status
                Return sMessage
            End If

            ' A slip that is unassigned, or already in despatched status, does not block
            ' cancellation.
            If typCustomerOrder.BulkPickSlipID > 0 Then
                Dim typCustOrderBulkSlip As cls_CustomerOrderBulkSlip = Nothing
                typCustOrderBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typCustomerOrder.BulkPickSlipID, typConnection)
                If typCustOrderBulkSlip.AssignedToID > 0 And typCustOrderBulkSlip.StatusID <> clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Order_Despatched, ReturnTypes.NumField1, False) Then
                    ' The user is fetched only to put the username into the message.
                    Dim typAssignedTo As cls_User = clsUser.GetUser(typCustOrderBulkSlip.AssignedToID, typConnection)
                    sMessage = typConnection.chlHandler.GetMLMessage("CancelCustomerOrder_4", {typCustOrderBulkSlip.SlipNumber, typAssignedTo.Username})       'Cant Cancel:\r\n\r\nThis order is on customer slip {0} which is still allocated to {1}.\r\n\r\nPlease revoke allocation or complete this slip first
                    Return sMessage
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' The exception text becomes the refusal reason, so callers treat a failure of the
            ' check as "cannot cancel".
            sMessage = ex.Message
        End Try

        Return sMessage
    End Function

    ''' <summary>
    ''' Cancel a customer order
    ''' </summary>
    Public Shared Function CancelCustomerOrder(lCustomerOrderID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bWithinTxn As Boolean = False, Optional bSilent As Boolean = False) As Boolean
        ' False by default, so an early exception returns False.
        Dim bOK As Boolean
        Try
            Dim sSQL As String = ""
            ' Looked up by action type from the financial-status parameters and cached in the
            ' shared field for later calls.
            If _lCancelledFinStatusID = 0 Then
                _lCancelledFinStatusID = typConnection.prmParameters.GetParamID("CUSTOMER_ORDER_FINANCIAL_STATUS", SearchParam_Types.st_Action, eCustOrdFinancialStatus.Cancelled, SearchParam_SortByTypes.sb_Default)
            End If
            ' Passed to CreateCancellingTransactions below.
            Dim lCancelledPhysStatusID As Long = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Cancelled, typConnection)

            Dim dsDB As DataSet
            Dim typCustomerOrder As cls_CustomerOrder

            sSQL = GetSQL_CustomerOrder(typConnection, " WHERE ID = " & lCustomerOrderID)
            dsDB = typConnection.dbcConnector.GetDataSet(sSQL)

            ' The order ID must exist, because the first element of the populated list is read
            ' directly.
            typCustomerOrder = Populate_CustomerOrderList(dsDB, typConnection, 0)(0)

            'Initial Check THAT the order can be cancelled
            Select Case clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typCustomerOrder.OperationalStatusID, ReturnTypes.NumField1, False)
                ' Allocated, partially allocated and import-deferred orders pass with no further
                ' status check. OpenOriginal passes only when the order is not released for
                ' picking. Every other status is refused.
                Case eCustOrdPhysicalStatus.Allocated, eCustOrdPhysicalStatus.PartiallyAllocated, eCustOrdPhysicalStatus.ImportDeferred

                Case eCustOrdPhysicalStatus.OpenOriginal
                    If typCustomerOrder.ReleaseForPicking = LANTAVIA.Enums.YesNoType.Yes Then
                        If Not bSilent Then typConnection.chlHandler.MLMsg_Handler("CancelCustomerOrder_6", MsgBoxStyle.Exclamation)       'Cannot cancel this order :\r\n\r\nOrder is no longer in Orig status and is 'Released For Picking'
                        Return False
                    End If
                ' Refused with the same message as the released-for-picking case.
                Case Else
                    If Not bSilent Then typConnection.chlHandler.MLMsg_Handler("CancelCustomerOrder_6", MsgBoxStyle.Exclamation)       'Cannot cancel this order :\r\n\r\nOrder is no longer in Orig status and is 'Released For Picking'
                    Return False
            End Select

            ' The remaining checks are done by CanCancelCustomerOrder. Its message is shown unless
            ' bSilent is set, and the cancellation then stops before anything is written.
            Dim sMessage As String = CanCancelCustomerOrder(typCustomerOrder, typConnection)
            If sMessage <> "" Then
                If Not bSilent Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, sMessage, MsgBoxStyle.Critical)
                Return False
            End If

            ' start transaction if needed   - update the status
            If Not bWithinTxn Then
                ' A transaction is opened only when the caller has none. With bWithinTxn set,
                ' committing or rolling back is the caller's job, and this function never does
                ' either.
                If Not typConnection.dbcConnector.BeginTransaction Then Return False
            End If

            ' Sets both statuses to cancelled and detaches the order from its bulk pick slip. The
            ' loaded typCustomerOrder still holds the old values, which the steps below rely on.
            sSQL = " UPDATE CustomerOrder "
            sSQL = sSQL & " SET OperationalStatusID = " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Cancelled, typConnection)
            sSQL = sSQL & ", FinancialStatusID = " & _lCancelledFinStatusID & ", BulkPickSlipID = 0 "
            sSQL = sSQL & ", LastUserID = " & typConnection.chlHandler.UserID
            sSQL = sSQL & ", LastUpdated = GetDate() "
            sSQL = sSQL & " WHERE ID = " & lCustomerOrderID & vbNewLine

            ' update update the bulk slip that this order is assigned to  -  gives the slip the edit flag
            ' this avoids having to delete records
            If typCustomerOrder.BulkPickSlipID > 0 Then
                ' Appended to the same batch. Touching the slip's LastUpdated marks it as edited,
                ' so its records do not have to be deleted.
                sSQL = sSQL & " UPDATE CustomerOrderBulkSlip"
                sSQL = sSQL & " SET LastUpdated = GetDate()"
                sSQL = sSQL & " WHERE ID = " & typCustomerOrder.BulkPickSlipID
            End If

            ' Both statements run as one batch; its result seeds bOK for the rest of the steps.
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' create stock returns transactions (Customer Stock Returns address - CUS-SR)
            'Get CustomerOrderLines for this customer order
            Dim dsCustomerOrderLines As DataSet
            ' Only a database error aborts here. An order with no lines continues.
            dsCustomerOrderLines = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection, False)
            If typConnection.dbcConnector.DatasetIsEmpty(dsCustomerOrderLines) = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Rolls back only a transaction that this call opened.
                If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
                Return False
            End If

            ' Branches on the pre-cancel status held in memory. Picked, picking and
            ' awaiting-picking orders get cancelling transactions. Despatched orders first have
            ' their commitments rolled back from the dispatch bin and then get cancelling
            ' transactions flagged as despatched. All other statuses only have their commitments
            ' rolled back from each line's own bin.
            Select Case Val(clsCustomerOrderPhysicalStatusVariables.GetStatus(typCustomerOrder.OperationalStatusID, ReturnTypes.NumField1, typConnection))
                Case eCustOrdPhysicalStatus.Order_Picked, eCustOrdPhysicalStatus.Picking, eCustOrdPhysicalStatus.AwaitingPicking
                    If bOK Then bOK = CreateCancellingTransactions(typCustomerOrder, dsCustomerOrderLines, False, typConnection, lCancelledPhysStatusID)

                Case eCustOrdPhysicalStatus.Order_Despatched
                    If bOK Then bOK = clsCustomerOrderLine.RollbackCommitments(typCustomerOrder.ID, True, typCustomerOrder.DispatchBinID, typConnection, True, False, False, typCustomerOrder._OrigOperationalStatusID)
                    If bOK Then bOK = CreateCancellingTransactions(typCustomerOrder, dsCustomerOrderLines, True, typConnection, lCancelledPhysStatusID)

                Case Else
                    If bOK Then bOK = clsCustomerOrderLine.RollbackCommitments(typCustomerOrder.ID, False, typCustomerOrder.DispatchBinID, typConnection, True, False, False, typCustomerOrder._OrigOperationalStatusID)
            End Select

            'update the customer order packages
            If bOK Then bOK = UpdateCustomerOrderPackages(typCustomerOrder, 0, True, False, typConnection)

            'writes "Order Cancelled" to the TransactionRequestID table for GOLDMINE
            If typCustomerOrder.OrderImported = LANTAVIA.Enums.YesNoType.Yes Then
                ' For imported orders, every line with a non-zero TransactionRequestID gets an "E"
                ' advice carrying its ordered quantity and the cancelled-order message. The loop
                ' stops at the first failed advice.
                Dim sErrorDescription As String = typConnection.chlHandler.GetMLMessage("CancelCustomerOrder_3")         'Cancelled Sales Order
                sSQL = "SELECT CustomerOrderLine.QtyOrdered, TransactionRequestID FROM CustomerOrderLine WHERE CustomerOrderID = " & typCustomerOrder.ID
                sSQL = sSQL & " AND TransactionRequestID <> 0 "
                dsDB = typConnection.dbcConnector.GetDataSet(sSQL)
                gcmlFunction.MakeDefault(dsDB, "")
                With dsDB.Tables(0)
                    For lRow As Integer = 0 To .Rows.Count - 1
                        With .Rows(lRow)
                            If bOK Then bOK = clsGMStockTransactionAdvice.AddTransactionAdvice(.Item("TransactionRequestID"), "E", .Item("QtyOrdered"), "", "", "", sErrorDescription, typConnection)
                            If Not bOK Then Exit For
                        End With
                    Next
                End With
            End If

            'Unconsign any products that were consigned in this session
            If bOK Then
                ' Finds the order's consignments that are not yet delivered. Only the first
                ' returned row is updated below.
                sSQL = "SELECT ID, FinancialStatusID, PhysicalStatusID FROM TMS_Consignment WHERE CustomerOrderID = " & lCustomerOrderID
                sSQL = sSQL & " AND PhysicalStatusID <> " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Delivered, ReturnTypes.NumField1, False)
                dsDB = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDB)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        bOK = False
                    ' No open consignment means there is nothing to update, and bOK stays as it
                    ' is.
                    Case LANTAVIA.Enums.TrueFalseErrorType.True

                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        ' For a deposited, pending-deposit or awaiting-deposit consignment, the
                        ' physical status moves to Deposited if it was placed, collected or
                        ' complete, and otherwise stays the same, while the financial status is
                        ' left unchanged. Any other financial status leaves the physical status
                        ' unchanged and sets the financial status to None.
                        Select Case clsParamVar.GetEnum(typConnection, "CONSIGN_FIN_STATUS", dsDB.Tables(0).Rows(0)("FinancialStatusID"), ReturnTypes.NumField1, False)
                            Case eConsignFinStatus.Deposited, eConsignFinStatus.PendingDeposit, eConsignFinStatus.AwaitingDeposit
                                Dim eOperStatus As eConsignOperStatus
                                Select Case clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", dsDB.Tables(0).Rows(0)("PhysicalStatusID"), ReturnTypes.NumField1, False)
                                    Case eConsignOperStatus.Placed, eConsignOperStatus.Collected, eConsignOperStatus.Complete
                                        eOperStatus = eConsignOperStatus.Deposited
                                    Case Else
                                        eOperStatus = clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", dsDB.Tables(0).Rows(0)("PhysicalStatusID"), ReturnTypes.NumField1, False)
                                End Select
                                bOK = clsConsignment.UpdateConsigmmentStatus(dsDB.Tables(0).Rows(0)("ID"), eOperStatus, typConnection, eConsignFinStatus.NoChange, True, False, Date.MinValue, -1)
                            Case Else
                                bOK = clsConsignment.UpdateConsigmmentStatus(dsDB.Tables(0).Rows(0)("ID"), eConsignOperStatus.NoChange, typConnection, eConsignFinStatus.None, True, False, Date.MinValue, -1)
                        End Select
                End Select
            End If

            'audit logs
            If bOK Then clsAuditLog.AuditLog(ENumAuditLog_SourceName.BackendOrder, LANTAVIA.Enums.EnumAuditLog_Action.CancelOrder, typCustomerOrder.ID, "Order No: " & typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typConnection, True)

            ' Commits only a transaction that this call opened. A failed step or a failed commit
            ' rolls it back, and any database error held by the connector is reported.
            If Not bWithinTxn Then
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction
                If Not bOK Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bOK = False
            ' The same rule applies on an exception: a caller-owned transaction is left for the
            ' caller to roll back.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
        End Try

        ' True only when every step, and, for a transaction this call opened, the commit,
        ' succeeded.
        Return bOK
    End Function

#End Region

End Class
