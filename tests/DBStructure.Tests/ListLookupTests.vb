Imports Client
Imports DBStructure
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Jobs that look list rows up by their enum value (clsParamVar.GetID / GetEnum on the list's
''' NumField1), each on a new stand-in database of its own with the seed user logged in: a manifest
''' in transit arriving, a customer order just entered cancelled, an invoiced stock order left unpriced,
''' a GS1 barcode read into its fields, a pricing code's import template found.
''' </summary>
Public Class ListLookupTests

    Private Shared Sub StartWithNewDatabase(ByVal sDatabaseName As String)
        TestDatabase.StartWithNewDatabase(sDatabaseName)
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
    Public Sub JustEnteredCustomerOrder_IsCancelled()
        StartWithNewDatabase("ListLookupCancelTest")
        ' Ten in a bin; an order of four entered on it, its batch line committed and reserved there.
        Dim lDebtorID As Long = Insert("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'Customer One')", Nothing)
        Dim typStock = AddStockedProduct(lDebtorID, "BOLT", 10, "A-01")
        Dim lPrincipalID As Long = typStock.PrincipalID, lWarehouseID As Long = typStock.WarehouseID, lBinID As Long = typStock.BinIDs(0), lProductID As Long = typStock.ProductID
        Dim typOrder As New cls_CustomerOrder With {.OrderNo = "CO1", .CustomerID = lDebtorID, .PrincipalID = lPrincipalID, .WarehouseID = lWarehouseID, .OrderDate = Today, .DeliveryDate = Today,
            .DateEntered = Now, .LastUpdated = Now, .DeliveryRequired = YesNoType.No, .ReleaseForPicking = YesNoType.No,
            .OperationalStatusID = clsParamVar.GetID(gtypConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.OpenOriginal),
            .FinancialStatusID = clsParamVar.GetID(gtypConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", eCustOrdFinancialStatus.Entered)}
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = lProductID, .QtyOrdered = 4, .SOHQuantity = 4})
        SaveCustomerOrder(typOrder, Sub()
                                        Assert.True(clsCustomerOrderBatchDetail.SaveCustomerOrderBatchDetais(New List(Of cls_CustomerOrderBatchDetail) From {New cls_CustomerOrderBatchDetail With {
                                            .CustomerOrderID = typOrder.ID, .CustomerOrderLineID = typOrder.CustomerOrderLines(0).ID, .ProductID = lProductID, .QtyOrdered = 4, .SOHQtyOrdered = 4,
                                            .QtyShipped = 4, .SOHQtyShipped = 4, .ProdWHBatchBinID = CLng(gtypConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWHBatchBin]").Tables(0).Rows(0)(0))}}, gtypConnection))
                                        Assert.True(gtypConnection.dbcConnector.ExecTransaction(clsCustomerOrderLine.GetSQL_ReApplyCommittments(typOrder.ID, gtypConnection, True, False, 0)), "" & gtypConnection.dbcConnector.GetErrorException?.Message)
                                    End Sub)
        Dim fnStock As Func(Of String) = Function() String.Join(":", gtypConnection.dbcConnector.GetDataSet("SELECT [Batch].[CommittedQty], [Bin].[ReservedQty], [Bin].[SOHQty] FROM [WMS_ProdWHBatch] AS [Batch], [WMS_ProdWHBatchBin] AS [Bin]").Tables(0).Rows(0).ItemArray.Select(Function(o) CDec(o)))
        Assert.Equal("4:4:10", fnStock())

        ' Cancelled: both statuses say so, and the stock is neither committed nor reserved any more.
        Assert.True(clsCustomerOrder.CancelCustomerOrder(typOrder.ID, gtypConnection), gchlHandler.GetMessageHistory())
        Assert.Equal(CInt(eCustOrdPhysicalStatus.Cancelled), EnumOf("CustomerOrder", "OperationalStatusID", typOrder.ID))
        Assert.Equal(CInt(eCustOrdFinancialStatus.Cancelled), EnumOf("CustomerOrder", "FinancialStatusID", typOrder.ID))
        Assert.Equal("0:0:10", fnStock())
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

    <Fact>
    Public Sub GS1Barcode_IsReadIntoItsProductCodeUseByDateAndBatch()
        StartWithNewDatabase("ListLookupGS1Test")
        ' The GS1 prefixes a user sets up: the prefix (Code), its number (NumField4), its data type
        ' (NumField2), length (NumField3), field (NumField5) and whether the length is fixed (NumField6).
        For Each typPrefix In {("01", enumDataType.String, 14, eLANTAVIAField.ProductCode, 1), ("17", enumDataType.Date, 6, eLANTAVIAField.UseByDate, 0), ("10", enumDataType.String, 0, eLANTAVIAField.SerialBatch, 0), ("02", enumDataType.Number, 14, eLANTAVIAField.ProductBarcode, 0)}
            Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [NumField2], [NumField3], [NumField4], [NumField5], [NumField6]) VALUES ('GS1_PREFIX', @Code, @Type, @Length, @Code, @Field, @Fixed)",
                New Hashtable From {{"@Code", typPrefix.Item1}, {"@Type", clsParamVar.GetID(gtypConnection, "DATA_TYPE", typPrefix.Item2)}, {"@Length", typPrefix.Item3},
                                    {"@Field", clsParamVar.GetID(gtypConnection, "LANTAVIA_FIELD", typPrefix.Item4)}, {"@Fixed", typPrefix.Item5}}))
        Next
        Dim typBarcode As cls_GS1Barcode = clsGS1Barcode.GetBarcodeParts("0100012345678905" & "17261231" & "10LOT7", gtypConnection)
        Assert.Equal("00012345678905|2026-12-31|LOT7", typBarcode.ProductCode & "|" & typBarcode.UseByDate.Value.ToString("yyyy-MM-dd") & "|" & typBarcode.SerialBatch)

        ' The number of the contained items, then a batch that the separator ends before the next field.
        typBarcode = clsGS1Barcode.GetBarcodeParts("0210012345678902" & "10LOT8" & ChrW(27) & "17270630", gtypConnection)
        Assert.Equal("10012345678902|LOT8|2027-06-30", String.Format("{0}|{1}|{2:yyyy-MM-dd}", typBarcode.ProductBarcode, typBarcode.SerialBatch, typBarcode.UseByDate))
    End Sub

    <Fact>
    Public Sub PricingCode_FindsItsLatestImportTemplate()
        StartWithNewDatabase("ListLookupImportLinkTest")
        ' Two pricing import templates linked to pricing code 7 (NumField5), as the template screen links them.
        For Each typLink In {("LINK1", 11, "2026-01-01"), ("LINK2", 12, "2026-06-01")}
            Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [NumField1], [NumField5], [LastUpdated]) VALUES ('IMPORT_TEMPLATE_LINK_PRICING', @Code, @TemplateID, 7, @LastUpdated)",
                New Hashtable From {{"@Code", typLink.Item1}, {"@TemplateID", typLink.Item2}, {"@LastUpdated", CDate(typLink.Item3)}}))
        Next
        Using typImport As New clsImport(enumImportGenDestinationType.Pricing, gtypConnection)
            Assert.Equal(12L, typImport.GetTemplateForPricingCode(7))
        End Using
    End Sub

End Class
