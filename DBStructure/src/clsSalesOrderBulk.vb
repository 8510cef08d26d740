' Saves a batch of sales orders and removes deleted lines inside one database transaction, so
' either all changes commit or none do. SaveBulkDetails drives the work: it opens the transaction,
' then for each order locks and updates or inserts the header, then writes its lines through
' SaveOrderLines, and finally processes the deleted lines with DeleteOrderLine. Every helper runs
' its SQL through ExecTransaction on the same connector and returns a Boolean, and the first False
' stops the chain and leads to a rollback. Commitments are rolled back under the order's old
' status before an update and reapplied under the current status once the lines are written.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' Holds only Shared members. SaveBulkDetails is the public entry point, and the private functions
''' are steps that must run inside the transaction it opens.
''' </summary>
Public Class clsSalesOrderBulk

#Region "Save Bulk"

    ''' <summary>
    ''' Returns True only when every header, line and deletion succeeded and the commit went
    ''' through. With two empty lists it only begins and commits the transaction. Inserted orders
    ''' get their new database ID written back into the list.
    ''' </summary>
    Public Shared Function SaveBulkDetails(ByVal lstOrders As List(Of cls_SalesOrder),
                                            ByVal lstDeletedLines As List(Of cls_SalesOrderLine),
                                            ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim blnPassed As Boolean
            Dim sMessage As String = ""
            Dim iCounter As Integer
            Dim lLockTypeID As Long

            ' Looks up the lock type ID used for record-lock checks on existing orders. The
            ' numeric search value is passed as a string.
            lLockTypeID = CLng(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Numeric, CStr(91), SearchParam_SortByTypes.None))

            ' If BeginTransaction fails, blnPassed stays False, both loops are skipped, and the
            ' rollback and error report below still run.
            blnPassed = typConnection.dbcConnector.BeginTransaction
            If blnPassed Then
                'Save Order Headers
                For iCounter = 0 To lstOrders.Count - 1
                    'set DeliveryDate by definition same as the despatch date
                    If lstOrders(iCounter).SalesOrderLines.Count = 1 Then
                        ' Only single-line orders have the header date overwritten. Orders with
                        ' two or more lines keep the DeliveryDate they were given.
                        lstOrders(iCounter).DeliveryDate = lstOrders(iCounter).SalesOrderLines(0).DespatchDate
                    End If

                    ' An ID above zero marks an order that already exists in the database. Zero or
                    ' a negative ID means a new order, which is inserted and then receives its
                    ' identity.
                    If lstOrders(iCounter).ID > 0 Then
                        ' Any CheckLock result other than True, including Error, is treated as a
                        ' failed lock. The message names the order number, and the loop then
                        ' stops, so later orders are not saved.
                        If clsRecordLock.CheckLock(lLockTypeID, lstOrders(iCounter).ID, True, typConnection, sMessage, "", 0) <> TrueFalseErrorType.True Then
                            typConnection.chlHandler.MLMsg_Handler("clsSalesOrderBulk_1", MsgBoxStyle.Exclamation, lstOrders(iCounter).OrderNo)
                            blnPassed = False
                        End If

                        If blnPassed Then blnPassed = UpdateSaleOrderHeader(lstOrders(iCounter), typConnection)
                    Else
                        ' After a successful insert typSalesOrder.ID holds the new identity, which
                        ' SaveOrderLines then copies onto each line.
                        blnPassed = InsertSalesOrderHeader(lstOrders(iCounter), typConnection)
                    End If
                    'Save Order Lines
                    If blnPassed Then blnPassed = SaveOrderLines(lstOrders(iCounter), typConnection)
                    ' The first failure ends the loop. The remaining orders are skipped and
                    ' everything already written is rolled back below.
                    If Not blnPassed Then Exit For
                Next
            End If

            'Delete Lines
            If blnPassed Then
                ' Deletions run only after all orders are saved. This lets DeleteOrderLine count
                ' lines and recompute totals against the freshly written rows.
                For iCounter = 0 To lstDeletedLines.Count - 1
                    blnPassed = DeleteOrderLine(lstDeletedLines(iCounter), typConnection)
                    If Not blnPassed Then Exit For
                Next
            End If

            ' The commit is attempted only if every earlier step passed. A failed commit falls
            ' through to the rollback like any other failure.
            If blnPassed Then blnPassed = typConnection.dbcConnector.CommitTransaction
            If Not blnPassed Then
                typConnection.dbcConnector.RollbackTransaction()
                ' Reports the connector's last stored exception, because the failures on this path
                ' come back as False rather than being thrown.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            Return blnPassed
        Catch ex As Exception
            ' An exception from any step also rolls back the whole batch.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Private Shared Function InsertSalesOrderHeader(ByVal typSalesOrder As cls_SalesOrder,
                                                   ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim strSql As String = ""
            strSql += "DECLARE @OrderNo as nvarchar(20)" + vbNewLine
            strSql += "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber("SALES_ORDER", typConnection, "", "", False, "", 0, False) & ")" & vbNewLine
            strSql += clsSalesOrder.GetSQL_Insert_SalesOrder(typSalesOrder, typConnection, False)

            InsertSalesOrderHeader = typConnection.dbcConnector.ExecTransaction(strSql)
            If InsertSalesOrderHeader Then
                ' Identity is read immediately after the insert, before any other statement can
                ' change it.
                typSalesOrder.ID = typConnection.dbcConnector.Identity
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prepends the rollback of commitments using _OrigOperationalStatusID, the status the order
    ''' had when it was loaded. This releases the old commitments before the header status changes.
    ''' SaveOrderLines later reapplies them under the new OperationalStatusID.
    ''' </summary>
    Private Shared Function UpdateSaleOrderHeader(ByVal typSalesOrder As cls_SalesOrder,
                                                  ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim strSql As String = ""
            strSql = clsSalesOrderLine.GetSQL_RollbackCommitments(typSalesOrder.ID, 0, typSalesOrder._OrigOperationalStatusID, typConnection, True, False) & vbNewLine
            With typSalesOrder
                strSql += "UPDATE SalesOrder SET " + vbNewLine
                strSql &= "  [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate) & vbNewLine
                strSql &= ", [CustomerID] = " & .CustomerID & vbNewLine
                strSql &= ", [WarehouseID] = " & .WarehouseID & vbNewLine
                strSql &= ", [OperationalStatusID] = " & .OperationalStatusID & vbNewLine
                strSql &= ", [FinancialStatusID] = " & .FinancialStatusID & vbNewLine
                ' LastUpdated comes from the server clock, and LastUserID comes from the handler's
                ' current user.
                strSql += ", [LastUpdated] = getdate() " + vbNewLine
                strSql &= ", [LastUserID] = " & typConnection.chlHandler.UserID & vbNewLine
                strSql &= ", [TaxExemptFlag]  = " & .TaxExemptFlag & vbNewLine
                strSql &= ", [TaxExempt] = " & typConnection.dbcConnector.Str2SQL(.TaxExempt) & vbNewLine
                strSql &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate) & vbNewLine
                ' These pieces join into "WHERE [ID] = <id>", so only the one order row is
                ' updated.
                strSql += " WHERE "
                strSql += " [ID] "
                strSql += " = "
                strSql &= .ID
            End With

            UpdateSaleOrderHeader = typConnection.dbcConnector.ExecTransaction(strSql)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each line it sets SalesOrderID, then updates the line if it has an ID or inserts it
    ''' otherwise. It refreshes recent products and order totals after each line. After the loop it
    ''' renumbers all lines of the order and reapplies commitments.
    ''' </summary>
    Private Shared Function SaveOrderLines(ByVal typSalesOrder As cls_SalesOrder,
                                           ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim blnPassed As Boolean = True
            Dim sSQL As String = ""
            Dim iCounter As Integer


            For iCounter = 0 To typSalesOrder.SalesOrderLines.Count - 1
                ' This must run after the header is saved, so the lines of a new order receive the
                ' ID that was just inserted.
                typSalesOrder.SalesOrderLines(iCounter).SalesOrderID = typSalesOrder.ID
                If typSalesOrder.SalesOrderLines(iCounter).ID > 0 Then
                    sSQL = GetSQL_UpdateOrderLine(typSalesOrder.SalesOrderLines(iCounter), typConnection)
                Else
                    sSQL = clsSalesOrderLine.GetSQL_Insert_SalesOrderLine(typSalesOrder.SalesOrderLines(iCounter), typConnection)
                End If

                blnPassed = typConnection.dbcConnector.ExecTransaction(sSQL)
                With typSalesOrder.SalesOrderLines(iCounter)
                    ' Recent products are refreshed only when the quantity or product changed. For
                    ' example, if the product changed from 5 to 8, product 8 is refreshed and then
                    ' product 5 (its original ID is above zero). If only the quantity changed,
                    ' just the current product is refreshed.
                    If blnPassed And (._OrigQtyOrdered <> .QtyOrdered Or ._OrigProductID <> .ProductID) Then
                        'save recent products
                        blnPassed = clsSalesOrderLine.AddRecentProduct(.ProductID, typSalesOrder.WarehouseID, typConnection, -1)
                        If blnPassed And .ProductID <> ._OrigProductID And ._OrigProductID > 0 Then
                            blnPassed = clsSalesOrderLine.AddRecentProduct(._OrigProductID, typSalesOrder.WarehouseID, typConnection, -1)
                        End If
                    End If
                End With
                ' Totals are recomputed after each line, so the header stays in step as the loop
                ' goes. With no lines the loop body never runs and totals are not touched here.
                If blnPassed Then blnPassed = UpdateOrderTotals(typSalesOrder.ID, typConnection)
                If Not blnPassed Then Exit For
            Next

            If blnPassed Then
                ' Numbers the lines with a variable-assignment UPDATE, where each row's LineNumber
                ' becomes the running counter plus one. @LineNo is nvarchar, so it is cast to
                ' bigint on each step. Three lines become 1, 2 and 3, in the order the server
                ' updates the rows.
                sSQL = " DECLARE @LineNo NVarChar(50) " + vbNewLine
                sSQL += " SET @LineNo = 0 " + vbNewLine
                sSQL += " UPDATE SalesOrderLine " + vbNewLine
                sSQL += " 	SET @LineNo = [LineNumber] = CAST(@LineNo AS Bigint) + 1 " + vbNewLine
                sSQL += " WHERE [SalesOrderID] = " & typSalesOrder.ID & vbNewLine & vbNewLine

                blnPassed = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Reapplies commitments under the current status, pairing with the rollback at the
            ' start of UpdateSaleOrderHeader.
            If blnPassed Then blnPassed = clsSalesOrderLine.ReApplyCommittments(typSalesOrder.ID, typSalesOrder.OperationalStatusID, typConnection)

            Return blnPassed
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the UPDATE text for one existing line. Numeric values use default string conversion,
    ''' and only DespatchDate is formatted through Date2SQL. If building the text throws, the
    ''' function instead returns a statement that executes LogCriticalError with the method name,
    ''' and the caller runs that.
    ''' </summary>
    Private Shared Function GetSQL_UpdateOrderLine(ByVal typLine As cls_SalesOrderLine,
                                                   ByVal typConnection As IConnectionVars) As String
        Dim strSql As String = ""
        Try

            With typLine
                strSql = " UPDATE [SalesOrderLine] "
                strSql += " SET "
                strSql &= "  [ProductID] = " & .ProductID
                strSql &= ", [ProductUOMID] = " & .ProductUOMID
                strSql &= ", [QtyOrdered] = " & .QtyOrdered
                strSql &= ", [SOHQtyOrdered] = " & .SOHQtyOrdered
                strSql &= ", [UnitCost] = " & .UnitCost
                strSql &= ", [TaxID] = " & .TaxID
                strSql &= ", [ExciseID] = " & .ExciseID
                strSql &= ", [ExciseUnit] = " & .ExciseUnit
                strSql &= ", [ExciseRate] = " & .ExciseRate
                strSql &= ", [TaxRate] = " & .TaxRate
                strSql &= ", [Tax] = " & .Tax
                strSql &= ", [LineExtension] = " & .LineExtension
                strSql &= ", [LineTotal] = " & .LineTotal
                strSql &= ", [SOHQuantity] = " & .SOHQuantity
                strSql &= ", [DiscPercentage] = " & .DiscPercentage
                strSql &= ", [DiscountAmount] = " & .DiscountAmount
                strSql &= ", [UnitPrice] = " & .UnitPrice
                strSql &= ", [UnitPriceInclTax] = " & .UnitPriceInclTax
                strSql &= ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                strSql &= ", [ManualPrice] = " & .ManualPrice
                strSql &= ", [CataloguePrice] = " & .CataloguePrice
                strSql &= ", [WarehouseID] = " & .WarehouseID
                strSql &= ", [ManualCost] = " & .ManualCost
                strSql &= ", [NonInventory] = " & .NonInventory
                strSql += " WHERE "
                strSql += " [ID] "
                strSql += " = "
                strSql &= .ID
            End With

        Catch ex As Exception
            strSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSql
    End Function

    ''' <summary>
    ''' SubTotal is the sum of LineExtension. Tax is line tax plus extra-charge tax, where ISNULL
    ''' makes a missing charge count as 0. TotalAmount also adds the stored TotalExtraCharges. For
    ''' example, extensions 100 and 50, line tax 15 and 7.5, charge tax 2 and TotalExtraCharges 10
    ''' give SubTotal 150, Tax 24.5 and TotalAmount 184.5.
    ''' </summary>
    Private Shared Function UpdateOrderTotals(ByVal lOrderID As Long,
                                              ByVal typConnection As IConnectionVars) As Boolean
        Try

            Dim strSql As String = ""
            strSql = "UPDATE SalesOrder SET SubTotal = Lines.SubTotal, Tax = Lines.Tax + ISNULL(Charges.Tax,0) " + vbNewLine
            strSql += " , TotalAmount = Lines.SubTotal + Lines.Tax + ISNULL(Charges.Tax,0) + TotalExtraCharges " + vbNewLine
            strSql += " FROM SalesOrder " + vbNewLine
            ' Because this is an INNER JOIN, an order with no lines matches no row and keeps its
            ' old totals.
            strSql += " INNER JOIN (SELECT SalesOrderID, SUM(LineExtension) AS SubTotal, SUM(Tax) AS Tax "
            strSql &= " FROM SalesOrderLine WHERE SalesOrderID = " & lOrderID & vbNewLine
            strSql += " GROUP BY SalesOrderID " + vbNewLine
            strSql += ") AS Lines ON Lines.SalesOrderID = SalesOrder.ID " + vbNewLine
            strSql &= " LEFT JOIN (SELECT SalesOrderID, SUM(Tax) AS Tax FROM SalesOrderExtraCharge WHERE SalesOrderID = " & lOrderID
            strSql += "GROUP BY SalesOrderID) AS Charges ON Charges.SalesOrderID = SalesOrder.ID " + vbNewLine
            strSql &= " WHERE SalesOrder.ID = " & lOrderID

            UpdateOrderTotals = typConnection.dbcConnector.ExecTransaction(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts the order's lines as they now stand in the database. With 0 it returns True, with 1
    ''' it cancels the whole order, and with more it deletes the line. The result is left False when
    ''' a lookup comes back empty or in error, and when an exception is caught.
    ''' </summary>
    Private Shared Function DeleteOrderLine(ByVal typOrderLine As cls_SalesOrderLine,
                                            ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT COUNT(ID) AS NumLines FROM SalesOrderLine WHERE SalesOrderID = " & typOrderLine.SalesOrderID
            Dim rsTmp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(rsTmp)
                Case TrueFalseErrorType.True
                    Exit Function
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                Case Else
            End Select

            If Val(rsTmp.Tables(0).Rows(0).Item("NumLines").ToString) = 0 Then
                Return True
            ElseIf rsTmp.Tables(0).Rows(0).Item("NumLines") = 1 Then
                'Can not delete last line of a transacion, so cancell the order
                DeleteOrderLine = clsSalesOrder.CancelSalesOrder(typOrderLine.SalesOrderID, typConnection, True, True)
            Else
                ' Reads the stored status rather than using the line object, so commitments are
                ' rolled back and reapplied under the same status.
                sSQL = "SELECT OperationalStatusID FROM SalesOrder WHERE ID = " & typOrderLine.SalesOrderID
                Dim rsStatus As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(rsStatus) <> TrueFalseErrorType.False Then Exit Function
                Dim lStatusID As Long = CLng(rsStatus.Tables(0).Rows(0).Item("OperationalStatusID"))
                sSQL = clsSalesOrderLine.GetSQL_RollbackCommitments(typOrderLine.SalesOrderID, 0, lStatusID, typConnection, True, False) & vbNewLine

                ' Batch details that reference the line are removed before the line itself.
                sSQL &= "DELETE FROM SalesOrderBatchDetail WHERE SalesOrderLineID = " & typOrderLine.ID & vbNewLine
                sSQL &= "DELETE FROM SalesOrderLine WHERE ID = " & typOrderLine.ID

                DeleteOrderLine = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' Here the line ID is passed to AddRecentProduct, where SaveOrderLines passes -1.
                ' The original product is used, since that is the one stored for the deleted line.
                If DeleteOrderLine Then
                    'save recent products
                    DeleteOrderLine = clsSalesOrderLine.AddRecentProduct(typOrderLine._OrigProductID, typOrderLine.WarehouseID, typConnection, typOrderLine.ID)
                End If
                If DeleteOrderLine Then DeleteOrderLine = clsSalesOrderLine.ReApplyCommittments(typOrderLine.SalesOrderID, lStatusID, typConnection)
                ' Totals are recomputed last, after the line is gone and commitments are restored.
                If DeleteOrderLine Then DeleteOrderLine = UpdateOrderTotals(typOrderLine.SalesOrderID, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region


End Class
