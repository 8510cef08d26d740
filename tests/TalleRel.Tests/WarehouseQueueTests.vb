Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports TalleRel
Imports Xunit

''' <summary>
''' Warehouse through the server's queue, started behind the refused licence check as the
''' other server tests start it: from the client's start, a warehouse of a receipt bin and two
''' storage bins, a stock order received through the receipt queue and put away, and a customer
''' order picked from two bins and despatched through the pick and despatch queues.
''' </summary>
Public Class WarehouseQueueTests
    Private Shared _iWarehouse As Integer

    Private ReadOnly _typConnection As LANTAVIA.Interfaces.IConnectionVars
    Private ReadOnly _lPrincipalID, _lWarehouseID, _lReceiptBinID, _lProductID As Long
    Private ReadOnly _lBinIDs(1) As Long

    ''' <summary>The client started and its user logged in; a warehouse of its own (each test one) with its bins, a principal and a product.</summary>
    Public Sub New()
        ServerTests.StartClient(True)
        _typConnection = Client.Mod_Start.gtypConnection
        _iWarehouse += 1

        Dim typWarehouse As New cls_WMS_Warehouse With {.Code = "WHQ" & _iWarehouse, .Description = "Queue warehouse " & _iWarehouse}
        Assert.True(DBStructure.clsWarehouse.InsertWarehouse(typWarehouse, _typConnection), Why())
        _lWarehouseID = typWarehouse.ID
        _lReceiptBinID = NewBin("R")
        _lBinIDs(0) = NewBin("A")
        _lBinIDs(1) = NewBin("B")
        ' What the principal and product screens would have saved.
        With _typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([CustomerID]) VALUES (0)"))
            _lPrincipalID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription]) VALUES (@Code, @Code, @Code)", New Hashtable From {{"@Code", "NUT" & _iWarehouse}}))
            _lProductID = .Identity
        End With
        Assert.True(DBStructure.clsProductWarehouse.InsertWMS_ProdWH(_typConnection, New cls_WMS_ProdWH With {.ProductID = _lProductID, .WarehouseID = _lWarehouseID, .PrincipalID = _lPrincipalID, .Active = YesNoType.Yes}))
        Client.Mod_Start.gchlHandler.GetMessageHistory()
    End Sub

    Private Function NewBin(ByVal sCode As String) As Long
        Dim typBin As New cls_WMS_BinLocation With {.Code = sCode & "-" & _iWarehouse, .Description = sCode, .WarehouseID = _lWarehouseID, .Active = YesNoType.Yes}
        Assert.True(DBStructure.clsBinLocation.InsertBinLocation(typBin, _typConnection), Why())
        Return typBin.ID
    End Function

    Private Function Why() As String
        Return Client.Mod_Start.gchlHandler.GetMessageHistory() & " " & _typConnection.dbcConnector.GetErrorException?.Message
    End Function

    Private Function Scalar(ByVal sSQL As String, ByVal htParameters As Hashtable) As Object
        Return _typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters).Tables(0).Rows(0)(0)
    End Function

    ''' <summary>The product's stock on hand in one bin.</summary>
    Private Function BinStock(ByVal lBinID As Long) As Decimal
        Return CDec(Scalar("SELECT ISNULL(SUM([SOHQty]), 0) FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = @ProductID AND [BinLocationID] = @BinID", New Hashtable From {{"@ProductID", _lProductID}, {"@BinID", lBinID}}))
    End Function

    Private Sub Exec(ByVal sSQL As String, ByVal htParameters As Hashtable)
        Assert.True(_typConnection.dbcConnector.ExecSQL(sSQL, htParameters), Why())
    End Sub

    ''' <summary>An entry of the server's queue, and the server's tasks run until the queue has none left for it.</summary>
    Private Sub Queue(ByVal eType As eServerQueueReferenceType, ByVal lReferenceID As Long, ByVal eAction As eServerQueueAction)
        Exec("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [ActionEnum], [LogWhen], [UserID]) VALUES (@Type, @ID, @Action, GETDATE(), @UserID)",
             New Hashtable From {{"@Type", CInt(eType)}, {"@ID", lReferenceID}, {"@Action", CInt(eAction)}, {"@UserID", Client.Mod_Start.gchlHandler.UserID}})
        Assert.True(New clsServer().ProcessTalleRelTasks())
        Dim sEntry As String = "SELECT * FROM [ServerQueue] WHERE [ReferenceTypeEnum] = @Type AND [ReferenceID] = @ID"
        Dim htEntry As New Hashtable From {{"@Type", CInt(eType)}, {"@ID", lReferenceID}}
        Assert.True(ServerTests.WaitFor(Function() ServerTests.RowCount(sEntry, htEntry) = 0 OrElse ServerTests.RowCount(sEntry & " AND [NumberAttempts] > 0", htEntry) > 0))
        ' An entry left (its error kept) goes, so that the other server tests find the queue empty.
        Dim dtEntry As DataTable = _typConnection.dbcConnector.GetDataSet(sEntry, "Table", htEntry).Tables(0)
        Exec("DELETE FROM [ServerQueue] WHERE [ReferenceTypeEnum] = @Type AND [ReferenceID] = @ID", htEntry)
        Assert.True(dtEntry.Rows.Count = 0, String.Concat(dtEntry.Rows.Cast(Of DataRow).Select(Function(row) row("LastError").ToString)))
    End Sub

    ''' <summary>A stock order of two lines saved on the client, and its receipt of both into the receipt bin on a handheld, for the server's queue.</summary>
    Private Function ReceivedOnAHandheld() As cls_StockOrder
        ' Saved on the client: the order started by the database, then its two lines.
        Exec("EXEC InsertStockOrder @PrincipalID, @WarehouseID, 'Two lines', @UserID, '', ''", New Hashtable From {{"@PrincipalID", _lPrincipalID}, {"@WarehouseID", _lWarehouseID}, {"@UserID", Client.Mod_Start.gchlHandler.UserID}})
        Dim typOrder As cls_StockOrder = DBStructure.clsStockOrder.GetStockOrder(_typConnection.dbcConnector.Identity, _typConnection)
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = _lProductID, .QtyOrdered = 10, .SOHQtyOrdered = 10},
                                    New cls_StockOrderLine With {.LineNumber = "2", .ProductID = _lProductID, .QtyOrdered = 5, .SOHQtyOrdered = 5}}
        Assert.True(DBStructure.clsStockOrder.UpdateStockOrder(typOrder, False, _typConnection, Nothing), Why())

        ' Received on a handheld into the receipt bin.
        Exec("INSERT INTO [ServerStockOrderReceipt] ([StockOrderID], [PrincipalID], [WarehouseID], [IsNew], [Reference], [CustomerReference], [Instructions], [DeliveryDocketNo]) " &
             "VALUES (@ID, @PrincipalID, @WarehouseID, 0, 'Two lines', '', '', 'DD1')", New Hashtable From {{"@ID", typOrder.ID}, {"@PrincipalID", _lPrincipalID}, {"@WarehouseID", _lWarehouseID}})
        For Each typLine As cls_StockOrderLine In typOrder.StockOrderLines
            Exec("INSERT INTO [ServerStockOrderReceiptBatches] ([StockOrderID], [StockOrderLineID], [ProductID], [SerialBatch], [QtyOrdered], [QtyReceived], [SOHQtyReceived], [BinLocationID], [ScannedFlag]) " &
                 "VALUES (@ID, @LineID, @ProductID, '', @Qty, @Qty, @Qty, @BinID, 1)",
                 New Hashtable From {{"@ID", typOrder.ID}, {"@LineID", typLine.ID}, {"@ProductID", _lProductID}, {"@Qty", typLine.QtyOrdered}, {"@BinID", _lReceiptBinID}})
        Next
        Return typOrder
    End Function

    <Fact>
    Public Sub AStockOrderOfTwoLinesIsReceivedThroughTheQueueAndPutAwayIntoTwoBins()
        ' The receipt applied by the server's queue.
        Dim typOrder As cls_StockOrder = ReceivedOnAHandheld()
        Queue(eServerQueueReferenceType.Receipt, typOrder.ID, eServerQueueAction.Update)
        Assert.Equal(15D, BinStock(_lReceiptBinID))
        Assert.Equal(DBStructure.clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 2), CLng(Scalar("SELECT [StatusID] FROM [StockOrder] WHERE [ID] = @ID", New Hashtable From {{"@ID", typOrder.ID}})))

        ' Put away on the client: ten to the first bin, five to the second.
        Dim typPutAway As New cls_WMS_PutAway With {.PutAwayDate = Today, .WarehouseID = _lWarehouseID, .BinLocationID = _lReceiptBinID, .PrincipalID = _lPrincipalID,
            .StockOrderID = typOrder.ID, .SystemType = e_SystemType.WMS, .LastUserID = Client.Mod_Start.gchlHandler.UserID, .EnteredByID = Client.Mod_Start.gchlHandler.UserID,
            .StatusID = DBStructure.clsParamVar.GetID(_typConnection, "PUT_AWAY_STATUS", ePutawayStatus.Complete, ReturnTypes.NumField1, False)}
        typPutAway.Lines.Add(New cls_WMS_PutAwayLine With {.ProductID = _lProductID, .PrincipalID = _lPrincipalID, .StockQty = 15, .PickedQty = 15})
        typPutAway.BatchBins.Add(New cls_WMS_PutAwayBatchBin With {.ProductID = _lProductID, .PrincipalID = _lPrincipalID, .BinLocationID = _lBinIDs(0), .StockQty = 15, .PickedQty = 10})
        typPutAway.BatchBins.Add(New cls_WMS_PutAwayBatchBin With {.ProductID = _lProductID, .PrincipalID = _lPrincipalID, .BinLocationID = _lBinIDs(1), .StockQty = 15, .PickedQty = 5})
        Assert.True(DBStructure.clsPutAway.InsertWMS_PutAway(typPutAway, True, _typConnection), Why())
        Assert.Equal({0D, 10D, 5D}, {BinStock(_lReceiptBinID), BinStock(_lBinIDs(0)), BinStock(_lBinIDs(1))})
    End Sub

    <Fact>
    Public Sub APhotoTakenWithAStockOrderReceiptIsFiledInTheStockOrderPhotoFolderByTheQueue()
        Dim typOrder As cls_StockOrder = ReceivedOnAHandheld()
        Dim sFile As String = "SO-" & typOrder.ID & "-SOP" & _iWarehouse & ".jpeg"
        For Each sOld As String In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*" & sFile, IO.SearchOption.AllDirectories)
            IO.File.Delete(sOld)
        Next
        ' The folder set up on the server's machine, and a photo the handheld took with the receipt.
        Exec("INSERT INTO [DirectoryConfig] ([DirectoryTypeID], [DirectoryPath]) SELECT [ID], @Folder FROM [Param] WHERE [Param] = 'DIRECTORY_TYPE' AND [Code] = 'STOCKORDER_PHOTO'",
             New Hashtable From {{"@Folder", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "STOCKORDER_PHOTO")}})
        Dim stmPhoto As New IO.MemoryStream
        Call New Drawing.Bitmap(3, 3).Save(stmPhoto, Drawing.Imaging.ImageFormat.Jpeg)
        Dim htPhoto As New Hashtable From {{"@ID", typOrder.ID}, {"@LineID", typOrder.StockOrderLines(0).ID}, {"@PDAUID", "SOP" & _iWarehouse}, {"@PDAUID2", "SOPN" & _iWarehouse}, {"@Photo", stmPhoto.ToArray}}
        Exec("INSERT INTO [ServerStockOrderPhoto] ([PDAUID], [StockOrderID], [StockOrderLineID], [PhotoData], [LastUserID]) VALUES (@PDAUID, @ID, @LineID, @Photo, 1)", htPhoto)
        ' A second photo whose uploader the handheld did not record.
        Exec("INSERT INTO [ServerStockOrderPhoto] ([PDAUID], [StockOrderID], [StockOrderLineID], [PhotoData], [LastUserID]) VALUES (@PDAUID2, @ID, @LineID, @Photo, NULL)", htPhoto)

        Queue(eServerQueueReferenceType.Receipt, typOrder.ID, eServerQueueAction.Update)

        htPhoto.Add("@File", "%" & sFile)
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [StockOrderPhoto] WHERE [PDAUID] = @PDAUID AND [StockOrderID] = @ID AND [StockOrderLineID] = @LineID AND [FileName] LIKE @File", htPhoto))
        Assert.Equal(1, ServerTests.RowCount("SELECT * FROM [StockOrderPhoto] WHERE [PDAUID] = @PDAUID2 AND [StockOrderID] = @ID", htPhoto))
        Assert.Equal(0, ServerTests.RowCount("SELECT * FROM [ServerStockOrderPhoto] WHERE [StockOrderID] = @ID", htPhoto))
        ' The image is written where the row says (GDI+ under Mono takes the code's backslash into the file's name).
        Assert.NotEmpty(IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*" & sFile, IO.SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub ACustomerOrderOfTwoLinesIsPickedFromTwoBinsAndDespatchedThroughTheQueue()
        For iBin As Integer = 0 To 1
            Assert.True(DBStructure.clsStockAdjustment.SaveStockAdjustment({New cls_WMS_StockTransaction With {
                .PrincipalID = _lPrincipalID, .WarehouseID = _lWarehouseID, .ProductID = _lProductID, .BinLocationID = _lBinIDs(iBin), .Qty = 8, .TransactionQty = 8,
                .TransactionType = StockTransType.STOCKADJUST, .TransactionDate = Now, .DocumentDate = Today, .UserID = Client.Mod_Start.gchlHandler.UserID, .Reference = "Count"}}, _typConnection), Why())
        Next

        ' The order of two lines, as the customer order screen saves it.
        Dim typOrder As New cls_CustomerOrder With {.OrderNo = "COQ" & _iWarehouse, .PrincipalID = _lPrincipalID, .WarehouseID = _lWarehouseID, .OrderDate = Today, .DeliveryDate = Today,
            .DateEntered = Now, .LastUpdated = Now, .DeliveryRequired = YesNoType.No,
            .OperationalStatusID = DBStructure.clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Allocated, _typConnection)}
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = _lProductID, .QtyOrdered = 5, .SOHQuantity = 5})
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "2", .ProductID = _lProductID, .QtyOrdered = 3, .SOHQuantity = 3})
        With _typConnection.dbcConnector
            Assert.True(.BeginTransaction())
            Assert.True(.ExecTransaction(DBStructure.clsCustomerOrder.GetSQL_Insert_CustomerOrder(typOrder, _typConnection)), Why())
            typOrder.ID = .Identity
            Assert.True(DBStructure.clsCustomerOrder.UpdateCustomerOrder(typOrder, False, False, _typConnection, Nothing, True), Why())
            Assert.True(.CommitTransaction())
        End With

        ' Picked on a handheld, the first line from the first bin and the second from the second, no dispatch bin.
        Exec("INSERT INTO [ServerCustomerOrderPick] ([CustomerOrderID], [DispatchBinID], [Notes]) VALUES (@ID, 0, '')", New Hashtable From {{"@ID", typOrder.ID}})
        For iLine As Integer = 0 To 1
            Dim dQty As Double = typOrder.CustomerOrderLines(iLine).QtyOrdered
            Exec("INSERT INTO [ServerCustomerOrderPickBatches] ([CustomerOrderID], [CustomerOrderLineID], [ProductID], [SerialBatch], [BinLocationID], [StockBinLocationID], [GradeID], [NotesID], " &
                 "[QtyOrdered], [QtyPicked], [QtyShipped], [PickedFlag], [CreateSerial], [PackageID], [ScannedFlag], [PickUOMPickedQty], [PickUOMShippedQty], [PickProdAltUOMID]) " &
                 "VALUES (@ID, @LineID, @ProductID, '', @BinID, @BinID, 0, 0, @Qty, @Qty, @Qty, 1, 0, 0, 1, @Qty, @Qty, 0)",
                 New Hashtable From {{"@ID", typOrder.ID}, {"@LineID", typOrder.CustomerOrderLines(iLine).ID}, {"@ProductID", _lProductID}, {"@BinID", _lBinIDs(iLine)}, {"@Qty", dQty}})
        Next
        Queue(eServerQueueReferenceType.CustomerOrder, typOrder.ID, eServerQueueAction.Pick)
        Assert.Equal(8D, CDec(Scalar("SELECT SUM([QtyShipped]) FROM [CustomerOrderLine] WHERE [CustomerOrderID] = @ID", New Hashtable From {{"@ID", typOrder.ID}})))

        ' Despatched: each line out of the bin it was picked from, and the order shows it.
        Queue(eServerQueueReferenceType.CustomerOrder, typOrder.ID, eServerQueueAction.Despatch)
        Assert.Equal({3D, 5D}, {BinStock(_lBinIDs(0)), BinStock(_lBinIDs(1))})
        Dim typDespatched As cls_CustomerOrder = DBStructure.clsCustomerOrder.GetCustomerOrder(typOrder.ID, _typConnection)
        Assert.Equal(DBStructure.clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Despatched, _typConnection), typDespatched.OperationalStatusID)
    End Sub

End Class
