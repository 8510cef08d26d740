' Prices a stock order against a pricing code and writes the results back into the order's lines,
' extra charges and totals. The constructor reads the tax rate, pricing and stock-order defaults,
' and fuel levy settings once; Calculate then prices each line, applies minimums, and rebuilds the
' auto-populated extra charges. It then prices every extra charge, adds a fuel levy charge and
' sums everything into subtotal, extra charges, tax and total. The two private helpers add charges
' to the order's StockOrderExtraCharges array, replacing the array rather than editing it. The
' order is passed ByRef and changed in place.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsWarehousePricing_StockOrder
    Implements IStockOrderPricingInterface

    ''' <summary>
    ''' Zero means no pricing code, and Calculate then returns False without touching the order.
    ''' </summary>
    Private _lPricingCodeID As Long = 0
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    Public WriteOnly Property Connection() As IConnectionVars Implements IStockOrderPricingInterface.Connection
        Set(ByVal value As IConnectionVars)
            _typConnection = value
        End Set
    End Property
    ''' <summary>
    ''' A percentage, divided by 100 when the tax is computed.
    ''' </summary>
    Private _decTaxRate As Decimal = 0.0
    Private _typPricingDefaults As clsDefaultValueVar
    Private _typStockOrderDefault As clsDefaultValueVar
    ''' <summary>
    ''' When set, a line's own minimum is not applied to that line; the largest such minimum is
    ''' applied to the whole document instead.
    ''' </summary>
    Private _bApplyMinToWhole As Boolean = False
    ''' <summary>
    ''' When set, the fuel levy base also includes the order's line subtotal, not only the
    ''' levy-eligible extra charges.
    ''' </summary>
    Private _bApplyFuelLevyToSubtotal As Boolean = False
    Private _lWMSFuelLevyPricingCodeID As Long = 0
    Private _lFuelLevyChargeID As Long

    ''' <summary>
    ''' Every setting is read here once, so changes to the defaults take effect only for new
    ''' instances. On an exception, the fields assigned before the failing step keep their values
    ''' and the rest stay at their defaults.
    ''' </summary>
    Public Sub New(ByVal lPricingCodeID As Long,
                   ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            _lPricingCodeID = lPricingCodeID
            _decTaxRate = clsTax.GetDefaultTaxRate(_typConnection)
            _typPricingDefaults = New clsDefaultValueVar(typConnection, "PRICING")
            _typStockOrderDefault = New clsDefaultValueVar(typConnection, "STOCK_ORDER")
            ' Each flag is True only when the stored default equals the Yes value for this
            ' connection.
            _bApplyMinToWhole = (_typPricingDefaults.GetValue_DefaultValue("WMS_APPLY_MIN_TO_DOC") = clsYesNoVar.Yes(typConnection))
            _bApplyFuelLevyToSubtotal = (_typPricingDefaults.GetValue_DefaultValue("APPLY_WMS_FUEL_LEVY_TO_STOCKORDER_SUBTOTAL") = clsYesNoVar.Yes(typConnection))
            _lWMSFuelLevyPricingCodeID = _typPricingDefaults.GetValue_DefaultValue("WMS_FUEL_LEVY_PRICING")
            _lFuelLevyChargeID = clsClientPreferences.GetClientPrefDefaultID("FUEL_LEVY_CHARGE", typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when pricing succeeded well enough to keep, according to the stock-order
    ''' defaults. The order's lines, extra charges and totals are overwritten even when the result
    ''' is False.
    ''' </summary>
    Public Function Calculate(ByRef typStockOrder As cls_StockOrder) As Boolean Implements IStockOrderPricingInterface.Calculate
        Calculate = False

        Try

