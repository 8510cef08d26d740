' Builds one SQL UPDATE statement for the [Product] table from a cls_Product object and returns it
' as text for the caller to run. Text columns go through the connector's Str2SQL and dates through
' Date2SQL. Numbers and IDs are appended as their string form, and Boolean flags are cast to
' Integer. The image column is added only when the object reports a changed image, and then uses a
' fragment the caller supplies. If building fails, the error goes to the connection's handler, and
' the method returns an EXEC of a logging procedure instead of the UPDATE, so the caller still
' gets a string back.
Imports LANTAVIA.Interfaces
Imports System.IO
Imports LANTAVIA
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports DBStructure.UI
imports LANTAVIA.ProductModule
Imports LANTAVIA_Winsock.DBObjects


Partial Public Class clsProduct
   Implements AdvancedTextBox.iGetDetails

   ''' <summary>
   ''' Revs:
   ''' 04 Dec 2012 - No current value - No change
   ''' 04 Dec 2012 - [UseMFGProductGrainOrientation] and [WeightTowball]
   ''' </summary>
   Public Shared Function GetSQL_Update_Product(ByVal typProduct As cls_Product, _
                                                ByVal sImageName As String, _
                                                ByVal typConnection As IConnectionVars) As String
      'PURPOSE: Method to Update the data for a record into an SQL string.
      '         Used when Updating the Detailfile into the DB.
      Dim sSQL As String = ""

      ' The whole build sits in one Try, so an exception from any property read or connector call
      ' throws away the partly built statement and falls through to the Catch.
      Try

         ' Every dotted member below reads from typProduct; the only outside inputs are sImageName
         ' and typConnection.
         With typProduct

            'Open up a new SQL statement.
            sSQL = " UPDATE [Product] "

            'Now write the SET section
            '=========================
            'Don't write the ID field as this one obviously does not need updating. Just write the ID as the key field in the WHERE part below.
            sSQL += " SET "
            ' Only this first assignment has no leading comma, and every later one starts with ",
            ' ". A new column therefore needs a line beginning with a comma, placed anywhere after
            ' this one. For PrincipalID 5 the text so far reads " UPDATE [Product]  SET
            ' [PrincipalID] = 5".
            sSQL += "  [PrincipalID] = " & CType(.PrincipalID, String)
            ' Text values are quoted by the connector's Str2SQL rather than here, so any quoting
            ' or escaping rules live in that helper.
            sSQL += ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
            sSQL += ", [LongDescription] = " & typConnection.dbcConnector.Str2SQL(.LongDescription)
            sSQL += ", [ShortDescription] = " & typConnection.dbcConnector.Str2SQL(.ShortDescription)
            sSQL += ", [ProductGroupID] = " & CType(.ProductGroupID, String)
            sSQL += ", [ProductTypeID] = " & CType(.ProductTypeID, String)
            sSQL += ", [DGClassID] = " & CType(.DGClassID, String)
            sSQL += ", [DGSubClassID] = " & CType(.DGSubClassID, String)
            sSQL += ", [DGPackGroupID] = " & CType(.DGPackGroupID, String)
            sSQL += ", [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
            sSQL += ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
            sSQL += ", [DGUNIDNumberID] = " & CType(.DGUNIDNumberID, String)
            sSQL += ", [TraceabilityID] = " & CType(.TraceabilityID, String)
            ' CType of a Boolean to Integer gives -1 for True and 0 for False. A non-inventory
            ' item therefore writes "[NonInventoryItem] = -1", and the same holds for the other
            ' flags cast to Integer.
            sSQL += ", [NonInventoryItem] = " & CType(.NonInventoryItem, Integer)
            sSQL += ", [NonSaleableItem] = " & CType(.NonSaleableItem, Integer)
            sSQL += ", [BuyItem] = " & CType(.BuyItem, Integer)
            sSQL += ", [MakeItem] = " & CType(.MakeItem, Integer)
            sSQL += ", [SOH_UOMID] = " & CType(.SOH_UOMID, String)
            sSQL += ", [Purchase_UOMID] = " & CType(.Purchase_UOMID, String)
            sSQL += ", [Storage_UOMID] = " & CType(.Storage_UOMID, String)
            sSQL += ", [Sales_UOMID] = " & CType(.Sales_UOMID, String)
            sSQL += ", [Shipping_UOMID] = " & CType(.Shipping_UOMID, String)
            sSQL += ", [TaxRateID] = " & CType(.TaxRateID, String)
            sSQL += ", [PackSize] = " & CType(.PackSize, String)
            sSQL += ", [CostPrice] = " & CType(.CostPrice, String)
            sSQL += ", [KiloPriced] = " & CType(.KiloPriced, Integer)
            sSQL += ", [FIFOAlertDays] = " & CType(.FIFOAlertDays, String)
            sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
            sSQL += ", [Active] = " & CType(.Active, Integer)
            ' LastUpdated takes the database server's clock through GETDATE() and ignores any
            ' value held on the product object.
            sSQL += ", [LastUpdated] = GETDATE() "
            sSQL += ", [DGEPGNumber] = " & typConnection.dbcConnector.Str2SQL(.DGEPGNumber)
            sSQL += ", [DGPackTypeUOMID] = " & CType(.DGPackTypeUOMID, String)

            'NB Image field set in AddSaveRecord(). We don't put that in here
            'as using the image object creates memory leak. We read the file 
            'and pass in the file string
            If typProduct._ImageHasChanged = True Then
               ' This branch runs only when _ImageHasChanged is True. Otherwise [ProductImage] is
               ' left out of the SET list, so the stored image is kept as it is.
               If .ProductImage Is Nothing Then
                  'Not sure how this will work. See WIPD 11.12 - 305.
                  sSQL += ", [ProductImage] = NULL "
               Else
                  ' sImageName is appended as-is without Str2SQL, so the caller must pass a
                  ' fragment that is already valid SQL in this position.
                  sSQL += ", [ProductImage] = " & sImageName
               End If
            End If

            ' The value columns that follow are appended as before, whether or not the image
            ' branch above added a column.
            sSQL += ", [FlashPoint] = " & CType(.FlashPoint, String)
            sSQL += ", [Hazchem] = " & typConnection.dbcConnector.Str2SQL(.Hazchem)
            ' Dates go through the connector's Date2SQL, which decides both the literal's format
            ' and how an unset date is written.
            sSQL += ", [SDSEffectiveDate] = " & typConnection.dbcConnector.Date2SQL(.SDSEffectiveDate)
            sSQL += ", [IMDGCodePageNo] = " & typConnection.dbcConnector.Str2SQL(.IMDGCodePageNo)

            sSQL += ", [ProtectionID] = " & CType(.ProtectionID, String)
            sSQL += ", [PoisonSchedule] = " & typConnection.dbcConnector.Str2SQL(.PoisonSchedule)
            sSQL += ", [ContainerType] = " & typConnection.dbcConnector.Str2SQL(.ContainerType)
            sSQL += ", [SpecificGravity] = " & CType(.SpecificGravity, String)
            sSQL += ", [ExciseDutyID] = " & CType(.ExciseDutyID, String)
            sSQL += ", [LastCostDate] = " & typConnection.dbcConnector.Date2SQL(.LastCostDate)
            sSQL += ", [LastPurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.LastPurchaseDate)
            sSQL += ", [LastLabourCost] = " & CType(.LastLabourCost, String)
            sSQL += ", [LastOverheadCost] = " & CType(.LastOverheadCost, String)
            sSQL += ", [LastMaterialCost] = " & CType(.LastMaterialCost, String)
            sSQL += ", [LastExternalProcCost] = " & CType(.LastExternalProcCost, String)
            sSQL += ", [LastPackagingCost] = " & CType(.LastPackagingCost, String)
            sSQL += ", [LastProductionDate] = " & typConnection.dbcConnector.Date2SQL(.LastProductionDate)
            sSQL += ", [LastLandedCost] = " & CType(.LastLandedCost, String)

            ' Fields such as AlwaysPackaged are converted to String rather than Integer, so their
            ' text follows whatever type the property has.
            sSQL += ", [FormulaID] = " & CType(.FormulaID, String)
            sSQL += ", [CustomerID] = " & CType(.CustomerID, String)
            sSQL += ", [AlwaysPackaged] = " & CType(.AlwaysPackaged, String)
            sSQL += ", [ShelfLifeInterval] = " & CType(.ShelfLifeInterval, String)
            sSQL += ", [ShelfLifeIntervalID] = " & CType(.ShelfLifeIntervalID, String)
            sSQL += ", [MfgDateRequired] = " & CType(.MfgDateRequired, Integer)
            sSQL += ", [Wastage] = " & CType(.Wastage, String)
            sSQL += ", [RcptTestInterval] = " & CType(.RcptTestInterval, String)
            sSQL += ", [RcptTestIntervalID] = " & CType(.RcptTestIntervalID, String)
            sSQL += ", [LastRcptTestDate] = " & typConnection.dbcConnector.Date2SQL(.LastRcptTestDate)
            sSQL += ", [COARequired] = " & CType(.COARequired, Integer)
            sSQL += ", [MandQARelease] = " & CType(.MandQARelease, Integer)

            ' Each of these question-set IDs is written as its plain number, with no quoting.
            sSQL += ", [ReceiptQuSetID] = " & CType(.ReceiptQuSetID, String)
            sSQL += ", [CompletionQuSetID] = " & CType(.CompletionQuSetID, String)
            sSQL += ", [DespatchQuSetID] = " & CType(.DespatchQuSetID, String)
            sSQL += ", [BatchStartQuSetID] = " & CType(.BatchStartQuSetID, String)
            sSQL += ", [BatchFinishQuSetID] = " & CType(.BatchFinishQuSetID, String)
            sSQL += ", [BatchIntervalQuSetID] = " & CType(.BatchIntervalQuSetID, String)
            sSQL += ", [ShiftStartQuSetID] = " & CType(.ShiftStartQuSetID, String)
            sSQL += ", [ShiftFinishQuSetID] = " & CType(.ShiftFinishQuSetID, String)
            sSQL += ", [BatchIssueQuSetID] = " & CType(.BatchIssueQuSetID, String)
            sSQL += ", [NoMixedPackages] = " & CType(.NoMixedPackages, Integer)
            sSQL += ", [QATestInterval] = " & CType(.QATestInterval, String)
            sSQL += ", [PurchaserID] = " & CType(.PurchaserID, String)
            sSQL += ", [CostMethodID] = " & CType(.CostMethodID, String)
            sSQL += ", [PackagePrefixID] = " & CType(.PackagePrefixID, String)
            sSQL += ", [ServingSize] = " & CType(.ServingSize, String)
            sSQL += ", [PosRelDateFormatID] = " & CType(.PosRelDateFormatID, String)
            sSQL += ", [IsPrototypeFlag] = " & CType(.IsPrototypeFlag, Integer)
            sSQL += ", [PurchasingOfficerID] = " & CType(.PurchasingOfficerID, String)
            sSQL += ", [PurchasingMethodID] = " & CType(.PurchasingMethodID, String)
            sSQL += ", [ReplenishMethodID] = " & CType(.ReplenishMethodID, String)
            sSQL += ", [SundryItem] = " & CType(.SundryItem, Integer)
            ' UpdatedByID comes from the logged-in user on the connection's handler, not from the
            ' product, so it records whoever saved the record.
            sSQL += ", [UpdatedByID] = " & CType(typConnection.chlHandler.UserID, String)
            sSQL += ", [SalesNotes] = " & typConnection.dbcConnector.Str2SQL(.SalesNotes)
            sSQL += ", [SalesDescription] = " & typConnection.dbcConnector.Str2SQL(.SalesDescription)

            ' These IDs, like the others, go in as numbers straight from CType, so the column
            ' values follow the property values directly.
            sSQL += ", [FileMakerExternalID] = " & CType(.FileMakerExternalID, String)
            sSQL += ", [ProductLineID] = " & CType(.ProductLineID, String)
            sSQL += ", [ProductSeriesID] = " & CType(.ProductSeriesID, String)
            sSQL += ", [InwardScanTypeID] = " & CType(.InwardScanTypeID, String)
            sSQL += ", [OutwardScanTypeID] = " & CType(.OutwardScanTypeID, String)
            sSQL += ", [StocktakeScanTypeID] = " & CType(.StocktakeScanTypeID, String)
            sSQL += ", [MovementScanTypeID] = " & CType(.MovementScanTypeID, String)
            sSQL += ", [FreeStorageDays] = " & CType(.FreeStorageDays, String)
            sSQL += ", [SerialBatchLength] = " & CType(.SerialBatchLength, String)
            sSQL += ", [StorageProdGroupID] = " & CType(.StorageProdGroupID, String)
            sSQL += ", [DefaultSalesOrderTypeID] = " & CType(.DefaultSalesOrderTypeID, String)
            sSQL += ", [ProductSalesGroupID] = " & CType(.ProductSalesGroupID, String)
            sSQL += ", [ProductFinanceGroupID] = " & CType(.ProductFinanceGroupID, String)
            sSQL += ", [PriorityReleaseFlag] = " & CType(.PriorityReleaseFlag, Integer)
            sSQL += ", [IsKitProduct] = " & CType(.IsKitProduct, Integer)
            sSQL += ", [IsKitAssembledPrePick] = " & CType(.IsKitAssembledPrePick, Integer)
            sSQL += ", [KitDescription] = " & typConnection.dbcConnector.Str2SQL(.KitDescription)
            sSQL += ", [WEBBodyText] = " & typConnection.dbcConnector.Str2SQL(.WEBBodyText)

            ' Cycle count settings are written as plain numbers, like the other numeric columns.
            sSQL += ", [CycleCountCategoryID] = " & CType(.CycleCountCategoryID, String)
            sSQL += ", [AcceptableCountVariance] = " & CType(.AcceptableCountVariance, String)

            ' Warehouse, colour and material IDs come next, followed by a text field quoted
            ' through Str2SQL.
            sSQL += ", [WMSProductID] = " & CType(.WMSProductID, String)
            sSQL += ", [ProductColourObjectID] = " & CType(.ProductColourObjectID, String)
            sSQL += ", [ProductColourObjectID2] = " & CType(.ProductColourObjectID2, String)
            sSQL += ", [ProductColourObjectID3] = " & CType(.ProductColourObjectID3, String)
            sSQL += ", [ProductMaterialID] = " & CType(.ProductMaterialID, String)
            sSQL += ", [ProductColourID] = " & CType(.ProductColourID, String)
            sSQL += ", [MFGProgrammingCode] = " & typConnection.dbcConnector.Str2SQL(.MFGProgrammingCode)

            ' DepartmentID is the last column in this group and is written as a number.
            sSQL += ", [ProductStatsGroupID] = " & CType(.ProductStatsGroupID, String)
            sSQL += ", [IsAccessoryKit] = " & CType(.IsAccessoryKit, Integer)
            sSQL += ", [ProductSizeID] = " & CType(.ProductSizeID, String)
            sSQL += ", [ProductStyleID] = " & CType(.ProductStyleID, String)
            sSQL += ", [DepartmentID] = " & CType(.DepartmentID, String) 'WMS Domains

            '04 Dec 2012
            sSQL += ", [useMFGProductGrainOrientation] = " & CType(.useMFGProductGrainOrientation, Integer)
            ' WeightTowball is converted to String, while the preceding grain orientation flag is
            ' cast to Integer.
            sSQL += ", [WeightTowball] = " & CType(.WeightTowball, String)

            '01 Nov 2013
            sSQL += ", [WeightTare] = " & CType(.WeightTare, String)
            ' This block mixes quoted dates (SDSExpiryDate) with plain numeric conversions, and
            ' the choice of helper follows each field's type.
            sSQL += ", [WeightLoading] = " & CType(.WeightLoading, String)
            sSQL += ", [IncludeSlipSheet] = " & CType(.IncludeSlipSheet, Integer)
            sSQL += ", [Capacity] = " & CType(.Capacity, String)
            sSQL += ", [CombustibleID] = " & CType(.CombustibleID, String)
            sSQL += ", [SDSExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.SDSExpiryDate)
            sSQL += ", [MHFMixture] = " & CType(.MHFMixture, String)
            sSQL += ", [SecuritySensitiveFlag] = " & CType(.SecuritySensitiveFlag, String)
            sSQL += ", [TemperatureControlMin] = " & CType(.TemperatureControlMin, String)
            sSQL += ", [TemperatureControlMax] = " & CType(.TemperatureControlMax, String)
            sSQL += ", [SADTMaxTemp] = " & CType(.SADTMaxTemp, String)

            ' PallettypeID is the last column in the SET list, and the WHERE clause is appended
            ' straight after it.
            sSQL += ", [PallettypeID] = " & CType(.PallettypeID, String)

            '"WHERE" part of the SQL statement
            '=================================
            '    Basically:  " WHERE [ID] = 1234"
            sSQL += " WHERE "

            ' ID is never in the SET list and serves only as the row key here. For ID 1234 the
            ' tail reads " WHERE  [ID]  = 1234", and if no row has that ID the UPDATE changes
            ' nothing.
            sSQL += " [ID] "
            sSQL += " = "
            sSQL += CType(.ID, String)

         End With

      Catch ex As Exception
         ' Reflection returns the running method's name, here "GetSQL_Update_Product", which is
         ' used both in the logging call and by the error handler.
         Dim sMethodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name
         ' This overwrites any partial UPDATE text, so the caller never receives a half-built
         ' statement. It gets a call to the LogCriticalError procedure with the method name in
         ' single quotes.
         sSQL = "EXEC LogCriticalError '" & sMethodName & "'"
         ' The handler gets the method name, the exception and the Critical style, and then
         ' control continues to the Return below rather than throwing.
         typConnection.chlHandler.Err_Handler(sMethodName, ex, MsgBoxStyle.Critical)
      End Try

      ' The result is either the full UPDATE or the LogCriticalError call. The caller cannot tell
      ' which from the type alone.
      Return sSQL

   End Function


End Class
