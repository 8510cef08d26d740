Imports Client
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The SQL forms 004's business classes send that SQL Server accepts, and the database's own
''' procedures and functions, run on the stand-in through the client's connection: a number
''' written before a keyword, an UPDATE of a joined alias (in a batch with a table variable and a
''' cursor), table functions in FROM and CROSS APPLY, procedures on EXEC, and a second connection
''' while a transaction is open.
''' </summary>
Public Class StandInFormsTests

    Public Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        For Each sFile As String In {".sqlite", ".sqlite-wal", ".sqlite-shm"}
            File.Delete(Path.Combine(Environment.CurrentDirectory, "StandInFormsTest" & sFile))
        Next
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = "StandInFormsTest"})
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Assert.True(Mod_Start.Initialise())
        gchlHandler.SuppressMessages = True
    End Sub

    Private Shared Function Insert(ByVal sSQL As String, ByVal htValues As Hashtable) As Long
        Assert.True(gtypConnection.dbcConnector.ExecSQL(sSQL, htValues), "" & gtypConnection.dbcConnector.GetErrorException?.Message)
        Return gtypConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub ProductionLineDay_CountsTheDaysScheduleRows_OfItsLineOnly()
        Dim dteDay As Date = Today
        For Each oRow As Object() In {New Object() {433, dteDay, 0}, New Object() {433, dteDay, 0}, New Object() {433, dteDay, 1}, New Object() {434, dteDay, 0}, New Object() {433, dteDay.AddDays(1), 0}}
            Insert("INSERT INTO [MFG_ProductionSchedule] ([ProductionLineID], [OnLineDate], [IsCancelled]) VALUES (@Line, @Day, @Cancelled)",
                   New Hashtable From {{"@Line", oRow(0)}, {"@Day", oRow(1)}, {"@Cancelled", oRow(2)}})
        Next

        Dim typDay As New cls_MFG_ProductionLineDay With {.DayDate = dteDay}
        Assert.True(DBStructure.clsMFGProductionLineDay.Get_ScheduledQty(typDay, 433, gtypConnection))
        Assert.Equal(2, CInt(typDay._ScheduledQty))
    End Sub

    <Fact>
    Public Sub AutoCompleteManifests_MovesTheNextLegOfEachLineToReady()
        Dim lTrackingStatus As Func(Of Integer, Long) = Function(iStatus) DBStructure.clsParamVar.GetID(gtypConnection, "TRACKING_STATUS", iStatus, ReturnTypes.NumField1, False)
        Dim lManifestID As Long = Insert("INSERT INTO [TMS_Manifest] ([StatusID]) VALUES (0)", Nothing)
        Dim sLine As String = "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ManifestType], [LineStatusID], [PrevPlanningID], [NextPlanningID]) VALUES (@Manifest, 1, @Status, @Prev, @Next)"
        Dim lDelivered As Long = Insert(sLine, New Hashtable From {{"@Manifest", lManifestID}, {"@Status", lTrackingStatus(6)}, {"@Prev", 0}, {"@Next", 501}})
        Dim lNextLeg As Long = Insert(sLine, New Hashtable From {{"@Manifest", 0}, {"@Status", lTrackingStatus(2)}, {"@Prev", 501}, {"@Next", 0}})
        Dim lOtherLeg As Long = Insert(sLine, New Hashtable From {{"@Manifest", 0}, {"@Status", lTrackingStatus(2)}, {"@Prev", 502}, {"@Next", 0}})

        Assert.True(DBStructure.clsTMSPOD.AutoCompleteManifests(New List(Of Long) From {lManifestID}, gtypConnection), "" & gtypConnection.dbcConnector.GetErrorException?.Message)
        Dim dtsLines As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [ID], [LineStatusID] FROM [TMS_ManifestLine] ORDER BY [ID]")
        Assert.Equal({lTrackingStatus(7), lTrackingStatus(3), lTrackingStatus(2)}, dtsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("LineStatusID"))))
    End Sub

    <Fact>
    Public Sub TableFunctions_ShiftOfEachCompletion_AndTheDebtorPriceInForce()
        ' A night shift from 22:00: a completion at 02:00 belongs to the shift that started the evening before.
        Dim lNight As Long = Insert("INSERT INTO [Shift] ([Code], [StartTime], [EndTime], [RunsOverMidnight]) VALUES ('NIGHT', @Start, @End, 1)",
                                    New Hashtable From {{"@Start", New Date(1900, 1, 1, 22, 0, 0)}, {"@End", New Date(1900, 1, 1, 6, 0, 0)}})
        Dim sCompletion As String = "INSERT INTO [VALLATRO_BatchCardCompletion] ([BatchCardID], [ShiftID], [WorkCentreID], [ActualQty], [CompletionDate]) VALUES (7, @Shift, 3, @Qty, @When)"
        For Each oRow As Object() In {New Object() {lNight, 5, New Date(2026, 3, 9, 23, 0, 0)}, New Object() {lNight, 7, New Date(2026, 3, 10, 2, 0, 0)},
                                      New Object() {lNight, 11, New Date(2026, 3, 10, 23, 30, 0)}, New Object() {lNight + 99, 13, New Date(2026, 3, 10, 23, 30, 0)}}
            Insert(sCompletion, New Hashtable From {{"@Shift", oRow(0)}, {"@Qty", oRow(1)}, {"@When", oRow(2)}})
        Next
        Dim dtsShifts As DataSet = DBStructure.clsBatchCardCompletion.GetBatchCardCompletionsByShift(7, True, False, gtypConnection)
        Assert.Equal({12D, 11D}, dtsShifts.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ActualQty"))))
        Assert.Equal({New Date(2026, 3, 9, 22, 0, 0), New Date(2026, 3, 10, 22, 0, 0)}, dtsShifts.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDate(r("MinShiftStartDate"))))

        ' Two prices of one debtor's pricing code, the later one in force from 1 March.
        Dim lCodeID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PRICING_CODE', 'DEBTOR', 'Debtor prices')", Nothing)
        Dim lHeaderID As Long = Insert("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableID_1], [PricingTableID_2]) VALUES (@Code, 12, 40)", New Hashtable From {{"@Code", lCodeID}})
        For Each oRow As Object() In {New Object() {New Date(2026, 1, 1), 10.5}, New Object() {New Date(2026, 3, 1), 11.25}}
            Insert("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [FixedValue], [Active]) VALUES (@Header, @From, @Value, 1)",
                   New Hashtable From {{"@Header", lHeaderID}, {"@From", oRow(0)}, {"@Value", oRow(1)}})
        Next
        Dim typSearch As New cls_PricingSearch With {.PricingCodeID = lCodeID, .PricingTableID_1 = 12, .PricingTableID_2 = 40, .SearchDate = New Date(2026, 3, 15), .IsQuantityBreak = TrueFalseErrorType.True}
        Dim typBreaks() As cls_PricingQuantityBreak = Nothing
        DBStructure.clsPricing.GetDebtorPricingValues_QtyBreak(typSearch, typBreaks, gtypConnection)
        Assert.Equal(11.25, CDbl(typSearch.FixedValue))
        typSearch.SearchDate = New Date(2026, 2, 15)
        DBStructure.clsPricing.GetDebtorPricingValues_QtyBreak(typSearch, typBreaks, gtypConnection)
        Assert.Equal(10.5, CDbl(typSearch.FixedValue))
    End Sub

    <Fact>
    Public Sub Procedures_ListAMasterBatchsCards_AndSetAnEmailLogsStatusFromItsLines()
        ' Two top cards of master batch 4, one with a sub card; a card of another master batch.
        Dim sCard As String = "INSERT INTO [VALLATRO_BatchCard] ([MasterBatchID], [ParentBatchCardID]) VALUES (@Master, @Parent)"
        Dim lTop1 As Long = Insert(sCard, New Hashtable From {{"@Master", 4}, {"@Parent", 0}})
        Dim lTop2 As Long = Insert(sCard, New Hashtable From {{"@Master", 4}, {"@Parent", 0}})
        Insert(sCard, New Hashtable From {{"@Master", 5}, {"@Parent", 0}})
        Dim lSub As Long = Insert(sCard, New Hashtable From {{"@Master", 0}, {"@Parent", lTop1}})
        Dim sCardIDs As String = ""
        Assert.True(DBStructure.clsMasterBatch.GetAllChildBatchCardIDs(4, sCardIDs, gtypConnection))
        Assert.Equal({lTop1, lTop2, lSub}, sCardIDs.Split(","c).Select(Function(s) CLng(s)).OrderBy(Function(l) l))
        Assert.False(DBStructure.clsMasterBatch.GetAllChildBatchCardIDs(6, sCardIDs, gtypConnection))

        ' An e-mail log of two lines: pending while both wait, complete once both are done.
        Dim sParam As String = "INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES (@Param, @Code, @Value)"
        For Each oRow As Object() In {New Object() {"EMAILLOG_STATUS", "OUTSTANDING", CInt(EnumEmailLogStatus.Pending)}, New Object() {"EMAILLOG_STATUS", "IN_PROGRESS", CInt(EnumEmailLogStatus.InProgress)},
                                      New Object() {"EMAILLOG_STATUS", "COMPLETE", CInt(EnumEmailLogStatus.Complete)}, New Object() {"EMAILLOGDETAIL_STATUS", "PENDING", CInt(EnumEmailLogDetailStatus.Pending)},
                                      New Object() {"EMAILLOGDETAIL_STATUS", "COMPLETED", CInt(EnumEmailLogDetailStatus.Completed)}, New Object() {"EMAILLOGDETAIL_STATUS", "ABORTED", CInt(EnumEmailLogDetailStatus.Aborted)}}
            Insert(sParam, New Hashtable From {{"@Param", oRow(0)}, {"@Code", oRow(1)}, {"@Value", oRow(2)}})
        Next
        Dim lPending As Long = CLng(DBStructure.clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, gtypConnection, ReturnTypes.ID))
        Dim lHeaderID As Long = Insert("INSERT INTO [EmailLogHeader] ([StatusID]) VALUES (0)", Nothing)
        Dim sLine As String = "INSERT INTO [EmailLogLines] ([HeaderID], [StatusID]) VALUES (@Header, @Status)"
        Dim lLine1 As Long = Insert(sLine, New Hashtable From {{"@Header", lHeaderID}, {"@Status", lPending}})
        Dim lLine2 As Long = Insert(sLine, New Hashtable From {{"@Header", lHeaderID}, {"@Status", lPending}})
        Dim fnHeaderStatus As Func(Of Integer) = Function() CInt(gtypConnection.dbcConnector.GetDataSet("SELECT [P].[NumField1] FROM [EmailLogHeader] AS [H] INNER JOIN [Param] AS [P] ON [P].[ID] = [H].[StatusID]").Tables(0).Rows(0)(0))

        Dim typEmailLog As New DBStructure.clsEmailLog(gtypConnection)
        Assert.True(DBStructure.clsEmailLogHeader.UpdateEmailLogHeaderStatus(lHeaderID, gtypConnection))
        Assert.Equal(CInt(EnumEmailLogStatus.Pending), fnHeaderStatus())
        Assert.True(typEmailLog.ManuallyComplete_EmailLog(lLine1))
        Assert.Equal(CInt(EnumEmailLogStatus.InProgress), fnHeaderStatus())
        Assert.True(typEmailLog.CancelEmail(lLine2))
        Assert.Equal(CInt(EnumEmailLogStatus.Complete), fnHeaderStatus())
    End Sub

    <Fact>
    Public Sub Procedures_SplitAPriceRangeThatSpansANewOne()
        ' A price in force from 1 January with no end, and a quantity break on it.
        Dim lCodeID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PRICING_CODE', 'RANGES', 'Ranges')", Nothing)
        Dim lHeaderID As Long = Insert("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableID_1]) VALUES (@Code, 12)", New Hashtable From {{"@Code", lCodeID}})
        Dim lFirstID As Long = Insert("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [FixedValue], [Active]) VALUES (@Header, @From, 10, 1)",
                                      New Hashtable From {{"@Header", lHeaderID}, {"@From", New Date(2026, 1, 1)}})
        Insert("INSERT INTO [PricingQuantityBreak] ([PricingEffectiveDateID], [QtyFrom], [QtyTo], [FixedValue]) VALUES (@Range, 0, 100, 9)", New Hashtable From {{"@Range", lFirstID}})

        ' March at 12: January and February keep 10, and so does April on.
        Dim typPricing As New cls_Pricing
        typPricing.Pricing.ID = lHeaderID
        typPricing.Pricing.PricingCodeID = lCodeID
        typPricing.Pricing.PricingTableID_1 = 12
        typPricing.Pricing.PricingEffectiveDate = New cls_PricingEffectiveDate With {.PricingHeaderID = lHeaderID, .EffectiveDate = New Date(2026, 3, 1), .EndDate = New Date(2026, 4, 1), .FixedValue = 12, .Active = 1}
        Dim sSQL As String = DBStructure.clsPricing.GetSQL_SavePricingMultipleRanges(typPricing, gtypConnection, False)
        Assert.True(gtypConnection.dbcConnector.ExecSQL(sSQL), "" & gtypConnection.dbcConnector.GetErrorException?.Message)

        Dim dtsRanges As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [EffectiveDate], [EndDate], [FixedValue], (SELECT COUNT(*) FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = [PricingEffectiveDate].[ID]) AS [Breaks] FROM [PricingEffectiveDate] ORDER BY [EffectiveDate]")
        Assert.Equal({"2026-01-01 2026-03-01 10 1", "2026-03-01 2026-04-01 12 0", "2026-04-01  10 1"},
                     dtsRanges.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", If(IsDBNull(r(0)), "", CDate(r(0)).ToString("yyyy-MM-dd")), If(IsDBNull(r(1)), "", CDate(r(1)).ToString("yyyy-MM-dd")), CDbl(r(2)), r(3))))
    End Sub

    <Fact>
    Public Sub Procedures_PickAnOrderFromTheHandheld_MoveItsStockToTheDispatchBin_AndCommitIt()
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        ' Ten in bin A-01 by a stock adjustment; the handheld picks four of them in bin B-01 for dispatch bin DSP.
        Dim lDebtorID As Long = Insert("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'Customer One')", Nothing)
        Dim lPrincipalID As Long = Insert("INSERT INTO [WMS_Principal] ([CustomerID]) VALUES (@DebtorID)", New Hashtable From {{"@DebtorID", lDebtorID}})
        Dim lWarehouseID As Long = Insert("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH1', 'WH1')", Nothing)
        Dim lBins As Long() = {"A-01", "B-01", "DSP"}.Select(Function(sBin) Insert("INSERT INTO [WMS_BinLocation] ([Code], [Description], [WarehouseID]) VALUES (@Code, @Code, @WarehouseID)",
                                                                                      New Hashtable From {{"@Code", sBin}, {"@WarehouseID", lWarehouseID}})).ToArray
        Dim lProductID As Long = Insert("INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription]) VALUES ('BOLT', 'BOLT', 'BOLT')", Nothing)
        Assert.True(DBStructure.clsProductWarehouse.InsertWMS_ProdWH(gtypConnection, New cls_WMS_ProdWH With {.ProductID = lProductID, .WarehouseID = lWarehouseID, .PrincipalID = lPrincipalID, .Active = YesNoType.Yes}))
        Assert.True(DBStructure.clsStockAdjustment.SaveStockAdjustment({New cls_WMS_StockTransaction With {
            .PrincipalID = lPrincipalID, .WarehouseID = lWarehouseID, .ProductID = lProductID, .BinLocationID = lBins(0), .Qty = 10, .TransactionQty = 10,
            .TransactionType = StockTransType.STOCKADJUST, .TransactionDate = Now, .DocumentDate = Today, .UserID = gchlHandler.UserID, .Reference = "Count"}}, gtypConnection))

        Dim typOrder As New cls_CustomerOrder With {.OrderNo = "CO1", .CustomerID = lDebtorID, .PrincipalID = lPrincipalID, .WarehouseID = lWarehouseID, .OrderDate = Today, .DeliveryDate = Today,
            .DateEntered = Now, .LastUpdated = Now, .DeliveryRequired = YesNoType.No, .OperationalStatusID = DBStructure.clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Unpicked, gtypConnection)}
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = lProductID, .QtyOrdered = 4, .SOHQuantity = 4})
        With gtypConnection.dbcConnector
            Assert.True(.BeginTransaction())
            Assert.True(.ExecTransaction(DBStructure.clsCustomerOrder.GetSQL_Insert_CustomerOrder(typOrder, gtypConnection)))
            typOrder.ID = .Identity
            Assert.True(DBStructure.clsCustomerOrder.UpdateCustomerOrder(typOrder, False, False, gtypConnection, Nothing, True))
            Assert.True(.CommitTransaction())
        End With
        Insert("INSERT INTO [ServerCustomerOrderPick] ([CustomerOrderID], [DispatchBinID], [Notes]) VALUES (@OrderID, @DispatchBinID, '')", New Hashtable From {{"@OrderID", typOrder.ID}, {"@DispatchBinID", lBins(2)}})
        Insert("INSERT INTO [ServerCustomerOrderPickBatches] ([CustomerOrderID], [CustomerOrderLineID], [ProductID], [SerialBatch], [BinLocationID], [StockBinLocationID], [GradeID], [NotesID], " &
               "[QtyOrdered], [QtyPicked], [QtyShipped], [PickedFlag], [CreateSerial], [PackageID], [ScannedFlag], [PickUOMPickedQty], [PickUOMShippedQty], [PickProdAltUOMID]) " &
               "VALUES (@OrderID, @LineID, @ProductID, '', @PickBin, @StockBin, 0, 0, 4, 4, 4, 1, 0, 0, 1, 4, 4, 0)",
               New Hashtable From {{"@OrderID", typOrder.ID}, {"@LineID", typOrder.CustomerOrderLines(0).ID}, {"@ProductID", lProductID}, {"@PickBin", lBins(1)}, {"@StockBin", lBins(0)}})
        Insert("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @OrderID, @Action, GETDATE(), @UserID)",
               New Hashtable From {{"@Type", CInt(eServerQueueReferenceType.CustomerOrder)}, {"@OrderID", typOrder.ID}, {"@Action", CInt(eServerQueueAction.PickDespatch)}, {"@UserID", gchlHandler.UserID}})

        DBStructure.clsServerQueue.ProcessQueue(gtypConnection, Nothing, True)
        Dim fnScalar As Func(Of String, Object) = Function(sSQL) gtypConnection.dbcConnector.GetDataSet(sSQL).Tables(0).Rows(0)(0)
        Assert.Equal(0L, CLng(fnScalar("SELECT COUNT(*) FROM [ServerQueue]")))
        ' Six left in A-01, none in B-01 that it passed through, four in the dispatch bin and reserved there for the order.
        Dim dtsBins As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [BinLocationID], [SOHQty], [ReservedQty] FROM [WMS_ProdWHBatchBin] ORDER BY [BinLocationID]")
        Assert.Equal({lBins(0) & ":6:0", lBins(1) & ":0:0", lBins(2) & ":4:4"}, dtsBins.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & CDec(r(1)) & ":" & CDec(r(2))))
        Assert.Equal(10D, CDec(fnScalar("SELECT SUM([SOHQty]) FROM [WMS_ProdWH]")))
        Assert.Equal(4D, CDec(fnScalar("SELECT [CommittedQty] FROM [WMS_ProdWHBatch]")))
        Assert.Equal(1, CInt(fnScalar("SELECT [WasPicked] FROM [CustomerOrder]")))
        Assert.Equal(4D, CDec(fnScalar("SELECT SUM([SOHQtyShipped]) FROM [CustomerOrderBatchDetail]")))
    End Sub

    <Fact>
    Public Sub NewJob_TakesItsNumberOnAConnectionOfItsOwn_WhileTheJobsTransactionIsOpen()
        Insert("INSERT INTO [Param] ([Param], [Code], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'COMMON_NUMBER', 4, 1, 'MFG_Job', 'JobNumber', 'J')", Nothing)
        Dim swWatch As Stopwatch = Stopwatch.StartNew()
        Dim typJob As New cls_MFG_Job With {.JobNumber = "", .ProductID = 3, .Quantity = 2, .ScheduledStartDate = Today, .Processes = {}, .OperationLines = {},
                                           .CompletionLines = {}, .ScrapLines = {}, .VarianceLines = {}, .ExternalMovementLines = {}}
        Assert.True(New DBStructure.clsMFGJob(gtypConnection).InsertMFG_Job(typJob, True, gtypConnection), gchlHandler.GetMessageHistory())
        Assert.True(swWatch.Elapsed.TotalSeconds < 20, "the job took " & swWatch.Elapsed.TotalSeconds & " s")
        Assert.Equal("J0001", gtypConnection.dbcConnector.GetDataSet("SELECT [JobNumber] FROM [MFG_Job]").Tables(0).Rows(0)(0).ToString)
    End Sub

End Class
