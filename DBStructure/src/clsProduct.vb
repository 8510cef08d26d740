' Turns the first table of a dataset into a list of cls_Product objects, one object per row, with
' each column copied onto the property of the same name. The connector first checks whether the
' dataset is empty, and an empty dataset gives an empty list. Failures are reported through the
' central error handler instead of being thrown, so the caller always gets a list back, which may
' be empty or hold only the rows read before the failure. The image column is only read and
' decoded when the caller asks for it. Once a row's properties are filled in, two of the loaded
' values are copied into underscore fields so that later code can tell whether they have changed.
Imports System.Reflection
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports ClientSpecificInterface
Imports DBConnector
Imports CommonLibrary
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIAGrid
Imports LANTAVIAWinsockClient
Imports Multilingual
Imports System.Drawing

Partial Public Class clsProduct
    Implements iGetDetails

    '****************************************************************************************************
    '* FUNCTION: Populate_ProductList
    '*
    '* Builds a list of products from the rows of a dataset
    '****************************************************************************************************
    Public Shared Function Populate_ProductList(ByVal typConnection As IConnectionVars,
                                                ByVal dtsDataset As DataSet,
                                                Optional ByVal lRow As Long = 0,
                                                Optional ByVal bGetImage As Boolean = False) As List(Of cls_Product)

        ' The list is created before the Try so that every exit path returns a real list, never
        ' Nothing, and rows added before an exception stay in it.
        Dim lstItems = New List(Of cls_Product) '****** get items from dataset and save in list *****

        Try
            Dim dbConnector = typConnection.dbcConnector
            ' The handler is cast to Handler here; if that cast fails, the Catch below reports the
            ' error through typConnection.chlHandler without any cast.
            Dim mchrCentralhandler = CType(typConnection.chlHandler, Handler) '** Central error handler variable **
            Dim Ret As TrueFalseErrorType
            '****** check for null datasets *******************************************************************
            Ret = dbConnector.DatasetIsEmpty(dtsDataset)
            ' DatasetIsEmpty gives one of three results. ErrorOccurred is reported using the
            ' exception the connector stored and returns an empty list, True means there are no
            ' rows, and any other result lets the rows be read.
            If Ret = TrueFalseErrorType.ErrorOccurred Then

                Call mchrCentralhandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, dbConnector.GetErrorException,
                                                    MsgBoxStyle.Critical)
                Return lstItems
            ElseIf Ret = TrueFalseErrorType.True Then
                ' An empty dataset is not treated as an error, so the caller gets an empty list
                ' and no message is shown.
                Return lstItems
            End If

            'get the record set at this point *****************************************************************
            For Each Row As DataRow In dtsDataset.Tables(0).Rows

                ' Each row gets its own new instance, so no two entries in the list share state,
                ' and any property not set below keeps the default from New.
                Dim typItem As New cls_Product
                ' Only Tables(0) is read; any other tables in the dataset are ignored.
                With typItem

                    'sometimes return data type does not change to our type,so it is better to convert because this
                    'variable will be inserted to the database          *******************************************
                    .ID = Row("ID")
                    .PrincipalID = Row("PrincipalID")
                    ' Text columns go through ToString, so a DBNull becomes an empty string
                    ' instead of failing the conversion.
                    .Code = Row("Code").ToString
                    .LongDescription = Row("LongDescription").ToString
                    .ShortDescription = Row("ShortDescription").ToString

                    .ProductGroupID = Row("ProductGroupID")
                    .ProductTypeID = Row("ProductTypeID")

                    .DGClassID = Row("DGClassID")
                    .DGSubClassID = Row("DGSubClassID")
                    .DGPackGroupID = Row("DGPackGroupID")
                    .DGShippingDesc = Row("DGShippingDesc").ToString
                    .DGUNIDNumber = Row("DGUNIDNumber").ToString
                    .DGUNIDNumberID = Row("DGUNIDNumberID")

                    .TraceabilityID = Row("TraceabilityID")

                    .NonInventoryItem = Row("NonInventoryItem")
                    .NonSaleableItem = Row("NonSaleableItem")
                    .BuyItem = Row("BuyItem")
                    .MakeItem = Row("MakeItem")
                    .SOH_UOMID = Row("SOH_UOMID")
                    .Purchase_UOMID = Row("Purchase_UOMID")
                    .Storage_UOMID = Row("Storage_UOMID")
                    .Sales_UOMID = Row("Sales_UOMID")
                    .Shipping_UOMID = Row("Shipping_UOMID")

                    .TaxRateID = Row("TaxRateID")
                    .PackSize = Row("PackSize")
                    .CostPrice = Row("CostPrice")
                    .KiloPriced = Row("KiloPriced")
                    .FIFOAlertDays = Row("FIFOAlertDays")
                    .Notes = Row("Notes").ToString
                    .Active = Row("Active")
                    ' Nullable dates are guarded with IsDBNull. When the column is null, the
                    ' property keeps whatever value it had after New and is not overwritten.
                    If Not IsDBNull(Row("DateCreated")) Then
                        .DateCreated = Row("DateCreated")
                    End If
                    If Not IsDBNull(Row("LastUpdated")) Then
                        .LastUpdated = Row("LastUpdated")
                    End If

                    .DGEPGNumber = Row("DGEPGNumber").ToString
                    .DGPackTypeUOMID = Row("DGPackTypeUOMID")
                    .FormulaID = Row("FormulaID")

                    ' The ProductImage column is only touched when bGetImage is True, so a query
                    ' that leaves out that column still loads when images are not requested.
                    If bGetImage Then
                        If Not IsDBNull(Row("ProductImage")) Then
                            ' The raw column value is handed to clsImages.BytesToImage along with
                            ' the connection, and the result becomes the product's image.
                            .ProductImage = clsImages.BytesToImage(Row("ProductImage"), typConnection)
                        Else
                            ' A null image column is stored explicitly as Nothing, so a caller
                            ' that asked for images can tell "no image" apart from "not loaded"
                            ' only by bGetImage.
                            .ProductImage = Nothing
                        End If
                    End If

                    ' FlashPoint is numeric and, like the other non-text columns, has no null
                    ' guard, unlike the date columns around it.
                    .FlashPoint = Row("FlashPoint")
                    .Hazchem = Row("Hazchem").ToString
                    ' The SDS, cost, production and receipt-test dates below follow the same
                    ' null-guard pattern as DateCreated, leaving the default when the column is
                    ' null.
                    If Not IsDBNull(Row("SDSEffectiveDate")) Then
                        .SDSEffectiveDate = Row("SDSEffectiveDate")
                    End If
                    .IMDGCodePageNo = Row("IMDGCodePageNo").ToString
                    .ProtectionID = Row("ProtectionID")
                    .PoisonSchedule = Row("PoisonSchedule").ToString
                    .ContainerType = Row("ContainerType").ToString
                    .SpecificGravity = Row("SpecificGravity")
                    .ExciseDutyID = Row("ExciseDutyID")
                    If Not IsDBNull(Row("LastCostDate")) Then
                        .LastCostDate = Row("LastCostDate")
                    End If
                    .LastPurchaseCost = Row("LastPurchaseCost")
                    If Not IsDBNull(Row("LastPurchaseDate")) Then
                        .LastPurchaseDate = Row("LastPurchaseDate")
                    End If
                    .LastLabourCost = Row("LastLabourCost")
                    .LastOverheadCost = Row("LastOverheadCost")
                    .LastMaterialCost = Row("LastMaterialCost")
                    .LastExternalProcCost = Row("LastExternalProcCost")
                    .LastPackagingCost = Row("LastPackagingCost")
                    If Not IsDBNull(Row("LastProductionDate")) Then
                        .LastProductionDate = Row("LastProductionDate")
                    End If
                    .LastLandedCost = Row("LastLandedCost")

                    ' The customer, shelf-life and QA question-set IDs are copied without any
                    ' conversion or range check; their meaning depends on the tables they refer
                    ' to.
                    .CustomerID = Row("CustomerID")
                    .AlwaysPackaged = Row("AlwaysPackaged")
                    .ShelfLifeInterval = Row("ShelfLifeInterval")
                    .ShelfLifeIntervalID = Row("ShelfLifeIntervalID")
                    .MfgDateRequired = Row("MfgDateRequired")

                    .Wastage = Row("Wastage")
                    .RcptTestInterval = Row("RcptTestInterval")
                    .RcptTestIntervalID = Row("RcptTestIntervalID")
                    If Not IsDBNull(Row("LastRcptTestDate")) Then
                        .LastRcptTestDate = Row("LastRcptTestDate")
                    End If
                    .COARequired = Row("COARequired")
                    .MandQARelease = Row("MandQARelease")
                    .ReceiptQuSetID = Row("ReceiptQuSetID")
                    .CompletionQuSetID = Row("CompletionQuSetID")
                    .DespatchQuSetID = Row("DespatchQuSetID")
                    .BatchStartQuSetID = Row("BatchStartQuSetID")
                    .BatchFinishQuSetID = Row("BatchFinishQuSetID")
                    .BatchIntervalQuSetID = Row("BatchIntervalQuSetID")
                    .ShiftStartQuSetID = Row("ShiftStartQuSetID")
                    .ShiftFinishQuSetID = Row("ShiftFinishQuSetID")
                    .BatchIssueQuSetID = Row("BatchIssueQuSetID")
                    .NoMixedPackages = Row("NoMixedPackages")
                    .QATestInterval = Row("QATestInterval")

                    .PurchaserID = Row("PurchaserID")
                    .CostMethodID = Row("CostMethodID")
                    .PackagePrefixID = Row("PackagePrefixID")

                    .ServingSize = Row("ServingSize")
                    .PosRelDateFormatID = Row("PosRelDateFormatID")
                    .IsPrototypeFlag = Row("IsPrototypeFlag")
                    .PurchasingOfficerID = Row("PurchasingOfficerID")

                    .PurchasingMethodID = Row("PurchasingMethodID")
                    .ReplenishMethodID = Row("ReplenishMethodID")
                    .SundryItem = Row("SundryItem")

                    ' CreatedByID and UpdatedByID are taken from the row as they stand, so the
                    ' audit values match what is in the database.
                    .CreatedByID = Row("CreatedByID")
                    .UpdatedByID = Row("UpdatedByID")

                    .SalesNotes = Row("SalesNotes").ToString
                    .SalesDescription = Row("SalesDescription").ToString
                    .FileMakerExternalID = Row("FileMakerExternalID")
                    .ProductLineID = Row("ProductLineID")
                    .ProductSeriesID = Row("ProductSeriesID")
                    .ProductSeriesID = Row("ProductSeriesID")

                    .InwardScanTypeID = Row("InwardScanTypeID")
                    .OutwardScanTypeID = Row("OutwardScanTypeID")
                    .StocktakeScanTypeID = Row("StocktakeScanTypeID")
                    .MovementScanTypeID = Row("MovementScanTypeID")
                    .FreeStorageDays = Row("FreeStorageDays")
                    .SerialBatchLength = Row("SerialBatchLength")

                    .StorageProdGroupID = Row("StorageProdGroupID")
                    .DefaultSalesOrderTypeID = Row("DefaultSalesOrderTypeID")
                    .ProductSalesGroupID = Row("ProductSalesGroupID")
                    .ProductFinanceGroupID = Row("ProductFinanceGroupID")
                    .PriorityReleaseFlag = Row("PriorityReleaseFlag")
                    .IsKitProduct = Row("IsKitProduct")
                    .IsKitAssembledPrePick = Row("IsKitAssembledPrePick")
                    ' KitDescription is read whatever IsKitProduct holds; no field here depends on
                    ' another during loading.
                    .KitDescription = Row("KitDescription").ToString

                    .WEBBodyText = Row("WEBBodyText").ToString

                    .CycleCountCategoryID = Row("CycleCountCategoryID")
                    .AcceptableCountVariance = Row("AcceptableCountVariance")
                    .WMSProductID = Row("WMSProductID")

                    .ProductColourObjectID = Row("ProductColourObjectID")
                    .ProductColourObjectID2 = Row("ProductColourObjectID2")
                    .ProductColourObjectID3 = Row("ProductColourObjectID3")

                    .ProductMaterialID = Row("ProductMaterialID")
                    .ProductColourID = Row("ProductColourID")

                    .MFGProgrammingCode = Row("MFGProgrammingCode").ToString
                    .ProductStatsGroupID = Row("ProductStatsGroupID")
                    .IsAccessoryKit = Row("IsAccessoryKit")

                    .ProductSizeID = Row("ProductSizeID")
                    .ProductStyleID = Row("ProductStyleID")
                    .DepartmentID = Row("DepartmentID")

                    ' The weight, capacity and temperature fields below use direct assignment, so
                    ' the same DBNull rule as other non-text columns applies.
                    .useMFGProductGrainOrientation = Row("useMFGProductGrainOrientation")
                    .WeightTowball = Row("WeightTowball")
                    .WeightTare = Row("WeightTare")
                    .WeightLoading = Row("WeightLoading")
                    .IncludeSlipSheet = Row("IncludeSlipSheet")
                    .Capacity = Row("Capacity")
                    .CombustibleID = Row("CombustibleID")

                    If Not IsDBNull(Row("SDSExpiryDate")) Then
                        .SDSExpiryDate = Row("SDSExpiryDate")
                    End If
                    .MHFMixture = Row("MHFMixture")
                    .SecuritySensitiveFlag = Row("SecuritySensitiveFlag")

                    .TemperatureControlMin = Row("TemperaturecontrolMin")
                    .TemperatureControlMax = Row("TemperatureControlMax")
                    .SADTMaxTemp = Row("SADTMaxTemp")
                    .PallettypeID = Row("PallettypeID")
                    '*************************************************
                    'save these for later comparison to check if they have changed
                    ._PrevPrototypeFlag = .IsPrototypeFlag
                    ._OrigTraceabilityID = .TraceabilityID

                    '****Add Item***********
                    lstItems.Add(typItem)

                End With

            Next

        Catch ex As Exception
            ' Any exception inside the loop ends up here, such as a missing column name or a
            ' failed conversion. It is reported under this method's name with a critical message
            ' style, and then the list built so far is returned.
            Call typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The list is returned on every path that gets past the early returns, whether it is full,
        ' partial or empty.
        Return lstItems

    End Function


End Class
