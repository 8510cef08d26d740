' Declares what a pricing code offers beyond IPricingCode: details of its pricing tables, the
' mapping of documents onto a search, and SQL built from that search. Each
' AssignValuesToPricingCode overload turns one kind of document into a cls_PricingSearch.
' GetSQL_PricingCode takes such a search and builds SQL from it. GetTableValuesFromDataset reads
' the IDs for one table type back out of a result DataSet.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Namespace Global.LANTAVIA.Interfaces

    ''' <summary>
    ''' A pricing code with its pricing tables: the search values it takes from each kind of
    ''' document and the rules of its tables. Implemented by DBStructure.clsNewPricingCodeVariables,
    ''' and compiled in DBStructure because it names that class and WMS_PricingDetail. It takes on
    ''' IPricingCode, whose members the class implements under that name.
    ''' </summary>
    Public Interface INewPricingCodeVariables
        Inherits IPricingCode

        Property eInternalPricingEnum As enumInternalPricingCode
        Property prmPricingCode As cls_Param
        Property CodeTablesList As List(Of cls_PricingTable)
        Property LastPricingSearch As cls_PricingSearch
        ReadOnly Property FixedValueDataType As String
        ReadOnly Property UnitValueDataType As String
        ReadOnly Property IsQuantityBreak As Boolean
        ReadOnly Property IsHideMinimumValue As Boolean
        ReadOnly Property IsHideMaximumQty As Boolean
        ReadOnly Property IsUseEndDate As Boolean
        ReadOnly Property IsAllowGapsInDateRange As Boolean
        ''' <summary>
        ''' Keyed by the table-type enum in a SortedDictionary, so enumerating it yields the entries
        ''' in ascending order of the enum's values.
        ''' </summary>
        ReadOnly Property ParentTables As SortedDictionary(Of enumPricingTableType, cls_TableParentInfo)
        ReadOnly Property MainPricingType As enumPricingType
        ReadOnly Property FullMatchingEffDates As DataSet
        Sub InitAllPricingTables()
        Sub InitReciprocal()
        Function Contains(ByVal ePricingTable As enumPricingTableType) As Boolean
        Function AllowBlanks(ByVal ePricingTable As enumPricingTableType) As Boolean
        Function GetDominantDisplayCaption(ByVal typTable As cls_PricingTable) As String
        Function GetTableValuesFromDataset(ByVal dtsSearchResults As DataSet, ByVal eTableEnum As enumPricingTableType) As List(Of Long)
        ''' <summary>
        ''' typDocument is typed Object, so any kind of document can be passed. The matched codes
        ''' come back through the ByRef list, and the Boolean carries the outcome.
        ''' </summary>
        Function GetAllMatchedCriteria(ByVal typDocument As Object, ByVal eTableMustFind As enumPricingTableType, ByVal eTableValuesToReturn As enumPricingTableType, ByRef lstServiceCodes As List(Of Long)) As Boolean
        Function LoadAllExtraChargePricingCodes(ByVal typConsignment As cls_TMS_Consignment, ByVal lstAllChargeableProductIDs As List(Of Long), Optional ByVal IncludeNonSpecific As Boolean = True) As List(Of DBStructure.clsNewPricingCodeVariables)
        ''' <summary>
        ''' The manifest overload and the WMS pricing detail overload take their argument ByRef, so
        ''' an implementation may replace the caller's reference.
        ''' </summary>
        Overloads Function AssignValuesToPricingCode(ByRef typManifest As cls_TMS_Manifest) As cls_PricingSearch
        ''' <summary>
        ''' The order line index is optional and is 0 when omitted, as in the stock-order overload
        ''' below.
        ''' </summary>
        Overloads Function AssignValuesToPricingCode(ByVal typSalesOrder As cls_SalesOrder, Optional ByVal lOrderLineIndex As Long = 0) As cls_PricingSearch
        Overloads Function AssignValuesToPricingCode(ByVal typStockOrder As cls_StockOrder, Optional ByVal lOrderLineIndex As Long = 0) As cls_PricingSearch
        Overloads Function AssignValuesToPricingCode(ByRef typWMSPricingDetail As DBStructure.WMS_PricingDetail) As cls_PricingSearch
        Function GetSQL_PricingCode(ByVal typPricingSearch As cls_PricingSearch, ByVal eGridOptions As eGridContents) As String
    End Interface

End Namespace
