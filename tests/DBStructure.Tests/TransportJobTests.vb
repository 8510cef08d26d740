Imports Client
Imports DBStructure
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Transport (job 24) on the stand-in: a consignment booked through the program's save, numbered
''' and read back, arrives at its depot and is split into its items, which go onto a new linehaul
''' manifest; both are read back.
''' </summary>
Public Class TransportJobTests

    <Fact>
    Public Sub ArrivedConsignment_IsSplitIntoItems_ThatGoOntoANewNumberedManifest()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        For Each sFile As String In {".sqlite", ".sqlite-wal", ".sqlite-shm"}
            File.Delete(Path.Combine(Environment.CurrentDirectory, "TransportJobTest" & sFile))
        Next
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = "TransportJobTest"})
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Assert.True(Mod_Start.Initialise())
        gchlHandler.SuppressMessages = True
        gchlHandler.GetMessageHistory()
        Dim typTracking As New clsTrackingParams(gtypConnection)
        Assert.NotEqual(typTracking.ReadyStatusID, typTracking.ScheduledStatusID)

        ' Two depots with their areas; the consignment booked from Sydney to Melbourne (one line of
        ' 3 cartons, 40 kg), numbered and read back with its line, and its arrival at the Sydney depot.
        With gtypConnection.dbcConnector
            For Each sDepot As String In {"SYD", "MEL"}
                Assert.True(.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sDepot}}))
                Assert.True(.ExecSQL("INSERT INTO [PickupDeliveryArea] ([Code], [Description], [DepotID]) VALUES (@Code, @Code, @DepotID)", New Hashtable From {{"@Code", sDepot}, {"@DepotID", .Identity}}))
            Next
        End With
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = Today, .PickupDate = Today, .DeliveryDate = Today.AddDays(1), .DebtorID = 1, .SenderName = "Sender", .ReceiverName = "Receiver",
                                                            .SenderAddress = New cls_Address With {.Address = "1 George St", .Suburb = "Sydney", .Postcode = "2000"},
                                                            .ReceiverAddress = New cls_Address With {.Address = "1 Collins St", .Suburb = "Melbourne", .Postcode = "3000"},
                                                            .SenderAreaID = 1, .ReceiverAreaID = 2, .PickupFlag = YesNoType.Yes, .DeliveryFlag = YesNoType.Yes,
                                                            .PhysicalStatusID = clsParamVar.GetID(gtypConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Arrived),
                                                            .EnteredByID = gchlHandler.UserID, .DateEntered = Now, .LastUserID = gchlHandler.UserID, .LastUpdated = Now,
                                                            .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.LineNumber = "1", .Description = "Cartons", .Items = 3, .Weight = 40}}}
        clsConsignment.PopulateAreaDepots(typConsignment, gtypConnection, False)
        Assert.True(clsConsignment.InsertConsignment(typConsignment, gtypConnection))
        Dim lConsignmentID As Long = typConsignment.ID
        Dim typBooked As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, gtypConnection, False, True)
        Assert.Equal("CN00000001", typBooked.Consignment_Number)
        Assert.Equal({2L, "1 Collins St", "Cartons"}, {typBooked.DeliveryDepotID, typBooked.ReceiverAddress.Address, typBooked.ConsignmentLines.Single.Description})
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID], [InActualFlag], [LastMovementDate]) " &
                                                        "VALUES (@ID, 0, @DepotType, 1, @AtDepot, 1, @Date)",
                                                        New Hashtable From {{"@ID", lConsignmentID}, {"@DepotType", typTracking.DepotLocationID}, {"@Date", Now},
                                                                            {"@AtDepot", clsParamVar.GetID(gtypConnection, "TRACKING_STATUS", e_TrackingStatus.eAtDepot)}}))

        Assert.True(clsConsignmentPlanning.SplitConsignment(lConsignmentID, False, gtypConnection))
        Dim typManifest As New cls_TMS_Manifest With {.FromDepotID = 1, ._FromDepotCode = "SYD", .ToDepotID = 2, .DateEntered = Today, .EstStartDateTime = Today, .EstFinishDateTime = Today.AddDays(1),
                                                      .StatusID = clsParamVar.GetID(gtypConnection, "MANIFEST_STATUS", e_ManifestStatus.NEW_MANIFEST)}
        Assert.True(clsTMS_Manifest.InsertTMS_Manifest(typManifest, gtypConnection))
        Dim lstPlanningIDs As List(Of Long) = gtypConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ConsignmentPlanning] WHERE [ConsignmentID] = @ID AND [InActualFlag] = 1 ORDER BY [ID]", "Table",
                                                                                     New Hashtable From {{"@ID", lConsignmentID}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ID"))).ToList
        Assert.Equal(3, lstPlanningIDs.Count)
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lstPlanningIDs, typManifest.ID, 0, e_ManifestType.Line_Haul, typTracking, gtypConnection))
        Dim sMessages As String = gchlHandler.GetMessageHistory()
        Assert.True(sMessages = "", sMessages)

        ' Each item carries its share of the weight, the last one the rounding, and a barcode from
        ' the consignment number; the manifest is numbered from its depot and holds the three items.
        Dim typRead As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, gtypConnection, False, True)
        Dim lstItems As List(Of cls_TMS_CNItemLine) = typRead.ConsignmentLines.Single.CNItemLines
        Assert.Equal({"CN00000001001", "CN00000001002", "CN00000001003"}, lstItems.Select(Function(i) i.Barcode))
        Assert.Equal({13.333333, 13.333333, 13.333334}, lstItems.Select(Function(i) Math.Round(i.Weight, 6)))
        Assert.Equal("S000001", clsTMS_Manifest.GetTMS_Manifest(typManifest.ID, gtypConnection).ManifestNumber)
        Dim dtbLines As DataTable = gtypConnection.dbcConnector.GetDataSet("SELECT L.[OrderPosition], L.[LineStatusID], L.[CNItemLineID], P.[StatusID], P.[OutProposedFlag] FROM [TMS_ManifestLine] AS L " &
                                                                           "INNER JOIN [TMS_ConsignmentPlanning] AS P ON P.[ID] = L.[PrevPlanningID] WHERE L.[ManifestID] = @ID ORDER BY L.[OrderPosition]", "Table",
                                                                           New Hashtable From {{"@ID", typManifest.ID}}).Tables(0)
        Assert.Equal(lstItems.Select(Function(i) i.ID), dtbLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("CNItemLineID"))))
        For Each rowLine As DataRow In dtbLines.Rows
            Assert.Equal(typTracking.ReadyStatusID, CLng(rowLine("LineStatusID")))
            Assert.Equal(typTracking.ScheduledStatusID, CLng(rowLine("StatusID")))
            Assert.Equal(1L, CLng(rowLine("OutProposedFlag")))
        Next
        sMessages = gchlHandler.GetMessageHistory()
        Assert.True(sMessages = "", sMessages)
    End Sub

End Class
