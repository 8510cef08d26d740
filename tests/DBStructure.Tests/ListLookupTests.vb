Imports Client
Imports DBStructure
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Jobs that look list rows up by their enum value (clsParamVar.GetID / GetEnum on the list's
''' NumField1), each on a new stand-in database of its own with the seed user logged in: an invoiced
''' stock order left unpriced.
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

    <Fact>
    Public Sub InvoicedStockOrder_IsNotPricedAgain()
        StartWithNewDatabase("ListLookupStockOrderTest")
        ' The server's repricing: an order still entered passes the check (and stops at its missing
        ' pricing code, silently); an invoiced one is refused there, and the refusal is logged.
        Dim typPricing As New StockOrder(gtypConnection)
        Assert.False(typPricing.Calculate(New cls_StockOrder With {.FinancialStatusID = clsParamVar.GetID(gtypConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Entered)}))
        Assert.DoesNotContain("clsWarehousePricing_StockOrder_1", gchlHandler.GetMessageHistory())
        Assert.False(typPricing.Calculate(New cls_StockOrder With {.FinancialStatusID = clsParamVar.GetID(gtypConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Invoiced)}))
        Assert.Contains("clsWarehousePricing_StockOrder_1", gchlHandler.GetMessageHistory())
    End Sub

End Class
