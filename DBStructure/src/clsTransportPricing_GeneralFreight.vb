Imports CommonLibrary
Imports DBConnector

Imports LANTAVIA_DX_Controls
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Partial Public Class clsTransportPricing_GeneralFreight
	Implements LANTAVIA.Interfaces.IConsignmentPricingInterface

	' REFERENCE
	' Pricing Code to point to general freight

	' ====================================================================================================================
	' ** VARIABLES
	' --------------------------------------------------------------------------------------------------------------------
	' ***	PRIVATE VARIABLES
	Private _eOverallMethod As enumConOverallPricingMethod
	Private _eBasicChargeMethod As enumWeightBasicChargeMethod

	Private _lstMainPricingCodes As New List(Of clsNewPricingCodeVariables)

	Private _typFuelLevyCode As clsNewPricingCodeVariables
	Private _typSecondPrcCode As clsNewPricingCodeVariables

	' All the Associated Pricing Codes
	Private _glAssocPrcCodes As New List(Of clsNewPricingCodeVariables)

	Private _typCommodityVar As clsCommodityVariables
	Private _typCommodityChargeMethod As clsCommodityChargeMethodVariables
	Private _typSRDefaults As cls_SenderReceiverDefault

	Private _typPricingDefaultVar As clsDefaultValueVar

	Private _sCubicUOM As String		= "Kg"							' Default to Kg

	Private _bUseTonnesForWeightCalculation As Boolean	= False

	Private _dPalletExcessWeightThreshold As Double = 1000

	Private _bAnyWeightBasedItems As Boolean	= False
	Private _glWeightBasedProducts As New List(Of Long)
	Private _glWeightBasedLines As New List(Of Long)

	' Add functionality to pricing so that depending on a variable set, auto charge line added to the consignment with the total consignment Charge
	' Explicitly assigned default value to False
	Private _bAutoPricingChargeItem As Boolean = False

	' Allow to override pricing per individual line
	Private _bAllowZeroQtyLinesToPass As Boolean = False

	Private _typCalc As cls_TMSPricingCalculationVariables

	' Variable that contains the information if Rack Rate can be used for the Customer when Customer specific prices does not exist
	' Default is True (1)
	Private _bAllowRackRateForCustomer As Boolean = True

	Private _typConnection As IConnectionVars

	Private _bSumByTotalCubicOrDead As Boolean = False

	' Parameter: EXCEED_DIMENSIONS_CAUSES_EXCEPTION
	Private _bExceedDimensionsCausesException As Boolean = False

	Private _lShowDeclaredValues As Long = -1

	' ====================================================================================================================
	' ** FUNCTION		    : FormCurrency
	' ====================================================================================================================
	Private Function FormCurrency(ByVal decValue As Decimal) As String
		Return gcmlFunction.FormatCurrency(decValue, 2, 4)
	End Function

	' ====================================================================================================================
	' ** FUNCTION		    : FormQty
	' ====================================================================================================================
	Private Function FormQty(ByVal decValue As Decimal) As String
		Return gcmlFunction.FormatQuantity(decValue, 0, 2, 4)
	End Function

	' ====================================================================================================================
	' ** NEW
	' --------------------------------------------------------------------------------------------------------------------
	' ** Class 		        : clsTransportPricing_GeneralFreight
	' ====================================================================================================================
	Public Sub New(ByVal lPricingCodeID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
		Try
			_typConnection = typConnection
			_typPricingDefaultVar = New clsDefaultValueVar(typConnection, "PRICING")				' Load the default values into memory so they can be accessed by all the routines
			_typCalc = New cls_TMSPricingCalculationVariables
			' Val returns 0 for a blank or non-numeric setting. That value falls below 1, and
			' the internal fuel levy code is used.
			Dim lFuelLevyPricingID As Long = Val(_typPricingDefaultVar.GetValue_DefaultValue("TMS_FUEL_LEVY_PRICING"))

			' If the Parameter: USE_MULTIPLE_MAIN_CODES is set to YES, all the Pricing Codes based on the Parameter: MAIN_PRICING_CODES are used
			If _typPricingDefaultVar.GetValue_DefaultValue("USE_MULTIPLE_MAIN_CODES") = clsYesNoVar.Yes(typConnection) Then

				' For each Price Code Parameter in "MAIN_PRICING_CODES"
				' Set lPricingCodeId = [NumField1]

				Dim dstMultiplePricingCodes As DataSet = clsParamVar.GetDataset(_typConnection, "MAIN_PRICING_CODES", True, False, False)
				' On a dataset error the main code list stays empty. An empty dataset also
				' adds no codes.
				If _typConnection.dbcConnector.DatasetIsEmpty(dstMultiplePricingCodes) = TrueFalseErrorType.Error Then
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Else
					For Each row As DataRow In dstMultiplePricingCodes.Tables(0).Rows
						' In multi-code mode each row's NumField1 replaces the lPricingCodeID
						' passed in, so the argument is not used.
						lPricingCodeID = CType(row("NumField1"), Long)
						_lstMainPricingCodes.Add(clsPricingCode.GetPricingCodeVars(lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False))
					Next
				End If

			Else
				' A single PricingCodeId is passed as a Parameter
				_lstMainPricingCodes.Add(clsPricingCode.GetPricingCodeVars(lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False))
			End If
			_typSecondPrcCode = Nothing

			Dim lSecondCommodityPricingID As Long = Val(_typPricingDefaultVar.GetValue_DefaultValue("SECOND_CN_COMM_PRICING"))
			' With no positive ID set, the second commodity code stays Nothing.
			If lSecondCommodityPricingID > 0 Then
				_typSecondPrcCode = clsPricingCode.GetPricingCodeVars(lSecondCommodityPricingID, _typConnection.chlHandler, _typConnection.prmParameters, False)
			End If

			' Auto charge line depends on a variable
			_bAutoPricingChargeItem = (Val(_typPricingDefaultVar.GetValue_DefaultValue("AUTO_CREATE_PRICING_ITEM")) = clsYesNoVar.Yes(typConnection))

			' Allow to override pricing per individual line
			' Setting of the permissible overrides for each Consignment
			_bAllowZeroQtyLinesToPass = (Val(_typPricingDefaultVar.GetValue_DefaultValue("ALLOW_ZERO_QTY_CON_LINES")) = clsYesNoVar.Yes(typConnection))
			_typCalc.bApplyMinToWhole = (Val(_typPricingDefaultVar.GetValue_DefaultValue("TMS_APPLY_MIN_TO_DOC")) = clsYesNoVar.Yes(typConnection))
			_typCalc.bApplyQtyToMinimum = (Val(_typPricingDefaultVar.GetValue_DefaultValue("TMS_LINE_APPLY_QTY_TO_MINIMUM")) = clsYesNoVar.Yes(typConnection))
			_bSumByTotalCubicOrDead = (Val(_typPricingDefaultVar.GetValue_DefaultValue("SUM_BY_TOTAL_CUBIC_OR_DEAD")) = clsYesNoVar.Yes(typConnection))

			' Parameter: EXCEED_DIMENSIONS_CAUSES_EXCEPTION
			_bExceedDimensionsCausesException = (Val(_typPricingDefaultVar.GetValue_DefaultValue("TMS_EXCEEDS_DIMENSIONS_CAUSES_EXCEPTION")) = clsYesNoVar.Yes(typConnection))

			If lFuelLevyPricingID < 1 Then
				' Default to the Default pricing code
				_typFuelLevyCode = New clsNewPricingCodeVariables(enumInternalPricingCode.TMSFuelLevy, _typConnection.chlHandler, _typConnection.prmParameters)
			Else
				' Pick up the Fuel Levy Code
				_typFuelLevyCode = clsPricingCode.GetPricingCodeVars(lFuelLevyPricingID, _typConnection.chlHandler, _typConnection.prmParameters, False)
			End If

			_typCommodityChargeMethod = New clsCommodityChargeMethodVariables(_typConnection)

			' Need the Default Product for the Pricing Code
			_typCommodityVar = New clsCommodityVariables(_typConnection)

			' Get the Pallet Excess Weight Threshold
			_dPalletExcessWeightThreshold = clsTransportPricingCommon.GetPalletExcessWeightThreshold(_dPalletExcessWeightThreshold, _typConnection)

			' Added Conversion to Tonnes on Company Pricing Level
			If _typPricingDefaultVar.GetValue_DefaultValue("USE_TONNES_FOR_WEIGHT_CALC") = clsYesNoVar.Yes(_typConnection) Then
				_bUseTonnesForWeightCalculation = True
				' The cubic unit label follows the tonnes setting, so weights and their label
				' stay in step.
				_sCubicUOM = "Tonne"
			End If

		Catch ex As Exception
			' An exception here leaves every later field at its declared default. Pricing can
			' still be called with that partial setup.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	Public ReadOnly Property PricingCodes As List(Of clsNewPricingCodeVariables)
		Get
			' This returns the live list, so callers that change it change the codes used by
			' Calculate.
			Return _lstMainPricingCodes
		End Get
	End Property
	' ====================================================================================================================
	' ** SUB		        : CALCULATE PUBLIC
	' --------------------------------------------------------------------------------------------------------------------
	' **  Class 		    : clsTransportPricing_GeneralFreight
	' --------------------------------------------------------------------------------------------------------------------
	' ==================================================================================================================== 
	Public Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean Implements LANTAVIA.Interfaces.IConsignmentPricingInterface.Calculate
		Calculate = False

		Try
			Dim strFuelLevyMessage As String = String.Empty
			Dim typLineChargeDetail As New cls_TMSPricingLineChargeDetail(_typConnection)

			Dim typCalcClsConsignments As List(Of cls_TMS_Consignment) = Nothing		'Calculation involving consolidation
			Dim htblLinesByPrcCode As New Dictionary(Of Long, List(Of cls_TMS_ConsignmentLine))()			' Hashtable for holding the lines by PrcCd.ID
			Dim typOldConsignment As cls_TMS_Consignment = typConsignment
			' Add the consolidation Assembly only if the client is set up for consolidation.
			If typConsignment.Customer.AllowConsolidatedPricing = YesNoType.Yes Then
				typCalcClsConsignments = GetConsolidatedConsignment(typOldConsignment)
			End If

			' If consolidation returns nothing or an empty list, the consignment is priced on
			' its own.
			If typCalcClsConsignments Is Nothing OrElse typCalcClsConsignments.Count = 0 Then
				typCalcClsConsignments = New List(Of cls_TMS_Consignment)
				typCalcClsConsignments.Add(typConsignment)
			End If

			For Each typCalcClsConsignment As cls_TMS_Consignment In typCalcClsConsignments

				' Need to store the Lines by Pricing Code ID
				' The key is the relevant Pricing Code ID, the value for the entry is a List of ConsignmentLine objects
				htblLinesByPrcCode.Clear()

				' The subtotal is captured before any pricing, so the revenue step can tell
				' whether the price changed.
				Dim decOriginalSubTotal As Decimal = typCalcClsConsignment.SubTotal
				typCalcClsConsignment._SubTotalBeforeCalc = decOriginalSubTotal
				_typCalc.PricingDefaultVar = _typPricingDefaultVar
				_typCalc.AutoPricingChargeItem = _bAutoPricingChargeItem

				' Need to decide before calculating the consignment if the pricing is going to use declared or actual quantities
				DecideToUseDeclaredOrActual(typCalcClsConsignment)

				' Populate the Pricing Description line on Line and Consignment Level
				clsTransportPricingCommon.InitialisePricingDescriptions(typCalcClsConsignment, _typConnection)

				' The flag is reset before the dimension check, so it reflects this run only.
				typCalcClsConsignment.DimensionsExceededFlag = YesNoType.No
				Dim exceedsDimension As Long = CLng(clsParamVar.GetNumericValue(_typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", ReturnTypes.Code, "EXCEED_MAX_DIMENSIONS_EXCEPTION", ReturnTypes.ID, False, False))
				For Each ch As cls_TMS_CNImportExceptions In typCalcClsConsignment.ConsignmentExceptions
					If ch.ConsignmentImportExceptionTypeID = exceedsDimension Then
						' Removing an item breaks the For Each enumerator, so the loop must
						' exit straight after the first removal. Only one matching exception
						' is removed per run.
						typCalcClsConsignment.ConsignmentExceptions.Remove(ch)
						Exit For
					End If
				Next
				' Get the current Debtor Rules object for use
				GetDebtorBasedRules(typCalcClsConsignment)

				CheckMaxDimensionsAndWeight(typCalcClsConsignment)

				_bAnyWeightBasedItems = False

				Dim lstCnLines As List(Of cls_TMS_ConsignmentLine) = typCalcClsConsignment.ConsignmentLines.ToList()
				Dim lstDoc_With_ManualPriceLines = lstCnLines.Where(Function(x) x.UseManualPrice = 1).ToList()
				' Allow to override pricing per individual line
				Dim lstDoc_Without_ManualPriceLines = lstCnLines.Where(Function(x) x.UseManualPrice = 0).ToList()

				' Only lines without a manual price go through the pricing codes. Manual lines
				' are priced after the loop, and the full set is put back further down.
				typCalcClsConsignment.ConsignmentLines = lstDoc_Without_ManualPriceLines.ToArray

				' Set/Reset Ready for Calculation
				SetConsignmentInitialise(typCalcClsConsignment)

				GetSenderReceiverDefault(typCalcClsConsignment)

				' Start Multiple Line Process
				For Each typCurrentPrcCode As clsNewPricingCodeVariables In _lstMainPricingCodes

					' With several codes, each code prices its own clones with LineTotal
					' zeroed and descriptions cleared, so the stored per-code lists stay
					' independent. With one code the lines are priced in place.
					If _lstMainPricingCodes.Count > 1 Then
						Dim lstLinesDuplicate As New List(Of cls_TMS_ConsignmentLine)
						For Each line As cls_TMS_ConsignmentLine In lstDoc_Without_ManualPriceLines
							lstLinesDuplicate.Add(DirectCast(line.Clone(), cls_TMS_ConsignmentLine))

							Dim lastIndex = lstLinesDuplicate.Count - 1
							lstLinesDuplicate(lastIndex).CalcDescription.Clear()
							lstLinesDuplicate(lastIndex).CommodityDetailDesc.Clear()
							lstLinesDuplicate(lastIndex).LineTotal = 0
						Next
						typCalcClsConsignment.ConsignmentLines = lstLinesDuplicate.ToArray
					End If

					typCurrentPrcCode.AssignValuesToPricingCode(typCalcClsConsignment, Nothing)

					GetPotentialExtraCharges(typCalcClsConsignment, typCurrentPrcCode)

					' Only perform the line item calcs if there is a Consignment with lines to cost
					If typCalcClsConsignment.ConsignmentLines.Count > 0 Then


						Dim bSkipCalculation As Boolean = False
						CheckSkipCalculation(bSkipCalculation, typCalcClsConsignment, typLineChargeDetail, typCurrentPrcCode)

						' Needs Bypass indicator check here as well - no charge should be done for any means
						If Not bSkipCalculation Then
							' 1. Calculate Product Charges only if not auto Pickup or Delivery charge
							CalculateProductCharges(typLineChargeDetail, typCalcClsConsignment, strFuelLevyMessage, typCurrentPrcCode)

							' 2. START
							' Palletisation is done on every line and for every code. So cannot move this block outside of the pricing code loop.
							CalculatePalletCharges(typLineChargeDetail, typCalcClsConsignment, strFuelLevyMessage, typCurrentPrcCode)

							' 3. Calculate Customer Weight rates
							CalculateWeightCharges(typCalcClsConsignment, strFuelLevyMessage, typLineChargeDetail, typCurrentPrcCode)
						End If

						' A pricing code ID listed twice in MAIN_PRICING_CODES makes Add
						' throw. That ends in the outer catch, and Calculate returns False.
						htblLinesByPrcCode.Add(typCurrentPrcCode.prmPricingCode.ID, typCalcClsConsignment.ConsignmentLines.ToList())
					Else
						' With no lines to cost, the consignment counts as priced. The
						' no-lines result is set only when there are no manual lines either.
						typCalcClsConsignment.PricedOK = YesNoType.Yes
						If lstDoc_With_ManualPriceLines.Count = 0 Then
							SetConsignmentNoLinesResult(typCalcClsConsignment)
						End If
					End If

				Next

				typCalcClsConsignment._PricedWeight = _typCalc.TotalWeight
				typCalcClsConsignment.ChargeWeight = _typCalc.TotalWeight
				' Set the DG weight in the consignment Pricing Cls
				_typCalc.TotalDangerousGoodsWeight = _typCalc.TotalDangerousGoodsWeight

				' Average the charge quantity and charge rate for multiple main pricing codes for the same line
				If _lstMainPricingCodes.Count > 1 Then
					' Each per-code list was cloned from lstDoc_Without_ManualPriceLines in the same order, so
					' index i names the same line in every list. The merged result is written
					' onto the original line objects. Example with two codes: quantities 10
					' and 14 and totals 50 and 70 give LineTotal 120, ChargeQuantity 12 and
					' ChargeRate 10.
					For i As Integer = 0 To lstDoc_Without_ManualPriceLines.Count - 1
						Dim dLineChargeQty As Decimal = 0
						Dim decSumLineChargeRate As Decimal = 0

						' bIsFirst clears the leading line's descriptions once, before the
						' per-code texts are appended.
						Dim bIsFirst As Boolean = True
						Dim lineLeading As cls_TMS_ConsignmentLine = lstDoc_Without_ManualPriceLines(i)
						lineLeading.PricedOK = YesNoType.Yes
						For Each key In htblLinesByPrcCode.Keys
							Dim lineIterated As cls_TMS_ConsignmentLine = htblLinesByPrcCode(key)(i)
							dLineChargeQty += lineIterated.ChargeQuantity
							decSumLineChargeRate += lineIterated.LineTotal

							If bIsFirst Then
								lineLeading.CalcDescription.Clear()
								lineLeading.CommodityDetailDesc.Clear()
							End If

							If lineLeading.CalcDescription.Length > 0 Then
								lineLeading.CalcDescription.AppendLine()
								lineLeading.CommodityDetailDesc.AppendLine()
							End If

							lineLeading.CalcDescription.Append(lineIterated.CalcDescription)
							' The pricing code name is added as a heading only when that code
							' produced commodity detail.
							If lineIterated.CommodityDetailDesc.Length > 1 Then
								lineLeading.CommodityDetailDesc.AppendLine(clsParamVar.GetValue(_typConnection, "PRICING_CODE", ReturnTypes.Description, key, ReturnTypes.ID, False, False) & ":")
							End If
							lineLeading.CommodityDetailDesc.Append(lineIterated.CommodityDetailDesc)
							' If any one code fails a line, the line and the consignment are
							' both marked not priced.
							If lineIterated.PricedOK = YesNoType.No Then
								typCalcClsConsignment.PricedOK = YesNoType.No
								lineLeading.PricedOK = YesNoType.No
							End If
							bIsFirst = False
						Next

						lineLeading.LineTotal = System.Convert.ToDouble(decSumLineChargeRate)
						' Keys.Count is not zero here. Every code is added once the lines are
						' non-empty, because the clones come from lstDoc_Without_ManualPriceLines.
						lineLeading.ChargeQuantity = dLineChargeQty / htblLinesByPrcCode.Keys.Count
						If lineLeading.ChargeQuantity <> 0 Then
							lineLeading.ChargeRate = lineLeading.LineTotal / lineLeading.ChargeQuantity
						Else
							lineLeading.ChargeRate = 0
						End If
					Next
					typCalcClsConsignment.ConsignmentLines = lstDoc_Without_ManualPriceLines.ToArray
				End If

				SetConsignmentAggregateSubTotal(typCalcClsConsignment)


				' When Manual price is used - assign the values to the lines and the calculation descriptions - after the calculation block only and immediately when assigning the subtotal
				For Each line In lstDoc_With_ManualPriceLines
					line.CalcDescription.Clear()
					line.CalcDescription.AppendLine("Manual Price ($" & line.ManualPrice & ") applied")
					line.CommodityDetailDesc.Clear()
					line.CommodityDetailDesc.AppendLine("Manual Price ($" & line.ManualPrice & ") applied")
					line.PricedOK = YesNoType.Yes
					line.LineTotal = line.ManualPrice

					' A manual price is added to SubTotal only when neither the consignment
					' nor the charge override flag is set.
					If typCalcClsConsignment.OverrideSubTotal = YesNoType.No And typCalcClsConsignment._ChargeOverrideSubtotal = YesNoType.No Then
						typCalcClsConsignment.SubTotal += line.ManualPrice
					End If
				Next

				typCalcClsConsignment.ConsignmentLines = lstCnLines.ToArray

				SetConsignmentExtraCharges(typCalcClsConsignment, typLineChargeDetail, strFuelLevyMessage)
				SetConsignmentRoundedTotals(typCalcClsConsignment)

				' Minimums are applied to the rounded totals, before the fuel levy is
				' calculated.
				SetConsignmenMinimumCharges(typCalcClsConsignment, strFuelLevyMessage)

				' Calculate Fuel Levy
				clsTransportPricingCommon.CalculateFuelLevy(_typConnection, typCalcClsConsignment, _typFuelLevyCode, _typCalc)

				' Get the parameter value
				If clsExtraCharge.Is_FuelLevy_ApplyToMin(_typConnection) Then
					' The minimum is applied a second time after the fuel levy only when the
					' fuel levy applies to the minimum.
					SetConsignmenMinimumCharges(typCalcClsConsignment, strFuelLevyMessage)
				End If
				' Re-aggregation is done only when no manual lines exist. With manual lines,
				' SubTotal keeps the manual prices added above.
				If lstDoc_With_ManualPriceLines.Count = 0 Then SetConsignmentAggregateSubTotal(typCalcClsConsignment)

				For Each typCurrentPrcCode As clsNewPricingCodeVariables In _lstMainPricingCodes
					clsTransportPricingCommon.InsertSummaryGeographyDescription(typCalcClsConsignment, typCurrentPrcCode, _typConnection, _lstMainPricingCodes.Count > 1)
				Next

				'	Handling of Consignment Pricing Status
				SetConsignmentPricingStatus(typCalcClsConsignment)

				'Handling of Consignment Pricing Triggers: Financial Exceptions
				clsTransportPricingCommon.SetConsignmentFinancialStatus(typCalcClsConsignment, _typConnection)

				' Handling of Consignment Pricing Triggers: Financial Exceptions, and other Pricing Alerts
				SetConsignmentPricingAlerts(typCalcClsConsignment, strFuelLevyMessage)

				SetConsignmentPricingOverrideResult(typCalcClsConsignment)

				' Revert back to original commodity
				RevertCommodity(typCalcClsConsignment)

				' Apportion the Consolidation
				If typCalcClsConsignment.Customer.AllowConsolidatedPricing = YesNoType.Yes Then
					If typCalcClsConsignment.ConsolidatedPricingFlag = YesNoType.Yes Then
						ApportionConsolidatedConsignmentPricing(typCalcClsConsignment, typOldConsignment)
					End If
				End If

				' The revenue sum is taken after apportioning. Revenue lines are rebuilt when
				' the subtotal changed, the revenue is marked incomplete, or the lines sum to
				' zero while the subtotal does not. This happens only when priced OK.
				Dim decTotalSumRevenueLines As Decimal = typCalcClsConsignment.RevenueLines.Sum(Function(r) r.Amount)
				' Add condition that ignores zero-total revenues, unless all revenue lines are zero and it cannot be decided otherwise
				If typCalcClsConsignment._UseRevenueLines And
					   (decOriginalSubTotal <> typCalcClsConsignment.SubTotal OrElse typCalcClsConsignment.RevenueIncompleteFlag = YesNoType.Yes OrElse
					   (decTotalSumRevenueLines = 0 And typCalcClsConsignment.SubTotal <> 0)) _
					   And typCalcClsConsignment.PricedOK Then

					' Allow for the BulkReprice method as a simple Function
					If typCalcClsConsignment._BulkRepriceConsignment = True Then
						' Bulk repricing does not build revenue lines here. It only flags them
						' incomplete.
						typCalcClsConsignment.RevenueIncompleteFlag = YesNoType.Yes
					Else
						typCalcClsConsignment.RevenueLines = GetConsignmentRevenueList(typCalcClsConsignment, htblLinesByPrcCode)
					End If
				End If
			Next

			' True is returned only when every consignment finishes without an exception.
			Calculate = True
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			' Revert back to original commodity
			RevertCommodity(typConsignment)
			Calculate = False
		End Try

	End Function

	''' <summary>
	''' General freight prices the lines of a consignment; a sales order carries no freight lines,
	''' so it is left as it is and False tells the caller that no price was made.
	''' </summary>
	Public Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean Implements LANTAVIA.Interfaces.IConsignmentPricingInterface.Calculate
		Return False
	End Function

	''' <summary>
	''' bSkipEntry is only ever set to True here, so the caller must start it at False. The
	''' checks depend on the consignment and the code, not on the line. When one matches, every
	''' line gets the same message and the whole code is skipped.
	''' </summary>
	Private Sub CheckSkipCalculation(ByRef bSkipEntry As Boolean, typConsignment As cls_TMS_Consignment, typLineChargeDetail As cls_TMSPricingLineChargeDetail, typCurrentCode As clsNewPricingCodeVariables)
		Try

			Dim typLine As cls_TMS_ConsignmentLine
			For lLine As Integer = 0 To typConsignment.ConsignmentLines.Length - 1

				typLine = typConsignment.ConsignmentLines(lLine)

				'Only calculate pickup and delivery charges for lines without them, or if its not an auto line addition
				If (typCurrentCode.eInternalPricingEnum = enumInternalPricingCode.TMSTransferPickup) And (typConsignment.AutoPickup = YesNoType.Yes) Then
					typLine.CalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_2"))
					typLine.PricedOK = YesNoType.Yes
					' _CommodityDetail is indexed by line position, so it must hold at least
					' as many entries as the consignment has lines.
					typLineChargeDetail._CommodityDetail(lLine) = New cls_ConsignmentLineCommodityChargeDetail
					bSkipEntry = True
				End If
				If (typCurrentCode.eInternalPricingEnum = enumInternalPricingCode.TMSTransferDelivery) And (typConsignment.AutoDelivery = YesNoType.Yes) Then
					typLine.CalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_1"))
					typLine.PricedOK = YesNoType.Yes
					typLineChargeDetail._CommodityDetail(lLine) = New cls_ConsignmentLineCommodityChargeDetail
					bSkipEntry = True
				End If


				If (typCurrentCode.eInternalPricingEnum = enumInternalPricingCode.TMSTransfer) And typConsignment.PickupDepotID = typConsignment.DeliveryDepotID Then
					typLine.CalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_4"))
					typLine.PricedOK = YesNoType.Yes
					typLineChargeDetail._CommodityDetail(lLine) = New cls_ConsignmentLineCommodityChargeDetail
					bSkipEntry = True
				End If

				' Zero-cost and status skips keep the existing commodity detail. The transfer
				' skips above replace it.
				If typConsignment.ZeroCostConsignment = YesNoType.Yes Then
					typLine.CalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_6"))
					typLine.PricedOK = YesNoType.Yes
					bSkipEntry = True
				End If

				If clsParamVar.GetEnum(_typConnection, "CONSIGN_OPER_STATUS", typConsignment.PhysicalStatusID, ReturnTypes.NumField1, False) = 14 AndAlso (typCurrentCode.eInternalPricingEnum = enumInternalPricingCode.TMSTransfer Or typCurrentCode.eInternalPricingEnum = enumInternalPricingCode.TMSTransferDelivery) Then
					typLine.CalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_7"))
					typLine.PricedOK = YesNoType.Yes
					bSkipEntry = True
				End If

			Next		 ' Next Line

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Yes when every line of the consignment priced OK.
	''' </summary>
	Private Function AllConsignmentLinesPricedOK(ByVal typConsignment As cls_TMS_Consignment) As YesNoType
		If typConsignment.ConsignmentLines Is Nothing Then Return YesNoType.Yes
		Return If(typConsignment.ConsignmentLines.All(Function(x) x.PricedOK = YesNoType.Yes), YesNoType.Yes, YesNoType.No)
	End Function

	''' <summary>
	''' Marks the lines being charged as not priced, with no charge, after the main pricing code's
	''' weight search failed; the reason goes to sErrorMessage and each line's calculation notes.
	''' </summary>
	Private Sub SetConsignmentLinesFailedWeightPricing(ByRef typConsignment As cls_TMS_Consignment, ByVal typWeightSrch As cls_PricingSearch,
													   ByRef typLineChargeDetail As cls_TMSPricingLineChargeDetail, ByRef sErrorMessage As String,
													   ByVal dicChargeLines As Dictionary(Of Integer, cls_TMS_ConsignmentLine), ByVal typMainPricingCode As clsNewPricingCodeVariables)
		Try
			sErrorMessage = typMainPricingCode.ExplainSearchFailure(typConsignment, typWeightSrch)
			For Each typLine As cls_TMS_ConsignmentLine In dicChargeLines.Values
				typLine.PricedOK = YesNoType.No
				typLine.ChargeRate = 0
				typLine.ChargeFixedAmt = 0
				typLine.LineTotal = 0
				typLine.CalcDescription.AppendLine("* " & sErrorMessage)
			Next
			typConsignment.PricedOK = YesNoType.No
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Function GetCumulativePrice(ByVal arrQtyBreaks() As cls_PricingQuantityBreak, ByVal decStartQty As Decimal, ByVal decQty As Decimal, ByRef sInfo As String) As Decimal
		Return clsTransportPricingCommon.GetCumulativePrice(_typConnection, arrQtyBreaks, decStartQty, decQty, sInfo)
	End Function


	''' <summary>
	''' When the pricing code found its price through the reciprocal charge zone (the return
	''' direction), says so in the line's calculation notes.
	''' </summary>
	Private Sub SetConsignmentReciprocalMessages(ByVal typSearch As cls_PricingSearch, ByVal typLine As cls_TMS_ConsignmentLine, ByVal typPricingCode As clsNewPricingCodeVariables, ByVal bConsignmentLevel As Boolean)
		Try
			If typPricingCode Is Nothing OrElse Not typPricingCode.UsingReciprocalDeliveryZones Then Return
			Dim sMessage As String = $"Priced using the reciprocal charge zone {typPricingCode.ReciprocalChargeZoneCode} {typPricingCode.ReciprocalChargeZoneDesc}".TrimEnd
			If typLine IsNot Nothing Then typLine.CalcDescription.AppendLine(sMessage)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub


	''' <summary>
	''' The revenue lines of the priced consignment: one per pricing code for the lines it priced,
	''' and one for the extra charges, each at the pickup depot on the pricing date.
	''' </summary>
	Private Function GetConsignmentRevenueList(ByVal typConsignment As cls_TMS_Consignment, ByVal dicLinesByPrcCode As Dictionary(Of Long, List(Of cls_TMS_ConsignmentLine))) As List(Of cls_TMS_ConsignmentRevenue)
		Dim lstRevenue As New List(Of cls_TMS_ConsignmentRevenue)
		Try
			Dim dtmDate As Date = clsTransportPricingCommon.GetConsignmentPricingDate(typConsignment, _typConnection)
			Dim AddLine = Sub(dblAmount As Double)
							  If dblAmount <> 0 Then lstRevenue.Add(New cls_TMS_ConsignmentRevenue With {.ConsignmentID = typConsignment.ID, .DepotID = typConsignment.PickupDepotID,
																										 .Amount = dblAmount, .RevenueDate = dtmDate})
						  End Sub
			If dicLinesByPrcCode IsNot Nothing AndAlso dicLinesByPrcCode.Count > 0 Then
				For Each lstLines As List(Of cls_TMS_ConsignmentLine) In dicLinesByPrcCode.Values
					AddLine(lstLines.Sum(Function(x) x.LineTotal))
				Next
			Else
				AddLine(CDbl(typConsignment.SubTotal))
			End If
			AddLine(CDbl(typConsignment.ExtraCharges))
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lstRevenue
	End Function


	''' <summary>
	''' Whether the consignment (iLine -1) or one line is charged by cubic weight (the cubic at the
	''' line's conversion rate exceeds the dead weight) or by dead weight.
	''' </summary>
	Private Function GetOverallWeightType(ByVal typConsignment As cls_TMS_Consignment, ByVal typPricingCode As clsNewPricingCodeVariables, ByVal iLine As Integer) As enumOverallWeightCalulationType
		Dim decCubicWeight As Decimal = 0
		Dim decDeadWeight As Decimal = 0
		Try
			For i As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
				If iLine >= 0 AndAlso i <> iLine Then Continue For
				With typConsignment.ConsignmentLines(i)
					decCubicWeight += GetCubicConversionUnit(typConsignment, i, typPricingCode) * CDec(.Metrics.Cubic)
					decDeadWeight += CDec(.Metrics.Weight)
				End With
			Next
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return If(decCubicWeight > decDeadWeight, enumOverallWeightCalulationType.ByCubicWeight, enumOverallWeightCalulationType.ByDeadWeight)
	End Function

	''' <summary>
	''' The quantity a commodity line is charged for: its item count when positive, otherwise its
	''' pallet count (as the line's description states it).
	''' </summary>
	Private Function GetCommodityChargeQty(ByVal typConsignment As cls_TMS_Consignment, ByVal iLine As Integer, ByVal typCommodity As cls_ConsignmentLineCommodityChargeDetail,
										   ByVal typPricingCode As clsNewPricingCodeVariables) As Decimal
		With typConsignment.ConsignmentLines(iLine)
			Return If(.Metrics.Items > 0, CDec(.Metrics.Items), CDec(.Metrics.Pallets))
		End With
	End Function

	''' <summary>
	''' Searches the pricing code's price card for the charge quantity; Succeeded when a price was
	''' found (typSearch then holds its rate, fixed amount, minimum and breaks), Error otherwise.
	''' </summary>
	Private Function GetPricingBreakQty(ByVal eOverallMethod As enumConOverallPricingMethod, ByVal typConsignment As cls_TMS_Consignment, ByVal iLine As Integer,
										ByVal typPricingCode As clsNewPricingCodeVariables, ByRef typSearch As cls_PricingSearch, ByVal decChargeQty As Decimal,
										ByVal typMainPricingCode As clsNewPricingCodeVariables) As TrueFalseErrorType
		Try
			typSearch.SearchQuantity = decChargeQty
			If typPricingCode.SearchPricingValues(typSearch) = TrueFalseErrorType.True Then Return TrueFalseErrorType.Succeeded
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return TrueFalseErrorType.Error
	End Function

	''' <summary>
	''' The price of decChargeQty units of the commodity from the search result: quantity times the
	''' rate (per break, cumulatively, when the card has quantity breaks) plus the fixed amount, at
	''' least the minimum; bUseMinQty tells that the minimum was charged. The working goes to the
	''' line's calculation notes.
	''' </summary>
	Private Function GetCommodityPrice(ByVal typConsignment As cls_TMS_Consignment, ByVal iLine As Integer, ByVal typPricingCode As clsNewPricingCodeVariables,
									   ByVal typSearch As cls_PricingSearch, ByVal decChargeQty As Decimal, ByRef sErrorMessage As String, ByVal sCommodityCode As String,
									   ByRef bUseMinQty As Boolean, ByVal typMainPricingCode As clsNewPricingCodeVariables, ByVal bAddOnPricingCode As Boolean) As Decimal
		Dim decPrice As Decimal = 0
		Try
			Dim sInfo As String = ""
			If typSearch.QtyBreaks IsNot Nothing AndAlso typSearch.QtyBreaks.Length > 1 Then
				decPrice = GetCumulativePrice(typSearch.QtyBreaks, 0, decChargeQty, sInfo)
			Else
				decPrice = decChargeQty * CDec(typSearch.VariableValue) + CDec(typSearch.FixedValue)
				sInfo = $"{FormQty(decChargeQty)} x {FormCurrency(CDec(typSearch.VariableValue))}" & If(typSearch.FixedValue <> 0, $" + {FormCurrency(CDec(typSearch.FixedValue))}", "")
			End If
			bUseMinQty = decPrice < CDec(typSearch.MinimumValue)
			If bUseMinQty Then
				decPrice = CDec(typSearch.MinimumValue)
				sInfo &= $" (minimum {FormCurrency(decPrice)})"
			End If
			typConsignment.ConsignmentLines(iLine).CalcDescription.AppendLine($"{If(bAddOnPricingCode, typPricingCode.DescribePricingCode & ": ", "")}{sCommodityCode} {sInfo} = {FormCurrency(decPrice)}")
		Catch ex As Exception
			sErrorMessage = ex.Message
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return decPrice
	End Function


	''' <summary>
	''' Prices the pallets of the lines that the product charges left unpriced (no commodity charge
	''' detail, or one with no total) on the pricing code's card by their pallet count; each such
	''' line's total goes to the pallet charges.
	''' </summary>
	Private Sub CalculatePalletCharges(ByRef typLineChargeDetail As cls_TMSPricingLineChargeDetail, ByRef typConsignment As cls_TMS_Consignment, ByRef sErrorMessage As String,
									   ByVal typPricingCode As clsNewPricingCodeVariables)
		Try
			For i As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
				Dim typLine As cls_TMS_ConsignmentLine = typConsignment.ConsignmentLines(i)
				If typLine.Metrics.Pallets <= 0 Then Continue For
				If typLineChargeDetail._CommodityDetail.ContainsKey(i) AndAlso typLineChargeDetail._CommodityDetail(i).LineTotal <> 0 Then Continue For
				Dim typSearch As cls_PricingSearch = typPricingCode.AssignValuesToPricingCode(typConsignment, i)
				typPricingCode.AssignToPricingSearch(typSearch)
				If GetPricingBreakQty(_eOverallMethod, typConsignment, i, typPricingCode, typSearch, CDec(typLine.Metrics.Pallets), typPricingCode) <> TrueFalseErrorType.Succeeded Then Continue For
				Dim bUseMinQty As Boolean
				Dim decTotal As Decimal = GetCommodityPrice(typConsignment, i, typPricingCode, typSearch, CDec(typLine.Metrics.Pallets), sErrorMessage, "Pallets", bUseMinQty, typPricingCode, False)
				typLineChargeDetail._CommodityDetail(i) = New cls_ConsignmentLineCommodityChargeDetail With {.ChargeQty = CDec(typLine.Metrics.Pallets), .ChargeRate = CDec(typSearch.VariableValue),
																											  .ChargeFixedAmt = CDec(typSearch.FixedValue), .MinChargeAmt = CDec(typSearch.MinimumValue),
																											  .LineTotal = decTotal, .ChargedAsPallet = True}
				typLine.LineTotal = decTotal
				typLine.PricedOK = YesNoType.Yes
				_typCalc.TotalPalletCharges += decTotal
			Next
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub


End Class 
