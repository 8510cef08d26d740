' Builds and runs the product queries behind a partial product class. GetSQL_Product writes one
' SELECT over every product column, with translatable text taken from the current language's
' Product_ML row. It wraps the SELECT in a derived table so callers can append their own
' condition. GetProduct and GetProductList run that SQL and pass the result to
' Populate_ProductList, then optionally load child data for each product. InsertProduct and the
' single-column getters handle writes and quick lookups, and GetDetails drives the search lookup
' using filters held on the instance. Shared fields cache the translated "own stock" checkbox text
' for one language at a time.
Imports LANTAVIA.Connections
Imports LANTAVIA.Enums.Connections
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Enums
Imports LANTAVIA.Interfaces.Objects
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports AdvancedSearch
Imports DBStructure.clsOrder
Imports LANTAVIA_DX_Controls
Imports ClientSpecificInterface

Partial Public Class clsProduct
    Implements iGetDetails

    ''' <summary>
    ''' Customer filter for GetDetails. Zero turns the filter off; otherwise only products with
    ''' CustomerID 0, this ID or _lParentID are found. ReadOnly, so it can only be set while the
    ''' instance is being constructed.
    ''' </summary>
    Private ReadOnly _lCustomerID As Int64
    ''' <summary>
    ''' Second customer ID accepted by the GetDetails customer filter. It is only used when
    ''' _lCustomerID is non-zero.
    ''' </summary>
    Private ReadOnly _lParentID As Int64
    ''' <summary>
    ''' Group filter for GetDetails. Any non-zero value restricts the lookup to that ProductGroupID.
    ''' </summary>
    Private ReadOnly _lProductGroupID As Int64
    ''' <summary>
    ''' When True, GetDetails leaves out prototype products even if the user has the prototype
    ''' permission.
    ''' </summary>
    Private ReadOnly _bSuppressPrototypes As Boolean
    ''' <summary>
    ''' Shared cache of the translated checkbox text, held by every instance in the process. It
    ''' stays valid only while the language in _lLastLanguageID is current.
    ''' </summary>
    Private Shared _sOwnStockOnly As String
    Private Shared _sCustomerStockOnly As String
    ''' <summary>
    ''' Language the two cached texts were loaded for. SetOwnStockOnlyText reloads them when the
    ''' current language differs.
    ''' </summary>
    Private Shared _lLastLanguageID As Int64

