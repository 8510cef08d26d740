' Handles a customer order's assignment to a user, its membership of a bulk pick slip, its total
' and tax figures, and its link rows to packages. It also builds SQL fragments that work out how
' much shipped stock is still unpackaged. Every method is Shared and runs through the
' IConnectionVars passed in: dbcConnector for SQL and transactions, chlHandler for user messages
' and errors. The bulk-slip methods write the order and its slip in one transaction and audit-log
' the change before committing. RemoveFromBulkPick then calls CancelBulkPickIfEmpty, which cancels
' a slip left with no orders. GetSQL_PackageExtraJoins nests GetSQL_UnpackagedStock's query as a
' derived table inside a join.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports AdvancedTextBox

Partial Public Class clsCustomerOrder
  Implements iGetDetails

  ''' <summary>
  ''' Record-lock type id cached for UnlockCustomerOrder. Zero means it has not been looked up yet,
  ''' so the first unlock fills it and later unlocks reuse it.
  ''' </summary>
  Private Shared _lLockTypeID As Long

  Public Event OrderProcessed As OrderProcessedEventHandler


  ''' <summary>
  ''' Deletes every WMS_ProductBatch row tied to this order as a customer-order document. It calls
  ''' ExecTransaction and opens and commits no transaction itself. On an exception the error is
  ''' reported and the function returns its default value, False.
  ''' </summary>
  Private Shared Function RemoveProductBatchEntries(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Try

      Dim sSQL As String = ""

      sSQL = "DELETE FROM WMS_ProductBatch WHERE DocumentType = " & CLng(eWMS_DocumentType.CustomerOrder) & " AND DocumentID = " & typCustomerOrder.ID

      RemoveProductBatchEntries = typConnection.dbcConnector.ExecTransaction(sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)

    End Try

  End Function

  ''' <summary>
  ''' Clears the assigned user by writing 0. It uses ExecSQL, so it is not part of any transaction
  ''' opened by these methods, and it does no record-lock check.
  ''' </summary>
  Public Shared Function UnAssignOrder(ByVal lCustomerOrderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Try

      Dim sSQL As String

      sSQL = ""
      sSQL = " UPDATE CustomerOrder SET AssignedToID = 0, LastUpdated = GetDate() WHERE ID = " & lCustomerOrderID

      Return typConnection.dbcConnector.ExecSQL(sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Assigns many orders at once and skips any order that holds a record lock. Locked ids are
  ''' removed from the caller's own list, so the caller sees the list shrink afterwards. The
  ''' function returns False when nothing was left to update, even though no error occurred.
  ''' </summary>
  Public Shared Function AssignOrder(ByVal lstCustomerOrderIDs As List(Of Long), ByVal lUserID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bClearUser As Boolean = False) As Boolean

    Try
      Dim sSql As String = ""
      Dim bOK As Boolean

      Dim dsLockedRows As DataSet
      Dim sLockMessage As String = ""

      ' Passing bClearUser makes this an unassign: the orders are written with AssignedToID = 0
      ' whatever user id was passed.
      If bClearUser = True Then
        lUserID = 0
      End If

      'Get a list of locked Customer Orders
      sSql = "SELECT RecordLock.ReferenceID, RecordLock.ReferenceCode AS OrderNo, [User].[UserName] "
      sSql = sSql & " FROM RecordLock "
      sSql = sSql & " LEFT JOIN [User] ON [User].[ID] = RecordLock.UserID "
      ' The lock type comes from clsParamVar here rather than from the cached _lLockTypeID used by
      ' UnlockCustomerOrder.
      sSql = sSql & " WHERE RefTypeID = " & clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 33)
      sSql = sSql & " AND ReferenceID IN (" & String.Join(",", lstCustomerOrderIDs) & ")"

      dsLockedRows = typConnection.dbcConnector.GetDataSet(sSql)
      ' DatasetIsEmpty returns True when no rows came back (no locks), False when rows exist, and
      ' Error when the query failed.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dsLockedRows)
        Case LANTAVIA.Enums.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
          Return False
        Case LANTAVIA.Enums.TrueFalseErrorType.True
          'Skip
        Case LANTAVIA.Enums.TrueFalseErrorType.False
          ' Each locked order adds one line to the combined warning and is dropped from the
          ' update. For example, ids {10, 11, 12} with 11 locked show one "locked by" line, and
          ' only 10 and 12 are updated.
          For Each drRow As DataRow In dsLockedRows.Tables(0).Rows
            If sLockMessage <> "" Then sLockMessage = sLockMessage & vbNewLine
            sLockMessage = sLockMessage & typConnection.chlHandler.GetMLMessage("stdLockedBy", {drRow("OrderNo").ToString, drRow("UserName").ToString})
            lstCustomerOrderIDs.Remove(drRow("ReferenceID"))
          Next
      End Select
      If sLockMessage <> "" Then
        ' All locked orders are reported in a single message box, shown before the update runs.
        typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_14", MsgBoxStyle.Exclamation, New String() {sLockMessage})
      End If

      If lstCustomerOrderIDs.Count > 0 Then
        sSql = " UPDATE CustomerOrder SET AssignedToID = " & lUserID & ", LastUpdated = GetDate() WHERE ID IN ( " & String.Join(",", lstCustomerOrderIDs) & " )"
        bOK = typConnection.dbcConnector.ExecSQL(sSql)
      End If

      Return bOK

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Single-order form of AssignOrder. It checks no record locks and writes AssignedToID directly,
  ''' with 0 when bClearUser is set.
  ''' </summary>
  Public Shared Function AssignOrder(ByVal lCustomerOrderID As Long, ByVal lUserID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bClearUser As Boolean = False) As Boolean

    Try

      Dim sSql As String = ""

      If bClearUser = True Then
        lUserID = 0
      End If

      sSql = " UPDATE CustomerOrder SET AssignedToID = " & lUserID & ", LastUpdated = GetDate() WHERE ID =  " & lCustomerOrderID

      Return typConnection.dbcConnector.ExecSQL(sSql)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Takes an order off its bulk pick slip. The order must still be on lExpectedBulkPick, and the
  ''' slip must be either unassigned or completed. If the slip had one of the two looked-up
  ''' statuses, it may then be cancelled.
  ''' </summary>
  Public Shared Function RemoveFromBulkPick(ByVal lOrderID As Long, ByVal lExpectedBulkPick As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

    Dim bOK As Boolean

    Try
      Dim typOrder As cls_CustomerOrder = Nothing
      Dim typBulkSlip As cls_CustomerOrderBulkSlip = Nothing
      Dim sSQL As String = ""
      ' Status ids are resolved once up front, because they are compared with the slip's StatusID
      ' only after the transaction has finished.
      Dim lStatusIDOutstanding As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 3)
      Dim lStatusIDPicking As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 4)

      'Get the Customer Order Record
      typOrder = GetCustomerOrder(lOrderID, typConnection, True)

      'Validate Customer Order
      If typOrder.BulkPickSlipID <> lExpectedBulkPick Then
        ' The order is on a different slip than the caller expected, or on none, so nothing is
        ' changed.
        typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_3", MsgBoxStyle.Exclamation, {typOrder.OrderNo & "-" & typOrder.BackOrderNo})
        Return False
      End If

      'Get Slip
      typBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typOrder.BulkPickSlipID, typConnection)

      'Validate Bulkslip is Assigned / Complete
      If typBulkSlip.AssignedToID > 0 And typBulkSlip.StatusID <> clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 5) Then '5 - Completed
        ' A slip that a user is working on and that is not completed cannot lose orders. The
        ' message names that user.
        Dim typAssignedTo As cls_User = clsUser.GetUser(typBulkSlip.AssignedToID, typConnection)
        typConnection.chlHandler.MLMsg_Handler("CancelCustomerOrder_5", MsgBoxStyle.Exclamation, {typBulkSlip.SlipNumber, typAssignedTo.Username})
        Return False
      End If

      ' Both statements go in one batch. Clearing the order's slip and touching the slip's
      ' LastUpdated are therefore committed or rolled back together.
      sSQL = "UPDATE CustomerOrder SET BulkPickSlipID = 0, LastUpdated = GetDate(), LastUserID = " & typConnection.chlHandler.UserID & " WHERE ID = " & lOrderID & vbNewLine
      sSQL &= " UPDATE CustomerOrderBulkSlip SET LastUpdated = GetDate() WHERE ID = " & typOrder.BulkPickSlipID

      bOK = typConnection.dbcConnector.BeginTransaction()
      If bOK Then bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

      If bOK Then
        ' The audit entry is written between the batch and the commit, and only when the batch
        ' succeeded.
        clsAuditLog.AuditLog(LANTAVIA.Enums.ENumAuditLog_SourceName.seCustomerOrder, LANTAVIA.Enums.EnumAuditLog_Action.seCustomerOrder_RemovedFromBulkSlip, typOrder.ID, "Order No: " & typOrder.OrderNo & "-" & typOrder.BackOrderNo, typConnection)
      End If

      If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()

      If bOK = False Then
        ' Any failure in begin, execute or commit rolls back and reports the connector's last
        ' error.
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
      End If

      ' typBulkSlip.StatusID is the value read before the update. Only a slip in one of these two
      ' statuses is checked for emptiness and possibly cancelled.
      If bOK AndAlso (typBulkSlip.StatusID = lStatusIDOutstanding _
      Or typBulkSlip.StatusID = lStatusIDPicking) Then
        CancelBulkPickIfEmpty(typBulkSlip.ID, typConnection)
      End If

      Return bOK

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
    End Try

    Return bOK

  End Function

  ''' <summary>
  ''' Sets a slip's status to the looked-up cancelled id, but only when no customer order still
  ''' points at the slip. Errors are reported here rather than returned, so callers cannot tell
  ''' whether the slip was cancelled.
  ''' </summary>
  Public Shared Sub CancelBulkPickIfEmpty(ByVal lBulkPickSlipID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

    Try
      Dim bOK As Boolean = False
      Dim sSQL As String = ""
      Dim dsData As DataSet
      Dim lStatusIDCancelled As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 8)

      'Select the orders still on the slip.
      sSQL = String.Format("SELECT ID FROM CustomerOrder WHERE BulkPickSlipID = {0} ", lBulkPickSlipID)
      dsData = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)

        ' No orders remain on the slip, so it is cancelled in its own transaction, stamped with
        ' the current user.
        Case LANTAVIA.Enums.TrueFalseErrorType.True
          sSQL = String.Format("UPDATE CustomerOrderBulkSlip SET StatusID = {0}, LastUpdated = GetDate(), LastUserID = {1} WHERE ID = {2}", lStatusIDCancelled, typConnection.chlHandler.UserID, lBulkPickSlipID)
          bOK = typConnection.dbcConnector.BeginTransaction()
          If bOK Then bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
          If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
          If bOK = False Then
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
          End If

        ' A failed lookup leaves the slip unchanged and raises no message.
        Case LANTAVIA.Enums.TrueFalseErrorType.Error

        Case LANTAVIA.Enums.TrueFalseErrorType.False
          'Orders remain on the slip; cannot cancel.
      End Select

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
    End Try

  End Sub

  ''' <summary>
  ''' Puts an order on a bulk pick slip after a chain of checks. Each failed check shows its own
  ''' message and returns False before anything is written.
  ''' </summary>
  Public Shared Function AddToBulkPick(ByVal lOrderID As Long, lBulkPickSlipID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

    Dim bOK As Boolean

    Try
      Dim typCustomerOrder As cls_CustomerOrder = Nothing
      Dim typBulkSlip As cls_CustomerOrderBulkSlip = Nothing
      Dim typAssignedToUser As cls_User
      Dim sSQL As String = ""

      'Get the Customer Order Record
      typCustomerOrder = GetCustomerOrder(lOrderID, typConnection, True)

      'Validate Customer Order can be added to BulkPick Slip
      If Not typCustomerOrder.BulkPickSlipID = 0 Then
        typBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typCustomerOrder.BulkPickSlipID, typConnection)
        typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_6", MsgBoxStyle.Exclamation, {typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typBulkSlip.SlipNumber})
        Return False

      ElseIf Not typCustomerOrder.AssignedToID = 0 Then
        typAssignedToUser = clsUser.GetUser(typCustomerOrder.AssignedToID, typConnection)
        typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_9", MsgBoxStyle.Exclamation, {typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typAssignedToUser.Username})
        Return False
      End If

      'Get the Slip
      typBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lBulkPickSlipID, typConnection)

      'Validate Bulkslip can be assigned to
      Select Case clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typBulkSlip.StatusID)
        Case eCustOrdPhysicalStatus.Completed
          typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_8", MsgBoxStyle.Exclamation, {typBulkSlip.SlipNumber})
          Return False
        Case eCustOrdPhysicalStatus.Cancelled
          typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_7", MsgBoxStyle.Exclamation, {typBulkSlip.SlipNumber})
          Return False
      End Select
      ' A slip already assigned to a user is refused too, so orders are only added to slips nobody
      ' has taken.
      If typBulkSlip.AssignedToID > 0 Then
        typAssignedToUser = clsUser.GetUser(typBulkSlip.AssignedToID, typConnection)
        typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_10", MsgBoxStyle.Exclamation, {typBulkSlip.SlipNumber, typAssignedToUser.Username})
        Return False
      End If

      'Check Warehouse 
      If Not typCustomerOrder.WarehouseID = typBulkSlip.WarehouseID Then
        typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_11", MsgBoxStyle.Exclamation)
        Return False
      End If

      'Check Principal
      If (Not typBulkSlip.PrincipalID = 0) _
        AndAlso typCustomerOrder.PrincipalID <> typBulkSlip.PrincipalID Then
        typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_12", MsgBoxStyle.Exclamation)
        Return False
      End If

      'Check Destination
      If (Not typBulkSlip.ReceiverID = 0) _
        AndAlso typCustomerOrder.DestinationID <> typBulkSlip.ReceiverID Then
        typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_13", MsgBoxStyle.Exclamation)
        Return False
      End If


      ' The SET clause is built in pieces. The carrier and driver assignments must be appended
      ' before the WHERE text is added.
      sSQL = "UPDATE CustomerOrder SET BulkPickSlipID = " & lBulkPickSlipID & ", LastUpdated = GetDate() " & vbNewLine

      'ensure the carrier and driver get inserted onto the customer order header
      Dim typCustomerOrderBulkPick As cls_CustomerOrder = GetCustomerOrder("WHERE BulkPickSlipID = " & lBulkPickSlipID, typConnection, False)
      sSQL &= ", CarrierID = " & typCustomerOrderBulkPick.CarrierID & ", DriverID = " & typCustomerOrderBulkPick.DriverID & vbNewLine

      sSQL &= " WHERE ID = " & lOrderID & vbNewLine
      ' The slip's LastUpdated is touched in the same batch and transaction as the order update.
      sSQL &= "UPDATE CustomerOrderBulkSlip SET LastUpdated = GetDate() WHERE ID = " & lBulkPickSlipID

      bOK = typConnection.dbcConnector.BeginTransaction()
      If bOK Then bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

      If bOK Then
        clsAuditLog.AuditLog(LANTAVIA.Enums.ENumAuditLog_SourceName.seCustomerOrder, LANTAVIA.Enums.EnumAuditLog_Action.seCustomerOrder_AddedToBulkSlip, typCustomerOrder.ID, "Order No: " & typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typConnection)
      End If

      If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
      If bOK = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
      End If

      Return bOK

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
    End Try

    Return bOK

  End Function

  ''' <summary>
  ''' Fills the order object's SubTotal, TotalExtraCharges, Tax and TotalAmount in memory only;
  ''' nothing is saved. For example, subtotal 100, extras 20 and a default rate of 15 give tax 120 ×
  ''' 0.15 = 18 (before RoundNumber) and a total of 138.
  ''' </summary>
  Public Shared Function CalculateTotals(ByVal typCustomerOrder As cls_CustomerOrder,
                                         ByVal decSubTotal As Decimal,
                                         ByVal decExtraCharges As Decimal,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

    Dim bOK As Boolean = False

    Try
      ' Tax is charged on subtotal plus extra charges. The default rate is a percentage, hence the
      ' division by 100.
      Dim decTax As Decimal = ((decSubTotal + decExtraCharges) * (clsTax.GetDefaultTaxRate(typConnection) / 100))
      decTax = gcmlFunction.RoundNumber(decTax)
      Dim decTotal As Decimal = decSubTotal + decExtraCharges + decTax

      typCustomerOrder.SubTotal = decSubTotal
      typCustomerOrder.TotalExtraCharges = decExtraCharges
      typCustomerOrder.Tax = decTax
      typCustomerOrder.TotalAmount = decTotal
      bOK = True

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
    End Try

    Return bOK

  End Function

  '!<snippet>109</snippet>
  Public Shared Function GetSQL_PackageExtraJoins(ByVal lCustomerOrderID As Long,
                                                  ByVal lWarehouseID As Long,
                                                  ByVal lPrincipalID As Long,
                                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    ' Returns an INNER JOIN clause. The query it is appended to must already select from
    ' WMS_ProdWHBatchBin.
    Dim sSQL As String = ""

    Try

      sSQL = "INNER JOIN ( " & vbNewLine
      sSQL &= GetSQL_UnpackagedStock(lCustomerOrderID, lWarehouseID, lPrincipalID, typConnection)
      ' The unpackaged-stock query becomes the derived table JoinTable. It is matched to bin stock
      ' on product, principal, warehouse, bin and batch.
      sSQL &= " ) AS JoinTable ON JoinTable.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
      sSQL &= " AND JoinTable.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
      sSQL &= " AND JoinTable.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
      sSQL &= " AND JoinTable.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
      sSQL &= " AND JoinTable.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
      ' Dates are compared so that two NULLs count as a match; a plain = never matches NULL in
      ' SQL.
      sSQL &= " AND (JoinTable.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (JoinTable.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) "
      sSQL &= " AND (JoinTable.MfgDate = WMS_ProdWHBatchBin.MfgDate OR (JoinTable.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) "
      ' Lines whose shipped quantity is fully packed come out as 0 and are dropped, so only bins
      ' holding still-unpackaged stock remain.
      sSQL &= " AND JoinTable.Quantity <> 0 " & vbNewLine

    Catch ex As Exception
      ' On an exception the return value is an EXEC of LogCriticalError instead of join text.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
    End Try

    Return sSQL

  End Function

  '!<snippet>110</snippet>
  Public Shared Function GetSQL_UnpackagedStock(ByVal lCustomerOrderID As Long,
                                                  ByVal lWarehouseID As Long,
                                                  ByVal lPrincipalID As Long,
                                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    ' Builds a SELECT of each batch-detail line with a positive shipped quantity, less whatever
    ' this order has already put in packages that have not been despatched.
    Dim sSQL As String = ""

    Try

      sSQL = " SELECT "
      ' ISNULL makes a line with no matching package contents count its full shipped quantity. For
      ' example, 10 shipped with 4 packed gives 6, and 10 shipped with nothing packed gives 10.
      sSQL &= "  CustomerOrderBatchDetail.SOHQtyShipped - ISNULL(PackLines.Quantity,0) AS Quantity " & vbNewLine
      sSQL &= ", WMS_ProdWHBatchBin.ProductID " & vbNewLine
      ' Warehouse and principal are written in as the passed-in literals, not read from the rows,
      ' so every row carries the caller's values.
      sSQL &= ", " & lWarehouseID & " AS WarehouseID " & vbNewLine
      sSQL &= ", " & lPrincipalID & " AS PrincipalID " & vbNewLine
      sSQL &= ", WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
      sSQL &= ", CustomerOrderBatchDetail.GradeID " & vbNewLine
      sSQL &= ", CustomerOrderBatchDetail.SerialBatch " & vbNewLine
      sSQL &= ", CustomerOrderBatchDetail.UseByDate " & vbNewLine
      sSQL &= ", CustomerOrderBatchDetail.MfgDate " & vbNewLine
      sSQL &= " FROM CustomerOrderBatchDetail " & vbNewLine
      sSQL &= " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & vbNewLine

      ' Combine Picking Package lines
      sSQL &= " LEFT JOIN ( " & vbNewLine
      ' Package lines are summed per bin, product, batch, grade and dates, so each batch-detail
      ' row matches at most one total.
      sSQL &= "       SELECT SUM(WMS_PackageLine.Quantity) AS Quantity " & vbNewLine
      sSQL &= "           , WMS_PackageLine.ProductID " & vbNewLine
      sSQL &= "           , WMS_PackageLine.SerialBatch " & vbNewLine
      sSQL &= "           , WMS_PackageLine.GradeID " & vbNewLine
      sSQL &= "           , WMS_Package.BinLocationID " & vbNewLine
      sSQL &= "           , WMS_PackageLine.UseByDate " & vbNewLine
      sSQL &= "           , WMS_PackageLine.MfgDate " & vbNewLine
      sSQL &= "       FROM CustomerOrderPackage " & vbNewLine
      ' Only packages not yet despatched are counted against the shipped quantity.
      sSQL &= "       INNER JOIN WMS_Package ON (WMS_Package.ID = CustomerOrderPackage.PackageID AND WMS_Package.IsDespatched=0) " & vbNewLine
      sSQL &= "       LEFT JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
      sSQL &= "       WHERE CustomerOrderID = " & lCustomerOrderID & vbNewLine
      sSQL &= "       GROUP BY WMS_Package.BinLocationID, WMS_PackageLine.ProductID, WMS_PackageLine.SerialBatch" & vbNewLine
      sSQL &= "       , WMS_PackageLine.GradeID, WMS_PackageLine.UseByDate, WMS_PackageLine.MfgDate " & vbNewLine
      sSQL &= "   ) AS PackLines ON PackLines.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
      sSQL &= "   AND PackLines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
      sSQL &= "   AND PackLines.GradeID = WMS_ProdWHBatchBin.GradeID " & vbNewLine
      sSQL &= "   AND (PackLines.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (PackLines.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) "
      sSQL &= "   AND (PackLines.MfgDate = WMS_ProdWHBatchBin.MfgDate OR (PackLines.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) "
      ' A package total with bin 0 matches the line on any bin. Otherwise the bins must be equal.
      sSQL &= "   AND (PackLines.BinLocationID = WMS_ProdWHBatchBin.BinLocationID OR PackLines.BinLocationID = 0) " & vbNewLine

      sSQL &= " WHERE CustomerOrderBatchDetail.CustomerOrderID = " & lCustomerOrderID & vbNewLine
      sSQL &= " AND CustomerOrderBatchDetail.SOHQtyShipped > 0 " & vbNewLine

    Catch ex As Exception
      ' The same LogCriticalError fallback text as the join builder is returned here on an
      ' exception.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Inserts one CustomerOrderPackage row per package, each marked CreatedAfterDespatch = 1. It
  ''' stops at the first failed insert. Rows inserted before that failure are not removed here. An
  ''' empty list inserts nothing and returns False.
  ''' </summary>
  Public Shared Function SaveCustomerOrderPackages(ByVal lCustomerOrderID As Long, ByVal lstPackages As List(Of cls_WMS_Package), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

    Dim bOK As Boolean

    Try

      Dim sSQL As String = ""

      For X As Integer = 0 To lstPackages.Count - 1

        sSQL = "INSERT INTO CustomerOrderPackage(CustomerOrderID, PackageID, CreatedAfterDespatch)"
        sSQL &= " VALUES(" & lCustomerOrderID & ", " & lstPackages(X).ID & ", " & 1 & ")"

        ' ExecTransaction is used, but this method opens and commits no transaction itself.
        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
        If Not bOK Then Exit For

      Next

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
    End Try

    Return bOK

  End Function

  ''' <summary>
  ''' Releases the record lock held on this order. The lock type id is looked up once per process
  ''' and kept in _lLockTypeID.
  ''' </summary>
  Public Shared Sub UnlockCustomerOrder(ByVal lCustomerOrderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
    Try

      If _lLockTypeID = 0 Then
        _lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", , CStr(eRecordLockType.CustomerOrder))
      End If

      clsRecordLock.UnLockRecord(_lLockTypeID, lCustomerOrderID, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
    End Try
  End Sub

End Class
