Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class SupplierProductPricing

    ''' <summary>
    ''' _lstPricingFields holds one table type per numeric field of the pricing code. AssignPricing
    ''' builds it only while it is Nothing, so it keeps the layout of the first code it was built
    ''' for.
    ''' </summary>
    Dim _typConnection As IConnectionVars
    Dim _lstPricingFields As List(Of Integer)

    Public Sub New(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typConnection = typConnection
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up product-level pricing under code "SPP". The result only has UnitCostFound set when
    ''' a price was found, which is the flag GetPrice checks before falling back to group pricing.
    ''' </summary>
    Private Function GetSupplierProductPricing(typPriceSearch As cls_PurchasePriceSearch) As cls_SupplierProductPricingResult

        Dim typSupplierProductPricingResult As New cls_SupplierProductPricingResult

        Try
            Dim typSearch As New cls_PricingSearch
            With typSearch
                .PricingCodeID = DBStructure.clsPricingCode.GetPricingCodeID("SPP", _typConnection)
                ' An ID below 1 means the code lookup failed. Exit Try jumps straight to the
                ' Return with only Message set.
                If .PricingCodeID < 1 Then
                    typSupplierProductPricingResult.Message = "System could not find pricing code for [" &
                                                              "SPP" & "]."
                    Exit Try
                End If
            End With

            'Assign the pricing values from the pricing detail structure to the pricing search structure
            AssignPricing(typSearch, typPriceSearch)

            'populate any variables in the pricing search structure that need to be searched but can't be searched
            'exactly.
            Dim sa() As DBStructure.clsPricingEffectiveDate.EnumSearchSettings
            If _lstPricingFields IsNot Nothing Then
                For i As Integer = 0 To _lstPricingFields.Count - 1
                    If _lstPricingFields(i) > 0 Then
                        ReDim Preserve sa(i)
                        sa(i) = DBStructure.clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
                    End If
                Next
            End If

            'assign the search date
            With typSearch
                ' .Date drops the time of day, so the time on the caller's date cannot change
                ' which effective date matches.
                .SearchDate = typPriceSearch.SearchDate.Date
                .SearchQuantity = typPriceSearch.Qty
            End With

            'Make a call to get the supplier product pricing
            Dim typPricingResult As cls_PricingResult =
                GetSupplierPricing(typSearch)

            'Check the pricing result for any price returned.
            'If a price is found, then mark the result with a message to the user
            'displaying the unit cost.  If no price is found, advise the user
            'the unit cost must be entered manually.
            With typSupplierProductPricingResult
                If typPricingResult.PriceFound Then
                    .Message = "Unit Cost " &
                                FormatCurrency(typPricingResult.VariableValue) & "."
                    .UnitCost = typPricingResult.VariableValue
                    ' Qty has already been made non-negative by GetPrice. For example, 2.50 * 4
                    ' gives a TotalCost of 10.00.
                    .TotalCost = typPricingResult.VariableValue * typPriceSearch.Qty
                    .UnitCostFound = typPricingResult.PriceFound
                    .UnitCostEffectiveDate = typPricingResult.EffectiveDate
                Else
                    .Message = "Manual Price Required!"
                    .UnitCost = 0
                    .UnitCostFound = False
                    .UnitCostEffectiveDate = Nothing
                End If
            End With

        Catch ex As Exception
            ' Errors are reported through the handler rather than rethrown, so the caller still
            ' gets a result object.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try

        Return typSupplierProductPricingResult

    End Function

    ''' <summary>
    ''' Unlike product pricing, the table slots here are fixed rather than read from
    ''' _lstPricingFields: slot 1 is supplier, slot 2 is product group and slot 3 is unit of
    ''' measure.
    ''' </summary>
    Private Function GetSupplierProductGroupPricing(typPriceSearch As cls_PurchasePriceSearch) As cls_SupplierProductPricingResult

        Dim typSupplierProductPricingResult As New cls_SupplierProductPricingResult

        Try
            Dim typSearch As New cls_PricingSearch
            With typSearch
                .PricingCodeID = DBStructure.clsPricingCode.GetPricingCodeID("SPGP", _typConnection)
                If .PricingCodeID < 1 Then
                    typSupplierProductPricingResult.Message = "System could not find pricing code for [SPGP] " &
                                                              "Supplier Product Group Pricing."
                    Exit Try
                End If
            End With

            'Assign the pricing values from the pricing detail structure to the pricing search structure
            typSearch.PricingTableID_1 = typPriceSearch.SupplierID
            typSearch.PricingTableID_2 = typPriceSearch.ProductGroupID
            typSearch.PricingTableID_3 = typPriceSearch.UnitOfMeasureID

            'assign the search date
            With typSearch
                .SearchDate = typPriceSearch.SearchDate.Date
                .SearchQuantity = typPriceSearch.Qty
            End With

            'Make a call to get the supplier product group pricing
            Dim typPricingResult As cls_PricingResult =
                GetSupplierPricing(typSearch)

            'Check the pricing result for any price returned.
            'If a price is found, then mark the result with a message to the user
            'displaying the unit cost.  If no price is found, advise the user
            'the unit cost must be entered manually.
            With typSupplierProductPricingResult
                If typPricingResult.PriceFound Then
                    .Message = "Unit Cost " &
                                FormatCurrency(typPricingResult.VariableValue) & "."
                    .UnitCost = typPricingResult.VariableValue
                    .TotalCost = typPricingResult.VariableValue * typPriceSearch.Qty
                    .UnitCostFound = typPricingResult.PriceFound
                    .UnitCostEffectiveDate = typPricingResult.EffectiveDate
                Else
                    .Message = "Manual Price Required!"
                    .UnitCost = 0
                    .UnitCostFound = False
                    .UnitCostEffectiveDate = Nothing
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try

        Return typSupplierProductPricingResult

    End Function

    ''' <summary>
    ''' Search order is product price (SPP) first, then group price (SPGP). A negative quantity is
    ''' turned positive, so -3 is priced as 3 and TotalCost never comes out negative.
    ''' </summary>
    Public Overridable Function GetPrice(typPriceSearch As cls_PurchasePriceSearch) As cls_SupplierProductPricingResult

        Dim typSupplierProductPricingResult As New cls_SupplierProductPricingResult

        Try
            'Check the pricing search class for a negative quantity
            If typPriceSearch.Qty < 0 Then
                typPriceSearch.Qty = Math.Abs(typPriceSearch.Qty)
            End If

            'First try to find pricing for the product:  GetSupplierProductPricing
            typSupplierProductPricingResult =
                GetSupplierProductPricing(typPriceSearch)

            'First try - SPP - Supplier Product Pricing
            'Second try - SPGP - Supplier Product Group Pricing
            If Not typSupplierProductPricingResult.UnitCostFound Then
                ' The group result replaces the product result completely, including its message.
                ' This also happens when the SPP code was missing.
                typSupplierProductPricingResult =
                    GetSupplierProductGroupPricing(typPriceSearch)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try

        Return typSupplierProductPricingResult

    End Function

    ''' <summary>
    ''' Retries once with PricingTableID_1 set to 0 when the exact search misses. The search object
    ''' is changed in place, so it still holds 0 after the call.
    ''' </summary>
    Private Function GetSupplierPricing(ByRef typPricingSearch As cls_PricingSearch) As cls_PricingResult

        Dim typPricingResult As New cls_PricingResult

        Try
            typPricingResult =
                DBStructure.clsPricing.GetPricingResult(typPricingSearch,
                                                        _typConnection)
            If Not typPricingResult.PriceFound Then
                'Look for pricing with a price table of 0 (anything!)
                typPricingSearch.PricingTableID_1 = 0
                typPricingResult =
                    DBStructure.clsPricing.GetPricingResult(typPricingSearch,
                                                            _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try

        Return typPricingResult

    End Function

#Region "Lists and Fields"

    ''' <summary>
    ''' Copies each value from the purchase search into the PricingTableID slot whose table type
    ''' asks for it. Position i maps to PricingTableID_(i+1); for example, i = 2 with type 31 puts
    ''' ProductID into PricingTableID_3.
    ''' </summary>
    Private Sub AssignPricing(typPricingSearch As cls_PricingSearch,
                            typPriceDetail As cls_PurchasePriceSearch)

        Try
            'populate the number fields to denote the type of settings in the relevant field position.
            'example:  enum_pricing table type enum
            If _lstPricingFields Is Nothing Then
                PopulatePricingTables(typPricingSearch.PricingCodeID)
                ' If building the list failed, no slots are filled and the search runs with
                ' whatever values the object already had.
                If _lstPricingFields Is Nothing Then
                    Exit Sub
                End If
            End If

            'Go through the list of pricing table field settings.
            For i As Integer = 0 To _lstPricingFields.Count - 1

                ' Position 9 (PricingTableID_10) is never filled; PopulatePricingTables always
                ' records 0 for it.
                If i <> 9 Then

                    '21	Product Group
                    '31	Product
                    '32	UnitOfMeasure

                    Select Case _lstPricingFields(i)

                        Case enumPricingTableType.InventoryProduct
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.ProductID)

                        Case enumPricingTableType.UnitOfMeasure
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.UnitOfMeasureID)

                        ' Type 2 is supplier and type 49 is product style. Any other type leaves
                        ' its slot unset.
                        Case enumPricingTableType.Creditor
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.SupplierID)

                        Case enumPricingTableType.ProductStyle
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.ProductStyleID)

                        Case enumPricingTableType.ProductGroup
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.ProductGroupID)

                    End Select

                End If

            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one entry per numeric field of the PRICING_CODE parameter, in field order. Unused
    ''' fields and position 9 get 0, so the list length equals GetNumberNumFields and indexes line
    ''' up with the slots.
    ''' </summary>
    Private Sub PopulatePricingTables(lPricingCodeID As Long)

        Try
            'Updated 20090610

            'fill an integer array with characteristics for each pricing table.
            'Populate the processing of stored procedures and other processes
            'in the long run based on each type of element of the same variable length.
            Dim lstValueTypes As New List(Of Integer)
            Dim iValueType As Integer
            Dim lEnumTypeID As Long
            Dim paramdetail As LANTAVIA.Entities.cls_Param =
                _typConnection.prmParameters.GetParamClass("PRICING_CODE", lPricingCodeID)

            For k As Integer = 0 To _typConnection.prmParameters.GetNumberNumFields - 1

                ' GetNumfield is addressed from 1, hence k + 1.
                If paramdetail.GetNumfield(k + 1) > 0 And k <> 9 Then

                    'get the enumeration type id for the pricing table
                    lEnumTypeID =
                        CType(clsParamVar.GetNumericValue(_typConnection,
                                                        "PRICING_TABLE",
                                                        ReturnTypes.ID,
                                                        paramdetail.GetNumfield(k + 1),
                                                        ReturnTypes.NumField1, False, False), Long)
                    'get the type of this enumerated value to add to the list of pricing types.
                    'Based on the type found for this enumeration, add this type to the list.
                    iValueType = CInt(clsParamVar.GetEnum(_typConnection,
                                                        "PRICING_TABLE_TYPE_ENUM",
                                                        lEnumTypeID, ReturnTypes.NumField1, False))
                    lstValueTypes.Add(iValueType)

                Else
                    lstValueTypes.Add(0)
                End If

            Next

            ' The list is assigned only after the loop finishes, so an exception part way through
            ' leaves _lstPricingFields as Nothing and the next call rebuilds it.
            _lstPricingFields = lstValueTypes

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub SetSearchField(typPricingSearch As cls_PricingSearch,
                                sFieldName As String, lValue As Long)

        Try
            ' The field is found by name, so it must be a public field of cls_PricingSearch that
            ' accepts a Long. An unknown name gives Nothing here, and the resulting error on
            ' SetValue goes to the handler.
            Dim nFind As System.Reflection.FieldInfo =
                        GetType(cls_PricingSearch).GetField(sFieldName)
            nFind.SetValue(typPricingSearch, lValue)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

End Class
