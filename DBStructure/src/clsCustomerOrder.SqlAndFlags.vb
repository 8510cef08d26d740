' Builds SQL text for the CustomerOrder table and runs a few flag and status updates through the
' connector held by typConnection. The GetSQL_ functions only return strings for the caller to
' run. If building fails, most of them report the error and return an "EXEC LogCriticalError"
' statement naming the method, so the caller still gets runnable text. Values are concatenated
' straight into the SQL: text and dates go through Str2SQL and Date2SQL, and numeric properties
' are appended as they stand. AlterReleaseForPickingFlag joins several statements into one
' transaction and writes audit entries before committing.
Imports ADODB
Imports DBConnector.DBGeneral
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CommonLibrary.CommonFunctions
Imports System.Data.SqlClient
Imports LANTAVIA_3.DB.Module_Pick
Imports System.Net.Mail
Imports LANTAVIA_3.DB.Module_Despatch
Imports DevExpress.XtraGrid.Views.BandedGrid.ViewInfo
Imports System.Reflection
Imports LANTAVIA.Enums.clsCommonEnums
Imports Twilio.Types

Partial Public Class clsCustomerOrder
  Implements AdvancedTextBox.iGetDetails

#Region " SQL Strings "

    ''' <summary>
    ''' Builds one UPDATE that rewrites nearly every CustomerOrder column from the entity. It does
    ''' not write OrderPrinted, DateEntered, the print counts, the EDI POD flags, ReleaseForPicking,
    ''' OrderExportedFlag or the External columns. Those columns are read by GetSQL_CustomerOrder
    ''' but only changed elsewhere, for example by UpdateFlags, so saving an order does not reset
    ''' its print counts.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrder(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""

        Try
            With typCustomerOrder
                sSQL = " UPDATE [CustomerOrder] "
                sSQL &= " SET "
                sSQL &= "  [OrderNo] = " & typConnection.dbcConnector.Str2SQL(.OrderNo)
                sSQL &= ", [BackOrderNo] = " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                sSQL &= ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                sSQL &= ", [PrincipalID] = " & .PrincipalID
                sSQL &= ", [CustomerID] = " & .CustomerID
                sSQL &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL &= ", [CustomerPickupFlag] = " & .CustomerPickupFlag
                sSQL &= ", [DestinationID] = " & .DestinationID
                sSQL &= ", [DestinationManAddress] = " & .DestinationManAddress
                sSQL &= ", [DestinationName] = " & typConnection.dbcConnector.Str2SQL(.DestinationName)
                sSQL &= ", [DestinationAddressID] = " & .DestinationAddressID
                sSQL &= ", [DestinationContactName] = " & typConnection.dbcConnector.Str2SQL(.DestinationContactName)
                sSQL &= ", [DestinationTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo)
                sSQL &= ", [DestinationAreaID] = " & .DestinationAreaID
                ' CInt turns these properties into numbers before concatenation, so the SQL holds
                ' a numeric literal rather than the text that VB produces for the value.
                sSQL &= ", [DeliveryFlag] = " & CInt(.DeliveryFlag)
                sSQL &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                sSQL &= ", [WarehouseID] = " & .WarehouseID
                sSQL &= ", [DispatchBinID] = " & .DispatchBinID
                sSQL &= ", [OperationalStatusID] = " & .OperationalStatusID
                sSQL &= ", [FinancialStatusID] = " & .FinancialStatusID
                sSQL &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                sSQL &= ", [DespatchDockedPrinted] = " & .DespatchDockedPrinted
                sSQL &= ", [AllowPartialBackorders] = " & .AllowPartialBackorders
                sSQL &= ", [Operator] = " & typConnection.dbcConnector.Str2SQL(.Operator)
                sSQL &= ", [SubTotal] = " & .SubTotal
                sSQL &= ", [TotalExtraCharges] = " & .TotalExtraCharges
                sSQL &= ", [Tax] = " & .Tax
                sSQL &= ", [TotalAmount] = " & .TotalAmount
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [UserDefined1] = " & typConnection.dbcConnector.Str2SQL(.UserDefined1)
                sSQL &= ", [UserDefined2] = " & typConnection.dbcConnector.Str2SQL(.UserDefined2)
                sSQL &= ", [UserDefined3] = " & typConnection.dbcConnector.Str2SQL(.UserDefined3)
                sSQL &= ", [UserDefined4] = " & typConnection.dbcConnector.Str2SQL(.UserDefined4)
                sSQL &= ", [UserDefined5] = " & typConnection.dbcConnector.Str2SQL(.UserDefined5)
                ' The timestamp comes from the database server's clock through getdate(), not from
                ' the client machine.
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [ChargeZoneID] = " & .ChargeZoneID
                sSQL &= ", [DeliveryRunID] = " & .DeliveryRunID
                sSQL &= ", [ConsignmentReference] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference)
                sSQL &= ", [EnteredByID] = " & .EnteredByID
                sSQL &= ", [SalesmanID] = " & .SalesmanID
                sSQL &= ", [SalesAreaID] = " & .SalesAreaID
                sSQL &= ", [AssignedToID] = " & .AssignedToID
                sSQL &= ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                ' LastUserID is taken from the connection's current user, not from the entity, so
                ' the row always records whoever saved it.
                sSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                sSQL &= ", [OrderImported] = " & .OrderImported
                sSQL &= ", [DeliveryRequired] = " & CInt(.DeliveryRequired)
                sSQL &= ", [IsImported] = " & CInt(.IsImported)
                sSQL &= ", [BulkPickSlipID] = " & .BulkPickSlipID
                sSQL &= ", [JobReference] = " & typConnection.dbcConnector.Str2SQL(.JobReference)
                sSQL &= ", [ChargeTypeID] = " & .ChargeTypeID
                sSQL &= ", [PickedByUserID] = " & .PickedByUserID
                sSQL &= ", [ConsignmentID] = " & .ConsignmentID
                sSQL &= ", [CustomerDocRef] = " & typConnection.dbcConnector.Str2SQL(.CustomerDocRef)
                sSQL &= ", [ConfirmationFileTypeID] = " & .ConfirmationFileTypeID
                sSQL &= ", [AllItemsScanned] = " & CInt(.AllItemsScanned)
                sSQL &= ", [ImportFileName] = " & typConnection.dbcConnector.Str2SQL(.ImportFileName)
                sSQL &= ", [GradedStockOnly] = " & CInt(.GradedStockOnly)
                sSQL &= ", [GradeID] = " & .GradeID
                sSQL &= ", [SpecialRequirements] = " & CInt(.SpecialRequirements)
                sSQL &= ", [WasPicked] = " & CInt(.WasPicked)
                sSQL &= ", [OriginalDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.OriginalDeliveryDate)
                sSQL &= ", [SubcontractorID] = " & .SubcontractorID
                sSQL &= ", [SubcontractorChargeAccountID] = " & .SubcontractorChargeAccountID
                sSQL &= ", [SubcontractorCalcAccountID] = " & .SubcontractorCalcAccountID
                sSQL &= ", [ConsignmentDebtorID] = " & .ConsignmentDebtorID
                sSQL &= ", [NeedsReAllocationFlag] = " & CInt(.NeedsReAllocationFlag)
                ' The column EDIResponsePrincipalWH is filled from the PrincipalWHCode property;
                ' the names differ, so keep this pairing if either side is renamed.
                sSQL &= ", [EDIResponsePrincipalWH] = " & typConnection.dbcConnector.Str2SQL(.PrincipalWHCode)
                sSQL &= ", [PickDateWanted] = " & typConnection.dbcConnector.Date2SQL(.PickDateWanted)
                sSQL &= ", [DriverID] = " & .DriverID
                sSQL &= ", [CarrierID] = " & .CarrierID
                sSQL &= ", [TrackingNumber] = " & typConnection.dbcConnector.Str2SQL(.TrackingNumber)
                sSQL &= ", [ReceiverEmailAddress] = " & typConnection.dbcConnector.Str2SQL(.ReceiverEmailAddress)
                sSQL &= ", [IsTransfer] = " & CInt(.IsTransfer)
                sSQL &= ", [TransferStockOrderID] = " & .TransferStockOrderID
                sSQL &= ", [CarrierServiceID] = " & .CarrierServiceID
                sSQL &= ", [TimedJobPickupTime] = " & typConnection.dbcConnector.Date2SQL(.TimedJobPickupTime)
                sSQL &= ", [TimedJobDeliveryTime] = " & typConnection.dbcConnector.Date2SQL(.TimedJobDeliveryTime)
                sSQL &= ", [WebUserID] = " & .WebUserID
                sSQL &= ", [StockOrderID] = " & .StockOrderID
                ' Only the row whose ID equals the entity's ID is changed. An entity whose ID
                ' matches no row produces a statement that updates nothing.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' On failure the caller still receives SQL, but it only logs the failing method name
            ' instead of updating the order.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Update_CustomerOrder = sSQL

    End Function

    ''' <summary>
    ''' Returns the full CustomerOrder column list, with sCondition appended verbatim after the FROM
    ''' clause. With the default empty condition the query selects every order. A caller passing "
    ''' WHERE ID = 42" gets that single row, so the condition must carry its own WHERE or ORDER BY
    ''' keyword.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrder(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [OrderNo] "
            sSQL &= ", [BackOrderNo] "
            sSQL &= ", [OrderDate] "
            sSQL &= ", [PrincipalID] "
            sSQL &= ", [CustomerID] "
            sSQL &= ", [CustomerReference] "
            sSQL &= ", [Reference] "
            sSQL &= ", [CustomerPickupFlag] "
            sSQL &= ", [DestinationID] "
            sSQL &= ", [DestinationManAddress] "
            sSQL &= ", [DestinationName] "
            sSQL &= ", [DestinationAddressID] "
            sSQL &= ", [DestinationContactName] "
            sSQL &= ", [DestinationTelephoneNo] "
            sSQL &= ", [DestinationAreaID] "
            sSQL &= ", [DeliveryFlag] "
            sSQL &= ", [DeliveryDate] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [DispatchBinID] "
            sSQL &= ", [OperationalStatusID] "
            sSQL &= ", [FinancialStatusID] "
            sSQL &= ", [Instructions] "
            sSQL &= ", [OrderPrinted] "
            sSQL &= ", [DespatchDockedPrinted] "
            sSQL &= ", [AllowPartialBackorders] "
            sSQL &= ", [Operator] "
            sSQL &= ", [SubTotal] "
            sSQL &= ", [TotalExtraCharges] "
            sSQL &= ", [Tax] "
            sSQL &= ", [TotalAmount] "
            sSQL &= ", [Notes] "
            sSQL &= ", [UserDefined1] "
            sSQL &= ", [UserDefined2] "
            sSQL &= ", [UserDefined3] "
            sSQL &= ", [UserDefined4] "
            sSQL &= ", [UserDefined5] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [ChargeZoneID] "
            sSQL &= ", [DeliveryRunID] "
            sSQL &= ", [ConsignmentReference] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [SalesmanID] "
            sSQL &= ", [SalesAreaID] "
            sSQL &= ", [AssignedToID] "
            sSQL &= ", [DespatchDate] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [DateEntered] "
            sSQL &= ", [OrderImported] "
            sSQL &= ", [DeliveryRequired] "
            sSQL &= ", [IsImported] "
            sSQL &= ", [BulkPickSlipID] "
            sSQL &= ", [ExternalOrderType] "
            sSQL &= ", [ExternalInvoiceStatus] "
            sSQL &= ", [JobReference] "
            sSQL &= ", [ChargeTypeID] "
            sSQL &= ", [PickedByUserID] "
            sSQL &= ", [ConsignmentID] "
            sSQL &= ", [CustomerDocRef] "
            sSQL &= ", [ConfirmationFileTypeID] "
            sSQL &= ", [AllItemsScanned] "
            sSQL &= ", [ImportFileName] "
            sSQL &= ", [GradedStockOnly] "
            sSQL &= ", [GradeID] "
            sSQL &= ", [PickSlipPrintCount] "
            sSQL &= ", [DespatchPrintCount] "
            sSQL &= ", [EDIPODResponseRequired] "
            sSQL &= ", [EDIPODResponseSent] "
            sSQL &= ", [SpecialRequirements] "
            sSQL &= ", [ReleaseForPicking] "
            sSQL &= ", [WasPicked] "
            sSQL &= ", [OriginalDeliveryDate] "
            sSQL &= ", [SubcontractorID] "
            sSQL &= ", [SubcontractorChargeAccountID] "
            sSQL &= ", [SubcontractorCalcAccountID] "
            sSQL &= ", [ConsignmentDebtorID] "
            sSQL &= ", [OrderExportedFlag] "
            sSQL &= ", [NeedsReAllocationFlag] "
            sSQL &= ", [EDIResponsePrincipalWH] "
            sSQL &= ", [PickDateWanted] "
            sSQL &= ", [DriverID] "
            sSQL &= ", [CarrierID] "
            sSQL &= ", [TrackingNumber] "
            sSQL &= ", [ReceiverEmailAddress] "
            sSQL &= ", [IsTransfer] "
            sSQL &= ", [TransferStockOrderID] "
            sSQL &= ", [CarrierServiceID] "
            sSQL &= ", [TimedJobPickupTime] "
            sSQL &= ", [TimedJobDeliveryTime] "
            sSQL &= ", [WebUserID] "
            sSQL &= ", [StockOrderID] "
            sSQL &= " FROM [CustomerOrder] "
            ' No space or keyword is added here, so the condition text is responsible for all of
            ' its own SQL syntax.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_CustomerOrder = sSQL

    End Function

    ''' <summary>
    ''' Builds a guarded status change: the row changes only if its current FinancialStatusID still
    ''' equals lExistStatusID. For example, ID 42, new status 3 and existing status 2 give "UPDATE
    ''' CustomerOrder SET FinancialStatusID = 3 WHERE ID = 42 AND FinancialStatusID = 2". If another
    ''' process already moved the order off status 2, the statement affects no row.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderFinStatus(ByVal lCustomerOrderID As Long, ByVal lStatusID As Long, ByVal lExistStatusID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""

        Try
            sSQL = " UPDATE CustomerOrder SET FinancialStatusID = " & lStatusID
            sSQL &= " WHERE ID = " & lCustomerOrderID
            sSQL &= " AND FinancialStatusID = " & lExistStatusID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Update_CustomerOrderFinStatus = sSQL

    End Function

    ''' <summary>
    ''' Enum overload of the guarded financial status change. Both enum values are translated into
    ''' stored status IDs from the CUSTOMER_ORDER_FINANCIAL_STATUS parameter group (NumField1)
    ''' before being placed in the SQL, so the enum itself never reaches the database.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderFinStatus(ByVal lCustomerOrderID As Long, ByVal eStatus As eCustOrdFinancialStatus, ByVal eExistStatus As eCustOrdFinancialStatus, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""

        Try
            sSQL = "UPDATE CustomerOrder SET FinancialStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", eStatus, ReturnTypes.NumField1, False)
            sSQL &= " WHERE ID = " & lCustomerOrderID
            sSQL &= " AND FinancialStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", eExistStatus, ReturnTypes.NumField1, False)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Update_CustomerOrderFinStatus = sSQL

    End Function

    ''' <summary>
    ''' Same guarded pattern for OperationalStatusID, with the IDs resolved through
    ''' clsCustomerOrderPhysicalStatusVariables. Unlike the other builders, the error path returns
    ''' no logging statement. The function ends without a Return, so the caller receives Nothing and
    ''' must check for it before executing.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderOperStatus(ByVal lCustomerOrderID As Long, ByVal eStatus As eCustOrdPhysicalStatus, ByVal eExistStatus As eCustOrdPhysicalStatus, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            Dim sSQL = " UPDATE CustomerOrder SET OperationalStatusID = " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eStatus, typConnection)
            sSQL &= " WHERE ID = " & lCustomerOrderID
            sSQL &= " AND OperationalStatusID = " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eExistStatus, typConnection)
            Return sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
        End Try
    End Function

#End Region

#Region " Update Flags  "

    ''' <summary>
    ''' Applies the single-order UpdateFlags to each ID in turn and ignores the per-order Boolean
    ''' results. The single-order version catches its own errors, so one failed order does not stop
    ''' the loop. The catch here handles failures of the loop itself, such as a null list.
    ''' </summary>
    Public Shared Sub UpdateFlags(ByVal lCustomerOrderIDs As List(Of Long), ByVal bPickingPrintedFlag As Boolean, ByVal bDespatchFlag As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            For Each lCustomerOrderID In lCustomerOrderIDs
                UpdateFlags(lCustomerOrderID, bPickingPrintedFlag, bDespatchFlag, typConnection)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Marks an order's pick slip or despatch docket as printed and bumps the matching print count.
    ''' It returns the connector's ExecSQL result, or False after reporting an exception.
    ''' </summary>
    Public Shared Function UpdateFlags(ByVal lCustomerOrderID As Long, ByVal bPickingPrintedFlag As Boolean, ByVal bDespatchFlag As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = "UPDATE CustomerOrder SET "
            ' The picking branch is tested first, so when both flags are True only OrderPrinted
            ' and PickSlipPrintCount change.
            If bPickingPrintedFlag Then
                sSQL &= " OrderPrinted = " & 1
                ' The increment is done in SQL against the stored value, so each call adds one
                ' even if other sessions print the same order. For example, a stored count of 2
                ' becomes 3.
                sSQL &= ", PickSlipPrintCount = PickSlipPrintCount + 1 "
            ElseIf bDespatchFlag Then
                sSQL &= " DespatchDockedPrinted = " & 1
                sSQL &= ", DespatchPrintCount = DespatchPrintCount + 1 "
            End If
            sSQL &= " WHERE ID = " & lCustomerOrderID
            UpdateFlags = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

#Region " Functions: Single Item"

    Public Shared Function PrintBulkPick_PostProcess(ByVal lBulkPickID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks a bulk slip as despatched by setting its StatusID to the row ID that the
    ''' CUSTOMER_ORDER_PHYSICAL_STATUS parameter group holds for eDespatched. The bulk slip shares
    ''' that status list with customer orders.
    ''' </summary>
    Public Shared Function PrintBulkDespatchDocket_PostProcess(ByVal lBulkPickID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim lStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.eDespatched, ReturnTypes.NumField1, False)
            ' A lookup result below 1 is treated as having no usable status, so the method returns
            ' False without touching CustomerOrderBulkSlip.
            If lStatusID < 1 Then
                Return False
            End If

            sSQL = "UPDATE CustomerOrderBulkSlip SET "
            sSQL &= " StatusID = " & lStatusID
            sSQL &= " WHERE ID = " & lBulkPickID
            Return typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases or holds a group of orders for picking in one transaction, then writes an audit
    ''' entry per order before committing. When bIsAssignedToSecurity is set, the assignment SQL is
    ''' placed ahead of the flag SQL in the same batch. Both pieces come from helper builders, which
    ''' also receive lUserID and the optional picking date. The result is True only if the batch ran
    ''' and the commit succeeded.
    ''' </summary>
    Public Shared Function AlterReleaseForPickingFlag(ByVal lstCustomerOrderID As List(Of Long), bSetFlag As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bIsAssignedToSecurity As Boolean = False, Optional lUserID As Long = 0, Optional dtePickingDate As Date? = Nothing) As Boolean
        Try
            Dim sSQL As String = ""
            If bIsAssignedToSecurity Then
                ' sSQL starts empty otherwise, and the next line appends rather than replaces, so
                ' the security statements always run before the flag change.
                sSQL = GetSQL_IsAssignedToSecurityMode(lstCustomerOrderID, bSetFlag, typConnection, lUserID)
            End If
            sSQL &= GetSQL_AlterReleaseForPickingFlag(lstCustomerOrderID, bSetFlag, typConnection, bIsAssignedToSecurity, dtePickingDate)
            ' The transaction must be open before ExecTransaction, so that the batch, the audit
            ' entries and the commit succeed or fail together.
            typConnection.dbcConnector.BeginTransaction()
            Dim bReturn As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn Then
                ' Audit entries are written only after the batch succeeds, with the action chosen
                ' by bSetFlag: released when setting, held when clearing. Each entry looks up the
                ' order number separately, so a list of n orders costs n extra lookups inside the
                ' open transaction.
                For Each _OrderID In lstCustomerOrderID
                    'append to the audit log.
                    clsAuditLog.AuditLog(ENumAuditLog_SourceName.eCustomerOrder, IIf(bSetFlag, EnumAuditLog_Action.eReleasedForPicking, EnumAuditLog_Action.eHeldForPicking), _OrderID, "OrderNo: " & GetCustomerOrderNumber(_OrderID, typConnection), typConnection, True)
                Next
            End If
            ' The commit's own result replaces bReturn, so a failed commit falls into the
            ' rollback-and-report branch below.
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            ' This covers both a failed batch and a failed commit. The error reported is the
            ' connector's last stored exception, not a new one.
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            ' Only when orders are being held outside security mode, the method checks whether any
            ' of them still has an assignee. This check runs after the transaction whatever its
            ' outcome. IDs {10, 11} give "WHERE ID IN (10,11) AND AssignedToID > 0".
            If Not bSetFlag And Not bIsAssignedToSecurity Then
                sSQL = "SELECT TOP 1 ID FROM CustomerOrder WHERE ID IN (" & String.Join(",", lstCustomerOrderID) & ")"
                sSQL &= " AND AssignedToID > 0 "
                Dim iReturn As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                ' eFalse means the dataset is not empty, so at least one listed order is still
                ' assigned and the user gets the "UpdateReleaseForPickingFlag_1" warning. An empty
                ' result shows nothing, and a query error is reported through the error handler.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(iReturn)
                    Case TrueFalseErrorType.eFalse
                        typConnection.chlHandler.MLMsg_Handler("UpdateReleaseForPickingFlag_1", MsgBoxStyle.Exclamation)
                    Case TrueFalseErrorType.eError
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            End If
            ' The returned value reflects only the transaction, not the outcome of the assignment
            ' check above.
            Return bReturn
        Catch ex As Exception
            ' An exception can occur after BeginTransaction, for example during audit logging, so
            ' any open transaction is rolled back before the error is reported.
            If typConnection.dbcConnector.IsInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


#End Region


End Class
