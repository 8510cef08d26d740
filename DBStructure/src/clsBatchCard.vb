Imports AdvancedTextBox
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA_DX_Controls
Imports CentralHandlerLibrary

Partial Public Class clsBatchCard
    Implements iGetDetails

#Region "private methods"

    ''' <summary>
    ''' This method checks if the FM Work Centre capacity is exceeded for the PRODUCT ID and Quantity provided
    ''' </summary>
    Private Shared Function CheckCapacityFMWorkCentre(ByVal typParentBatchCard As cls_VALLATRO_BatchCard, ByVal lThisProductID As Long, ByVal lThisUOMID As Long, ByVal typFMWC As cls_VALLATRO_FMWorkCentre, ByVal decBatchQuantity As Decimal, ByVal dtvParentWastage As DataView, ByRef lstCapacityBreach As List(Of clsCapacityBreach), ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim strMsg As String = ""
            Dim typCapacityBreach As New clsCapacityBreach
            Dim strCapacityUOMCode As String
            Dim decParentWastage As Decimal = 0
            ' The capacity UOM code is used only in the breach message.
            strCapacityUOMCode = clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ReturnTypes.Code, typFMWC.CapacityUOMID, ReturnTypes.ID, False, False)

            ' The breach test runs on the formula quantity of the card passed in, the card made on
            ' typFMWC. decBatchQuantity is only stored as OrigQty.
            Dim decMasterBatchQuantity As Decimal = typParentBatchCard.FormulaQty
            typCapacityBreach.OrigQty = decBatchQuantity
            typCapacityBreach.BatchUOMID = lThisUOMID
            typCapacityBreach.ProductUOMID = lThisUOMID
            typCapacityBreach.ProductID = lThisProductID
            typCapacityBreach.typFMWC = typFMWC
            typCapacityBreach.BatchMultiplier = 1

            ' Wastage is applied only when the work centre has a minimum or a maximum set. For
            ' example, a formula quantity of 200 with 5% wastage becomes 210.
            If typFMWC.MinQuantity > 0 Or CLng(typFMWC.MaxQuantity) <> 0 Then
                dtvParentWastage.RowFilter = " ProductID = " & typCapacityBreach.ProductID
                If dtvParentWastage.Count > 0 Then
                    decParentWastage = CType(dtvParentWastage.Item(0)("Wastage"), Decimal)
                End If
                ' The view comes from the caller and keeps its RowFilter, so the filter is cleared
                ' before later lookups use it.
                dtvParentWastage.RowFilter = ""
                'Apply Wastage to Parent Batch Card Qty
                decMasterBatchQuantity *= ((100 + decParentWastage) / 100)
            End If
            ' Equal minimum and maximum mean a fixed batch size. A breach is recorded when
            ' GetMultipleOfDifference returns 0.1 or more.
            If typFMWC.MinQuantity = typFMWC.MaxQuantity And typFMWC.MinQuantity > 0 Then
                'When MinMax Values are the same basically Check if the ingredient required exceed the capacity of the FM WC
                If Not (Convert.ToDouble(clsBatchPlanning.GetMultipleOfDifference(decMasterBatchQuantity, typFMWC.MinQuantity, typConnection)) < 0.1) Then
                    Dim objVALLATRO_FormulaLine = New cls_VALLATRO_FormulaLine
                    strMsg = typConnection.chlHandler.GetMLMessage("clsBatchCard_12", New String() {typFMWC._WorkCentre.Code, typConnection.mlpProcessor.FormatNumber(typFMWC.MinQuantity, "Round_3"), strCapacityUOMCode, typConnection.mlpProcessor.FormatNumber(decMasterBatchQuantity, "Round_3")})

                    typCapacityBreach.ScaledQty = typFMWC.MinQuantity
                    typCapacityBreach.ErrorMessage = strMsg
                    ' For example, a card quantity of 420, a master quantity of 210 and a minimum
                    ' of 100 give 420 / 210 * 100 = 200. A master quantity of zero raises in the
                    ' division and is reported through Err_Handler.
                    typCapacityBreach.BatchScaledQty = typParentBatchCard.Quantity / decMasterBatchQuantity * typCapacityBreach.ScaledQty
                    ' One more than the number of whole minimums that fit, so 210 / 100 gives 2 +
                    ' 1 = 3.
                    typCapacityBreach.BatchMultiplier = Math.Floor(decMasterBatchQuantity / typFMWC.MinQuantity) + 1

                    lstCapacityBreach.Add(typCapacityBreach)
                    CheckCapacityFMWorkCentre = False
                End If
            ElseIf typFMWC.MinQuantity > 0 AndAlso gcmlFunction.RoundNumber(decMasterBatchQuantity, 2) < CType(typFMWC.MinQuantity, Decimal) Then
                'Min Qty is captured and the decMasterBatchQuantity is smaller than the min qty
                strMsg = typConnection.chlHandler.GetMLMessage("clsBatchCard_13", New String() {typFMWC._WorkCentre.Code, typConnection.mlpProcessor.FormatNumber(typFMWC.MinQuantity, "Round_3"), strCapacityUOMCode, typConnection.mlpProcessor.FormatNumber(decMasterBatchQuantity, "Round_3")})
                typCapacityBreach.ScaledQty = typFMWC.MinQuantity
                typCapacityBreach.BatchScaledQty = typParentBatchCard.Quantity / decMasterBatchQuantity * typCapacityBreach.ScaledQty
                typCapacityBreach.ErrorMessage = strMsg
                typCapacityBreach.BatchMultiplier = Math.Floor(decMasterBatchQuantity / typFMWC.MinQuantity) + 1
                lstCapacityBreach.Add(typCapacityBreach)
                CheckCapacityFMWorkCentre = False
            End If

            If strMsg <> "" Then
                clsCommonFunctions.DebugWriteline(strMsg)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This method starts the capacity check for the complete batch card with all sub levels
    ''' </summary>
    Public Shared Function CheckCapacityAllBatchCards(ByVal typVALLATRO_BatchCard As cls_VALLATRO_BatchCard, ByRef lstCapacityBreach As List(Of clsCapacityBreach), ByRef lstMBFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim typFmWorkCentre As New cls_VALLATRO_FMWorkCentre
            Dim bReturnValue As Boolean = True

            ' The sub-levels are checked before the top-level card. Only the sub-level result is
            ' returned; a top-level breach shows up only as an entry in lstCapacityBreach.
            If typVALLATRO_BatchCard._CreateSubBatches Then
                bReturnValue = CheckCapacitySubBatchCards(typVALLATRO_BatchCard, typVALLATRO_BatchCard._CreateAllLevels, lstCapacityBreach, lstMBFormWorkCentres, typConnection)
            Else
                bReturnValue = CheckCapacitySubBatchCards(typVALLATRO_BatchCard, False, lstCapacityBreach, lstMBFormWorkCentres, typConnection)
            End If

            typFmWorkCentre = clsFMWorkCentre.GetFMWCListItem(typVALLATRO_BatchCard.FormulaID, lstMBFormWorkCentres, typConnection)
            Dim dtvWastage As DataView = clsVALLATRO_Wastage.GetVALLATRO_WastageLinesForFormula_Cached(typVALLATRO_BatchCard.FormulaID, typConnection)
            CheckCapacityFMWorkCentre(typVALLATRO_BatchCard, typVALLATRO_BatchCard.ProductID, typVALLATRO_BatchCard.UOMID, typFmWorkCentre, typVALLATRO_BatchCard.Quantity, dtvWastage, lstCapacityBreach, typConnection)
            ' The capacity check has drawn down the stock-on-hand held in this dictionary.
            ' Clearing it makes card creation reload warehouse stock instead of starting from the
            ' reduced figures.
            typVALLATRO_BatchCard._dicProdWH.Clear()
            Return bReturnValue
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Private Shared Function CheckCapacityBatchCard(ByVal typFormulaLine As cls_VALLATRO_FormulaLine, _
                        ByVal typParentBatch As cls_VALLATRO_BatchCard, _
                        ByVal bCreateSubLevels As Boolean, _
                        ByVal dtvWastage As DataView, _
                        ByRef lstCapacityBreach As List(Of clsCapacityBreach), _
                        ByRef lstMBFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), _
                        ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim typBatchCard As New cls_VALLATRO_BatchCard
            Dim typProcedure As cls_VALLATRO_Procedure  'FMProcedure object
            Dim typProduct As cls_Product   'Product object
            Dim decNewBatchQty As Decimal
            Dim typFMWC As cls_VALLATRO_FMWorkCentre
            Dim lFormulaID As Long
            Dim typProdAltUOM As cls_ProdAltUOM 'AltUOM object
            Dim iNoOfCopies As Int32
            Dim decBatchQtyMultiple As Decimal
            Dim bRetValue As Boolean = True
            Dim decWastage As Decimal = 0
            Dim lUOMID As Long
            Dim typMasterBatch As New cls_VALLATRO_MasterBatch
            Dim lBatchUOMID As Long = -1
            Dim decFMWCMultiples As Decimal
            'if we cant find the FM Work Centre in the list, then retrieve it
            typFMWC = clsFMWorkCentre.GetFMWCListItem(typFormulaLine.OtherFormulaID, lstMBFormWorkCentres, typConnection)
            If typFMWC Is Nothing Then
                Dim lFMWCID As Long
                lFMWCID = clsFMWorkCentre.GetFMWorkCentreID(typFormulaLine.OtherFormulaID, typConnection)
                If lFMWCID = 0 Then
                    'Show error message and exit 
                    Dim typFormula As New clsFormula
                    Dim strFormulaCode As String = ""
                    Dim strFormulaDescription As String = ""
                    typFormula.GetDetails(typFormulaLine.OtherFormulaID, strFormulaCode, strFormulaDescription, "", "", eSearchField.ID, typConnection.chlHandler)
                    typConnection.chlHandler.MLMsg_Handler("clsBatchCard_4", MsgBoxStyle.Exclamation, New String() {strFormulaCode})
                    Return False
                End If
                typFMWC = clsFMWorkCentre.GetVALLATRO_FMWorkCentre(lFMWCID, typConnection, True)
            End If
            ' Converts the work centre maximum into the formula line's UOM. All copy counts below
            ' divide by this converted size.
            decFMWCMultiples = clsUnitOfMeasure.GetUnitOfMeasureQty(typFMWC.CapacityUOMID, typFormulaLine.UOMID, typFormulaLine.ProductID, typFMWC.MaxQuantity, typConnection)
            'Retrieve the product object
            typProduct = clsProduct.GetProduct(typConnection, typFormulaLine.ProductID, False, True)
            'Retrieve the Alt UOM object
            typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lBatchUOMID, typFormulaLine.ProductID, typFormulaLine.UOMID)
            'Retrieve the Procedure object
            typProcedure = clsProcedure.GetVALLATRO_Procedure_Cached("WHERE FormulaID = " & typFormulaLine.OtherFormulaID & " AND DefaultEntry = " & 1, typConnection, False)

            'Loop continuously in order to create the required BCs
            decNewBatchQty = typFormulaLine.Quantity

            If typFMWC.MaxQuantity = typFMWC.MinQuantity And typFMWC.MaxQuantity > 0 Then
                'capacity is the MinMax settings determine the Qty to be used for the FM and also force the amount of times the BC will be created
                dtvWastage.RowFilter = " ProductID = " & typFormulaLine.ProductID
                If dtvWastage.Count > 0 Then
                    decWastage = CType(dtvWastage.Item(0)("Wastage"), Decimal)
                End If
                dtvWastage.RowFilter = ""
                ' Removes the wastage uplift before splitting into fixed-size copies. For example,
                ' 525 at 5% wastage gives 525 * 100 / 105 = 500.
                decNewBatchQty = ((decNewBatchQty * 100) / (100 + decWastage))
                iNoOfCopies = gcmlFunction.RoundNumber(decNewBatchQty / decFMWCMultiples, 0)
                ' A remainder above 0.1 needs one more copy. For example, 500 / 120 rounds to 4,
                ' and 500 mod 120 = 20, so 5 copies of 120 are made.
                If Convert.ToDouble(decNewBatchQty Mod decFMWCMultiples) > 0.1 Then
                    iNoOfCopies += 1
                End If
                decNewBatchQty = decFMWCMultiples
            ElseIf (decNewBatchQty > typFMWC.MaxQuantity) And typFMWC.MaxQuantity > 0 Then
                ' Rounding to the nearest whole number can fall one short, so one copy is added
                ' when it does. For example, 250 / 100 = 2.5; if that rounds to 2 it becomes 3,
                ' and each copy is 250 / 3 = 83.333.
                iNoOfCopies = gcmlFunction.RoundNumber(decNewBatchQty / decFMWCMultiples, 0)
                If iNoOfCopies < (decNewBatchQty / decFMWCMultiples) Then
                    iNoOfCopies += 1
                End If
                decNewBatchQty = (decNewBatchQty / iNoOfCopies)
            Else
                'Only create 1 copy
                iNoOfCopies = 1
            End If

            typBatchCard = clsBatchCard.PopulateBatchHeader(typFormulaLine, typParentBatch, _
                                                     typFMWC, decNewBatchQty, typProdAltUOM, _
                                                     typProcedure, typProduct, dtvWastage, typConnection)

            ' This runs on the unrounded quantity; rounding follows.
            CheckCapacityFMWorkCentre(typBatchCard, typFormulaLine.ProductID, typFormulaLine.UOMID, typFMWC, decNewBatchQty, dtvWastage, lstCapacityBreach, typConnection)
            ' capacity check - end


            'RoundNumber so we don't get 
            If decNewBatchQty > 10 Then
                ' Quantities above 10 keep 3 decimals, and smaller ones keep 4.
                decNewBatchQty = gcmlFunction.RoundNumber(decNewBatchQty, 3)
            Else
                decNewBatchQty = gcmlFunction.RoundNumber(decNewBatchQty, 4)
            End If

            ' The sub-level check must read the child formula's own wastage lines. Reassigning
            ' this parameter does not change the view held by the caller.
            dtvWastage = clsVALLATRO_Wastage.GetVALLATRO_WastageLinesForFormula_Cached(typFormulaLine.OtherFormulaID, typConnection)

            'Swap these four lines around to fix scaling bug
            typBatchCard = clsBatchCard.PopulateBatchHeader(typFormulaLine, typParentBatch, typFMWC, decNewBatchQty, typProdAltUOM, typProcedure, typProduct, dtvWastage, typConnection)

            ' The new card's own _CreateSubBatches setting decides its sub-levels, and
            ' bCreateSubLevels forces all levels. When both apply, the sub-levels are checked once.
            If typBatchCard._CreateSubBatches Then
                bRetValue = clsBatchCard.CheckCapacitySubBatchCards(typBatchCard, typBatchCard._CreateAllLevels Or bCreateSubLevels, lstCapacityBreach, lstMBFormWorkCentres, typConnection)
            ElseIf bCreateSubLevels Then
                bRetValue = clsBatchCard.CheckCapacitySubBatchCards(typBatchCard, True, lstCapacityBreach, lstMBFormWorkCentres, typConnection)
            End If

            Return bRetValue
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors CreateSubBatchCards on cloned lines and records breaches instead of creating cards.
    ''' Both must scale quantities the same way, or the check and the created cards will disagree.
    ''' </summary>
    Private Shared Function CheckCapacitySubBatchCards(ByVal typBatchCard As cls_VALLATRO_BatchCard, _
                            ByVal bCheckAllLevels As Boolean, _
                            ByRef lstCapacityBreach As List(Of clsCapacityBreach), _
                            ByRef lstMBFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), _
                            ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim bReValue As Boolean = True
            Dim bProductExists As Boolean

            Const DATASET_TABLENAME As String = "BatchCard"
            Dim decFormulaQty As Decimal
            Dim decDefaultBaseQty As Decimal
            Dim decFormulaToBatchRatio As Decimal
            Dim dtvWastage As DataView
            Dim strFilter As String = ""
            Dim decWastagePerc As Decimal
            Dim decTargetAmount As Decimal
            Dim typFormulaLine As cls_VALLATRO_FormulaLine   'Formula Line object
            Dim decChildBatchQty As Decimal
            Dim typProdAltUOM As New cls_ProdAltUOM
            Dim bBatchHasTargetAmount As Boolean = False
            Dim lBatchUOMID As Long = -1

            decFormulaQty = typBatchCard.FormulaQty
            dtvWastage = clsVALLATRO_Wastage.GetVALLATRO_WastageLinesForFormula_Cached(typBatchCard.FormulaID, typConnection)
            If clsProduct.GetDefaultProductTargetAmount(lBatchUOMID, typBatchCard.ProductID, typProdAltUOM, typConnection) Then
                'Get the required Qty by multiplying the Batch's declared weight with the percentage which is calculated by dividing the Target weight by the Declared Weight
                bBatchHasTargetAmount = True
                ' For example, a formula quantity of 200 with declared weight 500 and target
                ' weight 400 gives 200 * 500 / 400 = 250.
                decFormulaQty = decFormulaQty * (typProdAltUOM.DeclaredWeight / typProdAltUOM.TargetWeight)
            End If

            decDefaultBaseQty = typBatchCard.Formula.BaseQty
            ' For example, 250 / a base quantity of 100 gives a ratio of 2.5, and each ingredient
            ' line is multiplied by this.
            decFormulaToBatchRatio = decFormulaQty / decDefaultBaseQty

            'Loop through the Formula Lines to see if they need new Batch cards created for them - loop through the Master Batch lines as well
            For FormLineCount As Integer = 0 To typBatchCard.Formula.FormulaLines.Count - 1
                typFormulaLine = CType(typBatchCard.Formula.FormulaLines.Item(FormLineCount), cls_VALLATRO_FormulaLine)

                ' This is set on the formula's own line, before the clone, so later passes skip
                ' the product lookup. A value of -1 marks a make item with no formula, and such a
                ' line gets no sub-batch.
                If typFormulaLine._IsAddedFormula = False And typFormulaLine._IsMakeItem And typFormulaLine.OtherFormulaID = 0 Then
                    'Find Formula ID
                    Dim typProduct As cls_Product
                    Dim lFormulaID As Long
                    typProduct = clsProduct.GetProduct(typConnection, typFormulaLine.ProductID, False, True)
                    lFormulaID = typProduct.FormulaID
                    If lFormulaID > 0 Then
                        typFormulaLine.OtherFormulaID = lFormulaID
                    Else
                        typFormulaLine.OtherFormulaID = -1
                    End If
                End If


                If typFormulaLine.OtherFormulaID > 0 And Not (typFormulaLine._IsAddedFormula) Then
                    'Use a copy of the formula line so the quantities of the formula stay unchanged
                    typFormulaLine = typFormulaLine.Clone()

                    strFilter = " FinishedProductID = " & typBatchCard.ProductID & " AND ProductID = " & typFormulaLine.ProductID
                    strFilter += " AND FormulaLineID > 0 "
                    dtvWastage.RowFilter = strFilter

                    ' Wastage and target amount are used only when exactly one wastage line
                    ' matches. Otherwise both are zero.
                    If dtvWastage.Count = 1 Then
                        decWastagePerc = CType(dtvWastage.Item(0)("Wastage"), Decimal)
                        decTargetAmount = CType(dtvWastage.Item(0)("TargetAmount"), Decimal)
                    Else
                        decWastagePerc = Nothing
                        decTargetAmount = Nothing
                    End If

                    'The Quantity of the ingredient which needs the batch card relative to base quantity of this formula
                    If (typFormulaLine.IsPrePack = YesNoType.Yes Or typFormulaLine.IsPackaging = YesNoType.Yes) Then
                        'Handle Pre-pack Scaling - use repacking scaling logic
                        'NOTE - if this is not recreated after a rescale - then it should be

                        'Get stock on hand uom qty of batch
                        typFormulaLine.Quantity = typFormulaLine._OrigQuantity * clsUnitOfMeasure.GetStockOnHandUOMQty(typBatchCard.ProductID, typBatchCard.UOMID, typBatchCard.Quantity, typConnection)

                    ElseIf bBatchHasTargetAmount And decTargetAmount <> 0 Then
                        'We are using Similar Batch Size and need to edit the Qty so that we represent the % of weight. This is so we can calculate the Qty % needed for the Child Batch Card. 
                        'This % is then used to calculate the required batch qty (in Batch UOM) based on the selected Similar Batch UOM in the New Alt UOM object
                        If typFormulaLine.Quantity = typFormulaLine._OrigQuantity Then
                            ' The line's share of the declared weight, scaled to the batch. A line
                            ' whose quantity already differs from _OrigQuantity keeps that
                            ' quantity.
                            typFormulaLine.Quantity = decTargetAmount / typProdAltUOM.DeclaredWeight * decDefaultBaseQty * decFormulaToBatchRatio
                        End If
                    Else
                        If typFormulaLine.Quantity = typFormulaLine._OrigQuantity Then
                            typFormulaLine.Quantity = typFormulaLine.Quantity * decFormulaToBatchRatio
                        End If
                    End If

                    ' For example, 10 with 5% wastage becomes 10.5.
                    If decWastagePerc > 0 Then
                        typFormulaLine.Quantity += ((decWastagePerc / 100.0) * typFormulaLine.Quantity)
                    End If

                    ' Warehouse stock is loaded once per product per card and drawn down here.
                    ' Later lines and levels for the same product then see only what is left. For
                    ' example, 30 required with 20 on hand leaves 10 to make, and the stock on
                    ' hand drops to 0.
                    If typBatchCard._UseExistingStock Then
                        If Not typBatchCard._dicProdWH.ContainsKey(typFormulaLine.ProductID) Then
                            typBatchCard._dicProdWH.Add(typFormulaLine.ProductID, clsProductWarehouse.GetWMS_ProdWH(typBatchCard.WarehouseID, lBatchUOMID, typFormulaLine.ProductID, typConnection))
                        End If
                        Dim decVALLATROStockOnHand As Decimal
                        Dim decExistingStockRequired As Decimal
                        decVALLATROStockOnHand = clsUnitOfMeasure.GetStockOnHandUOMQty(typFormulaLine.ProductID, typFormulaLine.UOMID, typFormulaLine.Quantity, typConnection)
                        ' With no stock on hand the quantity stays as scaled.
                        If typBatchCard._dicProdWH.Item(typFormulaLine.ProductID).SOHQty > 0 Then
                            Dim decExistingStockAvailable As Decimal = Math.Min(decVALLATROStockOnHand, CType(typBatchCard._dicProdWH.Item(typFormulaLine.ProductID).SOHQty, Decimal))
                            decExistingStockRequired = decVALLATROStockOnHand - decExistingStockAvailable

                            'decAvailableExistingStock is SOH so Reduce the SOH by used value 
                            typBatchCard._dicProdWH.Item(typFormulaLine.ProductID).SOHQty = typBatchCard._dicProdWH.Item(typFormulaLine.ProductID).SOHQty - CType(decExistingStockAvailable, Double)
                            'decChildBatchQty is Selling UOM so Use change uom
                            typFormulaLine.Quantity = clsUnitOfMeasure.GetFromStockOnHandUOMQty(typFormulaLine.ProductID, typFormulaLine.UOMID, decExistingStockRequired, typConnection, True)

                        End If
                    End If

                    ' A line fully covered by stock gets no sub-batch check.
                    If typFormulaLine.Quantity > 0 Then
                        bReValue = clsBatchCard.CheckCapacityBatchCard(typFormulaLine, _
                                typBatchCard, bCheckAllLevels, dtvWastage, lstCapacityBreach, lstMBFormWorkCentres, typConnection)

                    End If

                    ' The first failing line stops the loop, and the remaining lines are not
                    ' checked.
                    If bReValue = False Then
                        Return False
                    End If
                End If
            Next
            bReValue = True
            Return bReValue
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the sub-batch cards with the same scaling as CheckCapacitySubBatchCards, so breaches
    ''' found there match the cards made here.
    ''' </summary>
    Private Shared Function CreateSubBatchCards(typBatchCard As cls_VALLATRO_BatchCard, _
                                bCreateAllLevels As Boolean, _
                                lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), _
                                ByVal lTopMostMasterBatchID As Long, _
                                lTopMostBatchCardID As Long, _
                                typConnection As IConnectionVars, _
                                Optional lstExtraMasterBatchIDs As List(Of Long) = Nothing, _
                                Optional ByRef prgProgress As LANTAVIA_DX_ProgressBar = Nothing, _
                                Optional ByRef lblProgress As LANTAVIA_DX_Label = Nothing, _
                                Optional ByVal lstNewBCQty As List(Of clsForceBatchQty) = Nothing) As Boolean
        Try
            Dim bReturnValue As Boolean = True
            Dim bProductExists As Boolean
            Const DATASET_TABLENAME As String = "BatchCard"
            Dim decFormulaQty As Decimal
            Dim decDefaultBaseQty As Decimal
            Dim decFormulaToBatchRatio As Decimal
            Dim dtvWastage As DataView
            Dim strFilter As String = ""
            Dim decWastagePerc As Decimal
            Dim decTargetAmount As Decimal
            Dim typFormulaLine As cls_VALLATRO_FormulaLine   'Formula Line object
            Dim decChildBatchQty As Decimal
            Dim typProdAltUOM As New cls_ProdAltUOM
            Dim bBatchHasTargetAmount As Boolean = False
            Dim lBatchUOMID As Long = -1
            Dim decZeroStock As Decimal = 0


            decFormulaQty = typBatchCard.FormulaQty
            dtvWastage = clsVALLATRO_Wastage.GetVALLATRO_WastageLinesForFormula_Cached(typBatchCard.FormulaID, typConnection)
            If clsProduct.GetDefaultProductTargetAmount(lBatchUOMID, typBatchCard.ProductID, typProdAltUOM, typConnection) Then
                'Get the required Qty by multiplying the Batch's declared weight with the percentage which is calculated by dividing the Target weight by the Declared Weight
                bBatchHasTargetAmount = True
                decFormulaQty = decFormulaQty * (typProdAltUOM.DeclaredWeight / typProdAltUOM.TargetWeight)
            End If

            decDefaultBaseQty = typBatchCard.Formula.BaseQty
            decFormulaToBatchRatio = decFormulaQty / decDefaultBaseQty

            'Loop through the Formula Lines to see if they need new Batch cards created for them - loop through the Master Batch lines as well
            For FormLineCount As Integer = 0 To typBatchCard.Formula.FormulaLines.Count - 1
                typFormulaLine = CType(typBatchCard.Formula.FormulaLines(FormLineCount), cls_VALLATRO_FormulaLine)

                ' This is set on the formula's own line, before the clone, so later passes skip
                ' the product lookup. A value of -1 marks a make item with no formula.
                If typFormulaLine._IsAddedFormula = False And typFormulaLine._IsMakeItem And typFormulaLine.OtherFormulaID = 0 Then
                    'Find Formula ID
                    Dim typProduct As cls_Product
                    Dim lFormulaID As Long
                    typProduct = clsProduct.GetProduct(typConnection, typFormulaLine.ProductID, False, True)
                    lFormulaID = typProduct.FormulaID
                    If lFormulaID > 0 Then
                        typFormulaLine.OtherFormulaID = lFormulaID
                    Else
                        typFormulaLine.OtherFormulaID = -1
                    End If
                End If


                If typFormulaLine.OtherFormulaID > 0 And Not (typFormulaLine._IsAddedFormula) Then
                    'Use a copy of the formula line so the quantities of the formula stay unchanged
                    typFormulaLine = typFormulaLine.Clone()

                    strFilter = " FinishedProductID = " & typBatchCard.ProductID & " AND ProductID = " & typFormulaLine.ProductID
                    strFilter += " AND FormulaLineID > 0 "
                    dtvWastage.RowFilter = strFilter

                    ' Wastage and target amount are used only when exactly one wastage line
                    ' matches. Otherwise both are zero.
                    If dtvWastage.Count = 1 Then
                        decWastagePerc = CType(dtvWastage.Item(0)("Wastage"), Decimal)
                        decTargetAmount = CType(dtvWastage.Item(0)("TargetAmount"), Decimal)
                    Else
                        decWastagePerc = Nothing
                        decTargetAmount = Nothing
                    End If

                    'The Quantity of the ingredient which needs the batch card relative to base quantity of this formula
                    If (typFormulaLine.IsPrePack = YesNoType.Yes Or typFormulaLine.IsPackaging = YesNoType.Yes) Then
                        'Handle Pre-pack Scaling - use repacking scaling logic
                        'NOTE - if this is not recreated after a rescale - then it should be

                        'Get stock on hand uom qty of batch
                        typFormulaLine.Quantity = typFormulaLine._OrigQuantity * clsUnitOfMeasure.GetStockOnHandUOMQty(typBatchCard.ProductID, typBatchCard.UOMID, typBatchCard.Quantity, typConnection)

                    ElseIf bBatchHasTargetAmount And decTargetAmount <> 0 Then
                        'We are using Similar Batch Size and need to edit the Qty so that we represent the % of weight. This is so we can calculate the Qty % needed for the Child Batch Card. 
                        'This % is then used to calculate the required batch qty (in Batch UOM) based on the selected Similar Batch UOM in the New Alt UOM object
                        If typFormulaLine.Quantity = typFormulaLine._OrigQuantity Then
                            typFormulaLine.Quantity = decTargetAmount / typProdAltUOM.DeclaredWeight * decDefaultBaseQty * decFormulaToBatchRatio
                        End If
                    Else
                        If typFormulaLine.Quantity = typFormulaLine._OrigQuantity Then
                            typFormulaLine.Quantity = typFormulaLine.Quantity * decFormulaToBatchRatio
                        End If
                    End If

                    If decWastagePerc > 0 Then
                        typFormulaLine.Quantity += ((decWastagePerc / 100.0) * typFormulaLine.Quantity)
                    End If

                    ' A forced quantity replaces the scaled and wasted quantity but is still
                    ' reduced by existing stock below. When several entries match the product, the
                    ' last one wins.
                    If lstNewBCQty IsNot Nothing AndAlso lstNewBCQty.Count > 0 Then
                        For Each FCQTY In lstNewBCQty
                            If FCQTY.ProductID = typFormulaLine.ProductID Then
                                typFormulaLine.Quantity = FCQTY.NewQTY
                            End If
                        Next
                    End If

                    ' The stock dictionary was cleared after the capacity check, so it starts
                    ' again from the warehouse figures and is drawn down as lines are created.
                    If typBatchCard._UseExistingStock Then
                        Dim decVALLATROStockOnHand As Decimal
                        Dim decExistingStockRequired As Decimal
                        decVALLATROStockOnHand = clsUnitOfMeasure.GetStockOnHandUOMQty(typFormulaLine.ProductID, typFormulaLine.UOMID, typFormulaLine.Quantity, typConnection)
                        If Not typBatchCard._dicProdWH.ContainsKey(typFormulaLine.ProductID) Then
                            typBatchCard._dicProdWH.Add(typFormulaLine.ProductID, clsProductWarehouse.GetWMS_ProdWH(typBatchCard.WarehouseID, lBatchUOMID, typFormulaLine.ProductID, typConnection))
                        End If
                        ' With no stock on hand the quantity stays as scaled.
                        If typBatchCard._dicProdWH.Item(typFormulaLine.ProductID).SOHQty > 0 Then
                            Dim decExistingStockAvailable As Decimal = Math.Min(decVALLATROStockOnHand, CType(typBatchCard._dicProdWH.Item(typFormulaLine.ProductID).SOHQty, Decimal))
                            decExistingStockRequired = decVALLATROStockOnHand - decExistingStockAvailable

                            'decAvailableExistingStock is SOH so Reduce the SOH by used value 
                            typBatchCard._dicProdWH.Item(typFormulaLine.ProductID).SOHQty = typBatchCard._dicProdWH.Item(typFormulaLine.ProductID).SOHQty - CType(decExistingStockAvailable, Double)
                            'decChildBatchQty is Selling UOM so Use change uom
                            typFormulaLine.Quantity = clsUnitOfMeasure.GetFromStockOnHandUOMQty(typFormulaLine.ProductID, typFormulaLine.UOMID, decExistingStockRequired, typConnection, True)

                        End If
                    End If

                    ' A line fully covered by stock gets no batch card.
                    If typFormulaLine.Quantity > 0 Then
                        bReturnValue = clsBatchCard.CreateBatchCard(typFormulaLine, typBatchCard, _
                        bCreateAllLevels, dtvWastage, lstUseFormWorkCentres, typConnection, lstExtraMasterBatchIDs, lTopMostMasterBatchID, lTopMostBatchCardID, _
                                    prgProgress, lblProgress)

                    End If

                    ' The first failure stops creation for the remaining lines. Cards already
                    ' created for earlier lines remain.
                    If bReturnValue = False Then
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

End Class
