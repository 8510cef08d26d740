Imports System.IO
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports DBStructure
Imports TalleRel
Imports Xunit

''' <summary>
''' The server's transport queues (job 22) as ProcessTalleRelTasks starts them behind the licence
''' check, on the server tests' database: each queue, turned on by its client preference, takes a
''' row a handheld or a screen left in it and does its work. The consignments and manifests they
''' work on are booked through the client's start on the same settings file.
''' </summary>
Public Class TransportQueueTests

    Private Shared _bBooked As Boolean = False
    Private Shared _lDebtorID As Long

    Public Sub New()
        ServerTests.Prepare()
        Assert.True(Client.Mod_Start.Initialise())
        Client.Mod_Start.gchlHandler.SuppressMessages = True
        Client.Mod_Start.gchlHandler.GetMessageHistory()
        If Not _bBooked Then
            ' A user's set-up: two depots with their areas and a customer.
            With Connection.dbcConnector
                For Each sDepot As String In {"QSYD", "QMEL"}
                    Assert.True(.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sDepot}}))
                    Assert.True(.ExecSQL("INSERT INTO [PickupDeliveryArea] ([Code], [Description], [DepotID]) VALUES (@Code, @Code, @DepotID)", New Hashtable From {{"@Code", sDepot}, {"@DepotID", .Identity}}))
                Next
                Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('QCUST', 'Queue customer')"))
                _lDebtorID = .Identity
            End With
            _bBooked = True
        End If
    End Sub

    Private Shared ReadOnly Property Connection As LANTAVIA.Interfaces.IConnectionVars
        Get
            Return Client.Mod_Start.gtypConnection
        End Get
    End Property

    Private Shared Function AreaID(ByVal sCode As String) As Long
        Return CLng(Connection.dbcConnector.GetDataSet("SELECT [ID] FROM [PickupDeliveryArea] WHERE [Code] = @Code", "Table", New Hashtable From {{"@Code", sCode}}).Tables(0).Rows(0)(0))
    End Function

    Private Shared Function DepotID(ByVal sCode As String) As Long
        Return CLng(Connection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_Depot] WHERE [Code] = @Code", "Table", New Hashtable From {{"@Code", sCode}}).Tables(0).Rows(0)(0))
    End Function

    ''' <summary>
    ''' A consignment of one line of 2 cartons booked from Sydney to Melbourne, at the Melbourne depot
    ''' and split into its items, which go onto a new manifest of type eType from that depot.
    ''' </summary>
    Private Shared Function BookOntoManifest(ByVal eType As e_ManifestType, ByRef typManifest As cls_TMS_Manifest) As cls_TMS_Consignment
        Dim typTracking As New clsTrackingParams(Connection)
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = Today, .PickupDate = Today, .DeliveryDate = Today, .DebtorID = _lDebtorID, .SenderName = "Sender", .ReceiverName = "Receiver",
                                                            .SenderAddress = New cls_Address With {.Address = "1 George St", .Suburb = "Sydney", .Postcode = "2000"},
                                                            .ReceiverAddress = New cls_Address With {.Address = "1 Collins St", .Suburb = "Melbourne", .Postcode = "3000"},
                                                            .SenderAreaID = AreaID("QSYD"), .ReceiverAreaID = AreaID("QMEL"), .PickupFlag = YesNoType.Yes, .DeliveryFlag = YesNoType.Yes,
                                                            .PhysicalStatusID = clsParamVar.GetID(Connection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Arrived),
                                                            .EnteredByID = 1, .DateEntered = Now, .LastUserID = 1, .LastUpdated = Now,
                                                            .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.LineNumber = "1", .Description = "Cartons", .Items = 2, .Weight = 20}}}
        clsConsignment.PopulateAreaDepots(typConsignment, Connection, False)
        Assert.True(clsConsignment.InsertConsignment(typConsignment, Connection))
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID], [InActualFlag], [LastMovementDate]) " &
                                                    "VALUES (@ID, 0, @DepotType, @Depot, @AtDepot, 1, @Date)",
                                                    New Hashtable From {{"@ID", typConsignment.ID}, {"@DepotType", typTracking.DepotLocationID}, {"@Depot", DepotID("QMEL")}, {"@Date", Now},
                                                                        {"@AtDepot", clsParamVar.GetID(Connection, "TRACKING_STATUS", e_TrackingStatus.eAtDepot)}}))
        Assert.True(clsConsignmentPlanning.SplitConsignment(typConsignment.ID, False, Connection))
        typManifest = New cls_TMS_Manifest With {.FromDepotID = DepotID("QMEL"), ._FromDepotCode = "QMEL", .ToDepotID = DepotID("QMEL"), .DateEntered = Today, .EstStartDateTime = Today, .EstFinishDateTime = Today.AddDays(1),
                                                 .StatusID = clsParamVar.GetID(Connection, "MANIFEST_STATUS", e_ManifestStatus.NEW_MANIFEST)}
        Assert.True(clsTMS_Manifest.InsertTMS_Manifest(typManifest, Connection))
        Dim lstPlanningIDs As List(Of Long) = Connection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ConsignmentPlanning] WHERE [ConsignmentID] = @ID AND [InActualFlag] = 1 AND [CNItemLineID] > 0 ORDER BY [ID]", "Table",
                                                                                 New Hashtable From {{"@ID", typConsignment.ID}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ID"))).ToList
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lstPlanningIDs, typManifest.ID, 0, eType, typTracking, Connection))
        Return clsConsignment.GetConsignment(typConsignment.ID, Connection, False, True)
    End Function

    ''' <summary>Turns the queue's client preference on (Yes).</summary>
    Private Shared Sub TurnOn(ByVal sPreference As String)
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, @Name, @Yes)",
                                                    New Hashtable From {{"@Name", sPreference}, {"@Yes", clsYesNoVar.Yes(Connection)}}))
    End Sub

    Private Class ServiceUnderTest
        Inherits clsService
        Friend Sub StartAsServiceManagerDoes()
            OnStart(Nothing)
        End Sub
        Friend Sub StopAsServiceManagerDoes()
            OnStop()
        End Sub
    End Class

    <Fact>
    Public Sub POD_WithAnImage_IsPostedToTheServersWebHost_AndTheConsignmentPODed()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Delivery, typManifest)
        ' Where the server keeps POD images (a setting of the server's machine).
        Dim sFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PODImages")
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('POD_IMAGE_LOCATION', 'DEFAULT', 'POD images', @Folder)",
                                                    New Hashtable From {{"@Folder", sFolder}}))
        Dim svcServer As New ServiceUnderTest
        svcServer.StartAsServiceManagerDoes()
        Try
            Dim imgSignature As New Drawing.Bitmap(4, 2)
            imgSignature.SetPixel(1, 1, Drawing.Color.Black)
            Dim typPOD As New cls_POD With {.ConsignmentID = typConsignment.ID, .ConsignmentNo = typConsignment.Consignment_Number, .ActualDeliveryDate = Today, .ActualDeliveryTime = Now,
                                            .PhysicalStatusID = clsParamVar.GetID(Connection, "CONSIGN_OPER_STATUS", 6), .PrevPhysicalStatusID = typConsignment.PhysicalStatusID,
                                            .PODImage = imgSignature, .PODImageFilename = "signature.png"}

            Assert.True(clsPOD.SavePOD(typPOD, "", True, Connection), Client.Mod_Start.gchlHandler.GetMessageHistory())

            Dim sFile As String = Path.Combine(sFolder, "POD_" & typConsignment.Consignment_Number & "_1.png")
            Assert.True(File.Exists(sFile))
            Assert.Equal(New Drawing.Bitmap(sFile).GetPixel(1, 1).ToArgb, Drawing.Color.Black.ToArgb)
            Dim typRead As cls_TMS_Consignment = clsConsignment.GetConsignment(typConsignment.ID, Connection, False, False)
            Assert.Equal(typPOD.PhysicalStatusID, typRead.PhysicalStatusID)
            Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [TMS_Consignment] WHERE [ID] = " & typConsignment.ID & " AND [PODImageFilename] = 'POD_" & typConsignment.Consignment_Number & "_1.png'"))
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
            Assert.True(.ExecSQL("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableID_1]) SELECT [ID], @Debtor FROM [Param] WHERE [Param] = 'PRICING_CODE' AND [Code] = 'GENERAL'", New Hashtable From {{"@Debtor", _lDebtorID}}))
            Assert.True(.ExecSQL("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate]) VALUES (@Header, '2020-01-01')", New Hashtable From {{"@Header", .Identity}}))
            Assert.True(.ExecSQL("INSERT INTO [PricingQuantityBreak] ([PricingEffectiveDateID], [QtyFrom], [QtyTo], [ValuePerUnit]) VALUES (@Date, 0, 2147483647, 1.5)", New Hashtable From {{"@Date", .Identity}}))
        End With
        Assert.True(clsConsignment.QueueForReprice(typConsignment.ID, CType(Connection, clsConnectionVars)))
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [ServerQueue] WHERE [ReferenceTypeEnum] = " & CInt(eServerQueueReferenceType.Consignment) & " AND [ActionEnum] = " & CInt(eServerQueueAction.Create)))

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [ServerQueue]") = 0))
        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [TMS_Consignment] WHERE [ID] = " & typConsignment.ID & " AND [SubTotal] = 30") = 1))
    End Sub

    <Fact>
    Public Sub SimplePickupsQueue_MarksAPickedUpConsignmentsLinesPickedUp()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Pickup, typManifest)
        ' The pickup run is under way: its lines are active (as putting the manifest in transit sets them).
        Assert.True(clsTMS_Manifest.SetManifestLinesTrackingStatusTo(typManifest.ID, e_TrackingStatus.Active, e_TrackingStatus.Ready, e_ManifestType.Pickup, Connection))
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [PDA_Pickups] ([ConsignmentID], [ManifestID], [Pickedup]) VALUES (@ID, @Manifest, 1)", New Hashtable From {{"@ID", typConsignment.ID}, {"@Manifest", typManifest.ID}}))
        TurnOn("PROCESS_SIMPLE_PICKUPS")

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [PDA_Pickups]") = 0))
        Dim lPickedUpID As Long = clsParamVar.GetID(Connection, "TRACKING_STATUS", e_TrackingStatus.PickedUp)
        Assert.Equal(2, ServerTests.RowCount("SELECT * FROM [TMS_ManifestLine] WHERE [ManifestID] = " & typManifest.ID & " AND [LineStatusID] = " & lPickedUpID))
    End Sub

    <Fact>
    Public Sub RejectPickupsQueue_TakesARejectedPickupOffItsManifest()
        Dim typManifest As cls_TMS_Manifest = Nothing
        Dim typConsignment As cls_TMS_Consignment = BookOntoManifest(e_ManifestType.Pickup, typManifest)
        ' The handheld left a proof of pickup whose items the driver rejected, with a reject reason.
        Assert.True(clsTMS_Manifest.SetManifestLinesTrackingStatusTo(typManifest.ID, e_TrackingStatus.Pickup, e_TrackingStatus.Ready, e_ManifestType.Pickup, Connection))
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PDA_REJECT_PICKUP_REASON', 'REFUSED', 'Refused by the driver')"))
        Dim lReasonID As Long = Connection.dbcConnector.Identity
        Dim typPOP As New cls_TMSPOP With {.ConsignmentID = typConsignment.ID, .ManifestID = typManifest.ID, .ReasonNote = "Not ready", .DateTime = Now}
        Assert.True(clsTMSPOP.InsertTMS_POP(typPOP, Connection))
        Assert.True(Connection.dbcConnector.ExecSQL("INSERT INTO [TMS_POP_CNItemLine] ([ManifestLineID], [CNItemLineID], [POPID], [ReasonID]) SELECT [ID], [CNItemLineID], @POP, @Reason FROM [TMS_ManifestLine] WHERE [ManifestID] = @Manifest",
                                                    New Hashtable From {{"@POP", Connection.dbcConnector.GetDataSet("SELECT MAX([ID]) FROM [TMS_POP]").Tables(0).Rows(0)(0)}, {"@Reason", lReasonID}, {"@Manifest", typManifest.ID}}))
        TurnOn("PROCESS_REJECT_PICKUPS")

        Assert.True(New clsServer().ProcessTalleRelTasks())

        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount("SELECT * FROM [TMS_ManifestLine] WHERE [ManifestID] = " & typManifest.ID) = 0))
    End Sub
End Class
