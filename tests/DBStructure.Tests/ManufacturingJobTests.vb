Imports Client
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Manufacturing (job 27) on the stand-in, through the client's connection: bills of materials
''' saved as their tree and read back with their sub-assemblies expanded.
''' </summary>
Public Class ManufacturingJobTests

    Public Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        For Each sFile As String In {".sqlite", ".sqlite-wal", ".sqlite-shm"}
            File.Delete(Path.Combine(Environment.CurrentDirectory, "ManufacturingJobTest" & sFile))
        Next
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = "ManufacturingJobTest"})
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Assert.True(Mod_Start.Initialise())
        gchlHandler.SuppressMessages = True
    End Sub

    ''' <summary>A product as the product screen leaves it; bMake marks one that is made here.</summary>
    Private Shared Function AddProduct(ByVal sCode As String, ByVal bMake As Boolean) As Long
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [MakeItem]) VALUES (@Code, @Code, @MakeItem)", New Hashtable From {{"@Code", sCode}, {"@MakeItem", If(bMake, 1, 0)}}))
            Return .Identity
        End With
    End Function

    ''' <summary>A new process line as the BOM screen's tree hands it over: ID a temporary number.</summary>
    Private Shared Function NewProcess(ByVal lTempID As Long, ByVal lParentID As Long, ByVal lProductID As Long, ByVal decQty As Decimal, Optional ByVal lOtherBOMID As Long = 0) As cls_MFG_BOMProcess
        Return New cls_MFG_BOMProcess With {.ID = lTempID, .ParentID = lParentID, .TopLevel = If(lParentID = 0, 1, 0), .SortingPosition = lTempID,
                                            .ProductID = lProductID, .Quantity = decQty, .OtherBOMID = lOtherBOMID, ._IsNew = True}
    End Function

    <Fact>
    Public Sub BillOfMaterials_SavesItsTree_AndReadsBackWithSubAssembliesScaled()
        Dim lChair As Long = AddProduct("CHAIR", True)
        Dim lFrame As Long = AddProduct("FRAME", True)
        Dim lLeg As Long = AddProduct("LEG", False)
        Dim lScrew As Long = AddProduct("SCREW", False)
        Dim lSeat As Long = AddProduct("SEAT", False)

        ' The frame: four legs under its top line, and eight screws hung on the top line by -1.
        Dim typFrame As New cls_MFG_BOM With {.Name = "FRAME", .ProductID = lFrame, .DefaultEntry = 1,
            .Processes = {NewProcess(1, 0, lFrame, 1), NewProcess(2, 1, lLeg, 4), NewProcess(3, -1, lScrew, 8)}}
        Assert.True(DBStructure.clsBOM.InsertMFG_BOM(typFrame, gtypConnection))
        Dim lFrameTop As Long = typFrame.Processes(0).ID
        Dim dtsFrame As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [ProductID], [ParentID] FROM [MFG_BOMProcess] WHERE [BOMID] = @BOMID ORDER BY [SortingPosition]", "Table", New Hashtable From {{"@BOMID", typFrame.ID}})
        Assert.Equal({"0", lFrameTop.ToString, lFrameTop.ToString}, dtsFrame.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("ParentID").ToString))

        ' The chair: two frames (the frame's BOM nested in) and a seat.
        Dim typChair As New cls_MFG_BOM With {.Name = "CHAIR", .ProductID = lChair, .DefaultEntry = 1,
            .Processes = {NewProcess(1, 0, lChair, 1), NewProcess(2, 1, lFrame, 2, typFrame.ID), NewProcess(3, 1, lSeat, 1)}}
        Assert.True(DBStructure.clsBOM.InsertMFG_BOM(typChair, gtypConnection))

        Dim typRead As cls_MFG_BOM = DBStructure.clsBOM.GetMFG_BOM(" WHERE [ID] = " & typChair.ID, False, gtypConnection)
        Assert.Equal(1, typRead.Version)
        Assert.Equal({lChair, lFrame, lLeg, lScrew, lSeat}, typRead.Processes.Select(Function(p) p.ProductID))
        Assert.Equal({1D, 2D, 8D, 16D, 1D}, typRead.Processes.Select(Function(p) p.SOHQuantity))

        ' A second frame BOM as default: the next version, and the first is no longer the default.
        Dim typFrame2 As New cls_MFG_BOM With {.Name = "FRAME", .ProductID = lFrame, .DefaultEntry = 1, .Processes = {NewProcess(1, 0, lFrame, 1)}}
        Assert.True(DBStructure.clsBOM.InsertMFG_BOM(typFrame2, gtypConnection))
        Assert.Equal(2, DBStructure.clsBOM.GetBOMHeader(typFrame2.ID, gtypConnection).Version)
        Assert.Equal(0, DBStructure.clsBOM.GetBOMHeader(typFrame.ID, gtypConnection).DefaultEntry)
        Assert.Equal(typFrame2.ID, DBStructure.clsBOM.GetDefaultBOMID(lFrame, gtypConnection))
    End Sub

End Class