#Region "Don't Calculate any order which is already finalised and invoiced etc"

            ' An order whose financial status is any of these five parameter values is refused.
            ' The message and stack trace are logged and the order is left unchanged.
            Dim lTest As New List(Of Long)

            lTest.Add(clsParamVar.GetID(_typConnection, "STOCK_ORDER_FIN_STATUS", 6, ReturnTypes.NumField1, False))
            lTest.Add(clsParamVar.GetID(_typConnection, "STOCK_ORDER_FIN_STATUS", 5, ReturnTypes.NumField1, False))
            lTest.Add(clsParamVar.GetID(_typConnection, "STOCK_ORDER_FIN_STATUS", 3, ReturnTypes.NumField1, False))
            lTest.Add(clsParamVar.GetID(_typConnection, "STOCK_ORDER_FIN_STATUS", 4, ReturnTypes.NumField1, False))
            lTest.Add(clsParamVar.GetID(_typConnection, "STOCK_ORDER_FIN_STATUS", 7, ReturnTypes.NumField1, False))

            If lTest.Contains(typStockOrder.FinancialStatusID) Then
                Dim strMessage As String = _typConnection.chlHandler.GetMLMessage("clsWarehousePricing_StockOrder_1")
                _typConnection.chlHandler.LogError(Reflection.MethodInfo.GetCurrentMethod.Name, strMessage & System.Environment.NewLine _
                                        & System.Environment.NewLine & System.Environment.StackTrace.ToString)
                Return False
            End If

#End Region

            ' The order's financial status has already been read above, so this check only stops
            ' the pricing steps below.
            If _lPricingCodeID = 0 Then Exit Function
            If typStockOrder Is Nothing Then Exit Function

            ' When document pricing is disabled, True is returned and no amounts are changed.
            If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING", EnumReturnValue.eValue)) = Val(clsYesNoVar.GetValue(_typConnection, YesNoType.eYes, ReturnTypes.ID)) Then
                Calculate = True
                Exit Function
            End If

#Region " Load Pricing Code"
            'Load the P and S used.
            Dim typPricing As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
            ' A pricing code that cannot be loaded ends the call with False.
            If typPricing Is Nothing Then Exit Function

#End Region

            Dim ePricingRetVal As TrueFalseErrorType = TrueFalseErrorType.False
            Dim decTotalLineTotal As Decimal = 0.0
            Dim decTotalExtraCharges As Decimal = 0.0
            Dim decTotalTax As Decimal = 0.0
            ' Holds a snapshot of the pricing code's table search settings, taken before the
            ' ChargingUOM search is switched off for an extra charge, so it can be restored
            ' afterwards.
            Dim oPricingSearchSettings As clsPricingEffectiveDate.EnumSearchSettings() = {}
            Dim decTotalLineTotalForMin As Decimal = 0.0
            ' Index of the line that carries the document-level minimum; it stays -1 unless a
            ' line's total falls below its minimum.
            Dim lIndexOfMin As Integer = -1
            Dim decAmountToRaiseToMin As Decimal = 0.0
            Dim bApplyChargeTypeToWholeOrder As Boolean = False

            ' Whole-order charge-type mode needs both a charge-type link table in the pricing code
            ' and the flag on the order's charge type.
            If typPricing.Contains(enumPricingTableType.PricingType_ChargeType_Link) Then
                bApplyChargeTypeToWholeOrder = clsParamVar.GetFlag(_typConnection, "CHARGE_TYPE_FEATURES", ReturnTypes.ID, typStockOrder.ChargeTypeID, ReturnTypes.FlagField1, False)
            End If

            If bApplyChargeTypeToWholeOrder Then

                Dim lstRateDocValue As New List(Of Long)
                typPricing.GetAllMatchedCriteria(typStockOrder, enumPricingTableType.PricingType_ChargeType_Link,
                                                 enumPricingTableType.ProductGroup, lstRateDocValue)

                ' Any matched product group criterion above zero switches whole-order mode back
                ' off, so the lines are priced individually.
                If lstRateDocValue.Where(Function(x) x > 0).Count > 0 Then
                    bApplyChargeTypeToWholeOrder = False
                End If

            End If

