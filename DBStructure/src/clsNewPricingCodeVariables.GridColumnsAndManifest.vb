Imports System.Reflection
Imports System.Collections.Concurrent
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.InterfacesWin
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Partial Public Class clsNewPricingCodeVariables
    Implements INewPricingCodeVariables


#Region " Table Columns "
    ''' <summary>
    '''  Get an array of TB_GridColumnInfoType for manual setup of inv services grid with extra fields
    ''' </summary>
    ''' <param name="eExcludeTableTypeEnum">Used when setting up Extra charge 'non specific' records which must always exclude the product code field</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetGridColumnInfo(
        Optional ByVal eExcludeTableTypeEnum As enumPricingTableType = 0,
        Optional ByVal eGridOptions As eGridContents = 0,
        Optional OverrideColWidth As Integer = 0) As TB_GridColumnInfoType()

        ' Builds the grid columns in display order: the code-table columns, a hidden
        ' PricingEffectiveDateID, the value and quantity columns, optional preview columns, and
        ' the three date columns. A Comments column is added last when that client preference is
        ' Yes.
        Dim arrTB_GridColumnInfoTypes As New List(Of TB_GridColumnInfoType)
        Dim cls As cls_PricingTable
        Dim bFirstFound As Boolean
        Dim lColWidth As Integer

        Try
            bFirstFound = True
            'Make sure we do have the table array
            LoadSearchDefaults()

            'Default the column width (need to switch to twips here)
            lColWidth = 40
            ' Widths are 40 unless OverrideColWidth is positive; zero or negative overrides are
            ' ignored.
            If OverrideColWidth > 0 Then lColWidth = OverrideColWidth

            'Default the grid options
            If eGridOptions = 0 Then
                ' An eGridOptions of 0 means VariableElement, MinMaxValue and IncludeQtyFrom. Both
                ' eGridObjectType and eGridContents flags share this one value, so any non-zero
                ' value replaces all three defaults. A caller that sets one flag must also set
                ' every section it still wants.
                eGridOptions = eGridOptions Or eGridObjectType.VariableElement
                eGridOptions = eGridOptions Or eGridObjectType.MinMaxValue
                eGridOptions = eGridOptions Or eGridObjectType.IncludeQtyFrom
            End If

            'If the Vartable/Product is all else fails
            If (eGridOptions And eGridObjectType.VariableElement) <> 0 Then
                'Loop through the code tables list to get the column info array
                For Each cls In CodeTablesList
                    'Extra charge pricing codes dont dont have a product code so code tables i.e.rates without a zone, 
                    'are setup with a negative Quantity limit (this is overwritten during the save of the code, to be -1)
                    If cls.TableTypeEnum <> eExcludeTableTypeEnum Then
                        'Next get all the columns from each table that need to be displayed on the grid
                        For Each clsTable As cls_TableSQLInfo In cls.SQLColumns
                            ' Only columns with a positive width are shown; these get the common
                            ' width and have their search category and condition cleared.
                            ' Zero-width columns are still added below with their settings
                            ' untouched, and they never take the default flag.
                            If clsTable.GridInfo.ColWidth > 0 Then
                                clsTable.GridInfo.ColWidth = lColWidth
                                clsTable.GridInfo.Search_Category = enumSearchCategoryType.NA
                                clsTable.GridInfo.Search_Type = EnumBuiltInCondition.aNULL
                                If cls.TableTypeEnum = enumPricingTableType.ProductCode Then
                                    'just default the first field
                                    'This is forced at the moment (if Invoicing then always default this)
                                    If clsTable.GridInfo.DBFieldName = "Product_Code" And _bInvProductCodeDefault Then bFirstFound = True
                                End If
                                ' bFirstFound starts True, so the first visible column across all
                                ' code tables becomes the search default and every later one does
                                ' not. When _bInvProductCodeDefault is set, the Product_Code
                                ' column of the ProductCode table is also made default, even if it
                                ' is not first.
                                clsTable.GridInfo.Search_IsDefault = bFirstFound
                                bFirstFound = False
                            End If
                            arrTB_GridColumnInfoTypes.Add(clsTable.GridInfo)

                        Next
                    End If
                Next
            End If

            'For Pricing - Always add in PricingEffectiveDateID as we now have more than one effective date
            Dim clsPriceEffectiveDate As New cls_TableSQLInfo
            ' Added in every mode at width 0, so rows carry their effective date ID without
            ' showing it.
            With clsPriceEffectiveDate
                .ColumnName = "[" & EnumPricingDbFields.PricingEffectiveDateID.ToString("F") & "]"
                .GridCaption = "PricingEffectiveDateID"
                .SetGridColInfo(0, HorizontalAlignment.Left, enumFieldType.LongField)
            End With
            arrTB_GridColumnInfoTypes.Add(clsPriceEffectiveDate.GridInfo)

            If (eGridOptions And eGridObjectType.MinMaxValue) <> 0 Then
                '############################################
                '## ADD THE ACTUAL VALUE COLUMNS IF NEEDED ##
                '############################################
                If Not IsHideMinimumValue And Not eGridOptions.HasFlag(eGridContents.HideMinimum) Then
                    ' Skipped when IsHideMinimumValue is set or the caller passes HideMinimum.
                    Dim clsCol As New cls_TableSQLInfo
                    With clsCol
                        .ColumnName = "[" & EnumPricingDbFields.MinimumValue.ToString("F") & "]"
                        'NB - The textfield2 may be overriden here for MLT, but remember that the same variable is used in the code tables
                        .GridCaption = CaptionWithSuffix("Minimum", prmPricingCode.TextField2)
                        .SetGridColInfo(lColWidth, HorizontalAlignment.Right, enumFieldType.DecimalField, "DecimalTwo")
                    End With
                    arrTB_GridColumnInfoTypes.Add(clsCol.GridInfo)
                End If


                ' Quantity-break codes get From, To and Max columns plus separate Fixed Value and
                ' Per Unit columns. Other codes get a single Value column after the optional
                ' Maximum Qty pair.
                If IsQuantityBreak Then
                    ' With WrapQtyBreak the visible From column is the text QtyFromDesc. The
                    ' numeric QtyFrom follows at width 0 so the grid can still sort by number
                    ' rather than by text.
                    If (eGridOptions And eGridObjectType.WrapQtyBreak) <> 0 Then
                        'Here we create a combined column - with two db fields
                        'text first for display on the def grid
                        Dim clsGridCombo As New cls_TableSQLInfo
                        With clsGridCombo
                            .ColumnName = "[" & EnumPricingDbFields.QtyFromDesc.ToString("F") & "]"
                            .GridCaption = "Qty From >="
                            .SetGridColInfo(lColWidth, HorizontalAlignment.Right, enumFieldType.StringField)
                        End With
                        arrTB_GridColumnInfoTypes.Add(clsGridCombo.GridInfo)
                        'Now do the invisible (width = 0) column used for sorting
                        Dim clsCol As New cls_TableSQLInfo
                        With clsCol
                            .ColumnName = "[" & EnumPricingDbFields.QtyFrom.ToString("F") & "]"
                            .GridCaption = "Qty From"
                            .SetGridColInfo(0, HorizontalAlignment.Left, enumFieldType.LongField, "Decimal")
                        End With
                        arrTB_GridColumnInfoTypes.Add(clsCol.GridInfo)
                    Else
                        Dim clsCol As New cls_TableSQLInfo
                        With clsCol
                            .ColumnName = "[" & EnumPricingDbFields.QtyFrom.ToString("F") + "]"
                            .GridCaption = "Qty From >="
                            .SetGridColInfo(lColWidth, HorizontalAlignment.Right, enumFieldType.LongField, "Decimal")
                        End With
                        arrTB_GridColumnInfoTypes.Add(clsCol.GridInfo)
                    End If
                    ' In quantity-break mode QtyTo, MaximumQty and MaximumQtyTypeDesc are carried
                    ' at width 0. A visible To column appears only with IncludeQtyTo.
                    Dim clsColQtyTo As New cls_TableSQLInfo
                    With clsColQtyTo
                        .ColumnName = "[" & EnumPricingDbFields.QtyTo.ToString("F") + "]"
                        .GridCaption = "Qty To"
                        .SetGridColInfo(0, HorizontalAlignment.Left, enumFieldType.LongField, "Decimal")
                    End With
                    arrTB_GridColumnInfoTypes.Add(clsColQtyTo.GridInfo)
                    Dim clsColMaxQty As New cls_TableSQLInfo
                    With clsColMaxQty
                        .ColumnName = "[" & EnumPricingDbFields.MaximumQty.ToString("F") + "]"
                        .GridCaption = "Maximum Qty"
                        .SetGridColInfo(0, HorizontalAlignment.Left, enumFieldType.LongField, "Decimal")
                    End With
                    arrTB_GridColumnInfoTypes.Add(clsColMaxQty.GridInfo)

                    Dim clsColMaxQtyType As New cls_TableSQLInfo
                    With clsColMaxQtyType
                        .ColumnName = "[" & EnumPricingDbFields.MaximumQtyTypeDesc.ToString("F") + "]"
                        .GridCaption = "Max Qty Type"
                        .SetGridColInfo(0, HorizontalAlignment.Left, enumFieldType.StringField)
                    End With
                    arrTB_GridColumnInfoTypes.Add(clsColMaxQtyType.GridInfo)


                    If (eGridOptions And eGridObjectType.IncludeQtyTo) <> 0 Then
                        Dim clsColQtyToDesc As New cls_TableSQLInfo
                        With clsColQtyToDesc
                            .ColumnName = "[" & EnumPricingDbFields.QtyToDesc.ToString("F") + "]"
                            .GridCaption = "Qty To <"
                            .SetGridColInfo(lColWidth, HorizontalAlignment.Right, enumFieldType.StringField)
                        End With
                        arrTB_GridColumnInfoTypes.Add(clsColQtyToDesc.GridInfo)
                    End If

                    Dim clsColsValueType As New cls_TableSQLInfo
                    With clsColsValueType
                        .ColumnName = "[" & EnumPricingDbFields.FixedValue.ToString("F") + "]"
                        'NB - The textfield1 may be overriden here for MLT, but remember that the same variable is used in the code tables
                        .GridCaption = CaptionWithSuffix("Fixed Value", prmPricingCode.TextField1)
                        .SetGridColInfo(lColWidth, HorizontalAlignment.Right, enumFieldType.DecimalField, "DecimalTwo")
                    End With
                    arrTB_GridColumnInfoTypes.Add(clsColsValueType.GridInfo)

                    Dim clsColsValueUnit As New cls_TableSQLInfo
                    With clsColsValueUnit
                        .ColumnName = "[" & EnumPricingDbFields.ValuePerUnit.ToString("F") + "]"
                        'NB - The textfield2 may be overriden here for MLT, but remember that the same variable is used in the code tables
                        .GridCaption = CaptionWithSuffix("Per Unit", prmPricingCode.TextField2)
                        .SetGridColInfo(lColWidth, HorizontalAlignment.Right, enumFieldType.DecimalField, "DecimalTwo")
                    End With
                    arrTB_GridColumnInfoTypes.Add(clsColsValueUnit.GridInfo)
                Else
                    ' Outside quantity-break mode the maximum quantity and its type are visible
                    ' unless IsHideMaximumQty is set.
                    If Not IsHideMaximumQty Then
                        Dim clsColOldMaxQty As New cls_TableSQLInfo
                        With clsColOldMaxQty
                            .ColumnName = "[" & EnumPricingDbFields.MaximumQty.ToString("F") + "]"
                            .GridCaption = "Maximum Qty"
                            .SetGridColInfo(lColWidth, HorizontalAlignment.Right, enumFieldType.LongField, "Decimal")
                        End With
                        arrTB_GridColumnInfoTypes.Add(clsColOldMaxQty.GridInfo)

                        Dim clsColOldMaxQtyType As New cls_TableSQLInfo
                        With clsColOldMaxQtyType
                            .ColumnName = "[" & EnumPricingDbFields.MaximumQtyTypeDesc.ToString("F") + "]"
                            .GridCaption = "Max Qty Type"
                            .SetGridColInfo(lColWidth, HorizontalAlignment.Center, enumFieldType.StringField)
                            .GridInfo.FixedWidth = YesNoType.IdtYes
                        End With
                        arrTB_GridColumnInfoTypes.Add(clsColOldMaxQtyType.GridInfo)
                    End If
                    Dim clsColBandCharge As New cls_TableSQLInfo
                    With clsColBandCharge
                        .ColumnName = "[" & EnumPricingDbFields.FixedValue.ToString("F") + "]"
                        'NB - The textfield1 may be overriden here for MLT, but remember that the same variable is used in the code tables
                        .GridCaption = CaptionWithSuffix("Value", prmPricingCode.TextField1)
                        .SetGridColInfo(lColWidth, HorizontalAlignment.Right, enumFieldType.DecimalField, "DecimalTwo")
                    End With
                    arrTB_GridColumnInfoTypes.Add(clsColBandCharge.GridInfo)
                End If
            End If

            ' Preview columns are added only when requested and are always zero width. Their
            ' captions end with the data type and a full stop.
            If eGridOptions.HasFlag(eGridContents.PreviewFixedValue) Then
                Dim clsPreview As New cls_TableSQLInfo
                With clsPreview
                    .ColumnName = "PREVIEW_FIXEDVALUE"
                    .GridCaption = "Preview Fixed value " & FixedValueDataType & "."
                    .SetGridColInfo(0, HorizontalAlignment.Right, enumFieldType.DecimalField, "DecimalTwo")
                End With
                arrTB_GridColumnInfoTypes.Add(clsPreview.GridInfo)
            End If
            If eGridOptions.HasFlag(eGridContents.PreviewUnitValue) Then
                Dim clsPreview As New cls_TableSQLInfo
                With clsPreview
                    .ColumnName = "PREVIEW_PERUNIT"
                    .GridCaption = "Preview Per Unit " & UnitValueDataType & "."
                    .SetGridColInfo(0, HorizontalAlignment.Right, enumFieldType.DecimalField, "DecimalTwo")
                End With
                arrTB_GridColumnInfoTypes.Add(clsPreview.GridInfo)
            End If
            If eGridOptions.HasFlag(eGridContents.PreviewMinValue) Then
                Dim clsPreview As New cls_TableSQLInfo
                With clsPreview
                    .ColumnName = "PREVIEW_MINIMUM"
                    .GridCaption = "Preview Minimum " & FixedValueDataType & "."
                    .SetGridColInfo(0, HorizontalAlignment.Right, enumFieldType.DecimalField, "DecimalTwo")
                End With
                arrTB_GridColumnInfoTypes.Add(clsPreview.GridInfo)
            End If
            Dim clsEffectiveDate As New cls_TableSQLInfo
            ' The effective, end and review date columns are always added. DateColumns only
            ' decides whether they show at the common width or stay hidden at width 0.
            If (eGridOptions And eGridObjectType.DateColumns) <> 0 Then
                With clsEffectiveDate
                    .ColumnName = "[" & EnumPricingDbFields.EffectiveDate.ToString("F") + "]"
                    .GridCaption = "Effective date"
                    .SetGridColInfo(lColWidth, HorizontalAlignment.Center, enumFieldType.DateField, "DATE_Short")
                End With
                arrTB_GridColumnInfoTypes.Add(clsEffectiveDate.GridInfo)
                Dim clsEndDate As New cls_TableSQLInfo
                With clsEndDate
                    .ColumnName = "[" & EnumPricingDbFields.EndDate.ToString("F") + "]"
                    .GridCaption = "End Date"
                    .SetGridColInfo(lColWidth, HorizontalAlignment.Center, enumFieldType.DateField, "DATE_Short")
                End With
                arrTB_GridColumnInfoTypes.Add(clsEndDate.GridInfo)
                Dim clsReviewDate As New cls_TableSQLInfo
                With clsReviewDate
                    .ColumnName = "[" & EnumPricingDbFields.ReviewDate.ToString("F") + "]"
                    .GridCaption = "Review Date"
                    .SetGridColInfo(lColWidth, HorizontalAlignment.Center, enumFieldType.DateField, "DATE_Short")
                End With
                arrTB_GridColumnInfoTypes.Add(clsReviewDate.GridInfo)
            Else
                With clsEffectiveDate
                    .ColumnName = "[" & EnumPricingDbFields.EffectiveDate.ToString("F") + "]"
                    .GridCaption = "Effective date"
                    .SetGridColInfo(0, HorizontalAlignment.Center, enumFieldType.DateField, "DATE_Short")
                End With
                arrTB_GridColumnInfoTypes.Add(clsEffectiveDate.GridInfo)
                Dim clsEndDate As New cls_TableSQLInfo
                With clsEndDate
                    .ColumnName = "[" & EnumPricingDbFields.EndDate.ToString("F") + "]"
                    .GridCaption = "End Date"
                    .SetGridColInfo(0, HorizontalAlignment.Center, enumFieldType.DateField, "DATE_Short")
                End With
                arrTB_GridColumnInfoTypes.Add(clsEndDate.GridInfo)
                Dim clsReviewDate As New cls_TableSQLInfo
                With clsReviewDate
                    .ColumnName = "[" & EnumPricingDbFields.ReviewDate.ToString("F") + "]"
                    .GridCaption = "Review Date"
                    .SetGridColInfo(0, HorizontalAlignment.Center, enumFieldType.DateField, "DATE_Short")
                End With
                arrTB_GridColumnInfoTypes.Add(clsReviewDate.GridInfo)
            End If

            'Just so have an elmer fudd type symbol to get to the code
            If arrTB_GridColumnInfoTypes.Count = 1 Then
                Dim clsCol As New cls_TableSQLInfo
                With clsCol
                    .ColumnName = "[" & EnumPricingDbFields.Notes.ToString("F") + "]"
                    .GridCaption = "Notes"
                    .SetGridColInfo(lColWidth, HorizontalAlignment.Left, enumFieldType.StringField)
                    .GridInfo.IsWideColumn = True
                End With
                arrTB_GridColumnInfoTypes.Add(clsCol.GridInfo)
            End If
            'Added toggle to show or hide price preview comments
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_PRICING_COMMENTS", _typConnection) = clsYesNoVar.Yes(_typConnection) Then
                ' Added only when the SHOW_PRICING_COMMENTS client preference matches the Yes
                ' value.
                Dim clsCommentsCol As New cls_TableSQLInfo
                With clsCommentsCol
                    .ColumnName = "[" & EnumPricingDbFields.Comments.ToString("F") + "]"
                    .GridCaption = "Comments"
                    .SetGridColInfo(lColWidth, HorizontalAlignment.Left, enumFieldType.StringField)
                End With
                arrTB_GridColumnInfoTypes.Add(clsCommentsCol.GridInfo)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' This sits outside the Try, so it returns whatever was built before any error and never
        ' Nothing.
        Return arrTB_GridColumnInfoTypes.ToArray
    End Function

    ''' <summary>
    ''' Appends the suffix after one space unless it is empty or the literal text "NULL". For
    ''' example, ("Minimum", "kg") gives "Minimum kg". A Nothing suffix compares equal to "" in VB,
    ''' so it adds nothing either.
    ''' </summary>
    Public Function CaptionWithSuffix(Caption As String, ByVal Suffix As String) As String
        Dim result As String = Caption
        Try
            If Suffix <> "NULL" And Suffix <> "" Then
                result = result & " " & Suffix
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return result
    End Function
#End Region

    ''' <summary>
    ''' Get a list of ALL possible extra charge pricing service codes
    ''' </summary>
    ''' <param name="dtEffective">This will normally be the effective date of the manifest that is to be priced</param>
    ''' <param name="lMainCriteriaID">This will usually be the ID from the main 'calling' pricing code</param>
    ''' <returns></returns>
    Public Function LoadAllExtraChargePricingCodes(ByVal dtEffective As Date, lMainCriteriaID As Long, IncludeNonSpecific As Boolean) As List(Of clsNewPricingCodeVariables)
        ' Returns each extra-charge pricing code found for dtEffective once, in the order the
        ' headers came back. The list is empty when the header lookup returns Nothing or fails,
        ' and a failure part way through returns the codes loaded so far.
        Dim result As New List(Of clsNewPricingCodeVariables)
        Dim typSearch As New cls_PricingSearch
        Dim alServices As List(Of Long)
        Dim bAddToList As Boolean = False
        Dim clsPC As clsNewPricingCodeVariables
        Try


            'make sure no duplicates added
            result.Clear()

            typSearch.SearchDate = dtEffective
            typSearch.SearchQuantity = 1
            ResetPricingSearch(typSearch, dtEffective)

            ' have to get the services codes first
            alServices = GetExtraChargePricingHeaders(typSearch, Nothing, eReciprocalTypes.AsTyped, True, False,
                                                      True, IncludeNonSpecific, lMainCriteriaID)
            If alServices Is Nothing Then
                Exit Try
            End If

            ' now for each get all criteria
            For i = 0 To alServices.Count - 1
                ' Header IDs may repeat. A code is loaded only if no code already in result has
                ' that ID, so the check relies on each loaded code's prmPricingCode.ID equalling
                ' the header ID it was loaded for. The scan is linear, so n headers cost up to n
                ' squared comparisons.
                bAddToList = True
                For Each clsPC In result
                    If clsPC.prmPricingCode.ID = alServices(i) Then
                        'also reset here as the is already in our list
                        bAddToList = False
                    End If
                Next
                If bAddToList Then
                    clsPC = clsPricingCode.GetPricingCodeVars(alServices(i), _typConnection.chlHandler, _typConnection.prmParameters, False)
                    result.Add(clsPC)
                End If
            Next


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Copies the manifest's IDs into the table values for the types this code already holds; no
    ''' keys are added. Both delivery zones and the service group are always set to 0, and any type
    ''' without a case below keeps its previous value.
    ''' </summary>
    Private Sub AssignPricingTableValues(ByVal typManifest As cls_TMS_Manifest)
        Try
            ' have to put these values back here

            For Each pricingTableType As enumPricingTableType In _dicAllTableValues.Keys.ToList
                ' The keys are copied with ToList because the loop writes back into
                ' _dicAllTableValues, and enumerating a SortedDictionary's live Keys becomes
                ' invalid once a value is set.
                Select Case pricingTableType
                    Case enumPricingTableType.Debtor
                        _dicAllTableValues(pricingTableType) = typManifest.DebtorID

                        'Assign this ONLY to the parent tables
                        AssignParentTableValue(pricingTableType, 0)
                    Case enumPricingTableType.FromDepot
                        _dicAllTableValues(pricingTableType) = typManifest.FromDepotID
                    Case enumPricingTableType.ToDepot
                        _dicAllTableValues(pricingTableType) = typManifest.ToDepotID
                    Case enumPricingTableType.TransportDeliveryzone_To
                        _dicAllTableValues(pricingTableType) = 0
                    Case enumPricingTableType.DeliveryZoneTable_From
                        _dicAllTableValues(pricingTableType) = 0
                    Case enumPricingTableType.SubcontractorTable
                        _dicAllTableValues(pricingTableType) = typManifest.SubcontractorID
                    Case enumPricingTableType.Driver
                        _dicAllTableValues(pricingTableType) = typManifest.DriverID
                    Case enumPricingTableType.LoadType
                        _dicAllTableValues(pricingTableType) = typManifest.LoadTypeID
                    Case enumPricingTableType.VehicleType
                        _dicAllTableValues(pricingTableType) = typManifest.VehicleTypeID
                    Case enumPricingTableType.RouteCode
                        _dicAllTableValues(pricingTableType) = typManifest.RouteCodeID
                    Case enumPricingTableType.Carrier
                        _dicAllTableValues(pricingTableType) = typManifest.CarrierID
                    Case enumPricingTableType.ServiceGroupTable
                        _dicAllTableValues(pricingTableType) = 0 '(always zero - never used in automated pricing)
                End Select
                ' Runs for every key, including types that have no case above.
                ResetFeedbackCriteria(pricingTableType)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub


    ''' <summary>
    ''' Set this pricing code up from the manifest
    ''' </summary>
    ''' <param name="typManifest"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AssignValuesToPricingCode(ByRef typManifest As cls_TMS_Manifest) As cls_PricingSearch Implements INewPricingCodeVariables.AssignValuesToPricingCode
        Dim typSearch As New cls_PricingSearch
        ' Values are assigned before the search is reset. The search is returned even if either
        ' step reported an error.
        Try

            AssignPricingTableValues(typManifest)

            ' The search is dated by the manifest's DateEntered.
            ResetPricingSearch(typSearch, typManifest.DateEntered)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typSearch

    End Function

    ''' <summary>
    ''' Get the Pricing Table text description
    ''' </summary>
    ''' <param name="enumPricingTableType"></param>
    ''' <returns></returns>
    Private Function DescribePricingTableEnum(enumPricingTableType As enumPricingTableType, Optional TableDescForError As String = "Unknown") As String
        ' Returns TextField5 of the PRICING_TABLE_TYPE_ENUM parameter for this enum value. An
        ' empty string comes back when the parameter or its text is missing.
        Dim strResult As String = String.Empty
        Try
            'Get this from the DB, even though we will be using the shortcarted enum names in the code
            Dim clsPricingTableType As cls_Param = clsParamVar.GetClass(_typConnection,
                                                                    "PRICING_TABLE_TYPE_ENUM",
                                                                    ReturnTypes.Code,
                                                                    enumPricingTableType, False)
            If clsPricingTableType Is Nothing OrElse clsPricingTableType.TextField5 = "" Then
                ' Only super users see the missing-description error, and it is passed to the
                ' error handler. Everyone else silently gets an empty string.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    Throw New Exception("Pricing description missing for Pricing Table Type Enum - " & TableDescForError & vbCrLf & "Enum value: " & enumPricingTableType.ToString & vbCrLf &
                                    "This will probably result in many more errors and should be reported to Support")
                End If
            Else
                strResult = clsPricingTableType.TextField5
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return strResult
    End Function

    Public Function SetPricingTableSearchSetting() As Boolean
        Dim bResult As Boolean = False
        Try
            ' Line numbers are 1-based, so TableSearchSettings needs at least as many entries as
            ' the highest PricingTableLineNumber.
            For Each clsPricing As cls_PricingTable In CodeTablesList
                Select Case clsPricing.TableTypeEnum
                    ' Depot_To, Depot_From and BestRoute are always excluded from matching. The
                    ' debtor table matches the customer's own row, else the standard row (customer
                    ' blank), as the pricing header by debtor does.
                    Case enumPricingTableType.ToDepot
                        TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_CriteriaNotSet
                    Case enumPricingTableType.FromDepot
                        TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_CriteriaNotSet
                    Case enumPricingTableType.Debtor
                        TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_SearchForNotTypedOrDefault
                    Case enumPricingTableType.BestRoute
                        TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_CriteriaNotSet
                    Case Else
                        'NB - Setting a search setting of SearchSetting_CriteriaNotSet - when there can be a value
                        '   Causes the List Codes - data helper to return all the possible values (no match on this table)
                        If clsPricing.TableTypeID > 0 Then
                            ' Tables with a positive TableTypeID search all types, or also accept
                            ' blank and default rows when AllowBlanks is set. Tables without a
                            ' type are not matched at all.
                            If clsPricing.AllowBlanks Then
                                TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_SearchForNotTypedOrDefault
                            Else
                                TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_SearchForAllTypes
                            End If
                        Else
                            'Load this up for all tables as: SearchSetting_CriteriaNotSet
                            TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_CriteriaNotSet
                        End If
                End Select
                ' True means at least one table was set; an empty CodeTablesList gives False.
                bResult = True
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bResult

    End Function

    Public Function SetPricingTableSearchSetting(SearchSetting As EnumSearchSettings) As EnumSearchSettings()
        ' Bounds of 0 to 12 give 13 entries. The current settings are copied here before any
        ' change, so the returned array holds the state before this call and can be passed to the
        ' array overload to restore it. If TableSearchSettings has more than 13 entries, CopyTo
        ' throws, nothing is changed and an all-default array is returned.
        Dim AllSearchSettings(12) As clsPricingEffectiveDate.EnumSearchSettings
        Try
            TableSearchSettings.CopyTo(AllSearchSettings, 0)

            For Each clsPricing As cls_PricingTable In CodeTablesList
                Select Case clsPricing.TableTypeEnum
                    Case enumPricingTableType.ToDepot
                        TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_CriteriaNotSet
                    Case enumPricingTableType.FromDepot
                        TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_CriteriaNotSet
                    Case enumPricingTableType.Debtor
                        TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_CriteriaNotSet
                    Case enumPricingTableType.BestRoute
                        TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_CriteriaNotSet
                    Case Else
                        If clsPricing.TableTypeID > 0 Then
                            ' Every table with a positive TableTypeID gets the caller's setting.
                            ' The four fixed tables and tables without a type stay CriteriaNotSet.
                            TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = SearchSetting
                        Else
                            'Default all tables as: SearchSetting_CriteriaNotSet
                            TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = EnumSearchSettings.SearchSetting_CriteriaNotSet
                        End If
                End Select
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return AllSearchSettings

    End Function


    Public Function SetPricingTableSearchSetting(AllSearchSettings() As EnumSearchSettings) As Boolean
        Dim bResult As Boolean = False
        Try
            ' Overwrites from index 0, and a shorter source leaves the later entries unchanged. A
            ' longer source makes CopyTo throw, which leaves the settings unchanged and returns
            ' False.
            AllSearchSettings.CopyTo(TableSearchSettings, 0)
            bResult = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Set whether a particular Pricing Table is to be used in the search or not
    ''' The DebtorID and servicecode lines must not be changed
    ''' </summary>
    ''' <param name="TableTypeEnum">The ID of the table that is to be excluded - see enumDBFields</param>
    ''' <param name="SearchSetting">Flag = SearchSetting_SearchForAllTypes, SearchSetting_SearchForNotTypedOrDefault</param>
    ''' <returns></returns>
    Public Function SetPricingTableSearchSetting(TableTypeEnum As enumPricingTableType, SearchSetting As EnumSearchSettings) As Boolean
        Dim bResult As Boolean = False
        Try
            For Each clsPricing As cls_PricingTable In CodeTablesList
                ' Every table line of this type is updated, and False means none matched.
                If clsPricing.TableTypeEnum = TableTypeEnum Then
                    TableSearchSettings(clsPricing.PricingTableLineNumber - 1) = SearchSetting
                    bResult = True
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Try to find a matching reciprocal charge zone for the pricing codes.
    ''' Depends on having already set the area IDs when loading the zone 
    ''' or setting the delivery zones. Sets the <see cref="ReciprocalDetailsSet"/> Flag  
    ''' </summary>
    ''' <returns>The ReciprocalChargeZoneID if one matches</returns>
    Public Function GetReciprocalChargeZone() As Long
        ' The lookups run only while ReciprocalChargeZoneID is 0. Once a zone is found, later
        ' calls just refresh ReciprocalDetailsSet. A miss leaves the ID at 0, so every call
        ' repeats the lookups until one succeeds.
        Try

            'Only transport pricing assigns this value at the moment
            If Not Contains(enumPricingTableType.ChargeZone) Then Exit Try

            'check for reciprocal charge zone - important for transport pricing where there are 2 zones in 1
            Dim typChargeZone As New cls_ChargeZone
            'Only first time round, after that just check flag
            If ReciprocalChargeZoneID = 0 Then

                'Get the orginal chargeZone so that we know it's from & to DeliveryZones as well as depots
                ' - changed below to OriginalChargeZoneID as CurrentChargeZone_ID will have been cleared later in this function.
                Dim typOriginalChargeZone = clsTransportPricing_ChargeZone_Cache.GetChargeZone(OriginalChargeZoneID, _typConnection)

                'Change to ReciprocalChargeZone code to be attempted first using the Areas, If no match, then try the current Depots again in Reverse
                If typOriginalChargeZone.FromDeliveryZoneID > 0 And typOriginalChargeZone.ToDeliveryZoneID > 0 _
                        And SenderAreaID > 0 And ReceiverAreaID > 0 Then
                    ' The areas are passed reversed, receiver first, and the lookup is filtered by
                    ' DebtorID. It is tried only when the original zone has both delivery zones
                    ' set and both area IDs are positive.
                    typChargeZone = clsTransportPricing_ChargeZone_Cache.GetChargeZoneByArea(ReceiverAreaID, SenderAreaID, DebtorID, _typConnection)
                    'If we have the delivery zones and areas then use this to check for the Reciprocal Charge Zone 
                    ReciprocalChargeZoneID = typChargeZone.ID
                    ReciprocalChargeZoneCode = typChargeZone.Code
                    ReciprocalChargeZoneDesc = typChargeZone.Description
                End If

                'If we didn't find areawise reciprocal charge zone then
                'Try to match on REVERSE depots, if from and to are the same then there will be no reciprocal
                If typChargeZone.ID = 0 And OriginalFromDepotID <> OriginalToDepotID Then
                    If typOriginalChargeZone.FromDepotID > 0 And typOriginalChargeZone.ToDepotID > 0 _
                            And OriginalFromDepotID > 0 And OriginalToDepotID > 0 Then
                        'We have the depots so check for the Reciprocal Charge Zone code
                        'So that we can use the extra DeliveryZone check in cls_ChargeZone_Cache.GetChargeZoneByDepot
                        typChargeZone = clsTransportPricing_ChargeZone_Cache.GetChargeZoneByDepot(OriginalToDepotID, OriginalFromDepotID, _typConnection)
                        'If we have the delivery zones and areas then use this to check for the Reciprocal Charge Zone 
                        ReciprocalChargeZoneID = typChargeZone.ID
                        ReciprocalChargeZoneCode = typChargeZone.Code
                        ReciprocalChargeZoneDesc = typChargeZone.Description
                    End If
                End If
            End If
            ' When the TransportChargeZone table is missing, Exit Try skips this line, so
            ' ReciprocalDetailsSet keeps whatever value it had before.
            ReciprocalDetailsSet = ReciprocalChargeZoneID > 0
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return ReciprocalChargeZoneID
    End Function

    ''' <summary>
    ''' Set the reverse delivery zones as a search preventing picking the original pricing code
    ''' </summary>
    Private Sub GetReciprocalDeliveryZones()

        ' Only acts when both delivery zone tables are present; otherwise the flag is left as it
        ' was.
        Try
            'Same as above - Transportpricing only
            If Not (Contains(enumPricingTableType.TransportDeliveryzone_To) And Contains(enumPricingTableType.DeliveryZoneTable_From)) Then Exit Try
            'CHECK for reciprocal charging

            'Originally had to do this for the original zones only, now just check flag
            If OriginalFromDelZoneID > 0 Or OriginalToDelZoneID > 0 Then
                ' True only when at least one original delivery zone is set and the two differ.
                ' For example, 5 and 0 gives True, 5 and 5 gives False, and 0 and 0 gives False.
                ' This overwrites any value set by GetReciprocalChargeZone.
                ReciprocalDetailsSet = (OriginalFromDelZoneID <> OriginalToDelZoneID)
            Else
                ReciprocalDetailsSet = False
            End If


            'End of reciprocal charging check
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

End Class
