' Cancels or reverses a customer order's stock movements and package records.
' CreateCancellingTransactions reads the order's picked batch rows and its document batches and
' builds one or more stock transactions per picked row: sales, POD when reversing a pick, and for
' a reverse pick also a mirrored entry back to the source bin. It then inserts the transactions
' and updates stock levels with them. UpdateCustomerOrderPackages runs one SQL batch that either
' moves the order's packages to a bin or removes packages created after despatch. If that
' succeeds, a second batch resets package flags, adjusts pallet loads and removes the order's
' package links. Exceptions are passed to the connection's error handler.
Imports AdvancedTextBox
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Reflection

Partial Public Class clsCustomerOrder
    Implements iGetDetails



#Region " Have to Retrun to POS "

    ''' <summary>
    ''' dtsLines must hold the order lines, matched by ID to each picked row's CustomerOrderLineID.
    ''' bReversePick negates quantities, uses POD instead of Sales and adds a mirrored entry per
    ''' row. When lNewStatusID is the Despatched status, transactions are booked at the order's
    ''' dispatch bin.
    ''' </summary>
    Private Shared Function CreateCancellingTransactions(ByVal typCustomerOrder As cls_CustomerOrder, dtsLines As DataSet,
                                                         bReversePick As Boolean, typConnection As IConnectionVars,
                                                         lNewStatusID As Long) As Boolean
        ' Stays False unless InsertStockTransactions is reached, so an early exception reports
        ' failure.
        Dim bSuccess As Boolean
        Try
            Dim lRow As Integer
            Dim dtsCustomerBatches As DataSet
            Dim dtsDocBatches As DataSet
            Dim dvwCustomerBatches As DataView
            Dim dvwDocBatches As DataView
            Dim lstTransactions As New List(Of cls_WMS_StockTransaction)
            Dim typTransaction As cls_WMS_StockTransaction
            Dim typTraceability As cls_ProductTraceability = Nothing
            Dim bLoadedDestock As Boolean
            Dim decSOHQtyBalance As Decimal
            Dim lDespatchedStatusID As Long

            lDespatchedStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Despatched,
                                                                                        typConnection)
            ' Marks a despatch-time destock, which books from the dispatch bin just as a reverse
            ' pick does.
            If lNewStatusID = lDespatchedStatusID Then bLoadedDestock = True
            'Get details of Picked Batches
            dtsCustomerBatches = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOrder,
                                                                                          typConnection)
            ' No picked batch rows is treated as an error, so nothing is inserted and False is
            ' returned.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCustomerBatches) Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name,
                                                     typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If
            ' Get details of the Customer Order Document Batches
            dtsDocBatches = clsProductBatch.GetDocumentBatches(ReferenceType.CustomerOrder, typCustomerOrder.ID,
                                                               typConnection)
            ' Document batches are required even when no line is traceable, because the check runs
            ' before any line is examined.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDocBatches) Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name,
                                                     typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If

            dvwDocBatches = New DataView(dtsDocBatches.Tables(0))
            ' Built over the order lines, not the picked batches; each picked row filters it down
            ' to its own order line and reads row 0.
            dvwCustomerBatches = New DataView(dtsLines.Tables(0))


            'Loop through the Picked Batch Detail Records
            For lRow = 0 To dtsCustomerBatches.Tables(0).Rows.Count - 1

                typTransaction = New cls_WMS_StockTransaction
                Dim drRow As DataRow = dtsCustomerBatches.Tables(0).Rows(lRow)

                ' A picked row whose line ID is not in dtsLines leaves the view empty, so the
                ' index 0 reads below throw and the Catch handles it.
                dvwCustomerBatches.RowFilter = "ID = " & drRow("CustomerOrderLineID")
                typTraceability =
                    clsProductTraceability.GetProductTraceabilityRule(dvwCustomerBatches(0)("TraceabilityID"),
                                                                      typConnection)

                typTransaction.PrincipalID = typCustomerOrder.PrincipalID
                typTransaction.ProductID = drRow("ProductID")
                ' A picked row with ProductID 0 falls back to the product on its order line.
                If typTransaction.ProductID = 0 Then typTransaction.ProductID = dvwCustomerBatches(0)("ProductID")

                typTransaction.WarehouseID = typCustomerOrder.WarehouseID
                ' Otherwise the picked row's own bin is used; if that is null, BinLocationID keeps
                ' the new object's default.
                If bReversePick Or bLoadedDestock Then
                    typTransaction.BinLocationID = typCustomerOrder.DispatchBinID
                ElseIf IsDBNull(drRow("BinLocationID")) = False Then
                    typTransaction.BinLocationID = drRow("BinLocationID")
                End If
                typTransaction.Serial_Batch = drRow("SerialBatch").ToString
                typTransaction.GradeID = drRow("GradeID")

                If IsDBNull(drRow("UseByDate")) = False Then typTransaction.UseByDate = drRow("UseByDate")
                If IsDBNull(drRow("MfgDate")) = False Then typTransaction.MfgDate = drRow("MfgDate")

                If bReversePick Then
                    ' Reversal negates the stock-on-hand quantity, e.g. 5 shipped becomes -5.
                    typTransaction.Qty = drRow("SOHQtyShipped") * -1
                Else
                    typTransaction.Qty = drRow("SOHQtyShipped")
                End If

                typTransaction.DocumentDate = typCustomerOrder.DespatchDate
                ' Year 1 is the default Date value, meaning no despatch date was set, so today is
                ' used.
                If typTransaction.DocumentDate.Year = 1 Then typTransaction.DocumentDate = Today
                typTransaction.TransactionDate = Now
                If bReversePick Then
                    typTransaction.TransactionType = StockTransType.POD
                Else
                    typTransaction.TransactionType = StockTransType.Sales
                End If
                typTransaction.ReferenceID = typCustomerOrder.ID
                typTransaction.UserID = typConnection.chlHandler.UserID
                ' The UOM comes from the order line, while Qty is in stock-on-hand units and
                ' TransactionQty in shipped units.
                typTransaction.UOMID = dvwCustomerBatches(0)("ProductUOMID")

                If bReversePick Then
                    typTransaction.TransactionQty = drRow("QtyShipped") * -1
                Else
                    typTransaction.TransactionQty = drRow("QtyShipped")
                End If

                typTransaction.PackageID = drRow("PackageID")


                ' Rows with zero stock quantity produce no transaction at all.
                If typTransaction.Qty <> 0 Then

                    ' Only non-reversing rows whose traceability rule applies at Sale or Both are
                    ' split across document batch serials.
                    If bReversePick = False AndAlso typTraceability.IsSpecialTraceable = True AndAlso
                       ((typTraceability.TraceableDuring = eTraceableWhen.Sale) Or
                        (typTraceability.TraceableDuring = eTraceableWhen.Both)) Then
                        'Create the Traceability Record based on lines in Document Batch File
                        decSOHQtyBalance = typTransaction.Qty
                        ' Edits to Quantity below change the shared document batch table, so later
                        ' picked rows for the same line see only what is left. Example: Qty 10
                        ' against batches of 4 and 8 gives transactions of 4 and 6, and the second
                        ' batch drops to 2.
                        dvwDocBatches.RowFilter = "DocumentLineID = " & dvwCustomerBatches(0)("ID") &
                                                  " AND Quantity <> 0 "
                        For Each docDrv As DataRowView In dvwDocBatches

                            If docDrv("Quantity") > decSOHQtyBalance Then
                                typTransaction.Qty = decSOHQtyBalance
                                docDrv("Quantity") = docDrv("Quantity") - decSOHQtyBalance
                                decSOHQtyBalance = 0
                            Else
                                typTransaction.Qty = docDrv("Quantity")
                                decSOHQtyBalance = decSOHQtyBalance - typTransaction.Qty
                                docDrv("Quantity") = 0
                            End If
                            typTransaction.NonTraceSerialBatch = docDrv("SerialBatch").ToString
                            typTransaction.TransactionQty = typTransaction.Qty

                            lstTransactions.Add(typTransaction)
                            ' Cloned after Add so the next split edits a new object rather than
                            ' the one already in the list.
                            typTransaction = typTransaction.Clone
                            If decSOHQtyBalance = 0 Then Exit For
                        Next
                        ' Any quantity the document batches could not cover is still booked, with
                        ' an empty NonTraceSerialBatch.
                        If decSOHQtyBalance > 0 Then
                            typTransaction.Qty = decSOHQtyBalance
                            typTransaction.NonTraceSerialBatch = ""
                            typTransaction.TransactionQty = decSOHQtyBalance
                            lstTransactions.Add(typTransaction)
                        End If
                    Else
                        lstTransactions.Add(typTransaction)
                    End If
                    ' In a reverse pick, the transaction just added (dispatch bin, negative
                    ' quantity) is mirrored with a positive quantity at the picked row's original
                    ' bin. Example: -5 at the dispatch bin, then +5 at the source bin.
                    If bReversePick Then
                        ' If revrse pick create a POS for the order line
                        typTransaction = typTransaction.Clone
                        typTransaction.Qty *= -1
                        typTransaction.TransactionQty *= -1
                        If IsDBNull(drRow("BinLocationID")) = False Then
                            typTransaction.BinLocationID = drRow("BinLocationID")
                        Else
                            typTransaction.BinLocationID = Nothing
                        End If
                        lstTransactions.Add(typTransaction)
                    End If

                End If

                drRow = Nothing
            Next
            ' All rows are inserted in one call, and stock levels are updated only if the insert
            ' succeeds, with bReversePick passed on.
            bSuccess = clsStockTransaction.InsertStockTransactions(lstTransactions, typConnection)

            If bSuccess Then
                bSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, False, bReversePick,
                                                                         False)
            End If

        Catch ex As Exception
            ' An exception after the insert succeeds but before the stock update finishes leaves
            ' bSuccess True.
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' The result is held in the function name. It is True only if the first batch and then the
    ''' follow-up batch both succeed. An exception leaves whatever value was last assigned.
    ''' </summary>
    Private Shared Function UpdateCustomerOrderPackages(ByVal typCustomerOrder As cls_CustomerOrder,
                                                        ByVal lBinLocationID As Long, ByVal bRemoveAfterDespPackages As Boolean,
                                                        ByVal bFromPalletloadReverse As Boolean,
                                                        ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim strNewSQL As String = ""
            ' With a bin given, each batch detail row is re-pointed to the stock record at that
            ' bin with the same product, batch, grade and use-by date, and all the order's
            ' packages are moved to the bin.
            If lBinLocationID > 0 Then
                strNewSQL = " UPDATE CustomerOrderBatchDetail " & vbNewLine
                strNewSQL &= "    SET CustomerOrderBatchDetail.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID " & vbNewLine
                strNewSQL &= " FROM CustomerOrderBatchDetail " & vbNewLine
                strNewSQL &=
                    " INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.WarehouseID = " & typCustomerOrder.WarehouseID &
                    vbCrLf
                strNewSQL &= " AND WMS_ProdWHBatchBin.ProductID = CustomerOrderBatchDetail.ProductID " & vbNewLine
                strNewSQL &= " AND WMS_ProdWHBatchBin.Serial_Batch = CustomerOrderBatchDetail.SerialBatch " & vbNewLine
                strNewSQL &= " AND WMS_ProdWHBatchBin.GradeID = CustomerOrderBatchDetail.GradeID " & vbNewLine
                ' Null use-by dates are matched explicitly, because NULL = NULL is not true in
                ' SQL.
                strNewSQL &= " AND (WMS_ProdWHBatchBin.UseByDate = CustomerOrderBatchDetail.UseByDate "
                strNewSQL &= "     OR (WMS_ProdWHBatchBin.UseByDate IS NULL AND CustomerOrderBatchDetail.UseByDate IS NULL))" &
                             vbNewLine
                strNewSQL &= " AND (WMS_ProdWHBatchBin.UseByDate = CustomerOrderBatchDetail.UseByDate "
                strNewSQL &= "     OR (WMS_ProdWHBatchBin.UseByDate IS NULL AND CustomerOrderBatchDetail.UseByDate IS NULL))" &
                             vbNewLine
                strNewSQL &= " AND WMS_ProdWHBatchBin.BinLocationID = " & lBinLocationID & vbNewLine
                strNewSQL &= " WHERE CustomerOrderBatchDetail.CustomerOrderID = " & typCustomerOrder.ID & vbNewLine &
                             vbNewLine
                strNewSQL &= " UPDATE WMS_Package " & vbNewLine
                strNewSQL &= "   SET BinLocationID = " & lBinLocationID & vbNewLine
                strNewSQL &=
                    " FROM WMS_Package INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_Package.ID "
                strNewSQL &= " WHERE CustomerOrderPackage.CustomerOrderID = " & typCustomerOrder.ID
                UpdateCustomerOrderPackages = typConnection.dbcConnector.ExecTransaction(strNewSQL)
            Else
                ' With no bin, only packages created after despatch are removed. Their package
                ' numbers are reopened and unlinked first, while the join through WMS_Package
                ' still finds them. Package lines are deleted before the packages.
                strNewSQL = " UPDATE WMS_PackageNumber " & vbNewLine
                strNewSQL &= "   SET StatusID = " &
                             clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Open, typConnection, ReturnTypes.ID) & vbNewLine
                strNewSQL &= "     , PackageID = 0 " & vbNewLine
                strNewSQL &= " FROM WMS_Package " & vbNewLine
                strNewSQL &=
                    " INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
                strNewSQL &=
                    " INNER JOIN WMS_PackageNumber ON WMS_PackageNumber.ID = WMS_Package.PackageNumberID " & vbNewLine
                strNewSQL &= " WHERE CustomerOrderPackage.CustomerOrderID = " & typCustomerOrder.ID & vbNewLine
                strNewSQL &= " AND CustomerOrderPackage.CreatedAfterDespatch = " & 1 & vbNewLine & vbNewLine
                strNewSQL &= " DELETE FROM WMS_PackageLine " & vbNewLine
                strNewSQL &= " FROM WMS_PackageLine " & vbNewLine
                strNewSQL &=
                    " INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_PackageLine.PackageID " &
                    vbNewLine
                strNewSQL &= " WHERE CustomerOrderPackage.CustomerOrderID = " & typCustomerOrder.ID & vbNewLine
                strNewSQL &= " AND CustomerOrderPackage.CreatedAfterDespatch = " & 1 & vbNewLine & vbNewLine
                strNewSQL &= " DELETE FROM WMS_Package " & vbNewLine
                strNewSQL &= " FROM WMS_Package " & vbNewLine
                strNewSQL &=
                    " INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
                strNewSQL &= " WHERE CustomerOrderPackage.CustomerOrderID = " & typCustomerOrder.ID & vbNewLine
                strNewSQL &= " AND CustomerOrderPackage.CreatedAfterDespatch = " & 1 & vbNewLine
                UpdateCustomerOrderPackages = typConnection.dbcConnector.ExecTransaction(strNewSQL)
            End If
            ' The reset batch runs only if the first batch succeeded.
            If UpdateCustomerOrderPackages = True Then
                strNewSQL = " UPDATE WMS_Package " & vbNewLine
                strNewSQL &= "   SET IsDespatched = " & 0
                strNewSQL &= "     , IsReserved = " & 0
                ' Each package takes the bin of the stock record its batch detail rows point to,
                ' which the bin branch has just re-pointed.
                strNewSQL &= "     , BinLocationID = BinLines.BinLocationID " & vbNewLine
                strNewSQL &= " FROM WMS_Package " & vbNewLine
                strNewSQL &=
                    " INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
                strNewSQL &= " LEFT JOIN ( " & vbNewLine
                strNewSQL &= "   SELECT DISTINCT CustomerOrderBatchDetail.PackageID " & vbNewLine
                strNewSQL &= "     , WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
                strNewSQL &= "   FROM CustomerOrderBatchDetail " & vbNewLine
                strNewSQL &=
                    "   INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID "
                ' PackageID > 0 leaves batch detail rows that are not in a package out of the bin
                ' lookup.
                strNewSQL &= "   WHERE CustomerOrderID = " & typCustomerOrder.ID & " AND PackageID > 0 "
                strNewSQL &= " ) AS BinLines ON BinLines.PackageID = WMS_Package.ID "
                strNewSQL &= " WHERE CustomerOrderPackage.CustomerOrderID = " & typCustomerOrder.ID & vbNewLine

                ' Skipped when called from a pallet load reversal. Otherwise each pallet load's
                ' NumPallets is reduced by the count of its lines holding this order's packages,
                ' and only then are those lines deleted, so the count still sees them.
                If bFromPalletloadReverse = False Then
                    strNewSQL &= " UPDATE WMS_PalletLoad " & vbNewLine
                    strNewSQL &= "   SET NumPallets = WMS_PalletLoad.NumPallets - PalletLines.NumPallets " & vbNewLine
                    strNewSQL &= " FROM WMS_PalletLoad " & vbNewLine
                    strNewSQL &= " INNER JOIN ( "
                    strNewSQL &= "   SELECT PalletLoadID, Count(*)  AS NumPallets "
                    strNewSQL &= "   FROM WMS_PalletLoadLine "
                    strNewSQL &= "   WHERE PackageID IN ( " & vbNewLine
                    strNewSQL &= "      SELECT PackageID " & vbNewLine
                    strNewSQL &= "      FROM CustomerOrderPackage " & vbNewLine
                    strNewSQL &= "      WHERE CustomerOrderID = " & typCustomerOrder.ID & " ) " & vbNewLine
                    strNewSQL &= "   GROUP BY PalletLoadID "
                    strNewSQL &= " ) AS PalletLines ON PalletLines.PalletLoadID = WMS_PalletLoad.ID " & vbNewLine
                    strNewSQL &=
                        " DELETE FROM WMS_PalletLoadLine WHERE PackageID IN(SELECT PackageID FROM CustomerOrderPackage WHERE CustomerOrderID = " &
                        typCustomerOrder.ID & ") " & vbNewLine
                End If
                ' Deleted last because every earlier statement joins to or selects from
                ' CustomerOrderPackage. With bRemoveAfterDespPackages, links created before
                ' despatch are kept.
                strNewSQL &= " DELETE FROM CustomerOrderPackage WHERE CustomerOrderID = " & typCustomerOrder.ID
                If bRemoveAfterDespPackages = True Then
                    strNewSQL &= " AND CreatedAfterDespatch = " & 1 & vbNewLine
                End If
                strNewSQL &= vbNewLine
                ' Package reset, pallet changes and link deletion run as one transaction.
                UpdateCustomerOrderPackages = typConnection.dbcConnector.ExecTransaction(strNewSQL)
            End If
        Catch ex As Exception
            ' On an exception the handler reports it, and the return value stays whatever was last
            ' assigned.
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
