' Builds the SQL and stock movements used when customer orders are shipped and picked from serial
' or batch stock. ProdWHBatchBin_CreateIfMissing makes sure a batch-bin record exists before
' picking. GetSQL_SaveCustomerOrderShipmentLines turns shipment-line rows into one SQL batch of
' detail inserts, followed by an update that sets the order's subcontractor. CreateNewSerial makes
' the serial an order asks for available in its bin: it first looks for that serial in another
' bin, and otherwise swaps it with other stock found by GetSQL_FindStockForSwap, posting the
' movements in one database transaction. Failures are reported through chlHandler and end as a
' False result or as a SQL string that runs the LogCriticalError procedure, not as thrown
' exceptions.
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports System.Text
Imports System.Net.Mail
Imports System.Data.SqlTypes
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Drawing.Text
Imports System.Data.OleDb
Imports CommonLibrary
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Partial Public Class clsServerQueue

#Region "ProdWhBatchBing"

    ''' <summary>
    ''' Returns True at once when CreateDefaultEntryIfMissing returns 0, and True with a logged
    ''' warning when it returns a positive value. Returns False when it returns a negative value or
    ''' throws.
    ''' </summary>
    Private Shared Function ProdWHBatchBin_CreateIfMissing(ByVal typProdWHBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim strMissingDetails As String = ""
            Dim lRtn As Long = clsProductWarehouseBatchBin.CreateDefaultEntryIfMissing(typProdWHBatchBin, typConnection)
            If lRtn = 0 Then Return True
            ' The details string is built only for a non-zero result and goes only into the log
            ' message.
            strMissingDetails = " ProdID:" & typProdWHBatchBin.ProductID
            strMissingDetails &= " PrincipalID:" & typProdWHBatchBin.PrincipalID
            strMissingDetails &= " BinID:" & typProdWHBatchBin.BinLocationID
            strMissingDetails &= " WarehouseID:" & typProdWHBatchBin.WarehouseID
            strMissingDetails &= " SerialBatch:" & typProdWHBatchBin.Serial_Batch
            strMissingDetails &= " GradeID:" & typProdWHBatchBin.GradeID
            ' The Year > 1 test leaves out a default Date (year 1), so unset dates do not appear
            ' in the message.
            If Not IsDBNull(typProdWHBatchBin.UseByDate) Then
                If typProdWHBatchBin.UseByDate.Year > 1 Then strMissingDetails &= " UseByDate:" & typProdWHBatchBin.UseByDate
            End If
            If Not IsDBNull(typProdWHBatchBin.MfgDate) Then
                If typProdWHBatchBin.MfgDate.Year > 1 Then strMissingDetails &= " MFGDate:" & typProdWHBatchBin.MfgDate
            End If
            ' A positive result is logged but still reaches the final Return True, so the caller
            ' goes on picking.
            If lRtn > 0 Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, "Warning Added BatchBin for Customer Order Picking:" & strMissingDetails)
            ElseIf lRtn < 0 Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, "Error, Invalid BatchBin for Picking:" & strMissingDetails)
                Return False
            End If
        Catch ex As Exception
            ' An exception is reported as critical and returns False, the same as an invalid
            ' batch-bin.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "Shipment Lines"

    ''' <summary>
    ''' Returns one SQL batch: an INSERT per shipment line, then at most one UPDATE of
    ''' CustomerOrder. bRePriceOrder is set True only when the dataset has rows. With no rows the
    ''' result is an empty string. On a lookup error or exception the result is only a
    ''' LogCriticalError call, and any inserts already built are dropped.
    ''' </summary>
    Private Shared Function GetSQL_SaveCustomerOrderShipmentLines(ByVal typConnection As IConnectionVars, ByVal dtsCustOrderShipLines As DataSet, ByRef bRePriceOrder As Boolean, ByVal lDebtorID As Long,
                                                             ByVal lSenderReceiverID As Long, lCustomerOrderID As Long) As String
        Try
            Dim sbSQL As New Text.StringBuilder
            ' Any result other than False (empty or error) skips all work, so nothing is appended.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCustOrderShipLines) = TrueFalseErrorType.False Then
                bRePriceOrder = True
                Dim decPackageWeight As Decimal

                For Each row As DataRow In dtsCustOrderShipLines.Tables(0).Rows
                    ' The package-type parameter supplies the default dimensions in NumField4,
                    ' NumField5 and NumField6.
                    Dim typPackageParam As cls_Param = clsParamVar.GetClass(typConnection, "PACKAGE_TYPE", row.Item("PackageTypeID"), False)
                    ' Weight per package is the line's total weight divided by its quantity, for
                    ' example Weight 12 and Qty 4 give 3. A quantity of zero or less gives 0,
                    ' which avoids dividing by zero.
                    If Val(row.Item("Qty").ToString) > 0 Then decPackageWeight = gcmlFunction.GetValue(row.Item("Weight"), 6) / row.Item("Qty") Else decPackageWeight = 0

                    ' Volume always comes from the package-type dimensions, not from the row's own
                    ' Length, Width or Height. For example, 100 × 50 × 40 with Qty 2 gives 400000,
                    ' divided by 1,000,000 gives 0.4.
                    Dim decMilliVolume As Decimal = ((typPackageParam.NumField4 * typPackageParam.NumField5 * typPackageParam.NumField6) * row.Item("Qty")) / 1000000

                    Dim decLength As Decimal
                    Dim decWidth As Decimal
                    Dim decHeight As Decimal

                    ' DirectCast needs these columns to hold Decimal values. DBNull becomes 0, and
                    ' the lines below then replace that 0 with the package-type dimension.
                    decLength = If(Not IsDBNull(row("Length")), DirectCast(row("Length"), Decimal), 0D)
                    decWidth = If(Not IsDBNull(row("Width")), DirectCast(row("Width"), Decimal), 0D)
                    decHeight = If(Not IsDBNull(row("Height")), DirectCast(row("Height"), Decimal), 0D)

                    If decLength = 0 Then decLength = typPackageParam.NumField4
                    If decWidth = 0 Then decWidth = typPackageParam.NumField5
                    If decHeight = 0 Then decHeight = typPackageParam.NumField6

                    sbSQL.Append(" INSERT INTO [OrderShipmentDetail] ")
                    sbSQL.Append(" ( ")
                    sbSQL.Append("  [ReferenceTypeID] ") '1
                    sbSQL.Append(", [ReferenceID] ") '2
                    sbSQL.Append(", [Qty] ") '3
                    sbSQL.Append(", [PackageTypeID] ") '4
                    sbSQL.Append(", [PackageWeight] ") '5
                    sbSQL.Append(", [TotalWeight] ") '6
                    sbSQL.Append(", [Length] ") '7
                    sbSQL.Append(", [Width] ") '8
                    sbSQL.Append(", [Height] ") '9
                    sbSQL.Append(", [Volume] ") '10
                    sbSQL.AppendLine(" ) ")

                    sbSQL.Append("VALUES(")
                    ' ReferenceTypeID is fixed at 14 and ReferenceID takes each row's
                    ' CustomerOrderID, so every line is linked to its order.
                    sbSQL.Append(14)
                    sbSQL.Append(", " & row("CustomerOrderID"))
                    sbSQL.Append(", " & row("Qty"))
                    sbSQL.Append(", " & row("PackageTypeID"))
                    sbSQL.Append(", " & decPackageWeight)
                    sbSQL.Append(", " & row("Weight"))
                    sbSQL.Append(", " & decLength)
                    sbSQL.Append(", " & decWidth)
                    sbSQL.Append(", " & decHeight)
                    sbSQL.Append(", " & decMilliVolume)
                    sbSQL.AppendLine(")")

                Next

                Dim strSQLSubcontractor As String = ""
                ' The carrier preference only matters below, when the debtor has no default
                ' subcontractor.
                Dim bDoNotRequireCarrier As Boolean = (clsClientPreferences.GetClientPrefYesNo("DO_NOT_REQUIRE_CARRIER", typConnection, YesNoType.No) = YesNoType.Yes)
                strSQLSubcontractor = clsCustomerOrderShipmentDetail.GetSQL_GetDefaultSubcontractor(lDebtorID, lSenderReceiverID, typConnection)
                ' Only subcontractors flagged as the default for this debtor and sender/receiver
                ' are considered.
                strSQLSubcontractor &= " WHERE [Default] = 1"
                Dim dtsSubcontractors As DataSet = typConnection.dbcConnector.GetDataSet(strSQLSubcontractor)
                ' DatasetIsEmpty returns -1 on a query error, 0 when rows exist and 1 when there
                ' are none.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSubcontractors)
                    Case -1
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
                    ' If several defaults match, only the first returned row is used.
                    Case 0 'Matched Customer Subcontractor
                        sbSQL.Append("UPDATE CustomerOrder SET ")
                        sbSQL.Append(" SubcontractorID = " & dtsSubcontractors.Tables(0).Rows(0).Item("ID"))
                        sbSQL.Append(", SubcontractorChargeAccountID = " & dtsSubcontractors.Tables(0).Rows(0).Item("ChargeAccountID"))
                        sbSQL.Append(", SubcontractorCalcAccountID = " & dtsSubcontractors.Tables(0).Rows(0).Item("CalculateAccountID"))
                        sbSQL.AppendLine(" WHERE ID = " & lCustomerOrderID)
                    ' With no default, the client-preference defaults are written, unless
                    ' DO_NOT_REQUIRE_CARRIER is Yes. In that case the order's subcontractor fields
                    ' are left as they are. Both account columns take DEFAULT_CHARGE_ACCOUNT.
                    Case 1
                        If bDoNotRequireCarrier = False Then
                            sbSQL.Append("UPDATE CustomerOrder SET ")
                            sbSQL.Append(" SubcontractorID = " & clsClientPreferences.GetClientPrefDefaultID("DEFAULT_SUBCONTRACTOR", typConnection))
                            sbSQL.Append(", SubcontractorChargeAccountID = " & clsClientPreferences.GetClientPrefDefaultID("DEFAULT_CHARGE_ACCOUNT", typConnection))
                            sbSQL.Append(", SubcontractorCalcAccountID = " & clsClientPreferences.GetClientPrefDefaultID("DEFAULT_CHARGE_ACCOUNT", typConnection))
                            sbSQL.AppendLine(" WHERE ID = " & lCustomerOrderID)
                        End If
                End Select

            End If
            Return sbSQL.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception.
        Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
    End Function

#End Region

    ''' <summary>
    ''' Makes the serial in rowBatchDetail pickable at its BinLocationID. If the same serial has
    ''' stock in another bin, only StockBinLocationID is repointed. Otherwise the oldest eligible
    ''' substitute unit is taken down by 1 and the requested serial is raised by 1 in the requested
    ''' bin. If the substitute sat in another bin, a second swap in the requested bin keeps each
    ''' bin's total unchanged. Returns True only when StockBinLocationID has been set.
    ''' </summary>
    Private Shared Function CreateNewSerial(ByVal rowBatchDetail As DataRow, ByVal rowOrder As DataRow, ByVal lUserID As Long, ByVal typConnection As IConnectionVars, dtvOrderLines As DataView) As Boolean
        Try
            Dim sbSQL As New StringBuilder
            Dim dtsData As DataSet
            Dim lstNewTransactions As New List(Of cls_WMS_StockTransaction)
            Dim typOrigTransaction As cls_WMS_StockTransaction = Nothing
            Dim bAdjustSerialBin As Boolean
            Dim lOldBinID As Long
            Dim lStockRowID As Long

            ' This reason and the product's stock-on-hand UOM are stamped on every movement
            ' created below.
            Dim lCreateSerialReason As Long = clsClientPreferences.GetClientPrefDefaultID("CREATE_SERIAL_REASON", typConnection)
            Dim lUOMID As Long = clsProdAltUOM.GetProductSOH_UOMID(typConnection, rowBatchDetail.Item("ProductID"))

            ' TOP 2 is requested, but only the first row is read.
            sbSQL.AppendLine("SELECT TOP 2 * FROM WMS_ProdWHBatchBin")
            sbSQL.AppendLine("WHERE ProductID = " & rowBatchDetail.Item("ProductID"))
            sbSQL.AppendLine("AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(rowBatchDetail.Item("SerialBatch").ToString))
            sbSQL.AppendLine("AND GradeID = " & rowBatchDetail.Item("GradeID"))
            sbSQL.AppendLine("AND SOHQty > 0")
            sbSQL.AppendLine("AND WarehouseID = " & rowOrder.Item("WarehouseID"))
            dtsData = typConnection.dbcConnector.GetDataSet(sbSQL.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case 0 'Found matching serial in different bin
                    ' The serial already exists elsewhere, so no stock is posted. The row is
                    ' repointed in memory and the method returns.
                    rowBatchDetail.Item("StockBinLocationID") = dtsData.Tables(0).Rows(0).Item("BinLocationID")
                    Return True
                ' An empty result (1) falls here and starts the search for a substitute.
                Case Else 'Not found the serial, so we were tasked to find another
                    sbSQL.Clear()
                    sbSQL = GetSQL_FindStockForSwap(rowBatchDetail, rowOrder, lUserID, typConnection, dtvOrderLines)
                    dtsData = typConnection.dbcConnector.GetDataSet(sbSQL.ToString)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                        Case -1
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                        Case 0 'Found a batch we could switch with
                            Dim rowFound As DataRow = dtsData.Tables(0).Rows(0)
                            typOrigTransaction = New cls_WMS_StockTransaction
                            typOrigTransaction.PrincipalID = CLng(rowOrder.Item("PrincipalID"))
                            typOrigTransaction.ProductID = CLng(rowFound.Item("ProductID"))
                            typOrigTransaction.WarehouseID = rowOrder.Item("WarehouseID")
                            typOrigTransaction.BinLocationID = rowFound.Item("BinLocationID")
                            typOrigTransaction.Serial_Batch = rowFound.Item("Serial_Batch").ToString
                            typOrigTransaction.GradeID = CLng(rowFound.Item("GradeID"))

                            ' Every movement in this method uses the same transaction type. Only
                            ' the sign of Qty tells a decrement from an increment.
                            typOrigTransaction.Qty = -1
                            typOrigTransaction.TransactionQty = -1
                            typOrigTransaction.TransactionType = StockTransType.WH_Batch_Increase 'Should reverse as the cof trans
                            typOrigTransaction.ReferenceID = rowOrder.Item("CustomerOrderID")
                            typOrigTransaction.UserID = lUserID
                            typOrigTransaction.ReasonID = lCreateSerialReason
                            typOrigTransaction.UOMID = lUOMID
                            typOrigTransaction.DocumentDate = Today
                            lstNewTransactions.Add(typOrigTransaction)
                            'Below should really never happen
                            If rowFound.Item("ReservedQty") > 0 Then
                                typConnection.dbcConnector.ExecSQL("INSERT INTO PDA_RepickQueue(CustomerOrderID, WhenLogged) VALUES(" & rowOrder.Item("CustomerOrderID") & ", GetDate())")
                            End If
                            ' When the substitute is in another bin, its bin and row ID are kept
                            ' for the second swap below.
                            If typOrigTransaction.BinLocationID <> rowBatchDetail.Item("BinLocationID") Then
                                bAdjustSerialBin = True
                                lOldBinID = typOrigTransaction.BinLocationID
                                lStockRowID = rowFound.Item("ID")
                            End If
                        ' With no substitute, the product code and order number are looked up only
                        ' to fill the multilingual error message. No stock is moved.
                        Case 1 'Din't find anything, so we should blow up the process line
                            Dim strProdCode As String = ""
                            Dim strCustOrder As String = ""
                            Dim typOrder As New clsCustomerOrder
                            clsCommonFunctions.GetDetail(rowBatchDetail.Item("ProductID"), strProdCode, "", AdvancedTextBox.eSearchField.Code, "Product", "Code", "LongDescription", True, "ProductID", typConnection.chlHandler, "")
                            typOrder.GetDetails(rowOrder.Item("CustomerOrderID"), strCustOrder, "", "", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler)
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("clsServerQueue_1", {strProdCode, strCustOrder})), MsgBoxStyle.Critical)
                            Return False
                    End Select
            End Select

            'This is the row that matched the the customer orders serial/batch
            typOrigTransaction = New cls_WMS_StockTransaction
            ' The increment for the requested serial in the bin the order expects it in.
            typOrigTransaction.PrincipalID = CLng(rowOrder.Item("PrincipalID"))
            typOrigTransaction.ProductID = rowBatchDetail.Item("ProductID")
            typOrigTransaction.WarehouseID = rowOrder.Item("WarehouseID")
            typOrigTransaction.BinLocationID = rowBatchDetail.Item("BinLocationID")
            typOrigTransaction.Serial_Batch = rowBatchDetail.Item("SerialBatch").ToString
            typOrigTransaction.GradeID = rowBatchDetail.Item("GradeID")
            typOrigTransaction.Qty = 1
            typOrigTransaction.TransactionQty = 1
            typOrigTransaction.TransactionType = StockTransType.WH_Batch_Increase 'Should reverse as the cof trans
            typOrigTransaction.ReferenceID = rowOrder.Item("CustomerOrderID")
            typOrigTransaction.UserID = lUserID
            typOrigTransaction.ReasonID = lCreateSerialReason
            typOrigTransaction.UOMID = lUOMID
            typOrigTransaction.DocumentDate = Today
            lstNewTransactions.Add(typOrigTransaction)

            If bAdjustSerialBin Then
                'Found a batch to swap with, so we should fix this serial
                Dim rowSwap As DataRow
                ' Searches only the requested bin and excludes the substitute row through
                ' lStockRowID, so the same row cannot be chosen twice.
                dtsData = typConnection.dbcConnector.GetDataSet(GetSQL_FindStockForSwap(rowBatchDetail, rowOrder, lUserID, typConnection, dtvOrderLines, rowBatchDetail.Item("BinLocationID"), lStockRowID).ToString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                    Case -1
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case 0
                        rowSwap = dtsData.Tables(0).Rows(0)

                        ' If this query finds nothing, only the first two movements are posted.
                        typOrigTransaction = New cls_WMS_StockTransaction
                        typOrigTransaction.PrincipalID = CLng(rowOrder.Item("PrincipalID"))
                        typOrigTransaction.ProductID = rowSwap.Item("ProductID")
                        typOrigTransaction.WarehouseID = rowOrder.Item("WarehouseID")
                        typOrigTransaction.BinLocationID = rowSwap.Item("BinLocationID")
                        typOrigTransaction.Serial_Batch = rowSwap.Item("Serial_Batch").ToString
                        typOrigTransaction.GradeID = rowSwap.Item("GradeID")
                        typOrigTransaction.Qty = -1
                        typOrigTransaction.TransactionQty = -1
                        typOrigTransaction.TransactionType = StockTransType.WH_Batch_Increase 'Should reverse as the cof trans
                        typOrigTransaction.ReferenceID = rowOrder.Item("CustomerOrderID")
                        typOrigTransaction.UserID = lUserID
                        typOrigTransaction.ReasonID = lCreateSerialReason
                        typOrigTransaction.UOMID = lUOMID
                        typOrigTransaction.DocumentDate = Today
                        lstNewTransactions.Add(typOrigTransaction)

                        'This row is the old ROW ID so we can reverse that movement
                        typOrigTransaction = typOrigTransaction.Clone
                        typOrigTransaction.Qty = 1
                        typOrigTransaction.TransactionQty = 1
                        typOrigTransaction.BinLocationID = lOldBinID
                        lstNewTransactions.Add(typOrigTransaction)
                End Select
            End If

            ' Inserting the movements and updating stock levels share one database transaction. A
            ' failed step, including the commit, rolls back both.
            Dim bOK As Boolean = typConnection.dbcConnector.BeginTransaction
            If bOK Then bOK = clsStockTransaction.InsertStockTransactions(lstNewTransactions, typConnection)
            If bOK Then bOK = clsProductWarehouseBatchBin.UpdateStockLevels(lstNewTransactions, typConnection, False, False, False)
            If bOK Then bOK = typConnection.dbcConnector.CommitTransaction
            If bOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            ' StockBinLocationID changes only after a successful commit, so on failure the row is
            ' left as it was.
            If bOK Then rowBatchDetail.Item("StockBinLocationID") = rowBatchDetail.Item("BinLocationID")
            Return bOK

        Catch ex As Exception
            ' Any exception after the transaction began rolls it back before it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds a query for one stock row of the same product, grade and warehouse, with the oldest
    ''' receipt first. Rows must be in picking or put-away bins, and must not be picked for an order
    ''' that is started or completed. Their serial must not already be picked for any order.
    ''' lBinLocationID limits the search to one bin and lExceptID excludes one row; the default of 0
    ''' turns each filter off. On an exception the builder holds a LogCriticalError call instead,
    ''' and callers run it as the query.
    ''' </summary>
    Private Shared Function GetSQL_FindStockForSwap(ByVal rowBatchDetail As DataRow, ByVal rowOrder As DataRow, ByVal lUserID As Long, ByVal typConnection As IConnectionVars, dtvOrderLines As DataView, Optional ByVal lBinLocationID As Long = 0, Optional ByVal lExceptID As Long = 0) As StringBuilder
        Dim sbSQL As New StringBuilder
        Try

            ' Status and bin-type IDs are read from parameter NumField1 values and built into the
            ' SQL as numbers.
            Dim lPhysicalStatusStarted As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Started, ReturnTypes.NumField1, False)
            Dim lPhysicalStatusCompleted As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Completed, ReturnTypes.NumField1, False)
            Dim lPickBinTypeID As Long = clsParamVar.GetID(typConnection, "WMS_BIN_LOCATION_TYPE", BinLocationType.PickingArea, ReturnTypes.NumField1, False)
            Dim lPutAwayBinTypeID As Long = clsParamVar.GetID(typConnection, "WMS_BIN_LOCATION_TYPE", BinLocationType.PutawayArea, ReturnTypes.NumField1, False)

            sbSQL.AppendLine("SELECT TOP 1 WMS_ProdWHBatchBin.* FROM WMS_ProdWHBatchBin")
            sbSQL.AppendLine("INNER JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID ")
            ' The inner join keeps only rows with a receipt holding non-zero stock and supplies
            ' the ReceiptDate used for ordering. A row with several receipts can appear more than
            ' once, but TOP 1 returns a single row.
            sbSQL.AppendLine("INNER JOIN WMS_ProdWHBatchBinReceipt ON WMS_ProdWHBatchBinReceipt.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID AND WMS_ProdWHBatchBinReceipt.SOHQty <> 0")
            ' The left joins let rows with no picked batch detail through, by way of the IS NULL
            ' test below.
            sbSQL.AppendLine("LEFT JOIN CustomerOrderBatchDetail ON CustomerOrderBatchDetail.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID AND CustomerOrderBatchDetail.QtyPicked <> 0")
            sbSQL.AppendLine("LEFT JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID")
            sbSQL.AppendLine("WHERE WMS_ProdWHBatchBin.ProductID = " & rowBatchDetail.Item("ProductID"))
            sbSQL.AppendLine("AND WMS_ProdWHBatchBin.GradeID = " & rowBatchDetail.Item("GradeID"))
            sbSQL.AppendLine("AND WMS_ProdWHBatchBin.SOHQty > 0")
            sbSQL.AppendLine("AND WMS_ProdWHBatchBin.WarehouseID = " & rowOrder.Item("WarehouseID"))
            sbSQL.AppendLine("AND WMS_BinLocation.BinTypeID IN (" & lPickBinTypeID & " , " & lPutAwayBinTypeID & " )")
            ' A row with picked detail is allowed only when that order's OperationalStatusID is
            ' neither of the two status IDs above.
            sbSQL.AppendLine("AND (CustomerOrderBatchDetail.ID IS NULL OR CustomerOrder.OperationalStatusID NOT IN (" & lPhysicalStatusStarted & " , " & lPhysicalStatusCompleted & " ))")

            'Dont swap with serials that belong to other orders
            sbSQL.AppendLine("AND WMS_ProdWHBatchBin.Serial_Batch NOT IN (SELECT ServerCustomerOrderPickBatches.SerialBatch")
            sbSQL.AppendLine("	FROM ServerCustomerOrderPickBatches")
            sbSQL.AppendLine("	INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = ServerCustomerOrderPickBatches.CustomerOrderLineID")
            sbSQL.AppendLine("	INNER JOIN Customerorder on CustomerOrder.ID = ServerCustomerOrderPickBatches.CustomerOrderID")
            ' Only batches flagged as picked count. Product is matched through the order line and
            ' warehouse through the order. The exclusion compares the serial text alone, not the
            ' bin.
            sbSQL.AppendLine("	WHERE ServerCustomerOrderPickBatches.PickedFlag = 1 AND CustomerOrderLine.ProductID = " & rowBatchDetail.Item("ProductID"))
            sbSQL.AppendLine("	AND Customerorder.WarehouseID = " & rowOrder.Item("WarehouseID"))
            sbSQL.AppendLine("	AND ServerCustomerOrderPickBatches.GradeID = " & rowBatchDetail.Item("GradeID"))
            sbSQL.AppendLine(")")

            ' Used by the second swap in CreateNewSerial to stay in the requested bin and skip the
            ' substitute already chosen.
            If lBinLocationID > 0 Then sbSQL.AppendLine(" AND WMS_ProdWHBatchBin.BinLocationID = " & lBinLocationID)
            If lExceptID > 0 Then sbSQL.AppendLine(" AND WMS_ProdWHBatchBin.ID <> " & lExceptID)
            ' Ascending ReceiptDate makes the oldest receipt the one TOP 1 returns.
            sbSQL.AppendLine("ORDER BY WMS_ProdWHBatchBinReceipt.ReceiptDate")

        Catch ex As Exception
            ' The partial query is discarded, so a half-built statement is never returned.
            sbSQL.Clear()
            sbSQL.Append("EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'")
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbSQL
    End Function

End Class
