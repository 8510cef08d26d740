' Reads and saves products' stock records per warehouse and principal. GetSQL_WMS_ProdWH builds
' the one query that every reader uses. The GetWMS_ProdWH overloads and the ID and validity
' lookups all go through the sWhere overload, which fills a cls_WMS_ProdWH from the first row
' through Fill_WMS_ProdWH. A missing record, a failed query and an exception all come back as a
' blank record with ID 0. For writes, Columns_WMS_ProdWH turns a record into a map of column to
' value, and SaveRecord hands that map to clsCustomerOrderLine.SaveColumns, asking for an insert
' with ID 0 and an update otherwise.
Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' A product's stock record per warehouse and principal ([WMS_ProdWH]; PrincipalID -1 is the
''' warehouse's own stock): its stock figures, reorder settings and default bin.
''' </summary>
Public Class clsProductWarehouse

    ''' <summary>
    ''' The SELECT of the records; with bIncludeDescriptions the product, warehouse and principal
    ''' codes and descriptions come too. sCondition (its own WHERE) may name [WMS_ProdWH]'s columns.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProdWH(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bIncludeDescriptions As Boolean = False) As String
        ' The select is wrapped in a derived table that keeps the name [WMS_ProdWH]. This lets
        ' sCondition filter or sort on the description aliases as well as the table's own columns,
        ' written the same way whether or not descriptions are joined.
        Dim sSQL As String = " SELECT * FROM ( SELECT [WMS_ProdWH].* "
        If bIncludeDescriptions Then
            ' The joined columns are aliased so their names can't clash with [WMS_ProdWH].* inside
            ' the derived table, whose column names must be unique.
            sSQL &= ", [Product].[Code] AS [ProductCode], [Product].[LongDescription] AS [ProductDescription], [Product].[CustomerID] AS [ProductCustomerID] "
            sSQL &= ", [WMS_Warehouse].[Code] AS [WarehouseCode], [WMS_Warehouse].[Description] AS [WarehouseDescription] "
            sSQL &= ", [Debtor].[DebtorNo] AS [PrincipalCode], [Debtor].[DebtorName] AS [PrincipalDescription] "
        End If
        sSQL &= " FROM [WMS_ProdWH] "
        If bIncludeDescriptions Then
            ' LEFT JOINs keep a record whose product, warehouse or principal has no match. Its
            ' description columns then come back NULL, and Fill_WMS_ProdWH leaves those members
            ' unchanged.
            sSQL &= " LEFT JOIN [Product] ON [Product].[ID] = [WMS_ProdWH].[ProductID] "
            sSQL &= " LEFT JOIN [WMS_Warehouse] ON [WMS_Warehouse].[ID] = [WMS_ProdWH].[WarehouseID] "
            ' The principal's code and name come from its customer in [Debtor], reached through
            ' [WMS_Principal].CustomerID.
            sSQL &= " LEFT JOIN [WMS_Principal] ON [WMS_Principal].[ID] = [WMS_ProdWH].[PrincipalID] "
            sSQL &= " LEFT JOIN [Debtor] ON [Debtor].[ID] = [WMS_Principal].[CustomerID] "
        End If
        ' sCondition is appended as it stands, so it must carry its own WHERE or ORDER BY. An
        ' empty string returns every record.
        sSQL &= " ) AS [WMS_ProdWH] " & sCondition
        Return sSQL
    End Function

    ''' <summary>The first record sWhere selects; a blank one (ID 0) when none does.</summary>
    Public Shared Function GetWMS_ProdWH(ByVal typConnection As IConnectionVars, ByVal sWhere As String, Optional ByVal bIncludeDescriptions As Boolean = False, Optional ByVal htParameters As Hashtable = Nothing) As cls_WMS_ProdWH
        ' The record stays blank (ID 0) unless a row is read, so callers test ID to tell found
        ' from not found. A failed query and an exception are reported first, then give the same
        ' blank record.
        Dim typProdWH As New cls_WMS_ProdWH
        Try
            ' htParameters supplies the @ values that sWhere names; Nothing serves for a condition
            ' with none.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_WMS_ProdWH(typConnection, sWhere, bIncludeDescriptions), "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' Error means the query failed: the connector's last exception is reported. True,
                ' an empty result, leaves the record blank without a report.
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    ' Only the first row is used, so a condition that selects several records
                    ' needs an ORDER BY to make the choice fixed.
                    Fill_WMS_ProdWH(typProdWH, dtsDataset.Tables(0).Rows(0))
                    ' This overrides any OrigBinLocationID that the fill read, so the record
                    ' remembers the bin it was loaded with, whatever BinLocationID is set to
                    ' later.
                    typProdWH._OrigBinLocationID = typProdWH.BinLocationID
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdWH
    End Function

    ''' <summary>The record with this ID.</summary>
    Public Shared Function GetWMS_ProdWH(ByVal typConnection As IConnectionVars, ByVal lProdWHID As Long, Optional ByVal bIncludeDescriptions As Boolean = False) As cls_WMS_ProdWH
        Return GetWMS_ProdWH(typConnection, " WHERE [ID] = @ID", bIncludeDescriptions, New Hashtable From {{"@ID", lProdWHID}})
    End Function

    ''' <summary>The record of the product in the warehouse for the principal.</summary>
    Public Shared Function GetWMS_ProdWH(ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_ProdWH
        ' All three keys must match exactly, so PrincipalID -1 finds only the warehouse's own
        ' stock.
        Return GetWMS_ProdWH(typConnection, " WHERE [WarehouseID] = @WarehouseID AND [PrincipalID] = @PrincipalID AND [ProductID] = @ProductID", False, New Hashtable From {{"@WarehouseID", lWarehouseID}, {"@PrincipalID", lPrincipalID}, {"@ProductID", lProductID}})
    End Function

    ''' <summary>The ID of the product's record in the warehouse for the principal (0 when none).</summary>
    Public Shared Function GetWMS_ProdWHID(ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As Long
        ' A missing record, a failed query and an exception all give 0.
        Return GetWMS_ProdWH(lWarehouseID, lPrincipalID, lProductID, typConnection).ID
    End Function

    ''' <summary>
    ''' The ID of the product's record in the warehouse for the principal, or for any principal
    ''' when lPrincipalID is 0 (0 when none).
    ''' </summary>
    Public Shared Function GetProdWHID(ByVal typConnection As IConnectionVars, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lPrincipalID As Long) As Long
        Dim sWhere As String = " WHERE [WarehouseID] = @WarehouseID AND [ProductID] = @ProductID"
        ' With lPrincipalID 0, any principal matches and ORDER BY [ID] takes the lowest ID. For
        ' example, records 12 (principal 5) and 7 (principal -1) give 7. @PrincipalID is still
        ' sent even when the SQL does not name it.
        If lPrincipalID <> 0 Then sWhere &= " AND [PrincipalID] = @PrincipalID"
        Return GetWMS_ProdWH(typConnection, sWhere & " ORDER BY [ID] ", False, New Hashtable From {{"@WarehouseID", lWarehouseID}, {"@ProductID", lProductID}, {"@PrincipalID", lPrincipalID}}).ID
    End Function

    ''' <summary>Whether the warehouse holds a record of the product (active ones only unless bIncludeInactive).</summary>
    Public Shared Function IsValidProductInProdWH(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bIncludeInactive As Boolean = False) As Boolean
        Dim sWhere As String = " WHERE [WarehouseID] = @WarehouseID AND [ProductID] = @ProductID"
        ' The Yes value is written into the SQL as its integer.
        If Not bIncludeInactive Then sWhere &= " AND [Active] = " & CInt(YesNoType.Yes)
        ' The product is valid when a record is found (ID above 0); a failed query also gives
        ' False.
        Return GetWMS_ProdWH(typConnection, sWhere, False, New Hashtable From {{"@WarehouseID", lWarehouseID}, {"@ProductID", lProductID}}).ID > 0
    End Function

    ''' <summary>The product's stock in the warehouse that carries a grade (the bins' SOHQty of GradeID above 0).</summary>
    Public Shared Function getGradedQty(ByVal lWarehouseID As Long, ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As Decimal
        Try
            ' Bins with GradeID 0 count as ungraded and are left out, and so are bins with GradeID
            ' NULL, since NULL > 0 is not true.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet("SELECT SUM(SOHQty) AS GradedQty FROM WMS_ProdWHBatchBin WHERE WarehouseID = @WarehouseID" &
                                                                              " AND ProductID = @ProductID AND GradeID > 0", "Table", New Hashtable From {{"@WarehouseID", lWarehouseID}, {"@ProductID", lProductID}})
            ' SUM over no rows still returns one row, holding NULL. Its text is empty and Val
            ' turns that into 0, so a product with no graded stock gives 0. A failed query or an
            ' exception also returns 0.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType._False Then Return CDec(Val(dtsDataset.Tables(0).Rows(0).Item("GradedQty").ToString))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Inserts the record (bInsert) or updates it by ID, inside the caller's open transaction when
    ''' bWithinTxn; the new record takes its ID. With bSetDates, DateCreated (new records) and
    ''' LastUpdated take the time. False on a failure (reported unless bSilent).
    ''' </summary>
    Private Shared Function SaveRecord(ByVal typProdWH As cls_WMS_ProdWH, ByVal typConnection As IConnectionVars, ByVal bInsert As Boolean, ByVal bWithinTxn As Boolean,
                                       ByVal bSetDates As Boolean, ByVal bSilent As Boolean) As Boolean
        ' The dates are set before the column map is built, so they are the values saved. Now is
        ' the client machine's time. Without bSetDates, the record's own dates are written
        ' unchanged.
        If bSetDates Then
            typProdWH.LastUpdated = Now
            If bInsert Then typProdWH.DateCreated = Now
        End If
        ' ID 0 asks SaveColumns for an insert, and any other ID asks for an update of that row. A
        ' returned ID above 0 counts as success.
        Dim lID As Long = clsCustomerOrderLine.SaveColumns(Columns_WMS_ProdWH(typProdWH), "WMS_ProdWH", If(bInsert, 0, typProdWH.ID), Nothing, typConnection, bWithinTxn)
        Dim bOK As Boolean = (lID > 0)
        ' After an insert the object carries its new ID, so a later save of the same object
        ' updates instead of inserting again.
        If bOK Then typProdWH.ID = lID
        ' bSilent only hushes a save that returned no ID. SaveRecord has no Try, so its exceptions
        ' reach the public callers, whose Catch reports them whatever bSilent says.
        If Not bOK AndAlso Not bSilent Then typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Return bOK
    End Function

    ''' <summary>Inserts the record (see SaveRecord for the flags).</summary>
    Public Shared Function InsertWMS_ProdWH(ByVal typConnection As IConnectionVars, ByVal typProdWH As cls_WMS_ProdWH, Optional ByVal bWithinTxn As Boolean = False,
                                            Optional ByVal bSetDates As Boolean = True, Optional ByVal bSilent As Boolean = False) As Boolean
        Try
            Return SaveRecord(typProdWH, typConnection, True, bWithinTxn, bSetDates, bSilent)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Saves the records: a record with no ID is inserted unless the warehouse already holds the
    ''' product for the principal (then that record is updated), the others are updated. Inside the
    ''' caller's transaction when bWithinTxn. False on the first failure.
    ''' </summary>
    Public Shared Function SaveProductWarehouses(ByVal typProdWHs As cls_WMS_ProdWH(), ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False,
                                                 Optional ByVal bSilent As Boolean = False) As Boolean
        Try
            For Each typProdWH As cls_WMS_ProdWH In typProdWHs
                ' A record with ID 0 is first looked up by warehouse, principal and product, and a
                ' match makes it an update rather than a second record for the same keys. For
                ' example, a new record for product 40 in warehouse 2, principal -1, where record
                ' 15 already holds those keys, is saved over 15 and comes back with ID 15.
                If typProdWH.ID = 0 Then typProdWH.ID = GetWMS_ProdWHID(typProdWH.WarehouseID, typProdWH.PrincipalID, typProdWH.ProductID, typConnection)
                ' The loop returns at the first failure. Records saved before it are not undone
                ' here; within bWithinTxn that is left to the caller's transaction. LastUpdated is
                ' always stamped, and DateCreated is stamped on inserts.
                If Not SaveRecord(typProdWH, typConnection, typProdWH.ID = 0, bWithinTxn, True, bSilent) Then Return False
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fills the cls_WMS_ProdWH from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_WMS_ProdWH(ByVal typProdWH As cls_WMS_ProdWH, ByVal row As DataRow)
        ' Each member is guarded by HasValue, so the same fill serves rows with or without the
        ' description columns and rows holding NULLs. A member whose column is absent or empty
        ' keeps its value, such as ID 0 on a new record.
        With typProdWH
            If clsCustomerOrderLine.HasValue(row, "ID") Then .ID = CLng(row("ID"))
            If clsCustomerOrderLine.HasValue(row, "PrincipalID") Then .PrincipalID = CLng(row("PrincipalID"))
            If clsCustomerOrderLine.HasValue(row, "ProductID") Then .ProductID = CLng(row("ProductID"))
            If clsCustomerOrderLine.HasValue(row, "WarehouseID") Then .WarehouseID = CLng(row("WarehouseID"))
            If clsCustomerOrderLine.HasValue(row, "SOHQty") Then .SOHQty = CDbl(row("SOHQty"))
            If clsCustomerOrderLine.HasValue(row, "CommittedQty") Then .CommittedQty = CDbl(row("CommittedQty"))
            If clsCustomerOrderLine.HasValue(row, "MFGCommittedQty") Then .MFGCommittedQty = CDbl(row("MFGCommittedQty"))
            If clsCustomerOrderLine.HasValue(row, "FcstCommittedQty") Then .FcstCommittedQty = CDbl(row("FcstCommittedQty"))
            If clsCustomerOrderLine.HasValue(row, "OnOrderQty") Then .OnOrderQty = CDbl(row("OnOrderQty"))
            If clsCustomerOrderLine.HasValue(row, "MFGOnOrderQty") Then .MFGOnOrderQty = CDbl(row("MFGOnOrderQty"))
            If clsCustomerOrderLine.HasValue(row, "FcstOnOrderQty") Then .FcstOnOrderQty = CDbl(row("FcstOnOrderQty"))
            If clsCustomerOrderLine.HasValue(row, "InTransitQty") Then .InTransitQty = CDbl(row("InTransitQty"))
            If clsCustomerOrderLine.HasValue(row, "MinStockLevel") Then .MinStockLevel = CDbl(row("MinStockLevel"))
            If clsCustomerOrderLine.HasValue(row, "MinStockLevelDays") Then .MinStockLevelDays = CDbl(row("MinStockLevelDays"))
            If clsCustomerOrderLine.HasValue(row, "MaxStockLevel") Then .MaxStockLevel = CDbl(row("MaxStockLevel"))
            If clsCustomerOrderLine.HasValue(row, "DateCreated") Then .DateCreated = CDate(row("DateCreated"))
            If clsCustomerOrderLine.HasValue(row, "DateLastMovement") Then .DateLastMovement = CDate(row("DateLastMovement"))
            If clsCustomerOrderLine.HasValue(row, "DateLastStocktake") Then .DateLastStocktake = CDate(row("DateLastStocktake"))
            If clsCustomerOrderLine.HasValue(row, "MinOrderQty") Then .MinOrderQty = CDbl(row("MinOrderQty"))
            If clsCustomerOrderLine.HasValue(row, "OrderMultiple") Then .OrderMultiple = CDbl(row("OrderMultiple"))
            If clsCustomerOrderLine.HasValue(row, "LeadTime") Then .LeadTime = CLng(row("LeadTime"))
            If clsCustomerOrderLine.HasValue(row, "LastUpdated") Then .LastUpdated = CDate(row("LastUpdated"))
            If clsCustomerOrderLine.HasValue(row, "BinLocationID") Then .BinLocationID = CLng(row("BinLocationID"))
            If clsCustomerOrderLine.HasValue(row, "StocktakeQty") Then .StocktakeQty = CDbl(row("StocktakeQty"))
            If clsCustomerOrderLine.HasValue(row, "WIPQty") Then .WIPQty = CDbl(row("WIPQty"))
            If clsCustomerOrderLine.HasValue(row, "BinMinCapacity") Then .BinMinCapacity = CDec(row("BinMinCapacity"))
            ' UseDefaultBinOnly and Active go through Val of their text, so any numeric column
            ' type yields the enum value. Text that does not start with a number gives 0.
            If clsCustomerOrderLine.HasValue(row, "UseDefaultBinOnly") Then .UseDefaultBinOnly = CType(CInt(Val(row("UseDefaultBinOnly").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "ReceiptBinLocationID") Then .ReceiptBinLocationID = CLng(row("ReceiptBinLocationID"))
            If clsCustomerOrderLine.HasValue(row, "Active") Then .Active = CType(CInt(Val(row("Active").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "GradedSOHQty") Then .GradedSOHQty = CDec(row("GradedSOHQty"))
            If clsCustomerOrderLine.HasValue(row, "ReservedQty") Then .ReservedQty = CDec(row("ReservedQty"))
            If clsCustomerOrderLine.HasValue(row, "GradedReservedQty") Then .GradedReservedQty = CDec(row("GradedReservedQty"))
            If clsCustomerOrderLine.HasValue(row, "BinStorageType") Then .BinStorageType = CInt(row("BinStorageType"))
            If clsCustomerOrderLine.HasValue(row, "FcstAvgDailyUseMFG") Then .FcstAvgDailyUseMFG = CDec(row("FcstAvgDailyUseMFG"))
            If clsCustomerOrderLine.HasValue(row, "FcstAvgDailyUseSales") Then .FcstAvgDailyUseSales = CDec(row("FcstAvgDailyUseSales"))
            If clsCustomerOrderLine.HasValue(row, "CycleCountCategoryID") Then .CycleCountCategoryID = CLng(row("CycleCountCategoryID"))
            ' This is read when present, but GetWMS_ProdWH then overwrites it with the loaded
            ' BinLocationID.
            If clsCustomerOrderLine.HasValue(row, "OrigBinLocationID") Then ._OrigBinLocationID = CLng(row("OrigBinLocationID"))
            If clsCustomerOrderLine.HasValue(row, "PrincipalCode") Then ._PrincipalCode = row("PrincipalCode").ToString
            If clsCustomerOrderLine.HasValue(row, "PrincipalDescription") Then ._PrincipalDescription = row("PrincipalDescription").ToString
            If clsCustomerOrderLine.HasValue(row, "ProductCode") Then ._ProductCode = row("ProductCode").ToString
            If clsCustomerOrderLine.HasValue(row, "ProductDescription") Then ._ProductDescription = row("ProductDescription").ToString
            If clsCustomerOrderLine.HasValue(row, "WarehouseCode") Then ._WarehouseCode = row("WarehouseCode").ToString
            If clsCustomerOrderLine.HasValue(row, "WarehouseDescription") Then ._WarehouseDescription = row("WarehouseDescription").ToString
            If clsCustomerOrderLine.HasValue(row, "ProductCustomerID") Then ._ProductCustomerID = CLng(row("ProductCustomerID"))
            ' A Guid value is taken as it is, and anything else is parsed from its text. Text that
            ' is not a GUID throws, and with no Try here the exception goes to the caller's
            ' handler.
            If clsCustomerOrderLine.HasValue(row, "GUID") Then .GUID = If(TypeOf row("GUID") Is Guid, DirectCast(row("GUID"), Guid), New Guid(row("GUID").ToString))
            If clsCustomerOrderLine.HasValue(row, "VersionNo") Then .VersionNo = CLng(row("VersionNo"))
        End With
    End Sub

    ''' <summary>
    ''' The columns the cls_WMS_ProdWH is saved to, column by column: each stored member (not ID, not the
    ''' looked-up ones with a leading underscore) under its own name.
    ''' </summary>
    Private Shared Function Columns_WMS_ProdWH(ByVal typProdWH As cls_WMS_ProdWH) As Dictionary(Of String, Object)
        ' ID is left out because SaveRecord passes it separately. GUID, VersionNo and the
        ' underscore members are left out too, so Fill reads them but a save never writes them.
        ' Enums are stored as integers, and each key must be a [WMS_ProdWH] column name.
        Return New Dictionary(Of String, Object) From {
            {"PrincipalID", typProdWH.PrincipalID},
            {"ProductID", typProdWH.ProductID},
            {"WarehouseID", typProdWH.WarehouseID},
            {"SOHQty", typProdWH.SOHQty},
            {"CommittedQty", typProdWH.CommittedQty},
            {"MFGCommittedQty", typProdWH.MFGCommittedQty},
            {"FcstCommittedQty", typProdWH.FcstCommittedQty},
            {"OnOrderQty", typProdWH.OnOrderQty},
            {"MFGOnOrderQty", typProdWH.MFGOnOrderQty},
            {"FcstOnOrderQty", typProdWH.FcstOnOrderQty},
            {"InTransitQty", typProdWH.InTransitQty},
            {"MinStockLevel", typProdWH.MinStockLevel},
            {"MinStockLevelDays", typProdWH.MinStockLevelDays},
            {"MaxStockLevel", typProdWH.MaxStockLevel},
            {"DateCreated", typProdWH.DateCreated},
            {"DateLastMovement", typProdWH.DateLastMovement},
            {"DateLastStocktake", typProdWH.DateLastStocktake},
            {"MinOrderQty", typProdWH.MinOrderQty},
            {"OrderMultiple", typProdWH.OrderMultiple},
            {"LeadTime", typProdWH.LeadTime},
            {"LastUpdated", typProdWH.LastUpdated},
            {"BinLocationID", typProdWH.BinLocationID},
            {"StocktakeQty", typProdWH.StocktakeQty},
            {"WIPQty", typProdWH.WIPQty},
            {"BinMinCapacity", typProdWH.BinMinCapacity},
            {"UseDefaultBinOnly", CInt(typProdWH.UseDefaultBinOnly)},
            {"ReceiptBinLocationID", typProdWH.ReceiptBinLocationID},
            {"Active", CInt(typProdWH.Active)},
            {"GradedSOHQty", typProdWH.GradedSOHQty},
            {"ReservedQty", typProdWH.ReservedQty},
            {"GradedReservedQty", typProdWH.GradedReservedQty},
            {"BinStorageType", typProdWH.BinStorageType},
            {"FcstAvgDailyUseMFG", typProdWH.FcstAvgDailyUseMFG},
            {"FcstAvgDailyUseSales", typProdWH.FcstAvgDailyUseSales},
            {"CycleCountCategoryID", typProdWH.CycleCountCategoryID}}
    End Function

End Class