#Region "Standard Functions that are called from code (as well as from screens)"
    ''' <summary>
    ''' Wraps the full column list in a derived table aliased [Product], so sCondition must bring
    ''' its own WHERE or ORDER BY and may name output columns directly, such as Code or [ID].
    ''' Parameters used in sCondition are bound by the caller's GetDataSet call, not here.
    ''' </summary>
    Public Shared Function GetSQL_Product(ByVal typConnection As IConnectionVars, ByVal sCondition As String, Optional ByVal bGetImage As Boolean = False) As String
        Dim sSQL As String = ""
        Try
            Dim dbcConnector As IDatabaseInterface = typConnection.dbcConnector
            Dim Handler = DirectCast(typConnection.chlHandler, Handler)

            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "   [Product].[ID] "
            sSQL &= " , [Product].[PrincipalID] "
            ' Translatable fields are built by GetSQL_MLField from Product and Product_ML, so the
            ' Product_ML join below must stay in the query.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "LongDescription")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ShortDescription")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "Product", "Product_ML", "Notes")
            sSQL &= ", [Product].[ProductGroupID] "
            sSQL &= ", [Product].[ProductTypeID] "
            sSQL &= ", [Product].[DGClassID] "
            sSQL &= ", [Product].[DGSubClassID] "
            sSQL &= ", [Product].[DGPackGroupID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DGShippingDesc", "Product", "Product_ML", "DGShippingDesc")
            sSQL &= ", [Product].[DGUNIDNumber] "
            sSQL &= ", [Product].[DGUNIDNumberID] "
            sSQL &= ", [Product].[TraceabilityID] "
            sSQL &= ", [Product].[NonInventoryItem] "
            sSQL &= ", [Product].[NonSaleableItem] "
            sSQL &= ", [Product].[BuyItem] "
            sSQL &= ", [Product].[MakeItem] "
            sSQL &= ", [Product].[SOH_UOMID] "
            sSQL &= ", [Product].[Purchase_UOMID] "
            sSQL &= ", [Product].[Storage_UOMID] "
            sSQL &= ", [Product].[Sales_UOMID] "
            sSQL &= ", [Product].[Shipping_UOMID] "
            sSQL &= ", [Product].[TaxRateID] "
            sSQL &= ", [Product].[PackSize] "
            sSQL &= ", [Product].[CostPrice] "
            sSQL &= ", [Product].[KiloPriced] "
            sSQL &= ", [Product].[FIFOAlertDays] "
            sSQL &= ", [Product].[Active] "
            sSQL &= ", [Product].[DateCreated] "
            sSQL &= ", [Product].[LastUpdated] "
            sSQL &= ", [Product].[DGEPGNumber] "
            sSQL &= ", [Product].[DGPackTypeUOMID] "
            sSQL &= ", [Product].[FlashPoint] "
            sSQL &= ", [Product].[Hazchem] "
            sSQL &= ", [Product].[SDSEffectiveDate] "
            sSQL &= ", [Product].[IMDGCodePageNo] "
            sSQL &= ", [Product].[ProtectionID] "
            sSQL &= ", [Product].[PoisonSchedule] "
            sSQL &= ", [Product].[ContainerType] "
            sSQL &= ", [Product].[SpecificGravity] "
            sSQL &= ", [Product].[ExciseDutyID] "
            sSQL &= ", [Product].[LastCostDate] "
            sSQL &= ", [Product].[LastPurchaseCost] "
            sSQL &= ", [Product].[LastPurchaseDate] "
            sSQL &= ", [Product].[LastLabourCost] "
            sSQL &= ", [Product].[LastOverheadCost] "
            sSQL &= ", [Product].[LastMaterialCost] "
            sSQL &= ", [Product].[LastExternalProcCost] "
            sSQL &= ", [Product].[LastPackagingCost] "
            sSQL &= ", [Product].[LastProductionDate] "
            sSQL &= ", [Product].[LastLandedCost] "
            sSQL &= ", [Product].[FormulaID] "
            sSQL &= ", [Product].[CustomerID] "
            sSQL &= ", [Product].[AlwaysPackaged] "
            sSQL &= ", [Product].[ShelfLifeInterval] "
            sSQL &= ", [Product].[ShelfLifeIntervalID] "
            sSQL &= ", [Product].[MfgDateRequired] "
            sSQL &= ", [Product].[Wastage] "
            sSQL &= ", [Product].[RcptTestInterval] "
            sSQL &= ", [Product].[RcptTestIntervalID] "
            sSQL &= ", [Product].[LastRcptTestDate] "
            sSQL &= ", [Product].[COARequired] "
            sSQL &= ", [Product].[MandQARelease] "
            sSQL &= ", [Product].[ReceiptQuSetID] "
            sSQL &= ", [Product].[CompletionQuSetID] "
            sSQL &= ", [Product].[DespatchQuSetID] "
            sSQL &= ", [Product].[BatchStartQuSetID] "
            sSQL &= ", [Product].[BatchFinishQuSetID] "
            sSQL &= ", [Product].[BatchIntervalQuSetID] "
            sSQL &= ", [Product].[ShiftStartQuSetID] "
            sSQL &= ", [Product].[ShiftFinishQuSetID] "
            sSQL &= ", [Product].[BatchIssueQuSetID] "
            sSQL &= ", [Product].[NoMixedPackages] "
            sSQL &= ", [Product].[QATestInterval] "
            sSQL &= ", [Product].[PurchaserID] "
            sSQL &= ", [Product].[CostMethodID] "
            sSQL &= ", [Product].[PackagePrefixID] "
            sSQL &= ", [Product].[ServingSize] "
            sSQL &= ", [Product].[PosRelDateFormatID] "
            sSQL &= ", [Product].[IsPrototypeFlag] "
            sSQL &= ", [Product].[PurchasingOfficerID] "
            sSQL &= ", [Product].[PurchasingMethodID] "
            sSQL &= ", [Product].[ReplenishMethodID] "
            sSQL &= ", [Product].[SundryItem] "
            sSQL &= ", [Product].[CreatedByID] "
            sSQL &= ", [Product].[UpdatedByID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "SalesNotes", "Product", "Product_ML", "SalesNotes")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "SalesDescription", "Product", "Product_ML", "SalesDescription")
            sSQL &= ", [Product].[FileMakerExternalID] "
            sSQL &= ", [Product].[ProductLineID] "
            sSQL &= ", [Product].[ProductSeriesID] "
            sSQL &= ", [Product].[InwardScanTypeID] "
            sSQL &= ", [Product].[OutwardScanTypeID] "
            sSQL &= ", [Product].[StocktakeScanTypeID] "
            sSQL &= ", [Product].[MovementScanTypeID] "
            sSQL &= ", [Product].[FreeStorageDays] "
            sSQL &= ", [Product].[SerialBatchLength] "
            sSQL &= ", [Product].[StorageProdGroupID] "
            sSQL &= ", [Product].[DefaultSalesOrderTypeID] "
            sSQL &= ", [Product].[ProductSalesGroupID] "
            sSQL &= ", [Product].[ProductFinanceGroupID] "
            sSQL &= ", [Product].[PriorityReleaseFlag] "
            sSQL &= ", [Product].[IsKitProduct] "
            sSQL &= ", [Product].[IsKitAssembledPrePick] "
            sSQL &= ", [Product].[KitDescription] "
            sSQL &= ", [Product].[WEBBodyText] "
            sSQL &= ", [Product].[CycleCountCategoryID] "
            sSQL &= ", [Product].[AcceptableCountVariance] "
            sSQL &= ", [Product].[WMSProductID] "
            sSQL &= ", [Product].[ProductColourObjectID] "
            sSQL &= ", [Product].[ProductColourObjectID2] "
            sSQL &= ", [Product].[ProductColourObjectID3] "
            sSQL &= ", [Product].[ProductMaterialID] "
            sSQL &= ", [Product].[ProductColourID] "
            sSQL &= ", [Product].[MFGProgrammingCode] "
            sSQL &= ", [Product].[ProductStatsGroupID] "
            sSQL &= ", [Product].[IsAccessoryKit] "
            sSQL &= ", [Product].[ProductSizeID] "
            sSQL &= ", [Product].[ProductStyleID] "
            sSQL &= ", [Product].[DepartmentID] "
            sSQL &= ", [Product].[useMFGProductGrainOrientation] "
            sSQL &= ", [Product].[WeightTowball] "
            sSQL &= ", [Product].[WeightTare] "
            sSQL &= ", [Product].[WeightLoading] "
            sSQL &= ", [Product].[IncludeSlipSheet] "
            sSQL &= ", [Product].[Capacity] "
            sSQL &= ", [Product].[CombustibleID] "
            sSQL &= ", [Product].[SDSExpiryDate] "
            sSQL &= ", [Product].[MHFMixture] "
            sSQL &= ", [Product].[SecuritySensitiveFlag] "
            sSQL &= ", [Product].[TemperatureControlMin] "
            sSQL &= ", [Product].[TemperatureControlMax] "
            sSQL &= ", [Product].[SADTMaxTemp] "
            sSQL &= ", [Product].[PallettypeID] "
            ' The image blob is selected only on request, so plain lists don't fetch it. Callers
            ' pass the same flag to Populate_ProductList so it knows whether the column is
            ' present.
            If bGetImage Then sSQL &= ", [Product].[ProductImage] "

            sSQL &= " FROM [Product] "
            sSQL &= " LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID]"
            ' On SQL Server the language test goes in the ON clause, so a product without a row in
            ' the current language still appears, with Product_ML columns null. The other branch
            ' filters after the join: products with no Product_ML rows at all are kept, but a
            ' product whose only translations are in other languages drops out.
            If dbcConnector.GetDatabaseType = "SQL Server" Then
                ' The language ID is concatenated into the SQL as a number.
                sSQL &= " AND [Product_ML].[LanguageID] = " & Handler.Language.CurrentLanguageID & " " & vbNewLine
            Else
                sSQL &= " WHERE [Product_ML].[ID] IS NULL OR [Product_ML].[LanguageID] = " & Handler.Language.CurrentLanguageID & " " & vbNewLine
            End If

            ' The derived-table alias lets outer conditions such as " WHERE [ID] = @ID" or
            ' "[Product].[ID]" resolve against the inner result.
            sSQL &= ") AS [Product] "
            sSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' The first product sCondition (its own WHERE, on GetSQL_Product's columns) selects; a blank
    ''' product when none does. With bGetImage its image is read too; unless bProductOnly its
    ''' alternate units of measure and allergens are loaded as well.
    ''' </summary>
    Public Shared Function GetProduct(ByVal typConnection As IConnectionVars, ByVal sCondition As String, Optional ByVal bGetImage As Boolean = False, Optional ByVal bProductOnly As Boolean = True, Optional ByVal htParameters As Hashtable = Nothing) As cls_Product
        ' Starts as a blank product, so callers get an empty object rather than Nothing when
        ' nothing matches or an error occurs early.
        Dim typProduct As New cls_Product
        Try
            ' htParameters is handed to GetDataSet, which binds any @names used in sCondition.
            Dim lstProducts As List(Of cls_Product) = Populate_ProductList(typConnection, typConnection.dbcConnector.GetDataSet(GetSQL_Product(typConnection, sCondition, bGetImage), "Table", htParameters), 0, bGetImage)
            If lstProducts.Count = 0 Then Return typProduct
            ' Only the first row is used. If sCondition matches several products, which one comes
            ' back depends on its ORDER BY.
            typProduct = lstProducts(0)
            If Not bProductOnly Then
                ' These are two extra queries per product. The units are bound through @ProductID,
                ' while the allergen condition concatenates the numeric ID.
                typProduct.AlternateUnitOfMeasures = clsProdAltUOM.GetProductUnitsOfMeasure(typConnection, " WHERE [ProductID] = @ProductID", "", New Hashtable From {{"@ProductID", typProduct.ID}}).ToArray
                typProduct.Allergens = clsProductAllergen.GetProductAllergenList(" WHERE [ProductID] = " & typProduct.ID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProduct
    End Function

    ''' <summary>
    ''' The products sCondition (its own WHERE / ORDER BY) selects; unless bProductOnly, each with its
    ''' alternate units of measure. Empty on an error.
    ''' </summary>
    Public Shared Function GetProductList(ByVal typConnection As IConnectionVars, ByVal sCondition As String, Optional ByVal bGetImage As Boolean = False, Optional ByVal bProductOnly As Boolean = True) As List(Of cls_Product)
        Dim lstProducts As New List(Of cls_Product)
        Try
            ' This overload of GetDataSet gets no parameter table, so any values in sCondition
            ' must be written into the text itself.
            lstProducts = Populate_ProductList(typConnection, typConnection.dbcConnector.GetDataSet(GetSQL_Product(typConnection, sCondition, bGetImage)), 0, bGetImage)
            If Not bProductOnly Then
                ' Each product costs one more query for its alternate units; allergens are not
                ' loaded here, unlike in GetProduct.
                For Each typProduct As cls_Product In lstProducts
                    typProduct.AlternateUnitOfMeasures = clsProdAltUOM.GetProductUnitsOfMeasure(typConnection, " WHERE [ProductID] = @ProductID", "", New Hashtable From {{"@ProductID", typProduct.ID}}).ToArray
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstProducts
    End Function

    ''' <summary>
    ''' Inserts the product (GetSQL_Insert_Product) and takes its new ID: with bGenerateCode its code
    ''' is the next PRODUCT auto number, with bAutoIncrementFileMakerID its FileMaker ID the next one;
    ''' imgProductImage (Nothing for none) is stored as its image. In the caller's open transaction
    ''' when bWithinTxn. False on a failure.
    ''' </summary>
    Public Shared Function InsertProduct(ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False,
                                         Optional ByVal imgProductImage As System.Drawing.Image = Nothing, Optional ByVal bAutoIncrementFileMakerID As Boolean = False,
                                         Optional ByVal bGenerateCode As Boolean = False) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim htParameters As New Hashtable
            ' Text placed into the INSERT as the image value: the SQL literal NULL, or the
            ' parameter name once an image is present.
            Dim sImageName As String = "NULL"
            If imgProductImage IsNot Nothing Then
                Using stmImage As New System.IO.MemoryStream
                    ' Images are always stored as PNG bytes, whatever their source format.
                    imgProductImage.Save(stmImage, System.Drawing.Imaging.ImageFormat.Png)
                    htParameters("@ProductImage") = stmImage.ToArray
                End Using
                sImageName = "@ProductImage"
            End If
            Dim sProductCodeSQL As String = ""
            ' Prepends a T-SQL declaration so @ProductCode gets the next PRODUCT auto number
            ' inside the same batch as the insert.
            If bGenerateCode Then sProductCodeSQL = " DECLARE @ProductCode nvarchar(50) " & vbNewLine & " SET @ProductCode = (" & clsCommonFunctions.GenerateNumber(typConnection, clsAutoNumber.Product) & ") "

            ' Opens a transaction only when the caller has none. With bWithinTxn the caller must
            ' commit or roll back.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            bOK = typConnection.dbcConnector.ExecTransaction(GetSQL_Insert_Product(typProduct, sImageName, bAutoIncrementFileMakerID, typConnection, sProductCodeSQL), htParameters)
            ' Identity is read straight after the insert, before any other statement runs on the
            ' connector. typProduct.ID is set before the commit, so it keeps this value even if
            ' the commit then fails.
            If bOK Then typProduct.ID = typConnection.dbcConnector.Identity
            If bOK AndAlso bGenerateCode Then
                ' The generated code exists only in the database, so it is read back. This runs
                ' inside the still-open transaction, so it sees the new row.
                Dim dtsCode As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [Code] FROM [Product] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", typProduct.ID}})
                If typConnection.dbcConnector.DatasetIsEmpty(dtsCode) = TrueFalseErrorType.False Then typProduct.Code = dtsCode.Tables(0).Rows(0).Item(0).ToString
            End If
            If Not bWithinTxn Then
                ' Commits only after a successful insert. A failed commit turns bOK False, so the
                ' next line rolls back.
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                ' Rolls back when either the insert or the commit failed.
                If Not bOK Then typConnection.dbcConnector.RollbackTransaction()
            End If
        Catch ex As Exception
            ' Only a transaction this method opened is rolled back here; a caller's transaction is
            ' left for the caller to handle.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK
    End Function

    ''' <summary>The product with this ID (see the overload above).</summary>
    Public Shared Function GetProduct(ByVal typConnection As IConnectionVars, ByVal lProductID As Long, Optional ByVal bGetImage As Boolean = False, Optional ByVal bProductOnly As Boolean = True) As cls_Product
        ' Binds the ID as @ID against the derived table's [ID] column.
        Return GetProduct(typConnection, " WHERE [ID] = @ID", bGetImage, bProductOnly, New Hashtable From {{"@ID", lProductID}})
    End Function

    ''' <summary>
    ''' Sums the warehouse quantity columns over all WMS_ProdWH rows for the product, giving one row
    ''' of totals. An aggregate with no GROUP BY returns a row even when no warehouse rows match,
    ''' with every SUM NULL, so the loop below turns those into zeros.
    ''' </summary>
    Public Shared Function GetSummarisedDetails(ByVal lProductID As Int64, ByVal typConnection As IConnectionVars) As DataSet
        Dim dst As DataSet = Nothing
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT "
            sSQL &= "  SUM(SOHQty) AS SOHQty"
            sSQL &= ", SUM(CommittedQty) AS CommittedQty "
            sSQL &= ", SUM(OnOrderQty) AS OnOrderQty "
            sSQL &= ", SUM(InTransitQty) AS InTransitQty "
            sSQL &= ", SUM(MFGOnOrderQty) AS InProductionQty "
            sSQL &= ", SUM(MFGCommittedQty) AS ProdCommittedQty "
            ' Available = stock on hand - committed - manufacturing committed. For example, 100 -
            ' 30 - 20 = 50. If any of the three sums is NULL, this result is NULL and then becomes
            ' 0.
            sSQL &= ", SUM(SOHQty) - SUM(CommittedQty) - SUM(MFGCommittedQty) AS AvailQty "
            sSQL &= ", SUM(WIPQty) AS WIPQty "
            sSQL &= ", SUM(FcstCommittedQty) AS FcstCommittedQty "
            sSQL &= ", SUM(FcstOnOrderQty) AS FcstOnOrderQty "
            sSQL &= ", SUM(FcstMfgOnOrderQty) AS FcstMfgOnOrderQty "
            sSQL &= ", SUM(FcstMfgCommittedQty) AS FcstMfgCommittedQty "
            sSQL &= " FROM WMS_ProdWH "
            sSQL &= " WHERE ProductID = " & lProductID

            dst = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Exit Try skips the NULL clean-up and returns dst as GetDataSet gave it.
                    Exit Try
                Case TrueFalseErrorType.True
                    Exit Try
            End Select

            Dim i As Integer
            ' Replaces DBNull in the single result row with 0 so callers can convert values
            ' without null checks. Only the in-memory DataSet changes.
            For i = 0 To dst.Tables(0).Columns.Count - 1
                If IsDBNull(dst.Tables(0).Rows(0).Item(i)) Then
                    dst.Tables(0).Rows(0).Item(i) = 0
                End If
            Next i
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dst
    End Function
    ''' <summary>
    ''' Returns the stock-on-hand unit of measure ID for the given product.
    ''' </summary>
    ''' <param name="lProductID">The ID of the given Product</param>
    Public Shared Function GetProductSOH_UOMID(lProductID As Int64, typConnection As IConnectionVars) As Int64
        ' Returns 0 for a zero ID without querying. It also returns 0 when the product is missing
        ' or an error occurs.
        Dim lSOH_UOMID As Int64
        Try
            Dim sSQL As String = ""
            If lProductID = 0 Then Return 0
            sSQL = "SELECT SOH_UOMID FROM Product WHERE ID = " & lProductID
            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                Case TrueFalseErrorType.True
                    Exit Function
            End Select

            ' The assignment converts the column value. A NULL value raises an exception, which
            ' the Catch reports, and the method then returns 0.
            lSOH_UOMID = dst.Tables(0).Rows(0).Item("SOH_UOMID")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lSOH_UOMID
    End Function
    ''' <summary>
    ''' Same pattern as GetProductSOH_UOMID for Sales_UOMID: 0 for a zero ID, a missing product, a
    ''' NULL value or an error.
    ''' </summary>
    Public Shared Function GetProductSales_UOMID(lProductID As Int64, typConnection As IConnectionVars) As Int64
        Dim lSales_UOMID As Int64
        Try
            Dim sSQL As String = ""
            If lProductID = 0 Then Return 0
            sSQL = "SELECT Sales_UOMID FROM Product WHERE ID = " & lProductID
            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                Case TrueFalseErrorType.True
                    Exit Function
            End Select

            lSales_UOMID = dst.Tables(0).Rows(0).Item("Sales_UOMID")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lSales_UOMID
    End Function
    ''' <summary>
    ''' Same pattern for TraceabilityID, with the result starting at 0.
    ''' </summary>
    Public Shared Function GetProductTraceability(lProductID As Int64, typConnection As IConnectionVars) As Int64
        Dim lTraceabilityID As Int64 = 0
        Try
            Dim sSQL As String = ""
            If lProductID = 0 Then Return 0
            sSQL = "SELECT TraceabilityID FROM Product WHERE ID = " & lProductID
            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                Case TrueFalseErrorType.True
                    Exit Function
            End Select

            lTraceabilityID = dst.Tables(0).Rows(0).Item("TraceabilityID")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lTraceabilityID
    End Function
    ''' <summary>
    ''' Unlike the getters above, a zero ID still runs the query, and the method returns 0 when no
    ''' row comes back.
    ''' </summary>
    Public Shared Function GetProductGroupID(lProductID As Int64, typConnection As IConnectionVars) As Int64
        Dim lProductGroupID As Int64

        Try
            Dim sSQL As String = "SELECT ProductGroupID FROM Product WHERE Product.ID = " & lProductID
            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                Case TrueFalseErrorType.True
                    Exit Function
            End Select

            lProductGroupID = dst.Tables(0).Rows(0).Item("ProductGroupID")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lProductGroupID
    End Function
    ''' <summary>
    ''' Returns Nothing when the product is missing, has no image or the query fails. Otherwise the
    ''' stored bytes go through clsImages.BytesToImage.
    ''' </summary>
    Public Shared Function GetProductImage(lProductID As Int64, typConnection As IConnectionVars) As System.Drawing.Image
        GetProductImage = Nothing

        Try
            Dim dst As DataSet
            Dim sSQL As String = ""
            sSQL = "SELECT ProductImage FROM Product WHERE ID = " & lProductID
            dst = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                Case TrueFalseErrorType.True
                    Exit Function
            End Select

            With dst.Tables(0).Rows(0)
                If Not IsDBNull(.Item("ProductImage")) Then GetProductImage = clsImages.BytesToImage(.Item("ProductImage"), typConnection)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Functions Called From Search Object"
    ''' <summary>When set, the lookup (GetDetails) finds kit products only.</summary>
    Public Property KitProductsOnly As Boolean = False

    ''' <summary>
    ''' Resolves the lookup for the search control. It returns True and fills lID, sCode and
    ''' sDescription only when exactly one product matches; otherwise the ByRef values are left
    ''' unchanged. FullID looks up the ID directly with none of the filters below. Other modes match
    ''' on code or description among active products, narrowed by principal (sSearch1), a
    ''' product-type filter (sSearch2) and the instance's customer, group, prototype and kit
    ''' settings.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Int64, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            If eSearch <> eSearchField.FullID Then
                ' TOP 2 is enough to tell one match from several without reading every match.
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [Product].[ID] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "Product", "Product_ML", "Code")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(chlHandler, "LongDescription", "Product", "Product_ML", "LongDescription")
            sSQL &= ", [Product].[PrincipalID] " & vbNewLine
            sSQL &= ", [Product].[NonInventoryItem] " & vbNewLine
            sSQL &= ", [Product].[MakeItem] " & vbNewLine
            sSQL &= ", [Product].[BuyItem] " & vbNewLine
            sSQL &= ", [Product].[NonSaleableItem] " & vbNewLine
            sSQL &= ", [Product].[Active] "
            sSQL &= ", [Product].[CustomerID] "
            sSQL &= ", [Product].[IsKitProduct] "
            sSQL &= ", [Product].[ProductGroupID] "

            sSQL &= " FROM [Product] "
            sSQL &= " LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID]"
            ' The language test sits in the ON clause, so products without a translation in the
            ' current language can still be found.
            sSQL &= " AND [Product_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine

            If eSearch = eSearchField.FullID Then
                sSQL &= " WHERE [Product].[ID] = " & lID

            Else

                ' Prototype exclusion goes inside the derived table, before the outer WHERE. With
                ' no security object, prototypes are excluded only when _bSuppressPrototypes is
                ' set.
                If (Not chlHandler.SecurityObject Is Nothing AndAlso Not chlHandler.SecurityObject.Permission("mnuProduct_EditPrototype")) Or _bSuppressPrototypes Then
                    'Security not given for prototypes (or we choose not to allow them)
                    sSQL &= " WHERE      [Product].[IsPrototypeFlag] = " & YesNoType.No
                End If
                ' Closes the inner query. The outer WHERE is always opened, and only the Code and
                ' Description modes add a match condition after it.
                sSQL &= " ) As [Product] "
                sSQL &= " WHERE "

                Select Case eSearch
                    Case eSearchField.Code
                        ' The search text passes through Str2SQL before being concatenated into
                        ' the SQL.
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL &= " LongDescription = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' Only active products can be matched by code or description.
                sSQL &= " AND Active = 1 "

                If sSearch1 <> "" Then
                    ' Val reads the leading number, so "12abc" becomes 12 and non-numeric text
                    ' becomes 0.
                    sSQL &= " AND [PrincipalID] = " & CLng(Val(sSearch1))
                End If

                If _lCustomerID <> 0 Then
                    '[Product].[CustomerID] can either be null (own stock), the specified customerID (Customer stock) or the specified customer's parentID (Consignment Stock).
                    sSQL &= " AND (CustomerID = 0 OR CustomerID = " & _lCustomerID & " OR CustomerID = " & _lParentID & ") "
                End If

                ' The Int64 is tested as a Boolean, so any non-zero group ID applies the filter.
                If _lProductGroupID Then
                    sSQL &= " AND [ProductGroupID] = " & _lProductGroupID
                End If

                'special filters
                If sSearch2 <> "" Then
                    Dim sTmpSQL As String = ""
                    ' sSearch2 holds a numeric eProdSearchType value. Text or a number outside the
                    ' listed cases adds no filter.
                    Select Case Val(sSearch2)
                        Case eProdSearchType.InventoryProducts
                            sTmpSQL = " NonInventoryItem = " & YesNoType.No
                        Case eProdSearchType.ManufacturedProducts
                            sTmpSQL = " MakeItem = " & YesNoType.Yes
                        Case eProdSearchType.PurchasedProducts
                            sTmpSQL = " BuyItem = " & YesNoType.Yes
                        Case eProdSearchType.SalesProducts
                            sTmpSQL = " NonSaleableItem = " & YesNoType.No
                        Case Else
                            'If secondary search is set to "No Filter" we should see all;
                            'we don't need any special logic.
                            sTmpSQL = ""
                    End Select
                    If sTmpSQL <> "" Then
                        ' sSQL always holds the query by this point, so AND is always prefixed,
                        ' joining the filter to the conditions above.
                        If sSQL <> "" Then sSQL &= " AND "
                        sSQL &= sTmpSQL
                    End If
                End If

                ' Set through the KitProductsOnly property before the lookup runs.
                If KitProductsOnly Then
                    sSQL &= " AND IsKitProduct = " & YesNoType.Yes
                End If

            End If

            Dim dst As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dst)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    GetDetails = False
                    Exit Function
                Case TrueFalseErrorType.True
                    GetDetails = False
                    Exit Function
                Case TrueFalseErrorType.False
                    ' Two rows (the TOP 2 cap) mean the entry is ambiguous, so the lookup fails
                    ' and the ByRef values stay as they were.
                    If dst.Tables(0).Rows.Count > 1 Then
                        GetDetails = False
                        Exit Function
                    Else
                        ' The values are converted on assignment. A NULL code or description
                        ' raises an exception, which the Catch turns into a False result.
                        sCode = dst.Tables(0).Rows(0).Item("Code")
                        sDescription = dst.Tables(0).Rows(0).Item("LongDescription")
                        lID = dst.Tables(0).Rows(0).Item("ID")
                        GetDetails = True
                        Exit Function
                    End If
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, because every other path leaves through Exit Function.
        GetDetails = False
    End Function

    ''' <summary>
    ''' Sets the checkbox caption to customer-stock wording when a customer ID above zero is given,
    ''' and to own-stock wording otherwise. The texts come from the shared translation cache, which
    ''' is reloaded when it has not been loaded yet or the current language has changed since the
    ''' last load.
    ''' </summary>
    Public Shared Sub SetOwnStockOnlyText(lCustomerID As Int64, chkOwnStockOnly As LANTAVIA_DX_Checkbox, typConnection As IConnectionVars)
        Try
            ' Or evaluates both tests. Either one triggers a reload.
            If _sCustomerStockOnly = "" Or _lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                LoadCheckboxTranslations(typConnection)
            End If
            If lCustomerID > 0 Then
                'display text indicating that we are searching only customer's own stock
                If _sCustomerStockOnly = "" Then _sCustomerStockOnly = "Customer's stock only"
                chkOwnStockOnly.Text = _sCustomerStockOnly
            Else
                If _sOwnStockOnly = "" Then _sOwnStockOnly = "Own stock only"
                chkOwnStockOnly.Text = _sOwnStockOnly
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Shared Sub LoadCheckboxTranslations(typConnection As IConnectionVars)
        Try
            ' Both texts are read from the TRANSLATIONS parameters by description.
            _sCustomerStockOnly = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.STRING, "Customer's Stock Only", SearchParam_SortByTypes.Description)
            _sOwnStockOnly = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.STRING, "Own stock only", SearchParam_SortByTypes.Description)

            ' The language is recorded only after both lookups succeed. If either throws, the ID
            ' stays unchanged, so the next call tries again.
            _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region


End Class
