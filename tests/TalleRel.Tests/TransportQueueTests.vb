' Drives the server's background queues end to end on the server tests' shared database. Each test
' books its data through the client's own classes and leaves a row in one queue table, the way a
' handheld or screen would. It turns on that queue's client preference, starts the server tasks
' with clsServer.ProcessTalleRelTasks, and polls with ServerTests.WaitFor until the queue table
' empties before checking the rows the work left. The constructor starts the client for every test
' but seeds depots, areas, a debtor and a vehicle type only once, guarded by a shared flag.
' BookOntoManifest is the common path: it books a consignment, plans it at the Melbourne depot,
' splits it into items and puts them on a new manifest with a van. LineStatuses and ManifestStatus
' map the stored status IDs back to enum values through the Param table.
Imports System.IO
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports DBStructure
Imports TalleRel
Imports Xunit

''' <summary>
''' The server's transport queues as ProcessTalleRelTasks starts them behind the licence
''' check, on the server tests' database: each queue, turned on by its client preference, takes a
''' row a handheld or a screen left in it and does its work. The consignments and manifests they
''' work on are booked through the client's start on the same settings file.
''' </summary>
Public Class TransportQueueTests

    ''' <summary>
    ''' Shared, so it outlives each test's instance; xUnit builds a new instance per test, and the
    ''' seed inserts below run only while this is still False.
    ''' </summary>
    Private Shared _bBooked As Boolean = False
    ''' <summary>
    ''' Identity of the seeded debtor, set by the first constructor run and read by every later
    ''' instance through BookOntoManifest and the pricing test; it holds only because the database
    ''' keeps the seed between tests.
    ''' </summary>
    Private Shared _lDebtorID As Long

    ''' <summary>
    ''' Starts the client for each test, so Connection is ready before the seed and the helpers use
    ''' it.
    ''' </summary>
    Public Sub New()
        ServerTests.StartClient(False)
        Client.Mod_Start.gchlHandler.GetMessageHistory()
        If Not _bBooked Then
            ' A user's set-up: two depots with their areas and a customer.
            With Connection.dbcConnector
                ' Each depot's code doubles as its name and as its area's code, so AreaID("QSYD")
                ' and DepotID("QSYD") both find the rows made here.
                For Each sDepot As String In {"QSYD", "QMEL"}
                    Assert.True(.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sDepot}}))
                    ' .Identity is still the depot row's here, because the area insert comes
                    ' straight after its depot's insert; putting any other insert between the two
                    ' would attach the area to the wrong depot.
                    Assert.True(.ExecSQL("INSERT INTO [PickupDeliveryArea] ([Code], [Description], [DepotID]) VALUES (@Code, @Code, @DepotID)", New Hashtable From {{"@Code", sDepot}, {"@DepotID", .Identity}}))
                Next
                Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('QCUST', 'Queue customer')"))
                ' Read straight after the debtor insert, before the vehicle type insert replaces
                ' the identity.
                _lDebtorID = .Identity
                Assert.True(.ExecSQL("INSERT INTO [TMS_VehicleType] ([Code], [Description]) VALUES ('VAN', 'Van')"))
            End With
            ' Set only after every insert has passed; a failing Assert throws first, which leaves
            ' the flag False, so the next test tries the seed again.
            _bBooked = True
        End If
    End Sub

    ''' <summary>
    ''' The client's global connection, set up by StartClient; every helper and test here goes
    ''' through it, so they share one connection and its transaction state.
    ''' </summary>
    Private Shared ReadOnly Property Connection As LANTAVIA.Interfaces.IConnectionVars
        Get
            Return Client.Mod_Start.gtypConnection
        End Get
    End Property

    ''' <summary>
    ''' Takes the first row for the code; Rows(0) throws when the code was never seeded, so it only
    ''' works after the constructor has run.
    ''' </summary>
    Private Shared Function AreaID(ByVal sCode As String) As Long
        Return CLng(Connection.dbcConnector.GetDataSet("SELECT [ID] FROM [PickupDeliveryArea] WHERE [Code] = @Code", "Table", New Hashtable From {{"@Code", sCode}}).Tables(0).Rows(0)(0))
    End Function

    ''' <summary>
    ''' Same lookup as AreaID on the depot table, with the same need for the seed to exist.
    ''' </summary>
    Private Shared Function DepotID(ByVal sCode As String) As Long
        Return CLng(Connection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_Depot] WHERE [Code] = @Code", "Table", New Hashtable From {{"@Code", sCode}}).Tables(0).Rows(0)(0))
    End Function

    ''' <summary>
    ''' A consignment of one line of 2 cartons booked from Sydney to Melbourne, at the Melbourne depot
    ''' and split into its items, which go onto a new manifest of type eType from that depot.
    ''' </summary>
    Private Shared Function BookOntoManifest(ByVal eType As e_ManifestType, ByRef typManifest As cls_TMS_Manifest) As cls_TMS_Consignment
        ' Supplies DepotLocationID, the location reference type of the planning row below, and is
        ' passed again to SetConsignmentToManifest.
        Dim typTracking As New clsTrackingParams(Connection)
        ' One line of 2 items weighing 20. The split below turns the 2 items into two item lines,
        ' which is why later tests expect two manifest lines, and the pricing test prices the 20.
        ' The Arrived physical status becomes the POD test's previous status.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = Today, .PickupDate = Today, .DeliveryDate = Today, .DebtorID = _lDebtorID, .SenderName = "Sender", .ReceiverName = "Receiver",
                                                            .SenderAddress = New cls_Address With {.Address = "1 George St", .Suburb = "Sydney", .Postcode = "2000"},
                                                            .ReceiverAddress = New cls_Address With {.Address = "1 Collins St", .Suburb = "Melbourne", .Postcode = "3000"},
                                                            .SenderAreaID = AreaID("QSYD"), .ReceiverAreaID = AreaID("QMEL"), .PickupFlag = YesNoType.Yes, .DeliveryFlag = YesNoType.Yes,
                                                            .PhysicalStatusID = clsParamVar.GetID(Connection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Arrived),
                                                            .EnteredByID = 1, .DateEntered = Now, .LastUserID = 1, .LastUpdated = Now,
                                                            .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.LineNumber = "1", .Description = "Cartons", .Items = 2, .Weight = 20}}}
        ' Called before InsertConsignment, so whatever it fills in from the sender and receiver
        ' areas is in the row that gets inserted.
        clsConsignment.PopulateAreaDepots(typConsignment, Connection, False)
        Assert.True(clsConsignment.InsertConsignment(typConsignment, Connection))
        ' A planning row for the consignment at the QMEL depot, in actual and at depot.
        ' CNItemLineID 0 keeps it apart from the per-item rows the split adds, which the query
        ' below picks out with CNItemLineID > 0.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID], [InActualFlag], [LastMovementDate]) " &
                                                    "VALUES (@ID, 0, @DepotType, @Depot, @AtDepot, 1, @Date)",
                                                    New Hashtable From {{"@ID", typConsignment.ID}, {"@DepotType", typTracking.DepotLocationID}, {"@Depot", DepotID("QMEL")}, {"@Date", Now},
                                                                        {"@AtDepot", clsParamVar.GetID(Connection, "TRACKING_STATUS", e_TrackingStatus.eAtDepot)}}))
        ' Needs the planning row above; it produces the item-level planning rows that go onto the
        ' manifest.
        Assert.True(clsConsignmentPlanning.SplitConsignment(typConsignment.ID, False, Connection))
        ' From and to the same depot, QMEL, in the NEW_MANIFEST status, spanning today to
        ' tomorrow.
        typManifest = New cls_TMS_Manifest With {.FromDepotID = DepotID("QMEL"), ._FromDepotCode = "QMEL", .ToDepotID = DepotID("QMEL"), .DateEntered = Today, .EstStartDateTime = Today, .EstFinishDateTime = Today.AddDays(1), .VehicleTypeID = 1,
                                                 .StatusID = clsParamVar.GetID(Connection, "MANIFEST_STATUS", e_ManifestStatus.NEW_MANIFEST)}
        Assert.True(clsTMS_Manifest.InsertTMS_Manifest(typManifest, Connection))
        ' Its van, available.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [FleetStatusID]) VALUES ('VAN' || @ID, @Available)", New Hashtable From {{"@ID", typManifest.ID}, {"@Available", clsParamVar.GetID(Connection, "VEHICLE_STATUS", eFleetStatus.Available)}}))
        ' .Identity is the fleet row's, read before any other insert can change it.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [TMS_ManifestFleet] ([FleetID], [ManifestID]) VALUES (@Fleet, @ID)", New Hashtable From {{"@ID", typManifest.ID}, {"@Fleet", Connection.dbcConnector.Identity}}))
        ' Only the item rows still in actual, in ID order; with 2 items this is two IDs.
        Dim lstPlanningIDs As List(Of Long) = Connection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ConsignmentPlanning] WHERE [ConsignmentID] = @ID AND [InActualFlag] = 1 AND [CNItemLineID] > 0 ORDER BY [ID]", "Table",
                                                                                 New Hashtable From {{"@ID", typConsignment.ID}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ID"))).ToList
        ' Puts both item rows onto the manifest as eType, using the same tracking parameters as
        ' the planning row.
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lstPlanningIDs, typManifest.ID, 0, eType, typTracking, Connection))
        ' Read back from the database rather than returned as built, so callers get what the
        ' insert and split stored, including the item lines and barcodes that QueuePOD and the
        ' event photo test walk.
        Return clsConsignment.GetConsignment(typConsignment.ID, Connection, False, True)
    End Function

    ''' <summary>Turns the queue's client preference on (Yes), once: a preference is one row.</summary>
    Private Shared Sub TurnOn(ByVal sPreference As String)
        ' INSERT ... SELECT ... WHERE NOT EXISTS makes a repeated call insert nothing, and the
        ' call still passes. Because the row persists, a queue turned on by one test stays on for
        ' every later test on the same database.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) SELECT 0, @Name, @Yes WHERE NOT EXISTS (SELECT * FROM [ClientPreferences] WHERE [FieldName] = @Name)",
                                                    New Hashtable From {{"@Name", sPreference}, {"@Yes", clsYesNoVar.Yes(Connection)}}))
    End Sub

    ''' <summary>The enum values of the manifest's line statuses.</summary>
    Private Shared Function LineStatuses(ByVal lManifestID As Long) As Integer()
        ' Param's NumField1 holds a status's enum value, so a line whose LineStatusID is the
        ' Delivered Param row yields CInt(e_TrackingStatus.Delivered). There is no ORDER BY;
        ' callers either check every element alike or compare arrays whose values are all equal.
        Return Connection.dbcConnector.GetDataSet("SELECT [Param].[NumField1] FROM [TMS_ManifestLine] INNER JOIN [Param] ON [Param].[ID] = [TMS_ManifestLine].[LineStatusID] WHERE [ManifestID] = @ID",
                                                  "Table", New Hashtable From {{"@ID", lManifestID}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray
    End Function

    ''' <summary>
    ''' Reads the manifest and maps its StatusID back to the e_ManifestStatus value with GetEnum, so
    ''' callers compare against the enum directly.
    ''' </summary>
    Private Shared Function ManifestStatus(ByVal lManifestID As Long) As Integer
        Return clsParamVar.GetEnum(Connection, "MANIFEST_STATUS", clsTMS_Manifest.GetTMS_Manifest(lManifestID, Connection).StatusID)
    End Function

    ''' <summary>
    ''' Books a delivery, points the server's POD image setting at a folder under the test's base
    ''' directory, and starts the service as its manager does. It saves a POD carrying a signature
    ''' bitmap, then checks the image file, the consignment's new status and the stored file name.
    ''' </summary>
    <Fact>
    Public Sub POD_WithAnImage_IsPostedToTheServersWebHost_AndTheConsignmentPODed()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Delivery, typManifest)
        ' Where the server keeps POD images (a setting of the server's machine).
        Dim sFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PODImages")
        ' The Param row POD_IMAGE_LOCATION is where the saved image is expected to land: sFolder,
        ' below.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('POD_IMAGE_LOCATION', 'DEFAULT', 'POD images', @Folder)",
                                                    New Hashtable From {{"@Folder", sFolder}}))
        Dim svcServer As New ServerTests.ServiceUnderTest
        ' Started before the POD is saved; the Finally stops it even if an assertion fails, so
        ' later tests never find it still running.
        svcServer.StartAsServiceManagerDoes()
        Try
            ' A 4 by 2 bitmap with one black pixel at (1, 1); the read back below checks that
            ' pixel, so the image must come through the save unchanged.
            Dim imgSignature As New Drawing.Bitmap(4, 2)
            imgSignature.SetPixel(1, 1, Drawing.Color.Black)
            ' PrevPhysicalStatusID is the Arrived status the booking gave the consignment; the
            ' read back below must carry the new PhysicalStatusID.
            Dim typPOD As New cls_POD With {.ConsignmentID = typConsignment.ID, .ConsignmentNo = typConsignment.Consignment_Number, .ActualDeliveryDate = Today, .ActualDeliveryTime = Now,
                                            .PhysicalStatusID = clsParamVar.GetID(Connection, "CONSIGN_OPER_STATUS", 6), .PrevPhysicalStatusID = typConsignment.PhysicalStatusID,
                                            .PODImage = imgSignature, .PODImageFilename = "signature.png"}

            ' The client's message history is the assertion's message, so a failed save shows what
            ' the client logged.
            Assert.True(clsPOD.SavePOD(typPOD, "", True, Connection), Client.Mod_Start.gchlHandler.GetMessageHistory())

            ' The expected name is POD_, the consignment number, then _1.png, so consignment
            ' number Q100 would give POD_Q100_1.png in sFolder.
            Dim sFile As String = Path.Combine(sFolder, "POD_" & typConsignment.Consignment_Number & "_1.png")
            Assert.True(File.Exists(sFile))
            ' Compared as ARGB values, since Color structures built in different ways do not
            ' compare equal even when their colour matches.
            Assert.Equal(New Drawing.Bitmap(sFile).GetPixel(1, 1).ToArgb, Drawing.Color.Black.ToArgb)
            Dim typRead As cls_TMS_Consignment = clsConsignment.GetConsignment(typConsignment.ID, Connection, False, False)
            Assert.Equal(typPOD.PhysicalStatusID, typRead.PhysicalStatusID)
            ' The consignment row must hold the same file name the image was written under.
            Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [TMS_Consignment] WHERE [ID] = @ID AND [PODImageFilename] = @File",
                                                 New Hashtable From {{"@ID", typConsignment.ID}, {"@File", "POD_" & typConsignment.Consignment_Number & "_1.png"}}))
        Finally
            svcServer.StopAsServiceManagerDoes()
        End Try
    End Sub

    <Fact>
    Public Sub ServerQueue_RepricesAConsignmentQueuedForRepricing()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Delivery, typManifest)
        ' The customer's price card on the seed's general freight code: 1.50 a kilogram.
        With Connection.dbcConnector
            ' A price header for the GENERAL pricing code, tied to the seeded debtor through
            ' PricingTableID_1.
            Assert.True(.ExecSQL("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableID_1]) SELECT [ID], @Debtor FROM [Param] WHERE [Param] = 'PRICING_CODE' AND [Code] = 'GENERAL'", New Hashtable From {{"@Debtor", _lDebtorID}}))
            ' .Identity is the header's, read straight after its insert; the effective date lies
            ' in the past, so the price applies today.
            Assert.True(.ExecSQL("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate]) VALUES (@Header, '2020-01-01')", New Hashtable From {{"@Header", .Identity}}))
            ' One break covering 0 to 2147483647, the largest Int32, at 1.5 a unit. The
            ' consignment weighs 20, so 20 × 1.5 = 30, the SubTotal waited for below.
            Assert.True(.ExecSQL("INSERT INTO [PricingQuantityBreak] ([PricingEffectiveDateID], [QtyFrom], [QtyTo], [ValuePerUnit]) VALUES (@Date, 0, 2147483647, 1.5)", New Hashtable From {{"@Date", .Identity}}))
        End With
        ' QueueForReprice takes the concrete clsConnectionVars, hence the CType; it must leave
        ' exactly one Consignment row with the Create action in ServerQueue.
        Assert.True(clsConsignment.QueueForReprice(typConsignment.ID, CType(Connection, clsConnectionVars)))
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [ServerQueue] WHERE [ReferenceTypeEnum] = @Type AND [ActionEnum] = @Action",
                                             New Hashtable From {{"@Type", CInt(eServerQueueReferenceType.Consignment)}, {"@Action", CInt(eServerQueueAction.Create)}}))

        ' Returns once the tasks have started; the work runs in the background, which is why the
        ' checks after it poll with WaitFor.
        Assert.True(New clsServer().ProcessTalleRelTasks())

        ' The queue must empty first; the price is then polled for too, not read once.
        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [ServerQueue]") = 0))
        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [TMS_Consignment] WHERE [ID] = @ID AND [SubTotal] = 30", New Hashtable From {{"@ID", typConsignment.ID}}) = 1))
    End Sub

    <Fact>
    Public Sub SimplePickupsQueue_MarksAPickedUpConsignmentsLinesPickedUp()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Pickup, typManifest)
        ' The pickup run is under way: its lines are active (as putting the manifest in transit sets them).
        Assert.True(clsTMS_Manifest.SetManifestLinesTrackingStatusTo(typManifest.ID, e_TrackingStatus.Active, e_TrackingStatus.Ready, e_ManifestType.Pickup, Connection))
        ' Pickedup 1 marks the consignment collected; the next test sets NotPickedUp instead.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_Pickups] ([ConsignmentID], [ManifestID], [Pickedup]) VALUES (@ID, @Manifest, 1)", New Hashtable From {{"@ID", typConsignment.ID}, {"@Manifest", typManifest.ID}}))
        TurnOn("PROCESS_SIMPLE_PICKUPS")

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [PDA_Pickups]") = 0))
        Dim lPickedUpID As Long = clsParamVar.GetID(Connection, "TRACKING_STATUS", e_TrackingStatus.PickedUp)
        ' Two lines, one for each item the split made from the 2-carton line, must now be
        ' PickedUp.
        Assert.Equal(2, ServerTests.RowCount("SELECT * FROM [TMS_ManifestLine] WHERE [ManifestID] = @Manifest AND [LineStatusID] = @Status", New Hashtable From {{"@Manifest", typManifest.ID}, {"@Status", lPickedUpID}}))
    End Sub

    <Fact>
    Public Sub SimplePickupsQueue_CancelsAConsignmentTheDriverDidNotPickUp()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Pickup, typManifest)
        ' The pickup run is under way to the Sydney depot (not a local run, which the queue completes once its lines are done).
        Assert.True(Connection.dbcConnector.ExecSQL("UPDATE [TMS_Manifest] SET [ToDepotID] = @Depot WHERE [ID] = @ID", New Hashtable From {{"@Depot", DepotID("QSYD")}, {"@ID", typManifest.ID}}))
        Assert.True(clsTMS_Manifest.SetManifestLinesTrackingStatusTo(typManifest.ID, e_TrackingStatus.Active, e_TrackingStatus.Ready, e_ManifestType.Pickup, Connection))
        ' NotPickedUp 1 instead of Pickedup, on the same kind of active run.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_Pickups] ([ConsignmentID], [ManifestID], [NotPickedUp]) VALUES (@ID, @Manifest, 1)", New Hashtable From {{"@ID", typConsignment.ID}, {"@Manifest", typManifest.ID}}))
        TurnOn("PROCESS_SIMPLE_PICKUPS")

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [PDA_Pickups]") = 0))
        ' The consignment's physical status, mapped back through CONSIGN_OPER_STATUS, must be
        ' Cancelled.
        Assert.Equal(CInt(eConsignOperStatus.Cancelled), clsParamVar.GetEnum(Connection, "CONSIGN_OPER_STATUS", clsConsignment.GetConsignment(typConsignment.ID, Connection, False, False).PhysicalStatusID))
    End Sub

    <Fact>
    Public Sub RejectPickupsQueue_TakesARejectedPickupOffItsManifest()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Pickup, typManifest)
        ' The handheld left a proof of pickup whose items the driver rejected, with a reject reason.
        Assert.True(clsTMS_Manifest.SetManifestLinesTrackingStatusTo(typManifest.ID, e_TrackingStatus.Pickup, e_TrackingStatus.Ready, e_ManifestType.Pickup, Connection))
        ' The reject reason Param row; its identity is kept before the POP insert changes it.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PDA_REJECT_PICKUP_REASON', 'REFUSED', 'Refused by the driver')"))
        Dim lReasonID As Long = Connection.dbcConnector.Identity
        Dim typPOP As New cls_TMSPOP With {.ConsignmentID = typConsignment.ID, .ManifestID = typManifest.ID, .ReasonNote = "Not ready", .DateTime = Now}
        ' The proof of pickup header for the consignment on this manifest.
        Assert.True(clsTMSPOP.InsertTMS_POP(typPOP, Connection))
        ' One reject row per manifest line, each with the reason, linked to the newest POP by
        ' MAX(ID): the one just inserted, as long as no other POP is written in between.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [TMS_POP_CNItemLine] ([ManifestLineID], [CNItemLineID], [POPID], [ReasonID]) SELECT [ID], [CNItemLineID], @POP, @Reason FROM [TMS_ManifestLine] WHERE [ManifestID] = @Manifest",
                                                    New Hashtable From {{"@POP", Connection.dbcConnector.GetDataSet("SELECT MAX([ID]) FROM [TMS_POP]").Tables(0).Rows(0)(0)}, {"@Reason", lReasonID}, {"@Manifest", typManifest.ID}}))
        TurnOn("PROCESS_REJECT_PICKUPS")

        Assert.True(New clsServer().ProcessTalleRelTasks())

        ' The queue has done its work once the manifest has no lines left.
        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [TMS_ManifestLine] WHERE [ManifestID] = @Manifest", New Hashtable From {{"@Manifest", typManifest.ID}}) = 0))
    End Sub
    <Fact>
    Public Sub ManifestQueue_PutsAManifestInTransit_AsItsDriversHandheldQueuedIt()
        Dim typManifest As cls_TMS_Manifest = Nothing
        ' A line haul manifest; only the manifest matters here, so the consignment is not kept.
        BookOntoManifest(e_ManifestType.Line_Haul, typManifest)
        ' The row asks for MakeInTransit, and WhenQueued is set a minute back, so it is already
        ' older than the moment the tasks start.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_ManifestQueue] ([ManifestID], [UpdateType], [UserID], [WhenQueued]) VALUES (@ID, @Type, 1, @When)",
                                                    New Hashtable From {{"@ID", typManifest.ID}, {"@Type", CInt(e_ManifestQueueAction.MakeInTransit)}, {"@When", Now.AddMinutes(-1)}}))

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [PDA_ManifestQueue]") = 0))
        Assert.Equal(CInt(e_ManifestStatus.InTransit), ManifestStatus(typManifest.ID))
        ' Assert.All also passes on an empty array; it checks something here because the booking
        ' put two lines on the manifest.
        Assert.All(LineStatuses(typManifest.ID), Sub(iStatus) Assert.Equal(CInt(e_TrackingStatus.Active), iStatus))
    End Sub

    ''' <summary>A handheld's proof of delivery of the consignment's items on the manifest lManifestID (0 for none), signed by J Smith; the queue turned on.</summary>
    Private Shared Sub QueuePOD(ByVal sPDAUID As String, ByVal typConsignment As cls_TMS_Consignment, ByVal lManifestID As Long, ByVal bytSignature As Byte())
        ' One header row per PDAUID; a Nothing signature is stored as DBNull through If, so the
        ' POD's SignatureImage can be checked for NULL.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_UpdateQueue] ([PDAUID], [UserID], [DateSigned], [ReceivedBy], [SignatureImage]) VALUES (@PDAUID, 1, @Now, 'J Smith', @Signature)",
                                                    New Hashtable From {{"@PDAUID", sPDAUID}, {"@Now", Now}, {"@Signature", If(bytSignature, CObj(DBNull.Value))}}))
        ' Single throws if the consignment has more than one line; each item line becomes one
        ' queued scan with its barcode, under the same PDAUID as the header.
        For Each typItem As cls_TMS_CNItemLine In typConsignment.ConsignmentLines.Single.CNItemLines
            Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_UpdateQueueItems] ([PDAUID], [Barcode], [ManifestID], [ConsignmentID], [CNItemLineID]) VALUES (@PDAUID, @Barcode, @Manifest, @ID, @Item)",
                                                        New Hashtable From {{"@PDAUID", sPDAUID}, {"@Barcode", typItem.Barcode}, {"@Manifest", lManifestID}, {"@ID", typConsignment.ID}, {"@Item", typItem.ID}}))
        Next
        ' Turned on after the rows are in, so the queue sees a complete POD when the tasks start.
        TurnOn("PROCESS_PDA_DELIVERIES")
    End Sub

    <Fact>
    Public Sub PDADeliveriesQueue_RecordsTheSignedPODOfARunsheetsItems_AndCompletesTheRunsheet()
        Dim typRunsheet As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Delivery, typRunsheet)
        ' The run is under way: its lines are active (as putting it in transit sets them).
        Assert.True(clsTMS_Manifest.SetManifestLinesTrackingStatusTo(typRunsheet.ID, e_TrackingStatus.Active, e_TrackingStatus.Ready, e_ManifestType.Delivery, Connection))
        ' The runsheet completes itself once every line is delivered (a manifest default).
        With Connection.dbcConnector
            ' A preference group named MANIFEST; its identity becomes the new preference's
            ' GroupNameID.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'MANIFEST', 'Manifests')"))
            Assert.True(.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@Group, 'AUTO_COMPLETE_MANIFEST', @Yes)", New Hashtable From {{"@Group", .Identity}, {"@Yes", clsYesNoVar.Yes(Connection)}}))
        End With
        ' Both resets come after the inserts, so the classes they reset see the new group and its
        ' AUTO_COMPLETE_MANIFEST default.
        clsParamVar.Reset(Connection, "CLIENT_PREFERENCES_GROUPNAME")
        clsDefaultValueVar.ResetGroup(Connection, "MANIFEST")
        ' The driver's handheld signed for both items.
        Dim stmSignature As New MemoryStream
        ' A blank 4 by 2 PNG; the check below only needs the signature not to be NULL.
        Call New Drawing.Bitmap(4, 2).Save(stmSignature, Drawing.Imaging.ImageFormat.Png)
        QueuePOD("PDA1-1", typConsignment, typRunsheet.ID, stmSignature.ToArray)

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [PDA_UpdateQueue]") = 0))
        ' The runsheet's completion is polled for on its own, after the queue table empties.
        Assert.True(ServerTests.WaitFor(Function() ManifestStatus(typRunsheet.ID) = e_ManifestStatus.Completed))
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [TMS_POD] WHERE [ReceivedBy] = 'J Smith' AND [SignatureImage] IS NOT NULL AND [ConsignmentID] = @ID", New Hashtable From {{"@ID", typConsignment.ID}}))
        ' Completed for every line, and Delivered for the consignment, once both items are signed
        ' for.
        Assert.All(LineStatuses(typRunsheet.ID), Sub(iStatus) Assert.Equal(CInt(e_TrackingStatus.Completed), iStatus))
        Assert.Equal(CInt(eConsignOperStatus.Delivered), clsParamVar.GetEnum(Connection, "CONSIGN_OPER_STATUS", clsConsignment.GetConsignment(typConsignment.ID, Connection, False, False).PhysicalStatusID))
    End Sub

    <Fact>
    Public Sub PDADeliveriesQueue_DeliversAConsignmentSignedForOffAnyRun_ThroughItsProcedure()
        Dim typRunsheet As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Delivery, typRunsheet)
        ' Its pallet, to go on the POD (its row ID is not the consignment's).
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [TMS_ConsignmentPallet] ([ID], [ConsignmentID], [PalletCompanyID], [QtyIn], [PalletTransferNo], [IsOnPOD]) VALUES (@ID + 1000, @ID, 1, 2, 'T2', 1)",
                                                    New Hashtable From {{"@ID", typConsignment.ID}}))
        ' Manifest 0 for no run, and no signature.
        QueuePOD("PDA2-1", typConsignment, 0, Nothing)

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [PDA_UpdateQueue]") = 0))
        ' One POD for this handheld, with a NULL signature.
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [TMS_POD] WHERE [PDAUID] = 'PDA2-1' AND [SignatureImage] IS NULL AND [ConsignmentID] = @ID", New Hashtable From {{"@ID", typConsignment.ID}}))
        ' The pallet flagged IsOnPOD must now point at that POD.
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [TMS_ConsignmentPallet] WHERE [ConsignmentID] = @ID AND [PODID] = (SELECT [ID] FROM [TMS_POD] WHERE [PDAUID] = 'PDA2-1')", New Hashtable From {{"@ID", typConsignment.ID}}))
        ' Both lines delivered; since both values are equal, the order the query returns them in
        ' does not matter.
        Assert.Equal({CInt(e_TrackingStatus.Delivered), CInt(e_TrackingStatus.Delivered)}, LineStatuses(typRunsheet.ID))
        Assert.Equal(CInt(eConsignOperStatus.Delivered), clsParamVar.GetEnum(Connection, "CONSIGN_OPER_STATUS", clsConsignment.GetConsignment(typConsignment.ID, Connection, False, False).PhysicalStatusID))
    End Sub

    <Fact>
    Public Sub AdvancedPickupsQueue_MarksTheItemsOfAProofOfPickupPickedUp()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Pickup, typManifest)
        ' The run's lines go Ready to Active.
        Assert.True(clsTMS_Manifest.SetManifestLinesTrackingStatusTo(typManifest.ID, e_TrackingStatus.Active, e_TrackingStatus.Ready, e_ManifestType.Pickup, Connection))
        ' The driver's handheld recorded the pickup of both items.
        Assert.True(clsTMSPOP.InsertTMS_POP(New cls_TMSPOP With {.ConsignmentID = typConsignment.ID, .ManifestID = typManifest.ID, .ReasonNote = "Collected", .DateTime = Now}, Connection))
        ' One POP item row per manifest line, linked to the newest POP; unlike the reject test, no
        ' reason is given.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [TMS_POP_CNItemLine] ([ManifestLineID], [CNItemLineID], [POPID]) SELECT [ID], [CNItemLineID], (SELECT MAX([ID]) FROM [TMS_POP]) FROM [TMS_ManifestLine] WHERE [ManifestID] = @Manifest",
                                                    New Hashtable From {{"@Manifest", typManifest.ID}}))
        TurnOn("PROCESS_ADVANCED_PICKUPS")

        Assert.True(New clsServer().ProcessTalleRelTasks())

        ' Counts unprocessed POPs across the whole table, so POPs left by earlier tests must be
        ' processed too before this passes.
        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [TMS_POP] WHERE [ProcessedDatetime] IS NULL") = 0))
        ' Both lines PickedUp, in whatever order they come.
        Assert.Equal({CInt(e_TrackingStatus.PickedUp), CInt(e_TrackingStatus.PickedUp)}, LineStatuses(typManifest.ID))
    End Sub

    <Fact>
    Public Sub PalletsQueue_RecordsTheHandheldsPalletCountOfAConsignment()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Delivery, typManifest)
        ' The PDAUID joins 'PAL' and the consignment ID, so each run of this test queues under its
        ' own ID: 3 pallets in, 1 out, transfer T1.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_ConsignmentPalletQueue] ([PDAUID], [ConsignmentID], [PalletCompanyID], [QtyIn], [QtyOut], [PalletTransferNo]) VALUES ('PAL' || @ID, @ID, 1, 3, 1, 'T1')",
                                                    New Hashtable From {{"@ID", typConsignment.ID}}))
        ' The same preference that drives the PDA deliveries queue turns this queue on.
        TurnOn("PROCESS_PDA_DELIVERIES")

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [PDA_ConsignmentPalletQueue]") = 0))
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [TMS_ConsignmentPallet] WHERE [QtyIn] = 3 AND [QtyOut] = 1 AND [PalletTransferNo] = 'T1' AND [ConsignmentID] = @ID", New Hashtable From {{"@ID", typConsignment.ID}}))
    End Sub

    ''' <summary>The folder the server keeps photos of the directory type sType in (a setting of its machine), and a photo's bytes.</summary>
    Private Shared Function PhotoFolder(ByVal sType As String, ByRef bytPhoto As Byte()) As String
        ' A folder named after the directory type under the test's base directory.
        Dim sFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sType)
        ' Removes photos left by earlier runs anywhere under the base directory, so the later
        ' checks for CN_PHOTO_1.jpeg or EV_PHOTO_1.jpeg only find what this run wrote.
        For Each sFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*_PHOTO_1.jpeg", SearchOption.AllDirectories)
            File.Delete(sFile)
        Next
        ' The folder is set against the DIRECTORY_TYPE Param row whose code is sType, the type the
        ' queue looks its folder up by.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [DirectoryConfig] ([DirectoryTypeID], [DirectoryPath]) SELECT [ID], @Folder FROM [Param] WHERE [Param] = 'DIRECTORY_TYPE' AND [Code] = @Type",
                                                    New Hashtable From {{"@Folder", sFolder}, {"@Type", sType}}))
        Dim stmPhoto As New MemoryStream
        ' A blank 3 by 3 JPEG, handed back through bytPhoto.
        Call New Drawing.Bitmap(3, 3).Save(stmPhoto, Drawing.Imaging.ImageFormat.Jpeg)
        bytPhoto = stmPhoto.ToArray
        Return sFolder
    End Function

    <Fact>
    Public Sub ConsignmentPhotosQueue_FilesAHandheldsPhotoOfAConsignment()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Delivery, typManifest)
        Dim bytPhoto As Byte() = Nothing
        Dim sFolder As String = PhotoFolder("CONSIGNMENT_PHOTO", bytPhoto)
        ' The queued name has no extension; the filed row and file must end in CN_PHOTO_1.jpeg.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_ConsignmentPhotoQueue] ([PDAUID], [ConsignmentID], [FileName], [FileContent], [LastUserID]) VALUES ('PH1', @ID, 'CN_PHOTO_1', @Photo, 1)",
                                                    New Hashtable From {{"@ID", typConsignment.ID}, {"@Photo", bytPhoto}}))
        ' Turned on after the row is queued, so the first run of the tasks finds it.
        TurnOn("PROCESS_CONSIGNMENTPHOTOS_QUEUE")

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [PDA_ConsignmentPhotoQueue]") = 0))
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [TMS_ConsignmentPhotos] WHERE [PDAUID] = 'PH1' AND [FileName] LIKE '%CN_PHOTO_1.jpeg' AND [ConsignmentID] = @ID", New Hashtable From {{"@ID", typConsignment.ID}}))
        ' The image is written where the row says (GDI+ under Mono takes the code's backslash into the file's name).
        Assert.NotEmpty(Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*CN_PHOTO_1.jpeg", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub ConsignmentPhotosQueue_KeepsAPhotoItCannotRead_AndLeavesNoTransactionOpen()
        Dim bytPhoto As Byte() = Nothing
        ' Only its side effects are needed: old photos cleared and the folder configured; the
        ' photo bytes are not used.
        PhotoFolder("CONSIGNMENT_PHOTO", bytPhoto)
        ' Bytes 1, 2, 3 are not an image, and ConsignmentID 0 matches no consignment.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_ConsignmentPhotoQueue] ([PDAUID], [ConsignmentID], [FileName], [FileContent], [LastUserID]) VALUES ('PH2', 0, 'CN_PHOTO_2', @Bytes, 1)",
                                                    New Hashtable From {{"@Bytes", New Byte() {1, 2, 3}}}))

        ' The queue's run as the server's task starts it, here on the client's connection.
        Call New clsConsignmentPhotos().ProcessPDAConsignmentPhotoQueue(Connection)

        ' The row waits for the next run, and the connection is left with no transaction open.
        Assert.False(Connection.dbcConnector.IsInTransaction)
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [PDA_ConsignmentPhotoQueue] WHERE [PDAUID] = 'PH2'"))
        ' Removed by hand, since the row stays queued and every later run of the photo queue would
        ' take it up again.
        Assert.True(Connection.dbcConnector.ExecSQL("DELETE FROM [PDA_ConsignmentPhotoQueue] WHERE [PDAUID] = 'PH2'"))
    End Sub

    <Fact>
    Public Sub EventPhotosQueue_FilesAPhotoTakenWithAnItemsDeliveryScan()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Delivery, typManifest)
        ' The first item's barcode, which ties the scan log, the queued photo and the filed photo
        ' together.
        Dim sBarcode As String = typConsignment.ConsignmentLines.Single.CNItemLines(0).Barcode
        Dim bytPhoto As Byte() = Nothing
        Dim sFolder As String = PhotoFolder("EVENTSCANNING_PHOTO", bytPhoto)
        ' The handheld's delivery scan of the item, and the photo taken with it.
        Dim htbScan As New Hashtable From {{"@ID", typConsignment.ID}, {"@Manifest", typManifest.ID}, {"@Barcode", sBarcode}, {"@Photo", bytPhoto}, {"@Delivery", CInt(eBarcodeScanAction.Delivery)}}
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [BarcodeScanLog] ([Barcode], [ManifestID], [ConsignmentID], [ScanActionID]) SELECT @Barcode, @Manifest, @ID, [ID] FROM [Param] WHERE [Param] = 'BARCODE_SCAN_ACTION' AND [NumField1] = @Delivery", htbScan))
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_EventScanningPhotoQueue] ([PDAUID], [ConsignmentID], [ManifestID], [Barcode], [ScanActionID], [FileName], [FileContent], [LastUserID]) " &
                                                    "VALUES ('EV1', @ID, @Manifest, @Barcode, @Delivery, 'EV_PHOTO_1', @Photo, 1)", htbScan))
        TurnOn("PROCESS_EVENTPHOTOS_QUEUE")

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [PDA_EventScanningPhotoQueue]") = 0))
        ' The filed photo keeps the handheld's ID and the item's barcode.
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [EventScanningPhotos] WHERE [PDAUID] = 'EV1' AND [Barcode] = @Barcode AND [FileName] LIKE '%EV_PHOTO_1.jpeg'", New Hashtable From {{"@Barcode", sBarcode}}))
        ' The image is written where the row says (GDI+ under Mono takes the code's backslash into the file's name).
        Assert.NotEmpty(Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*EV_PHOTO_1.jpeg", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub RepicksQueue_MovesAnOrdersReservationOffABinShortOfStock_ToOneWithStockFree()
        ' Product 7 in two bins of warehouse 1: bin 1 holds 2 but has 5 reserved for the order, bin 2 holds 10 free.
        Dim lBin As Func(Of Integer, Integer, Integer, Long) = Function(iBin, iSOH, iReserved)
                                                                   Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty], [ReservedQty]) VALUES (1, 7, 1, @Bin, @SOH, @Reserved)",
                                                                                                               New Hashtable From {{"@Bin", iBin}, {"@SOH", iSOH}, {"@Reserved", iReserved}}))
                                                                   Return Connection.dbcConnector.Identity
                                                               End Function
        ' Bin 1 holds 2 but has 5 reserved, so it is 3 short.
        Dim lShortBinID As Long = lBin(1, 2, 5)
        Dim lFreeBinID As Long = lBin(2, 10, 0)
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo]) VALUES ('REPICK1')"))
        Dim lOrderID As Long = Connection.dbcConnector.Identity
        ' The order's detail takes its 5 from the short bin.
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [CustomerOrderBatchDetail] ([CustomerOrderID], [ProductID], [ProdWHBatchBinID], [SOHQtyShipped]) VALUES (@Order, 7, @Bin, 5)", New Hashtable From {{"@Order", lOrderID}, {"@Bin", lShortBinID}}))
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_RepickQueue] ([CustomerOrderID], [WhenLogged]) VALUES (@Order, @Now)", New Hashtable From {{"@Order", lOrderID}, {"@Now", Now}}))
        ' Turned on after the order and its repick row are in place.
        TurnOn("PROCESS_OVER_RESERVED_STOCK")

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [PDA_RepickQueue]") = 0))
        ' The detail now points at the free bin.
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [CustomerOrderBatchDetail] WHERE [CustomerOrderID] = @Order AND [ProdWHBatchBinID] = @Free", New Hashtable From {{"@Order", lOrderID}, {"@Free", lFreeBinID}}))
        ' 2 only if both rows match: the short bin has no reservation left, and the free bin
        ' reserves the 5.
        Assert.Equal(2, ServerTests.RowCount("SELECT * FROM [WMS_ProdWHBatchBin] WHERE (ID = @Short AND [ReservedQty] = 0) OR (ID = @Free AND [ReservedQty] = 5)", New Hashtable From {{"@Short", lShortBinID}, {"@Free", lFreeBinID}}))
    End Sub

    <Fact>
    Public Sub DataWizardSchedule_RunsAReportDueNow_AndStampsItsRun()
        ' A data wizard report scheduled for today, a minute ago (with neither recipients nor an export folder).
        With Connection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [MELNEREX_Report] ([Name]) VALUES ('Depots')"))
            ' The schedule points at the report row through ReferenceID; the task is enabled.
            Assert.True(.ExecSQL("INSERT INTO [TaskSchedule] ([TaskType], [ReferenceID], [Description], [Enabled]) VALUES (38, @Report, 'Depots daily', 1)", New Hashtable From {{"@Report", .Identity}}))
            Dim lScheduleID As Long = .Identity
            ' Due today from a minute ago, with the time formatted as HH:mm:ss.
            Assert.True(.ExecSQL("INSERT INTO [TaskScheduleDayTime] ([TaskScheduleID], [DayOfWeek], [TimeFrom]) VALUES (@Schedule, @Day, @Time)",
                                 New Hashtable From {{"@Schedule", lScheduleID}, {"@Day", CInt(Now.DayOfWeek)}, {"@Time", Now.AddMinutes(-1).ToString("HH:mm:ss")}}))

            ' Runs the scheduler here rather than through the server's tasks, and Using disposes
            ' it afterwards.
            Using typScheduler As New cls_MELNEREX_Schedule(Connection)
                typScheduler.ProcessMELNEREXSchedule(0)
            End Using

            ' Both run stamps are set once the run has finished.
            Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [TaskSchedule] WHERE [DateLastRun] IS NOT NULL AND [DateLastRunCompleted] IS NOT NULL AND [ID] = @ID", New Hashtable From {{"@ID", lScheduleID}}))
        End With
    End Sub

    <Fact>
    Public Sub ServerQueue_RepricesASalesOrderShortPickedOnItsBulkSlip()
        ' Ten in bin A-01; a sales order of eight at 2.50 each (not yet priced) on a slip whose pick job is out.
        With Connection.dbcConnector
            ' A principal, a warehouse with bin A-01, and a product, each identity read straight
            ' after its insert.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([CustomerID]) VALUES (0)"))
            Dim lPrincipalID As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('QWH', 'QWH')"))
            Dim lWarehouseID As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [Description], [WarehouseID]) VALUES ('A-01', 'A-01', @Warehouse)", New Hashtable From {{"@Warehouse", lWarehouseID}}))
            Dim lBinID As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription]) VALUES ('QBOLT', 'QBOLT', 'QBOLT')"))
            Dim lProductID As Long = .Identity
            ' Links the product to the warehouse for the principal, as active.
            Assert.True(clsProductWarehouse.InsertWMS_ProdWH(Connection, New cls_WMS_ProdWH With {.ProductID = lProductID, .WarehouseID = lWarehouseID, .PrincipalID = lPrincipalID, .Active = YesNoType.Yes}))
            ' A stock adjustment of 10 into bin A-01; it is the pick's stock.
            Assert.True(clsStockAdjustment.SaveStockAdjustment({New cls_WMS_StockTransaction With {
                .PrincipalID = lPrincipalID, .WarehouseID = lWarehouseID, .ProductID = lProductID, .BinLocationID = lBinID, .Qty = 10, .TransactionQty = 10,
                .TransactionType = StockTransType.STOCKADJUST, .TransactionDate = Now, .DocumentDate = Today, .UserID = 1, .Reference = "Count"}}, Connection))
            Dim lPickJob As Long = clsParamVar.GetID(Connection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.PickJobGenerated)
            ' The parameters are shared by several statements; @Slip and @Order are added below as
            ' their identities come in.
            Dim htValues As New Hashtable From {{"@Status", lPickJob}, {"@Warehouse", lWarehouseID}, {"@Product", lProductID}, {"@Bin", lBinID},
                                                {"@Type", CInt(eServerQueueReferenceType.SalesOrderBulkSlip)}, {"@Action", CInt(eServerQueueAction.Update)}}
            Assert.True(.ExecSQL("INSERT INTO [SalesOrderBulkSlip] ([SlipNumber], [StatusID], [AssignedToID], [WarehouseID]) VALUES ('QS1', @Status, 1, @Warehouse)", htValues))
            ' The slip's identity, read before the sales order insert changes it.
            htValues("@Slip") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [OperationalStatusID], [BulkPickSlipID]) VALUES ('QSO1', @Status, @Slip)", htValues))
            Dim lOrderID As Long = .Identity
            htValues("@Order") = lOrderID
            ' Eight ordered at 2.50, with no shipped quantity or extension yet.
            Assert.True(.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [QtyOrdered], [SOHQtyOrdered], [UnitPrice]) VALUES (@Order, @Product, @Warehouse, 8, 8, 2.5)", htValues))
            ' Applies the order's commitments for the pick job status.
            Assert.True(clsSalesOrderLine.ReApplyCommittments(lOrderID, lPickJob, Connection))

            ' The handheld picked five of the eight, short, and the server's queue applies the pick, then prices the order for what was picked.
            Assert.True(.ExecSQL("INSERT INTO [ServerSalesOrderBulkPick] ([BulkPickSlipID], [Notes], [DispatchBinID], [ShortPickFlag]) VALUES (@Slip, '', 0, 1)", htValues))
            ' Five picked out of eight, from bin A-01.
            Assert.True(.ExecSQL("INSERT INTO [ServerSalesOrderBulkPickBatches] ([BulkPickSlipID], [ProductID], [SerialBatch], [GradeID], [QtyShipped], [QtyPicked], [PickedFlag], [ProductUOMID], [PackageID], [BinLocationID]) " &
                                 "VALUES (@Slip, @Product, '', 0, 5, 5, 1, 0, 0, @Bin)", htValues))
            ' The server queue row refers to the slip, not the order, with the Update action.
            Assert.True(.ExecSQL("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @Slip, @Action, GETDATE(), 1)", htValues))

            Assert.True(New clsServer().ProcessTalleRelTasks())

            Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [ServerQueue]") = 0))
            ' QtyShipped 5 at 2.50 gives a LineExtension of 12.5: the order is priced for what was
            ' picked, not for the 8 ordered.
            Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [SalesOrderLine] WHERE [QtyShipped] = 5 AND [LineExtension] = 12.5 AND [SalesOrderID] = @Order", New Hashtable From {{"@Order", lOrderID}}) = 1))
        End With
    End Sub
End Class
