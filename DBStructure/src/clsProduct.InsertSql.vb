' Builds one T-SQL batch, as a string, that inserts a single product row from a cls_Product
' entity; the function itself executes nothing. The batch can begin with a caller-supplied
' fragment that must define @ProductCode. It then declares @FileMakerID and sets it either to one
' more than the table's current maximum or to the entity's own value, and ends with one INSERT.
' String values pass through the connection's Str2SQL, dates through Date2SQL, and the remaining
' properties are joined in with VB's default string conversion. If any exception occurs, the error
' is reported through the connection's handler and a stored-procedure call is returned in place of
' the insert.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports System.Timers

Partial Public Class clsProduct
    Implements AdvancedTextBox.iGetDetails

    Public Shared Function GetSQL_Insert_Product(ByVal typProduct As LANTAVIA.Entities.cls_Product, ByVal sImageName As String, ByVal AutoIncrementFileMakerID As Boolean, _
                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sProductCodeSQL As String) As String
        ' The text is built up by appending, so it starts empty; the prepended fragment and the
        ' variable setup go in before the INSERT.
        Dim sSQL As String
        sSQL = ""
        ' Any exception raised while reading entity properties or formatting values lands in the
        ' Catch below, so the caller always gets a string back and never an exception.
        Try
            With typProduct


                ' The caller's fragment is placed first so that whatever it declares, @ProductCode
                ' included, already exists when the VALUES list refers to it further down. A
                ' trailing newline keeps it apart from the DECLARE that follows.
                If sProductCodeSQL <> "" Then
                    sSQL = sSQL & sProductCodeSQL & vbNewLine
                End If
                
                ' BIGINT holds the external ID in both branches below, so the literal or the
                ' computed maximum ends up as the same type before it reaches the
                ' FileMakerExternalID column.
                sSQL = sSQL & " DECLARE @FileMakerID BIGINT " & vbNewLine
                ' The new ID is computed inside the same batch as the INSERT. With
                ' AutoIncrementFileMakerID set, the next value is taken from the table at run time
                ' and not from the entity.
                If AutoIncrementFileMakerID Then
                    ' ISNULL covers an empty table: MAX returns NULL there, so the result is 0 + 1
                    ' = 1. If the current highest FileMakerExternalID is 41, the new row gets 42.
                    sSQL = sSQL & " SET @FileMakerID = ISNULL((SELECT MAX(FileMakerExternalID) FROM [Product]),0) + 1 " & vbNewLine
                Else
                    ' The entity's value goes in as a literal through ToString. For example, a
                    ' FileMakerExternalID of 1005 produces "SET @FileMakerID = 1005".
                    sSQL = sSQL & " SET @FileMakerID = " & .FileMakerExternalID.ToString & vbNewLine
                End If

                'insert

                sSQL = sSQL & " " & vbNewLine
                ' This column list and the VALUES list below are matched only by position. There
                ' are 136 columns and 136 values, so adding, removing or reordering a column means
                ' making the same change at the same spot in the VALUES section.
                sSQL = sSQL & " INSERT INTO [Product] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [PrincipalID] "
                sSQL = sSQL & ", [Code] "
                sSQL = sSQL & ", [LongDescription] "
                sSQL = sSQL & ", [ShortDescription] "
                sSQL = sSQL & ", [ProductGroupID] "
                sSQL = sSQL & ", [ProductTypeID] "
                sSQL = sSQL & ", [DGClassID] "
                sSQL = sSQL & ", [DGSubClassID]"
                sSQL = sSQL & ", [DGPackGroupID] "
                sSQL = sSQL & ", [DGShippingDesc] "
                sSQL = sSQL & ", [DGUNIDNumber] "
                sSQL = sSQL & ", [DGUNIDNumberID] "
                sSQL = sSQL & ", [TraceabilityID] "
                sSQL = sSQL & ", [NonInventoryItem] "
                sSQL = sSQL & ", [NonSaleableItem] "
                sSQL = sSQL & ", [BuyItem] "
                sSQL = sSQL & ", [MakeItem] "
                sSQL = sSQL & ", [SOH_UOMID] "
                sSQL = sSQL & ", [Purchase_UOMID] "
                sSQL = sSQL & ", [Storage_UOMID] "
                sSQL = sSQL & ", [Sales_UOMID] "
                sSQL = sSQL & ", [Shipping_UOMID] "
                sSQL = sSQL & ", [TaxRateID] "
                sSQL = sSQL & ", [PackSize] "
                sSQL = sSQL & ", [CostPrice] "
                sSQL = sSQL & ", [KiloPriced] "
                sSQL = sSQL & ", [FIFOAlertDays] "
                sSQL = sSQL & ", [Notes] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [DGEPGNumber] "
                sSQL = sSQL & ", [DGPackTypeUOMID] "
                sSQL = sSQL & ", [DateCreated] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [ProductImage] "
                sSQL = sSQL & ", [FlashPoint] "
                sSQL = sSQL & ", [Hazchem] "
                sSQL = sSQL & ", [SDSEffectiveDate] "
                sSQL = sSQL & ", [IMDGCodePageNo] "
                sSQL = sSQL & ", [ProtectionID] "
                sSQL = sSQL & ", [PoisonSchedule] "
                sSQL = sSQL & ", [ContainerType] "
                sSQL = sSQL & ", [SpecificGravity] "
                sSQL = sSQL & ", [ExciseDutyID] "
                sSQL = sSQL & ", [LastCostDate] "
                sSQL = sSQL & ", [LastPurchaseCost] "
                sSQL = sSQL & ", [LastPurchaseDate] "
                sSQL = sSQL & ", [LastLabourCost] "
                sSQL = sSQL & ", [LastOverheadCost] "
                sSQL = sSQL & ", [LastMaterialCost] "
                sSQL = sSQL & ", [LastExternalProcCost] "
                sSQL = sSQL & ", [LastPackagingCost] "
                sSQL = sSQL & ", [LastProductionDate] "
                sSQL = sSQL & ", [LastLandedCost] "
                sSQL = sSQL & ", [FormulaID] "
                sSQL = sSQL & ", [CustomerID] "
                sSQL = sSQL & ", [AlwaysPackaged] "
                sSQL = sSQL & ", [ShelfLifeInterval] "
                sSQL = sSQL & ", [ShelfLifeIntervalID] "
                sSQL = sSQL & ", [MfgDateRequired] "
                sSQL = sSQL & ", [Wastage] "
                sSQL = sSQL & ", [RcptTestInterval] "
                sSQL = sSQL & ", [RcptTestIntervalID] "
                sSQL = sSQL & ", [LastRcptTestDate] "
                sSQL = sSQL & ", [COARequired] "
                sSQL = sSQL & ", [MandQARelease] "
                sSQL = sSQL & ", [ReceiptQuSetID] "
                sSQL = sSQL & ", [CompletionQuSetID] "
                sSQL = sSQL & ", [DespatchQuSetID] "
                sSQL = sSQL & ", [NoMixedPackages] "
                sSQL = sSQL & ", [QATestInterval] "
                sSQL = sSQL & ", [PurchaserID] "
                sSQL = sSQL & ", [CostMethodID] "
                sSQL = sSQL & ", [PackagePrefixID] "
                sSQL = sSQL & ", [BatchStartQuSetID] "
                sSQL = sSQL & ", [BatchFinishQuSetID] "
                sSQL = sSQL & ", [BatchIntervalQuSetID] "
                sSQL = sSQL & ", [ShiftStartQuSetID] "
                sSQL = sSQL & ", [ShiftFinishQuSetID] "
                sSQL = sSQL & ", [BatchIssueQuSetID] "
                sSQL = sSQL & ", [ServingSize] "
                sSQL = sSQL & ", [PosRelDateFormatID] "
                sSQL = sSQL & ", [IsPrototypeFlag] "
                sSQL = sSQL & ", [PurchasingOfficerID] "
                sSQL = sSQL & ", [PurchasingMethodID] "
                sSQL = sSQL & ", [ReplenishMethodID] "
                sSQL = sSQL & ", [SundryItem] "
                sSQL = sSQL & ", [CreatedByID] "
                sSQL = sSQL & ", [UpdatedByID] "
                sSQL = sSQL & ", [SalesNotes] "
                sSQL = sSQL & ", [SalesDescription] "
                sSQL = sSQL & ", [FileMakerExternalID] "
                sSQL = sSQL & ", [ProductLineID] "
                sSQL = sSQL & ", [ProductSeriesID] "
                sSQL = sSQL & ", [InwardScanTypeID] "
                sSQL = sSQL & ", [OutwardScanTypeID] "
                sSQL = sSQL & ", [StocktakeScanTypeID] "
                sSQL = sSQL & ", [MovementScanTypeID] "
                sSQL = sSQL & ", [FreeStorageDays] "
                sSQL = sSQL & ", [SerialBatchLength] "
                sSQL = sSQL & ", [StorageProdGroupID] "
                sSQL = sSQL & ", [DefaultSalesOrderTypeID] "
                sSQL = sSQL & ", [ProductSalesGroupID] "
                sSQL = sSQL & ", [ProductFinanceGroupID] "
                sSQL = sSQL & ", [PriorityReleaseFlag] "
                sSQL = sSQL & ", [IsKitProduct] "
                sSQL = sSQL & ", [IsKitAssembledPrePick] "
                sSQL = sSQL & ", [KitDescription] "
                sSQL = sSQL & ", [WEBBodyText] "
                sSQL = sSQL & ", [CycleCountCategoryID] "
                sSQL = sSQL & ", [AcceptableCountVariance] "
                sSQL = sSQL & ", [WMSProductID] "
                sSQL = sSQL & ", [ProductColourObjectID] "
                sSQL = sSQL & ", [ProductColourObjectID2] "
                sSQL = sSQL & ", [ProductColourObjectID3] "
                sSQL = sSQL & ", [ProductMaterialID] "
                sSQL = sSQL & ", [ProductColourID] "
                sSQL = sSQL & ", [MFGProgrammingCode] "
                sSQL = sSQL & ", [ProductStatsGroupID] "
                sSQL = sSQL & ", [IsAccessoryKit] "
                sSQL = sSQL & ", [ProductSizeID] "
                sSQL = sSQL & ", [ProductStyleID] "
                sSQL = sSQL & ", [DepartmentID] "
                sSQL = sSQL & ", [useMFGProductGrainOrientation] "
                sSQL = sSQL & ", [WeightTowball] "
                sSQL = sSQL & ", [WeightTare] "
                sSQL = sSQL & ", [WeightLoading] "
                sSQL = sSQL & ", [IncludeSlipSheet] "
                sSQL = sSQL & ", [Capacity] "
                sSQL = sSQL & ", [CombustibleID] "
                sSQL = sSQL & ", [SDSExpiryDate] "
                sSQL = sSQL & ", [MHFMixture] "
                sSQL = sSQL & ", [SecuritySensitiveFlag] "
                sSQL = sSQL & ", [TemperaturecontrolMin] "
                sSQL = sSQL & ", [TemperatureControlMax] "
                sSQL = sSQL & ", [SADTMaxTemp] "
                sSQL = sSQL & ", [PallettypeID] "
                ' Closes the column list. The VALUES list that follows must keep exactly the order
                ' above.
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' PrincipalID is the first value, matching the first column. Numeric properties
                ' like this one are joined in without quotes.
                sSQL = sSQL & "  " & .PrincipalID
                ' This uses the same test as the prepend step above, so @ProductCode is referenced
                ' only when the caller's fragment was added to the batch.
                If sProductCodeSQL <> "" Then
                    sSQL = sSQL & ", @ProductCode "
                Else
                    ' With no fragment, the entity's own Code is formatted through the connector's
                    ' Str2SQL, like the other text columns.
                    sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Code)
                End If

                ' Text properties pass through Str2SQL from here on, while ID, flag and numeric
                ' properties are joined in directly; each value's position must match its column.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.LongDescription)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ShortDescription)
                sSQL = sSQL & ", " & .ProductGroupID
                sSQL = sSQL & ", " & .ProductTypeID
                sSQL = sSQL & ", " & .DGClassID
                sSQL = sSQL & ", " & .DGSubClassID
                sSQL = sSQL & ", " & .DGPackGroupID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", " & .DGUNIDNumberID
                sSQL = sSQL & ", " & .TraceabilityID
                sSQL = sSQL & ", " & .NonInventoryItem
                sSQL = sSQL & ", " & .NonSaleableItem
                sSQL = sSQL & ", " & .BuyItem
                sSQL = sSQL & ", " & .MakeItem
                sSQL = sSQL & ", " & .SOH_UOMID
                sSQL = sSQL & ", " & .Purchase_UOMID
                sSQL = sSQL & ", " & .Storage_UOMID
                sSQL = sSQL & ", " & .Sales_UOMID
                sSQL = sSQL & ", " & .Shipping_UOMID
                sSQL = sSQL & ", " & .TaxRateID
                sSQL = sSQL & ", " & .PackSize
                sSQL = sSQL & ", " & .CostPrice
                sSQL = sSQL & ", " & .KiloPriced
                sSQL = sSQL & ", " & .FIFOAlertDays
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & ", " & .Active
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGEPGNumber)
                sSQL = sSQL & ", " & .DGPackTypeUOMID
                ' DateCreated and LastUpdated both use the database server's GETDATE() and not a
                ' client-side time, so the two columns get the same server timestamp for a new
                ' row.
                sSQL = sSQL & ", " & "GETDATE() "
                sSQL = sSQL & ", " & "GETDATE() "
                ' ProductImage takes sImageName exactly as passed in, with no formatting. The
                ' caller must supply a ready-made SQL expression here, for example a quoted
                ' literal or NULL; otherwise the column count or the syntax breaks.
                sSQL = sSQL & ", " & sImageName
                sSQL = sSQL & ", " & .FlashPoint
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Hazchem)
                ' Date columns such as SDSEffectiveDate go through the connector's Date2SQL
                ' instead of being joined in directly.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.SDSEffectiveDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.IMDGCodePageNo)
                sSQL = sSQL & ", " & .ProtectionID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PoisonSchedule)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ContainerType)
                sSQL = sSQL & ", " & .SpecificGravity
                sSQL = sSQL & ", " & .ExciseDutyID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastCostDate)
                sSQL = sSQL & ", " & .LastPurchaseCost
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastPurchaseDate)
                sSQL = sSQL & ", " & .LastLabourCost
                sSQL = sSQL & ", " & .LastOverheadCost
                sSQL = sSQL & ", " & .LastMaterialCost
                sSQL = sSQL & ", " & .LastExternalProcCost
                sSQL = sSQL & ", " & .LastPackagingCost
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastProductionDate)
                sSQL = sSQL & ", " & .LastLandedCost
                sSQL = sSQL & ", " & .FormulaID
                sSQL = sSQL & ", " & .CustomerID
                sSQL = sSQL & ", " & .AlwaysPackaged
                sSQL = sSQL & ", " & .ShelfLifeInterval
                sSQL = sSQL & ", " & .ShelfLifeIntervalID
                sSQL = sSQL & ", " & .MfgDateRequired
                sSQL = sSQL & ", " & .Wastage
                sSQL = sSQL & ", " & .RcptTestInterval
                sSQL = sSQL & ", " & .RcptTestIntervalID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastRcptTestDate)
                sSQL = sSQL & ", " & .COARequired
                sSQL = sSQL & ", " & .MandQARelease
                sSQL = sSQL & ", " & .ReceiptQuSetID
                sSQL = sSQL & ", " & .CompletionQuSetID
                sSQL = sSQL & ", " & .DespatchQuSetID
                sSQL = sSQL & ", " & .NoMixedPackages
                sSQL = sSQL & ", " & .QATestInterval
                sSQL = sSQL & ", " & .PurchaserID
                sSQL = sSQL & ", " & .CostMethodID
                sSQL = sSQL & ", " & .PackagePrefixID
                sSQL = sSQL & ", " & .BatchStartQuSetID
                sSQL = sSQL & ", " & .BatchFinishQuSetID
                sSQL = sSQL & ", " & .BatchIntervalQuSetID
                sSQL = sSQL & ", " & .ShiftStartQuSetID
                sSQL = sSQL & ", " & .ShiftFinishQuSetID
                sSQL = sSQL & ", " & .BatchIssueQuSetID
                sSQL = sSQL & ", " & .ServingSize
                sSQL = sSQL & ", " & .PosRelDateFormatID
                sSQL = sSQL & ", " & .IsPrototypeFlag
                sSQL = sSQL & ", " & .PurchasingOfficerID
                sSQL = sSQL & ", " & .PurchasingMethodID
                sSQL = sSQL & ", " & .ReplenishMethodID
                sSQL = sSQL & ", " & .SundryItem
                ' CreatedByID and UpdatedByID (the next line) both take the connection's current
                ' user, because a new row is created and last updated by the same person.
                sSQL = sSQL & ", " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SalesNotes)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SalesDescription)

                ' Fills the FileMakerExternalID column with the variable set at the top of the
                ' batch, whichever of the two branches assigned it.
                sSQL = sSQL & ", @FileMakerID "
                sSQL = sSQL & ", " & .ProductLineID
                sSQL = sSQL & ", " & .ProductSeriesID
                sSQL = sSQL & ", " & .InwardScanTypeID
                sSQL = sSQL & ", " & .OutwardScanTypeID
                sSQL = sSQL & ", " & .StocktakeScanTypeID
                sSQL = sSQL & ", " & .MovementScanTypeID
                sSQL = sSQL & ", " & .FreeStorageDays
                sSQL = sSQL & ", " & .SerialBatchLength
                sSQL = sSQL & ", " & .StorageProdGroupID
                sSQL = sSQL & ", " & .DefaultSalesOrderTypeID
                sSQL = sSQL & ", " & .ProductSalesGroupID
                sSQL = sSQL & ", " & .ProductFinanceGroupID
                sSQL = sSQL & ", " & .PriorityReleaseFlag
                sSQL = sSQL & ", " & .IsKitProduct
                sSQL = sSQL & ", " & .IsKitAssembledPrePick
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.KitDescription)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.WEBBodyText)
                sSQL = sSQL & ", " & .CycleCountCategoryID
                sSQL = sSQL & ", " & .AcceptableCountVariance
                sSQL = sSQL & ", " & .WMSProductID
                sSQL = sSQL & ", " & .ProductColourObjectID
                sSQL = sSQL & ", " & .ProductColourObjectID2
                sSQL = sSQL & ", " & .ProductColourObjectID3
                sSQL = sSQL & ", " & .ProductMaterialID
                sSQL = sSQL & ", " & .ProductColourID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.MFGProgrammingCode)
                sSQL = sSQL & ", " & .ProductStatsGroupID
                sSQL = sSQL & ", " & .IsAccessoryKit
                sSQL = sSQL & ", " & .ProductSizeID
                sSQL = sSQL & ", " & .ProductStyleID
                sSQL = sSQL & ", " & .DepartmentID
                sSQL = sSQL & ", " & .useMFGProductGrainOrientation
                sSQL = sSQL & ", " & .WeightTowball
                sSQL = sSQL & ", " & .WeightTare
                sSQL = sSQL & ", " & .WeightLoading
                sSQL = sSQL & ", " & .IncludeSlipSheet
                sSQL = sSQL & ", " & .Capacity
                sSQL = sSQL & ", " & .CombustibleID
                ' SDSExpiryDate is formatted as a date, like the other date columns. The
                ' temperature and weight values around it are numeric and joined in directly.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.SDSExpiryDate)
                sSQL = sSQL & ", " & .MHFMixture
                sSQL = sSQL & ", " & .SecuritySensitiveFlag
                sSQL = sSQL & ", " & .TemperatureControlMin
                sSQL = sSQL & ", " & .TemperatureControlMax
                sSQL = sSQL & ", " & .SADTMaxTemp
                ' PallettypeID is the last value and matches the final column, [PallettypeID].
                ' Anything added after it must also be added after that column.
                sSQL = sSQL & ", " & .PallettypeID
                ' Closes the VALUES list. The batch has no terminating semicolon or newline, so
                ' anything the caller appends needs its own separator.
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' Replaces the partly built insert with a call to the LogCriticalError procedure,
            ' passing this function's name. A caller that runs the returned text therefore runs
            ' that call, and no product row is inserted.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            ' Reports the exception with critical style through the connection's handler, using
            ' the same method name that was put into the returned SQL.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Returns either the full insert batch or, after a failure, the LogCriticalError call; it
        ' never returns an empty string.
        Return sSQL
    End Function


End Class