#Region " Process Lines First"

            ' A missing line array becomes empty, so the loop is skipped and Calculate starts as
            ' False. Extra charges and totals are still recalculated.
            If typStockOrder.StockOrderLines Is Nothing Then typStockOrder.StockOrderLines = {}
            Calculate = (typStockOrder.StockOrderLines.Count > 0)

            For lLoop As Integer = 0 To typStockOrder.StockOrderLines.Count - 1

                Dim typStockOrderLine As cls_StockOrderLine = typStockOrder.StockOrderLines(lLoop)

                ' Manually overridden lines keep their amounts but still jump to NextLine, so they
                ' count in the subtotal.
                If typStockOrderLine.ManualOverride = YesNoType.eYes Then GoTo NextLine

                typStockOrderLine._ServiceUOMType = clsCommonFunctions.GetUOMType(_typConnection, typStockOrderLine.ServiceUOMID)
                Dim typPricingResult As cls_PricingSearch
                Dim lServiceType As Long

                ' In whole-order mode each line gets an empty search result, so its rate and total
                ' come from a default cls_PricingSearch instead of a rate lookup.
                If bApplyChargeTypeToWholeOrder Then
                    typPricingResult = New cls_PricingSearch
                Else
                    Dim typPrincipalDefault = clsPrincipalDefault.GetPrincipalDefault(typStockOrder.PrincipalID, typStockOrder.WarehouseID, typStockOrderLine._ProductGroupID, _typConnection)

                    ' A line with no charging UOM takes it from the principal default when one
                    ' exists; otherwise it takes it from the product's stock UOM.
                    If typStockOrderLine.ServiceUOMID = 0 And typPrincipalDefault.ID > 0 Then
                        If typPrincipalDefault.StockOrderChargingUOM > 0 Then
                            typStockOrderLine.ServiceUOMID = typPrincipalDefault.StockOrderChargingUOM

                            typStockOrderLine._ServiceUOMType = clsCommonFunctions.GetUOMType(_typConnection, typStockOrderLine.ServiceUOMID)
                        End If
                    ElseIf typStockOrderLine.ServiceUOMID = 0 Then
                        Dim typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typStockOrderLine.ProductUOMID, _typConnection)
                        typStockOrderLine.ServiceUOMID = typProdAltUOM.UOMID
                        typStockOrderLine._ServiceUOMType = clsCommonFunctions.GetUOMType(_typConnection, typStockOrderLine.ServiceUOMID)
                    End If

                    Select Case typStockOrderLine._ServiceUOMType

                        Case eUOMType.Volume

                            Dim typStockOrder_cls As New clsStockOrder

                            ' StatusQuantity decides whether ordered or received quantities drive
                            ' the charge.
                            If typStockOrder_cls.StatusQuantity(typStockOrder, _typConnection, -1) = "QtyOrdered" Then
                                ' Volume is recomputed only while ServiceQuantity is zero or still
                                ' equals the raw quantity. For example, 4 ordered at a volume of
                                ' 0.5 gives 2, and a later call leaves that 2 alone because it
                                ' differs from 4.
                                If typStockOrderLine.ServiceQuantity = typStockOrderLine.QtyOrdered Or typStockOrderLine.ServiceQuantity = 0 Then
                                    Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typStockOrderLine.ProductUOMID, _typConnection)
                                    typStockOrderLine.ServiceQuantity = typStockOrderLine.QtyOrdered * typProdAltUOM.GetVolume
                                End If
                            Else
                                If typStockOrderLine.ServiceQuantity = typStockOrderLine.QtyReceived Or typStockOrderLine.ServiceQuantity = 0 Then
                                    Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typStockOrderLine.ProductUOMID, _typConnection)
                                    typStockOrderLine.ServiceQuantity = typStockOrderLine.QtyReceived * typProdAltUOM.GetVolume
                                End If
                            End If

                        Case Else

                            Dim ProdStockUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typStockOrderLine.ProductUOMID, _typConnection)
                            Dim typServiceUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(_typConnection, typStockOrder.PrincipalID, typStockOrderLine.ProductID, typStockOrderLine.ServiceUOMID)
                            Dim typStockOrder_cls As New clsStockOrder

                            ' For non-volume UOMs the quantity is always reset from the order, so
                            ' any earlier service quantity is replaced.
                            If typStockOrder_cls.StatusQuantity(typStockOrder, _typConnection, -1) = "QtyOrdered" Then
                                typStockOrderLine.ServiceQuantity = typStockOrderLine.QtyOrdered
                            Else
                                typStockOrderLine.ServiceQuantity = typStockOrderLine.QtyReceived
                            End If

                            ' Converts stock units to charging units and rounds up. For example,
                            ' 10 units with a stock conversion of 12 and a charging conversion of
                            ' 7 gives 120 / 7 = 17.14, charged as 18.
                            If typServiceUOM.ConversionQty > 0 Then
                                'Value / Conversion Value of the Charging UOM * Value of the Stock UOM equals the value of the Service UOM.
                                Dim decServiceQty As New Decimal(typStockOrderLine.ServiceQuantity)
                                decServiceQty = decServiceQty * ProdStockUOM.ConversionQty / typServiceUOM.ConversionQty
                                decServiceQty = Math.Ceiling(decServiceQty)
                                typStockOrderLine.ServiceQuantity = decServiceQty
                            End If

                    End Select

                    ' NumField5 of the service code can name its own pricing code; a positive
                    ' value prices this line with that code instead of the document's code.
                    lServiceType = Val(clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, typStockOrderLine.ServiceID, ReturnTypes.NumField5, False, False))

                    If lServiceType > 0 Then
                        Dim typServicePricing As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lServiceType, _typConnection.chlHandler, _typConnection.prmParameters, False)
                        ' The line index tells the pricing code which line's values to match
                        ' against.
                        typPricingResult = typServicePricing.AssignValuesToPricingCode(typStockOrder, lLoop)

                        typPricingResult.SearchQuantity = typStockOrderLine.ServiceQuantity

                        typServicePricing.AssignToPricingSearch(typPricingResult, typStockOrder.OrderDate, enumPricingTableType.None)
                        ePricingRetVal = typServicePricing.SearchPricingValues(typPricingResult, True, True, False)

                    Else
                        typPricingResult = typPricing.AssignValuesToPricingCode(typStockOrder, lLoop)

                        typPricingResult.SearchQuantity = typStockOrderLine.ServiceQuantity

                        typPricing.AssignToPricingSearch(typPricingResult, typStockOrder.OrderDate, enumPricingTableType.None)
                        ePricingRetVal = typPricing.SearchPricingValues(typPricingResult, True, True, False)
                    End If

                    ' A failed rate search leaves the result True only when the stock-order
                    ' default makes line rates optional; otherwise the result becomes False.
                    If ePricingRetVal <> TrueFalseErrorType.True Then

                        Dim bRequireLinesRate As Boolean
                        bRequireLinesRate = (_typStockOrderDefault.GetValue_DefaultValue("SO_DO_NOT_REQUIRE_LINES_CALC") = clsYesNoVar.Yes(_typConnection))

                        If bRequireLinesRate Then
                            Calculate = True
                        Else
                            Calculate = False
                        End If
                    End If

                End If

                ' Tax is kept at document level only, so each line's tax is cleared.
                typStockOrderLine.Tax = 0.0
                typStockOrderLine.UnitCost = typPricingResult.VariableValue
                typStockOrderLine.ServiceRate = typPricingResult.VariableValue
                typStockOrderLine.LineTotal = typStockOrderLine.ServiceQuantity * typPricingResult.VariableValue

                ' In document-minimum mode, only the highest unmet minimum and the line that owns
                ' it are remembered; otherwise the line is raised to its own minimum.
                If typStockOrderLine.LineTotal < typPricingResult.MinimumValue And _bApplyMinToWhole Then
                    If decTotalLineTotalForMin < typPricingResult.MinimumValue Then
                        decTotalLineTotalForMin = typPricingResult.MinimumValue
                        lIndexOfMin = lLoop
                    End If
                ElseIf typStockOrderLine.LineTotal < typPricingResult.MinimumValue And _bApplyMinToWhole = False Then
                    'Minimum Calc:
                    typStockOrderLine.LineTotal = typPricingResult.MinimumValue
                End If
                ' Formatting as currency and parsing back rounds the line total to currency
                ' precision before it is summed.
                typStockOrderLine.LineTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typStockOrderLine.LineTotal, "Currency"), -1)

