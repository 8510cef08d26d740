' Runs a customer order's automatic despatch and pick-slip consolidation, plus a repick queue that
' moves unpicked reservations off over-reserved stock rows. EnsureOrdersArePicked walks the given
' orders on its own cloned connection. Part-picked orders go through AutoDespatch, which allocates
' stock, checks it with EnsurePickFaceHasSufficientStock and saves the order as ready to despatch.
' Orders that fail, or that await stock, are split off for pick slips, and the rest may be grouped
' by ConsolidateOrders before AllOrdersProcessed reports the outcome. Separately,
' StartProcessRepickQueue drives ProcessRepickQueue, then RePickOverReservedStock,
' GetOverReservedRecords and ProcessProdWHBatchBin for each queued order, deleting queue entries
' that succeed.
Imports System.IO
Imports System.Text
Imports CentralHandlerLibrary.IHandler
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Business
Imports System.Text.RegularExpressions

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Raised at the end of an EnsureOrdersArePicked run that reaches it without an exception; it
    ''' carries the remaining orders, the orders needing pick slips, the consignments, both printer
    ''' names and the bulk slips created or found.
    ''' </summary>
    Public Event AllOrdersProcessed As AllOrdersProcessedEventHandler
    ''' <summary>
    ''' True while EnsureOrdersArePicked is running; it is cleared after its Try block, so an error
    ''' also resets it.
    ''' </summary>
    Private _bProcessingOrders As Boolean
    Public ReadOnly Property CurrentProcessingOrders() As Boolean
        Get
            Return _bProcessingOrders
        End Get
    End Property
    ''' <summary>
    ''' Changes lstCustomerOrderIDs in place: orders sent to pick slips are removed, and when
    ''' consolidation runs, orders put on or already on a bulk slip are removed too. OrderProcessed
    ''' is raised once per input order.
    ''' </summary>
    Public Sub EnsureOrdersArePicked(lstCustomerOrderIDs As List(Of Long), typConnection As IConnectionVars, sPickSlipPrinterName As String, sLabelPrinterName As String, dicCustOrderConsignments As Dictionary(Of Long, Long), typRePriceConsignment As IRepriceConsignment)
        ' All order work runs on a connector cloned from the caller's and opened here, sharing the
        ' caller's handler, processor and parameters; it is rolled back, closed and disposed at
        ' the end.
        Dim typConnection2 As New clsConnectionVars
        Try
            Dim lCustomerOrderStatus, lCustomerOrderID As Long
            Dim lstBulkPickSlips As New List(Of Long)
            _bProcessingOrders = True
            typConnection2.dbcConnector = typConnection.dbcConnector.Clone
            typConnection2.dbcConnector.OpenConnection()
            typConnection2.chlHandler = typConnection.chlHandler
            typConnection2.mlpProcessor = typConnection.mlpProcessor
            typConnection2.prmParameters = typConnection.prmParameters

            'Check the order line items and batch Details, pick with stock first come first served
            'Partially Picked Can build from the Despatch Routine

            For Each lCustomerOrderID In lstCustomerOrderIDs
                lCustomerOrderStatus = GetCustomerOrderStatus(lCustomerOrderID, typConnection2)
                ' The stored status ID is mapped to its enum through the parameter table; any
                ' status not listed below leaves the order untouched and still in the list.
                Select Case clsParamVar.GetEnum(typConnection2, "CUSTOMER_ORDER_PHYSICAL_STATUS", lCustomerOrderStatus, ReturnTypes.NumField1, False)
                    Case eCustOrdPhysicalStatus.PartPicked, eCustOrdPhysicalStatus.PARTIALLY_PICKED_IN_QUEUE
                        ' A part-picked order that cannot be auto-despatched, including one whose
                        ' stock check fails, needs a pick slip instead.
                        If Not AutoDespatch(lCustomerOrderID, typConnection2, typRePriceConsignment) Then
                            lstBulkPickSlips.Add(lCustomerOrderID)
                        End If
                    Case eCustOrdPhysicalStatus.AWAITING_STOCK
                        lstBulkPickSlips.Add(lCustomerOrderID)
                End Select
                RaiseEvent OrderProcessed(Me, New EventArgs)
            Next
            ' The removals happen after the loop because removing items from a list inside a For
            ' Each over it throws. Example: orders 10 (part picked, despatched), 11 (awaiting
            ' stock) and 12 (other status) leave lstBulkPickSlips {11} and lstCustomerOrderIDs
            ' {10, 12}.
            For Each lID As Long In lstBulkPickSlips
                lstCustomerOrderIDs.Remove(lID)
            Next
            Dim lstBulkPickSlipsCreated As New List(Of Long)
            ' Consolidation is gated by a client preference and runs on the caller's connection,
            ' not the clone.
            If clsClientPreferences.GetClientPrefDefaultID("CONSOLIDATE_ON_PRINT", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ConsolidateOrders(lstBulkPickSlipsCreated, lstCustomerOrderIDs, typConnection)
            End If
            RaiseEvent AllOrdersProcessed(Me, lstCustomerOrderIDs, lstBulkPickSlips, dicCustOrderConsignments, sPickSlipPrinterName, sLabelPrinterName, lstBulkPickSlipsCreated)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Cleanup runs whether or not the Try block failed; anything still uncommitted on the
        ' clone is rolled back before it is closed and disposed.
        _bProcessingOrders = False
        If Not typConnection2.dbcConnector Is Nothing Then
            If Not typConnection2.dbcConnector.ConnectionStatus = EConnectStatusType.ecsDisconnected Then
                typConnection2.dbcConnector.RollbackTransaction()
                typConnection2.dbcConnector.CloseDatabase()
                typConnection2.dbcConnector.Dispose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Treats every line as shipped in full, allocates stock to each line, and counts any quantity
    ''' left uncovered. The result is the stock check's outcome, replaced by UpdateCustomerOrder's
    ''' result when every line was fully covered. An exception before the stock check leaves it
    ''' False, and the error goes to the handler.
    ''' </summary>
    Private Function AutoDespatch(lCustomerOrderID As Long, typConnection As IConnectionVars, typRePriceConsignment As IRepriceConsignment) As Boolean
        Try
            Dim typBatchDetail As cls_CustomerOrderBatchDetail = Nothing
            Dim typOrder As cls_CustomerOrder = Nothing
            Dim typOrderLine As cls_CustomerOrderLine = Nothing
            typOrder = GetCustomerOrder(lCustomerOrderID, typConnection)
            Dim dtsOrderLines As DataSet = clsCustomerOrderLine.GetCustomerLines(typOrder, typConnection)
            Dim dtsBatchDetail As DataSet = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typOrder, typConnection)
            Dim lLine As Integer
            Dim dStockRemain As Decimal
            Dim dTotalQty As Decimal
            ' Loads the order's extra charges onto typOrder so they travel with it into
            ' UpdateCustomerOrder.
            clsCustomerOrderExtraCharges.PopulateCustomerExtraCharges(clsCustomerOrderExtraCharges.GetCustomerExtraChargesDataset(typOrder, typConnection), typOrder, typConnection)
            Dim bGradedStockOnly As Boolean = (typOrder.GradedStockOnly = YesNoType.Yes)
            Dim dvBatchDetails As New DataView(dtsBatchDetail.Tables(0))
            ' The dataset rows get QtyShipped = QtyOrdered first, because AutoPopulateBins is
            ' handed this column name and this row's QtyShipped as the quantity to allocate.
            For Each dtrRow As DataRow In dtsOrderLines.Tables(0).Rows
                dtrRow("QtyShipped") = dtrRow("QtyOrdered")
            Next

            For lLine = 0 To dtsOrderLines.Tables(0).Rows.Count - 1
                typOrderLine = clsCustomerOrderLine.Populate_CustomerOrderLine(dtsOrderLines, typConnection, lLine)
                typOrderLine.QtyShipped = typOrderLine.QtyOrdered
                typOrder.CustomerOrderLines.Add(typOrderLine)
                ' The returned value is taken as the quantity still uncovered for this line; zero
                ' means fully allocated.
                dStockRemain = clsProductWarehouseBatchBin.AutoPopulateBins(dtsOrderLines, dtsBatchDetail, lLine, dtsOrderLines.Tables(0)(lLine)("QtyShipped"), typOrder.WarehouseID, Today, "CustomerOrderLineID", "QtyShipped", typOrder.PrincipalID, typConnection, False, False, typOrder.GradeID, bGradedStockOnly, Nothing)

                ' When the principal allows pick slips without stock, the shortfall is booked as a
                ' short-stock batch line and counted as covered. If that line sits in bin -99, the
                ' later stock check, run with bShortStockFails True, fails the order.
                If dStockRemain > 0 And typOrder.Principal.AllowPickSlipWithoutStock = YesNoType.Yes Then
                    clsProductWarehouseBatchBin.PopulateShortStockBinLine(dtsOrderLines, dtsBatchDetail, lLine, dStockRemain, typOrder.WarehouseID, Today, "CustomerOrderLineID", "QtyShipped", typOrder.PrincipalID, typConnection)
                    dStockRemain = 0
                End If
                ' Batch details are copied onto the order line only when the line is fully
                ' covered, so a short line carries no batch details into the save.
                If dStockRemain = 0 Then
                    dvBatchDetails.Table.AcceptChanges()
                    ' Shows only the batch-detail rows of the line at index lLine, which are then
                    ' read by view index i.
                    dvBatchDetails.RowFilter = "CustomerOrderLineID = " & typOrder.CustomerOrderLines(lLine).ID
                    For i As Integer = 0 To dvBatchDetails.Count - 1
                        With typOrder.CustomerOrderLines(lLine)
                            typBatchDetail = clsCustomerOrderBatchDetail.Populate_CustomerOrderBatchDetail(dvBatchDetails, typConnection, i)
                            .BatchDetailLines.Add(typBatchDetail)
                            ' Each distinct non-zero PackageID gets exactly one package line on
                            ' the order, however many batch details share it.
                            If typBatchDetail.PackageID > 0 Then
                                If Not typOrder.PackageLines.Exists(Function(X) X.PackageID = typBatchDetail.PackageID) Then
                                    typOrder.PackageLines.Add(New cls_CustomerOrderPackage)
                                    typOrder.PackageLines(typOrder.PackageLines.Count - 1).PackageID = typBatchDetail.PackageID
                                End If
                            End If
                        End With
                    Next
                End If
                ' Sums the uncovered quantity over all lines. Example: shortfalls of 0 and 3 give
                ' 3, so the order is not set ready to despatch.
                dTotalQty += dStockRemain
            Next
            ' Short-stock rows count as failures here, so an order relying on stock that is not
            ' there goes back to the caller's pick-slip list.
            AutoDespatch = EnsurePickFaceHasSufficientStock(typOrder, typConnection, True, False, True)
            If AutoDespatch AndAlso dTotalQty = 0 Then
                ' The READY_TO_DESPATCH enum is turned back into its parameter ID before the order
                ' is saved.
                typOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.READY_TO_DESPATCH, ReturnTypes.NumField1, False)
                AutoDespatch = UpdateCustomerOrder(typOrder, False, False, typConnection, typRePriceConsignment)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' True when each stock row the order's batch lines take from still holds what they take
    ''' (SOHQty at least the sum of their SOHQtyShipped); with bShortStockFails a batch line booked to
    ''' the short-stock location (bin -99, no stock) fails it too. bX and bY are kept for the
    ''' callers' shape and not read. False on an error.
    ''' </summary>
    Private Shared Function EnsurePickFaceHasSufficientStock(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars, ByVal bShortStockFails As Boolean,
                                                             Optional ByVal bX As Boolean = False, Optional ByVal bY As Boolean = False) As Boolean
        Try
            ' Keyed by stock row ID, so quantities taken by different lines add up. Example: lines
            ' taking 4 and 5 from row 7 need SOHQty of at least 9 there.
            Dim dicTaken As New Dictionary(Of Long, Double)
            For Each typLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                If typLine.BatchDetailLines Is Nothing Then Continue For
                For Each typBatch As cls_CustomerOrderBatchDetail In typLine.BatchDetailLines
                    ' Batch lines with no stock row or nothing taken place no demand.
                    If typBatch.ProdWHBatchBinID <= 0 OrElse typBatch.SOHQtyShipped = 0 Then Continue For
                    dicTaken(typBatch.ProdWHBatchBinID) = If(dicTaken.ContainsKey(typBatch.ProdWHBatchBinID), dicTaken(typBatch.ProdWHBatchBinID), 0) + CDbl(typBatch.SOHQtyShipped)
                Next
            Next
            For Each kvpTaken As KeyValuePair(Of Long, Double) In dicTaken
                Dim typStock As cls_WMS_ProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(kvpTaken.Key, typConnection)
                ' The short-stock test comes first, so a bin -99 row passes on any quantity when
                ' bShortStockFails is False.
                If typStock.BinLocationID = -99 Then
                    If bShortStockFails Then Return False
                ElseIf typStock.ID = 0 OrElse typStock.SOHQty < kvpTaken.Value Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Groups orders that are not yet on a bulk slip by principal, warehouse, destination address
    ''' and name. Each group of two or more gets a new bulk slip and leaves lstOrders, and the slip
    ''' ID goes into lstBulkPickSlipsCreated. A second pass then removes orders that already held a
    ''' slip and records those slip IDs once each. An empty list returns at once, and errors go to
    ''' the handler.
    ''' </summary>
    Private Sub ConsolidateOrders(ByRef lstBulkPickSlipsCreated As List(Of Long), lstOrders As List(Of Long), typConnection As IConnectionVars)
        Try
            If lstOrders.Count = 0 Then Exit Sub
            Dim strSQLBuilder As New StringBuilder
            Dim dtsBulkSlips As DataSet
            Dim lOrderID As Long
            Dim strOrdersNeedingBulkSlip() As String
            Dim typCustomerOrderBulkSlip As cls_CustomerOrderBulkSlip
            Dim lstIDs As New List(Of Long)
            'Create Bulk PickSlips
            strSQLBuilder.AppendLine("WITH Orders_CTE as (SELECT ID FROM ")
            strSQLBuilder.AppendLine("(VALUES(")
            strSQLBuilder.Append(lstOrders(0))
            strSQLBuilder.Append(")")
            For Each lID As Long In lstOrders
                If Not lID = lstOrders(0) Then
                    strSQLBuilder.Append(", (" & lID & ")")
                End If
            Next
            strSQLBuilder.AppendLine(") as Lines(ID)) ")
            strSQLBuilder.AppendLine("SELECT * FROM (")
            strSQLBuilder.AppendLine("   SELECT CustomerOrder.PrincipalID, CustomerOrder.DestinationAddressID, CustomerOrder.DestinationName, COUNT(*) AS NumOrders, CustomerOrder.WarehouseID ")
            ' FOR XML PATH joins the group's order IDs as ", 5, 8"; STUFF drops the first
            ' character, leaving " 5, 8". ISNULL turns an empty join into a single space, which
            ' STUFF reduces to an empty string.
            strSQLBuilder.AppendLine("   , STUFF(ISNULL((SELECT ', ' + CAST(InnerOrder.ID  AS Varchar(10))")
            strSQLBuilder.AppendLine("     FROM CustomerOrder AS InnerOrder")
            strSQLBuilder.AppendLine("     INNER JOIN Orders_CTE ON Orders_CTE.ID = InnerOrder.ID")
            strSQLBuilder.AppendLine("	    WHERE InnerOrder.PrincipalID = CustomerOrder.PrincipalID")
            strSQLBuilder.AppendLine("           AND InnerOrder.WarehouseID = CustomerOrder.WarehouseID")
            strSQLBuilder.AppendLine("           AND InnerOrder.DestinationAddressID = CustomerOrder.DestinationAddressID ")
            strSQLBuilder.AppendLine("           AND InnerOrder.DestinationName = CustomerOrder.DestinationName")
            strSQLBuilder.AppendLine("           AND InnerOrder.BulkPickSlipID = 0")
            strSQLBuilder.AppendLine("			FOR XML PATH('')),' '),1,1,'') AS Orders")
            strSQLBuilder.AppendLine("  FROM CustomerOrder")
            strSQLBuilder.AppendLine("  INNER JOIN Orders_CTE ON Orders_CTE.ID = CustomerOrder.ID ")
            strSQLBuilder.AppendLine("  WHERE BulkPickSlipID = 0 ")
            strSQLBuilder.AppendLine("  GROUP BY CustomerOrder.PrincipalID, CustomerOrder.WarehouseID, CustomerOrder.DestinationAddressID, CustomerOrder.DestinationName")
            ' Single orders are excluded, so a lone order never gets a bulk slip.
            strSQLBuilder.AppendLine(") AS Lines WHERE NumOrders > 1 ")
            dtsBulkSlips = typConnection.dbcConnector.GetDataSet(strSQLBuilder.ToString)
            For Each dtrRow As DataRow In dtsBulkSlips.Tables(0).Rows
                ' Splitting " 5, 8" on commas gives " 5" and " 8"; Val skips the leading spaces
                ' and yields 5 and 8.
                strOrdersNeedingBulkSlip = dtrRow("Orders").ToString.Split(",")
                typCustomerOrderBulkSlip = New cls_CustomerOrderBulkSlip
                typCustomerOrderBulkSlip.WarehouseID = CLng(dtrRow("WarehouseID"))
                typCustomerOrderBulkSlip.PrincipalID = CLng(dtrRow("PrincipalID"))
                ' The UPDATE uses the ID left on the slip object by the insert; if the insert
                ' fails, the group's orders stay in lstOrders.
                If clsCustomerOrderBulkSlip.InsertCustomerOrderBulkSlip(typCustomerOrderBulkSlip, typConnection) Then
                    strSQLBuilder.Clear()
                    lstIDs.Clear()
                    strSQLBuilder.AppendLine("UPDATE CustomerOrder SET BulkPickSlipID = " & typCustomerOrderBulkSlip.ID & " WHERE ID IN(")
                    For Each sID As String In strOrdersNeedingBulkSlip
                        lOrderID = CLng(Val(sID))
                        lstIDs.Add(lOrderID)
                    Next
                    strSQLBuilder.AppendLine(String.Join(Of Long)(",", lstIDs))
                    strSQLBuilder.AppendLine(")")
                    ' Orders leave lstOrders and the slip is recorded only when the UPDATE
                    ' succeeds.
                    If typConnection.dbcConnector.ExecSQL(strSQLBuilder.ToString) Then
                        For Each lOrderID In lstIDs
                            lstOrders.Remove(lOrderID)
                        Next
                        lstBulkPickSlipsCreated.Add(typCustomerOrderBulkSlip.ID)
                    End If
                End If
            Next
            ' Orders that already had a BulkPickSlipID were skipped by the grouping query; they
            ' are removed here, and their slip IDs are added without duplicates.
            If lstOrders.Count > 0 Then
                strSQLBuilder.Clear()
                strSQLBuilder.AppendLine("SELECT CustomerOrder.ID, CustomerOrder.BulkPickSlipID FROM CustomerOrder")
                strSQLBuilder.AppendLine("INNER JOIN (VALUES(")
                strSQLBuilder.Append(lstOrders(0))
                strSQLBuilder.Append(")")
                For Each lID As Long In lstOrders
                    If Not lID = lstOrders(0) Then
                        strSQLBuilder.Append(", (" & lID & ")")
                    End If
                Next
                strSQLBuilder.AppendLine(") as Lines(ID) ON Lines.ID = CustomerOrder.ID")
                strSQLBuilder.AppendLine("WHERE BulkPickSlipID > 0")
                dtsBulkSlips = typConnection.dbcConnector.GetDataSet(strSQLBuilder.ToString)
                For Each dtrRow As DataRow In dtsBulkSlips.Tables(0).Rows
                    lstOrders.Remove(CLng(dtrRow("ID")))
                    If (lstBulkPickSlipsCreated.Contains(CLng(dtrRow("BulkPickSlipID"))) = False) Then
                        lstBulkPickSlipsCreated.Add(CLng(dtrRow("BulkPickSlipID")))
                    End If
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the IDs of confirmation-file-type parameter rows whose FlagField1 is not 1. The list
    ''' is empty when there are none or the query fails; after an exception the function falls
    ''' through and returns Nothing.
    ''' </summary>
    Public Shared Function GetConfirmationFileTypes(ByVal typConnection As IConnectionVars) As List(Of Long)
        Try
            Dim strSQL As String = ""
            Dim dstParamRecord As DataSet
            Dim lstConfirmations As New List(Of Long)
            typConnection.dbcConnector.ClearErrorException()
            strSQL = "SELECT * FROM PARAM WHERE PARAM = 'Customer_Order_Confirmation_File_Type' AND FlagField1 <> 1 "
            dstParamRecord = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstParamRecord)

                Case TrueFalseErrorType.Is_False
                    For Each dtrParam As DataRow In dstParamRecord.Tables(0).Rows
                        lstConfirmations.Add(CLng(dtrParam("ID")))
                    Next
                Case TrueFalseErrorType.Is_True, TrueFalseErrorType.Error_Occured
            End Select
            Return lstConfirmations
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Sets each ByRef flag to True when the order has an import exception of the matching
    ''' duplicate type. It never sets a flag to False, so callers must initialise both.
    ''' </summary>
    Public Shared Sub IsDuplicateImportExceptionType(ByVal typCustomerOrder As cls_CustomerOrder, ByRef bDuplicateImportRefernce As Boolean, ByRef bDuplicateImportCustomerReference As Boolean, ByVal typConnection As IConnectionVars)

        Try

            Dim sSQL As String = ""
            Dim dstExceptionTypes As DataSet
            ' Both exception type IDs are looked up by code in the parameter table and read
            ' through Val, so a missing value gives 0.
            Dim lDuplicateImportExceptionTypeID As Long = Val(clsParamVar.GetValue(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", ReturnTypes.Code, "DUPLICATE_REFERNCE_EXCEPTION", ReturnTypes.ID, False, False))
            Dim lDuplicateCustomerRefImportExceptionTypeID As Long = Val(clsParamVar.GetValue(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", ReturnTypes.Code, "DUPLICATE_CUSTOMER_REFERENCE_EXCEPTION", ReturnTypes.ID, False, False))
            typConnection.dbcConnector.ClearErrorException()
            sSQL = "Select CustomerOrderID, CustomerOrderImportExceptionTypeID From [CustomerOrderImportExceptions] Where CustomerOrderID =  " & typCustomerOrder.ID
            dstExceptionTypes = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstExceptionTypes)

                Case TrueFalseErrorType.Is_False
                    For Each dtrExceptionTypes As DataRow In dstExceptionTypes.Tables(0).Rows
                        Dim lCustomerOrderImportExceptionTypeID As Long = CDbl(Val(dtrExceptionTypes("CustomerOrderImportExceptionTypeID")))
                        If lCustomerOrderImportExceptionTypeID = lDuplicateImportExceptionTypeID Then
                            bDuplicateImportRefernce = True
                        End If
                        If lCustomerOrderImportExceptionTypeID = lDuplicateCustomerRefImportExceptionTypeID Then
                            bDuplicateImportCustomerReference = True
                        End If
                    Next
                Case TrueFalseErrorType.Is_True, TrueFalseErrorType.Error_Occured
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#Region "'ProcessRepickQeue'"
    ''' <summary>
    ''' Raised at the end of every StartProcessRepickQueue call, including after errors.
    ''' </summary>
    Public Event ProcessingComplete As EventHandler
    ''' <summary>
    ''' Runs the repick queue, then closes the database and disposes the caller's connection, so the
    ''' connection cannot be reused afterwards. When the connector is already gone, or no error
    ''' handler is available, the problem is written to the Windows Application event log, and the
    ''' event source is created first if it does not exist.
    ''' </summary>
    Public Sub StartProcessRepickQueue(typConnection As IConnectionVars)
        Try
            ProcessRepickQueue(typConnection)
            If typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim oEventLog As EventLog = New EventLog("Application", ".", "LANTAVIA")
                oEventLog.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod.Name & vbNewLine & My.Application.Info.DirectoryPath & vbNewLine & " Connection was already disposed", EventLogEntryType.Error)

            End If

        Catch ex As Exception
            ' Without a handler, the message records whether typConnection itself was present,
            ' along with the full exception text.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim strADEEventLogMessage As String = ""
                strADEEventLogMessage = System.Reflection.MethodBase.GetCurrentMethod.Name & vbNewLine & My.Application.Info.DirectoryPath & vbNewLine & " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    strADEEventLogMessage &= " is not nothing "
                Else
                    strADEEventLogMessage &= " is nothing "
                End If
                strADEEventLogMessage &= String.Format(", error received is: {0}{1}", Environment.NewLine, ex.ToString)
                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim oEventLog As EventLog = New EventLog("Application", ".", "LANTAVIA")
                oEventLog.WriteEntry(strADEEventLogMessage, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If
        End Try
        RaiseEvent ProcessingComplete(Me, New EventArgs)
    End Sub
    ''' <summary>
    ''' Reads the queue in ID order. A query error is reported and stops the run. Each entry whose
    ''' order repicks successfully is deleted, and failed entries stay for a later run.
    ''' </summary>
    Public Shared Sub ProcessRepickQueue(typConnection As IConnectionVars)
        Try
            Dim strSql As String = ""
            Dim dtsRePickLines As DataSet
            strSql = "SELECT * FROM PDA_RepickQueue ORDER BY ID"
            dtsRePickLines = typConnection.dbcConnector.GetDataSet(strSql)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsRePickLines) = TrueFalseErrorType.Error_Occured Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If
            For Each dtr As DataRow In dtsRePickLines.Tables(0).Rows
                If clsCustomerOrder.RePickOverReservedStock(CLng(dtr("CustomerOrderID")), typConnection) Then
                    typConnection.dbcConnector.ExecSQL("DELETE FROM PDA_RepickQueue WHERE ID = " & dtr("ID"))
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' A Nothing list from GetOverReservedRecords (query error) gives False, and an empty list
    ''' gives True. Otherwise over-reserved rows are processed in order, stopping at the first
    ''' failure. Example: with rows 3 and 7, if 3 fails then 7 is not tried and the result is False.
    ''' </summary>
    Public Shared Function RePickOverReservedStock(lAlteredCustomerOrderID As Long, typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim lstProdWHBatchBins As List(Of Long) = GetOverReservedRecords(lAlteredCustomerOrderID, typConnection)
            If lstProdWHBatchBins Is Nothing Then Return False
            If lstProdWHBatchBins.Count = 0 Then Return True
            For Each lProdWHBatchBin As Long In lstProdWHBatchBins
                bResult = ProcessProdWHBatchBin(lProdWHBatchBin, typConnection)
                If Not bResult Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Repicks an over-reserved stock row (ReservedQty above SOHQty): unpicked reservations on it,
    ''' latest orders first, move whole to other rows of the same stock (principal, product,
    ''' warehouse, batch, grade and dates) with room for them, until the excess is gone. In its own
    ''' transaction. True when nothing is over-reserved any more; False (the queue entry stays) when
    ''' no other row can take the rest or on a failure.
    ''' </summary>
    Private Shared Function ProcessProdWHBatchBin(lProdWHBatchBinID As Long, typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim typBin As cls_WMS_ProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(lProdWHBatchBinID, typConnection)
            If typBin Is Nothing OrElse typBin.ID = 0 Then Return False
            ' Example: ReservedQty 12 and SOHQty 8 give an excess of 4; zero or less means nothing
            ' needs to move.
            Dim dExcess As Double = CDbl(typBin.ReservedQty) - CDbl(typBin.SOHQty)
            If dExcess <= 0 Then Return True

            ' Dates in year 1900 or earlier are sent as DBNull; a Nothing Serial_Batch is sent as
            ' an empty string.
            Dim htParameters As New Hashtable From {{"@ProdWHBatchBinID", lProdWHBatchBinID}, {"@PrincipalID", typBin.PrincipalID}, {"@ProductID", typBin.ProductID},
                                                    {"@WarehouseID", typBin.WarehouseID}, {"@GradeID", typBin.GradeID}, {"@Serial_Batch", If(typBin.Serial_Batch, "")},
                                                    {"@UseByDate", If(typBin.UseByDate.Year > 1900, CObj(typBin.UseByDate), DBNull.Value)},
                                                    {"@MfgDate", If(typBin.MfgDate.Year > 1900, CObj(typBin.MfgDate), DBNull.Value)}}
            ' Newest orders, then newest batch lines, are moved first.
            Dim dtsReservations As DataSet = typConnection.dbcConnector.GetDataSet("SELECT ID, SOHQtyShipped FROM CustomerOrderBatchDetail WHERE ProdWHBatchBinID = @ProdWHBatchBinID" &
                                                                                   " AND PickedFlag = 0 AND SOHQtyShipped > 0 ORDER BY CustomerOrderID DESC, ID DESC", "Table", htParameters)
            ' Dates equal to Date.MinValue match NULL columns instead of the parameter.
            ' BinLocationID > 0 keeps short-stock rows out, and rows are offered in BinLocationID
            ' order.
            Dim sSameStock As String = " WHERE ID <> @ProdWHBatchBinID AND PrincipalID = @PrincipalID AND ProductID = @ProductID" &
                                       " AND WarehouseID = @WarehouseID AND GradeID = @GradeID AND BinLocationID > 0 " &
                                       " AND Serial_Batch = @Serial_Batch" &
                                       If(typBin.UseByDate = Date.MinValue, " AND UseByDate IS NULL ", " AND UseByDate = @UseByDate") &
                                       If(typBin.MfgDate = Date.MinValue, " AND MfgDate IS NULL ", " AND MfgDate = @MfgDate") &
                                       " AND SOHQty - ReservedQty > 0 ORDER BY BinLocationID "
            Dim dtsOtherRows As DataSet = typConnection.dbcConnector.GetDataSet("SELECT ID, SOHQty - ReservedQty AS FreeQty FROM WMS_ProdWHBatchBin " & sSameStock, "Table", htParameters)
            ' Returns False when either there is nothing to move or no other row has free stock,
            ' and also on a query error.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsReservations) <> TrueFalseErrorType.False OrElse
               typConnection.dbcConnector.DatasetIsEmpty(dtsOtherRows) <> TrueFalseErrorType.False Then Return False

            Dim lstFree As New List(Of KeyValuePair(Of Long, Double))
            For Each rowOther As DataRow In dtsOtherRows.Tables(0).Rows
                lstFree.Add(New KeyValuePair(Of Long, Double)(CLng(rowOther("ID")), CDbl(rowOther("FreeQty"))))
            Next
            Dim sbSQL As New StringBuilder
            Dim htMoves As New Hashtable
            For Each rowReservation As DataRow In dtsReservations.Tables(0).Rows
                If dExcess <= 0 Then Exit For
                Dim dQty As Double = CDbl(rowReservation("SOHQtyShipped"))
                ' First fit: a reservation moves whole, to the first row whose remaining free
                ' quantity covers it, and is never split. Example: free A 3, B 10; reservations 5
                ' then 4 both go to B, leaving B with 1 free.
                Dim iTarget As Integer = lstFree.FindIndex(Function(kvpRow) kvpRow.Value >= dQty)
                ' A reservation too large for any row is skipped, and smaller later ones may still
                ' move.
                If iTarget < 0 Then Continue For
                Dim lTargetID As Long = lstFree(iTarget).Key
                lstFree(iTarget) = New KeyValuePair(Of Long, Double)(lTargetID, lstFree(iTarget).Value - dQty)
                ' Each move adds four parameters, so suffixes run 0, 4, 8 and stay unique across
                ' the batch.
                Dim sMove As String = CStr(htMoves.Count)
                sbSQL.AppendLine("UPDATE CustomerOrderBatchDetail SET ProdWHBatchBinID = @TargetID" & sMove & " WHERE ID = @ReservationID" & sMove)
                htMoves.Add("@TargetID" & sMove, lTargetID)
                htMoves.Add("@ReservationID" & sMove, CLng(rowReservation("ID")))
                sbSQL.AppendLine("UPDATE [WMS_ProdWHBatchBin] SET [ReservedQty] = [ReservedQty] - @Qty" & sMove & " WHERE [ID] = @FromBinID" & sMove)
                sbSQL.AppendLine("UPDATE [WMS_ProdWHBatchBin] SET [ReservedQty] = [ReservedQty] + @Qty" & sMove & " WHERE [ID] = @TargetID" & sMove)
                htMoves.Add("@Qty" & sMove, dQty)
                htMoves.Add("@FromBinID" & sMove, lProdWHBatchBinID)
                ' The loop stops once the excess is covered. Example: an excess of 6 becomes 1
                ' after a 5 moves and -3 after a 4 moves.
                dExcess -= dQty
            Next
            ' No reservation fitted anywhere, so nothing is written.
            If sbSQL.Length = 0 Then Return False

            ' All moves run in one transaction; a failed execution or commit rolls back.
            typConnection.dbcConnector.BeginTransaction()
            bResult = typConnection.dbcConnector.ExecTransaction(sbSQL.ToString, htMoves)
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If Not bResult Then typConnection.dbcConnector.RollbackTransaction()
            ' Even after a good commit, the result is False if excess remains, so the queue entry
            ' is kept while the moves stay committed.
            If bResult Then bResult = (dExcess <= 0)
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Returns the distinct stock rows used by this order's batch details whose ReservedQty exceeds
    ''' SOHQty. It returns Nothing on a query error and an empty list when there are none; after an
    ''' exception, whatever IDs were gathered so far are returned.
    ''' </summary>
    Private Shared Function GetOverReservedRecords(lCustomerOrderID As Long, typConnection As IConnectionVars) As List(Of Long)
        Dim lstIDs As New List(Of Long)
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT DISTINCT WMS_ProdWHBatchBin.ID FROM WMS_ProdWHBatchBin "
            strSQL &= " INNER JOIN CustomerOrderBatchDetail ON CustomerOrderBatchDetail.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID "
            strSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID "
            strSQL &= " WHERE WMS_ProdWHBatchBin.ReservedQty > WMS_ProdWHBatchBin.SOHQty "
            strSQL &= " AND CustomerOrder.ID = " & lCustomerOrderID
            Dim dtsRecords As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRecords)
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case TrueFalseErrorType.Is_True
                    Return lstIDs
            End Select
            For Each dtr As DataRow In dtsRecords.Tables(0).Rows
                lstIDs.Add(CLng(dtr("ID")))
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstIDs
    End Function

#End Region
End Class
