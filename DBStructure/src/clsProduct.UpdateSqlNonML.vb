' Builds the text of one SQL UPDATE statement that writes the stored columns of a single Product
' row from a cls_Product instance. Columns are appended in a fixed order: text values go through
' the connection's connector Str2SQL, date values through its Date2SQL, and every other value is
' concatenated directly. The image column is written only when the product's image-changed flag is
' set, and the row is picked by the product's ID. The statement is returned, not run; on any
' exception the error goes to the connection's handler and an error-logging statement is returned
' instead.
Imports DBConnector
Imports LANTAVIA.DB.DBConnector
Imports LANTAVIA.Enums
Imports System.Reflection

Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Runtime.CompilerServices
Imports LANTAVIA.DB
Imports AdvancedTextBox

Partial Public Class clsProduct
    Implements AdvancedTextBox.iGetDetails

#Region "Shared Subs"
    ''' <summary>
    ''' Nothing here executes SQL; the result is only returned. Values come from typProduct, except
    ''' the updating user's ID, which comes from typConnection. sImageName is read only when the
    ''' image-changed flag is true.
    ''' </summary>
    Public Shared Function GetSQL_Update_Product_NonML(ByVal typProduct As cls_Product, ByVal sImageName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Starts empty so the variable always holds a string. Either the Try path or the Catch
        ' path replaces it before the Return.
        Dim sSql As String = ""

        ' Any exception raised while reading a property or formatting a value is caught below, so
        ' the caller gets a string back rather than an exception.
        Try
            With typProduct
                ' Each fragment carries spaces at both ends so tokens stay apart when joined. For
                ' example, " UPDATE [Product] " & " SET " gives " UPDATE [Product]  SET ".
                sSql = " UPDATE [Product] "
                sSql &= " SET "

                ' Only this assignment has no leading comma; every later one begins with ", ". A
                ' new column added anywhere after it must follow the same pattern or the SET list
                ' becomes invalid. With PrincipalID 5 and ProductGroupID 3 the text so far ends
                ' "SET  [PrincipalID] = 5, [ProductGroupID] = 3".
                sSql &= " [PrincipalID] = " & .PrincipalID
                sSql &= ", [ProductGroupID] = " & .ProductGroupID
                sSql &= ", [ProductTypeID] = " & .ProductTypeID
                sSql &= ", [DGClassID] = " & .DGClassID
                sSql &= ", [DGSubClassID] = " & .DGSubClassID
                sSql &= ", [DGPackGroupID] = " & .DGPackGroupID
                ' The first text column goes through the connector's Str2SQL. The ID columns above
                ' it are appended through Visual Basic's implicit conversion of the property to a
                ' string.
                sSql &= ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSql &= ", [DGUNIDNumberID] = " & .DGUNIDNumberID
                sSql &= ", [TraceabilityID] = " & .TraceabilityID
                ' Flag properties are concatenated as they are, so the SQL text is whatever Visual
                ' Basic's string conversion of each property produces.
                sSql &= ", [NonInventoryItem] = " & .NonInventoryItem
                sSql &= ", [NonSaleableItem] = " & .NonSaleableItem
                sSql &= ", [BuyItem] = " & .BuyItem
                sSql &= ", [MakeItem] = " & .MakeItem
                sSql &= ", [SOH_UOMID] = " & .SOH_UOMID
                sSql &= ", [Purchase_UOMID] = " & .Purchase_UOMID
                sSql &= ", [Storage_UOMID] = " & .Storage_UOMID
                sSql &= ", [Sales_UOMID] = " & .Sales_UOMID
                sSql &= ", [Shipping_UOMID] = " & .Shipping_UOMID
                sSql &= ", [TaxRateID] = " & .TaxRateID
                sSql &= ", [PackSize] = " & .PackSize
                sSql &= ", [CostPrice] = " & .CostPrice
                sSql &= ", [KiloPriced] = " & .KiloPriced
                sSql &= ", [FIFOAlertDays] = " & .FIFOAlertDays
                sSql &= ", [Active] = " & .Active
                sSql &= ", [DGEPGNumber] = " & typConnection.dbcConnector.Str2SQL(.DGEPGNumber)
                sSql &= ", [DGPackTypeUOMID] = " & .DGPackTypeUOMID
                ' The timestamp is written as a SQL function call rather than a value, so the
                ' database server's clock sets LastUpdated on each update.
                sSql &= ", [LastUpdated] = GETDATE() "
                ' When the flag is false, ProductImage is left out of the SET list and the stored
                ' image value stays unchanged. When it is true, sImageName is appended verbatim,
                ' without Str2SQL, so it must already be in SQL form.
                If (typProduct._ImageHasChanged) Then
                    sSql &= ", [ProductImage] = " & sImageName
                End If
                sSql &= ", [FlashPoint] = " & .FlashPoint
                sSql &= ", [Hazchem] = " & typConnection.dbcConnector.Str2SQL(.Hazchem)
                ' Date columns go through the connector's Date2SQL, which turns each date property
                ' into its SQL text.
                sSql &= ", [SDSEffectiveDate] = " & typConnection.dbcConnector.Date2SQL(.SDSEffectiveDate)
                sSql &= ", [IMDGCodePageNo] = " & typConnection.dbcConnector.Str2SQL(.IMDGCodePageNo)
                sSql &= ", [ProtectionID] = " & .ProtectionID
                sSql &= ", [PoisonSchedule] = " & typConnection.dbcConnector.Str2SQL(.PoisonSchedule)
                sSql &= ", [ContainerType] = " & typConnection.dbcConnector.Str2SQL(.ContainerType)
                sSql &= ", [SpecificGravity] = " & .SpecificGravity
                sSql &= ", [ExciseDutyID] = " & .ExciseDutyID
                sSql &= ", [LastCostDate] = " & typConnection.dbcConnector.Date2SQL(.LastCostDate)
                sSql &= ", [LastPurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.LastPurchaseDate)
                sSql &= ", [LastLabourCost] = " & .LastLabourCost
                sSql &= ", [LastOverheadCost] = " & .LastOverheadCost
                sSql &= ", [LastMaterialCost] = " & .LastMaterialCost
                sSql &= ", [LastExternalProcCost] = " & .LastExternalProcCost
                sSql &= ", [LastPackagingCost] = " & .LastPackagingCost
                sSql &= ", [LastProductionDate] = " & typConnection.dbcConnector.Date2SQL(.LastProductionDate)
                sSql &= ", [LastLandedCost] = " & .LastLandedCost
                sSql &= ", [FormulaID] = " & .FormulaID
                sSql &= ", [CustomerID] = " & .CustomerID
                sSql &= ", [AlwaysPackaged] = " & .AlwaysPackaged
                sSql &= ", [ShelfLifeInterval] = " & .ShelfLifeInterval
                sSql &= ", [ShelfLifeIntervalID] = " & .ShelfLifeIntervalID
                sSql &= ", [MfgDateRequired] = " & .MfgDateRequired
                sSql &= ", [Wastage] = " & .Wastage
                sSql &= ", [RcptTestInterval] = " & .RcptTestInterval
                sSql &= ", [RcptTestIntervalID] = " & .RcptTestIntervalID
                sSql &= ", [LastRcptTestDate] = " & typConnection.dbcConnector.Date2SQL(.LastRcptTestDate)
                sSql &= ", [COARequired] = " & .COARequired
                sSql &= ", [MandQARelease] = " & .MandQARelease
                sSql &= ", [ReceiptQuSetID] = " & .ReceiptQuSetID
                sSql &= ", [CompletionQuSetID] = " & .CompletionQuSetID
                sSql &= ", [DespatchQuSetID] = " & .DespatchQuSetID
                sSql &= ", [BatchStartQuSetID] = " & .BatchStartQuSetID
                sSql &= ", [BatchFinishQuSetID] = " & .BatchFinishQuSetID
                sSql &= ", [BatchIntervalQuSetID] = " & .BatchIntervalQuSetID
                sSql &= ", [ShiftStartQuSetID] = " & .ShiftStartQuSetID
                sSql &= ", [ShiftFinishQuSetID] = " & .ShiftFinishQuSetID
                sSql &= ", [BatchIssueQuSetID] = " & .BatchIssueQuSetID
                sSql &= ", [NoMixedPackages] = " & .NoMixedPackages
                sSql &= ", [QATestInterval] = " & .QATestInterval
                sSql &= ", [PurchaserID] = " & .PurchaserID
                sSql &= ", [CostMethodID] = " & .CostMethodID
                sSql &= ", [PackagePrefixID] = " & .PackagePrefixID
                sSql &= ", [ServingSize] = " & .ServingSize
                sSql &= ", [PosRelDateFormatID] = " & .PosRelDateFormatID
                sSql &= ", [IsPrototypeFlag] = " & .IsPrototypeFlag
                sSql &= ", [PurchasingOfficerID] = " & .PurchasingOfficerID
                sSql &= ", [PurchasingMethodID] = " & .PurchasingMethodID
                sSql &= ", [ReplenishMethodID] = " & .ReplenishMethodID
                sSql &= ", [SundryItem] = " & .SundryItem
                ' The updating user is taken from the connection's handler, not from the product
                ' object, so the row records whoever is running the session.
                sSql &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSql &= ", [SalesNotes] = " & typConnection.dbcConnector.Str2SQL(.SalesNotes)
                sSql &= ", [SalesDescription] = " & typConnection.dbcConnector.Str2SQL(.SalesDescription)
                sSql &= ", [FileMakerExternalID] = " & .FileMakerExternalID
                sSql &= ", [ProductLineID] = " & .ProductLineID
                sSql &= ", [ProductSeriesID] = " & .ProductSeriesID
                sSql &= ", [InwardScanTypeID] = " & .InwardScanTypeID
                sSql &= ", [OutwardScanTypeID] = " & .OutwardScanTypeID
                sSql &= ", [StocktakeScanTypeID] = " & .StocktakeScanTypeID
                sSql &= ", [MovementScanTypeID] = " & .MovementScanTypeID
                sSql &= ", [FreeStorageDays] = " & .FreeStorageDays
                sSql &= ", [SerialBatchLength] = " & .SerialBatchLength
                sSql &= ", [StorageProdGroupID] = " & .StorageProdGroupID
                sSql &= ", [DefaultSalesOrderTypeID] = " & .DefaultSalesOrderTypeID
                sSql &= ", [ProductSalesGroupID] = " & .ProductSalesGroupID
                sSql &= ", [ProductFinanceGroupID] = " & .ProductFinanceGroupID
                sSql &= ", [PriorityReleaseFlag] = " & .PriorityReleaseFlag
                sSql &= ", [IsKitProduct] = " & .IsKitProduct
                sSql &= ", [IsKitAssembledPrePick] = " & .IsKitAssembledPrePick
                sSql &= ", [KitDescription] = " & typConnection.dbcConnector.Str2SQL(.KitDescription)
                sSql &= ", [WEBBodyText] = " & typConnection.dbcConnector.Str2SQL(.WEBBodyText)
                sSql &= ", [CycleCountCategoryID] = " & .CycleCountCategoryID
                sSql &= ", [AcceptableCountVariance] = " & .AcceptableCountVariance
                sSql &= ", [WMSProductID] = " & .WMSProductID
                sSql &= ", [ProductColourObjectID] = " & .ProductColourObjectID
                sSql &= ", [ProductColourObjectID2] = " & .ProductColourObjectID2
                sSql &= ", [ProductColourObjectID3] = " & .ProductColourObjectID3
                sSql &= ", [ProductMaterialID] = " & .ProductMaterialID
                sSql &= ", [ProductColourID] = " & .ProductColourID
                sSql &= ", [MFGProgrammingCode] = " & typConnection.dbcConnector.Str2SQL(.MFGProgrammingCode)
                sSql &= ", [ProductStatsGroupID] = " & .ProductStatsGroupID
                sSql &= ", [IsAccessoryKit] = " & .IsAccessoryKit
                sSql &= ", [ProductSizeID] = " & .ProductSizeID
                sSql &= ", [ProductStyleID] = " & .ProductStyleID
                sSql &= ", [DepartmentID] = " & .DepartmentID
                sSql &= ", [useMFGProductGrainOrientation] = " & .useMFGProductGrainOrientation
                sSql &= ", [WeightTowball] = " & .WeightTowball
                sSql &= ", [WeightTare] = " & .WeightTare
                sSql &= ", [WeightLoading] = " & .WeightLoading
                sSql &= ", [IncludeSlipSheet] = " & .IncludeSlipSheet
                sSql &= ", [Capacity] = " & .Capacity
                sSql &= ", [CombustibleID] = " & .CombustibleID
                sSql &= ", [SDSExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.SDSExpiryDate)
                sSql &= ", [MHFMixture] = " & .MHFMixture
                sSql &= ", [SecuritySensitiveFlag] = " & .SecuritySensitiveFlag
                sSql &= ", [TemperatureControlMin] = " & .TemperatureControlMin
                sSql &= ", [TemperatureControlMax] = " & .TemperatureControlMax
                sSql &= ", [SADTMaxTemp] = " & .SADTMaxTemp
                sSql &= ", [PallettypeID] = " & .PallettypeID
                ' The WHERE clause is built in pieces and ends with the product's ID. The update
                ' targets only rows whose [ID] matches; if none match, no row changes.
                sSql &= " WHERE "
                sSql &= " [ID] "
                sSql &= " = "
                sSql &= .ID
            End With
        Catch ex As Exception
            ' The partly built UPDATE is thrown away and replaced by a call to the
            ' LogCriticalError procedure, passing this method's name. A caller that executes the
            ' returned text therefore records the failure instead of running an incomplete SET
            ' list.
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            ' Reports the exception through the connection's handler, with this method's name and
            ' a critical message style.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The only exit from the method, reached after either the Try path or the Catch path.
        Return sSql
    End Function

#End Region

End Class