NextLine:

                decTotalLineTotal += typStockOrderLine.LineTotal

                ' Clears the loop's local reference only; the line object stays in the order's
                ' array.
                typStockOrderLine = Nothing
            Next

#End Region

#Region "Apply minimum to whole document"

            ' Tops the document up to the highest unmet minimum and books the difference on the
            ' line that owns it. For example, totals 20 and 30 with minimums 50 and 80 give a
            ' document total of 50, so 30 is added to the second line, which ends at 60, and the
            ' document reaches 80.
            If _bApplyMinToWhole And decTotalLineTotalForMin > 0 Then

                Dim decMinimumAdjust As Decimal = 0.0

                If decTotalLineTotal < decTotalLineTotalForMin Then
                    decMinimumAdjust = decTotalLineTotalForMin - decTotalLineTotal
                    decTotalLineTotal = decTotalLineTotalForMin
                End If

                With typStockOrder.StockOrderLines(lIndexOfMin)
                    .LineTotal = .LineTotal + decMinimumAdjust
                    .LineTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.LineTotal, "Currency"), -1)
                End With
            End If

#End Region

#Region " Remove old auto populated"

            If typStockOrder.StockOrderExtraCharges Is Nothing Then typStockOrder.StockOrderExtraCharges = {}

            'Clear lines which have not got an entered type.
            Dim lstExtras As List(Of cls_StockOrderExtraCharges) = typStockOrder.StockOrderExtraCharges.ToList

            ' The list is walked backwards so that RemoveAt does not shift entries that are still
            ' to be checked.
            For l = lstExtras.Count - 1 To 0 Step -1

                Dim typExtra As cls_StockOrderExtraCharges = lstExtras(l)
                ' Because And binds tighter than Or, an auto charge-type charge is dropped when it
                ' belongs to a different charge type, or when the order has a charge type but
                ' whole-order mode is off.
                If typExtra.AutoPopulated = YesNoType.eYes AndAlso typExtra.AutoPopulatedByContext = enumWMSExtraChargePopulatedByContext.eChargeType AndAlso
                    (typExtra.AutoPopulatedLinkID <> typStockOrder.ChargeTypeID Or typStockOrder.ChargeTypeID > 0 And bApplyChargeTypeToWholeOrder = False) Then
                    lstExtras.RemoveAt(l)
                End If

                typExtra = Nothing
            Next

            typStockOrder.StockOrderExtraCharges = lstExtras.ToArray

