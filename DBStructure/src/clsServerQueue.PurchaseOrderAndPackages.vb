' Server-queue handlers for warehouse jobs. One turns a staged purchase order row from
' ServerPurchaseOrder, with its bin lines in ServerPurchaseOrderBinLine, into a saved purchase
' order or receipt. Another saves pallet packages, each with a single line, against a stock order.
' A third routes stock movement jobs by action number. The purchase order handler saves the header
' and lines inside a transaction on the shared connector, commits, then updates the order and
' deletes the staging rows. All three log failures through the connection's handler and return
' False instead of throwing.
Imports System.Net.Mail
Imports System.Reflection

Imports DevExpress.Office.History
Imports DevExpress.XtraExport.Xls
Imports DevExpress.XtraReports.UI
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CommonLibrary

Imports DevExpress.Tile

Partial Public Class clsServerQueue

#Region "Process Purchase Order"
    ''' <summary>
    ''' Processes a queued purchase order whose ReferenceID is the staged PurchaseOrderID. Returns
    ''' True when saving, the commit and the order update all succeed. The staging-row deletes at
    ''' the end run afterwards, and their outcome does not change the result.
    ''' </summary>
    Private Shared Function ProcessPurchaseOrder(ByVal typServerQueue As cls_ServerQueue, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnResult As Boolean = True
        Try
            'Set the UserID
            If typServerQueue.UserID > 0 Then
                typConnection.chlHandler.UserID = typServerQueue.UserID
            End If

            Dim strSQL As String = "SELECT * FROM ServerPurchaseOrder WHERE PurchaseOrderID = " & typServerQueue.ReferenceID
            Dim dtsNewPO As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty gives three outcomes. Fault means the query failed and is logged as
            ' critical. True means there is no staged row and is logged as a plain error. Both
            ' return False before any transaction is opened.
            Dim enumResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsNewPO)
            If enumResult = TrueFalseErrorType.Fault Then
                'Error 
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False

            ElseIf enumResult = TrueFalseErrorType.True Then
                typConnection.chlHandler.LogError("ProcessPurchaseOrder", "Unable to find header purchase order information for Purchase Order ID " & CStr(typServerQueue.ReferenceID))
                'return false
                Return False
            Else
                'Continue
            End If

            'datarow to work with
            Dim drServerPO As DataRow = dtsNewPO.Tables(0).Rows(0)
            ' The staging ID is copied into originalID. lPurchaseOrderID may later be replaced by
            ' the new order's identity, so the staging deletes and the non-PDA AssignedToID reset
            ' use originalID.
            Dim lPurchaseOrderID As Long = CLng(drServerPO.Item("PurchaseOrderID"))
            Dim originalID As Long = lPurchaseOrderID

            Dim strOrderNo As String = ""
            If Not IsDBNull(drServerPO.Item("OrderNo")) Then
                strOrderNo = drServerPO.Item("OrderNo")
            End If

            ' A non-empty OrderNo marks a PDA receipt, which inserts a brand-new purchase order.
            ' An empty OrderNo means the staging ID is loaded and updated as an existing order.
            Dim blnThisIsPDAReceipt As Boolean = (Not String.IsNullOrEmpty(strOrderNo))


            'Begin transaction
            blnResult = typConnection.dbcConnector.BeginTransaction

            ' If the transaction cannot start, the method returns with nothing written.
            If Not blnResult Then Return False

            'Insert the Purchase order

            If blnThisIsPDAReceipt Then

                ' The EXEC call is built from the staged row. Numeric IDs are concatenated
                ' directly, while Reference and DeliveryDocketNo pass through Str2SQL for quoting.
                strSQL = "EXEC dbo.InsertPurchaseOrder " & drServerPO.Item("PrincipalID") & ", " &
                    drServerPO.Item("WarehouseID") & ", " & drServerPO.Item("SupplierID") & ", "
                strSQL &= typConnection.dbcConnector.Str2SQL(CStr(drServerPO.Item("Reference"))) & ", " & drServerPO.Item("UserID") & ", " & typConnection.dbcConnector.Str2SQL(CStr(drServerPO.Item("DeliveryDocketNo")))

                'Exec Stored Proc
                blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                ' Identity is read only after a successful exec. On failure lPurchaseOrderID keeps
                ' the staging ID, and blnResult stays False, so line saving is skipped and the
                ' transaction is rolled back below.
                If blnResult Then
                    lPurchaseOrderID = CLng(typConnection.dbcConnector.Identity)
                End If
            End If

            ' Loads the target order with its lines: the new order for a PDA receipt, otherwise
            ' the staged one. The non-PDA loop below iterates these loaded lines.
            Dim typPurchaseOrder As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(lPurchaseOrderID, typConnection, True)

            ' The PDA-order and receipt status IDs are looked up from the parameter table. The
            ' staged StatusID is compared against them to decide how quantities are stored.
            Dim lPDAOrderStatus As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 6)

            Dim lReceiptStatus As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 2)

            Dim bThisIsPDAOrder = (drServerPO.Item("StatusID") = lPDAOrderStatus)
            Dim bThisIsReceiptOrder = (drServerPO.Item("StatusID") = lReceiptStatus)

            'Update Purchase Order
            With typPurchaseOrder
                ' Order number, back order number, dates and the back-order flag are copied only
                ' for PDA receipts. In the other path the loaded order keeps its own values.
                If Not String.IsNullOrEmpty(strOrderNo) Then
                    .OrderNo = strOrderNo
                    .BackOrderNo = CStr(drServerPO.Item("BackOrderNo"))
                    .OrderDate = CDate(drServerPO.Item("OrderDate"))
                    .DateWanted = CDate(drServerPO.Item("DateWanted"))
                    .AllowBackorderFlag = CType(drServerPO.Item("AllowBackOrderFlag"), YesNoType)
                End If
                .PrincipalID = CLng(drServerPO.Item("PrincipalID"))
                .SupplierID = CLng(drServerPO.Item("SupplierID"))
                .WarehouseID = CLng(drServerPO.Item("WarehouseID"))
                .Reference = CStr(drServerPO.Item("Reference"))
                .DeliveryDocketNo = CStr(drServerPO.Item("DeliveryDocketNo"))
                .StatusID = CLng(drServerPO.Item("StatusID"))
                .ReceiptDate = CDate(drServerPO.Item("ReceiptDate"))
                .ReceiptedByID = CLng(drServerPO.Item("UserID"))
                .LastUpdatedByID = CLng(drServerPO.Item("UserID"))
                .LastUpdated = Now


                ' Any status other than the PDA-order status counts as a receipt. This flag drives
                ' the back-order checks below.
                ._IsReceipt = (Not .StatusID = lPDAOrderStatus)

            End With 'typPurchaseOrder


            If blnThisIsPDAReceipt Then
                typPurchaseOrder.ActualReceiptDate = Now()
                typPurchaseOrder.ReceiptNotes = ""
            End If


            Dim blnCreateBackOrder As Boolean = False

            'create PO lines

            If blnResult Then
                ' Runs inside the open transaction. It receives the staged dataset, the target
                ' order ID and whether the staged status is the PDA-order status.
                blnResult = clsServerQueue.SaveNewPurchaseOrderLines(dtsNewPO, lPurchaseOrderID, bThisIsPDAOrder, typConnection)
            End If

            ' For non-PDA receipts, each line's received quantity is rebuilt from its staged bin
            ' rows. PDA receipts skip this loop.
            If blnResult And Not blnThisIsPDAReceipt Then
                'Get PO Lines
                For Each typPOLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines

                    strSQL = "SELECT * FROM ServerPurchaseOrderBinLine WHERE PurchaseOrderLineID = " & CStr(typPOLine.ID)
                    Dim dtsBatches As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

                    ' A query fault marks the job as failed, so it is rolled back after the loop.
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsBatches) = TrueFalseErrorType.Fault Then
                        'Error 
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        blnResult = False
                    End If

                    If dtsBatches.Tables(0).Rows.Count > 0 Then

                        ' Example: two bin rows with QtyReceived 4 and 6 give decTtlQty 10.
                        ' ProductID comes from the first row only.
                        Dim decTtlQty As Decimal = 0
                        Dim lProductID As Long = 0
                        For Each drBatchDetail As DataRow In dtsBatches.Tables(0).Rows
                            If lProductID = 0 Then
                                lProductID = CLng(drBatchDetail.Item("ProductID"))
                            End If
                            decTtlQty += drBatchDetail.Item("QtyReceived")
                        Next drBatchDetail

                        With typPOLine
                            .ProductID = lProductID
                            .QtyReceived = decTtlQty
                            ' Example: 10 received at UnitCost 2.5 gives LineExtendedCost 25. With
                            ' a _TaxPercentage of 10, the value 2.5 is passed to RoundNumber, and
                            ' LineTotal is 25 plus the rounded tax. LocalExtendedCost uses the
                            ' local unit cost.
                            .LineExtendedCost = .QtyReceived * .UnitCost

                            .Tax = gcmlFunction.RoundNumber(.LineExtendedCost * (._TaxPercentage / 100), -1)
                            .LineTotal = .LineExtendedCost + .Tax

                            .LocalExtendedCost = .LocalUnitCost * .QtyReceived

                            ' Back orders apply only to receipts with AllowBackorderFlag Yes.
                            ' Example: 12 ordered and 10 received gives QtyBackOrder 2 and sets
                            ' blnCreateBackOrder. When received is at least ordered, QtyBackOrder
                            ' is left as loaded.
                            If typPurchaseOrder._IsReceipt = True AndAlso typPurchaseOrder.AllowBackorderFlag = YesNoType.Yes Then
                                If .QtyReceived < .QtyOrdered Then
                                    .QtyBackOrder = .QtyOrdered - .QtyReceived
                                    blnCreateBackOrder = True
                                End If
                            End If
                        End With

                        'Add batch Details
                        For Each drBatchDetail As DataRow In dtsBatches.Tables(0).Rows

                            ' One batch detail is created per bin row, and its QtyOrdered is set
                            ' to that row's quantity.
                            Dim decBatchQty As Decimal = drBatchDetail.Item("QtyReceived")
                            Dim typPOBatchDetail As New cls_PurchaseOrderBatchDetail

                            With typPOBatchDetail
                                .PurchaseOrderID = lPurchaseOrderID
                                .PurchaseOrderLineID = typPOLine.ID
                                .QtyOrdered = decBatchQty
                                ' Under the PDA-order status the quantity is held in
                                ' PDAQtyReceived with QtyReceived 0. Any other status records it
                                ' as received.
                                If typPurchaseOrder.StatusID = lPDAOrderStatus Then
                                    .PDAQtyReceived = decBatchQty
                                    .QtyReceived = 0
                                Else
                                    .QtyReceived = decBatchQty
                                End If
                                .SerialBatch = CStr(drBatchDetail.Item("SerialBatch"))
                                ' Use-by and manufacture dates are set only when not DBNull. The
                                ' remaining columns are converted directly.
                                If Not IsDBNull(drBatchDetail.Item("UseByDate")) Then
                                    .UseByDate = CDate(drBatchDetail.Item("UseByDate"))
                                End If

                                If Not IsDBNull(drBatchDetail.Item("MfgDate")) Then
                                    .MfgDate = CDate(drBatchDetail.Item("MfgDate"))
                                End If

                                .GradeID = CLng(drBatchDetail.Item("GradeID"))
                                .BinLocationID = CLng(drBatchDetail.Item("BinLocationID"))

                            End With

                            'Add to the line
                            typPOLine.BatchDetailLines.Add(typPOBatchDetail)
                        Next


                    Else
                        'Update line values
                        With typPOLine
                            ' A line with no bin rows keeps its loaded QtyReceived. Its costs, tax
                            ' and back order are recomputed from that value with the same formulas
                            ' as above.
                            .LineExtendedCost = .QtyReceived * .UnitCost

                            .Tax = gcmlFunction.RoundNumber(.LineExtendedCost * (._TaxPercentage / 100), -1)
                            .LineTotal = .LineExtendedCost + .Tax

                            .LocalExtendedCost = .LocalUnitCost * .QtyReceived

                            If typPurchaseOrder._IsReceipt = True AndAlso typPurchaseOrder.AllowBackorderFlag = YesNoType.Yes Then
                                If .QtyReceived < .QtyOrdered Then
                                    .QtyBackOrder = .QtyOrdered - .QtyReceived
                                    blnCreateBackOrder = True
                                End If
                            End If
                        End With


                    End If
                Next typPOLine

            End If


            ' _CreateBackOrder is set only when at least one line came up short under the same
            ' receipt and flag conditions. It travels on the order object passed to
            ' UpdatePurchaseOrder below.
            If typPurchaseOrder._IsReceipt = True AndAlso typPurchaseOrder.AllowBackorderFlag = YesNoType.Yes Then
                If blnCreateBackOrder Then
                    typPurchaseOrder._CreateBackOrder = True
                End If
            End If

            '******************
            'Commit transaction
            '******************
            If blnResult Then

                ' The commit covers only the header insert and line saving. The order updates and
                ' staging deletes below run after it, so their failure does not undo the saved
                ' lines.
                blnResult = typConnection.dbcConnector.CommitTransaction

            End If

            If blnResult = False Then
                ' Any failure up to this point rolls back the insert and lines. The failure is
                ' logged with the connector's last exception.
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            ' For a PDA receipt, the order is re-read by lPurchaseOrderID, which is now the
            ' inserted identity. It is marked receipted, using the staged ReceiptDate as both the
            ' receipt and actual receipt date.
            If blnThisIsPDAReceipt Then

                'Set as the old original PO
                Dim typOriginalPurchaseOrder As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(lPurchaseOrderID, typConnection, True)

                With typOriginalPurchaseOrder
                    .ReceiptDate = CDate(drServerPO.Item("ReceiptDate"))
                    .ActualReceiptDate = CDate(drServerPO.Item("ReceiptDate"))
                    .ReceiptedByID = CLng(drServerPO.Item("UserID"))
                    .LastUpdatedByID = CLng(drServerPO.Item("UserID"))
                    .LastUpdated = Now
                    .StatusID = lReceiptStatus
                    ._IsReceipt = True

                    ' AssignedToID is cleared by direct SQL before the update. The ExecSQL result
                    ' is not used.
                    typConnection.dbcConnector.ExecSQL("UPDATE PurchaseOrder SET AssignedToID = 0 WHERE ID = " & CStr(lPurchaseOrderID))

                    blnResult = clsPurchaseOrder.UpdatePurchaseOrder(typOriginalPurchaseOrder, False, typConnection)

                End With
            End If


            ''Remove purchase order ID
            If blnResult And Not blnThisIsPDAReceipt Then

                ' In the non-PDA path, the in-memory order is saved, including its recalculated
                ' lines, header values and back-order flag.
                With typPurchaseOrder

                    .LastUpdated = Now
                    .LastUpdatedByID = CLng(drServerPO.Item("UserID"))

                    typConnection.dbcConnector.ExecSQL("UPDATE PurchaseOrder SET AssignedToID = 0 WHERE ID = " & CStr(originalID))
                    blnResult = clsPurchaseOrder.UpdatePurchaseOrder(typPurchaseOrder, False, typConnection)

                End With

            End If

            ' Staging header and bin rows are deleted only on success, so a failed job leaves them
            ' in place.
            If blnResult = True Then
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerPurchaseOrder WHERE PurchaseOrderID = " & CStr(originalID))
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerPurchaseOrderBinLine WHERE PurchaseOrderID = " & CStr(originalID))
            End If


            'Return Result
            Return blnResult
        Catch ex As Exception
            ' Any exception rolls back on the connector, logs the error and makes the method
            ' return False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            blnResult = False
        End Try

        Return blnResult
    End Function
#End Region

    ''' <summary>
    ''' Builds one package with one line for each row of the first table and saves it against
    ''' lStockOrderID as a stock transfer. The new PackageID is written back into each row, and a
    ''' print request is queued when configured. No transaction is opened here, so packages saved
    ''' before an exception remain.
    ''' </summary>
    Private Shared Function ProcessPackages(dtsPackages As DataSet, lStockOrderID As Long, lPrincipalID As Long, lWarehouseID As Long, lUserID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, lPrinterAreaID As Long) As Boolean
        Dim blnResult As Boolean = True
        Try



            For Each drPackage As DataRow In dtsPackages.Tables(0).Rows

                Dim typPackageNumber As New cls_WMS_PackageNumber


                ' The setting is re-read for every row. It is true when the PDA_WAREHOUSING
                ' default CREATE_PALLETNO_ON_RECEIPT_ORDER equals the YESNO parameter ID for 1.
                Dim creatPalletnoOnReceiptOrder As Boolean = (New clsDefaultValueVar(typConnection, "PDA_WAREHOUSING")).GetValue_DefaultValue("CREATE_PALLETNO_ON_RECEIPT_ORDER") = clsParamVar.GetID(typConnection, "YESNO", 1)

                ' There are three cases. With an existing package number and the setting off, the
                ' tracked number is looked up by PalletNo. With the setting on, a new tracked
                ' number is inserted regardless of PackageNumberID. Otherwise the blank object's
                ' ID becomes the package's PackageNumberID. Both sides of And are evaluated.
                If drPackage.Item("PackageNumberID") > 0 And Not creatPalletnoOnReceiptOrder Then
                    typPackageNumber = clsPackageNumber.GetWMS_PackageNumber("WHERE PackageNumber = " & typConnection.dbcConnector.Str2SQL(CStr(drPackage.Item("PalletNo"))) & " AND StatusID = " & clsParamVar.GetID(typConnection, "PACKAGE_NUMBER_STATUS", ePackageNumberStatus.Tracked), typConnection, False)

                ElseIf creatPalletnoOnReceiptOrder Then

                    typPackageNumber = New cls_WMS_PackageNumber With {
                        .PackageNumber = CStr(drPackage.Item("PalletNo")),
                        .BarCode = CStr(drPackage.Item("Barcode")),
                        .PackageTypeID = CLng(drPackage.Item("PackageTypeID")),
                        .StatusID = clsParamVar.GetID(typConnection, "PACKAGE_NUMBER_STATUS", ePackageNumberStatus.Tracked),
                        .CreatedBy = lUserID,
                        .CreatedDate = Now,
                        .PackageID = 0
                    }

                    ' A failed package-number insert returns False at once, so the remaining rows
                    ' are not processed.
                    blnResult = clsPackageNumber.InsertWMS_PackageNumber(typPackageNumber, typConnection)
                    If Not blnResult Then Return False

                End If

                'create new package
                'Save Package
                If drPackage.Item("PackageTypeID") = 0 Then
                    'Get First Package type
                    Dim dtsPackageType As DataSet = clsParamVar.GetDataset(typConnection, "PACKAGE_TYPE", True, False, False)
                    ' PackageTypeID 0 is replaced with the ID of the first PACKAGE_TYPE row and
                    ' written back into the row. A package number inserted above has already used
                    ' the value from before this replacement.
                    drPackage.Item("PackageTypeID") = dtsPackageType.Tables(0).Rows(0).Item("ID")
                End If

                Dim enumIncludeSlipSheet As YesNoType = YesNoType.No
                If CBool(drPackage.Item("Slipsheet")) Then
                    enumIncludeSlipSheet = YesNoType.Yes
                End If

                ' Each package takes its product and bin from the row and its principal, warehouse
                ' and user from the parameters. Pallet type is zero, and the reserved, despatched
                ' and stocktake flags start as No.
                Dim typPackage As New cls_WMS_Package With {
                    .PackageNumberID = typPackageNumber.ID,
                    .PalletNo = CStr(drPackage.Item("PalletNo")),
                    .Barcode = CStr(drPackage.Item("Barcode")),
                    .PackageTypeID = CLng(drPackage.Item("PackageTypeID")),
                    .BinLocationID = CLng(drPackage.Item("BinLocationID")),
                    .DateEntered = Now(),
                    .EnteredByID = lUserID,
                    .InStocktake = YesNoType.No,
                    .IsDespatched = YesNoType.No,
                    .IsReserved = YesNoType.No,
                    .PalletTypeID = 0,
                    .PrincipalID = lPrincipalID,
                    .ProductID = CLng(drPackage.Item("ProductID")),
                    .WarehouseID = lWarehouseID,
                    .IncludeSlipSheet = enumIncludeSlipSheet
                }

                'create package lines
                Dim typPackageLine As New cls_WMS_PackageLine With {
                    .ProductID = CLng(drPackage.Item("ProductID")),
                    .SerialBatch = CStr(drPackage.Item("SerialBatch")),
                    .Quantity = CDbl(drPackage.Item("SOHQuantity")),
                    .GradeID = CLng(drPackage.Item("GradeID")),
                    .OrigQuantity = 0,
                    .ChildPackageID = 0,
                    ._BinLocationID = CLng(drPackage.Item("BinLocationID"))
                }
                ' Dates are copied only when present. A DBNull leaves the line's default.
                If Not IsDBNull(drPackage.Item("UseByDate")) Then
                    typPackageLine.UseByDate = CDate((drPackage.Item("UseByDate")))
                End If
                If Not IsDBNull(drPackage.Item("MfgDate")) Then
                    typPackageLine.MfgDate = CDate(drPackage.Item("MfgDate"))
                End If

                'Add the line
                typPackage.PackageLines.Add(typPackageLine)

                'Save the package/line info
                Dim lstPackageList As New List(Of cls_WMS_Package)
                lstPackageList.Add(typPackage)


                'Save The Package information
                'save to db
                clsPackage.SavePackages(lstPackageList, lStockOrderID, ePackageDocType.StockTransfer, typConnection, Now(), True)

                ' The ID is read from the saved list entry and stored in the row, so the caller's
                ' dataset carries the package IDs.
                drPackage.Item("PackageID") = lstPackageList(0).ID

                'Insert new Print request if required
                If clsClientPreferences.GetClientPrefDefaultID("PRINT_PACKAGE_ON_CREATE", typConnection) Then
                    ' The request uses the package ID just saved and the printer area passed in.
                    ' The client preference is treated as a Boolean, so any nonzero value queues a
                    ' print.
                    Dim typPrintRequest As New cls_PrintRequest With {
                        .DocumentType = EnumPrintRequestDocumentType.Package,
                        .DocumentID = lstPackageList(0).ID,
                        .PrinterAreaID = lPrinterAreaID,
                        .UserID = lUserID
                    }
                    clsPrintRequest.InsertPrintRequest(typPrintRequest, typConnection)
                End If

            Next drPackage


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            blnResult = False
        End Try

        Return blnResult
    End Function

#Region "Process StockMovement"
    ''' <summary>
    ''' Routes stock movement jobs by ActionEnum and returns False on an exception.
    ''' </summary>
    Private Shared Function ProcessStockMovementJob(ByVal typServerQueue As cls_ServerQueue, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try

            'process the job depending on the action ID
            Select Case typServerQueue.ActionEnum   'Actions are Stored in the Software Process Data Table
                ' Actions 42 and 43 both go to ProcessStockMovementPick.
                Case 42, 43 'PDA Picking Stock Order/Stock Transfer lines
                    Return ProcessStockMovementPick(typServerQueue, typConnection)
            End Select

            ' Any other action is reported as unprocessed by returning False.
            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

End Class
