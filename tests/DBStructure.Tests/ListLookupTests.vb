Imports Client
Imports DBStructure
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Jobs that look list rows up by their enum value (clsParamVar.GetID / GetEnum on the list's
''' NumField1), each on a new stand-in database of its own with the seed user logged in: a manifest
''' in transit arriving, an invoiced stock order left unpriced.
''' </summary>
Public Class ListLookupTests

    Private Shared Sub StartWithNewDatabase(ByVal sDatabaseName As String)
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        For Each sFile As String In {".sqlite", ".sqlite-wal", ".sqlite-shm"}
            File.Delete(Path.Combine(Environment.CurrentDirectory, sDatabaseName & sFile))
        Next
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = sDatabaseName})
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Assert.True(Mod_Start.Initialise())
        gchlHandler.SuppressMessages = True
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        gchlHandler.GetMessageHistory()
    End Sub

    ''' <summary>The enum value (NumField1) of the list row that a column of a record names.</summary>
    Private Shared Function EnumOf(ByVal sTable As String, ByVal sColumn As String, ByVal lID As Long) As Integer
        Return CInt(gtypConnection.dbcConnector.GetDataSet("SELECT [Param].[NumField1] FROM [" & sTable & "] INNER JOIN [Param] ON [Param].[ID] = [" & sTable & "].[" & sColumn & "] WHERE [" & sTable & "].[ID] = @ID",
                                                           "Table", New Hashtable From {{"@ID", lID}}).Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub ManifestInTransit_Arrives_AndFreesItsVehicle()
        StartWithNewDatabase("ListLookupManifestTest")
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'SYD')"))
            Assert.True(.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [FleetStatusID]) VALUES ('TRUCK1', @OnRoad)",
                                 New Hashtable From {{"@OnRoad", clsParamVar.GetID(gtypConnection, "VEHICLE_STATUS", eFleetStatus.OnRoad)}}))
        End With
        Dim typManifest As New cls_TMS_Manifest With {.FromDepotID = 1, ._FromDepotCode = "SYD", .ToDepotID = 1, .DateEntered = Today, .EstStartDateTime = Today, .EstFinishDateTime = Today.AddDays(1),
                                                      .StatusID = clsParamVar.GetID(gtypConnection, "MANIFEST_STATUS", e_ManifestStatus.InTransit)}
        Assert.True(clsTMS_Manifest.InsertTMS_Manifest(typManifest, gtypConnection))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_ManifestFleet] ([FleetID], [ManifestID]) VALUES (1, @ID)", New Hashtable From {{"@ID", typManifest.ID}}))

        Assert.True(clsTMS_Manifest.SetManifestToArrived(typManifest.ID, gtypConnection), gchlHandler.GetMessageHistory())
        Assert.Equal(CInt(e_ManifestStatus.Arrived), EnumOf("TMS_Manifest", "StatusID", typManifest.ID))
        Assert.Equal(CInt(eFleetStatus.Available), EnumOf("Fleet", "FleetStatusID", 1))
        Dim sMessages As String = gchlHandler.GetMessageHistory()
        Assert.True(sMessages = "", sMessages)
    End Sub

    <Fact>
    Public Sub InvoicedStockOrder_IsNotPricedAgain()
        StartWithNewDatabase("ListLookupStockOrderTest")
        ' The server's repricing: an order still entered passes the check (and stops at its missing
        ' pricing code, silently); an invoiced one is refused there, and the refusal is logged.
        Dim typPricing As New StockOrder(gtypConnection)
        Assert.False(typPricing.Calculate(New cls_StockOrder With {.FinancialStatusID = clsParamVar.GetID(gtypConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Entered)}))
        Assert.DoesNotContain("The stock order is already invoiced", gchlHandler.GetMessageHistory())
        Assert.False(typPricing.Calculate(New cls_StockOrder With {.FinancialStatusID = clsParamVar.GetID(gtypConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Invoiced)}))
        Assert.Contains("The stock order is already invoiced", gchlHandler.GetMessageHistory())
    End Sub

End Class