#End Region

            ' Runs after the stale charges are removed, so each charge it re-adds is checked for
            ' duplicates against the remaining list.
            AddAutoExtraChargesFromChargeType(typStockOrder, typPricing, bApplyChargeTypeToWholeOrder)

            ' One search object is reused for every extra charge; its quantity is reset for each
            ' charge before the search.
            Dim typPricingResult_total_EC As cls_PricingSearch = typPricing.AssignValuesToPricingCode(typStockOrder, 0)

            Dim bEffectiveDateSettingsRecorded As Boolean = True

            For lLoop As Integer = 0 To typStockOrder.StockOrderExtraCharges.Count - 1

                Dim typStockOrderEC As cls_StockOrderExtraCharges = typStockOrder.StockOrderExtraCharges(lLoop)

                ' Manually overridden charges keep their totals but are still added to
                ' TotalExtraCharges later.
                If typStockOrderEC.ManualOverride = YesNoType.eYes Then GoTo NextEC

                Dim typPricingFound As clsNewPricingCodeVariables

                Dim lServiceType As Long = Val(clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, typStockOrderEC.ChargeID, ReturnTypes.NumField5, False, False))

                If lServiceType > 0 Then
                    typPricingFound = clsPricingCode.GetPricingCodeVars(lServiceType, _typConnection.chlHandler, _typConnection.prmParameters, False)
                    typPricingFound.AssignValuesToPricingCode(typStockOrder, 0)
                Else
                    typPricingFound = typPricing
                End If

                ' The charge's product group, UOM and code narrow the pricing tables before the
                ' search.
                typPricingFound.SetPricingTableID(enumPricingTableType.ProductGroup, typStockOrderEC.ProductGroupID)

                typPricingFound.SetPricingTableID(enumPricingTableType.ChargingUOM, typStockOrderEC.ChargeUOMID)

                typPricingFound.SetPricingTableID(enumPricingTableType.ChargeType, typStockOrderEC.ChargeID)

                typPricingResult_total_EC.SearchQuantity = gcmlFunction.GetValue(typStockOrderEC.ChargeQuantity, -1)

                typPricingFound.AssignToPricingSearch(typPricingResult_total_EC, typStockOrder.OrderDate, enumPricingTableType.None)

                ' The ChargingUOM search is switched off during this search, and the saved
                ' settings are restored below, so the change does not carry over to the next
                ' charge.
                If bEffectiveDateSettingsRecorded Then
                    oPricingSearchSettings = typPricingFound.TableSearchSettings.ToArray
                    typPricingFound.SetPricingTableSearchSetting(enumPricingTableType.ChargingUOM, clsPricingEffectiveDate.EnumSearchSettings.eDoNotSearch)
                End If

                ePricingRetVal = typPricingFound.SearchPricingValues(typPricingResult_total_EC, False, False, False)

                If ePricingRetVal <> TrueFalseErrorType.True Then
                    If _typStockOrderDefault.GetValue_DefaultValue("REQUIRE_EXTRA_CHARGE_RATE") = clsYesNoVar.Yes(_typConnection) Then
                        Calculate = False
                    End If
                End If

                If bEffectiveDateSettingsRecorded Then 'Already recorded.
                    If ePricingRetVal = TrueFalseErrorType.True Then

                        'Get the found charging UOM.
                        Dim lChargeUOM As Long = 0
                        ' When a charging UOM was matched, the search quantity is replaced by a
                        ' document measure: total weight, total cubic volume or the charge
                        ' quantity. The search is then re-evaluated and a copy stored as the last
                        ' search.
                        If typPricingFound.GetMatchedTableID(enumPricingTableType.ChargingUOM, typPricingResult_total_EC, lChargeUOM) Then

                            If lChargeUOM > 0 Then
                                typStockOrderEC.ChargeUOMID = lChargeUOM

                                Select Case clsCommonFunctions.GetUOMType(_typConnection, lChargeUOM)
                                    Case eUOMType.Weight

                                        typPricingResult_total_EC.SearchQuantity = typStockOrder.GetTotalWeight
                                        typPricingResult_total_EC.SearchChangedQty()

                                        typPricingFound.LastPricingSearch = DirectCast(typPricingResult_total_EC.Clone, cls_PricingSearch)

                                    Case eUOMType.Volume

                                        typPricingResult_total_EC.SearchQuantity = typStockOrder.GetTotalCubic
                                        typPricingResult_total_EC.SearchChangedQty()

                                        typPricingFound.LastPricingSearch = DirectCast(typPricingResult_total_EC.Clone, cls_PricingSearch)

                                    Case eUOMType.Each
                                        typPricingResult_total_EC.SearchQuantity = typStockOrderEC.ChargeQuantity
                                        typPricingResult_total_EC.SearchChangedQty()

                                        typPricingFound.LastPricingSearch = DirectCast(typPricingResult_total_EC.Clone, cls_PricingSearch)
                                End Select

                            End If

                        End If

                        ' For example, a total weight of 250 at a rate of 0.4 gives a charge total
                        ' of 100.
                        typStockOrderEC.ChargeTotal = typPricingResult_total_EC.SearchQuantity * typPricingResult_total_EC.VariableValue
                        typStockOrderEC.ChargeRate = typPricingResult_total_EC.VariableValue
                    End If

                    ' Restores the settings captured before the ChargingUOM search was switched
                    ' off.
                    typPricingFound.SetPricingTableSearchSetting(oPricingSearchSettings)

                Else ' Not Recorded

                    typStockOrderEC.ChargeTotal = typPricingResult_total_EC.SearchQuantity * typPricingResult_total_EC.VariableValue
                    typStockOrderEC.ChargeRate = typPricingResult_total_EC.VariableValue
                End If

                ' Rounds the charge total to currency precision before it is summed.
                typStockOrderEC.ChargeTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typStockOrderEC.ChargeTotal, "Currency"), -1)

