Public Class clsStockForecast
    ''' <summary>
    ''' Raised once per GetForecastData run, after the product query has returned rows and before
    ''' any forecast order is deleted. It carries the number of products about to be forecast, so a
    ''' listener can size a progress display; the sender passed is always Nothing.
    ''' </summary>
    Public Event NumRecordsAffected(sender As Object, e As StockForecastRecordArgs)
    ''' <summary>
    ''' Raised after each product's forecast has been fetched and merged, including products that
    ''' returned no forecast rows. It is not raised for the product on which an abort or a forecast
    ''' query error ends the loop.
    ''' </summary>
    Public Event RecordProcessed(sender As Object, e As System.EventArgs)
    ''' <summary>
    ''' Carries the product count for NumRecordsAffected; the value is fixed when the object is
    ''' constructed and can only be read afterwards.
    ''' </summary>
    Public Class StockForecastRecordArgs
        Inherits System.EventArgs
        Private _iNumRecords As Integer
        Public ReadOnly Property NumRecords As Integer
            Get
                Return _iNumRecords
            End Get
        End Property
        Public Sub New(ByVal iNumRecords As Integer)
            _iNumRecords = iNumRecords
        End Sub
    End Class

#Region "Private Variables"
    ''' <summary>
    ''' Forecast default values, created on the first GetForecastData call and then reused by every
    ''' instance because the field is Shared; only FORECASTING_METHOD is read from it here.
    ''' </summary>
    Private Shared _typForecastDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Translated document type labels, shared by all instances. GetForecastData loads them
    ''' together while this first one is still empty. PopulateResults writes them into rows and
    ''' MonthlySalesActualVsForecast compares row descriptions against them, so all of them must be
    ''' loaded before any row is built.
    ''' </summary>
    Private Shared _sSalesOrder As String
    Private Shared _sSalesForecast As String
    Private Shared _sPurchaseOrder As String
    Private Shared _sPurchaseForecast As String
    Private Shared _sMFGJobComp As String
    Private Shared _sMFGJobIssue As String
    Private Shared _sBatchComp As String
    Private Shared _sBatchForecastComp As String
    Private Shared _sBatchIssue As String
    Private Shared _sBatchForecastIssue As String
    Private Shared _sInitial As String
    Private Shared _sClosing As String
    ''' <summary>
    ''' Comma-separated grade IDs from the GRADES_FOR_REPORTING parameters, rebuilt on each
    ''' GetForecastData call. An empty string leaves the GradeSOHQty column out of the product
    ''' query, while Nothing makes GetSQL_GetForecast load the list first.
    ''' </summary>
    Private Shared _sReportingGrades As String
    ''' <summary>
    ''' Holds bIncludeForecasts from the last GetForecastData call. PopulateResults only routes rows
    ''' through MonthlySalesActualVsForecast when this is set and the forecasting method's
    ''' FlagField1 is Yes.
    ''' </summary>
    Private Shared _bShowForecastOrders As Boolean

    ''' <summary>
    ''' Product whose forecast rows PopulateResults is currently building; it is passed on to the
    ''' shortage and actual-versus-forecast helpers.
    ''' </summary>
    Private Shared _lProductIDNow As Long
    ''' <summary>
    ''' Running balances of the last row PopulateResults added for the current product. They are
    ''' zeroed at the start of each product, and MonthlySalesActualVsForecast adds the next row's
    ''' movements to them, so rows must be handled in the order the forecast query returns them.
    ''' </summary>
    Private Shared _decPreviousNetStockQty As Decimal = 0
    Private Shared _decPreviousNetTotalQty As Decimal = 0
    Private Shared _decPreviousWorstCaseQty As Decimal = 0
    Private Shared _decPreviousActSOH As Decimal = 0
    Private Shared _decPreviousFcsSOH As Decimal = 0

    ''' <summary>
    ''' Parameter record for the configured forecasting method, replaced on each GetForecastData
    ''' call; its FlagField1 chooses how PopulateResults fills the actual and forecast columns.
    ''' </summary>
    Private _typParamForecastingMethod As New LANTAVIA.Entities.cls_Param
    ''' <summary>
    ''' Set by AbortProcess and cleared at the start of GetForecastData, so only a request made
    ''' while a run is in progress has any effect.
    ''' </summary>
    Private _bAbortProcessing As Boolean
    Private _sCompanyName As String
    ''' <summary>
    ''' Date after which manufacturing daily averages replace job issues in CalcDtvAverageColumns;
    ''' it equals the up-to date when no usable minimum release date is configured.
    ''' </summary>
    Private _dteMFGStartForecast As DateTime
    ''' <summary>
    ''' Operating days after the manufacturing start date, refilled by GetDteMFGStartForecast on
    ''' each call.
    ''' </summary>
    Private _lstWorkDatesForMFGAvg As New List(Of Date)
    ''' <summary>
    ''' Operating days from today through the up-to date; CalcDtvAverageColumns inserts at most one
    ''' daily average row per entry, in list order.
    ''' </summary>
    Private _lstWorkDatesForSALESAvg As New List(Of Date)
    ''' <summary>
    ''' Last creditor and supplier-product records looked up by PopulateResults. They are kept
    ''' between rows and products, so consecutive rows with the same supplier and product reuse them
    ''' instead of querying again.
    ''' </summary>
    Private _typSupplier As New LANTAVIA.Entities.cls_Creditor
    Private _typSupplierProduct As New LANTAVIA.Entities.cls_WMS_SupplierProduct

