' Runs DBStructure's business classes, and the server queue that applies handheld work, against a
' database created fresh for each test, through the shared connection gtypConnection. Each test
' seeds rows with plain INSERTs, often through Param IDs looked up with clsParamVar.GetID. It then
' calls one business method or clsServerQueue.ProcessQueue, reads the tables back with SQL and
' compares the rows, usually joined into space-separated strings. Tests that save orders or
' process handheld queues first log in as admin and put gchlHandler.UserID on their queue rows.
' The two culture tests switch the thread to de-DE and restore it in a Finally block.
Imports Client
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The SQL forms DBStructure's business classes send that SQL Server accepts, and the database's own
''' procedures and functions, run on the stand-in through the client's connection, each sent by
''' the business class or server queue whose job needs it: a number written before a keyword, an
''' UPDATE of a joined alias (in a batch with a table variable and a cursor), table functions in
''' FROM and CROSS APPLY, procedures on EXEC (the handheld queues' among them), an INSERT without a
''' column list, a variable set row by row in an UPDATE, the catalog, the data wizard's views and
''' schedules, dates kept in UTC, and a second connection while a transaction is open.
''' </summary>
Public Class StandInFormsTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor runs before every test. Each
    ''' test therefore starts on an empty database of its own and does not see rows written by
    ''' another test.
    ''' </summary>
    Public Sub New()
        ' The new database has to exist before the reset below, because that reset works through
        ' gtypConnection, which now points at the new database.
        StartWithNewDatabase("StandInFormsTest")
        ' A new database, as a program started on it: no list rows kept from another.
        DBStructure.clsParamVar.Reset(gtypConnection)
    End Sub

    ''' <summary>
    ''' Counts only the schedule rows that match the given line and day and are not cancelled.
    ''' </summary>
    <Fact>
    Public Sub ProductionLineDay_CountsTheDaysScheduleRows_OfItsLineOnly()
        ' Only the date part matters here, because DayDate is compared with OnLineDate values that
        ' were inserted from the same Today value.
        Dim dteDay As Date = Today
        For Each oRow As Object() In {New Object() {433, dteDay, 0}, New Object() {433, dteDay, 0}, New Object() {433, dteDay, 1}, New Object() {434, dteDay, 0}, New Object() {433, dteDay.AddDays(1), 0}}
            Insert("INSERT INTO [MFG_ProductionSchedule] ([ProductionLineID], [OnLineDate], [IsCancelled]) VALUES (@Line, @Day, @Cancelled)",
                   New Hashtable From {{"@Line", oRow(0)}, {"@Day", oRow(1)}, {"@Cancelled", oRow(2)}})
        Next

        ' Only DayDate is set on the day object, and the line number goes to the call as a
        ' separate argument. The call writes its count back into _ScheduledQty on this same
        ' object.
        Dim typDay As New cls_MFG_ProductionLineDay With {.DayDate = dteDay}
        ' The True return means the query ran. The count itself is checked on the next line.
        Assert.True(DBStructure.clsMFGProductionLineDay.Get_ScheduledQty(typDay, 433, gtypConnection))
        Assert.Equal(2, CInt(typDay._ScheduledQty))
    End Sub

    ''' <summary>
    ''' A delivered line on the manifest leads to the next leg through its NextPlanningID, which is
    ''' matched against the other lines' PrevPlanningID.
    ''' </summary>
    <Fact>
    Public Sub AutoCompleteManifests_MovesTheNextLegOfEachLineToReady()
        ' Maps a tracking status number to the ID of its TRACKING_STATUS Param row, matched on
        ' NumField1. Line statuses are stored as these IDs, not as the bare numbers.
        Dim lTrackingStatus As Func(Of Integer, Long) = Function(iStatus) DBStructure.clsParamVar.GetID(gtypConnection, "TRACKING_STATUS", iStatus, ReturnTypes.NumField1, False)
        ' StatusID 0 is only filler. The manifest's ID is the one thing the call needs.
        Dim lManifestID As Long = Insert("INSERT INTO [TMS_Manifest] ([StatusID]) VALUES (0)", Nothing)
        Dim sLine As String = "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ManifestType], [LineStatusID], [PrevPlanningID], [NextPlanningID]) VALUES (@Manifest, 1, @Status, @Prev, @Next)"
        ' This is the only line on the manifest. It has status 6 and leads on to planning 501.
        Dim lDelivered As Long = Insert(sLine, New Hashtable From {{"@Manifest", lManifestID}, {"@Status", lTrackingStatus(6)}, {"@Prev", 0}, {"@Next", 501}})
        ' This line is on no manifest (ManifestID 0) and starts from planning 501, so it is the
        ' next leg of the line above.
        Dim lNextLeg As Long = Insert(sLine, New Hashtable From {{"@Manifest", 0}, {"@Status", lTrackingStatus(2)}, {"@Prev", 501}, {"@Next", 0}})
        ' Same status as the next leg, but it starts from planning 502, which no manifest line
        ' leads to. It must stay as it is.
        Dim lOtherLeg As Long = Insert(sLine, New Hashtable From {{"@Manifest", 0}, {"@Status", lTrackingStatus(2)}, {"@Prev", 502}, {"@Next", 0}})

        ' On failure, the message shows the connector's last exception. The "" & part makes the
        ' message an empty string when there is no exception.
        Assert.True(DBStructure.clsTMSPOD.AutoCompleteManifests(New List(Of Long) From {lManifestID}, gtypConnection), "" & gtypConnection.dbcConnector.GetErrorException?.Message)
        Dim dtsLines As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [ID], [LineStatusID] FROM [TMS_ManifestLine] ORDER BY [ID]")
        ' Rows come back in insert order. The manifest's line goes from 6 to 7, its next leg from
        ' 2 to 3, and the unrelated leg keeps 2.
        Assert.Equal({lTrackingStatus(7), lTrackingStatus(3), lTrackingStatus(2)}, dtsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("LineStatusID"))))
    End Sub

    ''' <summary>
    ''' Covers shift lookup for completions and the debtor price in force on a search date.
    ''' </summary>
    <Fact>
    Public Sub TableFunctions_ShiftOfEachCompletion_AndTheDebtorPriceInForce()
        ' A night shift from 22:00: a completion at 02:00 belongs to the shift that started the evening before.
        Dim lNight As Long = Insert("INSERT INTO [Shift] ([Code], [StartTime], [EndTime], [RunsOverMidnight]) VALUES ('NIGHT', @Start, @End, 1)",
                                    New Hashtable From {{"@Start", New Date(1900, 1, 1, 22, 0, 0)}, {"@End", New Date(1900, 1, 1, 6, 0, 0)}})
        ' Every completion belongs to batch card 7 and work centre 3. Only the shift and the time
        ' change between rows.
        Dim sCompletion As String = "INSERT INTO [VALLATRO_BatchCardCompletion] ([BatchCardID], [ShiftID], [WorkCentreID], [ActualQty], [CompletionDate]) VALUES (7, @Shift, 3, @Qty, @When)"
        ' 23:00 on 9 March and 02:00 on 10 March both fall in the night shift that started at
        ' 22:00 on 9 March, giving 5 + 7 = 12. The 23:30 completion on 10 March gives 11 in the
        ' next shift. The row with shift ID lNight + 99 points at no shift, so its 13 counts in
        ' neither group.
        For Each oRow As Object() In {New Object() {lNight, 5, New Date(2026, 3, 9, 23, 0, 0)}, New Object() {lNight, 7, New Date(2026, 3, 10, 2, 0, 0)},
                                      New Object() {lNight, 11, New Date(2026, 3, 10, 23, 30, 0)}, New Object() {lNight + 99, 13, New Date(2026, 3, 10, 23, 30, 0)}}
            Insert(sCompletion, New Hashtable From {{"@Shift", oRow(0)}, {"@Qty", oRow(1)}, {"@When", oRow(2)}})
        Next
        ' Groups batch card 7's completions by the shift run they fall in.
        Dim dtsShifts As DataSet = DBStructure.clsBatchCardCompletion.GetBatchCardCompletionsByShift(7, True, False, gtypConnection)
        ' One row per shift run, in start order: 12 for the run starting on 9 March, then 11 for
        ' the run starting on 10 March.
        Assert.Equal({12D, 11D}, dtsShifts.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ActualQty"))))
        ' MinShiftStartDate puts the shift's 22:00 start time on the calendar day the run began.
        ' It is not the date of the completion, so the 02:00 completion still reports 9 March
        ' 22:00.
        Assert.Equal({New Date(2026, 3, 9, 22, 0, 0), New Date(2026, 3, 10, 22, 0, 0)}, dtsShifts.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDate(r("MinShiftStartDate"))))

        ' Two prices of one debtor's pricing code, the later one in force from 1 March.
        Dim lCodeID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PRICING_CODE', 'DEBTOR', 'Debtor prices')", Nothing)
        ' The header joins the pricing code with tables 12 and 40. The search below gives the same
        ' three values, so it finds this header.
        Dim lHeaderID As Long = Insert("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableID_1], [PricingTableID_2]) VALUES (@Code, 12, 40)", New Hashtable From {{"@Code", lCodeID}})
        ' Two ranges with no end date: 10.5 from 1 January, and 11.25 from 1 March.
        For Each oRow As Object() In {New Object() {New Date(2026, 1, 1), 10.5}, New Object() {New Date(2026, 3, 1), 11.25}}
            Insert("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [FixedValue], [Active]) VALUES (@Header, @From, @Value, 1)",
                   New Hashtable From {{"@Header", lHeaderID}, {"@From", oRow(0)}, {"@Value", oRow(1)}})
        Next
        ' On 15 March, the latest range that has already started is the one from 1 March, so the
        ' fixed value expected is 11.25.
        Dim typSearch As New cls_PricingSearch With {.PricingCodeID = lCodeID, .PricingTableID_1 = 12, .PricingTableID_2 = 40, .SearchDate = New Date(2026, 3, 15), .IsQuantityBreak = TrueFalseErrorType.True}
        ' typBreaks is passed in as Nothing. Only the values written into typSearch are checked.
        Dim typBreaks() As cls_PricingQuantityBreak = Nothing
        DBStructure.clsPricing.GetDebtorPricingValues_QtyBreak(typSearch, typBreaks, gtypConnection)
        Assert.Equal(11.25, CDbl(typSearch.FixedValue))
        ' The ranges set no variable value, so the search is expected to report 0.
        Assert.Equal(0.0, typSearch.VariableValue)
        ' The same search object is used again, so FixedValue is overwritten. On 15 February only
        ' the 1 January range has started, so the result is 10.5.
        typSearch.SearchDate = New Date(2026, 2, 15)
        DBStructure.clsPricing.GetDebtorPricingValues_QtyBreak(typSearch, typBreaks, gtypConnection)
        Assert.Equal(10.5, CDbl(typSearch.FixedValue))
    End Sub

    ''' <summary>
    ''' Card IDs come back as a comma-separated string in the ByRef argument.
    ''' </summary>
    <Fact>
    Public Sub Procedures_ListAMasterBatchsCards_AndSetAnEmailLogsStatusFromItsLines()
        ' Two top cards of master batch 4, one with a sub card; a card of another master batch.
        Dim sCard As String = "INSERT INTO [VALLATRO_BatchCard] ([MasterBatchID], [ParentBatchCardID]) VALUES (@Master, @Parent)"
        ' A top card has ParentBatchCardID 0 and carries its master batch ID directly.
        Dim lTop1 As Long = Insert(sCard, New Hashtable From {{"@Master", 4}, {"@Parent", 0}})
        Dim lTop2 As Long = Insert(sCard, New Hashtable From {{"@Master", 4}, {"@Parent", 0}})
        Insert(sCard, New Hashtable From {{"@Master", 5}, {"@Parent", 0}})
        ' The sub card has MasterBatchID 0. It can only be reached through its parent lTop1, so
        ' the list must follow parent links and not just the master column.
        Dim lSub As Long = Insert(sCard, New Hashtable From {{"@Master", 0}, {"@Parent", lTop1}})
        Dim sCardIDs As String = ""
        ' Expected IDs are lTop1, lTop2 and lSub. The card of master batch 5 must be left out.
        Assert.True(DBStructure.clsMasterBatch.GetAllChildBatchCardIDs(4, sCardIDs, gtypConnection))
        ' The order of the returned IDs is not fixed. Both sides are sorted before the comparison.
        Assert.Equal({lTop1, lTop2, lSub}, sCardIDs.Split(","c).Select(Function(s) CLng(s)).OrderBy(Function(l) l))
        ' Master batch 6 has no cards, so the call is expected to return False.
        Assert.False(DBStructure.clsMasterBatch.GetAllChildBatchCardIDs(6, sCardIDs, gtypConnection))

        ' An e-mail log of two lines: pending while both wait, complete once both are done.
        Dim sParam As String = "INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES (@Param, @Code, @Value)"
        ' The email classes find their statuses as Param rows. NumField1 holds each status's enum
        ' value, which lets the code go from an enum value to a row ID and back.
        For Each oRow As Object() In {New Object() {"EMAILLOG_STATUS", "OUTSTANDING", CInt(EnumEmailLogStatus.Pending)}, New Object() {"EMAILLOG_STATUS", "IN_PROGRESS", CInt(EnumEmailLogStatus.InProgress)},
                                      New Object() {"EMAILLOG_STATUS", "COMPLETE", CInt(EnumEmailLogStatus.Complete)}, New Object() {"EMAILLOGDETAIL_STATUS", "PENDING", CInt(EnumEmailLogDetailStatus.Pending)},
                                      New Object() {"EMAILLOGDETAIL_STATUS", "COMPLETED", CInt(EnumEmailLogDetailStatus.Completed)}, New Object() {"EMAILLOGDETAIL_STATUS", "ABORTED", CInt(EnumEmailLogDetailStatus.Aborted)}}
            Insert(sParam, New Hashtable From {{"@Param", oRow(0)}, {"@Code", oRow(1)}, {"@Value", oRow(2)}})
        Next
        ' lPending is the Param row ID of the line status Pending, not the enum value. Lines store
        ' their status as this ID.
        Dim lPending As Long = CLng(DBStructure.clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, gtypConnection, ReturnTypes.ID))
        ' The header starts with StatusID 0. fnHeaderStatus is only read after
        ' UpdateEmailLogHeaderStatus has set the header's status.
        Dim lHeaderID As Long = Insert("INSERT INTO [EmailLogHeader] ([StatusID]) VALUES (0)", Nothing)
        Dim sLine As String = "INSERT INTO [EmailLogLines] ([HeaderID], [StatusID]) VALUES (@Header, @Status)"
        Dim lLine1 As Long = Insert(sLine, New Hashtable From {{"@Header", lHeaderID}, {"@Status", lPending}})
        Dim lLine2 As Long = Insert(sLine, New Hashtable From {{"@Header", lHeaderID}, {"@Status", lPending}})
        ' Reads the single header's status as an enum value, through the NumField1 of the Param
        ' row that its StatusID points to.
        Dim fnHeaderStatus As Func(Of Integer) = Function() CInt(gtypConnection.dbcConnector.GetDataSet("SELECT [P].[NumField1] FROM [EmailLogHeader] AS [H] INNER JOIN [Param] AS [P] ON [P].[ID] = [H].[StatusID]").Tables(0).Rows(0)(0))

        ' The instance keeps the connection it was built with, so its methods below take only a
        ' line ID.
        Dim typEmailLog As New DBStructure.clsEmailLog(gtypConnection)
        ' Both lines are still Pending, so the header is expected to be Pending.
        Assert.True(DBStructure.clsEmailLogHeader.UpdateEmailLogHeaderStatus(lHeaderID, gtypConnection))
        Assert.Equal(CInt(EnumEmailLogStatus.Pending), fnHeaderStatus())
        ' With one line Completed and one Pending, the header moves to InProgress. The line method
        ' is expected to update the header itself, because no further UpdateEmailLogHeaderStatus
        ' call is made.
        Assert.True(typEmailLog.ManuallyComplete_EmailLog(lLine1))
        Assert.Equal(CInt(EnumEmailLogStatus.InProgress), fnHeaderStatus())
        ' With one line Completed and the other cancelled, no line is waiting any more, so the
        ' header becomes Complete.
        Assert.True(typEmailLog.CancelEmail(lLine2))
        Assert.Equal(CInt(EnumEmailLogStatus.Complete), fnHeaderStatus())
    End Sub

    ''' <summary>
    ''' Adds a range inside an open-ended range that already has a quantity break.
    ''' </summary>
    <Fact>
    Public Sub Procedures_SplitAPriceRangeThatSpansANewOne()
        ' A price in force from 1 January with no end, and a quantity break on it.
        Dim lCodeID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PRICING_CODE', 'RANGES', 'Ranges')", Nothing)
        ' PricingTableID_2 is left at its column default. The saved header below sets only
        ' PricingTableID_1.
        Dim lHeaderID As Long = Insert("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableID_1]) VALUES (@Code, 12)", New Hashtable From {{"@Code", lCodeID}})
        ' The existing range runs from 1 January with no EndDate and a fixed value of 10.
        Dim lFirstID As Long = Insert("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [FixedValue], [Active]) VALUES (@Header, @From, 10, 1)",
                                      New Hashtable From {{"@Header", lHeaderID}, {"@From", New Date(2026, 1, 1)}})
        ' The existing range's only quantity break: 0 to 100 at a fixed value of 9.
        Insert("INSERT INTO [PricingQuantityBreak] ([PricingEffectiveDateID], [QtyFrom], [QtyTo], [FixedValue]) VALUES (@Range, 0, 100, 9)", New Hashtable From {{"@Range", lFirstID}})

        ' March at 12: January and February keep 10, and so does April on.
        Dim typPricing As New cls_Pricing
        ' The header's ID is filled in, so the save works on this existing header and does not
        ' create a new one.
        typPricing.Pricing.ID = lHeaderID
        typPricing.Pricing.PricingCodeID = lCodeID
        typPricing.Pricing.PricingTableID_1 = 12
        ' The new range covers 1 March up to 1 April at a fixed value of 12.
        typPricing.Pricing.PricingEffectiveDate = New cls_PricingEffectiveDate With {.PricingHeaderID = lHeaderID, .EffectiveDate = New Date(2026, 3, 1), .EndDate = New Date(2026, 4, 1), .FixedValue = 12, .Active = YesNoType.Yes}
        ' This only builds the SQL batch. Nothing is written until ExecSQL runs it.
        Dim sSQL As String = DBStructure.clsPricing.GetSQL_SavePricingMultipleRanges(typPricing, gtypConnection, False)
        Assert.True(gtypConnection.dbcConnector.ExecSQL(sSQL), "" & gtypConnection.dbcConnector.GetErrorException?.Message)

        ' Lists every range by start date, with a count of the quantity breaks under each one.
        Dim dtsRanges As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [EffectiveDate], [EndDate], [FixedValue], (SELECT COUNT(*) FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = [PricingEffectiveDate].[ID]) AS [Breaks] FROM [PricingEffectiveDate] ORDER BY [EffectiveDate]")
        ' The January range now ends on 1 March and keeps its break. The new range has no breaks.
        ' A third range from 1 April, with no end, carries 10 and a copy of the break. Its NULL
        ' EndDate becomes an empty string, which is why there are two spaces in that row.
        Assert.Equal({"2026-01-01 2026-03-01 10 1", "2026-03-01 2026-04-01 12 0", "2026-04-01  10 1"},
                     dtsRanges.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", If(IsDBNull(r(0)), "", CDate(r(0)).ToString("yyyy-MM-dd")), If(IsDBNull(r(1)), "", CDate(r(1)).ToString("yyyy-MM-dd")), CDbl(r(2)), r(3))))
    End Sub

    <Fact>
    Public Sub Procedures_PickAnOrderFromTheHandheld_MoveItsStockToTheDispatchBin_AndCommitIt()
        ' The login sets gchlHandler.UserID, which goes on the queue row below.
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        ' Ten in bin A-01 by a stock adjustment; the handheld picks four of them in bin B-01 for dispatch bin DSP.
        Dim lDebtorID As Long = Insert("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'Customer One')", Nothing)
        ' BinIDs come back in the order the bin codes are given: A-01 holding the 10, then B-01,
        ' then the dispatch bin DSP.
        Dim typStock = AddStockedProduct(lDebtorID, "BOLT", 10, "A-01", "B-01", "DSP")
        Dim lPrincipalID As Long = typStock.PrincipalID, lWarehouseID As Long = typStock.WarehouseID, lBins As Long() = typStock.BinIDs, lProductID As Long = typStock.ProductID

        ' The order starts as Unpicked. Its status is given as the ID of the status row, not the
        ' enum value.
        Dim typOrder As New cls_CustomerOrder With {.OrderNo = "CO1", .CustomerID = lDebtorID, .PrincipalID = lPrincipalID, .WarehouseID = lWarehouseID, .OrderDate = Today, .DeliveryDate = Today,
            .DateEntered = Now, .LastUpdated = Now, .DeliveryRequired = YesNoType.No, .OperationalStatusID = DBStructure.clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Unpicked, gtypConnection)}
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = lProductID, .QtyOrdered = 4, .SOHQuantity = 4})
        ' After SaveCustomerOrder, typOrder.ID and the line's ID are read, so both must be set by
        ' then.
        SaveCustomerOrder(typOrder)
        ' The header of the handheld pick names DSP as the dispatch bin.
        Insert("INSERT INTO [ServerCustomerOrderPick] ([CustomerOrderID], [DispatchBinID], [Notes]) VALUES (@OrderID, @DispatchBinID, '')", New Hashtable From {{"@OrderID", typOrder.ID}, {"@DispatchBinID", lBins(2)}})
        ' One batch row: 4 ordered, picked and shipped. It was taken from stock bin A-01 into pick
        ' bin B-01 and has PickedFlag and ScannedFlag set.
        Insert("INSERT INTO [ServerCustomerOrderPickBatches] ([CustomerOrderID], [CustomerOrderLineID], [ProductID], [SerialBatch], [BinLocationID], [StockBinLocationID], [GradeID], [NotesID], " &
               "[QtyOrdered], [QtyPicked], [QtyShipped], [PickedFlag], [CreateSerial], [PackageID], [ScannedFlag], [PickUOMPickedQty], [PickUOMShippedQty], [PickProdAltUOMID]) " &
               "VALUES (@OrderID, @LineID, @ProductID, '', @PickBin, @StockBin, 0, 0, 4, 4, 4, 1, 0, 0, 1, 4, 4, 0)",
               New Hashtable From {{"@OrderID", typOrder.ID}, {"@LineID", typOrder.CustomerOrderLines(0).ID}, {"@ProductID", lProductID}, {"@PickBin", lBins(1)}, {"@StockBin", lBins(0)}})
        ' The queue row ties the pick to the order through ReferenceID, with the PickDespatch
        ' action.
        Insert("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @OrderID, @Action, GETDATE(), @UserID)",
               New Hashtable From {{"@Type", CInt(eServerQueueReferenceType.CustomerOrder)}, {"@OrderID", typOrder.ID}, {"@Action", CInt(eServerQueueAction.PickDespatch)}, {"@UserID", gchlHandler.UserID}})

        ' Applies every queued row in one call. The checks below read only what it left behind.
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)
        Dim fnScalar As Func(Of String, Object) = Function(sSQL) gtypConnection.dbcConnector.GetDataSet(sSQL).Tables(0).Rows(0)(0)
        ' A count of 0 means the processed row was taken off the queue.
        Assert.Equal(0L, CLng(fnScalar("SELECT COUNT(*) FROM [ServerQueue]")))
        ' Six left in A-01, none in B-01 that it passed through, four in the dispatch bin and reserved there for the order.
        Dim dtsBins As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [BinLocationID], [SOHQty], [ReservedQty] FROM [WMS_ProdWHBatchBin] ORDER BY [BinLocationID]")
        ' The 4 move from A-01 to DSP through B-01: A-01 goes from 10 to 6, B-01 ends at 0, and
        ' DSP holds 4, all reserved for the order.
        Assert.Equal({lBins(0) & ":6:0", lBins(1) & ":0:0", lBins(2) & ":4:4"}, dtsBins.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & CDec(r(1)) & ":" & CDec(r(2))))
        ' The warehouse total stays at 10, because stock only moved between bins.
        Assert.Equal(10D, CDec(fnScalar("SELECT SUM([SOHQty]) FROM [WMS_ProdWH]")))
        ' The batch shows 4 committed to the order.
        Assert.Equal(4D, CDec(fnScalar("SELECT [CommittedQty] FROM [WMS_ProdWHBatch]")))
        Assert.Equal(1, CInt(fnScalar("SELECT [WasPicked] FROM [CustomerOrder]")))
        Assert.Equal(4D, CDec(fnScalar("SELECT SUM([SOHQtyShipped]) FROM [CustomerOrderBatchDetail]")))
    End Sub

    ''' <summary>
    ''' Processes the handheld pallet queue twice for the same consignment, company and transfer
    ''' number.
    ''' </summary>
    <Fact>
    Public Sub PalletQueue_InsertsWithoutAColumnList_IntoATableWithAnIdentity_ThenUpdatesThatRow()
        ' A handheld's pallet count for consignment 5, then a correction of it.
        Dim sQueue As String = "INSERT INTO [PDA_ConsignmentPalletQueue] ([PDAUID], [ConsignmentID], [PalletCompanyID], [QtyIn], [QtyOut], [PalletTransferNo], [QtyExchange], [LastUserID]) " &
                               "VALUES (@PDAUID, 5, 2, @QtyIn, 1, 'T1', 0, 0)"
        ' Turns each pallet row into its values joined by spaces, with numbers through CDec and
        ' strings as they are, and joins rows with ";". Two pallet rows would therefore show up as
        ' two ";"-separated parts.
        Dim fnPallets As Func(Of String) = Function() String.Join(";", gtypConnection.dbcConnector.GetDataSet("SELECT [ID], [ConsignmentID], [PalletCompanyID], [QtyIn], [QtyOut], [PalletTransferNo] FROM [TMS_ConsignmentPallet]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(o) If(TypeOf o Is String, o, CDec(o))))))
        Dim typPallets As New DBStructure.clsTMS_ConsignmentPallet
        ' The first count from handheld P1: 3 in, 1 out, transfer T1.
        Insert(sQueue, New Hashtable From {{"@PDAUID", "P1"}, {"@QtyIn", 3}})
        typPallets.ProcessPDAConsignmentPalletQueue(gtypConnection)
        ' The first pass creates pallet row 1 with the queued values.
        Assert.Equal("1 5 2 3 1 T1", fnPallets())
        ' A second count from another handheld, P2, for the same consignment, company and
        ' transfer, now with 4 in.
        Insert(sQueue, New Hashtable From {{"@PDAUID", "P2"}, {"@QtyIn", 4}})
        typPallets.ProcessPDAConsignmentPalletQueue(gtypConnection)
        ' The same row 1 now shows 4 in. The second count replaced the first rather than being
        ' added to it (which would give 7) or creating a second row.
        Assert.Equal("1 5 2 4 1 T1", fnPallets())
        ' Both queue rows are gone after processing.
        Assert.Equal(0, gtypConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [PDA_ConsignmentPalletQueue]").Tables(0).Rows.Count)
    End Sub

    ''' <summary>
    ''' Groups the distribution rows into journal lines per account, numbers the lines, and links
    ''' each distribution row back to its line.
    ''' </summary>
    <Fact>
    Public Sub JournalFromDistribution_NumbersItsLinesRowByRow_ThroughAVariableInTheUpdate()
        ' A journal's distribution: two amounts on account 11, one on account 12.
        Dim lHeaderID As Long = Insert("INSERT INTO [FMS_JournalHeader] ([JournalDescription]) VALUES ('Depreciation')", Nothing)
        ' Account 11 gets 5 and 2, and account 12 gets -7. All rows have exchange rate 1 and no
        ' currency.
        For Each oRow As Object() In {New Object() {11, 5}, New Object() {12, -7}, New Object() {11, 2}}
            Insert("INSERT INTO [FMS_DistributionDetail] ([JournalHeaderID], [GL_AccountID], [GL_LocationID], [Amount], [ExchangeRate]) VALUES (@Header, @Account, 1, @Amount, 1)",
                   New Hashtable From {{"@Header", lHeaderID}, {"@Account", oRow(0)}, {"@Amount", oRow(1)}})
        Next
        ' The method returns the SQL text, which is then run with ExecSQL. The header ID limits it
        ' to this journal's distribution.
        Assert.True(gtypConnection.dbcConnector.ExecSQL(DBStructure.clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lHeaderID, gtypConnection)), "" & gtypConnection.dbcConnector.GetErrorException?.Message)
        Dim dtsLines As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [JD].[JournalLineNo], [JD].[GL_AccountID], [JD].[Amount], (SELECT COUNT(*) FROM [FMS_DistributionDetail] AS [DD] WHERE [DD].[JournalLineID] = [JD].[ID]) FROM [FMS_JournalDetail] AS [JD] ORDER BY [JD].[GL_AccountID]")
        Assert.Equal({"1 11 7 2", "2 12 -7 1"}, dtsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(o) CDec(o)))))

        ' Another journal, its two amounts on account 11 in two currencies: a line each, and each
        ' distribution row is linked to the line of its own currency.
        lHeaderID = Insert("INSERT INTO [FMS_JournalHeader] ([JournalDescription]) VALUES ('Revaluation')", Nothing)
        ' Both amounts go to account 11: 5 in currency 0 at rate 1, and 3 in currency 2 at rate
        ' 1.5.
        For Each oRow As Object() In {New Object() {5, 0, 1}, New Object() {3, 2, 1.5}}
            Insert("INSERT INTO [FMS_DistributionDetail] ([JournalHeaderID], [GL_AccountID], [GL_LocationID], [Amount], [CurrencyID], [ExchangeRate]) VALUES (@Header, 11, 1, @Amount, @CurrencyID, @Rate)",
                   New Hashtable From {{"@Header", lHeaderID}, {"@Amount", oRow(0)}, {"@CurrencyID", oRow(1)}, {"@Rate", oRow(2)}})
        Next
        Assert.True(gtypConnection.dbcConnector.ExecSQL(DBStructure.clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lHeaderID, gtypConnection)), "" & gtypConnection.dbcConnector.GetErrorException?.Message)
        ' A distribution row is counted only if it is linked to a line of the same currency. A row
        ' linked to the other currency's line would not count.
        dtsLines = gtypConnection.dbcConnector.GetDataSet("SELECT [JD].[CurrencyID], [JD].[Amount], (SELECT COUNT(*) FROM [FMS_DistributionDetail] AS [DD] WHERE [DD].[JournalLineID] = [JD].[ID] AND [DD].[CurrencyID] = [JD].[CurrencyID]) FROM [FMS_JournalDetail] AS [JD] WHERE [JD].[JournalHeaderID] = " & lHeaderID & " ORDER BY [JD].[CurrencyID]")
        ' One line per currency, 5 and 3, not a single summed line for account 11. Each line has
        ' exactly its own currency's row linked to it.
        Assert.Equal({"0 5 1", "2 3 1"}, dtsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(o) CDec(o)))))
    End Sub

    ''' <summary>
    ''' Also checks the catalog lookups that report missing columns and find views.
    ''' </summary>
    <Fact>
    Public Sub SyncConfig_TakesTheServersTime_ChecksItsColumnsInTheCatalog_AndItsProcessesGetAGuidEach()
        ' FullClassName names the table before the dot. Code and Description exist as columns, and
        ' Colour is there to fail the check.
        Dim typConfig As New DBStructure.cls_SyncConfig With {.FullClassName = "Param.SYNC_DIRECTION", .GUID = Guid.NewGuid(), .LastPostSyncID = 0, .LastGetSyncID = 0,
                                                              .SyncColumns = New List(Of String) From {"Code", "Description", "Colour"}}
        ' On failure, the handler's message history is shown.
        Assert.True(DBStructure.clsSyncConfig.InsertSyncConfig(typConfig, gtypConnection), gchlHandler.GetMessageHistory())
        ' The stored time is expected to be the server's current time, within a minute of the
        ' local Now. It is not a value the caller passed in.
        Dim dteSaved As Date = CDate(gtypConnection.dbcConnector.GetDataSet("SELECT [UpdateDateTimeOffset] FROM [SyncConfig]").Tables(0).Rows(0)(0))
        Assert.True(Math.Abs((dteSaved - Now).TotalMinutes) < 1, dteSaved.ToString)

        ' The Param table has a code and a description, but no colour.
        Dim typResult = New DBStructure.clsSync().CheckSQLColumnsExists(gtypConnection, typConfig)
        Assert.False(typResult.IsSuccessful)
        ' The message names only the missing column, Colour, and ends with a line break.
        Assert.Equal("DB table : Param does not have a column named : Colour" & vbCrLf, typResult.Message)
        ' The test expects StockOrderBatch to be found as a view. Param, which these tests use as
        ' a table, is expected not to be.
        Assert.True(DBStructure.clsMELNEREX_View.ViewExists_InDB("StockOrderBatch", gtypConnection))
        Assert.False(DBStructure.clsMELNEREX_View.ViewExists_InDB("Param", gtypConnection))

        ' Two processes for the same config, sequence numbers 1 and 2, with no GUID given.
        For iSequence As Integer = 1 To 2
            Assert.True(DBStructure.clsSyncConfigProcess.InsertSyncConfigProcess(New DBStructure.cls_SyncConfigProcess With {.SyncConfigId = typConfig.ID, .SequenceNo = iSequence, .FullMethodName = "DBStructure.clsSync.CheckSQLColumnsExists"}, gtypConnection))
        Next
        Dim lstGuids As List(Of Guid) = gtypConnection.dbcConnector.GetDataSet("SELECT [GUID] FROM [SyncConfigProcess]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) Guid.Parse(r(0).ToString)).ToList
        ' Two distinct values means each process was given a GUID of its own.
        Assert.Equal(2, lstGuids.Distinct.Count)
    End Sub

    <Fact>
    Public Sub StockOrderBookedOnAHandheld_IsMadeWithItsLine_AndItsStockPutOnOrder()
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        ' The product starts with no stock and has a single bin, R-01, where the receipt is
        ' expected.
        Dim typStock = AddStockedProduct(0, "NUT", 0, "R-01")
        Dim lPrincipalID As Long = typStock.PrincipalID, lWarehouseID As Long = typStock.WarehouseID, lBinID As Long = typStock.BinIDs(0), lProductID As Long = typStock.ProductID

        ' A new order booked on a handheld (its own number 9001): ten of a batch expected in the receipt bin, none received yet.
        Dim htValues As New Hashtable From {{"@PrincipalID", lPrincipalID}, {"@WarehouseID", lWarehouseID}, {"@ProductID", lProductID}, {"@BinID", lBinID},
                                            {"@Type", CInt(eServerQueueReferenceType.Receipt)}, {"@Action", CInt(eServerQueueAction.ReceiptNew)}, {"@UserID", gchlHandler.UserID}}
        ' IsNew 1 with StockOrderID 9001 is the handheld's own number. No StockOrder row exists
        ' yet.
        Insert("INSERT INTO [ServerStockOrderReceipt] ([StockOrderID], [PrincipalID], [WarehouseID], [IsNew], [Reference], [CustomerReference], [Instructions], [DeliveryDocketNo]) " &
               "VALUES (9001, @PrincipalID, @WarehouseID, 1, 'Booked', '', '', '')", htValues)
        ' StockOrderLineID 0: the batch row has no order line yet. 10 are expected and none
        ' received.
        Insert("INSERT INTO [ServerStockOrderReceiptBatches] ([StockOrderID], [StockOrderLineID], [ProductID], [SerialBatch], [QtyOrdered], [QtyReceived], [BinLocationID], [ScannedFlag]) " &
               "VALUES (9001, 0, @ProductID, 'B1', 10, 0, @BinID, 1)", htValues)
        ' The queue row refers to the handheld's number, 9001, not to a database ID.
        Insert("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, 9001, @Action, GETDATE(), @UserID)", htValues)
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)

        ' The test expects no LastError lines from the queue at all.
        Assert.Equal(New String() {}, ReadLines("SELECT [LastError] FROM [ServerQueue]", " "))
        ' The order is created as Transferred and keeps the handheld's reference.
        Assert.Equal({DBStructure.clsParamVar.GetID(gtypConnection, "STOCK_ORDER_STATUS", eStockOrderStatus.Transferred) & " Booked"}, ReadLines("SELECT [StatusID], [Reference] FROM [StockOrder]", " "))
        ' The created line holds 10 ordered in both quantity columns and nothing received.
        Assert.Equal({"10 10 0 0"}, ReadLines("SELECT [QtyOrdered], [SOHQtyOrdered], [QtyReceived], [SOHQtyReceived] FROM [StockOrderLine]", " "))
        ' The batch row is linked to the single new line, with its batch and bin kept.
        Assert.Equal({"10 0 B1 " & lBinID}, ReadLines("SELECT [QtyOrdered], [QtyReceived], [SerialBatch], [BinLocationID] FROM [StockOrderBatchDetail] WHERE [StockOrderLineID] = (SELECT [ID] FROM [StockOrderLine])", " "))
        ' The new order puts 10 on order for the warehouse.
        Assert.Equal({"10"}, ReadLines("SELECT [OnOrderQty] FROM [WMS_ProdWH]", " "))
    End Sub

    ''' <summary>
    ''' The SMS log finds its manifest line through DocumentID_2.
    ''' </summary>
    <Fact>
    Public Sub SMSSentForAManifestLine_MarksThatLineSent()
        Dim sParam As String = "INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES (@Param, @Code, @Value)"
        ' The log's DocumentTypeID is this row's ID, and its NumField1 marks the type as Manifest.
        Dim lManifestType As Long = Insert(sParam, New Hashtable From {{"@Param", "EXPORT_MAILING_TYPE"}, {"@Code", "MANIFEST"}, {"@Value", CInt(EnumEmailAndExportType.Manifest)}})
        ' The test does not insert this MANIFEST_SMS_STATUS row. It expects the new database to
        ' already have one with NumField1 1.
        Dim lSentID As Long = CLng(gtypConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = 'MANIFEST_SMS_STATUS' AND [NumField1] = 1").Tables(0).Rows(0)(0))
        Dim lManifestID As Long = Insert("INSERT INTO [TMS_Manifest] ([StatusID]) VALUES (0)", Nothing)
        ' Two lines on the manifest, both with no SMS status yet.
        Dim lLineIDs As Long() = {1, 2}.Select(Function(i) Insert("INSERT INTO [TMS_ManifestLine] ([ManifestID]) VALUES (@ManifestID)", New Hashtable From {{"@ManifestID", lManifestID}})).ToArray
        ' The log points at the manifest and at the second line only.
        Dim lLogID As Long = Insert("INSERT INTO [SMSLog] ([DocumentTypeID], [DocumentID], [DocumentID_2]) VALUES (@Type, @ManifestID, @LineID)",
                                    New Hashtable From {{"@Type", lManifestType}, {"@ManifestID", lManifestID}, {"@LineID", lLineIDs(1)}})

        Call New DBStructure.clsSendSMS_MessageMedia().PostProcess(True, lLogID, Nothing, "", gtypConnection)
        ' Only the second line gets the sent status. The first line keeps 0.
        Assert.Equal({0L, lSentID}, gtypConnection.dbcConnector.GetDataSet("SELECT [SMSStatusID] FROM [TMS_ManifestLine] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))))
    End Sub

    <Fact>
    Public Sub BulkPickSlip_PickedOnAHandheld_ShipsEachOrderItsShare_FromTheBinTheStockWasMovedTo()
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        ' Ten in bin A-01; two orders of the same product, three and five, on one slip being picked.
        Dim typStock = AddStockedProduct(0, "BOLT", 10, "A-01", "B-01")
        Dim lPrincipalID As Long = typStock.PrincipalID, lWarehouseID As Long = typStock.WarehouseID, lBins As Long() = typStock.BinIDs, lProductID As Long = typStock.ProductID
        ' The ID of the Picking status row, used for both the slip and its orders.
        Dim lPicking As Long = DBStructure.clsParamVar.GetID(gtypConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Picking)
        Dim lSlipID As Long = Insert("INSERT INTO [CustomerOrderBulkSlip] ([SlipNumber], [StatusID], [AssignedToID], [PrincipalID], [WarehouseID]) VALUES ('S1', @Status, @UserID, @PrincipalID, @WarehouseID)",
                                     New Hashtable From {{"@Status", lPicking}, {"@UserID", gchlHandler.UserID}, {"@PrincipalID", lPrincipalID}, {"@WarehouseID", lWarehouseID}})
        ' Order numbers come from the quantities, giving CO3 and CO5.
        For Each dQty As Double In {3, 5}
            Dim typOrder As New cls_CustomerOrder With {.OrderNo = "CO" & dQty, .PrincipalID = lPrincipalID, .WarehouseID = lWarehouseID, .OrderDate = Today, .DeliveryDate = Today,
                .DateEntered = Now, .LastUpdated = Now, .DeliveryRequired = YesNoType.No, .OperationalStatusID = lPicking}
            typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = lProductID, .QtyOrdered = dQty, .SOHQuantity = dQty})
            SaveCustomerOrder(typOrder)
            ' The slip link is set with an UPDATE after the save. Insert is used here only to run
            ' the statement.
            Insert("UPDATE [CustomerOrder] SET [BulkPickSlipID] = @SlipID WHERE [ID] = @ID", New Hashtable From {{"@SlipID", lSlipID}, {"@ID", typOrder.ID}})
        Next

        ' The handheld picked all eight into bin B-01, taking them from A-01.
        Dim htValues As New Hashtable From {{"@SlipID", lSlipID}, {"@ProductID", lProductID}, {"@PickBin", lBins(1)}, {"@StockBin", lBins(0)}, {"@UserID", gchlHandler.UserID},
                                            {"@Type", CInt(eServerQueueReferenceType.CustomerOrderBulkPick)}, {"@Action", CInt(eServerQueueAction.CustomerOrderBulkPick)}}
        Insert("INSERT INTO [ServerCustomerOrderBulkPick] ([BulkPickSlipID], [Notes], [DispatchBinID], [ShortPickFlag]) VALUES (@SlipID, '', 0, 0)", htValues)
        ' A single batch row covers the whole slip: 8 picked and shipped from A-01 into B-01. It
        ' does not say how the 8 split between the orders.
        Insert("INSERT INTO [ServerCustomerOrderBulkPickBatches] ([BulkPickSlipID], [ProductID], [ProductUOMID], [SerialBatch], [GradeID], [BinLocationID], [StockBinLocationID], [PackageID], " &
               "[QtyPicked], [QtyShipped], [PickedFlag], [CrossDockFlag], [CNItemLineID], [DestinationID]) VALUES (@SlipID, @ProductID, 0, '', 0, @PickBin, @StockBin, 0, 8, 8, 1, 0, 0, 0)", htValues)
        Insert("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @SlipID, @Action, GETDATE(), @UserID)", htValues)
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)

        Assert.Equal(New String() {}, ReadLines("SELECT [LastError] FROM [ServerQueue]", " "))
        ' The 8 are shared out by what each order asked for: 3 to the first order and 5 to the
        ' second.
        Assert.Equal({"3 3", "5 5"}, ReadLines("SELECT [QtyOrdered], [QtyShipped] FROM [CustomerOrderLine] ORDER BY [ID]", " "))
        ' A-01 keeps 10 - 8 = 2. B-01 holds the 8, all reserved.
        Assert.Equal({lBins(0) & " 2 0", lBins(1) & " 8 8"}, ReadLines("SELECT [BinLocationID], [SOHQty], [ReservedQty] FROM [WMS_ProdWHBatchBin] ORDER BY [BinLocationID]", " "))
        ' The 8 shipped are committed at batch level.
        Assert.Equal({"8"}, ReadLines("SELECT [CommittedQty] FROM [WMS_ProdWHBatch]", " "))
        ' DISTINCT gives one line, which means both orders share the Picked status and WasPicked =
        ' 1.
        Assert.Equal({DBStructure.clsParamVar.GetID(gtypConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Picked) & " 1"}, ReadLines("SELECT DISTINCT [OperationalStatusID], [WasPicked] FROM [CustomerOrder]", " "))
    End Sub

    <Fact>
    Public Sub PurchaseOrderReceivedOnAHandheld_IsMadeWithItsReceivedLine()
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        ' An empty product in a single bin, R-01, as in the stock order test.
        Dim typStock = AddStockedProduct(0, "NUT", 0, "R-01")
        Dim lPrincipalID As Long = typStock.PrincipalID, lWarehouseID As Long = typStock.WarehouseID, lBinID As Long = typStock.BinIDs(0), lProductID As Long = typStock.ProductID

        ' Six of a batch received on a handheld into bin R-01, with no order before it (its own number 7001).
        Dim htValues As New Hashtable From {{"@PrincipalID", lPrincipalID}, {"@WarehouseID", lWarehouseID}, {"@ProductID", lProductID}, {"@BinID", lBinID}, {"@UserID", gchlHandler.UserID},
                                            {"@Received", DBStructure.clsParamVar.GetID(gtypConnection, "PURCHASE_ORDER_STATUS", 2)}, {"@Today", Today},
                                            {"@Type", CInt(eServerQueueReferenceType.PurchaseOrder)}, {"@Action", CInt(eServerQueueAction.Update)}}
        ' No PurchaseOrder row has ID 7001, so processing has to create the order from this row.
        Insert("INSERT INTO [ServerPurchaseOrder] ([PurchaseOrderID], [OrderNo], [BackOrderNo], [OrderDate], [DateWanted], [AllowBackOrderFlag], [PrincipalID], [WarehouseID], [SupplierID], " &
               "[Reference], [DeliveryDocketNo], [StatusID], [ReceiptDate], [UserID]) VALUES (7001, 'P7001', '', @Today, @Today, 0, @PrincipalID, @WarehouseID, 0, 'Came in', 'DD7', @Received, @Today, @UserID)", htValues)
        ' PurchaseOrderLineID 0: the received batch has no order line to attach to. 6 of batch L1
        ' were received into R-01.
        Insert("INSERT INTO [ServerPurchaseOrderBinLine] ([PurchaseOrderID], [PurchaseOrderLineID], [ProductID], [SerialBatch], [QtyReceived], [UOMID], [GradeID], [BinLocationID]) " &
               "VALUES (7001, 0, @ProductID, 'L1', 6, 0, 0, @BinID)", htValues)
        Insert("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, 7001, @Action, GETDATE(), @UserID)", htValues)
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)

        Assert.Equal(New String() {}, ReadLines("SELECT [LastError] FROM [ServerQueue]", " "))
        ' The created order carries the status, reference and delivery docket from the server row.
        Assert.Equal({htValues("@Received") & " Came in DD7"}, ReadLines("SELECT [StatusID], [Reference], [DeliveryDocketNo] FROM [PurchaseOrder]", " "))
        ' With no order before it, the line is made with 6 ordered, the same as the 6 received.
        Assert.Equal({"6 6"}, ReadLines("SELECT [QtyOrdered], [QtyReceived] FROM [PurchaseOrderLine]", " "))
        ' The batch detail keeps the received batch and bin.
        Assert.Equal({"6 L1 " & lBinID}, ReadLines("SELECT [QtyReceived], [SerialBatch], [BinLocationID] FROM [PurchaseOrderBatchDetail]", " "))
    End Sub

    <Fact>
    Public Sub PurchaseOrder_IsSavedWithItsFractionalAnswer_UnderACommaDecimalCulture()
        ' An order with a line and its batch line, whose question was answered 2.5, loaded with its answers.
        Dim htValues As New Hashtable From {{"@OrderID", Insert("INSERT INTO [PurchaseOrder] ([OrderNo]) VALUES ('P8001')")}}
        htValues("@LineID") = Insert("INSERT INTO [PurchaseOrderLine] ([PurchaseOrderID], [QtyOrdered]) VALUES (@OrderID, 4)", htValues)
        htValues("@BatchID") = Insert("INSERT INTO [PurchaseOrderBatchDetail] ([PurchaseOrderID], [PurchaseOrderLineID], [QtyOrdered]) VALUES (@OrderID, @LineID, 4)", htValues)
        ' The answer 2.5 is written as an SQL literal under the default culture.
        Insert("INSERT INTO [PurchaseOrderAnswer] ([PurchaseOrderID], [PurchaseOrderBatchDetailID], [QuestionID], [NumericAnswer], [TextAnswer]) VALUES (@OrderID, @BatchID, 1, 2.5, '')", htValues)
        ' The order is loaded as the application would load it before saving it again.
        Dim typOrder As cls_PurchaseOrder = DBStructure.clsPurchaseOrder.GetPurchaseOrderDetails(CLng(htValues("@OrderID")), gtypConnection, True)

        ' Saved again where the decimal separator is a comma: the answer stays one value, 2.5.
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE, 2.5 formats as "2,5". The test expects the save to still store a single
        ' value of 2.5.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(DBStructure.clsPurchaseOrder.UpdatePurchaseOrder(typOrder, False, gtypConnection), gchlHandler.GetMessageHistory())
        Finally
            ' Restored in Finally, so the thread does not stay in de-DE when the assertion throws.
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' Read back under the restored culture, so the expected text uses a point.
        Assert.Equal({"2.5"}, ReadLines("SELECT [NumericAnswer] FROM [PurchaseOrderAnswer]"))
    End Sub

    <Fact>
    Public Sub SyncedPurchaseOrderLines_PutTheirWarehousesOnOrderRight()
        ' An entered order wanting six more of the product, a cancelled one wanting seven; the warehouse says ninety-nine on order.
        Dim lWarehouseID As Long = Insert("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH1', 'WH1')", Nothing)
        ' 99 on order is a wrong starting value. The sync is expected to recompute it from the
        ' order lines, not add to it.
        Insert("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [PrincipalID], [OnOrderQty]) VALUES (3, @WarehouseID, 1, 99)", New Hashtable From {{"@WarehouseID", lWarehouseID}})
        Dim gLine As Guid = Guid.NewGuid()
        ' The entered order wants 8 and has 2 received. The cancelled order wants 7 and has 0
        ' received. Only the entered line's GUID appears in the sync result.
        For Each oRow As Object() In {New Object() {ePurchaseOrderStatus.Entered, 8, 2, gLine.ToString}, New Object() {ePurchaseOrderStatus.Cancelled, 7, 0, Guid.NewGuid().ToString}}
            Dim lOrderID As Long = Insert("INSERT INTO [PurchaseOrder] ([WarehouseID], [StatusID]) VALUES (@WarehouseID, @Status)",
                                          New Hashtable From {{"@WarehouseID", lWarehouseID}, {"@Status", DBStructure.clsParamVar.GetID(gtypConnection, "PURCHASE_ORDER_STATUS", CInt(oRow(0)))}})
            Insert("INSERT INTO [PurchaseOrderLine] ([PurchaseOrderID], [ProductID], [SOHQtyOrdered], [SOHQtyReceived], [GUID]) VALUES (@OrderID, 3, @Ordered, @Received, @GUID)",
                   New Hashtable From {{"@OrderID", lOrderID}, {"@Ordered", oRow(1)}, {"@Received", oRow(2)}, {"@GUID", oRow(3)}})
        Next
        ' The sync result names only gLine, yet the warehouse figure below has to count the
        ' product's lines across orders.
        Assert.True(DBStructure.clsSyncConfig.PostProcessPurchaseOrderLines(gtypConnection, Nothing, New List(Of cls_Sync.SyncResult) From {New cls_Sync.SyncResult With {.GUID = gLine}}))
        ' 8 - 2 = 6 from the entered order. The cancelled order's 7 is not counted, and the old 99
        ' is replaced.
        Assert.Equal(6D, CDec(gtypConnection.dbcConnector.GetDataSet("SELECT [OnOrderQty] FROM [WMS_ProdWH]").Tables(0).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SalesOrderBulkPickSlip_PickedOnAHandheld_ShipsEachOrderItsShare_AndReservesInsteadOfCommitting()
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        ' Ten in bin A-01; two sales orders of the same product, three and five, committed, on one slip whose pick job is out.
        Dim typStock = AddStockedProduct(0, "BOLT", 10, "A-01")
        Dim lPrincipalID As Long = typStock.PrincipalID, lWarehouseID As Long = typStock.WarehouseID, lBinID As Long = typStock.BinIDs(0), lProductID As Long = typStock.ProductID
        ' The ID of the PickJobGenerated status row, used for both the slip and the orders.
        Dim lPickJob As Long = DBStructure.clsParamVar.GetID(gtypConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.PickJobGenerated)
        Dim lSlipID As Long = Insert("INSERT INTO [SalesOrderBulkSlip] ([SlipNumber], [StatusID], [AssignedToID], [WarehouseID]) VALUES ('S1', @Status, @UserID, @WarehouseID)",
                                     New Hashtable From {{"@Status", lPickJob}, {"@UserID", gchlHandler.UserID}, {"@WarehouseID", lWarehouseID}})
        For Each dQty As Double In {3, 5}
            ' Both orders share OrderNo SO1. They are told apart by ID only.
            Dim lOrderID As Long = Insert("INSERT INTO [SalesOrder] ([OrderNo], [OperationalStatusID], [BulkPickSlipID]) VALUES ('SO1', @Status, @SlipID)", New Hashtable From {{"@Status", lPickJob}, {"@SlipID", lSlipID}})
            Insert("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [QtyOrdered], [SOHQtyOrdered]) VALUES (@OrderID, @ProductID, @WarehouseID, @Qty, @Qty)",
                   New Hashtable From {{"@OrderID", lOrderID}, {"@ProductID", lProductID}, {"@WarehouseID", lWarehouseID}, {"@Qty", dQty}})
            ' Commits each order's line against the warehouse as its status requires.
            Assert.True(DBStructure.clsSalesOrderLine.ReApplyCommittments(lOrderID, lPickJob, gtypConnection))
        Next
        ' 3 + 5 = 8 committed for the product at warehouse level.
        Assert.Equal({"8"}, ReadLines("SELECT [CommittedQty] FROM [WMS_ProdWH]", " "))

        ' The handheld picked all eight from A-01, and the server's queue applies the pick.
        Dim htValues As New Hashtable From {{"@SlipID", lSlipID}, {"@ProductID", lProductID}, {"@BinID", lBinID}, {"@UserID", gchlHandler.UserID},
                                            {"@Type", CInt(eServerQueueReferenceType.SalesOrderBulkSlip)}, {"@Action", CInt(eServerQueueAction.Update)}}
        Insert("INSERT INTO [ServerSalesOrderBulkPick] ([BulkPickSlipID], [Notes], [DispatchBinID], [ShortPickFlag]) VALUES (@SlipID, '', 0, 0)", htValues)
        ' One batch row for the whole slip: 8 picked and shipped from A-01.
        Insert("INSERT INTO [ServerSalesOrderBulkPickBatches] ([BulkPickSlipID], [ProductID], [SerialBatch], [GradeID], [QtyShipped], [QtyPicked], [PickedFlag], [ProductUOMID], [PackageID], [BinLocationID]) " &
               "VALUES (@SlipID, @ProductID, '', 0, 8, 8, 1, 0, 0, @BinID)", htValues)
        Insert("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @SlipID, @Action, GETDATE(), @UserID)", htValues)
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)

        Assert.Equal(New String() {}, ReadLines("SELECT [LastError] FROM [ServerQueue]", " "))
        ' Each order ships its own quantity out of the 8.
        Assert.Equal({"3 3", "5 5"}, ReadLines("SELECT [QtyOrdered], [QtyShipped] FROM [SalesOrderLine] ORDER BY [ID]", " "))
        ' The bin still holds all 10, because nothing left it. 8 of them are now reserved.
        Assert.Equal({"10 8"}, ReadLines("SELECT [SOHQty], [ReservedQty] FROM [WMS_ProdWHBatchBin]", " "))
        ' The warehouse commitment of 8 is released, giving 0, so the stock is now reserved rather
        ' than committed.
        Assert.Equal({"0"}, ReadLines("SELECT [CommittedQty] FROM [WMS_ProdWH]", " "))
        Dim lPicked As Long = DBStructure.clsParamVar.GetID(gtypConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Picked)
        ' UNION removes duplicates, so a single line means both orders and the slip share the
        ' Picked status ID.
        Assert.Equal({CStr(lPicked)}, ReadLines("SELECT [OperationalStatusID] FROM [SalesOrder] UNION SELECT [StatusID] FROM [SalesOrderBulkSlip]", " "))
    End Sub

    ''' <summary>
    ''' The line totals 40 and 60 add up to 100 in both cases. Only the charge's SubTotal changes.
    ''' </summary>
    <Fact>
    Public Sub ServiceChargeWhoseLinesMissItsTotal_IsRefusedByTheDatabase_OneThatAddsUpIsNot()
        ' Lines of 40 and 60 under a charge of 100.50; the same lines under a charge of 100.
        Dim fnCharge As Func(Of Decimal, Long) = Function(decSubTotal)
                                                     ' Each call makes a new charge numbered SC1. The two
                                                     ' charges differ only in ID and SubTotal.
                                                     Dim lChargeID As Long = Insert("INSERT INTO [WMS_ServiceCharge] ([ServiceChargeNo], [SubTotal]) VALUES ('SC1', @SubTotal)", New Hashtable From {{"@SubTotal", decSubTotal}})
                                                     For Each dTotal As Double In {40, 60}
                                                         Insert("INSERT INTO [WMS_ServiceChargeLine] ([ServiceChargeID], [LineTotal]) VALUES (@ChargeID, @Total)", New Hashtable From {{"@ChargeID", lChargeID}, {"@Total", dTotal}})
                                                     Next
                                                     Return lChargeID
                                                 End Function
        ' A SubTotal of 100.50 does not match 100, so the call is expected to return False. A
        ' SubTotal of 100 matches, so it is expected to return True.
        For Each oCase As Object() In {New Object() {100.5D, False}, New Object() {100D, True}}
            Dim lChargeID As Long = fnCharge(CDec(oCase(0)))
            ' The charge rows were already saved outside the transaction. Only what
            ' AddToConsolidatedPreInvoice writes falls inside it.
            Assert.True(gtypConnection.dbcConnector.BeginTransaction())
            Assert.Equal(CBool(oCase(1)), DBStructure.clsPreInvoice_ServiceCharge.AddToConsolidatedPreInvoice(lChargeID, 1, gtypConnection))
            ' Rolling back removes the pre-invoice from the first case before the second case
            ' runs.
            gtypConnection.dbcConnector.RollbackTransaction()
        Next
    End Sub

    <Fact>
    Public Sub ManifestEmptied_ReopensEachLinesPreviousLeg_AndDropsTheLegsPlannedAfterIt()
        Dim lStatus As Func(Of Integer, Long) = Function(iStatus) DBStructure.clsParamVar.GetID(gtypConnection, "TRACKING_STATUS", iStatus, ReturnTypes.NumField1, False)
        ' The Param ID found for the depot location type. Both legs use it.
        Dim lDepot As Long = DBStructure.clsParamVar.GetID(gtypConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ReturnTypes.NumField1, False)
        ' A delivery line from the depot leg (out on the manifest) to the receiver's leg, and the leg planned after that.
        Dim lManifestID As Long = Insert("INSERT INTO [TMS_Manifest] ([StatusID]) VALUES (0)", Nothing)
        Dim sPlanning As String = "INSERT INTO [TMS_ConsignmentPlanning] ([LocationReferenceTypeID], [StatusID], [OutProposedFlag], [OutActualFlag]) VALUES (@Location, @Status, 1, 1)"
        ' The depot leg is Active and already marked out, both proposed and actual.
        Dim lDepotLeg As Long = Insert(sPlanning, New Hashtable From {{"@Location", lDepot}, {"@Status", lStatus(e_TrackingStatus.Active)}})
        ' The receiver's leg is still Proposed. It starts marked out as well.
        Dim lReceiverLeg As Long = Insert(sPlanning, New Hashtable From {{"@Location", lDepot}, {"@Status", lStatus(e_TrackingStatus.Proposed)}})
        Dim sLine As String = "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ManifestType], [LineStatusID], [PrevPlanningID], [NextPlanningID]) VALUES (@Manifest, @Type, @Status, @Prev, @Next)"
        ' The manifest's line runs from the depot leg to the receiver's leg.
        Insert(sLine, New Hashtable From {{"@Manifest", lManifestID}, {"@Type", CInt(e_TrackingLocation.Delivery)}, {"@Status", lStatus(e_TrackingStatus.Proposed)}, {"@Prev", lDepotLeg}, {"@Next", lReceiverLeg}})
        ' A line on no manifest that starts at the receiver's leg: the leg planned after the
        ' manifest's line.
        Insert(sLine, New Hashtable From {{"@Manifest", 0}, {"@Type", CInt(e_TrackingLocation.Delivery)}, {"@Status", lStatus(e_TrackingStatus.Proposed)}, {"@Prev", lReceiverLeg}, {"@Next", 0}})

        Assert.True(DBStructure.clsTMS_Manifest.RemoveAllConsignmentFromManifest(lManifestID, gtypConnection, False, False), gchlHandler.GetMessageHistory())
        ' Both lines are gone, including the one that was never on the manifest.
        Assert.Equal(0, gtypConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ManifestLine]").Tables(0).Rows.Count)
        Dim dtLegs As DataTable = gtypConnection.dbcConnector.GetDataSet("SELECT [ID], [StatusID], [OutProposedFlag], [OutActualFlag] FROM [TMS_ConsignmentPlanning]").Tables(0)
        ' Only the depot leg is left. It is back to Ready with both out flags cleared, and the
        ' receiver's leg is deleted.
        Assert.Equal({lDepotLeg & " " & lStatus(e_TrackingStatus.Ready) & " 0 0"}, dtLegs.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub LabelsVerifiedForAManifest_DespatchItsPickedOrder_WhenTheClientSaysSo()
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        ' Ten in bin A-01; an order of four picked from them, on a consignment on a manifest.
        Dim typStock = AddStockedProduct(0, "BOLT", 10, "A-01")
        Dim lPrincipalID As Long = typStock.PrincipalID, lWarehouseID As Long = typStock.WarehouseID, lBinID As Long = typStock.BinIDs(0), lProductID As Long = typStock.ProductID
        ' The order is saved already Picked, with WasPicked set. Only the despatch is left to
        ' happen.
        Dim typOrder As New cls_CustomerOrder With {.OrderNo = "CO1", .PrincipalID = lPrincipalID, .WarehouseID = lWarehouseID, .OrderDate = Today, .DeliveryDate = Today,
            .DateEntered = Now, .LastUpdated = Now, .WasPicked = YesNoType.Yes, .DeliveryRequired = YesNoType.No,
            .OperationalStatusID = DBStructure.clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, gtypConnection)}
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = lProductID, .QtyOrdered = 4, .SOHQuantity = 4, .QtyShipped = 4})
        ' The callback uses typOrder.ID and the line's ID, so it has to run after
        ' SaveCustomerOrder has set them. It records the 4 shipped against the product's single
        ' bin row.
        SaveCustomerOrder(typOrder, Sub()
                                        Assert.True(DBStructure.clsCustomerOrderBatchDetail.SaveCustomerOrderBatchDetais(New List(Of cls_CustomerOrderBatchDetail) From {New cls_CustomerOrderBatchDetail With {
                                            .CustomerOrderID = typOrder.ID, .CustomerOrderLineID = typOrder.CustomerOrderLines(0).ID, .ProductID = lProductID, .QtyShipped = 4, .SOHQtyShipped = 4, .PickedFlag = YesNoType.Yes,
                                            .ProdWHBatchBinID = CLng(gtypConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWHBatchBin]").Tables(0).Rows(0)(0))}}, gtypConnection))
                                    End Sub)
        ' @Yes is the Param ID of YESNO Yes. That ID is what ClientPreferences stores in
        ' DefaultID.
        Dim htValues As New Hashtable From {{"@OrderID", typOrder.ID}, {"@LineID", typOrder.CustomerOrderLines(0).ID}, {"@UserID", gchlHandler.UserID},
                                            {"@Yes", DBStructure.clsParamVar.GetID(gtypConnection, "YESNO", YesNoType.Yes)}, {"@Type", CInt(eServerQueueReferenceType.LabelVerification)}}
        ' Each INSERT's returned ID is stored back into htValues, so the next INSERT can link to
        ' it: order, consignment, line, item line, manifest.
        htValues("@ConsignmentID") = Insert("INSERT INTO [TMS_Consignment] ([CustomerOrderID]) VALUES (@OrderID)", htValues)
        htValues("@CNLineID") = Insert("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@ConsignmentID)", htValues)
        htValues("@ItemID") = Insert("INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [CustomerOrderLineID]) VALUES (@CNLineID, @LineID)", htValues)
        htValues("@ManifestID") = Insert("INSERT INTO [TMS_Manifest] ([StatusID]) VALUES (0)", htValues)
        Insert("INSERT INTO [TMS_ManifestLine] ([ManifestID], [CNItemLineID], [ConsignmentID], [OrderPosition]) VALUES (@ManifestID, @ItemID, @ConsignmentID, 1)", htValues)

        ' The client despatches orders once their labels are verified; the handheld verified the manifest's.
        Insert("INSERT INTO [ClientPreferences] ([FieldName], [DefaultID]) VALUES ('DESPATCH_ORDERS_VERIFICATION', @Yes)", htValues)
        ' The reset comes after the INSERT, so whatever it reloads for
        ' DESPATCH_ORDERS_VERIFICATION includes the new row.
        DBStructure.clsClientPreferences.ResetPref(gtypConnection, "DESPATCH_ORDERS_VERIFICATION")
        ' BulkSlipID 0: this verification covers the manifest only.
        htValues("@VerificationID") = Insert("INSERT INTO [ServerLabelVerification] ([ManifestID], [BulkSlipID], [ShortLabelVerifyFlag]) VALUES (@ManifestID, 0, 0)", htValues)
        ' The queue row refers to the verification row's ID, with action 0.
        Insert("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @VerificationID, 0, GETDATE(), @UserID)", htValues)
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)

        Assert.Equal(New String() {}, ReadLines("SELECT [LastError] FROM [ServerQueue]", " "))
        ' UNION returns a single line, meaning bin, batch and warehouse all now hold 10 - 4 = 6.
        Assert.Equal({"6"}, ReadLines("SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] UNION SELECT [SOHQty] FROM [WMS_ProdWHBatch] UNION SELECT [SOHQty] FROM [WMS_ProdWH]", " "))
        ' A single despatch transaction of -4.
        Assert.Equal({"-4"}, ReadLines("SELECT [Qty] FROM [WMS_StockTransaction] WHERE [TransactionType] = @Type", " ", New Hashtable From {{"@Type", CInt(StockTransType.STOCKDESPATCH)}}))
        ' The cross join pairs the single order with the single manifest. The order is Despatched
        ' and the manifest's LabelsVerifiedFlag is 1.
        Assert.Equal({DBStructure.clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Despatched, gtypConnection) & " 1"},
                     ReadLines("SELECT [CustomerOrder].[OperationalStatusID], [TMS_Manifest].[LabelsVerifiedFlag] FROM [CustomerOrder], [TMS_Manifest]", " "))

        ' Labels verified for a bulk slip already closed (status 3): passed over, and no transaction is left open behind it.
        htValues("@SlipID") = Insert("INSERT INTO [CustomerOrderBulkSlip] ([SlipNumber], [StatusID]) VALUES ('S1', 3)", htValues)
        ' The second verification points at the same manifest and at the closed slip.
        htValues("@VerificationID") = Insert("INSERT INTO [ServerLabelVerification] ([ManifestID], [BulkSlipID], [ShortLabelVerifyFlag]) VALUES (@ManifestID, @SlipID, 0)", htValues)
        Insert("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @VerificationID, 0, GETDATE(), @UserID)", htValues)
        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)
        Assert.Equal(New String() {}, ReadLines("SELECT [LastError] FROM [ServerQueue]", " "))
        ' The skipped verification must not leave the connector inside a transaction.
        Assert.False(gtypConnection.dbcConnector.IsInTransaction)
    End Sub

    <Fact>
    Public Sub UnavailableDay_IsFoundByItsDateWhateverItsTime()
        ' The day is saved with 14:30 as its time part.
        Insert("INSERT INTO [UnavailableDates] ([DateDayUnavail], [WarehouseID], [TypeID], [Active]) VALUES (@When, 0, 1, 1)", New Hashtable From {{"@When", New Date(2026, 3, 10, 14, 30, 0)}})
        ' A search for 10 March at midnight is expected to find the 14:30 row, so the time part is
        ' ignored. A search for 11 March finds nothing.
        Assert.Equal({1, 0}, {New Date(2026, 3, 10), New Date(2026, 3, 11)}.Select(Function(dteDay) DBStructure.clsUnavailableDates.Get_UnavailableDateCount(dteDay, e_UnavailableDateType.AllDefinedUnavailableDates, 0, 0, 0, 0, gtypConnection)))
    End Sub

    <Fact>
    Public Sub DataWizardSchedule_TakesUpTodaysSlotsWhoseTimeHasCome_NotThoseStillToCome()
        ' Two data wizard reports scheduled for today's day of the month, one at midnight, one at the day's last second.
        Dim lTaskIDs As Long() = {"00:00:00", "23:59:59"}.Select(Function(sTime)
                                                                     ' The Description holds the time string only to tell
                                                                     ' the two tasks apart.
                                                                     Dim lTaskID As Long = Insert("INSERT INTO [TaskSchedule] ([TaskType], [ReferenceID], [Description], [Enabled]) VALUES (38, 0, @Time, 1)", New Hashtable From {{"@Time", sTime}})
                                                                     ' SchedDay is today's day of the month, with
                                                                     ' DayOfWeek 0. TimeFrom is the slot's time of day.
                                                                     Insert("INSERT INTO [TaskScheduleDayTime] ([TaskScheduleID], [SchedDay], [DayOfWeek], [TimeFrom]) VALUES (@TaskID, @Day, 0, @Time)",
                                                                            New Hashtable From {{"@TaskID", lTaskID}, {"@Day", Today.Day}, {"@Time", sTime}})
                                                                     Return lTaskID
                                                                 End Function).ToArray
        ' One pass over the schedules, run at the moment the test runs.
        Call New DBStructure.cls_MELNEREX_Schedule(gtypConnection).ProcessMELNEREXSchedule()
        ' The midnight one is taken up (run, or skipped as hours late); the other is left for later.
        Assert.Equal({True, False}, lTaskIDs.Select(Function(lTaskID) CLng(gtypConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [TaskSchedule] WHERE [ID] = @ID AND ([DateLastRun] IS NOT NULL OR [DateLastRunSkipped] IS NOT NULL)",
                                                                                                                   "Table", New Hashtable From {{"@ID", lTaskID}}).Tables(0).Rows(0)(0)) = 1))
    End Sub

    <Fact>
    Public Sub DataWizardView_IsCreatedWithAllItsRows_AndChangedAgain()
        ' 101 bins, B001 to B101. The count is one above the 100 in the view's TOP 100 PERCENT.
        For i As Integer = 1 To 101
            Insert("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES (@Code, 1)", New Hashtable From {{"@Code", "B" & i.ToString("000")}})
        Next
        ' TOP 100 PERCENT is what allows an ORDER BY inside a view definition. The count below
        ' checks that the view still returns every row, not just 100.
        Dim typView As New DBStructure.cls_MELNEREX_View With {.Name = "Bins", .Description = "Bins", .Notes = "Every bin", .SQL_Statement = "SELECT TOP 100 PERCENT [Code] FROM [WMS_BinLocation] ORDER BY [Code]"}
        Assert.True(DBStructure.clsMELNEREX_View.InsertMELNEREX_View(typView, gtypConnection), gchlHandler.GetMessageHistory())
        ' The view is created under the name _ivBins, built from the Name Bins.
        Assert.Equal(101, gtypConnection.dbcConnector.GetDataSet("SELECT * FROM [_ivBins]").Tables(0).Rows.Count)
        ' The changed definition picks one bin and now has two columns.
        typView.SQL_Statement = "SELECT [Code], [WarehouseID] FROM [WMS_BinLocation] WHERE [Code] = 'B007'"
        Assert.True(DBStructure.clsMELNEREX_View.UpdateMELNEREX_View(typView, gtypConnection), gchlHandler.GetMessageHistory())
        ' The rebuilt view returns exactly B007 with WarehouseID 1.
        Assert.Equal({"B007", "1"}, gtypConnection.dbcConnector.GetDataSet("SELECT * FROM [_ivBins]").Tables(0).Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(o) o.ToString))
    End Sub

    <Fact>
    Public Sub DataWizardReport_CountsItsRows_AndClosesTheConnectionItCountedOn()
        For i As Integer = 1 To 3
            Insert("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES (@Code, 1)", New Hashtable From {{"@Code", "B" & i}})
        Next
        ' The builder uses the manual SQL string as it is, so the count is of all three bins.
        Dim typReport As New DBStructure.cls_MELNEREX_Report(gtypConnection) With {
            ._MELNEREXBuilder = New DBStructure.cls_MELNEREX_Builder(gtypConnection) With {.UseManualSQLString = YesNoType.Yes, .ManualSQLString = "SELECT [Code] FROM [WMS_BinLocation]"}}
        ' The files this process holds open: each connection to the database file holds its own.
        Dim iOpenFiles As Func(Of Integer) = Function() Directory.GetFileSystemEntries("/proc/self/fd").Length
        Assert.Equal(3L, typReport.GetRecordCount())
        ' The baseline is taken after the first count, so anything opened once on first use does
        ' not count against the second call.
        Dim iOpenAfterFirst As Integer = iOpenFiles()
        Assert.Equal(3L, typReport.GetRecordCount())
        ' A second count must leave the number of open files unchanged.
        Assert.Equal(iOpenAfterFirst, iOpenFiles())
    End Sub

    <Fact>
    Public Sub DataWizardCriteria_NumberRange_TakesInTheRowsOnItsEnds()
        For i As Integer = 1 To 5
            ' Bin Bi gets warehouse i, so warehouses 1 to 5 map to B1 to B5.
            Insert("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES (@Code, @Warehouse)", New Hashtable From {{"@Code", "B" & i}, {"@Warehouse", i}})
        Next
        Dim typCriteria As New DBStructure.cls_MELNEREX_Report_Criteria(gtypConnection) With {.FieldAlias = "WarehouseID", .SqlDataType = enumSQLDataType.Int,
                                                                                             .SearchTypeEnum = enumSearchType.NumberRangeIsBetween, .RangeFrom = "2", .RangeTo = "4"}
        ' FilterString is pasted straight into the WHERE clause. Warehouses 2 to 4 both ends
        ' included give B2, B3 and B4.
        Assert.Equal({"B2", "B3", "B4"}, ReadLines("SELECT [Code] FROM [WMS_BinLocation] WHERE " & typCriteria.FilterString & " ORDER BY [Code]"))
    End Sub

    <Fact>
    Public Sub NewJob_TakesItsNumberOnAConnectionOfItsOwn_WhileTheJobsTransactionIsOpen()
        ' The AUTO_NUMBER row for MFG_Job's JobNumber column, with prefix J. The test expects it
        ' to produce J0001 for the first job.
        Insert("INSERT INTO [Param] ([Param], [Code], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'COMMON_NUMBER', 4, 1, 'MFG_Job', 'JobNumber', 'J')", Nothing)
        ' The 20-second limit catches a number taken on another connection that stays blocked by
        ' the job's open transaction.
        Dim swWatch As Stopwatch = Stopwatch.StartNew()
        ' An empty JobNumber and empty child collections: the job is saved with no lines, and its
        ' number comes from the auto number.
        Dim typJob As New cls_MFG_Job With {.JobNumber = "", .ProductID = 3, .Quantity = 2, .ScheduledStartDate = Today, .Processes = {}, .OperationLines = {},
                                           .CompletionLines = {}, .ScrapLines = {}, .VarianceLines = {}, .ExternalMovementLines = {}}
        Assert.True(New DBStructure.clsMFGJob(gtypConnection).InsertMFG_Job(typJob, True, gtypConnection), gchlHandler.GetMessageHistory())
        Assert.True(swWatch.Elapsed.TotalSeconds < 20, "the job took " & swWatch.Elapsed.TotalSeconds & " s")
        ' The number was taken and written onto the single job row.
        Assert.Equal("J0001", gtypConnection.dbcConnector.GetDataSet("SELECT [JobNumber] FROM [MFG_Job]").Tables(0).Rows(0)(0).ToString)
    End Sub

    <Fact>
    Public Sub TripPlanLine_IsKeptInUTC_AndReadBackInItsZonesTime_WithDaylightSaving()
        ' A zone ten hours ahead of UTC that uses daylight saving from October to April.
        Dim lZoneID As Long = Insert("INSERT INTO [TimeZone] ([Offset], [DSTUsedFlag]) VALUES (600, 1)", Nothing)
        ' Daylight saving runs from 4 October 2026 at 02:00 to 4 April 2027 at 03:00.
        Insert("INSERT INTO [TimeZoneDSTDate] ([TimeZoneID], [StartDate], [EndDate]) VALUES (@Zone, @Start, @End)", New Hashtable From {{"@Zone", lZoneID}, {"@Start", #10/4/2026 2:00:00 AM#}, {"@End", #4/4/2027 3:00:00 AM#}})
        Dim lPlanID As Long = Insert("INSERT INTO [TMS_TripPlan] ([TripPlanNo], [TimeZoneID]) VALUES ('TP1', @Zone)", New Hashtable From {{"@Zone", lZoneID}})

        ' 15 December 2026 falls inside daylight saving, so the offset is 11 hours. 15 June 2027
        ' falls outside, so the offset is 10 hours.
        For Each dteLocal As Date In {#12/15/2026 8:30:00 AM#, #6/15/2027 8:30:00 AM#}
            Dim typLine As New cls_TMS_TripPlanActLine With {.TripPlanID = lPlanID, .LineTime = dteLocal, .Location = "Depot"}
            Assert.True(DBStructure.clsTripPlanActLine.SaveTripPlanActLines(New List(Of cls_TMS_TripPlanActLine) From {typLine}, lZoneID, gtypConnection))
            ' Picks the line just saved, the one with the highest ID.
            Dim sLast As String = " WHERE [TMS_TripPlanActLine].[ID] = (SELECT MAX([ID]) FROM [TMS_TripPlanActLine])"
            ' Read with True, the time comes back as stored in UTC: 08:30 - 11 h = 21:30 on 14
            ' December, and 08:30 - 10 h = 22:30 on 14 June.
            Assert.Equal(dteLocal.AddHours(If(dteLocal.Month = 12, -11, -10)), DBStructure.clsTripPlanActLine.GetTMS_TripPlanActLine(sLast, gtypConnection, True).LineTime)
            ' Read without the flag, the UTC time is converted back to the zone's local time that
            ' was saved.
            Assert.Equal(dteLocal, DBStructure.clsTripPlanActLine.GetTMS_TripPlanActLine(sLast, gtypConnection).LineTime)
        Next

        ' A break of 1.5 hours, saved under a comma decimal culture.
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Under de-DE, 1.5 formats as "1,5". The break is expected to be stored as one value,
            ' 1.5.
            Assert.True(DBStructure.clsTripPlanActLine.SaveTripPlanActLines(New List(Of cls_TMS_TripPlanActLine) From {New cls_TMS_TripPlanActLine With {.TripPlanID = lPlanID, .LineTime = Today, .BreakLength = 1.5}}, lZoneID, gtypConnection))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' Only this line has a break, so a single line of 1.5 is expected, read under the restored
        ' culture.
        Assert.Equal({"1.5"}, ReadLines("SELECT [BreakLength] FROM [TMS_TripPlanActLine] WHERE [BreakLength] > 0"))
    End Sub

End Class
