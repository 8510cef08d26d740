Imports Client
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' What the test classes of this project share: the client's start on a new stand-in database of
''' the test folder, and its rows written and read through the client's connection.
''' </summary>
Friend Module TestDatabase

    ''' <summary>
    ''' Starts the client as Mod_Start does on a new database sDatabaseName: its files deleted,
    ''' Server.dat written for this machine, Initialise run and its messages suppressed.
    ''' </summary>
    Friend Sub StartWithNewDatabase(ByVal sDatabaseName As String)
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        For Each sFile As String In {".sqlite", ".sqlite-wal", ".sqlite-shm"}
            File.Delete(Path.Combine(Environment.CurrentDirectory, sDatabaseName & sFile))
        Next
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = sDatabaseName})
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Assert.True(Mod_Start.Initialise())
        gchlHandler.SuppressMessages = True
    End Sub

    ''' <summary>Runs sSQL with its values; the ID it gave.</summary>
    Friend Function Insert(ByVal sSQL As String, Optional ByVal htValues As Hashtable = Nothing) As Long
        Assert.True(gtypConnection.dbcConnector.ExecSQL(sSQL, htValues), "" & gtypConnection.dbcConnector.GetErrorException?.Message)
        Return gtypConnection.dbcConnector.Identity
    End Function

    ''' <summary>The first value of the first row of sSQL.</summary>
    Friend Function Scalar(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As Object
        Return gtypConnection.dbcConnector.GetDataSet(sSQL, "Table", If(htParameters, New Hashtable)).Tables(0).Rows(0)(0)
    End Function

    ''' <summary>The rows of sSQL, each as its values (numbers as decimals) joined by sSeparator.</summary>
    Friend Function ReadLines(ByVal sSQL As String, Optional ByVal sSeparator As String = "|", Optional ByVal htParameters As Hashtable = Nothing) As String()
        Return gtypConnection.dbcConnector.GetDataSet(sSQL, "Table", If(htParameters, New Hashtable)).Tables(0).Rows.Cast(Of DataRow).
            Select(Function(r) String.Join(sSeparator, r.ItemArray.Select(Function(o) If(TypeOf o Is String, o, CStr(CDec(o)))))).ToArray
    End Function

    ''' <summary>
    ''' A warehouse WH1 with the bins aBinCodes, a principal (of the debtor lDebtorID, 0 for none) and
    ''' the product sProductCode kept there, as their screens save them; decQty of it put into the
    ''' first bin by a stock adjustment (none for 0).
    ''' </summary>
    Friend Function AddStockedProduct(ByVal lDebtorID As Long, ByVal sProductCode As String, ByVal decQty As Decimal, ByVal ParamArray aBinCodes() As String) As (PrincipalID As Long, WarehouseID As Long, BinIDs As Long(), ProductID As Long)
        Dim lPrincipalID As Long = Insert("INSERT INTO [WMS_Principal] ([CustomerID]) VALUES (@DebtorID)", New Hashtable From {{"@DebtorID", lDebtorID}})
        Dim lWarehouseID As Long = Insert("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH1', 'WH1')", Nothing)
        Dim lBinIDs As Long() = aBinCodes.Select(Function(sBin) Insert("INSERT INTO [WMS_BinLocation] ([Code], [Description], [WarehouseID]) VALUES (@Code, @Code, @WarehouseID)",
                                                                       New Hashtable From {{"@Code", sBin}, {"@WarehouseID", lWarehouseID}})).ToArray
        Dim lProductID As Long = Insert("INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription]) VALUES (@Code, @Code, @Code)", New Hashtable From {{"@Code", sProductCode}})
        Assert.True(DBStructure.clsProductWarehouse.InsertWMS_ProdWH(gtypConnection, New cls_WMS_ProdWH With {.ProductID = lProductID, .WarehouseID = lWarehouseID, .PrincipalID = lPrincipalID, .Active = YesNoType.Yes}))
        If decQty <> 0 Then
            Assert.True(DBStructure.clsStockAdjustment.SaveStockAdjustment({New cls_WMS_StockTransaction With {
                .PrincipalID = lPrincipalID, .WarehouseID = lWarehouseID, .ProductID = lProductID, .BinLocationID = lBinIDs(0), .Qty = decQty, .TransactionQty = decQty,
                .TransactionType = StockTransType.STOCKADJUST, .TransactionDate = Now, .DocumentDate = Today, .UserID = gchlHandler.UserID, .Reference = "Count"}}, gtypConnection))
        End If
        Return (lPrincipalID, lWarehouseID, lBinIDs, lProductID)
    End Function

    ''' <summary>
    ''' A customer order saved as its screen saves it, in one transaction: the header, the order with
    ''' its lines, then what acnAlso adds (its batch lines, its commitments); typOrder takes its ID.
    ''' </summary>
    Friend Sub SaveCustomerOrder(ByVal typOrder As cls_CustomerOrder, Optional ByVal acnAlso As Action = Nothing)
        With gtypConnection.dbcConnector
            Assert.True(.BeginTransaction())
            Assert.True(.ExecTransaction(DBStructure.clsCustomerOrder.GetSQL_Insert_CustomerOrder(typOrder, gtypConnection)), "" & .GetErrorException?.Message)
            typOrder.ID = .Identity
            Assert.True(DBStructure.clsCustomerOrder.UpdateCustomerOrder(typOrder, False, False, gtypConnection, Nothing, True), "" & .GetErrorException?.Message)
            If acnAlso IsNot Nothing Then acnAlso()
            Assert.True(.CommitTransaction())
        End With
    End Sub

End Module
