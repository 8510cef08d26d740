' Loads an import template's definition from cached parameter tables into in-memory maps, then
' answers per-cell questions about rows of imported data. LoadImportTemplate is the entry point.
' It refreshes the parameter DataViews through LoadStaticCache and loads the template header
' through LoadImportTemplateName. It then builds one TemplateMap per template field row, resolving
' column type, data type, pricing links, a value-map dictionary, direct-value targets and sort
' order. FindColumnImMapMatrix matches incoming column names case-insensitively against those maps
' and can register them in _lstInFields, which GetInField and the public cell queries read. The
' DataViews are shared fields, and each lookup overwrites their RowFilter, so a filter holds only
' until the next lookup on the same view.
Imports DBConnector.DBConnector
Imports System.ComponentModel
Imports LANTAVIA.Enums
Partial Public Class clsImport
    Implements IDisposable


#Region " IMPORT TEMPLATES OBJECTS "

#Region "SimpleExtensions"
    ''' <summary>
    ''' Fills _typTemplateName from the single template-names row whose ID equals TemplateID, then
    ''' resolves its destination type through that row's Numfield1. Returns True only when both the
    ''' name row and the type row are found exactly once; the overall pricing code is optional and
    ''' does not change the result. It calls LoadStaticCache itself, so when reached from
    ''' LoadImportTemplate the cache is loaded twice.
    ''' </summary>
    Private Function LoadImportTemplateName() As Boolean
        Dim bReturn As Boolean = False 'default conservative return value
        Try
            ' A TemplateID of zero or below means no template, and Exit Function returns False.
            If TemplateID <= 0 Then Exit Function
            If Not LoadStaticCache() Then Exit Function

            ' These replace the views LoadStaticCache has just assigned to the same two fields, so
            ' the filters set later on template fields and pricing links, here and in
            ' LoadImportTemplate, act on these views.
            _dtvTemplateFields = _typConnection.prmParameters.GetParamDataset("IMPORT_TEMPLATE_FIELDS", True, False).Tables(0).DefaultView
            _dtvPricingLink = _typConnection.prmParameters.GetParamDataset("IMPORT_TEMPLATE_LINK_PRICING", True, False).Tables(0).DefaultView

            _typTemplateName = New ImportTemplateName
            Dim sRowFilter As String
            sRowFilter = " ID = " & TemplateID.ToString
            _dtvTemplateNames.RowFilter = sRowFilter
            ' Requiring exactly one row means both a missing ID and a duplicated ID are treated as
            ' not found.
            If _dtvTemplateNames.Count = 1 Then
                _typTemplateName.ID = (_dtvTemplateNames(0)("ID"))
                _typTemplateName.Code = (_dtvTemplateNames(0)("Code"))
                _typTemplateName.Description = _dtvTemplateNames(0)("Description")
                ' Numfield1 holds the ID of a row in the general destination type view, whose
                ' Numfield10 carries the type enum value.
                Dim typeID As Long = _dtvTemplateNames(0)("Numfield1")

                _dtvGeneralType.RowFilter = "ID = " & typeID
                If _dtvGeneralType.Count = 1 Then
                    _typTemplateName.Type = _dtvGeneralType(0)("Numfield10") '= enum of ID
                    _typTemplateName._TypeCode = _dtvGeneralType(0)("Code")
                    _typTemplateName._TypeDesc = _dtvGeneralType(0)("Description")
                    ' This is the only place bReturn becomes True, so a name row without a
                    ' matching type row returns False even though ID, code and description were
                    ' already filled.
                    bReturn = True ' let's accept failure in load of advanced settings
                End If
                ' Numfield2 = 0 selects the template-level pricing link; per-column links are
                ' picked in LoadImportTemplate by column type ID. For TemplateID 7 the filter
                ' reads " Numfield1 = 7 AND Numfield2 = 0 ".
                sRowFilter = " Numfield1 = " & TemplateID.ToString
                sRowFilter = sRowFilter & " AND Numfield2 = 0 "
                _dtvPricingLink.RowFilter = sRowFilter
                If _dtvPricingLink.Count = 1 Then
                    ' Val of ToString turns a DBNull or empty Numfield5 into 0 instead of raising.
                    _typTemplateName._OverallPricingCodeID = Val(_dtvPricingLink(0)("Numfield5").ToString)
                End If
            Else
                Exit Function
            End If

        Catch ex As Exception
            ' An exception raised after the type row was found still returns True, because bReturn
            ' was already set.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#Region "LoadImportTemplate"
    ''' <summary>
    ''' Loads ten parameter DataViews in a fixed order and advances the progress bar once after
    ''' each. Returns True only when all ten loads finish without an exception.
    ''' </summary>
    Private Function LoadStaticCache()
        Dim bReturn As Boolean = False
        Try
            ' The progress range is set to 11 for ten increments; the last step is filled by
            ' setting Value to Maximum below. The returned visibility is restored afterwards.
            Dim bOldResetVisible As Boolean = ProgressReset(11)
            _dtvTemplateNames = clsParamVar.GetParamDataView(_typConnection, "IMPORT_TEMPLATE_NAMES", True, True)
            ProgressIncrement()
            _dtvGeneralType = clsParamVar.GetParamDataView(_typConnection, "IMPORT_GENERAL_DESTINATION_TYPE", True, True)
            ProgressIncrement()
            _dtvTemplateFields = clsParamVar.GetParamDataView(_typConnection, "IMPORT_TEMPLATE_FIELDS", True, True)
            ProgressIncrement()
            _dtvColumnType = clsParamVar.GetParamDataView(_typConnection, "IMPORT_TEMPLATE_COLUMN_TYPE", True, True)
            ProgressIncrement()
            _dtvDataType = clsParamVar.GetParamDataView(_typConnection, "DATA_TYPE", True, True)
            ProgressIncrement()
            _dtvPricingLink = clsParamVar.GetParamDataView(_typConnection, "IMPORT_TEMPLATE_LINK_PRICING", True, True)
            ProgressIncrement()
            _dtvOrder = clsParamVar.GetParamDataView(_typConnection, "IMPORT_TEMPLATE_ORDER", True, True)
            ProgressIncrement()
            _dtvDirectValues = clsParamVar.GetParamDataView(_typConnection, "IMPORT_INTO_DIRECT_VALUES", True, True)
            ProgressIncrement()
            _dtvPricingTTypeEnum = clsParamVar.GetParamDataView(_typConnection, "PRICING_TABLE_TYPE_ENUM", True, True)
            ProgressIncrement()
            _dtvMAPPricingCode = clsParamVar.GetParamDataView(_typConnection, "IMPORT_MAP_PRICING_CODE", True, True)
            ProgressIncrement()

            ' bReturn is set before the progress-bar update, so an error while updating the bar
            ' still returns True.
            bReturn = True
            If _prgProgress IsNot Nothing Then
                _prgProgress.Value = _prgProgress.Maximum
                _prgProgress.Visible = bOldResetVisible
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' from a given template ID, it will load into this class object all relative 
    ''' information like import or table fields, what ever is to be imported 
    ''' and what type of data (by selecting the column type) then 
    ''' mapping them to filed in the working fields of table:
    ''' - inqueue by default 
    ''' </summary>
    ''' <returns>False/True</returns>
    ''' <remarks></remarks>
    Private Function LoadImportTemplate() As Boolean
        ' Rebuilds _TemplateMaps from the template field rows. Returns True only when the cache
        ' and header load succeed and at least one field row exists. A lookup that fails inside
        ' the loop is only written to debug output, and the map is still added.
        Dim bReturn As Boolean = False 'default conservative return value
        Try
            If TemplateID <= 0 Then Exit Function
            ' LoadImportTemplateName runs after this and replaces _dtvTemplateFields and
            ' _dtvPricingLink, so the views filtered below are the ones it assigned.
            If Not LoadStaticCache() Then Exit Function
            If LoadImportTemplateName() = False Then Exit Function
            Dim oCurrentRow As DataRowView
            ' Clearing first keeps a second load of the same template from duplicating the maps.
            _TemplateMaps.Clear()

            Dim sRowFilter As String
            sRowFilter = " Numfield1 = " & TemplateID.ToString 'filter by template ID - what import template we are working on
            _dtvTemplateFields.RowFilter = sRowFilter   'apply ROW FILTER to select "fields of import table"

            ' The progress range equals the number of field rows; each row adds one increment at
            ' the end of the loop.
            ProgressReset(_dtvTemplateFields.Count)
            ' Inside the loop, only the RowFilters of other views change, never the template
            ' fields view, so this enumeration keeps the same rows throughout.
            For Each oCurrentRow In _dtvTemplateFields
                Dim typTemplateMap As TemplateMap = New TemplateMap
                typTemplateMap.InColumnName = oCurrentRow("Textfield1").ToString
                typTemplateMap.Description = oCurrentRow("Description").ToString
                ' A field is always required only when Flagfield2 equals 1; any other value gives
                ' False.
                typTemplateMap.AlwaysRequired = (oCurrentRow("Flagfield2") = 1)
                typTemplateMap.TransformScript = oCurrentRow("Textfield5").ToString
                ' Val of ToString turns an empty or DBNull size into 0.
                typTemplateMap.MaxStringSize = Val(oCurrentRow("Numfield10").ToString)

                'COLUMN TYPE ID - I want to get from param-values list the object and load all its parameters
                Dim iColTypeID As Long = Val(oCurrentRow("Numfield3").ToString) ' column type ID
                ' Numfield2 is the ID of a parameter whose values form this column's value-map
                ' dictionary; 0 means no dictionary is built.
                Dim iOrderBookParamValueID As Long = Val(oCurrentRow("Numfield2").ToString) ' order book options ID
                ' Numfield8 and Numfield9 point at rows in the direct-values view: the first
                ' supplies the QtyBk target, the second the field target.
                Dim directValueTypeID As Long = Val(oCurrentRow("Numfield8").ToString)
                Dim directValueFieldID As Long = Val(oCurrentRow("Numfield9").ToString)

                'load other attributes 
                Dim iDataTypeID As Long    'this will have to be loaded from column type

                'column type
                If iColTypeID > 0 Then
                    sRowFilter = " ID = " & iColTypeID.ToString
                    _dtvColumnType.RowFilter = sRowFilter
                    If _dtvColumnType.Count = 1 Then
                        'get the params from list-value object
                        typTemplateMap.ColumnType = New TemplateColumnType
                        With typTemplateMap.ColumnType
                            .ID = _dtvColumnType.Item(0)("ID")
                            .Code = _dtvColumnType.Item(0)("Code")
                            .Description = _dtvColumnType.Item(0)("Description")
                            .CanBeCreated = (_dtvColumnType.Item(0)("Flagfield1") = 1) 'with flag also!
                            .InternalNotes = _dtvColumnType.Item(0)("Textfield4") ' Internal Notes on Which tables are hit by this lookup only (AKA warning)
                            .Type = _dtvColumnType.Item(0)("Numfield1") '= enum of ID
                            ' Numfield3 passes through Val, CInt and the enum cast, so an empty
                            ' value becomes the enum's zero member.
                            .SpecialFilterType = CType(CInt(Val(_dtvColumnType.Item(0)("Numfield3").ToString)), enumImportTemplateColumnType)
                            .WorkingFieldName = _dtvColumnType.Item(0)("Textfield3").ToString 'there is a default value storing here only!
                            .LookupQuery = _dtvColumnType.Item(0)("Textfield5").ToString

                            ' The column type row's Numfield2 is a data-type ID, whose own
                            ' Numfield1 in the data-type view gives WorkingFieldType.
                            iDataTypeID = Val(_dtvColumnType.Item(0)("Numfield2").ToString) ' now I have also the data-type
                            If iDataTypeID > 0 Then
                                _dtvDataType.RowFilter = "ID = " & iDataTypeID
                                If _dtvDataType.Count = 1 Then
                                    'get the params from list-value object
                                    .WorkingFieldType = _dtvDataType.Item(0)("Numfield1") '= enum of ID
                                Else
                                    clsCommonFunctions.DebugWriteline("Template entry is missing a Column Data Type!")
                                End If
                            End If
                        End With
                    Else
                        clsCommonFunctions.DebugWriteline("Column Type linkage problem") 'skip column
                    End If
                Else
                    clsCommonFunctions.DebugWriteline("Template entry is missing a Column Type!")
                End If

                'columns linked to PRICING get loaded as extra links as in the pricing loop,
                'when a column is linked to pricing it would also be mapped from its standard column typein the working field
                sRowFilter = " Numfield1 = " & TemplateID.ToString 'filter by template ID - what import template we are working on
                ' Per-column pricing links are keyed by column type ID in Numfield2, not by column
                ' name. A column with type ID 0 builds " Numfield1 = 7 AND Numfield2 = 0 " for
                ' template 7, the same row LoadImportTemplateName reads for the overall pricing
                ' code.
                sRowFilter = sRowFilter & " AND Numfield2 = " & iColTypeID.ToString
                _dtvPricingLink.RowFilter = sRowFilter

                ' Several matching links are only logged; every one of them is still processed in
                ' the loop below.
                If _dtvPricingLink.Count > 1 Then
                    clsCommonFunctions.DebugWriteline("more than one Pricing link for column " & typTemplateMap.InColumnName)
                End If

                ' The first link row creates PricingLinks and sets its priority and table type;
                ' later rows only add extra charges. Three rows with Numfield4 values 10, 0 and 12
                ' give the first row's priority and two ExtraCharge entries, for 10 and 12.
                For Each oPricingRow As DataRowView In _dtvPricingLink
                    Dim iLinkID As Long = Val(oPricingRow("Numfield4").ToString)
                    Dim pricingTableTypeID As Long = Val(oPricingRow("Numfield3").ToString)
                    If typTemplateMap.Pricing Is Nothing Then
                        typTemplateMap.Pricing = New TemplateMap.PricingLinks
                        typTemplateMap.Pricing.MainPricingCodePriority = Val(oPricingRow("Numfield10").ToString)
                        'pricing table type enum to direct-link to pricing table
                        If pricingTableTypeID > 0 Then
                            _dtvPricingTTypeEnum.RowFilter = "ID = " & pricingTableTypeID.ToString
                            If _dtvPricingTTypeEnum.Count = 1 Then
                                'get the params from list-value object
                                typTemplateMap.Pricing.PricingTableType = Val(_dtvPricingTTypeEnum.Item(0)("Numfield1").ToString)
                            Else
                                clsCommonFunctions.DebugWriteline("Template entry is missing a Value Pricng Direct To Pricing Table Type Enum!")
                            End If
                        End If
                    End If

                    'element in list of relations must have ID of pricing ESTIMATE/EXTRA-CHARGES TABLE
                    If iLinkID > 0 Then 'check it is valid ID..
                        ' The list is created lazily, so Pricing can exist with ExtraChargeLinks
                        ' still Nothing when every link row has Numfield4 of 0.
                        If typTemplateMap.Pricing.ExtraChargeLinks Is Nothing Then
                            typTemplateMap.Pricing.ExtraChargeLinks = New List(Of TemplateMap.PricingLinks.ExtraCharge)
                        End If
                        Dim typExtraCharge As TemplateMap.PricingLinks.ExtraCharge = New TemplateMap.PricingLinks.ExtraCharge(iLinkID)
                        typExtraCharge.RestrictiveFilter = oPricingRow("Textfield2").ToString
                        typExtraCharge.bOutToNextPCVarsBlock = (Val(oPricingRow("Flagfield1").ToString) = 1)
                        typTemplateMap.Pricing.ExtraChargeLinks.Add(typExtraCharge)
                    End If
                Next

                'look if there is mapping info:
                If iOrderBookParamValueID > 0 Then
                    typTemplateMap.FieldMapsDict = New Dictionary(Of String, TemplateMap.FieldMap)
                    Dim sParamName As String = clsParamVar.GetParamDescName(_typConnection, iOrderBookParamValueID)
                    Dim dtvParameterValues As DataView = clsParamVar.GetParamDataView(_typConnection, sParamName, True, True)
                    Dim oCurrentParamRow As DataRowView
                    ' MapUsingParamName records which parameter list supplied the value map.
                    typTemplateMap.MapUsingParamName = sParamName
                    For Each oCurrentParamRow In dtvParameterValues
                        Dim typFieldMap As TemplateMap.FieldMap = New TemplateMap.FieldMap
                        typFieldMap.FieldValue = oCurrentParamRow("Code")
                        typFieldMap.Description = oCurrentParamRow("Description")
                        typFieldMap.MapToID = oCurrentParamRow("Numfield1")
                        ' Keys are upper-cased, and GetImportCellStatus upper-cases the cell
                        ' before looking it up, which makes matching case-insensitive. Two codes
                        ' equal apart from case, such as "abc" and "ABC", make Add throw, and the
                        ' outer Catch then ends the whole load with False.
                        typTemplateMap.FieldMapsDict.Add(typFieldMap.FieldValue.ToUpper, typFieldMap)
                    Next
                End If
                ' Either ID alone creates ValueDirectlyTo; each half is filled only when its ID
                ' finds exactly one direct-value row.
                If directValueTypeID > 0 Or directValueFieldID > 0 Then
                    typTemplateMap.ValueDirectlyTo = New TemplateMap.ValueDirect

                    _dtvDirectValues.RowFilter = "ID = " & directValueTypeID.ToString
                    If _dtvDirectValues.Count = 1 Then
                        ' Here the Description column of the direct-value row holds the field
                        ' name, and TextField1 holds the table name.
                        typTemplateMap.ValueDirectlyTo.QtyBkFieldName = _dtvDirectValues.Item(0)("Description")
                        typTemplateMap.ValueDirectlyTo.QtyBkTableName = _dtvDirectValues.Item(0)("TextField1")
                        ' Numfield1 of the direct-value row is a data-type ID, resolved to the
                        ' type enum through the data-type view.
                        Dim idatatype As Long = _dtvDirectValues.Item(0)("Numfield1")
                        _dtvDataType.RowFilter = "ID = " & idatatype.ToString
                        If _dtvDataType.Count = 1 Then
                            typTemplateMap.ValueDirectlyTo.QtyBkFieldType = _dtvDataType.Item(0)("Numfield1")
                        Else
                            clsCommonFunctions.DebugWriteline("Template entry is missing a Value Direct Data Type!")
                        End If
                    End If

                    _dtvDirectValues.RowFilter = "ID = " & directValueFieldID.ToString
                    If _dtvDirectValues.Count = 1 Then
                        typTemplateMap.ValueDirectlyTo.FieldName = _dtvDirectValues.Item(0)("Description")
                        typTemplateMap.ValueDirectlyTo.TableName = _dtvDirectValues.Item(0)("TextField1")
                        Dim idatatype As Long = _dtvDirectValues.Item(0)("Numfield1")
                        _dtvDataType.RowFilter = "ID = " & idatatype.ToString
                        If _dtvDataType.Count = 1 Then
                            typTemplateMap.ValueDirectlyTo.FieldType = _dtvDataType.Item(0)("Numfield1")
                        Else
                            clsCommonFunctions.DebugWriteline("Template entry is missing a Value Direct Data Type!")
                        End If
                    End If

                End If

                sRowFilter = " Numfield1 = " & TemplateID.ToString 'filter by template ID - what import template we are working on
                ' Sort-order rows are matched by template and by incoming column name. The name
                ' passes through Str2RowFilter to form the right-hand side of the filter
                ' expression.
                sRowFilter = sRowFilter & " AND Textfield1 = " & _typConnection.dbcConnector.Str2RowFilter(typTemplateMap.InColumnName)
                _dtvOrder.RowFilter = sRowFilter
                ' When several order rows match, each overwrites the previous values, so the last
                ' row wins.
                For Each oCurrentParamRow As DataRowView In _dtvOrder
                    typTemplateMap.ImportOrder = Val(oCurrentParamRow("Numfield10").ToString)
                    typTemplateMap.OrderDescending = (Val(oCurrentParamRow("Flagfield1").ToString) = 1)
                    ' Numfield2 of the order row is the data-type ID used to decide how this
                    ' column sorts.
                    _dtvDataType.RowFilter = "ID = " & (Val(oCurrentParamRow("Numfield2").ToString))
                    If _dtvDataType.Count = 1 Then
                        typTemplateMap.OrderType = _dtvDataType.Item(0)("Numfield1")
                    Else
                        clsCommonFunctions.DebugWriteline("Template entry is missing a Sort Order Data Type!")
                    End If
                Next

                ' The map is added even when its column type, pricing or order lookups failed,
                ' because those failures are only logged.
                _TemplateMaps.Add(typTemplateMap)

                ProgressIncrement()
            Next

            'now the additional options and pricing info are also loaded
            If _prgProgress IsNot Nothing Then
                _prgProgress.Visible = False
            End If
            ' Set up the sort order for the imported data table
            _dtImportedData.DefaultView.Sort = GetSortOrderString()

            ' A template with no field rows counts as not set up, even if the header loaded.
            If _dtvTemplateFields.Count > 0 Then
                bReturn = True 'we have at least one entry, so this template is at least minimaly setup
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns True unless an exception occurs; whether a template map was found is reported
    ''' through bMappingFound. A column already in _lstInFields is returned as that same object, and
    ''' bMappingFound stays False. A new column gets a clone of the matching template map, is marked
    ''' Essential, and is returned to the caller as a clone. When nothing matches, typFieldInfo is
    ''' left as the caller passed it.
    ''' </summary>
    Private Function FindColumnImMapMatrix(sColumnName As String, ByRef typFieldInfo As IncomingField,
                                      bAlsoLoadLookupLists As Boolean, bAddToInFieldsList As Boolean, Optional ByRef bMappingFound As Boolean = False) As Boolean
        Try
            Dim bExistingMappingFound As Boolean = False
            ' Reset up front, so the caller also sees False when the column was already
            ' registered.
            bMappingFound = False

            ' Search among the existing fields to see if we have already loaded this one and return it
            For Each oExistingMap As IncomingField In _lstInFields
                If oExistingMap.InColumnName.ToUpper = sColumnName.ToUpper Then
                    typFieldInfo = oExistingMap
                    bExistingMappingFound = True
                    Exit For
                End If
            Next

            ' Still need to find correct load of template mapping for this column and incoming field
            If bExistingMappingFound = False Then
                Dim oNewIncomingField As IncomingField = New IncomingField
                oNewIncomingField.InColumnName = sColumnName

                If _TemplateMaps IsNot Nothing Then
                    For Each oExistingTemplateMap As TemplateMap In _TemplateMaps
                        If oExistingTemplateMap.InColumnName.ToUpper = sColumnName.ToUpper Then
                            ' The incoming field works on a clone of the template map, and the
                            ' lookup list created below is attached to that clone.
                            oNewIncomingField.MapMatrix = oExistingTemplateMap.Clone
                            oNewIncomingField.Essential = True
                            If bAlsoLoadLookupLists AndAlso oNewIncomingField.MapMatrix.ColumnType IsNot Nothing Then
                                oNewIncomingField.MapMatrix.ColumnType.CreateLookupList(_typConnection)
                            End If
                            typFieldInfo = oNewIncomingField.Clone
                            oExistingTemplateMap = oNewIncomingField.MapMatrix.Clone
                            bMappingFound = True
                            Exit For
                        End If
                    Next
                End If 'templatemaps already loaded
                ' The new field is added whether or not a template map matched. The list gets
                ' oNewIncomingField itself, while the caller received a clone of it.
                If bAddToInFieldsList = True Then
                    _lstInFields.Add(oNewIncomingField)
                End If
            End If

            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True when this column's working field in the row already holds an ID greater than 0.
    ''' It returns False when the column is not registered, has no map or column type, or has a
    ''' blank working field name. A working-field value that cannot convert to Long raises, and the
    ''' Catch then returns False.
    ''' </summary>
    Public Function GetImportCellMatched(sFieldName As String, drImportRow As DataRow) As Boolean
        Dim bReturn As Boolean = False
        Try

            Dim typInField As IncomingField = GetInField(sFieldName)
            If typInField IsNot Nothing AndAlso typInField.MapMatrix IsNot Nothing Then
                Dim typTemplateCol As TemplateColumnType = typInField.MapMatrix.ColumnType
                If typTemplateCol IsNot Nothing AndAlso typTemplateCol.WorkingFieldName <> "" Then
                    Dim lValue As Long = 0
                    If Not IsDBNull(drImportRow.Item(typTemplateCol.WorkingFieldName)) Then
                        lValue = drImportRow.Item(typTemplateCol.WorkingFieldName)
                    End If
                    ' A stored 42 gives True; 0, a negative value or DBNull gives False.
                    If lValue > 0 Then
                        Return True
                    End If
                End If
                typTemplateCol = Nothing
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Linear, case-insensitive search of _lstInFields that returns the first match, or Nothing
    ''' when the column has not been registered.
    ''' </summary>
    Private Function GetInField(sFieldName As String) As IncomingField
        Dim typInField As IncomingField = Nothing
        Try
            For Each oMap As IncomingField In _lstInFields
                If oMap.InColumnName.ToUpper = sFieldName.ToUpper Then
                    typInField = oMap
                    Exit For
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typInField
    End Function

    ''' <summary>
    ''' Only the pricing-import destination can report an extra link. Every other destination
    ''' returns False, with both outputs already cleared.
    ''' </summary>
    Public Function GetColumnExtraLinks(sFieldName As String, ByRef bHasExtraLink As Boolean, ByRef sExtraLinkDescribed As String) As Boolean
        Dim bReturn As Boolean = False
        Try
            bHasExtraLink = False
            sExtraLinkDescribed = ""

            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.PricingImport
                    Dim typInField As IncomingField = GetInField(sFieldName)
                    ' Exit Function returns False here, and the outputs keep the reset values set
                    ' above.
                    If typInField Is Nothing Then Exit Function
                    If typInField.MapMatrix IsNot Nothing AndAlso
                    typInField.MapMatrix.Pricing IsNot Nothing Then
                        bReturn = True
                        bHasExtraLink = True
                        sExtraLinkDescribed = "Pricing import"
                    End If
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Starts from the enum's zero value, which is also returned for unregistered or non-matchable
    ''' fields. For matchable fields, a value-map hit gives MatchFound. Failing that, a
    ''' working-field ID above 0 gives AlreadyHasId, and otherwise the result stays
    ''' StillNeedsMatching.
    ''' </summary>
    Public Function GetImportCellStatus(sFieldName As String, drImportRow As DataRow) As enumImportCellStatus
        Dim iReturn As enumImportCellStatus = Nothing
        Try
            Dim typInField As IncomingField = GetInField(sFieldName)
            ' Exit Try jumps past End Try, so a missing field or row returns the default status.
            If typInField Is Nothing Or drImportRow Is Nothing Then Exit Try
            Dim sImportedValue As String = drImportRow.Item(typInField.InColumnName).ToString
            If typInField.IsMatchAble = True Then

                iReturn = enumImportCellStatus.StillNeedsMatching

                If typInField.MapMatrix.FieldMapsDict IsNot Nothing Then
                    ' Upper-casing the cell matches the upper-case keys built at load, so a cell
                    ' "abc" finds the entry stored as "ABC".
                    If typInField.MapMatrix.FieldMapsDict.ContainsKey(sImportedValue.ToUpper) Then
                        Dim typMap As TemplateMap.FieldMap = typInField.MapMatrix.FieldMapsDict(sImportedValue.ToUpper)
                        iReturn = enumImportCellStatus.MatchFound
                        ' Jumps past End Try to the return, skipping the working-field check, so a
                        ' dictionary match takes precedence over a stored ID.
                        GoTo getinfield99
                    End If
                End If

                'at this point no match has been found so far, but we still need to create the link, so look if there is one
                If typInField.MapMatrix.ColumnType IsNot Nothing Then
                    If typInField.MapMatrix.ColumnType.WorkingFieldName <> "" Then
                        Dim lValue As Long = 0
                        If Not IsDBNull(drImportRow.Item(typInField.MapMatrix.ColumnType.WorkingFieldName)) Then
                            ' TryParse leaves lValue at 0 for non-numeric text, so unlike
                            ' GetImportCellMatched an unparsable value yields StillNeedsMatching
                            ' rather than an error.
                            Long.TryParse(drImportRow.Item(typInField.MapMatrix.ColumnType.WorkingFieldName), lValue)
                        End If
                        If lValue > 0 Then
                            iReturn = enumImportCellStatus.AlreadyHasId
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
getinfield99:
        Return iReturn
    End Function

#End Region '

#End Region '

#End Region
End Class
