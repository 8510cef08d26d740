' Drives the transport code of DBStructure end to end against a freshly created database for each
' test, so every ID the tests hard-code (area 1 and 2, debtor 1, depot 1 and 2) comes from
' insertion order on empty tables. Setup helpers build the data a user would enter: depots, areas,
' tax, customer, carrier and price cards. Bookings go through the program's own insert and are
' read back, and ManifestOf carries a booking through its depot arrival, split and manifest. Each
' test then calls one program routine and checks rows or returned objects. Most tests end by
' asserting the message history is empty, and they rely on each read of it clearing what came
' before.
Imports Client
Imports DBStructure
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Transport on the stand-in: a consignment booked through the program's save, numbered
''' and read back, arrives at its depot and is split into its items, which go onto a new linehaul
''' manifest; both are read back. A consignment of two lines is priced from its customer's price
''' card and costed for its carrier on the seed's pricing and costing codes, and so is a manifest.
''' A manifest goes in transit, arrives and is completed; an item not delivered goes back in
''' transit; a customer order's consignment waits for its receiver's confirmation; a booking
''' reference and a carrier's paid postage are read back; a proof of pickup is recorded, and one
''' without its reason note refused; a charge of a container booked with its consignment stays on
''' that container. A web user updated with an e-mail, a consignment field and a debtor
''' removed keeps them all.
''' </summary>
Public Class TransportTests

    <Fact>
    Public Sub ArrivedConsignment_IsSplitIntoItems_ThatGoOntoANewNumberedManifest()
        ' Each test names its own database file, so the files deleted and recreated at start
        ' belong to that test alone.
        StartOnNewDatabase("TransportTest")
        ' The tracking parameters resolve status and location IDs from the new database's params.
        ' They are read once here and passed to the planning and manifest calls below.
        Dim typTracking As New clsTrackingParams(gtypConnection)
        ' Later checks tell a line's ready status from its planning record's scheduled status by
        ' their IDs, so the two must differ for those checks to mean anything.
        Assert.NotEqual(typTracking.ReadyStatusID, typTracking.ScheduledStatusID)

        ' Two depots with their areas; the consignment booked from Sydney to Melbourne (one line of
        ' 3 cartons, 40 kg), numbered and read back with its line, and its arrival at the Sydney depot.
        With gtypConnection.dbcConnector
            ' SYD is inserted first and MEL second, so on empty tables they get depot and area IDs
            ' 1 and 2. The booking's area IDs and the manifest's depot IDs below depend on that
            ' order.
            For Each sDepot As String In {"SYD", "MEL"}
                ' The area insert's Hashtable is built before ExecSQL runs, so .Identity here
                ' still holds the depot ID just inserted rather than the area's own.
                Assert.True(.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sDepot}}))
                Assert.True(.ExecSQL("INSERT INTO [PickupDeliveryArea] ([Code], [Description], [DepotID]) VALUES (@Code, @Code, @DepotID)", New Hashtable From {{"@Code", sDepot}, {"@DepotID", .Identity}}))
            Next
        End With
        ' The physical status is set to Arrived through the param lookup, so the booking starts as
        ' already at its first depot.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = Today, .PickupDate = Today, .DeliveryDate = Today.AddDays(1), .DebtorID = 1, .SenderName = "Sender", .ReceiverName = "Receiver",
                                                            .SenderAddress = New cls_Address With {.Address = "1 George St", .Suburb = "Sydney", .Postcode = "2000"},
                                                            .ReceiverAddress = New cls_Address With {.Address = "1 Collins St", .Suburb = "Melbourne", .Postcode = "3000"},
                                                            .SenderAreaID = 1, .ReceiverAreaID = 2, .PickupFlag = YesNoType.Yes, .DeliveryFlag = YesNoType.Yes,
                                                            .PhysicalStatusID = clsParamVar.GetID(gtypConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Arrived),
                                                            .EnteredByID = gchlHandler.UserID, .DateEntered = Now, .LastUserID = gchlHandler.UserID, .LastUpdated = Now,
                                                            .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.LineNumber = "1", .Description = "Cartons", .Items = 3, .Weight = 40}}}
        ' Fills the consignment's pickup and delivery depots from its sender and receiver areas
        ' before the insert. The read-back below expects delivery depot 2, which is the MEL area's
        ' depot.
        clsConsignment.PopulateAreaDepots(typConsignment, gtypConnection, False)
        ' InsertConsignment writes back the new ID into typConsignment, which is why the ID is
        ' read from the object straight after.
        Assert.True(clsConsignment.InsertConsignment(typConsignment, gtypConnection))
        Dim lConsignmentID As Long = typConsignment.ID
        Dim typBooked As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, gtypConnection, False, True)
        ' First consignment on an empty table, so its number is the first one the numbering
        ' produces.
        Assert.Equal("CN00000001", typBooked.Consignment_Number)
        ' Checks in one array comparison that the depot, the receiver address and the single line
        ' all survived the save and read.
        Assert.Equal({2L, "1 Collins St", "Cartons"}, {typBooked.DeliveryDepotID, typBooked.ReceiverAddress.Address, typBooked.ConsignmentLines.Single.Description})
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID], [InActualFlag], [LastMovementDate]) " &
                                                        "VALUES (@ID, 0, @DepotType, 1, @AtDepot, 1, @Date)",
                                                        New Hashtable From {{"@ID", lConsignmentID}, {"@DepotType", typTracking.DepotLocationID}, {"@Date", Now},
                                                                            {"@AtDepot", clsParamVar.GetID(gtypConnection, "TRACKING_STATUS", e_TrackingStatus.eAtDepot)}}))

        ' The split creates item-level planning records. The count check below expects three, one
        ' per carton of the line's 3 items.
        Assert.True(clsConsignmentPlanning.SplitConsignment(lConsignmentID, False, gtypConnection))
        ' The manifest runs from depot 1 to depot 2. _FromDepotCode is set by hand because the
        ' manifest number is built from the depot, as the later "S000001" check shows.
        Dim typManifest As New cls_TMS_Manifest With {.FromDepotID = 1, ._FromDepotCode = "SYD", .ToDepotID = 2, .DateEntered = Today, .EstStartDateTime = Today, .EstFinishDateTime = Today.AddDays(1),
                                                      .StatusID = clsParamVar.GetID(gtypConnection, "MANIFEST_STATUS", e_ManifestStatus.NEW_MANIFEST)}
        ' InsertTMS_Manifest fills typManifest.ID, which the next calls use.
        Assert.True(clsTMS_Manifest.InsertTMS_Manifest(typManifest, gtypConnection))
        ' All actual planning rows of the consignment, in ID order. The assertion that there are
        ' exactly three shows that the consignment-level row inserted above is no longer actual
        ' after the split.
        Dim lstPlanningIDs As List(Of Long) = gtypConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ConsignmentPlanning] WHERE [ConsignmentID] = @ID AND [InActualFlag] = 1 ORDER BY [ID]", "Table",
                                                                                     New Hashtable From {{"@ID", lConsignmentID}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ID"))).ToList
        Assert.Equal(3, lstPlanningIDs.Count)
        ' The three item planning IDs are put on the new manifest as linehaul lines, using the
        ' tracking parameters read at the start.
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lstPlanningIDs, typManifest.ID, 0, e_ManifestType.Line_Haul, typTracking, gtypConnection))
        ' Messages are suppressed rather than shown, so any error the program raised is only
        ' visible here. Passing the text as the failure message shows it when the check fails.
        Dim sMessages As String = gchlHandler.GetMessageHistory()
        Assert.True(sMessages = "", sMessages)

        ' Each item carries its share of the weight, the last one the rounding, and a barcode from
        ' the consignment number; the manifest is numbered from its depot and holds the three items.
        Dim typRead As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, gtypConnection, False, True)
        ' The consignment read afresh after manifesting, so its item lines are those stored by the
        ' split.
        Dim lstItems As List(Of cls_TMS_CNItemLine) = typRead.ConsignmentLines.Single.CNItemLines
        ' Barcodes are the consignment number with a three-digit item suffix, 001 to 003.
        Assert.Equal({"CN00000001001", "CN00000001002", "CN00000001003"}, lstItems.Select(Function(i) i.Barcode))
        ' 40 kg over 3 items: 13.333333… each, rounded to 6 places gives 13.333333 twice. The last
        ' item takes what is left of 40, shown as 13.333334, so the three add back up to the line
        ' weight.
        Assert.Equal({13.333333, 13.333333, 13.333334}, lstItems.Select(Function(i) Math.Round(i.Weight, 6)))
        ' First manifest of the database, read back by ID, so its number is the first of the
        ' sequence.
        Assert.Equal("S000001", clsTMS_Manifest.GetTMS_Manifest(typManifest.ID, gtypConnection).ManifestNumber)
        ' The same number is also found by the existence check that looks up a manifest by its
        ' number.
        Assert.True(clsTMS_Manifest.GetTMS_ManifestExists("S000001", gtypConnection))
        ' Each manifest line is joined to the planning record it came from (PrevPlanningID), so
        ' both the line's status and the source record's status and flag are read in one query.
        Dim dtbLines As DataTable = gtypConnection.dbcConnector.GetDataSet("SELECT L.[OrderPosition], L.[LineStatusID], L.[CNItemLineID], P.[StatusID], P.[OutProposedFlag] FROM [TMS_ManifestLine] AS L " &
                                                                           "INNER JOIN [TMS_ConsignmentPlanning] AS P ON P.[ID] = L.[PrevPlanningID] WHERE L.[ManifestID] = @ID ORDER BY L.[OrderPosition]", "Table",
                                                                           New Hashtable From {{"@ID", typManifest.ID}}).Tables(0)
        ' The lines, in OrderPosition order, hold the item lines in the same order as the
        ' consignment's items.
        Assert.Equal(lstItems.Select(Function(i) i.ID), dtbLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("CNItemLineID"))))
        For Each rowLine As DataRow In dtbLines.Rows
            ' Each line is ready, while its source planning record is scheduled and flagged as
            ' proposed to go out.
            Assert.Equal(typTracking.ReadyStatusID, CLng(rowLine("LineStatusID")))
            Assert.Equal(typTracking.ScheduledStatusID, CLng(rowLine("StatusID")))
            Assert.Equal(1L, CLng(rowLine("OutProposedFlag")))
        Next
        ' A second check, since reading the manifest and consignment back could also have raised
        ' messages.
        sMessages = gchlHandler.GetMessageHistory()
        Assert.True(sMessages = "", sMessages)
    End Sub

    ''' <summary>The client's start on a new database of this name, with no messages shown.</summary>
    Private Shared Sub StartOnNewDatabase(ByVal sDatabase As String)
        ' Uses the shared module's start, then discards whatever the start itself reported, so
        ' each test's empty-history checks see only its own messages.
        StartWithNewDatabase(sDatabase)
        gchlHandler.GetMessageHistory()
    End Sub

    ''' <summary>
    ''' A price card on the seed's pricing code sCode for the value lValue of its first table: one
    ''' rate a unit (a kilogram, an item) from quantity 0, then for each pair of aBreaks the quantity
    ''' its break starts at and its rate.
    ''' </summary>
    Private Shared Sub AddPriceCard(ByVal sCode As String, ByVal lValue As Long, ByVal decRate As Decimal, ByVal ParamArray aBreaks() As Decimal)
        ' The header takes the Param ID of the pricing code found by code. If the code is not
        ' among the params, the SELECT yields no row and no header is written. lValue goes into
        ' the first table column: a debtor ID for GENERAL, a subcontractor ID for
        ' TRANSPORT_DEFAULT, or 0 for the standard card.
        Dim lHeaderID As Long = Insert("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableID_1]) SELECT [ID], @Value FROM [Param] WHERE [Param] = 'PRICING_CODE' AND [Code] = @Code",
                                     New Hashtable From {{"@Code", sCode}, {"@Value", lValue}})
        ' A fixed effective date earlier than any booking made by the tests, so the card applies
        ' to today's consignments.
        Dim lDateID As Long = Insert("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate]) VALUES (@Header, '2020-01-01')", New Hashtable From {{"@Header", lHeaderID}})
        ' aBreaks alternates start quantity and rate. Even positions are starts, prefixed by 0.
        ' For (100, 0.5, 500, 0.3) this gives starts {0, 100, 500}.
        Dim aFrom() As Decimal = {0D}.Concat(aBreaks.Where(Function(d, i) i Mod 2 = 0)).ToArray
        ' Odd positions are rates, prefixed by decRate. For the same breaks and 0.8 this gives
        ' {0.8, 0.5, 0.3}.
        Dim aRates() As Decimal = {decRate}.Concat(aBreaks.Where(Function(d, i) i Mod 2 = 1)).ToArray
        ' Each break runs up to the next one's start. The last runs to 2147483647, the largest
        ' 32-bit integer, as its open top. So the example writes 0–100 at 0.8, 100–500 at 0.5 and
        ' 500–2147483647 at 0.3, and an empty aBreaks writes one row from 0 at decRate.
        For i As Integer = 0 To aFrom.Length - 1
            Insert("INSERT INTO [PricingQuantityBreak] ([PricingEffectiveDateID], [QtyFrom], [QtyTo], [ValuePerUnit]) VALUES (@Date, @From, @To, @Rate)",
                   New Hashtable From {{"@Date", lDateID}, {"@From", aFrom(i)}, {"@To", If(i < aFrom.Length - 1, aFrom(i + 1), 2147483647D)}, {"@Rate", aRates(i)}})
        Next
    End Sub

    ''' <summary>
    ''' What a user enters before booking: two depots with their areas, the GST tax as the default,
    ''' a customer and a carrier (costed at piece rate plus freight), and their price cards: 0.50 a
    ''' kilogram for the customer, 5.00 an item for the carrier. Gives the carrier's subcontractor ID.
    ''' </summary>
    Private Shared Function SetUpCustomerAndCarrier() As Long
        ' The same two depots and areas as the first test, so areas 1 and 2 and depots 1 and 2
        ' again mean SYD and MEL.
        For Each sDepot As String In {"SYD", "MEL"}
            Dim lDepotID As Long = Insert("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sDepot}})
            Insert("INSERT INTO [PickupDeliveryArea] ([Code], [Description], [DepotID]) VALUES (@Code, @Code, @DepotID)", New Hashtable From {{"@Code", sDepot}, {"@DepotID", lDepotID}})
        Next
        ' The tax param's ID is kept because the default-tax param below refers to it.
        Dim lTaxID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TAX', 'GST', 'Goods and services tax', 10)")
        ' The default-tax param points to the GST row through NumField1 and is flagged on in
        ' FlagField1.
        Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1]) VALUES ('BAS_DEFAULT_TAX', 'BAS_GST', 'Default tax', @Tax, 1)", New Hashtable From {{"@Tax", lTaxID}})
        ' First debtor of the database, so its ID is 1. BookTwoLines defaults to that ID.
        Dim lDebtorID As Long = Insert("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'First customer')")
        Dim lCreditorID As Long = Insert("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('CARRIER1', 'First carrier')")
        ' The carrier's cost method is the Param whose NumField1 equals the enum value of piece
        ' rate plus freight. If no such param exists, no subcontractor row is inserted.
        Dim lSubcontractorID As Long = Insert("INSERT INTO [TMS_Subcontractor] ([CreditorID], [WebAddress], [CostCalculationMethodPID]) SELECT @Creditor, '', [ID] FROM [Param] WHERE [Param] = 'SUBCON_COST_CALC_METHOD' AND [NumField1] = @Method",
                                            New Hashtable From {{"@Creditor", lCreditorID}, {"@Method", CInt(eSubcontractorCostCalculationMethod.PieceRateChargesPlusFreight)}})
        ' Customer card: 0.50 a kilogram with no breaks.
        AddPriceCard("GENERAL", lDebtorID, 0.5D)
        ' Carrier card: 5.00 a unit. The costing tests count items, so four items come to 20.00.
        AddPriceCard("TRANSPORT_DEFAULT", lSubcontractorID, 5D)
        Return lSubcontractorID
    End Function

    ''' <summary>A consignment of the customer lDebtorID from Sydney to Melbourne: 3 cartons of dFirst kg and a pallet of dSecond kg.</summary>
    Private Shared Function BookTwoLines(Optional ByVal lDebtorID As Long = 1, Optional ByVal dFirst As Double = 40, Optional ByVal dSecond As Double = 200) As cls_TMS_Consignment
        ' Total weight with the defaults is 40 + 200 = 240 kg over 3 + 1 = 4 items. The pricing
        ' and costing checks below are built on those totals.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = Today, .PickupDate = Today, .DeliveryDate = Today.AddDays(1), .DebtorID = lDebtorID, .SenderName = "Sender", .ReceiverName = "Receiver",
                                                            .SenderAddress = New cls_Address With {.Address = "1 George St", .Suburb = "Sydney", .Postcode = "2000"},
                                                            .ReceiverAddress = New cls_Address With {.Address = "1 Collins St", .Suburb = "Melbourne", .Postcode = "3000"},
                                                            .SenderAreaID = 1, .ReceiverAreaID = 2, .EnteredByID = gchlHandler.UserID, .DateEntered = Now, .LastUserID = gchlHandler.UserID, .LastUpdated = Now,
                                                            .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.LineNumber = "1", .Description = "Cartons", .Items = 3, .Weight = dFirst},
                                                                                 New cls_TMS_ConsignmentLine With {.LineNumber = "2", .Description = "Pallet", .Items = 1, .Weight = dSecond}}}
        ' Depots come from areas 1 and 2 before the insert, as in the first test.
        clsConsignment.PopulateAreaDepots(typConsignment, gtypConnection, False)
        Assert.True(clsConsignment.InsertConsignment(typConsignment, gtypConnection))
        ' Returns the booking as read from the database, so its ID, number and lines are the
        ' stored ones.
        Return clsConsignment.GetConsignment(typConsignment.ID, gtypConnection, False, True)
    End Function

    <Fact>
    Public Sub TwoLineConsignment_IsPricedFromThePriceCard_AndCostedForItsCarrier()
        ' Runs the full setup and books with the defaults, so debtor 1's card at 0.50 a kilogram
        ' and the carrier's 5.00 an item apply.
        StartOnNewDatabase("TransportPricingTest")
        Dim lSubcontractorID As Long = SetUpCustomerAndCarrier()
        Dim typConsignment As cls_TMS_Consignment = BookTwoLines()

        ' ConsignmentPricing fills in the totals and priced flag on the object passed, and returns
        ' whether it priced it.
        Assert.True(clsPricingInstance.GetConsignmentPricing(gtypConnection).ConsignmentPricing(typConsignment))

        ' 40 kg and 200 kg at 0.50 a kilogram.
        Assert.Equal({20D, 100D}, typConsignment.ConsignmentLines.Select(Function(l) l.LineTotal))
        ' 20 + 100 gives the subtotal of 120.
        Assert.Equal(120D, typConsignment.SubTotal)
        Assert.Equal(YesNoType.Yes, typConsignment.PricedOK)

        ' Sets the consignment's costing method from the carrier's subcontractor row. This must
        ' come before Calculate.
        clsConsignment.PopulateSubcontractorCalcMethod(typConsignment, lSubcontractorID, gtypConnection)
        Dim typCosting As New clsTransportMainCosting(gtypConnection) With {.Consignment = typConsignment}
        ' Calculate works on the consignment set through the Consignment property.
        Assert.True(typCosting.Calculate())
        ' Four items at 5.00 each, saved as the consignment's subcontractor cost.
        Assert.Equal(20D, typCosting.CarrierCost)
        ' Read back from the cost table, which shows Calculate saved the cost as well as returning
        ' it.
        Assert.Equal(20D, clsConsignmentCost.GetTMS_ConsignmentCost(typConsignment.ID, False, gtypConnection).SubContractorCost)
        Dim sMessages As String = gchlHandler.GetMessageHistory()
        Assert.True(sMessages = "", sMessages)
    End Sub

    <Fact>
    Public Sub ConsignmentBookedWithANewContainer_KeepsTheContainersChargeOnIt()
        ' Carrier and customer setup is needed for the booking's debtor and areas even though
        ' nothing is priced here.
        StartOnNewDatabase("TransportContainerTest")
        SetUpCustomerAndCarrier()
        ' A container line not yet saved (its ID a negative stand-in) and a charge of that container.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = Today, .PickupDate = Today, .DeliveryDate = Today.AddDays(1), .DebtorID = 1, .SenderName = "Sender", .ReceiverName = "Receiver",
                                                            .SenderAddress = New cls_Address With {.Address = "1 George St", .Suburb = "Sydney", .Postcode = "2000"},
                                                            .ReceiverAddress = New cls_Address With {.Address = "1 Collins St", .Suburb = "Melbourne", .Postcode = "3000"},
                                                            .SenderAreaID = 1, .ReceiverAreaID = 2, .EnteredByID = gchlHandler.UserID, .DateEntered = Now, .LastUserID = gchlHandler.UserID, .LastUpdated = Now,
                                                            .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.LineNumber = "1", .Description = "Container", .Items = 1, .Weight = 2000}},
                                                            .ContainerLines = New List(Of cls_TMS_ConsignmentContainer) From {New cls_TMS_ConsignmentContainer With {.ID = -1}},
                                                            .ExtraChargeLines = {New cls_TMS_ConsignmentExtraCharges With {.Description = "Container wash", .Quantity = 1, .FixedAmount = 25, .Total = 25, .ConsignmentContainerID = -1}}}
        ' Area depots are filled in as for every booking before its insert.
        clsConsignment.PopulateAreaDepots(typConsignment, gtypConnection, False)
        ' The insert must save the container first and replace the -1 link on the charge with the
        ' container's new ID.
        Assert.True(clsConsignment.InsertConsignment(typConsignment, gtypConnection))

        ' One container and one charge exist, so Scalar's first row of each is the only row. The
        ' assertion holds only if the charge points to the container's saved ID rather than to -1.
        Assert.Equal(Scalar("SELECT [ID] FROM [TMS_ConsignmentContainer]"), Scalar("SELECT [ConsignmentContainerID] FROM [TMS_ConsignmentExtraCharges]"))
    End Sub

    <Fact>
    Public Sub Freight_IsPricedAtTheBreakOfTheConsignmentsWeight()
        ' On this database the extra debtor added below is the second debtor, ID 2.
        StartOnNewDatabase("TransportBreaksTest")
        SetUpCustomerAndCarrier()
        ' Per kilogram: under 100 kg 0.80, from 100 kg 0.50, from 500 kg 0.30.
        AddPriceCard("GENERAL", Insert("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme')"), 0.8D, 100D, 0.5D, 500D, 0.3D)
        ' Debtor 2 at 40 + 200 = 240 kg. That falls in the 100–500 break, so 0.50 a kilogram
        ' applies.
        Dim typLight As cls_TMS_Consignment = BookTwoLines(2, 40, 200)
        ' 400 + 300 = 700 kg, in the break from 500, so 0.30 a kilogram applies.
        Dim typHeavy As cls_TMS_Consignment = BookTwoLines(2, 400, 300)

        Assert.True(clsPricingInstance.GetConsignmentPricing(gtypConnection).ConsignmentPricing(typLight))
        Assert.True(clsPricingInstance.GetConsignmentPricing(gtypConnection).ConsignmentPricing(typHeavy))

        ' 40 × 0.50 = 20 and 200 × 0.50 = 100. The 40 kg line alone would sit in the under-100
        ' break at 0.80, so the break is chosen by the consignment's total weight and not by each
        ' line's.
        Assert.Equal({20D, 100D}, typLight.ConsignmentLines.Select(Function(l) l.LineTotal))
        ' 400 × 0.30 = 120 and 300 × 0.30 = 90.
        Assert.Equal({120D, 90D}, typHeavy.ConsignmentLines.Select(Function(l) l.LineTotal))

        ' Skids are checked against their parent commodity's 500 kg a unit: a line of skids without
        ' items is passed over, and the next line, one skid of 600 kg, is over it.
        Dim lPalletID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField5]) VALUES ('COMMODITY', 'PALLET', 'Pallet', 500)")
        ' The skid commodity names the pallet as its parent through NumField3.
        Dim lSkidID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField3]) VALUES ('COMMODITY', 'SKID', 'Skid', @Pallet)", New Hashtable From {{"@Pallet", lPalletID}})
        ' Booked as debtor 2 with a 600 kg second line.
        Dim typSkids As cls_TMS_Consignment = BookTwoLines(2, 40, 600)
        ' Changed only on the object after booking; pricing works on this object.
        typSkids.ConsignmentLines(0).Items = 0
        Array.ForEach(typSkids.ConsignmentLines, Sub(l) l.CommodityID = lSkidID)
        ' Clears earlier messages so the check after pricing covers only the pricing of the skids.
        gchlHandler.GetMessageHistory()
        ' The return value is not checked; only the dimensions flag and the message history are.
        clsPricingInstance.GetConsignmentPricing(gtypConnection).ConsignmentPricing(typSkids)
        Assert.Equal(YesNoType.Yes, typSkids.DimensionsExceededFlag)
        Dim sMessages As String = gchlHandler.GetMessageHistory()
        Assert.True(sMessages = "", sMessages)
    End Sub

    <Fact>
    Public Sub Freight_OfACustomerWithoutACard_TakesTheStandardCard_AndWithoutOneIsNotPriced()
        ' Sets up debtor 1's card only, so the debtor added next has none.
        StartOnNewDatabase("TransportNoCardTest")
        SetUpCustomerAndCarrier()
        Dim lNoCardID As Long = Insert("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('NOCARD', 'No card')")
        Dim typNoCard As cls_TMS_Consignment = BookTwoLines(lNoCardID)
        ' No customer card and no standard card exists yet.
        clsPricingInstance.GetConsignmentPricing(gtypConnection).ConsignmentPricing(typNoCard)
        ' The pricing leaves the booking unpriced with a zero subtotal.
        Assert.Equal({YesNoType.No, 0D}, {typNoCard.PricedOK, typNoCard.SubTotal})

        ' The standard card (customer blank) at 0.25 a kilogram prices the customer without a card;
        ' the first customer keeps his own 0.50.
        AddPriceCard("GENERAL", 0, 0.25D)
        ' Booked again so the new consignment is priced with the standard card now in place.
        typNoCard = BookTwoLines(lNoCardID)
        Dim typOwnCard As cls_TMS_Consignment = BookTwoLines(1)
        Assert.True(clsPricingInstance.GetConsignmentPricing(gtypConnection).ConsignmentPricing(typNoCard))
        Assert.True(clsPricingInstance.GetConsignmentPricing(gtypConnection).ConsignmentPricing(typOwnCard))
        ' 240 kg × 0.25 = 60 on the standard card, and 240 kg × 0.50 = 120 on debtor 1's own card.
        Assert.Equal({60D, 120D}, {typNoCard.SubTotal, typOwnCard.SubTotal})
        Assert.Equal(YesNoType.Yes, typNoCard.PricedOK)
    End Sub

    ''' <summary>
    ''' The consignment at the Sydney depot, split into its items, which go onto a new manifest of
    ''' type eType from Sydney to the depot lToDepotID for the carrier lSubcontractorID (0 for none),
    ''' with a vehicle type and a truck; gives the manifest.
    ''' </summary>
    Private Shared Function ManifestOf(ByVal typConsignment As cls_TMS_Consignment, ByVal eType As e_ManifestType, ByVal lToDepotID As Long, ByVal lSubcontractorID As Long) As cls_TMS_Manifest
        ' Each call reads fresh tracking parameters for the current database.
        Dim typTracking As New clsTrackingParams(gtypConnection)
        ' The same at-depot starting record as in the first test, at depot 1, which must exist
        ' before the split.
        Insert("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID], [InActualFlag], [LastMovementDate]) VALUES (@ID, 0, @DepotType, 1, @AtDepot, 1, @Date)",
             New Hashtable From {{"@ID", typConsignment.ID}, {"@DepotType", typTracking.DepotLocationID}, {"@Date", Now}, {"@AtDepot", clsParamVar.GetID(gtypConnection, "TRACKING_STATUS", e_TrackingStatus.eAtDepot)}})
        Assert.True(clsConsignmentPlanning.SplitConsignment(typConsignment.ID, False, gtypConnection))
        ' Each call inserts its own vehicle type and gives the manifest a vehicle type, a carrier
        ' (0 for none) and the chosen destination depot.
        Dim typManifest As New cls_TMS_Manifest With {.FromDepotID = 1, ._FromDepotCode = "SYD", .ToDepotID = lToDepotID, .DateEntered = Today, .EstStartDateTime = Today, .EstFinishDateTime = Today.AddDays(1), .SubcontractorID = lSubcontractorID,
                                                      .VehicleTypeID = Insert("INSERT INTO [TMS_VehicleType] ([Code], [Description]) VALUES ('RIGID', 'Rigid truck')"),
                                                      .StatusID = clsParamVar.GetID(gtypConnection, "MANIFEST_STATUS", e_ManifestStatus.NEW_MANIFEST)}
        Assert.True(clsTMS_Manifest.InsertTMS_Manifest(typManifest, gtypConnection))
        ' The truck is inserted inside the Hashtable, so it exists before the link row. Its number
        ' is TRUCK joined with the manifest ID by SQLite's || operator, so each manifest gets a
        ' distinct truck.
        Insert("INSERT INTO [TMS_ManifestFleet] ([FleetID], [ManifestID]) SELECT @Fleet, @ID", New Hashtable From {{"@ID", typManifest.ID}, {"@Fleet", Insert("INSERT INTO [Fleet] ([FleetNo], [FleetStatusID]) VALUES ('TRUCK' || @ID, @Available)",
             New Hashtable From {{"@ID", typManifest.ID}, {"@Available", clsParamVar.GetID(gtypConnection, "VEHICLE_STATUS", eFleetStatus.Available)}})}})
        ' Only item-level actual planning rows (CNItemLineID above 0), so the consignment-level
        ' row cannot end up on the manifest.
        Dim lstPlanningIDs As List(Of Long) = gtypConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ConsignmentPlanning] WHERE [ConsignmentID] = @ID AND [InActualFlag] = 1 AND [CNItemLineID] > 0", "Table",
                                                                                     New Hashtable From {{"@ID", typConsignment.ID}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ID"))).ToList
        ' The manifest type is the caller's, so the same path builds linehaul, delivery and
        ' consignment manifests.
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lstPlanningIDs, typManifest.ID, 0, eType, typTracking, gtypConnection))
        ' Read back so the caller holds the stored status and number.
        Return clsTMS_Manifest.GetTMS_Manifest(typManifest.ID, gtypConnection)
    End Function

    ''' <summary>The enum values of the manifest's line statuses, in line order.</summary>
    Private Shared Function LineStatuses(ByVal lManifestID As Long) As Integer()
        ' Line statuses are Param IDs, which differ per database. Joining to Param turns them into
        ' their NumField1 enum values so they can be compared with the enum directly.
        Return gtypConnection.dbcConnector.GetDataSet("SELECT [Param].[NumField1] FROM [TMS_ManifestLine] INNER JOIN [Param] ON [Param].[ID] = [TMS_ManifestLine].[LineStatusID] WHERE [ManifestID] = @ID ORDER BY [TMS_ManifestLine].[ID]",
                                                      "Table", New Hashtable From {{"@ID", lManifestID}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray
    End Function

    <Fact>
    Public Sub Manifest_GoesInTransit_Arrives_AndIsCompleted()
        ' The manifest comes from ManifestOf with two lines booked, so it carries four item lines.
        StartOnNewDatabase("TransportManifestRunTest")
        SetUpCustomerAndCarrier()
        Dim typManifest As cls_TMS_Manifest = ManifestOf(BookTwoLines(), e_ManifestType.Line_Haul, 2, 0)
        ' Its truck's lock, of a user gone for an hour, is past AUTO_RELEASE_TIME's half hour and released; a second
        ' truck's lock, of a user still at work, holds the run until it is gone.
        Dim lLockTypeID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '284', 'Manifest fleet', 284)")
        ' Reset follows the insert so the client's param lookups include the new lock type.
        clsParamVar.Reset(gtypConnection, "RECORD_LOCK_TYPE")
        Insert("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'AUTO_RELEASE_TIME', 30)")
        ' Locks the manifest's own truck under the new type, by a user marked disconnected an hour
        ' ago. That is longer than the 30 configured for AUTO_RELEASE_TIME.
        Insert("INSERT INTO [RecordLock] ([RefTypeID], [ReferenceID], [UserID], [IsDisconnected], [DisconnectedDate]) SELECT @Type, [FleetID], 1, 1, @Gone FROM [TMS_ManifestFleet] WHERE [ManifestID] = @ID",
               New Hashtable From {{"@Type", lLockTypeID}, {"@Gone", Now.AddHours(-1)}, {"@ID", typManifest.ID}})
        Dim lTruckID As Long = Insert("INSERT INTO [Fleet] ([FleetNo], [FleetStatusID]) VALUES ('TRUCK2', @Available)", New Hashtable From {{"@Available", clsParamVar.GetID(gtypConnection, "VEHICLE_STATUS", eFleetStatus.Available)}})
        Insert("INSERT INTO [TMS_ManifestFleet] ([FleetID], [ManifestID]) VALUES (@Fleet, @ID)", New Hashtable From {{"@Fleet", lTruckID}, {"@ID", typManifest.ID}})
        ' A live lock on the second truck, with no disconnection.
        Dim lLockID As Long = Insert("INSERT INTO [RecordLock] ([RefTypeID], [ReferenceID], [UserID]) VALUES (@Type, @Fleet, 1)", New Hashtable From {{"@Type", lLockTypeID}, {"@Fleet", lTruckID}})
        ' The live lock makes the change to in transit fail.
        Assert.False(clsTMS_Manifest.SetManifestToInTransit(gtypConnection, typManifest.ID))
        ' Removing the live lock leaves only the disconnected one, which the next attempt must
        ' release itself.
        Insert("DELETE FROM [RecordLock] WHERE [ID] = @ID", New Hashtable From {{"@ID", lLockID}})
        ' Drops the messages from the refused attempt so the final empty check covers only the
        ' successful run.
        gchlHandler.GetMessageHistory()

        ' Now only the lock of the disconnected user remains, so the manifest goes in transit.
        Assert.True(clsTMS_Manifest.SetManifestToInTransit(gtypConnection, typManifest.ID), gchlHandler.GetMessageHistory())
        ' The stored status ID is mapped back to its enum for comparison.
        Assert.Equal(CInt(e_ManifestStatus.InTransit), clsParamVar.GetEnum(gtypConnection, "MANIFEST_STATUS", clsTMS_Manifest.GetTMS_Manifest(typManifest.ID, gtypConnection).StatusID))
        Assert.All(LineStatuses(typManifest.ID), Sub(iStatus) Assert.Equal(CInt(e_TrackingStatus.Active), iStatus))
        ' Each item has its next leg proposed at the Melbourne depot.
        Assert.Equal(4, gtypConnection.dbcConnector.GetDataSet("SELECT * FROM [TMS_ConsignmentPlanning] AS P INNER JOIN [TMS_ManifestLine] AS L ON L.[NextPlanningID] = P.[ID] WHERE P.[LocationReferenceID] = 2 AND P.[InProposedFlag] = 1").Tables(0).Rows.Count)

        ' Arrival must come before completion. AutoCompleteManifests then completes the manifest
        ' and its lines.
        Assert.True(clsTMS_Manifest.SetManifestToArrived(typManifest.ID, gtypConnection), gchlHandler.GetMessageHistory())
        Assert.True(clsTMSPOD.AutoCompleteManifests(New List(Of Long) From {typManifest.ID}, gtypConnection), gchlHandler.GetMessageHistory())
        Assert.Equal(CInt(e_ManifestStatus.Completed), clsParamVar.GetEnum(gtypConnection, "MANIFEST_STATUS", clsTMS_Manifest.GetTMS_Manifest(typManifest.ID, gtypConnection).StatusID))
        Assert.All(LineStatuses(typManifest.ID), Sub(iStatus) Assert.Equal(CInt(e_TrackingStatus.Completed), iStatus))
        Dim sMessages As String = gchlHandler.GetMessageHistory()
        Assert.True(sMessages = "", sMessages)
    End Sub

    <Fact>
    Public Sub Runsheet_GoesInTransit_WithItsLinesActive()
        StartOnNewDatabase("TransportRunsheetTest")
        SetUpCustomerAndCarrier()
        ' A delivery run from depot 1 back to depot 1, with the same four items.
        Dim typRunsheet As cls_TMS_Manifest = ManifestOf(BookTwoLines(), e_ManifestType.Delivery, 1, 0)

        Assert.True(clsTMS_Manifest.SetManifestToInTransit(gtypConnection, typRunsheet.ID), gchlHandler.GetMessageHistory())
        ' All four lines become active, in line-ID order.
        Assert.Equal(Enumerable.Repeat(CInt(e_TrackingStatus.Active), 4), LineStatuses(typRunsheet.ID))
    End Sub

    <Fact>
    Public Sub NotDeliveredItem_GoesBackInTransit_WithItsNextLegProposedAtTheRunsDepot()
        StartOnNewDatabase("TransportRedeliveryTest")
        SetUpCustomerAndCarrier()
        Dim typRunsheet As cls_TMS_Manifest = ManifestOf(BookTwoLines(), e_ManifestType.Delivery, 1, 0)
        ' Puts every line of the run into the not-delivered state before one of them is sent
        ' again.
        Assert.True(clsTMS_Manifest.SetManifestLinesTrackingStatusTo(typRunsheet.ID, e_TrackingStatus.NotDelivered, e_TrackingStatus.Ready, e_ManifestType.Delivery, gtypConnection))
        ' The lowest line ID is the first line of the run, the only manifest in this database.
        Dim lLineID As Long = CLng(gtypConnection.dbcConnector.GetDataSet("SELECT MIN([ID]) FROM [TMS_ManifestLine]").Tables(0).Rows(0)(0))

        ' Only that line is moved back in transit.
        clsTMS_Manifest.SetNotDeliveredLineToInTransit(lLineID, New clsTrackingParams(gtypConnection), gtypConnection, False)

        ' Only the first line becomes active; the other three stay not delivered.
        Assert.Equal({CInt(e_TrackingStatus.Active), CInt(e_TrackingStatus.NotDelivered), CInt(e_TrackingStatus.NotDelivered), CInt(e_TrackingStatus.NotDelivered)}, LineStatuses(typRunsheet.ID))
        ' The line's next leg: a new planning record proposed at the run's depot, which the batch found through the INSERT's OUTPUT.
        Assert.Equal(1, gtypConnection.dbcConnector.GetDataSet("SELECT * FROM [TMS_ConsignmentPlanning] AS P INNER JOIN [TMS_ManifestLine] AS L ON L.[NextPlanningID] = P.[ID] " &
                                                               "WHERE L.[ID] = @Line AND P.[LocationReferenceID] = 1 AND P.[InProposedFlag] = 1 AND P.[CNItemLineID] = L.[CNItemLineID]",
                                                               "Table", New Hashtable From {{"@Line", lLineID}}).Tables(0).Rows.Count)
        Dim sMessages As String = gchlHandler.GetMessageHistory()
        Assert.True(sMessages = "", sMessages)
    End Sub

    <Fact>
    Public Sub PackageTakenOffACompletedManifest_SetsOnlyItsPickedUpConsignmentBackToAvailable()
        StartOnNewDatabase("TransportPackageRemovalTest")
        SetUpCustomerAndCarrier()
        ' Two consignment statuses this test needs are added, with codes and enum values 74 and
        ' 75.
        Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_OPER_STATUS', '74', 'Picked up', 74), ('CONSIGN_OPER_STATUS', '75', 'Available', 75)")
        ' Reset so the statuses just inserted are seen by the param lookups.
        clsParamVar.Reset(gtypConnection, "CONSIGN_OPER_STATUS")
        ' An empty package on an outbound line with its own next leg, then a package on a completed linehaul
        ' line to Melbourne: a picked-up consignment, then an arrived one.
        Dim lPickedUpID As Long = BookTwoLines().ID
        Dim lArrivedID As Long = BookTwoLines().ID
        ' Runs without a WHERE on the table, so it sets both consignments. The picked-up one gets
        ' the status with NumField1 74, and every other one the status with NumField1 4.
        Insert("UPDATE [TMS_Consignment] SET [PhysicalStatusID] = (SELECT [ID] FROM [Param] WHERE [Param] = 'CONSIGN_OPER_STATUS' AND [NumField1] = CASE WHEN [TMS_Consignment].[ID] = @PickedUp THEN 74 ELSE 4 END)",
               New Hashtable From {{"@PickedUp", lPickedUpID}})
        ' A bare manifest row to depot 2; only its lines are needed here.
        Dim lManifestID As Long = Insert("INSERT INTO [TMS_Manifest] ([ToDepotID]) VALUES (2)")
        Dim lEmptyPackageID As Long = Insert("INSERT INTO [TMS_TransportPackage] ([PackageNumber]) VALUES ('P0')")
        ' The empty package's line is outbound and already has a next planning record, 1.
        Dim lOutboundLineID As Long = Insert("INSERT INTO [TMS_ManifestLine] ([ManifestID], [TransportPackageID], [ManifestType], [NextPlanningID]) VALUES (@Manifest, @Package, @Type, 1)",
                                             New Hashtable From {{"@Manifest", lManifestID}, {"@Package", lEmptyPackageID}, {"@Type", CInt(e_ManifestType.Outbound)}})
        Dim lPackageID As Long = Insert("INSERT INTO [TMS_TransportPackage] ([PackageNumber]) VALUES ('P1')")
        ' One package holding both consignments.
        Insert("INSERT INTO [TMS_TransportPackageLine] ([ConsignmentID], [TransportPackageID]) VALUES (@PickedUp, @Package), (@Arrived, @Package)", New Hashtable From {{"@PickedUp", lPickedUpID}, {"@Arrived", lArrivedID}, {"@Package", lPackageID}})
        ' That package sits on a linehaul line of the same manifest.
        Dim lLineID As Long = Insert("INSERT INTO [TMS_ManifestLine] ([ManifestID], [TransportPackageID], [ManifestType]) VALUES (@Manifest, @Package, @Type)",
                                     New Hashtable From {{"@Manifest", lManifestID}, {"@Package", lPackageID}, {"@Type", CInt(e_ManifestType.Line_Haul)}})

        ' The dictionary maps each package to its manifest line, and both packages are removed in
        ' one call.
        Assert.True(clsTMS_Manifest.RemovePackagesFromCompletedManifest(New Dictionary(Of Long, Long) From {{lEmptyPackageID, lOutboundLineID}, {lPackageID, lLineID}}, gtypConnection, New clsTrackingParams(gtypConnection)), gchlHandler.GetMessageHistory())
        ' ReadLines prints NumField1 as a decimal, so the picked-up consignment shows 75 and the
        ' arrived one keeps 4, in consignment ID order.
        Assert.Equal({"75", "4"}, ReadLines("SELECT [Param].[NumField1] FROM [TMS_Consignment] INNER JOIN [Param] ON [Param].[ID] = [TMS_Consignment].[PhysicalStatusID] WHERE [TMS_Consignment].[ID] IN (@PickedUp, @Arrived) ORDER BY [TMS_Consignment].[ID]",
                                            "|", New Hashtable From {{"@PickedUp", lPickedUpID}, {"@Arrived", lArrivedID}}))
    End Sub

    <Fact>
    Public Sub Manifest_IsCostedForItsCarrier()
        StartOnNewDatabase("TransportManifestCostTest")
        ' Logs in as admin before costing; no other test here logs in.
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        Dim lSubcontractorID As Long = SetUpCustomerAndCarrier()
        ' A linehaul to depot 2 with the carrier set on the manifest, so the carrier's
        ' 5.00-an-item card applies.
        Dim typManifest As cls_TMS_Manifest = ManifestOf(BookTwoLines(), e_ManifestType.Line_Haul, 2, lSubcontractorID)

        Dim typCosting As New clsTransportMainCosting(gtypConnection) With {.Manifest = typManifest}
        ' The result is kept and the messages read first, so a failed costing reports its
        ' messages.
        Dim bCosted As Boolean = typCosting.Calculate()
        Dim sMessages As String = gchlHandler.GetMessageHistory()
        Assert.True(bCosted, sMessages)
        ' Four items at 5.00 each gives 20.
        Assert.Equal(20D, typCosting.CarrierCost)
        Assert.True(sMessages = "", sMessages)
    End Sub

    <Fact>
    Public Sub ConsignmentForACustomerOrder_NeedsItsReceiversLatestConfirmation_BeforeItsRun()
        StartOnNewDatabase("TransportPreDeliveryTest")
        SetUpCustomerAndCarrier()
        Dim typConsignment As cls_TMS_Consignment = BookTwoLines()
        ' A consignment-type manifest from depot 1.
        Dim typManifest As cls_TMS_Manifest = ManifestOf(typConsignment, e_ManifestType.Consignment, 1, 0)
        ' The receiver confirms deliveries in advance; the consignment carries customer order SO1.
        Dim lReceiverID As Long = Insert("INSERT INTO [SenderReceiver] ([Code], [Name], [PreDeliveryConfirmation]) VALUES ('RCV1', 'Receiver', 1)")
        Dim lOrderID As Long = Insert("INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo]) VALUES ('SO1', '0')")
        ' Updates every item line, which are all of this one consignment, to point to a new line
        ' of order SO1.
        Insert("UPDATE [TMS_CNItemLine] SET [CustomerOrderLineID] = @Line", New Hashtable From {{"@Line", Insert("INSERT INTO [CustomerOrderLine] ([CustomerOrderID]) VALUES (@Order)", New Hashtable From {{"@Order", lOrderID}})}})
        ' The only consignment is given the receiver that requires confirmation.
        Insert("UPDATE [TMS_Consignment] SET [ReceiverID] = @Receiver", New Hashtable From {{"@Receiver", lReceiverID}})
        Dim sDocuments As String = ""
        ' With no confirmation at all the check fails and lists the documents still waiting in
        ' sDocuments.
        Assert.False(clsPreDeliveryConfirmation.ValidatePrePickupDelivConfirmation(typManifest.ID, sDocuments, gtypConnection))
        ' One tab-separated row per document: consignment number, document kind, and order number
        ' joined to back order number.
        Assert.Equal(typConsignment.Consignment_Number & vbTab & "Cust. Order" & vbTab & "SO1-0" & vbNewLine, sDocuments)

        ' A completed confirmation for a date in the run's range, then a later one still pending: the later one counts.
        Dim lConfirmationID As Long = Insert("INSERT INTO [TMS_PreDeliveryConfirmation] ([ManifestID], [SenderReceiverID]) VALUES (@Manifest, @Receiver)", New Hashtable From {{"@Manifest", typManifest.ID}, {"@Receiver", lReceiverID}})
        ' The confirmation line refers to the order (type 1) and takes its result Param by the
        ' enum value in NumField1. It is dated today so it falls within the run's dates.
        Dim sConfirm As String = "INSERT INTO [TMS_PreDeliveryConfirmationLine] ([PreDeliveryConfirmationID], [ReferenceTableID], [ReferenceTableTypeID], [ConfirmResultID], [ConfirmedDeliveryDate], [DateCreated]) " &
                                 "SELECT @Confirmation, @Order, 1, [ID], @Today, @Created FROM [Param] WHERE [Param] = 'PREDELIVERY_CONFIRM_RESULT' AND [NumField1] = @Result"
        ' A complete result created an hour ago.
        Insert(sConfirm, New Hashtable From {{"@Confirmation", lConfirmationID}, {"@Order", lOrderID}, {"@Today", Today}, {"@Created", Now.AddHours(-1)}, {"@Result", CInt(enumResult.Complete)}})
        ' With only the complete result present, the run may go.
        Assert.True(clsPreDeliveryConfirmation.ValidatePrePickupDelivConfirmation(typManifest.ID, sDocuments, gtypConnection))
        ' A pending result created now, later than the complete one.
        Insert(sConfirm, New Hashtable From {{"@Confirmation", lConfirmationID}, {"@Order", lOrderID}, {"@Today", Today}, {"@Created", Now}, {"@Result", CInt(enumResult.Pending)}})
        ' The check is refused again, so it goes by the confirmation created last and not by any
        ' complete one.
        Assert.False(clsPreDeliveryConfirmation.ValidatePrePickupDelivConfirmation(typManifest.ID, sDocuments, gtypConnection))
    End Sub

    <Fact>
    Public Sub PickupDeliveryArea_OfACodeNotYetUsed_IsANewArea_SoAnImportCanCreateIt()
        StartOnNewDatabase("TransportAreaTest")
        ' The import's check before it creates an area for a code it meets.
        Assert.Equal(0L, clsPickupDeliveryArea.GetPickupDeliveryArea("WHERE Code = " & gtypConnection.dbcConnector.Str2SQL("NEW1"), gtypConnection).ID)
        ' The lookup must not report a message for the missing code.
        Assert.Equal("", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CarrierWhosePostageIsPaid_IsReadBackSo()
        StartOnNewDatabase("TransportCarrierTest")
        Dim lSubcontractorID As Long = SetUpCustomerAndCarrier()
        ' PostagePaid is read from the subcontractor row and mapped to YesNoType, No before the
        ' flag is set.
        Assert.Equal(YesNoType.No, clsSubcontractor.GetSubcontractor(lSubcontractorID, gtypConnection).PostagePaid)
        ' Updates every subcontractor, which is only the one set up here.
        Insert("UPDATE [TMS_Subcontractor] SET [PostagePaid] = 1")
        Assert.Equal(YesNoType.Yes, clsSubcontractor.GetSubcontractor(lSubcontractorID, gtypConnection).PostagePaid)
    End Sub

    <Fact>
    Public Sub VehicleTypesText_IsSavedInTheLanguage_AndSavedAgainInPlace()
        StartOnNewDatabase("TransportVehicleTypeTest")
        ' The object carries the base row's ID with a code and text that differ from the stored
        ' ones.
        Dim typType As New cls_TMS_VehicleType With {.ID = Insert("INSERT INTO [TMS_VehicleType] ([Code], [Description]) VALUES ('RIGID', 'Rigid truck')"), .Code = "STARR", .Description = "Starrer Lkw"}
        ' The update writes to the multi-language table for the current language.
        Assert.True(clsVehicleType_ML.Update_TMS_VehicleType_ML(typType, gtypConnection))
        ' The vehicle type read back shows the text just saved.
        Assert.Equal("Starrer Lkw", clsVehicleType.GetTMS_VehicleType(typType.ID, gtypConnection).Description)
        typType.Description = "Lkw"
        Assert.True(clsVehicleType_ML.Update_TMS_VehicleType_ML(typType, gtypConnection))
        ' A single language row holding the second text, so the second save updated the first row
        ' instead of adding another.
        Assert.Equal({"STARR|Lkw"}, ReadLines("SELECT [Code], [Description] FROM [TMS_VehicleType_ML]"))
    End Sub

    <Fact>
    Public Sub DeliveryRun_EditedInAnotherLanguage_KeepsItsCarrierAndDaysInAdvance_AndItsTextInThatLanguage()
        StartOnNewDatabase("TransportDeliveryRunTest")
        ' The run is read through the program so the object holds all its stored fields.
        Dim typRun As cls_DeliveryRun = clsDeliveryRun.GetDeliveryRun(Insert("INSERT INTO [DeliveryRun] ([DepotID], [Code], [Description]) VALUES (1, 'R1', 'Run one')"), gtypConnection)
        typRun.Code = "R1-DE"
        typRun.Description = "Tour eins"
        typRun.SubcontractorID = 7
        typRun.BusinessDaysInAdvance = 2
        ' The language handler is shared by all code in the process, so the switch affects
        ' everything until reset.
        gchlHandler.Language.CurrentLanguageID = 2
        Try
            Assert.True(clsDeliveryRun.UpdateDeliveryRun(typRun, gtypConnection), gchlHandler.GetMessageHistory())
        Finally
            ' Restored in Finally so a failed update cannot leave later tests working in language
            ' 2.
            gchlHandler.Language.CurrentLanguageID = gchlHandler.Language.DefaultLanguageID
        End Try
        ' The base row keeps its own code and text but takes the carrier and days in advance.
        Assert.Equal({"R1|Run one|7|2"}, ReadLines("SELECT [Code], [Description], [SubcontractorID], [BusinessDaysInAdvance] FROM [DeliveryRun]"))
        ' The edited code and text go to the language table under language 2.
        Assert.Equal({"R1-DE|Tour eins|2"}, ReadLines("SELECT [Code], [Description], [LanguageID] FROM [DeliveryRun_ML]"))
    End Sub

    <Fact>
    Public Sub TelephoneCombo_ListsAndDefaultsToTheTelephoneOnly_AndAFaxCombo_ToTheFaxOnly()
        StartOnNewDatabase("TransportTelephoneTest")
        ' A default telephone and a default fax, as the telephone grid allows one of each.
        Dim lTelephoneTypeID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('TELEPHONE_TYPE', 'PH', 'Telephone', 0)")
        ' FlagField1 1 marks this type as a fax.
        Dim lFaxTypeID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('TELEPHONE_TYPE', 'FAX', 'Fax', 1)")
        Dim typNumbers() As cls_Telephone = {New cls_Telephone With {.TelephoneTypeID = lTelephoneTypeID, .TelephoneNo = "02 9000 0001", .IsDefault = YesNoType.Yes},
                                             New cls_Telephone With {.TelephoneTypeID = lFaxTypeID, .TelephoneNo = "02 9000 0002", .IsDefault = YesNoType.Yes}}
        ' Runs the same numbers once for a telephone combo and once for a fax combo.
        For Each bIsTelephone As Boolean In {True, False}
            Dim cmbNumbers As New AdvancedTextBox.StdComboBox
            Assert.True(clsTelephone.PopulateTelephoneToComboBox(typNumbers, cmbNumbers, gtypConnection, bIsTelephone))
            Dim sNumber As String = If(bIsTelephone, "02 9000 0001", "02 9000 0002")
            ' Joins the shown text and all items into one string, so a failure shows both. Each
            ' combo must list and show only its own number.
            Assert.Equal(sNumber & " shown of " & sNumber, cmbNumbers.Text & " shown of " & String.Join(", ", cmbNumbers.Items.Cast(Of String)))
        Next
    End Sub

    <Fact>
    Public Sub BookingReference_IsFoundOnceSaved()
        StartOnNewDatabase("TransportBookingTest")
        SetUpCustomerAndCarrier()
        Dim typConsignment As cls_TMS_Consignment = BookTwoLines()

        ' The connection is cast to clsConnectionVars because this class's methods take that type.
        Assert.True(clsTMS_ConsignmentBookingReference.InsertTMS_ConsignmentBookingReference(New cls_TMS_ConsignmentBookingReference With {.ConsignmentID = typConsignment.ID, .BookingReference = "BK-1001", .LastUpdated = Now}, CType(gtypConnection, clsConnectionVars)))

        Assert.True(clsTMS_ConsignmentBookingReference.IsExist_TMS_ConsignmentBookingReference("BK-1001", CType(gtypConnection, clsConnectionVars)))
        ' A reference that was never saved is not found.
        Assert.False(clsTMS_ConsignmentBookingReference.IsExist_TMS_ConsignmentBookingReference("BK-1002", CType(gtypConnection, clsConnectionVars)))
    End Sub

    <Fact>
    Public Sub TypedReference_IsKept_WhenTheNumberIsTheDefaultReference()
        StartOnNewDatabase("TransportReferenceTest")
        SetUpCustomerAndCarrier()
        ' _DefaultReference marks the typed reference as the default one. The check below expects
        ' it to survive the save.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = Today, .PickupDate = Today, .DeliveryDate = Today.AddDays(1), .DebtorID = 1, .SenderName = "Sender", .ReceiverName = "Receiver",
                                                            .SenderAddress = New cls_Address With {.Address = "1 George St", .Suburb = "Sydney", .Postcode = "2000"},
                                                            .ReceiverAddress = New cls_Address With {.Address = "1 Collins St", .Suburb = "Melbourne", .Postcode = "3000"},
                                                            .SenderAreaID = 1, .ReceiverAreaID = 2, .EnteredByID = gchlHandler.UserID, .DateEntered = Now, .LastUserID = gchlHandler.UserID, .LastUpdated = Now,
                                                            .Consignment_Reference = "PO-77", ._DefaultReference = True,
                                                            .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.LineNumber = "1", .Description = "Cartons", .Items = 3, .Weight = 40}}}
        clsConsignment.PopulateAreaDepots(typConsignment, gtypConnection, False)
        Assert.True(clsConsignment.InsertConsignment(typConsignment, gtypConnection))

        ' The saved consignment and the booking in hand both keep the reference the user typed.
        Assert.Equal({"PO-77", "PO-77"}, {typConsignment.Consignment_Reference, clsConsignment.GetConsignment(typConsignment.ID, gtypConnection, False, True).Consignment_Reference})
    End Sub

    <Fact>
    Public Sub ProofOfPickup_IsRecorded_AndOneWithoutItsReasonNoteIsRefused()
        StartOnNewDatabase("TransportPOPTest")
        SetUpCustomerAndCarrier()
        Dim typConsignment As cls_TMS_Consignment = BookTwoLines()

        ' A full proof of pickup with a reason note is written.
        Assert.True(clsTMSPOP.InsertTMS_POP(New cls_TMSPOP With {.ConsignmentID = typConsignment.ID, .ReasonNote = "Picked up at the dock", .DateTime = Now, .DateArrived = Now}, gtypConnection))
        ' The note is read back by consignment ID.
        Assert.Equal("Picked up at the dock", Scalar("SELECT [ReasonNote] FROM [TMS_POP] WHERE [ConsignmentID] = @ID", New Hashtable From {{"@ID", typConsignment.ID}}))

        ' The class's own check refuses an empty reason note: nothing is written and the save fails.
        Assert.False(clsTMSPOP.InsertTMS_POP(New cls_TMSPOP With {.ConsignmentID = typConsignment.ID, .DateTime = Now}, gtypConnection))
        ' The refusal is reported as a message containing this text.
        Assert.Contains("[ReasonNote] cannot be empty.", gchlHandler.GetMessageHistory())
        ' Still one row, so the refused record wrote nothing.
        Assert.Equal(1, gtypConnection.dbcConnector.GetDataSet("SELECT * FROM [TMS_POP]").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub ManualTripPlan_IsSavedAndUpdated_UnderACommaDecimalCulture_KeepingItsFractionalKm()
        StartOnNewDatabase("TransportTripPlanTest")
        ' Numbering setup for manual trip plans: the table, number column and prefix are in the
        ' text fields. The plan's save needs it.
        Insert("INSERT INTO [Param] ([Param], [Code], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'MANUAL_TRIP_PLAN', 4, 1, 'TMS_ManualTripPlan', 'TripPlanNo', 'TP')")
        ' The thread culture is kept so it can be put back in Finally.
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, so any number turned into SQL text by culture would
        ' lose or mangle the fraction.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' The -1 line ID marks a line not yet saved.
            Dim typPlan As New cls_TMS_ManualTripPlan With {.TotalKm = 12.5D, .EstimatedDrivingTime = 0.75D, .DateCreated = Now,
                                                            ._PlanLines = New List(Of cls_TMS_ManualTripPlanLine) From {New cls_TMS_ManualTripPlanLine With {.ID = -1, .LocationStart = "Depot", .LocationEnd = "Dock", .Km = 12.5D, .TravelTime = 0.75D}}}
            Assert.True(clsManualTripPlan.SaveTMS_ManualTripPlan(typPlan, gtypConnection), gchlHandler.GetMessageHistory())
            ' The trip screen's later change of the line's distance, saved over the stored plan.
            typPlan = clsManualTripPlan.GetTMS_ManualTripPlan(CLng(Scalar("SELECT [ID] FROM [TMS_ManualTripPlan]")), gtypConnection)
            ' 7.25 keeps a fraction that a comma culture would break if it were written as text.
            typPlan._PlanLines(0).Km = 7.25D
            Assert.True(clsManualTripPlan.SaveTMS_ManualTripPlan(typPlan, gtypConnection), gchlHandler.GetMessageHistory())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' ReadLines gives numbers as decimals, so 12.5 and 0.75 read back unchanged show the
        ' fractions were stored.
        Assert.Equal({"12.5|0.75"}, ReadLines("SELECT [TotalKm], [EstimatedDrivingTime] FROM [TMS_ManualTripPlan]"))
        ' One line only, so the second save updated it in place, with 7.25 kept.
        Assert.Equal({"7.25|0.75"}, ReadLines("SELECT [Km], [TravelTime] FROM [TMS_ManualTripPlanLine]"))
    End Sub

    <Fact>
    Public Sub WebUser_UpdatedWithAnEmailAConsignmentFieldAndADebtorRemoved_KeepsThatAll()
        StartOnNewDatabase("TransportWebUserTest")
        ' The first web user, ID 1, with three debtors, the first its default.
        Dim lWebUserID As Long = Insert("INSERT INTO [WebUser] ([UserName], [DisplayName]) VALUES ('web', 'Web')")
        ' The later ReferenceID and WebUserID checks expect 1, so this must be the first web user.
        Assert.Equal(1L, lWebUserID)
        ' Debtor IDs 11 to 13 are stored here without debtor rows being inserted.
        Insert("INSERT INTO [WebUserDebtor] ([WebUserID], [DebtorID], [IsDefault]) VALUES (1, 11, 1), (1, 12, 0), (1, 13, 0)")
        Dim typWebUser As cls_WebUser = clsWebUser.GetWebUser(lWebUserID, gtypConnection)
        typWebUser.Email = {New cls_Email With {.EmailAddress = "web@example.com"}}
        ' Adds consignment field 3 to the user's list before the update.
        typWebUser.WebConsignmentField.Add(New cls_WebConsignmentField With {.ConsignmentFieldID = 3})
        ' The debtor grid after the user removed debtor 13's row.
        Dim grdDebtors As New LANTAVIAGrid.XtraDBGrid With {.DataSource = gtypConnection.dbcConnector.GetDataSet("SELECT [ID], [WebUserID], [DebtorID], [IsDefault], '' AS [DebtorNo] FROM [WebUserDebtor] WHERE [DebtorID] <> 13").Tables(0)}
        ' Fills the user's debtor list from the grid, so the update sees only 11 and 12.
        Assert.True(New clsWebUserDebtor().Populate_WebUserDebtor(grdDebtors, typWebUser.WebUserDebtors, gtypConnection), gchlHandler.GetMessageHistory())
        ' The update must save the e-mail, the field and the debtor list together.
        Assert.True(clsWebUser.UpdateWebUser(typWebUser, gtypConnection), gchlHandler.GetMessageHistory())
        ' The e-mail is stored against the web user ID as its ReferenceID.
        Assert.Equal({"web@example.com|1"}, ReadLines("SELECT [EmailAddress], [ReferenceID] FROM [Email]"))
        Assert.Equal({"1|3"}, ReadLines("SELECT [WebUserID], [ConsignmentFieldID] FROM [WebConsignmentField]"))
        ' Debtor 13's row has been deleted and the other two kept.
        Assert.Equal({"11", "12"}, ReadLines("SELECT [DebtorID] FROM [WebUserDebtor] ORDER BY [DebtorID]"))
    End Sub
End Class
