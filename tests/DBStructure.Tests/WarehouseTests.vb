' Runs the warehouse routines of the DBStructure layer end to end against a new database for each
' test instance. The constructor seeds one debtor, principal, warehouse, bin and product-warehouse
' row, and keeps their IDs in instance fields that every helper and test reads. Helpers put stock
' in through stock adjustments, build picked customer orders with batch details and commitments
' and queue them for despatch, and read stock on hand or reserved quantities back with SQL. Tests
' then drive the server queue, put-away, stocktake, order, data-map and debtor routines, and check
' table contents and the handler's message history. Several tests switch the thread to the de-DE
' culture around one save to check that decimals survive a comma separator, and always restore the
' culture in Finally.
Imports Client
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Warehouse from the client's start: a warehouse and its bins, a product's stock in a bin
''' put in by a stock adjustment and taken out by the despatch of a picked customer order that the
''' server's queue runs, stock orders, put-away, stocktake, and customer orders cancelled and
''' repriced; each test on a stand-in database of its own (WarehouseTestN) with the seed user
''' logged in.
''' </summary>
Public Class WarehouseTests

    ''' <summary>
    ''' Shared across instances. xUnit builds a new instance of the class for each test, so each
    ''' instance gets the next number and a database name of its own. The counter is raised before
    ''' use, so the first name is WarehouseTest1.
    ''' </summary>
    Private Shared _iTest As Integer

    ''' <summary>
    ''' IDs of the rows seeded by the constructor, each read from the connector's Identity right
    ''' after its insert. Helpers treat a bin argument of 0 as _lBinID, the seeded bin A-01.
    ''' </summary>
    Private _lDebtorID, _lPrincipalID, _lWarehouseID, _lBinID, _lProductID As Long

    Public Sub New()
        _iTest += 1
        ' The name changes with each instance, so rows written by one test are never read by
        ' another.
        Dim sDatabase As String = "WarehouseTest" & _iTest
        StartWithNewDatabase(sDatabase)
        ' Every helper stamps gchlHandler.UserID on what it writes, so the seed user must be
        ' logged in before any of them runs.
        Assert.True(gsecSecurity.Login("admin", "admin", False))

        ' What the customer, principal, warehouse, bin and product screens would have saved.
        With gtypConnection.dbcConnector
            ' Identity is read after each insert and before the next one, because it reflects only
            ' the latest insert. The principal row therefore gets the debtor ID that was just
            ' captured.
            Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES (@Code, @Name)", New Hashtable From {{"@Code", "CUST1"}, {"@Name", "Customer One"}}))
            _lDebtorID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([CustomerID]) VALUES (@DebtorID)", New Hashtable From {{"@DebtorID", _lDebtorID}}))
            _lPrincipalID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", "WH1"}}))
            _lWarehouseID = .Identity
            ' The bin belongs to WH1 through its WarehouseID. Later bins made by NewBin join the
            ' same warehouse.
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [Description], [WarehouseID]) VALUES (@Code, @Code, @WarehouseID)", New Hashtable From {{"@Code", "A-01"}, {"@WarehouseID", _lWarehouseID}}))
            _lBinID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription]) VALUES (@Code, @Code, @Code)", New Hashtable From {{"@Code", "BOLT"}}))
            _lProductID = .Identity
        End With
        ' The product is linked to the warehouse and principal through the library's own insert
        ' rather than raw SQL, and it is marked active.
        Assert.True(DBStructure.clsProductWarehouse.InsertWMS_ProdWH(gtypConnection, New cls_WMS_ProdWH With {.ProductID = _lProductID, .WarehouseID = _lWarehouseID, .PrincipalID = _lPrincipalID, .Active = YesNoType.Yes}))
        ' The returned history is thrown away. This way the empty-history checks in the tests
        ' cover only what each test itself reports, not what setup reported.
        gchlHandler.GetMessageHistory()
    End Sub

    ''' <summary>The stock on hand of the product by bin, by batch and in its warehouse.</summary>
    Private Shared Function Stock() As Decimal()
        ' Returns three sums in the order bin, batch, warehouse. Only one product exists, so the
        ' whole-table sums are that product's figures, and a test expecting 6 at every level
        ' compares against {6, 6, 6}.
        Return {"WMS_ProdWHBatchBin", "WMS_ProdWHBatch", "WMS_ProdWH"}.Select(Function(sTable) CDec(Scalar("SELECT SUM([SOHQty]) FROM [" & sTable & "]"))).ToArray
    End Function

    ''' <summary>A stock adjustment of dQty into (or out of) the bin, of batch sBatch, as the stock adjustment screen saves it.</summary>
    Private Function Adjust(ByVal dQty As Decimal, Optional ByVal lBinID As Long = 0, Optional ByVal sBatch As String = "") As Boolean
        ' Builds one stock transaction in which Qty and TransactionQty are both dQty, so a
        ' negative dQty takes stock out. A bin of 0 means the seeded bin, so Adjust(4, lBin2) puts
        ' four into A-02, while Adjust(15, sBatch:="B2") puts fifteen of batch B2 into A-01.
        Return DBStructure.clsStockAdjustment.SaveStockAdjustment({New cls_WMS_StockTransaction With {
            .PrincipalID = _lPrincipalID, .WarehouseID = _lWarehouseID, .ProductID = _lProductID, .BinLocationID = If(lBinID = 0, _lBinID, lBinID), .Qty = dQty, .TransactionQty = dQty, .Serial_Batch = sBatch,
            .TransactionType = StockTransType.STOCKADJUST, .TransactionDate = Now, .DocumentDate = Today, .UserID = gchlHandler.UserID, .Reference = "Count"}}, gtypConnection)
    End Function

    ''' <summary>
    ''' A customer order of a line per pick (dQty from the stock row of a bin, the first bin's by default),
    ''' saved as the cross-dock order is, its stock committed and reserved in those rows, and queued for
    ''' despatch as the pick screens queue it; its ID.
    ''' </summary>
    Private Function QueuePickedOrder(ParamArray aryPicks() As (dQty As Double, lBinID As Long)) As Long
        ' The order is built as already picked: WasPicked is Yes and its operational status is the
        ' Picked status ID looked up through the library. This lets the despatch action take it
        ' straight away.
        Dim typOrder As New cls_CustomerOrder With {.OrderNo = "CO1", .CustomerID = _lDebtorID, .PrincipalID = _lPrincipalID, .WarehouseID = _lWarehouseID,
            .OrderDate = Today, .DeliveryDate = Today, .DateEntered = Now, .LastUpdated = Now, .WasPicked = YesNoType.Yes, .DeliveryRequired = YesNoType.No,
            .OperationalStatusID = DBStructure.clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, gtypConnection)}
        ' Makes one line per pick, numbered from 1 as text, with ordered, stock-on-hand and
        ' shipped quantities all equal to the pick. For example, (5, 0), (3, lBin2) gives line "1"
        ' of 5 and line "2" of 3.
        For iLine As Integer = 0 To aryPicks.Length - 1
            typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = CStr(iLine + 1), .ProductID = _lProductID, .QtyOrdered = aryPicks(iLine).dQty, .SOHQuantity = aryPicks(iLine).dQty, .QtyShipped = aryPicks(iLine).dQty})
        Next
        ' The callback reads typOrder.ID and the ID of each line, so it relies on the order and
        ' its lines having been written by the time it runs.
        SaveCustomerOrder(typOrder, Sub()
                                        ' Select with an index pairs each pick with the order line
                                        ' at the same position. The batch-bin row is found by bin
                                        ' ID alone, which assumes one such row per bin, as the
                                        ' tests that call this helper create.
                                        Assert.True(DBStructure.clsCustomerOrderBatchDetail.SaveCustomerOrderBatchDetais(aryPicks.Select(Function(typPick, iLine) New cls_CustomerOrderBatchDetail With {
                                            .CustomerOrderID = typOrder.ID, .CustomerOrderLineID = typOrder.CustomerOrderLines(iLine).ID, .ProductID = _lProductID,
                                            .ProdWHBatchBinID = CLng(Scalar("SELECT [ID] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = @BinID", New Hashtable From {{"@BinID", If(typPick.lBinID = 0, _lBinID, typPick.lBinID)}})),
                                            .QtyOrdered = CDec(typPick.dQty), .SOHQtyOrdered = CDec(typPick.dQty), .QtyPicked = typPick.dQty, .QtyShipped = CDec(typPick.dQty), .SOHQtyShipped = CDec(typPick.dQty), .PickedFlag = YesNoType.Yes}).ToList, gtypConnection))
                                        ' Reapplies the order's commitments in one transaction.
                                        ' This is what moves the picked quantities into
                                        ' ReservedQty and CommittedQty, which is why the two-bin
                                        ' test sees 5 and 3 reserved before despatch. Why()
                                        ' supplies the messages if it fails.
                                        Assert.True(gtypConnection.dbcConnector.ExecTransaction(DBStructure.clsCustomerOrderLine.GetSQL_ReApplyCommittments(typOrder.ID, gtypConnection, True, False, 0)), Why())
                                    End Sub)
        With gtypConnection.dbcConnector
            ' Queues a Despatch action for the order with the logged-in user. Nothing runs until a
            ' test calls ProcessQueue.
            Assert.True(.ExecSQL("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @OrderID, @Action, GETDATE(), @UserID)",
                                 New Hashtable From {{"@Type", CInt(eServerQueueReferenceType.CustomerOrder)}, {"@OrderID", typOrder.ID}, {"@Action", CInt(eServerQueueAction.Despatch)}, {"@UserID", gchlHandler.UserID}}))
        End With
        Return typOrder.ID
    End Function

    <Fact>
    Public Sub StockAdjustedIntoABin_IsTakenOutByTheServersDespatchOfAPickedOrder()
        ' Ten in: the bin, the batch and the product's warehouse stock hold them.
        Assert.True(Adjust(10))
        ' Ten in: the bin, the batch and the warehouse stock each hold 10.
        Assert.Equal({10D, 10D, 10D}, Stock())
        ' Exactly one adjustment line was written for the single transaction.
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM [WMS_StockAdjustmentLine]")))

        ' Four despatched by the server's queue: out of every level, as one despatch transaction, the entry done, nothing reported.
        Dim lOrderID As Long = QueuePickedOrder((4, 0))
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)
        ' A queue entry that was processed without error is removed, so the table is empty.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM [ServerQueue]")))
        ' 10 − 4 = 6 at every level.
        Assert.Equal({6D, 6D, 6D}, Stock())
        ' The despatch writes a single STOCKDESPATCH transaction referencing the order, with a
        ' negative quantity for stock going out.
        Assert.Equal(-4D, CDec(Scalar("SELECT [Qty] FROM [WMS_StockTransaction] WHERE [TransactionType] = @Type AND [ReferenceID] = @OrderID",
                                      New Hashtable From {{"@Type", CInt(StockTransType.STOCKDESPATCH)}, {"@OrderID", lOrderID}})))
        Assert.Equal("", gchlHandler.GetMessageHistory())

        ' Two more in at a cost of 2.5, under a comma-decimal culture: the line keeps its cost.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @When, 2.5)", New Hashtable From {{"@ProductID", _lProductID}, {"@When", Today.AddDays(-1)}}))
        ' The culture is saved and restored in Finally, so a failing save cannot leave de-DE on
        ' the thread for the checks that follow.
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE, 2.5 is written as "2,5", so any text conversion that depends on the culture
        ' would show up here.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' The message history is the failure text, so a refused save shows why.
            Assert.True(Adjust(2), gchlHandler.GetMessageHistory())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' The adjustment line keeps 2.5 exactly. It does not become 25, and it is not lost.
        Assert.Equal(2.5D, CDec(Scalar("SELECT MAX([ProductCost]) FROM [WMS_StockAdjustmentLine]")))
    End Sub

    <Fact>
    Public Sub StockNeverFallsBelowNothing_AnAdjustmentIsUndone_AndADespatchStaysQueuedWithItsError()
        ' Three in, as the base that the refused movements are measured against.
        Assert.True(Adjust(3))

        ' Taking five of the three: refused, and neither the adjustment nor its transaction stays.
        Assert.False(Adjust(-5))
        ' Stock is unchanged at 3.
        Assert.Equal({3D, 3D, 3D}, Stock())
        ' Only the first adjustment header remains, so the refused one was not kept in part.
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM [WMS_StockAdjustment]")))
        ' Only the first adjustment's transaction remains.
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM [WMS_StockTransaction]")))

        ' Despatching five: the order is left as it was, the entry stays for another attempt and tells why.
        QueuePickedOrder((5, 0))
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)
        ' The failed despatch leaves the stock at 3.
        Assert.Equal({3D, 3D, 3D}, Stock())
        ' No despatch transaction was written.
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM [WMS_StockTransaction]")))
        ' The entry is still queued. Its attempt count, processing flag and last error are read to
        ' show how the failure was recorded.
        Dim dtQueue As DataTable = gtypConnection.dbcConnector.GetDataSet("SELECT [NumberAttempts], [CurrentlyProcessing], [LastError] FROM [ServerQueue]").Tables(0)
        Assert.Equal(1, dtQueue.Rows.Count)
        ' One attempt has been counted, so a later run can try again.
        Assert.Equal(1, CInt(dtQueue.Rows(0)("NumberAttempts")))
        ' The entry is released rather than left marked as being processed.
        Assert.Equal(0, CInt(dtQueue.Rows(0)("CurrentlyProcessing")))
        ' The stored error gives the quantity the stock holds, 3.
        Assert.Contains("holds 3", dtQueue.Rows(0)("LastError").ToString)
    End Sub

    <Fact>
    Public Sub StockMovementPickAndPutAway_QueuedWithoutItsHandheldHeader_StaysQueuedAndTellsWhy()
        ' A stock movement queued for pick and put-away (action 43) with no pick header sent from the handheld.
        Dim lMovementID As Long = Insert("INSERT INTO [StockMovement] ([StockMovementNo], [PrincipalID], [FromWarehouseID], [ToWarehouseID]) VALUES ('SM1', @PrincipalID, @WarehouseID, @WarehouseID)",
                                         New Hashtable From {{"@PrincipalID", _lPrincipalID}, {"@WarehouseID", _lWarehouseID}})
        ' Action 43 is written as a raw number, and no pick header rows are inserted for the
        ' movement.
        Insert("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @MovementID, 43, GETDATE(), @UserID)",
               New Hashtable From {{"@Type", CInt(eServerQueueReferenceType.StockMovement)}, {"@MovementID", lMovementID}, {"@UserID", gchlHandler.UserID}})
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)
        ' The entry stays with an error that names the movement's ID, so it can be traced.
        Assert.Contains("Unable to find header pick information for Stock Movement ID " & lMovementID, CStr(Scalar("SELECT [LastError] FROM [ServerQueue]")))
    End Sub

    <Fact>
    Public Sub AWarehouseIsSavedWithItsIDAndTwoBinsInIt()
        ' This second warehouse is separate from the seeded WH1 and is written through the library
        ' rather than SQL.
        Dim typWarehouse As New cls_WMS_Warehouse With {.Code = "WH2", .Description = "Second warehouse"}
        ' One monthly target travels with the warehouse and is saved with it.
        typWarehouse.WarehouseTargets.Add(New cls_WMS_WarehouseTargets With {.TargetMonth = 1, .StoreTarget = 5000})
        Assert.True(DBStructure.clsWarehouse.InsertWarehouse(typWarehouse, gtypConnection))
        ' The insert sets the new warehouse's ID back on the object, matching the row found by its
        ' code.
        Assert.Equal(CLng(Scalar("SELECT [ID] FROM [WMS_Warehouse] WHERE [Code] = 'WH2'")), typWarehouse.ID)
        ' The target row is written with that same warehouse ID.
        Assert.Equal(typWarehouse.ID, CLng(Scalar("SELECT [WarehouseID] FROM [WMS_WarehouseTargets]")))

        For Each sBin As String In {"B-01", "B-02"}
            ' Each bin is attached to the new warehouse, not to WH1.
            Dim typBin As New cls_WMS_BinLocation With {.Code = sBin, .Description = sBin, .WarehouseID = typWarehouse.ID, .Active = YesNoType.Yes}
            Assert.True(DBStructure.clsBinLocation.InsertBinLocation(typBin, gtypConnection))
            ' A positive ID shows the insert wrote the bin's ID back to the object.
            Assert.True(typBin.ID > 0)
        Next
        ' Only the two new bins count. The seeded A-01 belongs to WH1 and is filtered out.
        Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM [WMS_BinLocation] WHERE [WarehouseID] = @ID", New Hashtable From {{"@ID", typWarehouse.ID}})))
        Assert.Equal("", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehouseWithAGeocodedAddressIsSaved_UnderACommaDecimalCulture()
        ' The coordinates and the average per sale have fractional parts, so a comma separator
        ' would change them if they were turned into text by culture.
        Dim typWarehouse As New cls_WMS_Warehouse With {.Code = "WH2", .Description = "Second warehouse",
            .Address = New cls_Address With {.Address = "1 Main St", .Suburb = "Town", .Latitude = -33.8688D, .Longitude = 151.2093D}}
        typWarehouse.WarehouseTargets.Add(New cls_WMS_WarehouseTargets With {.TargetMonth = 1, .AvgPerSale = 12.5})
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' The save also writes the address, whose ID it leaves in AddressID for the read
            ' below.
            Assert.True(DBStructure.clsWarehouse.InsertWarehouse(typWarehouse, gtypConnection), gchlHandler.GetMessageHistory())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' Read back after the culture is restored, with the two columns joined by "|", so the
        ' expected text uses dots.
        Assert.Equal({"-33.8688|151.2093"}, ReadLines("SELECT [Latitude], [Longitude] FROM [Address] WHERE [ID] = @ID", "|", New Hashtable From {{"@ID", typWarehouse.AddressID}}))
        ' 12.5 survives as 12.5.
        Assert.Equal({"12.5"}, ReadLines("SELECT [AvgPerSale] FROM [WMS_WarehouseTargets]"))
    End Sub

    ''' <summary>What the handler and the database reported, for a failed step.</summary>
    Private Shared Function Why() As String
        ' If there is no error exception, ?. gives Nothing, and & turns Nothing into an empty
        ' string. The result is then the history followed by a single space.
        Return gchlHandler.GetMessageHistory() & " " & gtypConnection.dbcConnector.GetErrorException?.Message
    End Function

    ''' <summary>A further bin of the warehouse, as the bin screen saves it; its ID.</summary>
    Private Function NewBin(ByVal sCode As String) As Long
        ' Made active in the seeded warehouse, like the seeded bin, so put-away and picking can
        ' use it.
        Dim typBin As New cls_WMS_BinLocation With {.Code = sCode, .Description = sCode, .WarehouseID = _lWarehouseID, .Active = YesNoType.Yes}
        Assert.True(DBStructure.clsBinLocation.InsertBinLocation(typBin, gtypConnection), Why())
        Return typBin.ID
    End Function

    ''' <summary>The product's stock on hand in one bin.</summary>
    Private Shared Function BinStock(ByVal lBinID As Long) As Decimal
        ' ISNULL gives 0 for a bin with no stock row, such as a new despatch bin, instead of NULL,
        ' which CDec could not convert.
        Return CDec(Scalar("SELECT ISNULL(SUM([SOHQty]), 0) FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = @BinID", New Hashtable From {{"@BinID", lBinID}}))
    End Function

    ''' <summary>The stock of the bin reserved for orders.</summary>
    Private Shared Function Reserved(ByVal lBinID As Long) As Decimal
        ' For the same reason, ISNULL makes a bin with nothing reserved read as 0.
        Return CDec(Scalar("SELECT ISNULL(SUM([ReservedQty]), 0) FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = @BinID", New Hashtable From {{"@BinID", lBinID}}))
    End Function

    <Fact>
    Public Sub AStockOrderOfTwoLinesIsSavedAndListed()
        ' The header as the stock order screen starts it, then the order saved with its two lines.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [StockOrder] ([OrderNo], [BackOrderNo], [PrincipalID], [WarehouseID], [OrderDate]) VALUES ('SO1', '00', @PrincipalID, @WarehouseID, GETDATE())",
                                                        New Hashtable From {{"@PrincipalID", _lPrincipalID}, {"@WarehouseID", _lWarehouseID}}))
        ' The header is loaded back through the library by the ID just inserted. The update
        ' therefore starts from a stored order, as the screen does.
        Dim typStockOrder As cls_StockOrder = DBStructure.clsStockOrder.GetStockOrder(gtypConnection.dbcConnector.Identity, gtypConnection)
        typStockOrder.Reference = "Two lines"
        ' Assigning the array replaces any lines the loaded order had with the two new ones.
        typStockOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = _lProductID, .QtyOrdered = 10, .SOHQtyOrdered = 10},
                                         New cls_StockOrderLine With {.LineNumber = "2", .ProductID = _lProductID, .QtyOrdered = 5, .SOHQtyOrdered = 5}}
        ' The first line's ten planned into the bin before they arrive.
        typStockOrder.StockOrderLines(0).PrePlanningLines.Add(New cls_StockOrderPrePlanning With {.BinLocationID = _lBinID, .Qty = 10})
        ' Saves the header, lines and pre-planning together. Why() explains a failure.
        Assert.True(DBStructure.clsStockOrder.UpdateStockOrder(typStockOrder, False, gtypConnection, Nothing), Why())

        ' The filter is a WHERE fragment that the list query appends, and it selects the order by
        ' its number.
        Dim lstOrders As List(Of cls_StockOrder) = DBStructure.clsStockOrder.GetStockOrderList(" WHERE [StockOrder].[OrderNo] = 'SO1' ", gtypConnection)
        ' Assert.Single also checks that the filter matched exactly one order.
        Assert.Equal("Two lines", Assert.Single(lstOrders).Reference)
        ' The listed order carries its lines back in their saved order: 10, then 5.
        Assert.Equal({10.0, 5.0}, lstOrders(0).StockOrderLines.Select(Function(typLine) typLine.QtyOrdered).ToArray)
        ' The first line's plan comes back as "binID:10", so the pre-planning was saved and
        ' reloaded with its line.
        Assert.Equal(_lBinID & ":10", String.Join(";", lstOrders(0).StockOrderLines(0).PrePlanningLines.Select(Function(typPlan) typPlan.BinLocationID & ":" & typPlan.Qty)))
        Assert.Equal("", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockInTheReceiptBinIsPutAwayIntoTwoBins()
        ' Fifteen in the receipt bin A-01, the put-away's source.
        Assert.True(Adjust(15))
        Dim lBin2 As Long = NewBin("A-02"), lBin3 As Long = NewBin("A-03")
        Dim typPutAway As New cls_WMS_PutAway With {.PutAwayDate = Today, .WarehouseID = _lWarehouseID, .BinLocationID = _lBinID, .PrincipalID = _lPrincipalID,
            .SystemType = e_SystemType.WMS, .LastUserID = gchlHandler.UserID, .EnteredByID = gchlHandler.UserID,
            .StatusID = DBStructure.clsParamVar.GetID(gtypConnection, "PUT_AWAY_STATUS", ePutawayStatus.NotStarted, ReturnTypes.NumField1, False)}
        ' One line moves all fifteen of the product.
        typPutAway.Lines.Add(New cls_WMS_PutAwayLine With {.ProductID = _lProductID, .PrincipalID = _lPrincipalID, .StockQty = 15, .PickedQty = 15})
        ' The fifteen are split into two bins: ten to A-02 here and five to A-03 below. 10 + 5
        ' equals the line's 15.
        typPutAway.BatchBins.Add(New cls_WMS_PutAwayBatchBin With {.ProductID = _lProductID, .PrincipalID = _lPrincipalID, .BinLocationID = lBin2, .StockQty = 15, .PickedQty = 10})
        typPutAway.BatchBins.Add(New cls_WMS_PutAwayBatchBin With {.ProductID = _lProductID, .PrincipalID = _lPrincipalID, .BinLocationID = lBin3, .StockQty = 15, .PickedQty = 5})

        ' Saved: numbered, and the stock to move is reserved in the receipt bin.
        Assert.True(DBStructure.clsPutAway.InsertWMS_PutAway(typPutAway, False, gtypConnection), Why())
        ' The first put-away in a new database is numbered PA000001.
        Assert.Equal("PA000001", typPutAway.PutAwayNo)
        ' All fifteen of the source bin are reserved until the put-away completes.
        Assert.Equal(15D, CDec(Scalar("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = @BinID", New Hashtable From {{"@BinID", _lBinID}})))

        ' Completed: the stock stands in the two bins.
        typPutAway.StatusID = DBStructure.clsParamVar.GetID(gtypConnection, "PUT_AWAY_STATUS", ePutawayStatus.Complete, ReturnTypes.NumField1, False)
        ' Saving with the Complete status carries out the move.
        Assert.True(DBStructure.clsPutAway.UpdateWMS_PutAway(typPutAway, True, gtypConnection), Why())
        ' The receipt bin is empty and the two destination bins hold 10 and 5.
        Assert.Equal({0D, 10D, 5D}, {BinStock(_lBinID), BinStock(lBin2), BinStock(lBin3)})
        ' The stock only moved within the warehouse, so the batch and warehouse totals stay at 15.
        Assert.Equal({15D, 15D, 15D}, Stock())
        Assert.Equal("", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStocktakeIsCountedAndSummarised()
        ' Twelve on hand, which the stocktake line records as its expected quantity.
        Assert.True(Adjust(12))
        ' The single batch-bin row that the stocktake line points at.
        Dim lBatchBinID As Long = CLng(Scalar("SELECT [ID] FROM [WMS_ProdWHBatchBin]"))
        ' The stocktake of the warehouse and its line of the bin, as the stocktake screen creates them.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Stocktake] ([WarehouseID], [Description], [DateCreated]) VALUES (@WarehouseID, 'Count', GETDATE())", New Hashtable From {{"@WarehouseID", _lWarehouseID}}))
        ' Taken right after the insert, before any other statement can change Identity.
        Dim lStocktakeID As Long = gtypConnection.dbcConnector.Identity
        Assert.True(DBStructure.clsStocktakeLine.InsertStocktakeLine(New cls_StocktakeLine With {.StocktakeID = lStocktakeID, .WHBatchBinID = lBatchBinID, .WarehouseID = _lWarehouseID,
            .PrincipalID = _lPrincipalID, .BinLocationID = _lBinID, .ProductID = _lProductID, .SOHQty = 12, .PageNo = 1, .LineNo = 1}, gtypConnection), Why())

        ' Counted twice on the count screen, then summarised.
        Dim dtvLines As DataView = DBStructure.clsStocktakeLine.GetStocktakeLines(lStocktakeID, False, gtypConnection)
        ' One line comes back, joined to its product's code.
        Assert.Equal("BOLT", Assert.Single(dtvLines.Cast(Of DataRowView)).Item("ProductCode").ToString)
        ' The row is turned into the line object that the count routines take.
        Dim typLines() As cls_StocktakeLine = {DBStructure.clsStocktakeLine.Populate_StocktakeLine(dtvLines, gtypConnection)}
        ' Two counts of the same line, 7 and 4, entered as on the count screen.
        typLines(0).CountLines.Add(New cls_StocktakeLineCount With {.CountQty = 7, .EnteredQty = 7, .EnteredByID = gchlHandler.UserID, .EnteredDate = Now})
        typLines(0).CountLines.Add(New cls_StocktakeLineCount With {.CountQty = 4, .EnteredQty = 4, .EnteredByID = gchlHandler.UserID, .EnteredDate = Now})
        With gtypConnection.dbcConnector
            ' The counts are saved and summarised inside one explicit transaction, which is
            ' committed only when both succeed.
            Assert.True(.BeginTransaction(), Why())
            Assert.True(DBStructure.clsStocktakeLineCount.SaveCountLines(typLines, 0, gtypConnection), Why())
            Assert.True(DBStructure.clsStocktakeLineCount.SummariseCountLines(New cls_Stocktake With {.ID = lStocktakeID}, gtypConnection), Why())
            Assert.True(.CommitTransaction(), Why())
        End With
        ' The summary adds the counts: 7 + 4 = 11.
        Assert.Equal(11D, CDec(DBStructure.clsStocktakeLine.GetStocktakeLines(lStocktakeID, False, gtypConnection)(0)("CountQty")))

        ' Recounted where the decimal separator is a comma: the first count made 7.5, and a half more counted.
        typLines(0).CountLines(0).CountQty = 7.5
        ' The counts are now 7.5, 4 and 0.5.
        typLines(0).CountLines.Add(New cls_StocktakeLineCount With {.CountQty = 0.5, .EnteredQty = 0.5, .EnteredByID = gchlHandler.UserID, .EnteredDate = Now})
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Under de-DE this time, with no explicit transaction around the two calls.
            Assert.True(DBStructure.clsStocktakeLineCount.SaveCountLines(typLines, 0, gtypConnection), Why())
            Assert.True(DBStructure.clsStocktakeLineCount.SummariseCountLines(New cls_Stocktake With {.ID = lStocktakeID}, gtypConnection), Why())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' 7.5 + 4 + 0.5 = 12. A misread fraction such as 75 or 5 would give a different total.
        Assert.Equal(12D, CDec(DBStructure.clsStocktakeLine.GetStocktakeLines(lStocktakeID, False, gtypConnection)(0)("CountQty")))
        Assert.Equal("", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnOrderPickedFromTwoBinsIsDespatchedOutOfEachBin()
        ' A second bin, so the order can be picked from two.
        Dim lBin2 As Long = NewBin("A-02")
        Assert.True(Adjust(6))
        ' Six in A-01 and four in A-02.
        Assert.True(Adjust(4, lBin2))

        ' Five from the first bin, three from the second, no pick moving the stock to a despatch bin.
        QueuePickedOrder((5, 0), (3, lBin2))
        ' The commitment step reserved each pick in its own bin.
        Assert.Equal({5D, 3D}, {Reserved(_lBinID), Reserved(lBin2)})
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)
        ' Despatch succeeded and removed the entry.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM [ServerQueue]")))
        ' 6 − 5 = 1 and 4 − 3 = 1.
        Assert.Equal({1D, 1D}, {BinStock(_lBinID), BinStock(lBin2)})
        ' Despatched, the stock is no longer reserved or committed for the order.
        Assert.Equal({0D, 0D, 0D}, {Reserved(_lBinID), Reserved(lBin2), CDec(Scalar("SELECT SUM([CommittedQty]) FROM [WMS_ProdWHBatch]"))})
        Assert.Equal("", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnOrderPickedToADespatchBinIsDespatchedOutOfThatBin()
        ' A-02 holds stock, and DESP is the bin the handheld picks into.
        Dim lBin2 As Long = NewBin("A-02"), lDespatchBin As Long = NewBin("DESP")
        Assert.True(Adjust(6))
        Assert.True(Adjust(4, lBin2))
        ' Unlike QueuePickedOrder, this order is saved unpicked with no status set. The queued
        ' Pick action does the picking.
        Dim typOrder As New cls_CustomerOrder With {.OrderNo = "CO4", .CustomerID = _lDebtorID, .PrincipalID = _lPrincipalID, .WarehouseID = _lWarehouseID,
            .OrderDate = Today, .DeliveryDate = Today, .DateEntered = Now, .LastUpdated = Now, .DeliveryRequired = YesNoType.No}
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = _lProductID, .QtyOrdered = 5, .SOHQuantity = 5})
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "2", .ProductID = _lProductID, .QtyOrdered = 3, .SOHQuantity = 3})
        ' The save gives the lines the IDs that the pick rows below refer to.
        SaveCustomerOrder(typOrder)
        With gtypConnection.dbcConnector
            ' Picked on a handheld from the two bins into the despatch bin, then despatched, each by the server's queue.
            Assert.True(.ExecSQL("INSERT INTO [ServerCustomerOrderPick] ([CustomerOrderID], [DispatchBinID], [Notes]) VALUES (@ID, @DespatchBinID, '')", New Hashtable From {{"@ID", typOrder.ID}, {"@DespatchBinID", lDespatchBin}}))
            For Each typPick In {(typOrder.CustomerOrderLines(0), _lBinID), (typOrder.CustomerOrderLines(1), lBin2)}
                ' BinLocationID and StockBinLocationID are both the source bin, and every quantity
                ' is the line's ordered quantity, so each pick is complete.
                Assert.True(.ExecSQL("INSERT INTO [ServerCustomerOrderPickBatches] ([CustomerOrderID], [CustomerOrderLineID], [ProductID], [SerialBatch], [BinLocationID], [StockBinLocationID], " &
                                     "[QtyOrdered], [QtyPicked], [QtyShipped], [PickedFlag], [ScannedFlag], [PickUOMPickedQty], [PickUOMShippedQty]) VALUES (@ID, @LineID, @ProductID, '', @BinID, @BinID, @Qty, @Qty, @Qty, 1, 1, @Qty, @Qty)",
                                     New Hashtable From {{"@ID", typOrder.ID}, {"@LineID", typPick.Item1.ID}, {"@ProductID", _lProductID}, {"@BinID", typPick.Item2}, {"@Qty", typPick.Item1.QtyOrdered}}))
            Next
            ' Pick is queued and processed before Despatch is queued. The queue is checked after
            ' each, so a failed pick shows before despatch is tried.
            For Each eAction As eServerQueueAction In {eServerQueueAction.Pick, eServerQueueAction.Despatch}
                Assert.True(.ExecSQL("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @ID, @Action, GETDATE(), @UserID)",
                                     New Hashtable From {{"@Type", CInt(eServerQueueReferenceType.CustomerOrder)}, {"@ID", typOrder.ID}, {"@Action", CInt(eAction)}, {"@UserID", gchlHandler.UserID}}))
                DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)
                Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM [ServerQueue]")))
            Next
        End With
        ' The sources are left with 1 and 1. The despatch bin holds nothing and has nothing
        ' reserved, so the stock passed through it and out.
        Assert.Equal({1D, 1D, 0D, 0D}, {BinStock(_lBinID), BinStock(lBin2), BinStock(lDespatchBin), Reserved(lDespatchBin)})
        Assert.Equal("", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACustomerOrderIsNotRepricedWithoutAWarehousePricingCode_AndSaysWhy()
        ' The order has no lines and no pricing set up.
        Dim typOrder As New cls_CustomerOrder With {.OrderNo = "CO2", .CustomerID = _lDebtorID, .PrincipalID = _lPrincipalID, .WarehouseID = _lWarehouseID, .OrderDate = Today}
        ' Calculate reports failure rather than pricing the order.
        Assert.False(New DBStructure.CustomerOrder(gtypConnection).Calculate(typOrder))
        ' The message names the missing pricing code, SR.
        Assert.Contains("no warehouse pricing code SR", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAllocatedCustomerOrderIsCancelledAndItsStockFreed()
        ' Ten in, so the cancellation can be checked against a known quantity on hand.
        Assert.True(Adjust(10))
        Dim typOrder As New cls_CustomerOrder With {.OrderNo = "CO3", .CustomerID = _lDebtorID, .PrincipalID = _lPrincipalID, .WarehouseID = _lWarehouseID,
            .OrderDate = Today, .DeliveryDate = Today, .DateEntered = Now, .LastUpdated = Now, .DeliveryRequired = YesNoType.No,
            .OperationalStatusID = DBStructure.clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Allocated, gtypConnection),
            .FinancialStatusID = DBStructure.clsParamVar.GetID(gtypConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", eCustOrdFinancialStatus.Entered, ReturnTypes.NumField1, False)}
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = _lProductID, .QtyOrdered = 4, .SOHQuantity = 4, .QtyShipped = 4})
        ' Saved and allocated: four of the bin's stock committed and reserved for it.
        SaveCustomerOrder(typOrder, Sub()
                                        ' A single batch detail of four. The batch-bin and batch
                                        ' rows are found without a filter because the one
                                        ' adjustment made exactly one of each.
                                        Assert.True(DBStructure.clsCustomerOrderBatchDetail.SaveCustomerOrderBatchDetais(New List(Of cls_CustomerOrderBatchDetail) From {New cls_CustomerOrderBatchDetail With {
                                            .CustomerOrderID = typOrder.ID, .CustomerOrderLineID = typOrder.CustomerOrderLines(0).ID, .ProductID = _lProductID,
                                            .ProdWHBatchBinID = CLng(Scalar("SELECT [ID] FROM [WMS_ProdWHBatchBin]")), .SerialBatchID = CLng(Scalar("SELECT [ID] FROM [WMS_ProdWHBatch]")),
                                            .QtyOrdered = 4, .SOHQtyOrdered = 4, .QtyShipped = 4, .SOHQtyShipped = 4}}, gtypConnection), Why())
                                        ' The same commitment step as QueuePickedOrder, here
                                        ' reserving four for an allocated order.
                                        Assert.True(gtypConnection.dbcConnector.ExecTransaction(DBStructure.clsCustomerOrderLine.GetSQL_ReApplyCommittments(typOrder.ID, gtypConnection, True, False, 0)), Why())
                                    End Sub)
        ' Four reserved in the bin and four committed in the batch.
        Assert.Equal({4D, 4D}, {CDec(Scalar("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin]")), CDec(Scalar("SELECT [CommittedQty] FROM [WMS_ProdWHBatch]"))})

        ' Cancelled: the order shows it and its stock is free again.
        Assert.True(DBStructure.clsCustomerOrder.CancelCustomerOrder(typOrder.ID, gtypConnection), Why())
        ' The order is reloaded to read the status the cancellation stored.
        Assert.Equal(DBStructure.clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Cancelled, gtypConnection),
                     DBStructure.clsCustomerOrder.GetCustomerOrder(typOrder.ID, gtypConnection).OperationalStatusID)
        ' Both the reservation and the commitment are released.
        Assert.Equal({0D, 0D}, {CDec(Scalar("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin]")), CDec(Scalar("SELECT [CommittedQty] FROM [WMS_ProdWHBatch]"))})
        ' Cancelling frees stock without moving it, so all ten remain at every level.
        Assert.Equal({10D, 10D, 10D}, Stock())
    End Sub

    <Fact>
    Public Sub ALineDeletedFromASalesOrderTakesItsOwnBatchLines_NotAnotherOrders()
        ' Order SO1 of two lines and order SO2 of one, each line with a batch line; SO1's second line has SO2's ID (2).
        Dim lStatusID As Long = DBStructure.clsParamVar.GetID(gtypConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Entered)
        ' SO1 gets order ID 1 and SO2 gets ID 2, as these are the first rows in a new database.
        Dim lOrderIDs As Long() = {"SO1", "SO2"}.Select(Function(sOrderNo) Insert("INSERT INTO [SalesOrder] ([OrderNo], [OperationalStatusID], [WarehouseID]) VALUES (@OrderNo, @Status, @WarehouseID)",
                                                                                    New Hashtable From {{"@OrderNo", sOrderNo}, {"@Status", lStatusID}, {"@WarehouseID", _lWarehouseID}})).ToArray
        ' Two lines for SO1 and one for SO2. Line IDs are 1, 2 and 3, so SO1's second line has ID
        ' 2, the same as SO2's order ID.
        Dim typLines As cls_SalesOrderLine() = {lOrderIDs(0), lOrderIDs(0), lOrderIDs(1)}.Select(Function(lOrderID) New cls_SalesOrderLine With {.SalesOrderID = lOrderID, .WarehouseID = _lWarehouseID,
            .ID = Insert("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [QtyOrdered], [SOHQtyOrdered]) VALUES (@OrderID, @ProductID, @WarehouseID, 1, 1)",
                         New Hashtable From {{"@OrderID", lOrderID}, {"@ProductID", _lProductID}, {"@WarehouseID", _lWarehouseID}})}).ToArray
        ' Each line gets one batch detail carrying both its order ID and its line ID.
        For Each typLine As cls_SalesOrderLine In typLines
            Insert("INSERT INTO [SalesOrderBatchDetail] ([SalesOrderID], [SalesOrderLineID], [ProductID], [QtyOrdered]) VALUES (@OrderID, @LineID, @ProductID, 1)",
                   New Hashtable From {{"@OrderID", typLine.SalesOrderID}, {"@LineID", typLine.ID}, {"@ProductID", _lProductID}})
        Next

        ' SO1's second line deleted as the bulk entry saves it: its batch line goes, SO2's stays.
        Assert.True(DBStructure.clsSalesOrderBulk.SaveBulkDetails(New List(Of cls_SalesOrder), New List(Of cls_SalesOrderLine) From {typLines(1)}, gtypConnection), Why())
        Assert.Equal({CStr(typLines(0).ID), CStr(typLines(2).ID)}, ReadLines("SELECT [ID] FROM [SalesOrderLine] ORDER BY [ID]"))
        Assert.Equal({CStr(typLines(0).ID), CStr(typLines(2).ID)}, ReadLines("SELECT [SalesOrderLineID] FROM [SalesOrderBatchDetail] ORDER BY [SalesOrderLineID]"))
    End Sub

    ''' <summary>A put-away of the receipt bin, and one of a stock order whose fifteen were received into it.</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub APutAwayOfTheReceiptBinIsFilledWithItsStockAndSuggestedBins(ByVal bOfAStockOrder As Boolean)
        ' Fifteen in the receipt bin, in both cases.
        Assert.True(Adjust(15))
        ' A-02 is the only bin other than the receipt bin.
        Dim lBin2 As Long = NewBin("A-02")
        ' When there is no stock order, the put-away's StockOrderID stays 0.
        Dim lStockOrderID As Long = 0
        If bOfAStockOrder Then
            lStockOrderID = Insert("INSERT INTO [StockOrder] ([OrderNo], [PrincipalID], [WarehouseID]) VALUES ('SO1', @PrincipalID, @WarehouseID)", New Hashtable From {{"@PrincipalID", _lPrincipalID}, {"@WarehouseID", _lWarehouseID}})
            ' The inner Insert runs first, making the stock order line whose ID becomes @Line. The
            ' batch detail then records fifteen received into the receipt bin.
            Insert("INSERT INTO [StockOrderBatchDetail] ([StockOrderLineID], [BinLocationID], [SerialBatch], [SOHQtyReceived]) VALUES (@Line, @BinID, '', 15)",
                   New Hashtable From {{"@BinID", _lBinID}, {"@Line", Insert("INSERT INTO [StockOrderLine] ([StockOrderID], [ProductID]) VALUES (@ID, @ProductID)", New Hashtable From {{"@ID", lStockOrderID}, {"@ProductID", _lProductID}})}})
        End If
        Dim typPutAway As New cls_WMS_PutAway With {.PutAwayDate = Today, .WarehouseID = _lWarehouseID, .BinLocationID = _lBinID, .PrincipalID = _lPrincipalID, .SystemType = e_SystemType.WMS, .StockOrderID = lStockOrderID}
        ' Fills the put-away's lines and suggested bins from the receipt bin's stock.
        Dim bSuggested As Boolean = DBStructure.clsPutAway.PopulateSuggestedBins(typPutAway, gtypConnection)
        ' Read once, because the history is consumed when read.
        Dim sMessages As String = Why()
        ' The call must succeed with no messages. Why() returns a lone space when there is nothing
        ' to report, so the text is trimmed.
        Assert.True(bSuggested AndAlso sMessages.Trim = "", sMessages)
        ' One line for BOLT of fifteen.
        Assert.Equal("BOLT:15", String.Join(";", typPutAway.Lines.Select(Function(typLine) CStr(Scalar("SELECT [Code] FROM [Product] WHERE [ID] = @ID", New Hashtable From {{"@ID", typLine.ProductID}})) & ":" & typLine.StockQty)))
        ' The line keeps its stock's principal, which its save writes.
        Assert.Equal({_lPrincipalID}, typPutAway.Lines.Select(Function(typLine) typLine.PrincipalID))
        ' All of it to the other bin, the only one it can go to.
        Assert.Equal(lBin2 & ":15", String.Join(";", typPutAway.BatchBins.Select(Function(typBin) typBin.BinLocationID & ":" & typBin.PickedQty)))
        ' Nothing further was reported after the earlier read.
        Assert.Equal("", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APutAwayOfTwoBatchesWithPalletSplittingSwitchedOffPutsEachWholeIntoABin()
        ' Two batches of fifteen in the receipt bin, of a product that goes ten to a pallet, and the preference that keeps them whole.
        Assert.True(Adjust(15))
        Assert.True(Adjust(15, sBatch:="B2"))
        Dim lBin2 As Long = NewBin("A-02"), lBin3 As Long = NewBin("A-03")
        ' Adds a PAL unit of measure under the UOM_TYPE entry whose NumField1 is 1, and returns
        ' its ID.
        Dim lPallet As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) SELECT 'UNIT_OF_MEASURE', 'PAL', 'Pallet', [ID] FROM [Param] WHERE [Param] = 'UOM_TYPE' AND [NumField1] = 1")
        ' The product converts ten units to one pallet.
        Insert("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @Pallet, 10)", New Hashtable From {{"@ProductID", _lProductID}, {"@Pallet", lPallet}})
        ' Sets the preference that keeps a put-away from being split by pallet quantity, pointing
        ' at the Yes entry of YESNO.
        Insert("INSERT INTO [ClientPreferences] ([FieldName], [DefaultID]) SELECT 'DO_NOT_SPLIT_PUTAWAY_BY_PALLET_QT', [ID] FROM [Param] WHERE [Param] = 'YESNO' AND [Code] = 'Yes'")
        Dim typPutAway As New cls_WMS_PutAway With {.PutAwayDate = Today, .WarehouseID = _lWarehouseID, .BinLocationID = _lBinID, .PrincipalID = _lPrincipalID, .SystemType = e_SystemType.WMS}
        Assert.True(DBStructure.clsPutAway.PopulateSuggestedBins(typPutAway, gtypConnection), Why())
        ' Each fifteen goes whole to one bin (A-02 and A-03) instead of being cut at ten per
        ' pallet.
        Assert.Equal(lBin2 & ":15;" & lBin3 & ":15", String.Join(";", typPutAway.BatchBins.Select(Function(typBin) typBin.BinLocationID & ":" & typBin.PickedQty)))
    End Sub

    <Fact>
    Public Sub AnOrdersShipmentLinesSavedAgainKeepTheirLabels()
        Dim typOrder As New cls_CustomerOrder With {.OrderNo = "CO5", .CustomerID = _lDebtorID, .PrincipalID = _lPrincipalID, .WarehouseID = _lWarehouseID,
            .OrderDate = Today, .DeliveryDate = Today, .DateEntered = Now, .LastUpdated = Now, .DeliveryRequired = YesNoType.No}
        ' The order is saved without lines. Only its ID is needed for the shipment rows.
        SaveCustomerOrder(typOrder)
        ' A carton of the order with its label, as stored.
        Dim lCartonID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField8]) VALUES ('PACKAGE_TYPE', 'CTN', 'Carton', 0)")
        ' One shipment detail of the order, referenced by type and order ID.
        Dim lDetailID As Long = Insert("INSERT INTO [OrderShipmentDetail] ([ReferenceTypeID], [ReferenceID], [Qty], [PackageTypeID]) VALUES (@Type, @OrderID, 1, @CartonID)",
                                       New Hashtable From {{"@Type", CInt(ReferenceType.eCustomerOrder)}, {"@OrderID", typOrder.ID}, {"@CartonID", lCartonID}})
        ' The label hangs off the detail's ID.
        Insert("INSERT INTO [OrderShipmentDetailLabel] ([OrderShipmentDetailID], [ItemNo], [Barcode]) VALUES (@DetailID, 1, 'LBL1')", New Hashtable From {{"@DetailID", lDetailID}})

        ' Loaded, then its lines and their labels saved again: the labels are found under the line's new ID.
        DBStructure.clsCustomerOrder.GetOrderShipmentDetails(typOrder, gtypConnection)
        With gtypConnection.dbcConnector
            ' The details are saved inside an explicit transaction and committed before the labels
            ' are saved.
            Assert.True(.BeginTransaction())
            Assert.True(DBStructure.clsCustomerOrderShipmentDetail.SaveOrderShipmentDetails(typOrder, gtypConnection), Why())
            Assert.True(.CommitTransaction())
        End With
        ' Labels are saved after the details they belong to, so they are written under the
        ' details' stored IDs.
        Assert.True(DBStructure.clsCustomerOrderShipmentDetail.SaveOrderShipmentDetailLabels(typOrder, gtypConnection), Why())
        ' A new object with only the ID, so what is read comes from the database and not from the
        ' object used for the save.
        Dim typReloaded As New cls_CustomerOrder With {.ID = typOrder.ID}
        DBStructure.clsCustomerOrder.GetOrderShipmentDetails(typReloaded, gtypConnection)
        ' One detail with one label, and the label keeps its barcode LBL1.
        Assert.Equal("LBL1", Assert.Single(Assert.Single(typReloaded.CustomerOrderShipmentDetails)._CustomerOrderShipmentDetailLabels).Barcode)
    End Sub

    <Fact>
    Public Sub ADataMapKeepsTheDotsOfAConstantAndOfAReplacedCharacter()
        ' The layout exists only to give the map its destination schema: table Out with Rate and
        ' Name.
        Dim dtsLayout As New DataSet("Dest")
        dtsLayout.Tables.Add("Out").Columns.Add("Rate")
        dtsLayout.Tables("Out").Columns.Add("Name")
        Dim typMap As New DBStructure.cls_DataMap
        ' Two instructions, one per line. Rate gets the constant 1.5, and Name gets In.Name with
        ' each "." replaced by "-".
        Dim typDefinition As New DBStructure.clsDataMapDefinition With {.DestFileSchema = dtsLayout.GetXmlSchema,
            .DataMapInstructionText = "Out.Rate = @Value(1.5)" & vbCrLf & "Out.Name = @Replace(In.Name, ""."", ""-"")"}
        ' Parses the instruction text into the list that the mapping runs.
        typDefinition.DataMapInstructionList = typMap.CreateDataMapInstructionList_FromMappingInstructionText(typDefinition)
        Dim dtsSource As New DataSet
        dtsSource.Tables.Add("In").Columns.Add("Name")
        ' One source row whose name contains a dot.
        dtsSource.Tables("In").Rows.Add("A.B")
        ' One source row maps to exactly one Out row.
        Dim drOut As DataRow = Assert.Single(typMap.MapFromDatasetToDataset(typDefinition, dtsSource, gtypConnection).Tables("Out").Rows.Cast(Of DataRow))
        ' The constant keeps its dot as 1.5, and "A.B" becomes "A-B".
        Assert.Equal({"1.5", "A-B"}, {drOut("Rate"), drOut("Name")})
    End Sub

    <Fact>
    Public Sub ADebtorWhoseOperationalAddressIsNotSavedIsNotInserted()
        ' The database refuses a second address in the same suburb, as it may refuse any insert.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("CREATE UNIQUE INDEX [IX_Address_Suburb] ON [Address] ([Suburb])"))
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "CUST2", .DebtorName = "Customer Two",
            .PostalAddress = New cls_Address With {.Address = "PO Box 1", .Suburb = "Springfield"},
            .OperationalAddress = New cls_Address With {.Address = "2 Main Street", .Suburb = "Springfield"}}
        ' The insert reports failure.
        Assert.False(DBStructure.clsDebtor.InsertDebtor(typDebtor, gtypConnection))
        ' No debtor row and no address row remain, so an address written before the failure is not
        ' kept either.
        Assert.Equal({0L, 0L}, {CLng(Scalar("SELECT COUNT(*) FROM [Debtor] WHERE [DebtorNo] = 'CUST2'")), CLng(Scalar("SELECT COUNT(*) FROM [Address]"))})
    End Sub

    <Fact>
    Public Sub ADebtorSavedInAnotherLanguageKeepsItsNewABNAndItsClearedLogo()
        ' Gives the seeded debtor a stored logo, so clearing it can be checked.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("UPDATE [Debtor] SET [Logo] = @Logo WHERE [ID] = @DebtorID", New Hashtable From {{"@Logo", New Byte() {0}}, {"@DebtorID", _lDebtorID}}))
        Dim typDebtor As cls_Debtor = DBStructure.clsDebtor.GetDebtor(_lDebtorID, gtypConnection)
        ' Marked as changed, so the save writes the now-empty logo.
        typDebtor._LogoHasChanged = True
        typDebtor.Logo = Nothing
        typDebtor.ABN = "51 824 753 556"
        ' Any language other than the default.
        gchlHandler.Language.CurrentLanguageID = gchlHandler.Language.DefaultLanguageID + 1
        Try
            ' Saved in Edit mode in that language.
            Assert.True(DBStructure.clsDebtor.SaveDebtor(typDebtor, enumFormOpeningMode.Edit, gtypConnection), Why())
        Finally
            ' Restored in Finally, so other tests run in the default language.
            gchlHandler.Language.CurrentLanguageID = gchlHandler.Language.DefaultLanguageID
        End Try
        ' One read checks both changes: the row must have no logo and the new ABN. With & and an
        ' empty string, a missing row reads as "" instead of throwing, so the assert still shows a
        ' value.
        Assert.Equal("51 824 753 556", "" & Scalar("SELECT [ABN] FROM [Debtor] WHERE [Logo] IS NULL AND [ID] = @DebtorID", New Hashtable From {{"@DebtorID", _lDebtorID}}))
    End Sub

End Class