#End Region
#Region " Private Functions "
    ''' <summary>
    ''' Filter choices copied from the latest GetForecastData call. GetSQLProductList reads them to
    ''' build its WHERE clause and GetOutOfStockDate reads the below-minimum flag, so both rely on
    ''' GetForecastData having set them.
    ''' </summary>
    Private _bBuyOnly As Boolean
    Private _bExcludeConsumables As Boolean
    Private _bExcludeZeroCost As Boolean
    Private _bFinishedOnly As Boolean
    Private _bPackagingOnly As Boolean
    Private _bRawOnly As Boolean
    Private _lCustomerID As Long
    Private _lProductID As Long
    Private _lProductTypeID As Long
    Private _lReportingGroupID As Long
    Private _lSupplierID As Long
    Private _lWarehouseID As Long
    Private _lProductGroupID As Long
    Private _bBelowMinOnly As Boolean

#End Region

#Region " Public Subs "
    ''' <summary>
    ''' Only raises the flag. The running GetForecastData loop notices it between products and
    ''' around each forecast query, and DeleteForecasts notices it between order lines and rolls
    ''' back. The flag is instance state, so this must be called on the same object that is running
    ''' the forecast.
    ''' </summary>
    Public Sub AbortProcess(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _bAbortProcessing = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region
#Region " Public Functions "

    ''' <summary>
    ''' Returns a DataView over the schema from InitialiseDataView, holding the forecast rows of
    ''' each matching product in product-code order. It returns Nothing only when the view cannot be
    ''' created. On an empty product list, a query error, a failed deletion, an abort or an
    ''' exception, it returns whatever rows were built so far, possibly none.
    ''' </summary>
    Public Function GetForecastData(ByVal lProductID As Long, ByVal lProductTypeID As Long, ByVal lProductGroupID As Long, ByVal lWarehouseID As Long, ByVal lReportingGroupID As Long, ByVal dteUpToDate As DateTime, ByVal dteForecastFromDate As DateTime, ByVal dteUpToDateMFG As DateTime, ByVal bBelowMinOnly As Boolean, ByVal bShowWorstCase As Boolean, ByVal bIncludeForecasts As Boolean, ByVal bIncludeComponents As Boolean, ByVal bBuyOnly As Boolean, ByVal bRawOnly As Boolean, ByVal bPackagingOnly As Boolean, ByVal bFinishedOnly As Boolean, ByVal bIncNonZero As Boolean,
                                              ByVal lCustomerID As Long, ByVal lSupplierID As Long, ByVal bExcludeConsumables As Boolean, ByVal bExcludeZeroCost As Boolean, ByVal lstProducts As List(Of Long), ByVal bDeleteForecasts As Boolean, ByVal bSuppressErrors As Boolean, ByVal sSummariseBy As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView

        ' Stored in fields because GetSQLProductList and GetOutOfStockDate read these values
        ' instead of taking them as parameters.
        _bBuyOnly = bBuyOnly
        _bExcludeConsumables = bExcludeConsumables
        _bExcludeZeroCost = bExcludeZeroCost
        _bFinishedOnly = bFinishedOnly
        _bPackagingOnly = bPackagingOnly
        _bRawOnly = bRawOnly
        _lCustomerID = lCustomerID
        _lProductGroupID = lProductGroupID
        _lProductID = lProductID
        _lProductTypeID = lProductTypeID
        _lReportingGroupID = lReportingGroupID
        _lSupplierID = lSupplierID
        _lWarehouseID = lWarehouseID
        _bBelowMinOnly = bBelowMinOnly

        Dim sSQL As String = ""
        Dim dtsData As DataSet
        Dim dtvResults As New DataView
        Dim dtsProductForecast As DataSet
        Dim lArrayCount As Integer
        Dim lstProductAndComponents As New List(Of Long)
        Dim eSummariseBy As LANTAVIA.Enums.YesNoType = LANTAVIA.Enums.YesNoType.No

        Dim eBlwMinYN As LANTAVIA.Enums.YesNoType
        Dim eShowWorstCaseYN As LANTAVIA.Enums.YesNoType
        Dim eIncludeForecastOrdersYN As LANTAVIA.Enums.YesNoType
        Dim eShowNonZero As LANTAVIA.Enums.YesNoType

        _bShowForecastOrders = bIncludeForecasts

        ' Created once and kept in a Shared field, so later calls and other instances reuse the
        ' same defaults object.
        If _typForecastDefaults Is Nothing Then
            _typForecastDefaults = New clsDefaultValueVar(typConnection, "STOCK_FORECAST")
        End If

        ' Val turns a missing or non-numeric default into 0, and that number is what GetParamClass
        ' receives.
        Dim lForecastingMethod As Long = Val(_typForecastDefaults.GetValue("FORECASTING_METHOD", LANTAVIA.Enums.EnumReturnValue.Value))
        _typParamForecastingMethod = typConnection.prmParameters.GetParamClass("FORECASTING_METHOD", lForecastingMethod)

        ' A Nothing list is treated the same as an empty one, meaning no product selection was
        ' made.
        If lstProducts Is Nothing Then lstProducts = New List(Of Long)

        Try

            _bAbortProcessing = False
            ' Flags that are False leave their YesNoType locals at the enum's default value, and
            ' that value is what the forecast function receives.
            If bBelowMinOnly = True Then
                eBlwMinYN = LANTAVIA.Enums.YesNoType.Yes
            End If
            If bShowWorstCase = True Then
                eShowWorstCaseYN = LANTAVIA.Enums.YesNoType.Yes
            End If
            If bIncludeForecasts = True Then
                eIncludeForecastOrdersYN = LANTAVIA.Enums.YesNoType.Yes
            End If
            If bIncNonZero = True Then
                eShowNonZero = LANTAVIA.Enums.YesNoType.Yes
            End If
            ' In VB a Nothing string compares equal to an empty string. This block therefore runs
            ' on the first call in the process, and again whenever the first translation came back
            ' empty, and it loads all twelve labels together.
            If _sSalesOrder = "" Then
                _sSalesOrder = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Sales Order", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sSalesForecast = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Sales Forecast", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sPurchaseOrder = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Purchase Order", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sPurchaseForecast = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Purchase Forecast", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sMFGJobComp = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Job Complete", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sMFGJobIssue = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Job Issue", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sBatchComp = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Batch Complete", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sBatchForecastComp = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Batch Forecast Complete", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sBatchIssue = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Batch Issue", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sBatchForecastIssue = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Batch Forecast Issue", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sInitial = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Initial Stock", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
                _sClosing = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Exact, "Closing Stock", LANTAVIA.Enums.SearchParam_SortByTypes.DateField1)
            End If

            ' The result table is created before any query so that every early exit below can
            ' return a valid, possibly empty view.
            dtvResults = InitialiseDataView(typConnection)
            If dtvResults Is Nothing Then
                Return Nothing
            End If

            ' Reloaded on each run so grade changes are picked up; GetSQLProductList reads the
            ' result straight after.
            InitialiseReportingGrades(typConnection)

            ' With components requested, the product query is widened to every component ID as
            ' well as the selected products.
            If bIncludeComponents Then
                Dim CompList As List(Of Long)
                ' A multi-product selection gathers the components of each selected product in
                ' turn and appends them; duplicates are kept and simply repeat IDs inside the IN
                ' list.
                If lstProducts.Count > 0 Then
                    For lArrayCount = 0 To lstProducts.Count - 1
                        CompList = GetComponents(lstProducts(lArrayCount), lWarehouseID, typConnection, True)
                        If lstProductAndComponents Is Nothing Then
                            lstProductAndComponents = CompList
                        Else
                            lstProductAndComponents.AddRange(CompList)
                        End If
                    Next

                Else
                    lstProductAndComponents = GetComponents(lProductID, lWarehouseID, typConnection, True)

                End If

                ' GetComponents returns Nothing on a database error; the run then stops with the
                ' empty result view.
                If lstProductAndComponents Is Nothing Then Return dtvResults
            End If

            ' The product query fixes which products are forecast and in what order. Each of its
            ' rows also carries the minimum and maximum levels, average usage and supplier
            ' defaults that PopulateResults copies into every forecast row of that product.
            sSQL = GetSQLProductList(typConnection, lstProducts, lstProductAndComponents)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            clsCommonFunctions.DebugWriteline("clsStockForecast(201) sSQL:" & sSQL)

            ' No means rows were found. Yes means no product matched, which shows a message unless
            ' errors are suppressed. Err reports the connector's exception. Both of these return
            ' the empty view.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.No '(But 'Yes' is the Error we're looking for)
                    ' Continue Business ...

                Case LANTAVIA.Enums.TrueFalseErrorType.Yes
                    If Not bSuppressErrors Then
                        typConnection.chlHandler.MLMsg_Handler("clsStockForecast_1", MsgBoxStyle.Exclamation)
                    End If
                    Return dtvResults

                Case LANTAVIA.Enums.TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return dtvResults

            End Select

            RaiseEvent NumRecordsAffected(Nothing, New StockForecastRecordArgs(dtsData.Tables(0).Rows.Count))

            'Delete Forecast Orders
            If bDeleteForecasts Then
                ' Forecast purchase-order lines of every listed product are deleted first, in one
                ' transaction, so they are gone before any forecast is fetched. A failed or
                ' aborted deletion ends the run with the empty view.
                If Not DeleteForecasts(dtsData, typConnection) Then
                    Return dtvResults
                End If
            End If

            ' One database forecast query per product row, in product-code order.
            For lArrayCount = 0 To dtsData.Tables(0).Rows.Count - 1
                If _bAbortProcessing Then Exit For

                eSummariseBy = LANTAVIA.Enums.YesNoType.No

                ' The summarise option is free text. Any text containing the lower-case word run
                ' asks the forecast function to split by run reference; Contains is
                ' case-sensitive.
                If sSummariseBy IsNot Nothing AndAlso sSummariseBy.Contains("run") Then
                    eSummariseBy = LANTAVIA.Enums.YesNoType.Yes
                End If

                ' ProductID comes from the product query, not from lProductID, so components added
                ' to the product list are forecast too.
                sSQL = GetSQL_GetForecast(dtsData.Tables(0).Rows(lArrayCount).Item("ProductID"),
                                         lWarehouseID,
                                         dteUpToDate,
                                         dteUpToDateMFG,
                                         eBlwMinYN,
                                         eShowWorstCaseYN,
                                         eIncludeForecastOrdersYN,
                                         eShowNonZero, typConnection, eSummariseBy)

                ' In VB an empty string also equals Nothing here; either one becomes a single
                ' space so the Contains call below cannot fail on Nothing.
                If sSummariseBy = Nothing Then
                    sSummariseBy = " "
                End If

                ' Run-reference ordering is only added when summarising by run, which keeps each
                ' run's lines together within a date. In both orders, rows with the higher
                ' IsPurchOrder value come first among lines sharing a line type and ETA date.
                If sSummariseBy.Contains("run") Then
                    sSQL &= " ORDER BY LineType, ETADate, IsPurchOrder DESC, RunReference, ChassisNumber, OrderDate, OrderNo"
                Else
                    sSQL &= " ORDER BY LineType, ETADate, IsPurchOrder DESC, ChassisNumber, OrderDate, OrderNo"
                End If

                dtsProductForecast = typConnection.dbcConnector.GetDataSet(sSQL)

                ' Checked again after the possibly slow query, so an abort does not wait for the
                ' merge.
                If _bAbortProcessing Then Exit For

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProductForecast)
                    ' Only a non-empty result is merged. An empty forecast is normal and adds no
                    ' rows, while a query error stops all remaining products.
                    Case LANTAVIA.Enums.TrueFalseErrorType.No '(But 'No' is the condition when we don't want it to cause an ERROR show!)
                        ' Continue...
                        PopulateResults(dtvResults, dtsData.Tables(0).Rows(lArrayCount), dtsProductForecast, lWarehouseID, dteForecastFromDate, typConnection)

                    Case LANTAVIA.Enums.TrueFalseErrorType.Yes
                        ' Nothing found - still not an error!

                    Case LANTAVIA.Enums.TrueFalseErrorType.Err
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Exit For

                End Select

                If _bAbortProcessing Then Exit For

                RaiseEvent RecordProcessed(Nothing, New System.EventArgs)

            Next lArrayCount

        Catch ex As Exception
            ' Any exception ends the loop; rows already added stay in the view returned below.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvResults

    End Function
    ''' <summary>
    ''' It creates a searching criteria for products to get forecasts. 
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="lstProducts">Selected (summarised) products by the operator from the forecast grid.</param>
    ''' <returns>The list of products that the searching criteria used to find their forecasts.</returns>
    ''' <remarks></remarks>
    Function GetSQLProductList(typConnection As LANTAVIA.Interfaces.IConnectionVars, lstProducts As List(Of Long), lstComponents As List(Of Long)) As Object
        Dim sSQL As String = ""

        Try
            'Get all warehouse avergae forecasts if required by the client, otherwise for a given warehouse only.
            Dim bIncludeAvgsFromAllWarehouses As Boolean = clsClientPreferences.GetClientPrefYesNo("INCL_ALL_WHS_IN_DAILY_AVG_FORECASTS", typConnection, LANTAVIA.Enums.YesNoType.No) = LANTAVIA.Enums.YesNoType.Yes
            ' The product select is wrapped as a derived table named Products so that the outer
            ' WHERE can filter on the computed ProductCost and SupplierID aliases, which the inner
            ' WHERE cannot reference.
            sSQL = "SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  WMS_ProdWH.ProductID"
            sSQL &= ", Product.MakeItem"
            sSQL &= ", WMS_ProdWH.MinStockLevel"
            sSQL &= ", WMS_ProdWH.MaxStockLevel"
            If bIncludeAvgsFromAllWarehouses Then
                ' With the client preference set, both averages are the sums over every warehouse
                ' from the OUTER APPLY below, while stock levels and the other filters still come
                ' from the chosen warehouse's row.
                sSQL &= ", AllWarehouses.SumFcstAvgDailyUseMFG AS FcstAvgDailyUseMFG"
                sSQL &= ", AllWarehouses.SumFcstAvgDailyUseSales AS FcstAvgDailyUseSales"
            Else
                sSQL &= ", WMS_ProdWH.FcstAvgDailyUseMFG AS FcstAvgDailyUseMFG"
                sSQL &= ", WMS_ProdWH.FcstAvgDailyUseSales AS FcstAvgDailyUseSales"
            End If
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProductDesc")
            ' Cost is only computed when zero-cost products are to be excluded, because the outer
            ' ProductCost filter is what needs it.
            If _bExcludeZeroCost Then
                sSQL &= ", dbo.GetProductCost(Product.ID, GetDate()) AS ProductCost "
            End If
            ' GradeSOHQty is the stock on hand held in the reporting grades for this product and
            ' warehouse, or 0 when nothing matches. With no reporting grades the column is left
            ' out.
            If _sReportingGrades <> "" Then
                sSQL &= ", ISNULL((SELECT SUM(SOHQty) FROM WMS_ProdWHBatchBin "
                sSQL &= " WHERE ProductID = WMS_ProdWH.ProductID AND WarehouseID = WMS_ProdWH.WarehouseID AND GradeID IN( " & _sReportingGrades & ")),0) AS GradeSOHQty "
            End If
            ' SupplierID is the creditor of the active supplier-product link with the lowest
            ' Ranking, or 0 when there is none. PopulateResults uses it to fill the supplier name,
            ' code and defaults.
            sSQL &= ", isnull ( "
            sSQL &= "   (SELECT TOP(1) CRD.ID FROM WMS_SupplierProduct SPR "
            sSQL &= "   LEFT JOIN Creditor CRD ON CRD.ID = SPR.SupplierID "
            sSQL &= "   WHERE(SPR.ProductID = Product.ID)  "
            sSQL &= " 	AND SPR.Active = 1  "
            sSQL &= "   ORDER BY SPR.Ranking "
            sSQL &= "   ), 0) AS SupplierID "
            ' Warehouse-level minimum order quantity and lead time are the defaults;
            ' PopulateResults overrides them with the supplier-product values when those are
            ' positive.
            sSQL &= ", WMS_ProdWH.MinOrderQty as MinOrdQtyDft"
            sSQL &= ", WMS_ProdWH.LeadTime as LeadTimeDft"
            sSQL &= " FROM WMS_ProdWH"
            sSQL &= "	INNER JOIN Product ON Product.ID = WMS_ProdWH.ProductID"
            ' The multilingual join is a LEFT JOIN, so products without a row for the current
            ' language are still listed.
            sSQL &= "	LEFT JOIN Product_ML ON Product_ML.ID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID
            ' The parameter row for the product group is joined only when one of the group-flag
            ' filters below needs its FlagField columns.
            If _bFinishedOnly Or _bPackagingOnly Or _bRawOnly Or _bExcludeConsumables Then
                sSQL &= " LEFT JOIN Param AS P_ProdGroup ON P_ProdGroup.ID = Product.ProductGroupID "
            End If
            ' An INNER JOIN here drops every product that is not in the chosen reporting group.
            If _lReportingGroupID > 0 Then
                sSQL &= " INNER JOIN ProdReportGroup ON ProdReportGroup.ProductID = Product.ID "
                sSQL &= " AND ProdReportGroup.GroupID = " & _lReportingGroupID
            End If

            ' OUTER APPLY with an aggregate yields one row per product, and ISNULL turns an empty
            ' sum into 0.
            If bIncludeAvgsFromAllWarehouses Then
                'Sub select to always get the sum.  The current code structure works as costof filters are based on the ProdWH, but we need to just com in here and only get the sums. 
                sSQL &= " OUTER APPLY (SELECT ISNULL(SUM(FcstAvgDailyUseMFG), 0) AS SumFcstAvgDailyUseMFG, ISNULL(SUM(FcstAvgDailyUseSales), 0) AS SumFcstAvgDailyUseSales "
                sSQL &= " FROM WMS_ProdWH as OuterApply_ProdWH "
                sSQL &= " WHERE WMS_ProdWH.ProductID = OuterApply_ProdWH.ProductID "
                sSQL &= " ) as AllWarehouses "
            End If

            ' Only active products, not flagged NonInventoryItem, with an active record in the
            ' chosen warehouse are listed.
            sSQL &= "	WHERE WMS_ProdWH.Active = 1"
            sSQL &= "	AND Product.Active = 1"
            sSQL &= "	AND Product.NonInventoryItem = 0"
            sSQL &= "	AND WarehouseID = " & _lWarehouseID

            ' A single product ID takes precedence over a product list. Component IDs are OR-ed
            ' inside the same bracket, so selected products 12 and 15 with component 40 give AND
            ' (WMS_ProdWH.ProductID IN (12, 15) OR Product.ID IN ( 40 ) ). When neither a product
            ' ID nor a list is given, components are ignored and every product in the warehouse
            ' qualifies.
            If _lProductID > 0 Or lstProducts.Count > 0 Then
                If _lProductID > 0 Then
                    sSQL &= "	AND (WMS_ProdWH.ProductID = " & _lProductID
                Else
                    sSQL &= "	AND (WMS_ProdWH.ProductID IN ("
                    For lCount = 0 To lstProducts.Count - 1
                        If lCount > 0 Then sSQL &= ", "
                        sSQL &= lstProducts(lCount)
                    Next
                    sSQL &= ")"
                End If

                If lstComponents IsNot Nothing Then
                    If lstComponents.Count > 0 Then
                        sSQL &= " OR Product.ID IN ( "
                        For lCount = 0 To lstComponents.Count - 1
                            If lCount > 0 Then sSQL &= ", "

                            sSQL &= lstComponents(lCount)
                        Next
                        sSQL &= " ) "
                    End If
                End If
                sSQL &= " ) "
            End If

            'Product Type?
            If _lProductTypeID > 0 Then
                sSQL &= "	AND Product.ProductTypeID = " & _lProductTypeID
            End If

            'Product Group ?
            If _lProductGroupID > 0 Then
                sSQL &= "	AND Product.ProductGroupID = " & _lProductGroupID
            End If

            'Raw Only ?
            If _bRawOnly Then
                ' Raw, finished and packaging each require a different group flag. Choosing
                ' several of them keeps only groups flagged for all the chosen kinds.
                sSQL &= " AND P_ProdGroup.FlagField1 = " & CInt(LANTAVIA.Enums.YesNoType.Yes)
            End If

            'Finished Only ?
            If _bFinishedOnly Then
                sSQL &= " AND P_ProdGroup.FlagField2 = " & CInt(LANTAVIA.Enums.YesNoType.Yes)
            End If

            'Packaging Only ?
            If _bPackagingOnly Then
                sSQL &= " AND P_ProdGroup.FlagField3 = " & CInt(LANTAVIA.Enums.YesNoType.Yes)
            End If

            'Buy Only ?
            If _bBuyOnly Then
                sSQL &= " AND Product.BuyItem = " & CInt(LANTAVIA.Enums.YesNoType.Yes)
            End If

            'Customer Specific (or General) Items only ?
            If _lCustomerID > 0 Then
                ' Products tied to other customers are dropped, while general products with
                ' CustomerID 0 stay.
                sSQL &= " AND (Product.CustomerID = " & _lCustomerID & " OR Product.CustomerID = 0) "
            End If

            'Exclude Consumable Items ?
            If _bExcludeConsumables Then
                sSQL &= " AND P_ProdGroup.FlagField5 = " & CInt(LANTAVIA.Enums.YesNoType.No)
            End If

            sSQL &= " ) AS Products "

            Dim sAndOrWhere As String = ""
            If _bExcludeZeroCost Then
                sAndOrWhere = " WHERE ProductCost <> 0 "
            End If

            'Supplier passed in?  (For Product main grid - hidden column [but needs to still be picked up] to hold connected supplier for purchasing)
            If _lSupplierID > 0 Then
                ' sAndOrWhere is either empty or holds the zero-cost WHERE at this point. An empty
                ' string sorts at or below a single space, so the first condition opens the WHERE
                ' and a second one is joined with AND, for example WHERE ProductCost <> 0 AND
                ' Products.SupplierID = 7.
                If sAndOrWhere <= " " Then
                    sAndOrWhere = " WHERE "
                Else
                    sAndOrWhere &= " AND "
                End If
                sAndOrWhere &= " Products.SupplierID = " & _lSupplierID
            End If

            sSQL &= sAndOrWhere

            ' Product code order fixes the order in which GetForecastData processes products, and
            ' so the order of rows in its result.
            sSQL &= " ORDER BY ProductCode "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    
    ''' <summary>
    ''' Returns the ETA of the first forecast row whose net stock, or averaged net stock when
    ''' bPlusAverages is set, is at or below the product's minimum in the warehouse, optionally
    ''' writing it to WMS_ProdWH. When no row qualifies it returns the day after dteUpToDate and, if
    ''' updating, clears the stored low-stock date. On an exception it returns today.
    ''' </summary>
    Public Function GetProductForecastLowStockDate(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal dteUpToDate As DateTime,
                                                  ByVal bPlusAverages As Boolean, ByVal bUpdateProdWH As Boolean) As DateTime

        Try
            Dim dtvResults As DataView

            ' Fixed options for a plain single-product forecast: no filters, no forecast orders or
            ' components, nothing deleted, and bIncNonZero on.
            Dim bBelowMinOnly As Boolean = False
            Dim bShowWorstCase As Boolean = False
            Dim bIncludeForecasts As Boolean = False
            Dim bIncludeComponents As Boolean = False
            Dim bBuyOnly As Boolean = False
            Dim bRawOnly As Boolean = False
            Dim bPackagingOnly As Boolean = False
            Dim bFinishedOnly As Boolean = False
            Dim bIncNonZero As Boolean = True
            Dim lCustomerID As Long = 0
            Dim lSupplierID As Long = 0
            Dim bExcludeConsumables As Boolean = False
            Dim bExcludeZeroCost As Boolean = False
            Dim lstProducts As New List(Of Long)
            Dim bDeleteForecasts As Boolean = False
            Dim bSuppressErrors As Boolean = False
            Dim sSummariserBy As String = ""

            ' Holds the day after dteUpToDate, which is the answer when no row reaches the
            ' minimum.
            Dim dteToday As DateTime = dteUpToDate.AddDays(1)
            Dim decMinStockLevel As Decimal = 0
            Dim decNetStockAmt As Decimal = 0
            Dim prodWH As New LANTAVIA.Entities.cls_WMS_ProdWH
            Dim sWhereClause As String = ""
            Dim dteDateTime As DateTime = DateTime.Today
            Dim decProductSOH As Decimal = 0
            Dim decNetStockAmtAverages As Decimal = 0
            Dim lcount As Long
            Dim dteETA As DateTime

            sWhereClause = " WHERE WarehouseID = " & lWarehouseID
            sWhereClause &= " AND ProductID = " & lProductID

            ' The product-warehouse record supplies the minimum stock level that each forecast row
            ' is compared with.
            prodWH = clsProductWarehouse.GetWMS_ProdWH(typConnection, sWhereClause, True)


            'Min Stock Level Value
            decMinStockLevel = CDec(prodWH.MinStockLevel)

            dteDateTime = DateTime.Today

            ' Runs the full forecast path for this single product from today, using the same up-to
            ' date for manufacturing.
            dtvResults = GetForecastData(lProductID, 0, 0,
                                         lWarehouseID,
                                         0,
                                         dteUpToDate,
                                         dteDateTime,
                                         dteUpToDate,
                                         bBelowMinOnly,
                                         bShowWorstCase,
                                         bIncludeForecasts,
                                         bIncludeComponents,
                                         bBuyOnly, bRawOnly, bPackagingOnly, bFinishedOnly, bIncNonZero,
                                                  lCustomerID, lSupplierID, bExcludeConsumables, bExcludeZeroCost, lstProducts, bDeleteForecasts, bSuppressErrors, sSummariserBy, typConnection
                                                 )

            decNetStockAmtAverages = 0
            If decMinStockLevel > 0 Then
                decNetStockAmtAverages = decMinStockLevel + 1
            End If
            GetProductForecastLowStockDate = dteToday
            ' An empty forecast means nothing reaches the minimum, so the stored low-stock date is
            ' cleared.
            If dtvResults.Count = 0 Then
                If bUpdateProdWH Then
                    UpdateProdWHLowStockDate(typConnection, lProductID, lWarehouseID, dteToday, 0, False)
                End If
                Exit Function
            End If

            ' Averaged mode inserts daily usage rows and fills the Avg columns, which the loop
            ' below then compares instead of the plain net stock.
            If bPlusAverages Then dtvResults = CalcDtvAverageColumns(typConnection, dtvResults, dteUpToDate, lWarehouseID)

            decNetStockAmtAverages = 0

            If decMinStockLevel > 0 Then
                decNetStockAmtAverages = decMinStockLevel + 1
            End If
            ' Rows are checked in view order, and the first qualifying row wins. With a minimum of
            ' 50 and net stock of 80, 60 and 45 on successive rows, the ETA of the 45 row is
            ' returned. A row exactly at 50 would also qualify, and with a minimum of 0 the first
            ' row at or below zero wins.
            For Each rowData As DataRowView In dtvResults
                lProductID = rowData.Item("ProductID")

                'Get Estimated LowStockDate
                If IsDate(rowData.Item("ETADate")) Then
                    ' A row without an ETA keeps the date carried over from the last dated row.
                    dteETA = CDate(rowData.Item("ETADate"))
                End If

                'Beginning of Stock
                If rowData.Item("DocumentType") = eForecastDocumentType.Initial Then
                    'Closing of Stock
                    dteETA = Date.Today.AddDays(-1)
                    If dteDateTime < Date.Today Then
                        Dim dteEndOfDay As DateTime = dteDateTime.AddDays(-1)
                        ' Replaces the initial row's balances with the stock held at the end of
                        ' the day before dteDateTime.
                        decProductSOH = GetProductSOH(lProductID, lWarehouseID, dteEndOfDay, typConnection)
                        rowData.Item("NetStockAmt") = decProductSOH
                        rowData.Item("WorstCaseStock") = decProductSOH
                    End If
                End If

                'ClosingStock
                If rowData.Item("DocumentType") = eForecastDocumentType.Closing Then
                    ' Closing rows are dated at the forecast end.
                    dteETA = dteUpToDate
                End If

                'Net Stock Amount + averages
                If bPlusAverages Then
                    decNetStockAmtAverages = rowData.Item("NetStockAmtAvg")
                Else
                    decNetStockAmtAverages = rowData.Item("NetStockAmt")
                End If
                'Stock Value Equal or below Min 
                If decNetStockAmtAverages <= decMinStockLevel Then
                    If bUpdateProdWH Then
                        ' The stored quantity is the balance that was compared, so in averaged
                        ' mode it is the averaged figure.
                        UpdateProdWHLowStockDate(typConnection, lProductID, lWarehouseID, dteETA, decNetStockAmtAverages, True)
                    End If
                    'Return Value
                    GetProductForecastLowStockDate = dteETA
                    Exit Function
                End If
            Next
            'NO Low Stock Date
            If bUpdateProdWH Then
                UpdateProdWHLowStockDate(typConnection, lProductID, lWarehouseID, dteToday, 0, False)
            End If

            GetProductForecastLowStockDate = dteToday

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Errors are reported and answered with today's date.
            Return DateTime.Today
        End Try
    End Function

#End Region

#Region " Private Subs "

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Returns the first column of the first row from the three-argument GetProductForecast call
    ''' taken at 23:59:59 on the given day. It returns 0 when the result is empty or after a
    ''' reported exception.
    ''' </summary>
    Private Function GetProductSOH(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal dteDateEndOfDay As DateTime, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Decimal
        GetProductSOH = 0
        Try

            Dim dteDateTime As New DateTime(dteDateEndOfDay.Year, dteDateEndOfDay.Month, dteDateEndOfDay.Day, 23, 59, 59)
            Dim sSQL As String = ""
            sSQL = "SELECT * FROM dbo.GetProductForecast(" & lProductID & ", " & lWarehouseID & "," & typConnection.dbcConnector.Date2SQL(dteDateTime) & ") "
            Dim dtData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtData) = LANTAVIA.Enums.TrueFalseErrorType.No Then
                GetProductSOH = dtData.Tables(0).Rows(0).Item(0)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes or clears the estimated low-stock date and quantity on the product's warehouse
    ''' record. It returns the connector's ExecSQL result, or False after an exception.
    ''' </summary>
    Public Function UpdateProdWHLowStockDate(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal dteDate As DateTime, ByVal decQuantity As Decimal, ByVal bLowStock As Boolean) As Boolean
        'Return Value
        Try
            Dim sSQL As String = ""
            sSQL = "UPDATE WMS_ProdWH SET "
            If bLowStock Then
                sSQL &= " EstimatedLowStockDate = " & typConnection.dbcConnector.Date2SQL(dteDate)
                ' The invariant culture keeps a period as the decimal separator whatever the
                ' machine's regional settings, so the SQL reads 12.5 rather than 12,5.
                sSQL &= ", EstimatedLowStockQty = " & decQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                ' Without low stock the date becomes NULL and the quantity 0; dteDate and
                ' decQuantity are ignored.
                sSQL &= " EstimatedLowStockDate = NULL "
                sSQL &= " , EstimatedLowStockQty = 0 "
            End If

            sSQL &= " WHERE ProductID = " & lProductID
            sSQL &= " AND WarehouseID = " & lWarehouseID
            'Execute the SQL statement
            UpdateProdWHLowStockDate = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            UpdateProdWHLowStockDate = False
        End Try
    End Function

    ''' <summary>
    ''' Walks a forecast view whose rows are grouped by product. For each operating day on or before
    ''' each real row's date, it inserts a Daily Forecast row wherever sales or manufacturing
    ''' average usage applies. It fills StockOutAvg, NetStockAmtAvg and NetTotalQtyAvg as running
    ''' totals that include those averages. The same view is changed and returned; after an
    ''' exception the return value is Nothing.
    ''' </summary>
    Private Function CalcDtvAverageColumns(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef DtvDetails As DataView, ByVal dteUpToDate As DateTime,
                                            ByVal lWarehouseID As Long) As DataView

        Dim decMFGAvgDailyUse As Decimal = 0
        Dim decSalesAvgDailyUse As Decimal = 0
        Dim sSOStatus As String = ""
        Dim decSOHQty As Decimal = 0
        Dim lPrevProductID As Long = 0
        Dim lThisProductID As Long = 0

        Dim rowNew As DataRow
        Dim rowSO As DataRow
        Dim dteToday As DateTime
        Dim dteForecastDate As DateTime
        Dim iWorkDateCount As Integer
        Dim dteNextForecast As DateTime
        Dim bMFGAverageRowsCreated As Boolean = True
        Dim bSalesAverageRowsCreated As Boolean = True

        Try
            ' rowSO is a detached scratch row that is never added to the table; it holds the
            ' running balances of the last row processed.
            rowSO = DtvDetails.Table.NewRow

            If Not bMFGAverageRowsCreated And Not bSalesAverageRowsCreated Then
                Exit Function
            End If

            ' Both helpers must run first, because they fill the sales work-date list and the
            ' manufacturing start date used below.
            GetDatesForSalesAVG(typConnection, dteUpToDate, lWarehouseID)
            _dteMFGStartForecast = GetDteMFGStartForecast(typConnection, dteUpToDate, lWarehouseID)

            For Each rowData As DataRowView In DtvDetails
                lThisProductID = rowData.Item("ProductID")

                ' The row's effective date is its ETA, yesterday when it has none, or dteUpToDate
                ' for the closing row. Daily rows are inserted up to this date.
                dteToday = DateTime.Today.AddDays(-1)
                'Get Estimated LowStockDate
                If IsDate(rowData.Item("ETADate")) Then
                    dteToday = CDate(rowData.Item("ETADate"))
                End If

                'ClosingStock
                If rowData.Item("DocumentType") = eForecastDocumentType.Closing Then
                    dteToday = dteUpToDate
                End If
                ' Null WIP values are zeroed so the sums below work on numbers.
                If IsDBNull(rowData.Item("WIPQty")) Then
                    rowData.Item("WIPQty") = 0
                End If
                If IsDBNull(rowData.Item("NetWIPQty")) Then
                    rowData.Item("NetWIPQty") = 0
                End If

                ' On the first row of each product, the averages are loaded, the work-date cursor
                ' restarts at the first operating day, and the averaged balance starts from the
                ' row's own net stock. This relies on the view holding each product's rows
                ' together.
                If lThisProductID <> lPrevProductID Then
                    decSalesAvgDailyUse = CDec(rowData.Item("FcstAvgDailyUseSales"))
                    decMFGAvgDailyUse = CDec(rowData.Item("FcstAvgDailyUseMFG"))

                    iWorkDateCount = 0
                    If iWorkDateCount < _lstWorkDatesForSALESAvg.Count Then
                        dteForecastDate = _lstWorkDatesForSALESAvg(iWorkDateCount)
                    Else
                        dteForecastDate = dteUpToDate.AddDays(1)
                    End If

                    ' The first row's averaged balances equal its plain ones, since nothing has
                    ' been averaged yet.
                    rowData.Item("NetStockAmtAvg") = rowData.Item("NetStockAmt")
                    rowData.Item("NetTotalQtyAvg") = rowData.Item("NetTotalQty")

                    ' rowSO is reset and then given this row's averaged balances, so the new
                    ' product never inherits the previous product's totals.
                    rowSO.Item("NetWIPQty") = 0
                    rowSO.Item("NetStockAmt") = 0
                    rowSO.Item("NetStockAmtAvg") = 0
                    rowSO.Item("NetTotalQty") = 0
                    rowSO.Item("NetTotalQtyAvg") = 0
                    rowSO.Item("NetStockAmtAvg") = rowData.Item("NetStockAmtAvg")
                    rowSO.Item("NetTotalQtyAvg") = rowData.Item("NetTotalQtyAvg")
                End If

' Repeats once per inserted day until the next operating day falls after this row's date or after
' dteUpToDate.
Line39:
                'Insert New Row UP TO Next Row Prior to ETADate
                If dteForecastDate <= dteToday AndAlso dteForecastDate <= dteUpToDate Then
                    rowNew = DtvDetails.Table.NewRow()
                    ' The first daily row of a product copies the real row and restarts rowSO from
                    ' its plain balances; later daily rows copy rowSO, which holds the previous
                    ' balances.
                    If lPrevProductID = lThisProductID Then
                        CopyRowDetails(typConnection, rowSO, rowNew)
                    Else
                        CopyRowDetails(typConnection, rowData.Row, rowNew)
                        rowSO.Item("NetWIPQty") = 0
                        rowSO.Item("NetTotalQty") = rowData.Item("NetTotalQty")
                        rowSO.Item("NetStockAmt") = rowData.Item("NetStockAmt")
                        rowSO.Item("NetStockAmtAvg") = rowData.Item("NetStockAmt")
                        rowSO.Item("NetTotalQtyAvg") = rowData.Item("NetTotalQty")
                    End If

                    lPrevProductID = lThisProductID

                    rowNew.Item("ProductID") = lThisProductID
                    rowNew.Item("LineType") = LANTAVIA.Enums.StockForecastSummaryType.CalcForecast
                    rowNew.Item("DocumentType") = eForecastDocumentType.CalcStockMovement
                    rowNew.Item("DocumentTypeDesc") = "Daily Forecast"
                    rowNew.Item("ETADate") = dteForecastDate
                    rowNew.Item("OrderNo") = ""
                    rowNew.Item("OrderDate") = dteForecastDate
                    rowNew.Item("DocumentID") = 0
                    rowNew.Item("Reference") = ""
                    rowNew.Item("CustomerID") = 0
                    rowNew.Item("CustomerDesc") = ""
                    rowNew.Item("CustomerCode") = ""
                    rowNew.Item("StatusDesc") = ""
                    rowNew.Item("StockIn") = 0
                    rowNew.Item("StockOut") = 0
                    rowNew.Item("StockOutAvg") = 0
                    rowNew.Item("WIPQty") = 0
                    If rowNew.Table.Columns.Contains("WorkCentreDesc") Then
                        rowNew.Item("WorkCentreDesc") = ""
                    End If
                    If rowNew.Table.Columns.Contains("RunReference") Then
                        rowNew.Item("RunReference") = ""
                    End If

                    If rowNew.Table.Columns.Contains("StatusDesc") Then
                        rowNew.Item("StatusDesc") = ""
                    End If

                    If rowNew.Table.Columns.Contains("TopScheduledStartDate") Then
                        rowNew.Item("TopScheduledStartDate") = DBNull.Value
                    End If

                    If rowNew.Table.Columns.Contains("TopScheduledFinishDate") Then
                        rowNew.Item("TopScheduledFinishDate") = DBNull.Value
                    End If

                    If rowNew.Table.Columns.Contains("ChassisNumber") Then
                        rowNew.Item("ChassisNumber") = ""
                    End If

                    If rowNew.Table.Columns.Contains("OffsetFromDesc") Then
                        rowNew.Item("OffsetFromDesc") = ""
                    End If
                    If rowNew.Table.Columns.Contains("OffsetDays") Then
                        rowNew.Item("OffsetDays") = 0
                    End If

                    rowNew.Item("NetWIPQty") = rowSO.Item("NetWIPQty")
                    rowNew.Item("NetStockAmt") = rowSO.Item("NetStockAmt")
                    rowNew.Item("NetStockAmtAvg") = rowSO.Item("NetStockAmtAvg")
                    rowNew.Item("NetTotalQty") = rowSO.Item("NetTotalQty")
                    rowNew.Item("NetTotalQtyAvg") = rowSO.Item("NetTotalQtyAvg")

                    sSOStatus = ""
                    decSOHQty = 0

                    ' Sales averages apply from today onward, and manufacturing averages only
                    ' after _dteMFGStartForecast. With sales use 2 and MFG use 3 on a day after
                    ' the MFG start, the demand is -5, labelled MFG & Sales Daily Forecast, and a
                    ' previous averaged balance of 100 becomes 95.
                    If bSalesAverageRowsCreated And dteForecastDate >= Date.Today Then
                        decSOHQty = decSalesAvgDailyUse * -1
                        sSOStatus = "Sales Daily Forecast"
                    End If

                    If bMFGAverageRowsCreated And dteForecastDate > _dteMFGStartForecast Then
                        decSOHQty += decMFGAvgDailyUse * -1
                        If sSOStatus = "" Then
                            sSOStatus = "MFG Daily Forecast"
                        Else
                            sSOStatus = "MFG & Sales Daily Forecast"
                        End If
                    End If

                    ' A day with no demand is not inserted and rowSO is left unchanged, so the
                    ' balance carries on to the next row.
                    If decSOHQty <> 0 Then
                        rowNew.Item("DocumentTypeDesc") = sSOStatus
                        rowNew.Item("StockOutAvg") = decSOHQty
                        rowNew.Item("NetStockAmtAvg") = rowSO.Item("NetStockAmtAvg") + rowNew.Item("StockIn") + rowNew.Item("WIPQty") + rowNew.Item("StockOutAvg")
                        rowNew.Item("NetTotalQtyAvg") = rowNew.Item("NetStockAmtAvg") + rowNew.Item("NetWIPQty")

                        ' InsertAt places the daily row just before the current real row in the
                        ' table, and CopyRowDetails then makes it the new previous row.
                        DtvDetails.Table.Rows.InsertAt(rowNew, DtvDetails.Table.Rows.IndexOf(rowData.Row) - 0)
                        CopyRowDetails(typConnection, rowNew, rowSO)
                    End If
                    ' When the work dates run out, the cursor moves past dteUpToDate, so no later
                    ' row of this product inserts more days.
                    iWorkDateCount += 1

                    If iWorkDateCount < _lstWorkDatesForSALESAvg.Count Then
                        dteForecastDate = _lstWorkDatesForSALESAvg(iWorkDateCount)
                    Else
                        dteForecastDate = dteUpToDate.AddDays(1)
                        GoTo LineNext
                    End If

                    GoTo Line39

                End If

LineNext:

                'SHOULD MFG JOBS INCREMENT Operations Usage?
                If rowData.Item("DocumentType") = eForecastDocumentType.MFGJobIssue Then
                    rowData.Item("StockOutAvg") = rowData.Item("StockOut")

                    ' A job issue dated after the manufacturing start and up to dteUpToDate
                    ' contributes 0, because the MFG daily average is applied to those days
                    ' instead. When the start equals dteUpToDate, no date satisfies both bounds,
                    ' so every issue keeps its quantity.
                    If dteToday > _dteMFGStartForecast And dteToday <= dteUpToDate Then
                        rowData.Item("StockOutAvg") = 0
                    End If
                Else
                    rowData.Item("StockOutAvg") = rowData.Item("StockOut")
                End If
                'Running Total
                rowData.Item("NetStockAmtAvg") = rowSO.Item("NetStockAmtAvg") + rowData.Item("StockIn") + rowData.Item("WIPQty") + rowData.Item("StockOutAvg")
                rowData.Item("NetTotalQtyAvg") = rowData.Item("NetStockAmtAvg") + rowData.Item("NetWIPQty")

                lPrevProductID = lThisProductID
                ' The real row becomes the previous row for the next iteration, whichever product
                ' follows.
                CopyRowDetails(typConnection, rowData.Row, rowSO)
            Next

            CalcDtvAverageColumns = DtvDetails

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Copies every column by position, so both rows need the same column layout. Every call here
    ''' copies between rows of the view's own table or its scratch row.
    ''' </summary>
    Private Sub CopyRowDetails(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal rowSource As DataRow, ByVal rowDest As DataRow)
        Try
            For lColCount = 0 To rowSource.Table.Columns.Count - 1
                rowDest.Item(lColCount) = rowSource.Item(lColCount)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Refills the sales work-date list with each operating day of the warehouse, testing days from
    ''' today until a tested date is no longer earlier than dteUpToDate. With today a Monday and
    ''' dteUpToDate the Wednesday at midnight, Monday, Tuesday and Wednesday are tested. If
    ''' dteUpToDate is yesterday or earlier, the list stays empty.
    ''' </summary>
    Private Sub GetDatesForSalesAVG(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal dteUpToDate As Date, ByVal lWarehouseID As Long)
        Try
            Dim datTo As Date = dteUpToDate
            Dim dteDateTime As Date = DateTime.Today
            Dim decWorkDayCount As Decimal = 0
            Dim objMFGJob As New clsMFGJob(typConnection)

            ' Cleared first because the list is instance state that each CalcDtvAverageColumns run
            ' reuses.
            _lstWorkDatesForSALESAvg.Clear()

            dteDateTime = DateTime.Today.AddDays(-1)

            Do While dteDateTime < datTo
                dteDateTime = dteDateTime.AddDays(1)

                If objMFGJob.fncIsOperatingDay(lWarehouseID, 0, dteDateTime, 0) Then
                    decWorkDayCount += 1
                    If Not _lstWorkDatesForSALESAvg.Contains(dteDateTime) Then
                        _lstWorkDatesForSALESAvg.Add(dteDateTime)

                    End If
                End If
            Loop
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the configured minimum job release date when it lies from today up to, but not
    ''' including, dteUpToDate, and fills the MFG work-date list with the operating days after it.
    ''' Otherwise it returns dteUpToDate, which makes the manufacturing averages and the job-issue
    ''' zeroing in CalcDtvAverageColumns apply to no day. An exception returns Nothing, which is the
    ''' default Date value.
    ''' </summary>
    Private Function GetDteMFGStartForecast(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal dteUpToDate As Date, ByVal lWarehouseID As Long) As Date
        Try
            Dim dtsParam As DataSet
            Dim sSQL As String = ""
            Dim datTo As Date = dteUpToDate
            Dim dteMFGMinDteParam As Date = dteUpToDate
            Dim decWorkDayCount As Decimal = 0
            Dim dteDateTime As Date = DateTime.Today

            _lstWorkDatesForMFGAvg.Clear()
            _dteMFGStartForecast = dteUpToDate

            sSQL = "SELECT * FROM PARAM "
            sSQL &= " WHERE PARAM.PARAM = 'FORECASTING_MFG' AND PARAM.CODE = 'MIN_JOB_RELEASE_DATE' "

            dtsParam = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsParam) = LANTAVIA.Enums.TrueFalseErrorType.No Then
                ' Only the first matching parameter row is used.
                dteMFGMinDteParam = dtsParam.Tables(0).Rows(0).Item("DateField1")
            Else
                Return dteUpToDate
            End If

            If dteMFGMinDteParam < Date.Today Then
                Return dteUpToDate
            End If
            'dteMFGMinDteParam BETWEEN dteToday AND dteTo?
            If dteMFGMinDteParam >= dteUpToDate Then
                Return dteUpToDate
            End If
            _dteMFGStartForecast = dteMFGMinDteParam
            Dim objMFGJob As New clsMFGJob(typConnection)
            dteDateTime = _dteMFGStartForecast
            Do While dteDateTime < datTo
                dteDateTime = dteDateTime.AddDays(1)
                If objMFGJob.fncIsOperatingDay(lWarehouseID, 0, dteDateTime, 0) Then
                    decWorkDayCount += 1
                    If Not _lstWorkDatesForMFGAvg.Contains(dteDateTime) Then
                        _lstWorkDatesForMFGAvg.Add(dteDateTime)
                    End If
                End If
            Loop

            Return _dteMFGStartForecast
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This fills the reporting grades list.
    ''' </summary>
    ''' <param name="typConnection"></param>
    Private Shared Sub InitialiseReportingGrades(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim lstGrades As New List(Of Long)
            ' An empty or failed parameter read leaves the list empty, so the field becomes an
            ' empty string rather than Nothing.
            Dim dtsGrades As DataSet = typConnection.prmParameters.GetParamDataset("GRADES_FOR_REPORTING", True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsGrades)
                Case LANTAVIA.Enums.TrueFalseErrorType.No
                    For Each rowGrades As DataRow In dtsGrades.Tables(0).Rows
                        lstGrades.Add(rowGrades.Item("NumField1"))
                    Next
            End Select

            ' Grade parameters with NumField1 values 3 and 8 give 3,8, which GetSQLProductList
            ' places directly inside an SQL IN list.
            _sReportingGrades = String.Join(",", lstGrades.Select(Function(lGradeID) lGradeID.ToString()).ToArray())
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes, inside one transaction, every purchase-order line for the listed products whose
    ''' order is in the forecast status. It returns True when there is nothing to delete or all
    ''' deletions commit. An abort, a failed line deletion or a failed commit rolls everything back
    ''' and reports the connector error. dtsProducts must hold at least one row, which
    ''' GetForecastData ensures.
    ''' </summary>
    Private Function DeleteForecasts(ByVal dtsProducts As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet
            Dim lProductID As Long
            Dim typPurchaseOrderLine As New LANTAVIA.Entities.cls_PurchaseOrderLine

            sSQL = " SELECT PurchaseOrderLine.ID, PurchaseOrderLine.PurchaseOrderID, PurchaseOrder.StatusID "
            sSQL &= " FROM PurchaseOrder "
            sSQL &= " INNER JOIN PurchaseOrderLine ON PurchaseOrderLine.PurchaseOrderID = PurchaseOrder.ID "

            ' The status ID is looked up from the PURCHASE_ORDER_STATUS parameters for
            ' ePurchaseOrderStatus.Forecast.
            sSQL &= " WHERE PurchaseOrder.StatusID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.Forecast, LANTAVIA.Enums.ReturnTypes.NumField1, False)
            sSQL &= " AND PurchaseOrderLine.ProductID IN("
            Dim rowProduct As DataRow
            ' Product IDs are written as a comma-separated list that starts with the first
            ' product's ID.
            lProductID = CLng(dtsProducts.Tables(0).Rows(0).Item("ProductID"))
            For Each rowProduct In dtsProducts.Tables(0).Rows
                If rowProduct.Item("ProductID") <> lProductID Then sSQL &= ", "
                sSQL &= rowProduct.Item("ProductID")
            Next
            sSQL &= ")"

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.No
                    ' Got work to do...

                Case LANTAVIA.Enums.TrueFalseErrorType.Yes
                    ' Nothing found - not an Error!
                    Return True

                Case LANTAVIA.Enums.TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

            ' Deletions only start when a transaction could be opened; otherwise the rollback and
            ' error report below run.
            bSuccess = typConnection.dbcConnector.BeginTransaction
            If bSuccess Then
                Dim rowElement As DataRow
                For Each rowElement In dtsData.Tables(0).Rows
                    ' An abort between lines counts as a failure, so the lines already deleted are
                    ' rolled back.
                    If _bAbortProcessing Then
                        bSuccess = False
                        Exit For
                    End If
                    typPurchaseOrderLine.ID = rowElement.Item("ID")
                    typPurchaseOrderLine.PurchaseOrderID = rowElement.Item("PurchaseOrderID")
                    typPurchaseOrderLine._UOMID = rowElement.Item("StatusID")

                    ' The first failed line deletion stops the loop.
                    bSuccess = clsPurchaseOrderBulk.DeleteOrderLine(typPurchaseOrderLine, typConnection)
                    If bSuccess = False Then Exit For

                Next
            End If

            If bSuccess = True Then
                bSuccess = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

#End Region
#Region " Public Shared Functions "

    ''' <summary>
    ''' Builds the SELECT over the database forecast function for one product and warehouse.
    ''' Arguments are positional, so their order must match the function's parameter list. YesNoType
    ''' values are written as their numbers, dates go through Date2SQL, and the grade list goes
    ''' through Str2SQL. On an exception the returned text is an EXEC of LogCriticalError naming
    ''' this method instead of the forecast query.
    ''' </summary>
    Public Shared Function GetSQL_GetForecast(ByVal lProductID As Long,
                                       ByVal lWarehouseID As Long,
                                       ByVal dteUpToDate As DateTime,
                                       ByVal dteUpToDateMFG As DateTime,
                                       ByVal ynBelowMinOnly As LANTAVIA.Enums.YesNoType,
                                       ByVal ynShowWorstCase As LANTAVIA.Enums.YesNoType,
                                       ByVal ynIncludeForecast As LANTAVIA.Enums.YesNoType,
                                       ByVal ynShowNonZero As LANTAVIA.Enums.YesNoType,
                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                       ByVal ynByRunReference As LANTAVIA.Enums.YesNoType) As String
        Dim sSQL As String = ""
        Try

            ' Lets callers outside GetForecastData use this function: the grades are loaded once
            ' if no run has loaded them yet.
            If _sReportingGrades Is Nothing Then
                InitialiseReportingGrades(typConnection)
            End If
            sSQL = "SELECT * FROM dbo.GetProductForecast(" & lProductID & ", " & lWarehouseID & "," & typConnection.dbcConnector.Date2SQL(dteUpToDate)
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(dteUpToDateMFG)
            sSQL &= ", " & sysInfo.CurrentLanguageID & "," & ynBelowMinOnly & "," & ynShowWorstCase & "," & ynIncludeForecast & "," & ynShowNonZero
            ' Str2SQL passes the whole comma-separated grade list to the function as a single
            ' string argument.
            sSQL &= "," & typConnection.dbcConnector.Str2SQL(_sReportingGrades)
            sSQL &= "," & ynByRunReference

            sSQL &= ") "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' With manufacturing installed, the components are the TopLevel 0 processes of the product's
    ''' active default BOM. Otherwise they come from the VALLATRO required stock. Returns an empty list
    ''' when there is no BOM, and Nothing on a database error, which callers treat differently.
    ''' </summary>
    Public Shared Function GetComponents(lProductID As Long, ByVal lWarehouseID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bSupressErrors As Boolean = False) As List(Of Long)
        Dim lstComponents As New List(Of Long)
        Try
            Dim lBOMID As Long
            If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_Manufacturing, typConnection, False) = True Then
                Dim sSQL As String = ""
                ' Only the first active default BOM of the product is considered.
                sSQL = "SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & lProductID & " AND DefaultEntry = " & CInt(LANTAVIA.Enums.YesNoType.Yes)
                sSQL &= " AND Active = " & CInt(LANTAVIA.Enums.YesNoType.Yes)
                Dim dtsBOMID As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBOMID)
                    Case LANTAVIA.Enums.TrueFalseErrorType.No
                        lBOMID = dtsBOMID.Tables(0).Rows(0).Item("ID")

                    Case LANTAVIA.Enums.TrueFalseErrorType.Yes
                        ' A product without a BOM is not an error: an empty list is returned,
                        ' after a message unless errors are suppressed.
                        If Not bSupressErrors Then typConnection.chlHandler.MLMsg_Handler("clsStockForecast_2", MsgBoxStyle.Exclamation)
                        Return lstComponents

                    Case LANTAVIA.Enums.TrueFalseErrorType.Err
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return Nothing

                End Select


                Dim BOM As LANTAVIA.Entities.cls_MFG_BOM
                BOM = clsBOM.GetMFG_BOM("WHERE ID = " & lBOMID, False, typConnection, False, " ", False)

                ' Only processes at TopLevel 0 contribute their ProductID, so a product used by
                ' several such processes appears more than once.
                For lLinePickCount As Integer = 0 To BOM.Processes.Count - 1
                    With BOM.Processes(lLinePickCount)
                        If .TopLevel = 0 Then
                            lstComponents.Add(.ProductID)
                        End If
                    End With
                Next

            Else

                Dim objVALLATROStockRequired As New clsVALLATROStockRequired
                Dim dtvVALLATRO As DataView
                ' Without manufacturing, every row of the required-stock view contributes its
                ' ProductID.
                dtvVALLATRO = objVALLATROStockRequired.GetProductRequiredStock(lWarehouseID, lProductID, typConnection, bSupressErrors)
                For lLinePickCount As Integer = 0 To dtvVALLATRO.Count - 1
                    lstComponents.Add(dtvVALLATRO(lLinePickCount).Item("ProductID"))
                Next

            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' After an exception, the components gathered so far are returned.
        Return lstComponents

    End Function

    ''' <summary>
    ''' Appends one result row per forecast row of a product, skipping sales and purchase forecasts
    ''' dated before the current month. Each row combines the product-query columns that exist in
    ''' the result table with every forecast column, a translated description, supplier details, the
    ''' product's shortage date and the actual/forecast split. It then keeps the row's balances as
    ''' the previous ones. Any forecast column missing from the result table makes the assignment
    ''' throw, and the rest of that product is dropped.
    ''' </summary>
    Private Sub PopulateResults(ByVal dtvResult As DataView, ByVal rowProductRow As DataRow, ByVal dtsProductForecast As DataSet, ByVal lWarehouseID As Long, ByVal dteForecastFromDate As DateTime, typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            Dim row As DataRow
            Dim lRowCount As Integer
            Dim lColumnCount As Integer

            Dim bIsPastForecast As Boolean = False
            ' Start of the current month at midnight; forecasts with an earlier ETA are not shown.
            Dim dteThisMonth As DateTime = CalcStartOrEndOfMonth(DateTime.Today, True, typConnection).Date
            Dim dteETADate As DateTime
            Dim sSQLStatus As String = ""

            _lProductIDNow = rowProductRow.Item("ProductID")

            ' Running balances restart at 0 for each product, so no balance carries over from the
            ' previous product.
            _decPreviousNetStockQty = 0
            _decPreviousNetTotalQty = 0
            _decPreviousWorstCaseQty = 0
            _decPreviousActSOH = 0
            _decPreviousFcsSOH = 0

            For lRowCount = 0 To dtsProductForecast.Tables(0).Rows.Count - 1

                row = dtvResult.Table.NewRow
                ' Product columns that are absent from the result table, such as ProductCost, are
                ' skipped.
                For lColumnCount = 0 To rowProductRow.Table.Columns.Count - 1
                    Dim col As DataColumn = rowProductRow.Table.Columns(lColumnCount)
                    If dtvResult.Table.Columns.Contains(col.ColumnName) Then
                        row.Item(col.ColumnName) = rowProductRow.Item(col.ColumnName)
                    End If
                    col = Nothing
                Next

                ' Forecast columns are copied without a check and after the product columns, so a
                ' forecast column with the same name overrides the product value.
                For lColumnCount = 0 To dtsProductForecast.Tables(0).Columns.Count - 1
                    Dim col As DataColumn = dtsProductForecast.Tables(0).Columns(lColumnCount)
                    row.Item(col.ColumnName) = dtsProductForecast.Tables(0).Rows(lRowCount).Item(col.ColumnName)
                    col = Nothing
                Next

                ' Val of the text form turns a null DocumentType into 0. Types without a case keep
                ' whatever description was copied above.
                Select Case Val(dtsProductForecast.Tables(0).Rows(lRowCount).Item("DocumentType").ToString)
                    Case eForecastDocumentType.Initial
                        row.Item("DocumentTypeDesc") = _sInitial
                    Case eForecastDocumentType.SalesOrder
                        row.Item("DocumentTypeDesc") = _sSalesOrder
                    Case eForecastDocumentType.SalesForecast
                        row.Item("DocumentTypeDesc") = _sSalesForecast
                    Case eForecastDocumentType.PurchaseOrder
                        row.Item("DocumentTypeDesc") = _sPurchaseOrder
                    Case eForecastDocumentType.PurchaseForecast
                        row.Item("DocumentTypeDesc") = _sPurchaseForecast
                    Case eForecastDocumentType.MFGJobIssue
                        row.Item("DocumentTypeDesc") = _sMFGJobIssue
                    Case eForecastDocumentType.MFGJobComplete
                        row.Item("DocumentTypeDesc") = _sMFGJobComp
                    Case eForecastDocumentType.BatchCardIssue
                        row.Item("DocumentTypeDesc") = _sBatchIssue
                    Case eForecastDocumentType.BatchForecastIssue
                        row.Item("DocumentTypeDesc") = _sBatchForecastIssue

                    Case eForecastDocumentType.BatchCardComp
                        row.Item("DocumentTypeDesc") = _sBatchComp
                    Case eForecastDocumentType.BatchForecastComp
                        row.Item("DocumentTypeDesc") = _sBatchForecastComp

                    Case eForecastDocumentType.Closing
                        row.Item("DocumentTypeDesc") = _sClosing
                End Select
                bIsPastForecast = False
                ' Sales and purchase forecasts with an ETA before the start of this month skip all
                ' the processing below. They are never added to the results, and their balances
                ' are not carried forward either.
                If ((dtsProductForecast.Tables(0).Rows(lRowCount).Item("DocumentType").ToString = eForecastDocumentType.SalesForecast) Or
                   (dtsProductForecast.Tables(0).Rows(lRowCount).Item("DocumentType").ToString = eForecastDocumentType.PurchaseForecast)) AndAlso
                   IsDate(row.Item("ETADate")) AndAlso row.Item("ETADate") < dteThisMonth.Date Then

                    bIsPastForecast = True

                Else
                    ' Supplier details are only filled for rows whose product has a supplier, and
                    ' the creditor is fetched again only when the supplier differs from the cached
                    ' one.
                    If Not IsDBNull(row.Item("SupplierID")) AndAlso row.Item("SupplierID") > 0 Then

                        If _typSupplier.ID <> row.Item("SupplierID") Then
                            _typSupplier = clsCreditor.GetCreditor(row.Item("SupplierID"), typConnection)
                        End If

                        row.Item("SupplierName") = _typSupplier.Name
                        row.Item("SupplierCode") = _typSupplier.Code

                        ' The supplier-product record is fetched again when either the supplier or
                        ' the product differs from the cached one; its positive lead time and
                        ' minimum order quantity override the warehouse defaults.
                        If _typSupplierProduct.SupplierID <> row.Item("SupplierID") Or
                    _typSupplierProduct.ProductID <> row.Item("ProductID") Then
                            sSQLStatus = "WHERE ProductID = " & row.Item("ProductID")
                            sSQLStatus &= " AND SupplierID =  " & row.Item("SupplierID")
                            _typSupplierProduct = clsSupplierProduct.GetWMS_SupplierProduct(sSQLStatus, typConnection, False)
                        End If

                        If _typSupplierProduct.LeadTime > 0 Then
                            row.Item("LeadTimeDft") = _typSupplierProduct.LeadTime
                        End If
                        If _typSupplierProduct.MinOrderQty > 0 Then
                            row.Item("MinOrdQtyDft") = _typSupplierProduct.MinOrderQty
                        End If

                    End If

                    ' The shortage date depends only on the product's whole forecast, so every row
                    ' of the product gets the same value; the sentinel date means no shortage was
                    ' found.
                    Dim dteOutOfStock As DateTime = GetOutOfStockDate(dtsProductForecast, _lProductIDNow, typConnection)
                    If dteOutOfStock > CDate("1901/01/01") Then
                        row.Item("ShortageDate") = dteOutOfStock
                    End If

                    ' StockOut enters the balances with its own sign, so OriginalQty is the row's
                    ' net movement: 0 in and -20 out give -20.
                    row.Item("OriginalQty") = Val(row.Item("StockIn")) + Val(row.Item("StockOut"))

                    If bIsPastForecast Then
                        row.Item("StockIn") = 0
                        row.Item("StockOut") = 0
                    End If

                    If _typParamForecastingMethod.FlagField1 = LANTAVIA.Enums.YesNoType.Yes And _bShowForecastOrders Then
                        'Fill the Fcst & Actual columns only if requested to show Forecast orders and When Forecast method is based on both Sales and Forecast orders.
                        MonthlySalesActualVsForecast(row, _lProductIDNow, lWarehouseID, dteForecastFromDate, typConnection)
                    Else
                        'Fill in Actual and Forecasted columns with the respective quantities.
                        row.Item("FcsIn") = row.Item("StockIn")
                        row.Item("FcsOut") = row.Item("StockOut")
                        row.Item("ActIn") = row.Item("StockIn")
                        row.Item("ActOut") = row.Item("StockOut")
                        row.Item("ActSOH") = row.Item("NetStockAmt")
                        row.Item("FcsSOH") = row.Item("NetStockAmt")
                    End If

                    dtvResult.Table.Rows.Add(row)

                    ' These become the starting balances that MonthlySalesActualVsForecast adds
                    ' the next row of this product to.
                    _decPreviousNetStockQty = row.Item("NetStockAmt")
                    _decPreviousNetTotalQty = row.Item("NetTotalQty")
                    _decPreviousWorstCaseQty = row.Item("WorstCaseStock")
                    _decPreviousActSOH = row.Item("ActSOH")
                    _decPreviousFcsSOH = row.Item("FcsSOH")

                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the latest ETA at which the forecast shows net stock below MinStockLevel in
    ''' below-minimum mode, or below zero otherwise. When no row qualifies it returns the sentinel
    ''' date set at the top. Rows on days 3, 10 and 15 with -5, -2 and +4 give day 10. The filter
    ''' needs NetStockAmt, ETADate and, in below-minimum mode, MinStockLevel in the forecast result.
    ''' </summary>
    Private Function GetOutOfStockDate(dtsProductForecast As DataSet, lProductID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As DateTime
        Dim dteOutOfStock As DateTime = CDate("1901/01/01")
        Try
            Dim sFilter As String = ""
            If _bBelowMinOnly Then
                sFilter &= "NetStockAmt < MinStockLevel "
            Else
                sFilter &= "NetStockAmt < 0 "
            End If

            sFilter &= " AND ETADate IS NOT NULL "

            Dim dtvNetStockQty As New DataView(dtsProductForecast.Tables(0))
            dtvNetStockQty.RowFilter = sFilter
            ' Descending ETA order puts the latest shortage first, and the loop returns on its
            ' first row.
            dtvNetStockQty.Sort = "ETADate DESC"

            If dtvNetStockQty.Count = 0 Then Return dteOutOfStock
            For Each rowData As DataRowView In dtvNetStockQty
                dteOutOfStock = CDate(rowData.Item("ETADate"))
                Return dteOutOfStock
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dteOutOfStock
    End Function

    ''' <summary>
    ''' Returns the first day of dteDate's month at midnight or, with bStartOfMonth False, the last
    ''' day of that month at 23:59:59. For a date in the middle of a 30-day month, that is day 1 at
    ''' 00:00:00 or day 30 at 23:59:59.
    ''' </summary>
    Private Function CalcStartOrEndOfMonth(ByVal dteDate As DateTime, ByVal bStartOfMonth As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DateTime
        Try
            dteDate = New DateTime(dteDate.Year, dteDate.Month, 1, 0, 0, 0)

            If Not bStartOfMonth Then
                ' Going to the first of the next month and back one day handles every month
                ' length, including leap-year February.
                dteDate = dteDate.AddMonths(1)
                dteDate = dteDate.AddDays(-1)
                dteDate = New DateTime(dteDate.Year, dteDate.Month, dteDate.Day, 23, 59, 59)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dteDate
    End Function

    ''' <summary>
    ''' Splits one result row's movement into the ActIn/ActOut and FcsIn/FcsOut columns. It may zero
    ''' the row's stock quantities when the other side of the same month wins, and it recomputes the
    ''' running balances from the Shared previous-row totals. Row kinds are told apart by comparing
    ''' DocumentTypeDesc with the translated labels, so PopulateResults must set that description
    ''' first. The return value is never set.
    ''' </summary>
    Private Function MonthlySalesActualVsForecast(ByVal rowProductForecast As DataRow, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal dteForecastFrom As DateTime, typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            Dim sSQLStatus As String = ""
            Dim dteDateTo As DateTime
            Dim bUseForecast As Boolean = False
            Dim decSalesQty As Decimal = 0
            Dim decForecastQty As Decimal = 0

            Dim dtsData As New DataSet
            Dim sSQL As String = ""
            Dim lCusID As Long = 0
            Dim bIsValidForecast As Boolean = True

            Dim dteThisMonth As DateTime = CalcStartOrEndOfMonth(DateTime.Today, True, typConnection).Date
            Dim dteETADate As DateTime

            ' Nulls are zeroed so the sums at the end never meet DBNull.
            If IsDBNull(rowProductForecast.Item("ActIn")) Then
                rowProductForecast.Item("ActIn") = 0
            End If
            If IsDBNull(rowProductForecast.Item("ActOut")) Then
                rowProductForecast.Item("ActOut") = 0
            End If
            If IsDBNull(rowProductForecast.Item("FcsIn")) Then
                rowProductForecast.Item("FcsIn") = 0
            End If
            If IsDBNull(rowProductForecast.Item("FcsOut")) Then
                rowProductForecast.Item("FcsOut") = 0
            End If
            ' A row dated before dteForecastFrom is not a valid forecast. An unreadable ETA is
            ' ignored and leaves the row valid.
            Try
                If Not IsDBNull(rowProductForecast.Item("ETADate")) Then

                    dteETADate = CDate(rowProductForecast.Item("ETADate"))

                    If dteETADate < dteForecastFrom Then
                        bIsValidForecast = False

                    End If
                End If
            Catch Ex As Exception

            End Try

            ' Forecast rows count only on the forecast side, and only when dated on or after
            ' dteForecastFrom, which also marks them valid. A null ETA leaves dteETADate at its
            ' default, which is earlier than dteForecastFrom.
            If rowProductForecast.Item("DocumentTypeDesc") = _sSalesForecast Or
            rowProductForecast.Item("DocumentTypeDesc") = _sPurchaseForecast Then
                rowProductForecast.Item("ActIn") = 0
                rowProductForecast.Item("ActOut") = 0
                If dteETADate >= dteForecastFrom Then
                    rowProductForecast.Item("FcsIn") = rowProductForecast.Item("StockIn")
                    rowProductForecast.Item("FcsOut") = rowProductForecast.Item("StockOut")
                    bIsValidForecast = True
                End If
            ElseIf rowProductForecast.Item("DocumentTypeDesc") = _sSalesOrder Or
            rowProductForecast.Item("DocumentTypeDesc") = _sPurchaseOrder Then
                ' Orders count only as actuals.
                rowProductForecast.Item("ActIn") = rowProductForecast.Item("StockIn")
                rowProductForecast.Item("ActOut") = rowProductForecast.Item("StockOut")
                rowProductForecast.Item("FcsIn") = 0
                rowProductForecast.Item("FcsOut") = 0
            Else
                'Issues and batches, job orders, and initial and closing stock have no forecast, so these are always actuals.
                rowProductForecast.Item("FcsIn") = rowProductForecast.Item("StockIn")
                rowProductForecast.Item("FcsOut") = rowProductForecast.Item("StockOut")
                rowProductForecast.Item("ActIn") = rowProductForecast.Item("StockIn")
                rowProductForecast.Item("ActOut") = rowProductForecast.Item("StockOut")
            End If


            ' The initial stock row keeps the forecast function's balance as both starting
            ' balances and skips the rest, including the running-total recalculation.
            If rowProductForecast.Item("DocumentTypeDesc") = _sInitial Then
                rowProductForecast.Item("ActSOH") = rowProductForecast.Item("NetStockAmt")
                rowProductForecast.Item("FcsSOH") = rowProductForecast.Item("NetStockAmt")
                Exit Function
            ElseIf rowProductForecast.Item("DocumentTypeDesc") = _sSalesOrder Or
                rowProductForecast.Item("DocumentTypeDesc") = _sSalesForecast Then

                ' For a valid sales row, the customer's quantities over the ETA's calendar month
                ' are compared. The forecast total is only fetched when that month ends today or
                ' later, so a past month compares 0 against the actual total.
                If bIsValidForecast Then

                    lCusID = CLng(rowProductForecast.Item("CustomerID"))

                    dteETADate = CDate(rowProductForecast.Item("ETADate"))
                    dteETADate = CalcStartOrEndOfMonth(dteETADate, True, typConnection).Date

                    dteDateTo = CalcStartOrEndOfMonth(dteETADate, False, typConnection)

                    decForecastQty = 0
                    If dteDateTo >= DateTime.Today Then
                        decForecastQty = GetSales_Qty(lProductID, lWarehouseID, lCusID, True, dteETADate, dteDateTo, typConnection)
                    End If

                    decSalesQty = GetSales_Qty(lProductID, lWarehouseID, lCusID, False, dteETADate, dteDateTo, typConnection)

                End If

                ' Only one side of each customer-month is kept. With forecast 100 and actual 60,
                ' the sales orders are zeroed and tagged (Use Forecast); with actual 120, the
                ' forecast rows are zeroed and tagged (Use Actual). A tie also zeroes the
                ' forecast, and an invalid sales forecast compares 0 with 0 and is zeroed too.
                If decForecastQty > decSalesQty And rowProductForecast.Item("DocumentTypeDesc") = _sSalesOrder And bIsValidForecast Then
                    bUseForecast = True
                    sSQLStatus = "(Use Forecast)"
                End If
                If decForecastQty <= decSalesQty And rowProductForecast.Item("DocumentTypeDesc") = _sSalesForecast Then
                    bUseForecast = True
                    sSQLStatus = "(Use Actual)"
                End If

            End If

            ' Purchase rows use the month of OrderDate rather than ETA, and sum purchase-order
            ' lines in that month by their ETA, or by OriginalDate when they have no ETA.
            If rowProductForecast.Item("DocumentTypeDesc") = _sPurchaseOrder Or
                rowProductForecast.Item("DocumentTypeDesc") = _sPurchaseForecast Then

                If bIsValidForecast Then

                    dteETADate = CDate(rowProductForecast.Item("OrderDate"))
                    dteETADate = New DateTime(dteETADate.Year, dteETADate.Month, 1)
                    dteDateTo = dteETADate.AddMonths(1)
                    dteDateTo = dteDateTo.AddDays(-1)
                    dteDateTo = clsCommonFunctions.DateEndofDay(dteDateTo, typConnection)

                    sSQL = " SELECT SUM(POL.SOHQTYOrdered) as Qty From PurchaseOrderLine POL "
                    sSQL &= " JOIN PurchaseOrder POH on POH.ID = POL.PurchaseOrderID "
                    sSQL &= " LEFT JOIN Param as P_OpStatus ON P_OpStatus.ID = POH.StatusID "
                    sSQL &= " WHERE POL.ProductID = " & lProductID
                    sSQL &= " AND POH.WarehouseID = " & lWarehouseID
                    ' Lines on orders whose status NumField1 is 5 form the forecast quantity; the
                    ' second query below sums lines with 1 or 4 as the actual quantity.
                    sSQL &= " AND P_OpStatus.NumField1 = 5 "

                    sSQL &= " AND (( POL.ETADate IS NULL AND (POL.OriginalDate >= " & typConnection.dbcConnector.Date2SQL(dteETADate)
                    sSQL &= " and POL.OriginalDate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ")) "

                    sSQL &= " OR (POL.ETADate >= " & typConnection.dbcConnector.Date2SQL(dteETADate)
                    sSQL &= " and POL.ETADate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ") ) "


                    dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

                    If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = LANTAVIA.Enums.TrueFalseErrorType.No Then
                        If Not IsDBNull(dtsData.Tables(0).Rows(0).Item("Qty")) Then
                            decForecastQty = CDec(Val(dtsData.Tables(0).Rows(0).Item("Qty")))
                        End If
                    End If

                    sSQL = " SELECT SUM(POL.SOHQTYOrdered) as Qty From PurchaseOrderLine POL "
                    sSQL &= " JOIN PurchaseOrder POH on POH.ID = POL.PurchaseOrderID "
                    sSQL &= " LEFT JOIN Param as P_OpStatus ON P_OpStatus.ID = POH.StatusID "
                    sSQL &= " WHERE POL.ProductID = " & lProductID
                    sSQL &= " AND POH.WarehouseID = " & lWarehouseID
                    sSQL &= " AND P_OpStatus.NumField1 in (1, 4) "

                    sSQL &= " AND (( POL.ETADate IS NULL AND (POL.OriginalDate >= " & typConnection.dbcConnector.Date2SQL(dteETADate)
                    sSQL &= " and POL.OriginalDate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ")) "

                    sSQL &= " OR (POL.ETADate >= " & typConnection.dbcConnector.Date2SQL(dteETADate)
                    sSQL &= " and POL.ETADate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ") ) "


                    dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

                    If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = LANTAVIA.Enums.TrueFalseErrorType.No Then
                        If Not IsDBNull(dtsData.Tables(0).Rows(0).Item("Qty")) Then
                            decSalesQty = CDec(Val(dtsData.Tables(0).Rows(0).Item("Qty")))
                        End If
                    End If

                End If

                ' Same rule as for sales: orders are zeroed when the month's forecast exceeds the
                ' actual, and forecasts are zeroed when it does not.
                If decForecastQty > decSalesQty And rowProductForecast.Item("DocumentTypeDesc") = _sPurchaseOrder And bIsValidForecast Then
                    bUseForecast = True
                    sSQLStatus = "(Use Forecast)"
                End If
                If decForecastQty <= decSalesQty And rowProductForecast.Item("DocumentTypeDesc") = _sPurchaseForecast Then
                    bUseForecast = True
                    sSQLStatus = "(Use Actual)"
                End If

            End If

            ' Zeroing the quantities keeps this row out of the balances computed next; the tag is
            ' appended to Reference.
            If bUseForecast Then
                With rowProductForecast
                    .Item("Reference") &= sSQLStatus
                    .Item("StockIn") = 0
                    .Item("StockOut") = 0
                End With
            End If

            ' All three balances chain from the product's previous row, kept by PopulateResults,
            ' as previous plus StockIn, WIPQty and StockOut. A previous net stock of 40 with 0 in,
            ' 0 WIP and -15 out gives 25.
            rowProductForecast.Item("NetStockAmt") = _decPreviousNetStockQty + Val(rowProductForecast.Item("StockIn")) + Val(rowProductForecast.Item("WIPQty")) + Val(rowProductForecast.Item("StockOut"))
            rowProductForecast.Item("NetTotalQty") = _decPreviousNetTotalQty + Val(rowProductForecast.Item("StockIn")) + Val(rowProductForecast.Item("WIPQty")) + Val(rowProductForecast.Item("StockOut"))
            rowProductForecast.Item("WorstCaseStock") = _decPreviousWorstCaseQty + Val(rowProductForecast.Item("StockIn")) + Val(rowProductForecast.Item("WIPQty")) + Val(rowProductForecast.Item("StockOut"))


            If Not bIsValidForecast Then
                'This fcs is not valid,either not in range specified, or for the month and sales<forecast
                rowProductForecast.Item("ActSOH") = rowProductForecast.Item("NetStockAmt")
                rowProductForecast.Item("FcsSOH") = rowProductForecast.Item("NetStockAmt")
            Else
                ' Valid rows chain ActSOH and FcsSOH separately from their own previous values, so
                ' the two can differ once the sides count different rows.
                rowProductForecast.Item("ActSOH") = _decPreviousActSOH + Val(rowProductForecast.Item("ActIn")) + Val(rowProductForecast.Item("WIPQty")) + Val(rowProductForecast.Item("ActOut"))
                rowProductForecast.Item("FcsSOH") = _decPreviousFcsSOH + Val(rowProductForecast.Item("FcsIn")) + Val(rowProductForecast.Item("WIPQty")) + Val(rowProductForecast.Item("FcsOut"))

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Sums SOHQTYOrdered over the product's sales-order lines in the warehouse, for one customer
    ''' when lCustomerID is positive or for all customers otherwise. bIsForecast selects orders
    ''' whose operational status NumField1 is 9, or else all other orders, including those with no
    ''' status. Returns 0 when nothing matches or after an exception.
    ''' </summary>
    Public Shared Function GetSales_Qty(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lCustomerID As Long, ByVal bIsForecast As Boolean, ByVal dteDateFrom As Date, ByVal dteDateTo As Date, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Decimal
        GetSales_Qty = 0
        Try


            Dim sSQL As String = ""
            sSQL = " SELECT SUM(SOL.SOHQTYOrdered) as Qty From SalesOrderLine SOL "
            sSQL &= " JOIN SalesOrder SOH on SOH.ID = SOL.SalesOrderID "
            sSQL &= " LEFT JOIN Param as P_OpStatus ON P_OpStatus.ID  = SOH.OperationalStatusID "
            sSQL &= " WHERE SOL.ProductID = " & lProductID
            sSQL &= " AND SOL.WarehouseID = " & lWarehouseID
            If lCustomerID > 0 Then
                sSQL &= " AND SOH.CustomerID = " & lCustomerID
            End If

            If bIsForecast Then
                sSQL &= " AND isnull(P_OpStatus.NumField1, 0) = 9 "
            Else
                sSQL &= " AND isnull(P_OpStatus.NumField1, 0) <> 9 "
            End If

            ' An order falls in the range by its despatch date once despatched, otherwise by its
            ' delivery date. A despatched order outside the range is therefore excluded even when
            ' its delivery date lies inside.
            sSQL &= " AND (( SOH.DespatchDate IS NULL AND (SOH.DeliveryDate >= " & typConnection.dbcConnector.Date2SQL(dteDateFrom)
            sSQL &= " and SOH.DeliveryDate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ")) "

            sSQL &= " OR (SOH.DespatchDate >= " & typConnection.dbcConnector.Date2SQL(dteDateFrom)
            sSQL &= " and SOH.DespatchDate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ") ) "

            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = LANTAVIA.Enums.TrueFalseErrorType.No Then
                If Not IsDBNull(dtsData.Tables(0).Rows(0).Item("Qty")) Then
                    Return CDec(Val(dtsData.Tables(0).Rows(0).Item("Qty")))
                End If
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Totals sales quantities in the range after applying the actual-versus-forecast choice per
    ''' customer, and returns the Decimal as Object because no return type is declared. A line
    ''' counts unless it is an actual line whose customer's forecast exceeds the actual, or a
    ''' forecast line whose forecast is below the actual. With forecast 100 and actual 60 only
    ''' forecast lines count, with 60 and 100 only actual lines count, and with equal totals both
    ''' count.
    ''' </summary>
    Public Shared Function GetTotalActualOrForecast_Qty(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal dteDateFrom As Date, ByVal dteDateTo As Date, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim decTotalQty As Decimal = 0
        Dim sSQL As String = ""
        Dim decSalesQty As Decimal = 0
        Dim decForecastQty As Decimal = 0

        Dim dtsData As DataSet = New DataSet

        Dim lCustID As Long = 0
        Try

            dteDateTo = clsCommonFunctions.DateEndofDay(dteDateTo, typConnection)

            sSQL = " SELECT SOL.SOHQTYOrdered as SOHQtyOrdered "
            sSQL &= ", SOH.CustomerID "
            sSQL &= ", CASE WHEN P_OpStatus.NumField1 = 9 THEN  1 ELSE 0 END AS IsForecast "
            sSQL &= " From SalesOrderLine SOL "
            sSQL &= " JOIN SalesOrder SOH on SOH.ID = SOL.SalesOrderID "
            sSQL &= " LEFT JOIN Param as P_OpStatus ON P_OpStatus.ID  = SOH.OperationalStatusID "
            sSQL &= " WHERE SOL.ProductID = " & lProductID
            sSQL &= " AND SOL.WarehouseID = " & lWarehouseID

            sSQL &= " AND (( SOH.DespatchDate IS NULL AND (SOH.DeliveryDate >= " & typConnection.dbcConnector.Date2SQL(dteDateFrom)
            sSQL &= " and SOH.DeliveryDate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ")) "

            sSQL &= " OR (SOH.DespatchDate >= " & typConnection.dbcConnector.Date2SQL(dteDateFrom)
            sSQL &= " and SOH.DespatchDate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ") ) "

            Dim dtData As DataTable = typConnection.dbcConnector.GetDataTable(sSQL)

            ' Forecast and actual totals are fetched for each line's customer over the whole
            ' range, so all lines of one customer are judged alike.
            For Each rowSales As DataRow In dtData.Rows

                lCustID = CLng(rowSales.Item("CustomerID"))
                decForecastQty = clsStockForecast.GetSales_Qty(lProductID, lWarehouseID, lCustID, True, dteDateFrom, dteDateTo, typConnection)
                decSalesQty = clsStockForecast.GetSales_Qty(lProductID, lWarehouseID, lCustID, False, dteDateFrom, dteDateTo, typConnection)

                If Not (decForecastQty > decSalesQty And rowSales.Item("IsForecast") = LANTAVIA.Enums.YesNoType.No) AndAlso
                   Not (decForecastQty < decSalesQty And rowSales.Item("IsForecast") = LANTAVIA.Enums.YesNoType.Yes) Then
                    decTotalQty += rowSales.Item("SOHQtyOrdered")
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decTotalQty

    End Function
    ''' <summary>
    ''' Creates the empty table behind every forecast result. Every column the forecast function
    ''' returns must appear here, because PopulateResults copies those by name without checking,
    ''' while product-query columns missing here are simply skipped. Returns Nothing on an
    ''' exception, which makes GetForecastData return Nothing.
    ''' </summary>
    Private Function InitialiseDataView(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Try
            Dim Tbl As New DataTable("Table")
            With Tbl

                .Columns.Add(New DataColumn("ID", GetType(Long)))
                .Columns.Add(New DataColumn("DocumentID", GetType(Long)))
                .Columns.Add(New DataColumn("DocumentType", GetType(Integer)))
                .Columns.Add(New DataColumn("DocumentTypeDesc", GetType(String)))
                .Columns.Add(New DataColumn("OrderNo", GetType(String)))
                .Columns.Add(New DataColumn("OrderDate", GetType(DateTime)))
                .Columns.Add(New DataColumn("ETADate", GetType(DateTime)))
                .Columns.Add(New DataColumn("CustomerID", GetType(Long)))
                .Columns.Add(New DataColumn("CustomerCode", GetType(String)))
                .Columns.Add(New DataColumn("CustomerDesc", GetType(String)))
                .Columns.Add(New DataColumn("Reference", GetType(String)))
                .Columns.Add(New DataColumn("StatusDesc", GetType(String)))
                .Columns.Add(New DataColumn("StockIn", GetType(Decimal)))
                .Columns.Add(New DataColumn("StockOut", GetType(Decimal)))
                .Columns.Add(New DataColumn("StockOutAvg", GetType(Decimal)))
                .Columns.Add(New DataColumn("WIPQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("NetWIPQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("NetStockAmt", GetType(Decimal)))
                .Columns.Add(New DataColumn("NetStockAmtAvg", GetType(Decimal)))
                .Columns.Add(New DataColumn("NetTotalQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("NetTotalQtyAvg", GetType(Decimal)))
                .Columns.Add(New DataColumn("WorstCaseStock", GetType(Decimal)))
                .Columns.Add(New DataColumn("ProductID", GetType(Long)))
                .Columns.Add(New DataColumn("ProductCode", GetType(String)))
                .Columns.Add(New DataColumn("ProductDesc", GetType(String)))
                .Columns.Add(New DataColumn("MakeItem", GetType(Integer)))
                .Columns.Add(New DataColumn("LineType", GetType(Integer)))
                .Columns.Add(New DataColumn("MinStockLevel", GetType(Decimal)))
                .Columns.Add(New DataColumn("MaxStockLevel", GetType(Decimal)))
                .Columns.Add(New DataColumn("MinOrderQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("OrderMultiple", GetType(Decimal)))
                .Columns.Add(New DataColumn("FcstAvgDailyUseMFG", GetType(Decimal)))
                .Columns.Add(New DataColumn("FcstAvgDailyUseSales", GetType(Decimal)))
                .Columns.Add(New DataColumn("ProjectedSOHQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("IsNewForecast", GetType(Integer)))
                .Columns.Add(New DataColumn("SummaryID", GetType(Long)))
                .Columns.Add(New DataColumn("IsSummarised", GetType(Integer)))
                .Columns.Add(New DataColumn("IsPurchOrder", GetType(Integer)))
                .Columns.Add(New DataColumn("GradeSOHQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("TopScheduledStartDate", GetType(DateTime)))
                .Columns.Add(New DataColumn("TopScheduledFinishDate", GetType(DateTime)))
                .Columns.Add(New DataColumn("ChassisNumber", GetType(String)))
                .Columns.Add(New DataColumn("RunReference", GetType(String)))
                .Columns.Add(New DataColumn("WorkCentreDesc", GetType(String)))
                .Columns.Add(New DataColumn("OffsetDays", GetType(Integer)))
                .Columns.Add(New DataColumn("OffsetFromDesc", GetType(String)))
                .Columns.Add(New DataColumn("RunScheduledStartDate", GetType(String)))

                .Columns.Add(New DataColumn("OriginalQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("FcsIn", GetType(Decimal)))
                .Columns.Add(New DataColumn("FcsOut", GetType(Decimal)))
                .Columns.Add(New DataColumn("FcsSOH", GetType(Decimal)))
                .Columns.Add(New DataColumn("ActIn", GetType(Decimal)))
                .Columns.Add(New DataColumn("ActOut", GetType(Decimal)))
                .Columns.Add(New DataColumn("ActSOH", GetType(Decimal)))
                .Columns.Add(New DataColumn("LeadTime", GetType(Integer)))
                .Columns.Add(New DataColumn("SupplierID", GetType(Long)))
                .Columns.Add(New DataColumn("SupplierName", GetType(String)))
                .Columns.Add(New DataColumn("SupplierCode", GetType(String)))
                .Columns.Add(New DataColumn("ShortageDate", GetType(DateTime)))
                .Columns.Add(New DataColumn("MinOrdQtyDft", GetType(Decimal)))
                .Columns.Add(New DataColumn("LeadTimeDft", GetType(Integer)))

                ' IsSummarised starts at 0 on every new row, so rows that never set it read as 0.
                .Columns("IsSummarised").DefaultValue = 0

            End With
            Return New DataView(Tbl)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try

    End Function
#End Region

End Class
