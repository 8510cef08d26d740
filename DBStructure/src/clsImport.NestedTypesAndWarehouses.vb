' Holds the data shapes an import run uses to describe template columns, how each column maps to
' lookups, direct database fields and pricing codes, and which prices belong together, plus two
' helpers that link imported products to warehouses. A TemplateMap ties an input column to a
' TemplateColumnType, text FieldMaps, a ValueDirect target and PricingLinks, and IncomingField and
' IsMatchAble decide whether a column can be matched at all. ValidationVars carries flags that
' must be reset per column and per row. For service-job and inventory imports,
' PrepareProductWarehousData fills the warehouse ID list first, and SaveProductWarehouseData then
' writes one product-warehouse record per ID.
Imports DBConnector.DBc
Imports CentralHandlerLibrary.Handler
Imports LANTAVIA.Interfaces
Imports CommonLibrary.FixedArray
Imports LANTAVIA.Extensions.Files
Imports System.IO
Imports DBStructure.clsImport
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports DBStructure.clsProductWarehouse

Partial Public Class clsImport
    Implements IDisposable


    ''' <summary>
    ''' Scratch state for validating one input value; column flags and row counters are cleared by
    ''' separate reset calls, and typPCVar and bSuppressErrors are never cleared here.
    ''' </summary>
    Public Class ValidationVars
        Public bThisValueMatched As Boolean = False
        Public bSearchedDirectLookup As Boolean = False ' Some Types cause multiple (if they are using Value Override, then search first in the appropriate Table for the value found. Stop if obtained
        Public iNumIDFound As Integer = 0 'When MapTo Column does not Map to plain ID. Some maps such as LookupName can lead to more than one ID so this holds total number of IDs returned
        Public bColumnUsedInPricingCode As Boolean = False
        Public eIndirectlyRequiredTableType As enumPricingTableType = 0

        Public typPCVar As INewPricingCodeVariables = Nothing
        Public bSuppressErrors As Boolean = False

        ''' <summary>
        ''' Call before each column; iNumIDFound is left alone so it keeps counting IDs across all
        ''' columns of the current row.
        ''' </summary>
        Public Sub ResetForColumn()
            bColumnUsedInPricingCode = False
            bThisValueMatched = False
            bSearchedDirectLookup = False
        End Sub
        ''' <summary>
        ''' Call before each row; the matched and direct-lookup flags are left to ResetForColumn,
        ''' while bColumnUsedInPricingCode is cleared by both resets.
        ''' </summary>
        Public Sub ResetForRow()
            iNumIDFound = 0
            eIndirectlyRequiredTableType = 0
            bColumnUsedInPricingCode = False
        End Sub
    End Class

    Public Class WorkingField
        Public ColumnName As String
        Public Type As enumDataType

    End Class

    ''' <summary>
    ''' One input column and the template map it was matched to; Essential marks whether the column
    ''' is needed.
    ''' </summary>
    Public Class IncomingField
        Implements ICloneable
        Public InColumnName As String
        Public Essential As Boolean

        Public MapMatrix As TemplateMap

        ''' <summary>
        ''' MemberwiseClone copies the name and flag, then MapMatrix is replaced by its own clone so
        ''' that editing the copy's map leaves the original's TemplateMap untouched.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim r As IncomingField = DirectCast(Me.MemberwiseClone, IncomingField)
            If MapMatrix IsNot Nothing Then r.MapMatrix = MapMatrix.Clone
            Return r
        End Function
        ''' <summary>
        ''' A column with no map can never be matched.
        ''' </summary>
        Public ReadOnly Property IsMatchAble As Boolean
            Get
                If MapMatrix IsNot Nothing Then
                    Return MapMatrix.IsMatchAble
                End If
                Return False
            End Get
        End Property

    End Class
    ''' <summary>
    ''' One price set: effective date, pricing header and optional quantity breaks, compared as a
    ''' unit by DefaultPPComparer.
    ''' </summary>
    Public Class clsPriceParcel
        Implements ICloneable

        Public typEffDate As New cls_PricingEffectiveDate
        Public typPricingHeader As New cls_PricingHeader
        Public typQBList As List(Of cls_PricingQuantityBreak)

        ''' <summary>
        ''' The header and date are replaced by their own clones, and the quantity-break list is
        ''' rebuilt from cloned items; a Nothing list stays Nothing through the memberwise copy.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim r As clsPriceParcel = DirectCast(Me.MemberwiseClone, clsPriceParcel)
            r.typEffDate = DirectCast(typEffDate.Clone, cls_PricingEffectiveDate)
            r.typPricingHeader = DirectCast(typPricingHeader.Clone, cls_PricingHeader)

            If typQBList IsNot Nothing Then r.typQBList = typQBList.Select(Function(x) x.Clone).Cast(Of cls_PricingQuantityBreak).ToList
            Return r
        End Function
    End Class
    Public Class DefaultPPComparer
        Implements IEqualityComparer(Of clsPriceParcel)
        ''' <summary>
        ''' Header and date must both be equal (And evaluates both sides). The break lists are then
        ''' compared in order by element Equals, e.g. two Nothing lists are equal but a Nothing list
        ''' and an empty list are not.
        ''' </summary>
        Public Overloads Function Equals(x As clsPriceParcel, y As clsPriceParcel) As Boolean Implements IEqualityComparer(Of clsPriceParcel).Equals
            Dim bEquals As Boolean = x.typPricingHeader.Equals(y.typPricingHeader) And x.typEffDate.Equals(y.typEffDate)
            If bEquals = True Then
                If x.typQBList Is Nothing OrElse y.typQBList Is Nothing Then
                    bEquals = x.typQBList Is y.typQBList
                Else
                    bEquals = x.typQBList.SequenceEqual(y.typQBList)
                End If
            End If
            Return bEquals
        End Function

        ''' <summary>
        ''' Hashes are ORed together, and only the break count is added, not the break contents. An
        ''' empty list adds 0.GetHashCode, which is 0, so it hashes the same as Nothing, and Equals
        ''' has to tell such parcels apart.
        ''' </summary>
        Public Overloads Function GetHashCode(obj As clsPriceParcel) As Integer Implements IEqualityComparer(Of clsPriceParcel).GetHashCode
            Dim value As Integer = obj.typPricingHeader.GetHashCode Or obj.typEffDate.GetHashCode
            If obj.typQBList IsNot Nothing Then value = value Or obj.typQBList.Count.GetHashCode
            Return value
        End Function
    End Class
    ''' <summary>
    ''' Describes a kind of template column: its working field, an optional lookup query whose
    ''' results are cached in LookupData, and whether missing values can be created.
    ''' </summary>
    Public Class TemplateColumnType
        Implements ICloneable
        Public ID As Long
        Public Code As String
        Public Description As String
        Public InternalNotes As String 'Maps internally to the current application version

        Public Type As enumImportTemplateColumnType
        ''' <summary>
        ''' The column type whose value narrows this column's search (e.g. the customer of a
        ''' branch); Unknown when none. Numfield3 of the column type's row.
        ''' </summary>
        Public SpecialFilterType As enumImportTemplateColumnType

        Public WorkingFieldName As String
        Public WorkingFieldType As enumDataType

        ''' <summary>
        ''' Defaults to empty so CreateLookupList can trim it without a null check when no query is
        ''' set.
        ''' </summary>
        Public LookupQuery As String = String.Empty
        Public LookupData As DataTable
        Public CanBeCreated As Boolean

        ''' <summary>
        ''' Shallow copy, so the copy and the original share the same LookupData DataTable object.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return DirectCast(Me.MemberwiseClone, TemplateColumnType)
        End Function

        ''' <summary>
        ''' Runs LookupQuery and caches the result when it is not blank. A blank query leaves
        ''' LookupData as it was and returns True. A Nothing result logs the connector's error and
        ''' returns False, and a result without ID and Code columns is thrown, caught and logged
        ''' below.
        ''' </summary>
        Public Function CreateLookupList(ByVal typConnection As IConnectionVars) As Boolean
            Dim retVal As Boolean = True
            Try

                If LookupQuery.ToString.Trim <> "" Then

                    ' The old cached table is disposed before it is replaced, so any holder of the
                    ' previous reference sees a disposed table.
                    If LookupData IsNot Nothing Then LookupData.Dispose()

                    clsCommonFunctions.DebugWriteline("Generating LookupData for [" & Me.Code & "] using " & LookupQuery)
                    Dim dtLookup As DataTable = typConnection.dbcConnector.GetDataTable(LookupQuery)
                    If dtLookup Is Nothing Then
                        retVal = False
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    ElseIf dtLookup.Columns.Contains("ID") And dtLookup.Columns.Contains("Code") Then
                        LookupData = dtLookup
                    Else
                        ' Clearing the query makes later calls skip the lookup instead of failing
                        ' again on the same query.
                        LookupQuery = ""
                        LookupData = Nothing
                        Throw New Exception("Lookup table Query must contain ID and Code at least")
                    End If
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            End Try

            Return retVal
        End Function

    End Class
    ''' <summary>
    ''' Maps one spreadsheet column to its column type, text mappings, optional direct database
    ''' target and pricing links.
    ''' </summary>
    Public Class TemplateMap
        Implements ICloneable
        Public InColumnName As String        'COLUMN HEADER as titled in the XLS file (remains as is unaltered in Get/Set gcmlCommon/Params - call that to translate
        Public Description As String
        Public ColumnType As TemplateColumnType
        Public MapUsingParamName As String
        Public FieldMapsDict As Dictionary(Of String, FieldMap)                 'Text based mappings - if Exists

        Public AlwaysRequired As Boolean  'Should the mapped column always exist?
        Public ValueDirectlyTo As ValueDirect   'Specific value destined for a column

        ''' <summary>
        ''' Stays -1 unless an import order is assigned.
        ''' </summary>
        Public ImportOrder As Integer = -1

        Public OrderType As enumDataType
        Public OrderDescending As Boolean
        Public Pricing As PricingLinks

        Public TransformScript As String
        Public MaxStringSize As Integer

        ''' <summary>
        ''' Column type, direct target and pricing links are replaced by their clones, and
        ''' FieldMapsDict becomes a new dictionary that still holds the same FieldMap objects.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim r As TemplateMap = DirectCast(Me.MemberwiseClone, TemplateMap)
            If ValueDirectlyTo IsNot Nothing Then r.ValueDirectlyTo = DirectCast(ValueDirectlyTo.Clone, ValueDirect)
            If ColumnType IsNot Nothing Then r.ColumnType = DirectCast(ColumnType.Clone, TemplateColumnType)
            If Pricing IsNot Nothing Then r.Pricing = DirectCast(Pricing.Clone(), PricingLinks)

            If FieldMapsDict IsNot Nothing Then
                r.FieldMapsDict = New Dictionary(Of String, FieldMap)(FieldMapsDict)
            End If
            Return r
        End Function

        ''' <summary>
        ''' With a direct target set, only text maps or a parameter name make the column matchable;
        ''' without one, pricing links also count. For example, a map holding only Pricing and
        ''' ValueDirectlyTo is not matchable, but the same map without ValueDirectlyTo is. A Nothing
        ''' MapUsingParamName compares equal to "" in Visual Basic, so it counts as absent.
        ''' </summary>
        Public ReadOnly Property IsMatchAble As Boolean
            Get
                Dim bMatchAble = False
                If ValueDirectlyTo IsNot Nothing Then
                    bMatchAble = False
                    If FieldMapsDict IsNot Nothing Or MapUsingParamName <> "" Then
                        bMatchAble = True
                    End If
                Else
                    If FieldMapsDict IsNot Nothing Or MapUsingParamName <> "" Then
                        bMatchAble = True
                    End If
                    If Pricing IsNot Nothing Then bMatchAble = True
                End If
                Return bMatchAble
            End Get
        End Property


        Public ReadOnly Property XLSColumnHeader As String
            Get
                Return InColumnName
            End Get
        End Property
        ''' <summary>The column type the column is mapped to (Unknown when none).</summary>
        Public ReadOnly Property Type As enumImportTemplateColumnType
            Get
                If ColumnType IsNot Nothing Then Return ColumnType.Type
                Return enumImportTemplateColumnType.Unknown
            End Get
        End Property
        ''' <summary>
        ''' Empty when no column type is attached.
        ''' </summary>
        Public ReadOnly Property XLSColumnDesc As String
            Get
                If ColumnType IsNot Nothing Then Return ColumnType.Description
                Return ""
            End Get
        End Property
        Public ReadOnly Property XLSColumnLANTAVIADesc As String
            Get
                Return Description
            End Get
        End Property


        ''' <summary>
        ''' Pricing data for a mapped column: its priority for the main pricing code, its pricing
        ''' table type and the extra-charge codes it feeds.
        ''' </summary>
        Public Class PricingLinks
            Implements ICloneable
            Public MainPricingCodePriority As Integer = 0
            Public PricingTableType As enumPricingTableType
            'ExtraChargeLinks are linked with their appropriate ID including for QuantityBreak (so QB-1, or QB-3 is different to QB-9)
            Public ExtraChargeLinks As List(Of ExtraCharge)

            ''' <summary>
            ''' The list is new, but Select(Function(x) x) keeps the same ExtraCharge objects, so
            ''' changing a charge through either copy changes it in both.
            ''' </summary>
            Public Function Clone() As Object Implements ICloneable.Clone
                Dim r As PricingLinks = DirectCast(Me.MemberwiseClone, PricingLinks)
                If ExtraChargeLinks IsNot Nothing Then r.ExtraChargeLinks = ExtraChargeLinks.Select(Function(x) x).ToList
                Return r
            End Function

            ''' <summary>
            ''' One pricing-code link with an optional filter that decides whether it applies to a
            ''' given row.
            ''' </summary>
            Public Class ExtraCharge
                Implements ICloneable
                Public PricingCodeID As Long
                Public RestrictiveFilter As String = ""
                ''' <summary>
                ''' The link's value also feeds the next pricing-code block (Flagfield1 of the
                ''' link's row).
                ''' </summary>
                Public bOutToNextPCVarsBlock As Boolean
                ''' <summary>True when the link names a pricing code.</summary>
                Public ReadOnly Property ExtraChargeUsed As Boolean
                    Get
                        Return PricingCodeID > 0
                    End Get
                End Property
                Private Enum CalcSymbol
                    LessThan
                    GreaterThan
                    Equal
                End Enum
                Public Function Clone() As Object Implements ICloneable.Clone
                    Return Me.MemberwiseClone
                End Function
                Public Sub New(ByVal lPricingCodeID As Long)
                    PricingCodeID = lPricingCodeID
                End Sub
                ''' <summary>
                ''' Parses RestrictiveFilter as "Field&gt;Value", "Field&lt;Value" or "Field=Value",
                ''' trying &gt; first, then &lt;, then =, and tests the row against it. A blank
                ''' filter passes. An unparseable filter, an empty field name or a field missing
                ''' from the row fails, and an exception is logged and returns False.
                ''' </summary>
                Public Function CheckRestrictiveFilter(ByVal typConnection As IConnectionVars, ByRef drCheckRow As DataRow) As Boolean
                    Dim bret As Boolean = False
                    Try
                        If RestrictiveFilter = "" Then Return True
                        Dim strFilterSplit = RestrictiveFilter
                        Dim strCheckFieldName As String = ""
                        Dim strCheckFieldValue As String = ""
                        Dim vSplit() As String
                        Dim eOperator = CalcSymbol.GreaterThan
                        ' Split cuts at every ">", but only the first two parts are used: "Qty>10"
                        ' gives "Qty" and "10", and "Qty>=10" gives "Qty" and "=10".
                        vSplit = strFilterSplit.Split(">")
                        If vSplit.Length < 2 Then
                            vSplit = strFilterSplit.Split("<")
                            eOperator = CalcSymbol.LessThan
                            If vSplit.Length < 2 Then
                                vSplit = strFilterSplit.Split("=")
                                eOperator = CalcSymbol.Equal
                            End If
                        End If
                        If vSplit.Length < 2 Then Return False

                        strCheckFieldName = vSplit(0).Trim
                        ' Only leading spaces are removed from the value, so trailing spaces take
                        ' part in the comparison.
                        strCheckFieldValue = vSplit(1).TrimStart(" ")

                        If strCheckFieldName = "" Then Return False
                        If drCheckRow.Table.Columns.Contains(strCheckFieldName) = False Then Return False

                        Select Case eOperator
                            Case CalcSymbol.Equal
                                ' Case-insensitive text match: for "Status = open", the name
                                ' "Status" and the value "open" match a row value of "OPEN".
                                If strCheckFieldValue.ToUpper <> drCheckRow(strCheckFieldName).ToString.ToUpper Then Return False
                                Return True
                            Case CalcSymbol.GreaterThan
                                ' Compares the row's object with the text value using Visual
                                ' Basic's late-bound comparison, so the outcome depends on the
                                ' type of the row's value.
                                If drCheckRow(strCheckFieldName) > strCheckFieldValue = False Then Return False
                                Return True
                            Case CalcSymbol.LessThan
                                If drCheckRow(strCheckFieldName) < strCheckFieldValue = False Then Return False
                                Return True
                        End Select

                    Catch ex As Exception
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
                    End Try
                    Return bret
                End Function
            End Class
        End Class

        ''' <summary>
        ''' A text-based mapping: an input value and the ID, code and description it stands for.
        ''' </summary>
        Public Class FieldMap
            Implements ICloneable
            Public FieldValue As String                     'used to locate text starting string in the column containing the value
            Public Description As String
            Public MapToID As Long              'Maps to an ID if a parent column matches
            Public MapToCode As String
            Public MapToDesc As String

            Public Function Clone() As Object Implements ICloneable.Clone
                Return Me.MemberwiseClone

            End Function
        End Class

        ''' <summary>
        ''' Database table and field, plus quantity-break table and field, that receive the column's
        ''' value directly; both field types default to Numeric.
        ''' </summary>
        Public Class ValueDirect                                        'were the xls column has no meaning, but a database value is type
            Implements ICloneable
            Public QtyBkTableName As String = String.Empty  ' name of QB table
            Public QtyBkFieldName As String = String.Empty  'QB Qty Break Field Name in Export table
            Public QtyBkFieldType As enumDataType = enumDataType.Numeric 'QB Field Type

            Public TableName As String = String.Empty       'Key's table - Only 1 possible table per search type
            Public FieldName As String = String.Empty       'used to locate text starting string in the column containing the value 
            Public FieldType As enumDataType = enumDataType.Numeric 'Key's value's field type

            Public Function Clone() As Object Implements ICloneable.Clone
                Return Me.MemberwiseClone
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Identifies an import template, its destination type and an overall pricing code ID that
    ''' defaults to 0.
    ''' </summary>
    Public Class ImportTemplateName
        Public ID As Long
        Public Code As String, Description As String
        Public Type As enumImportGenDestinationType = enumImportGenDestinationType.Null
        Public _TypeCode As String, _TypeDesc As String

        Public _OverallPricingCodeID As Long = 0
    End Class

    ''' <summary>
    ''' Fills lstWarehouseID with the warehouses new products should be linked to. A non-empty
    ''' lstDefaultWarehouses is handed back as the same list object, so changes to it by the caller
    ''' affect the defaults. Service-job and inventory imports load the active warehouses and return
    ''' False when none exist or the query fails. Other destinations return True and leave the list
    ''' untouched.
    ''' </summary>
    Private Function PrepareProductWarehousData(ByRef lstWarehouseID As List(Of Long)) As Boolean
        Dim bResult As Boolean = False
        If IsNothing(lstDefaultWarehouses) = False AndAlso lstDefaultWarehouses.Any = True Then
            lstWarehouseID = lstDefaultWarehouses
            Return True
        End If
        Try
            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.ServiceJob, enumImportGenDestinationType.Inventory
                    ' Reusing the list is safe because it is cleared first, so repeated calls do
                    ' not append duplicate IDs.
                    If lstWarehouseID Is Nothing Then lstWarehouseID = New List(Of Long) Else lstWarehouseID.Clear()

                    Dim rsList As DataSet
                    Dim sSQL As String = ""
                    sSQL = "SELECT ID AS WarehouseID FROM [WMS_Warehouse]" & vbNewLine
                    sSQL &= " Where ID > 0 AND Active = 1"

                    rsList = _typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case _typConnection.dbcConnector.DatasetIsEmpty(rsList)
                        ' No active warehouses: the list stays empty and the result stays False.
                        Case TrueFalseErrorType.True
                        Case TrueFalseErrorType.Error_
                            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)
                            ' The connector's error is cleared once logged, so it does not linger
                            ' on the shared connector.
                            _typConnection.dbcConnector.ClearErrorException()
                        Case TrueFalseErrorType.False_
                            For Each row As DataRowView In rsList.Tables(0).DefaultView
                                ' Val returns 0 for non-numeric text, so a bad ID would be added
                                ' as 0.
                                Dim lValue = CLng(Val(row.Item("WarehouseID").ToString))
                                lstWarehouseID.Add(lValue)
                            Next
                            bResult = True
                    End Select
                Case Else
                    bResult = True
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Links one saved product to each warehouse in the list and saves all the links in one call. A
    ''' product that is Nothing or has ID 0 returns False. An empty list returns True because there
    ''' is nothing to link, and destinations other than service jobs and inventory return True
    ''' without saving.
    ''' </summary>
    Private Function SaveProductWarehouseData(ByVal typProduct As cls_Product, ByVal lstWarehouseID As List(Of Long), ByVal dtImportDate As DateTime) As Boolean
        Dim bResult As Boolean = False
        Try
            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.ServiceJob, enumImportGenDestinationType.Inventory
                    ' Exit Try skips the save and leaves the result False.
                    If typProduct Is Nothing OrElse typProduct.ID = 0 Then Exit Try
                    If lstWarehouseID Is Nothing OrElse lstWarehouseID.Count = 0 Then
                        bResult = True
                        Exit Try
                    End If

                    Dim lstProdWH As New List(Of cls_WMS_ProdWH)
                    For Each lWarehouseID As Long In lstWarehouseID
                        Dim typProdWH As New cls_WMS_ProdWH

                        typProdWH.WarehouseID = lWarehouseID
                        typProdWH.PrincipalID = typProduct.PrincipalID
                        typProdWH.ProductID = typProduct.ID
                        ' Val("") is 0, so new links start without a bin location.
                        typProdWH.BinLocationID = Val("")
                        typProdWH.LeadTime = 0
                        ' Min and max stock levels come from the same expression, so every new
                        ' link starts with them equal.
                        typProdWH.MinStockLevel = Convert.ToDouble(gcmlFunction.GetValue(0, 6))
                        typProdWH.MaxStockLevel = Convert.ToDouble(gcmlFunction.GetValue(0, 6))
                        typProdWH.MinOrderQty = Convert.ToDouble(gcmlFunction.GetValue(0, 0))

                        ' Created and updated dates both use the import's date, so all links from
                        ' one run share a timestamp.
                        typProdWH.DateCreated = dtImportDate
                        typProdWH.LastUpdated = dtImportDate
                        typProdWH.Active = YesNoType.Yes

                        lstProdWH.Add(typProdWH)
                    Next

                    ' The save call's result becomes the method's result.
                    bResult = clsProductWarehouse.SaveProductWarehouses(lstProdWH.ToArray, _typConnection, True, False)
                Case Else
                    bResult = True
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bResult
    End Function
End Class