NextEC:
                typStockOrderEC = Nothing
            Next

            'Do auto populated fuel levy:
            typStockOrder.SubTotal = decTotalLineTotal
            ' SubTotal must be set first, because the fuel levy can use it as part of its base.
            AddFuelLevyExtraCharge(typStockOrder)

            ' The extra charges are summed after the fuel levy step, so TotalExtraCharges and tax
            ' include the levy charge, and manually overridden charges count too.
            For Each typECAfterLevy As cls_StockOrderExtraCharges In typStockOrder.StockOrderExtraCharges
                decTotalExtraCharges += typECAfterLevy.ChargeTotal
            Next

            With typStockOrder
                ' Tax applies to lines plus all extra charges. For example, 100 in lines plus 20
                ' in extras at a rate of 15 gives 18.
                decTotalTax = (decTotalLineTotal + decTotalExtraCharges) * (_decTaxRate / 100)

                .SubTotal = decTotalLineTotal
                .TotalExtraCharges = decTotalExtraCharges
                .Tax = decTotalTax

                .SubTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.SubTotal, "Currency"), -1)
                .TotalExtraCharges = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.TotalExtraCharges, "Currency"), -1)
                .Tax = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"), -1)


                ' The total is built from the already rounded parts, so it equals their sum to
                ' currency precision.
                .TotalAmount = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.SubTotal + .TotalExtraCharges + .Tax, "Currency"), -1)
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Calculate = False
        End Try
    End Function

    ''' <summary>
    ''' Adds nothing unless whole-order mode is on; it then adds one charge for each charge type
    ''' matched by the charge-type link table.
    ''' </summary>
    Private Sub AddAutoExtraChargesFromChargeType(ByRef typStockOrder As cls_StockOrder,
                                                  ByVal typPricing As clsNewPricingCodeVariables,
                                                  ByVal bApplyChargeTypeToWholeOrder As Boolean)
        Try

            Dim lstChargeType As List(Of Long)

            lstChargeType = New List(Of Long)

            If bApplyChargeTypeToWholeOrder = False Then Exit Sub

            If typPricing.GetAllMatchedCriteria(typStockOrder, enumPricingTableType.PricingType_ChargeType_Link,
                                                     enumPricingTableType.ChargeType, lstChargeType) Then
                For Each lChargeTypeID As Long In lstChargeType
                    ' Each added charge is linked to the order's current charge type, which the
                    ' removal step in Calculate compares on the next run.
                    AddRemoveInwardsExtraCharge(typStockOrder, True, lChargeTypeID, enumWMSExtraChargePopulatedByContext.eChargeType, typStockOrder.ChargeTypeID)
                Next
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only adding is handled, and only for service codes with FlagField1 set; a charge whose
    ''' ChargeID is already on the order is not added twice.
    ''' </summary>
    Private Function AddRemoveInwardsExtraCharge(ByRef typStockOrder As cls_StockOrder,
                                                 ByVal bAdd As Boolean,
                                                 ByVal lServiceCodeID As Long,
                                                 ByVal eContext As enumWMSExtraChargePopulatedByContext,
                                                 ByVal lContextLinkID As Long) As Boolean
        AddRemoveInwardsExtraCharge = False
        Try
            Dim bExists As Boolean = False

            If clsParamVar.GetFlag(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.FlagField1, False) = False Then
                'A normal charge so not added to the receipt charges.
                Exit Function
            End If

            If bAdd Then
                For Each typExistingEC As cls_StockOrderExtraCharges In typStockOrder.StockOrderExtraCharges
                    If typExistingEC.ChargeID = lServiceCodeID Then
                        bExists = True
                        Exit For
                    End If
                Next
                If bExists = False Then
                    Dim typNewEC As New cls_StockOrderExtraCharges
                    typNewEC.ChargeID = lServiceCodeID
                    typNewEC._ChargeCode = clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.Code, False, False)
                    typNewEC._ChargeDesc = clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.Description, False, False)
                    ' A new auto charge starts with quantity 1 and has no rate until the
                    ' extra-charge loop in Calculate prices it.
                    typNewEC.ChargeQuantity = 1
                    typNewEC.AutoPopulated = YesNoType.eYes
                    typNewEC.AutoPopulatedByContext = CInt(eContext)
                    typNewEC.AutoPopulatedLinkID = lContextLinkID

                    Dim lstOrdECs As List(Of cls_StockOrderExtraCharges) = typStockOrder.StockOrderExtraCharges.ToList

                    lstOrdECs.Add(typNewEC)

                    ' The order gets a new array containing the added charge.
                    typStockOrder.StockOrderExtraCharges = lstOrdECs.ToArray
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#Region " Fuel Levy Extra Charge "

    ''' <summary>
    ''' Removes any non-manual fuel levy charge and, when the levy search succeeds with a positive
    ''' amount and no manual levy charge exists, adds a newly priced one.
    ''' </summary>
    Private Sub AddFuelLevyExtraCharge(ByVal typStockOrder As cls_StockOrder)

        Try

            Dim decFuelLevyTotal As Decimal
            Dim decExtraChargesSubTotal As Decimal
            Dim typPricing As clsNewPricingCodeVariables
            Dim typPricingResult As cls_PricingSearch
            Dim dtToday As Date = Today
            Dim typExtraCharges As List(Of cls_StockOrderExtraCharges)
            Dim lStockOrderLineGroups As New List(Of Long)

            typPricing = clsPricingCode.GetPricingCodeVars(_lWMSFuelLevyPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
            ' Without a levy pricing code or a levy charge ID, the extra charges are left exactly
            ' as they are.
            If typPricing Is Nothing Or _lFuelLevyChargeID = 0 Then Exit Sub

            typExtraCharges = typStockOrder.StockOrderExtraCharges.ToList

            'Take into account all the extra charges already added to the document
            For Each ECAdded As cls_StockOrderExtraCharges In typExtraCharges
                ' Reads FlagField3 of each charge's service code and stores the result on the
                ' charge; only flagged charges count toward the levy base.
                ECAdded._ApplyFuelLevy = clsParamVar.GetFlag(_typConnection, "SERVICE_CODE", ReturnTypes.ID, ECAdded.ChargeID, ReturnTypes.FlagField3, False)
                If ECAdded._ApplyFuelLevy Then
                    decExtraChargesSubTotal += ECAdded.ChargeTotal
                End If
            Next

            typPricingResult = New cls_PricingSearch

            typPricingResult = typPricing.AssignValuesToPricingCode(typStockOrder, 0)

            'Always Search the whole document.
            typPricing.AssignToPricingSearch(typPricingResult, typStockOrder.OrderDate, enumPricingTableType.None)
            typPricingResult.SearchQuantity = decExtraChargesSubTotal

            If _bApplyFuelLevyToSubtotal = True Then
                ' For example, 40 in flagged charges plus a subtotal of 200 gives a base of 240,
                ' and a levy rate of 5 then gives 12.
                typPricingResult.SearchQuantity += typStockOrder.SubTotal
            End If

            If typPricing.SearchPricingValues(typPricingResult, True, True, False) = TrueFalseErrorType.True Then

                Dim typStockOrderEC As New cls_StockOrderExtraCharges

                Dim typFuelLevyCharge As cls_Param = clsParamVar.GetClass(_typConnection, "SERVICE_CODE", ReturnTypes.ID, _lFuelLevyChargeID, False)

                typStockOrderEC.ChargeID = _lFuelLevyChargeID
                typStockOrderEC.ChargeRate = typPricingResult.SearchQuantity * (typPricingResult.VariableValue / 100)
                typStockOrderEC.ChargeTotal = gcmlFunction.RoundNumber(typPricingResult.SearchQuantity * (typPricingResult.VariableValue / 100), -1)
                typStockOrderEC._ChargeCode = typFuelLevyCharge.Code
                typStockOrderEC._ChargeDesc = typFuelLevyCharge.Description
                typStockOrderEC.ChargeQuantity = 1

                'Remove any existing FCharge
                typExtraCharges.RemoveAll(Function(typExtraCharge As cls_StockOrderExtraCharges) typExtraCharge.ChargeID = typStockOrderEC.ChargeID And typExtraCharge.ManualOverride = YesNoType.eNo)

                'Only add if does not already exist as a manual adjust.
                If typStockOrderEC.ChargeTotal > 0 AndAlso typExtraCharges.Where(Function(typExtraCharge As cls_StockOrderExtraCharges) typExtraCharge.ChargeID = typStockOrderEC.ChargeID And typExtraCharge.ManualOverride = YesNoType.eYes).Count = 0 Then
                    typExtraCharges.Add(typStockOrderEC)
                End If

            End If

            ' The rebuilt list is written back even when the search failed, so stale automatic
            ' levy charges remain only if the search did not succeed.
            typStockOrder.StockOrderExtraCharges = typExtraCharges.ToArray

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
