' Builds new child batch cards from a formula line and assembles pick lists for existing batch
' cards. CreateBatchCard finds the sub-formula's work centre and splits the formula-line quantity
' into batches by that work centre's capacity. When more than one batch is needed it first inserts
' a master batch to group them. For each batch, PopulateBatchHeader fills the header, parts lines,
' procedure lines and one completion line, and the card is then inserted with its sub-levels
' optionally created. GetPickJobPartsList rebuilds a card's parts list, subtracts quantities
' already picked, and returns either the outstanding lines or a list scaled to a requested pick
' quantity. Methods with a Try block report exceptions through typConnection.chlHandler and return
' False, an empty array or a partly filled object instead of rethrowing.
Imports AdvancedTextBox
Imports AdvancedSearch
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports LANTAVIA_DX_Controls
Imports LANTAVIA_DX_TreeList
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsBatchCard
    Implements IGetDetails

#Region "New Batch Card Functions"

    ''' <summary>
    ''' Creates the batch cards needed to make one formula line's sub-formula quantity under
    ''' typParentBatch. Returns False when no work centre is found, when the master batch or a card
    ''' fails to insert, or on any exception. lstExtraMasterBatchIDs, when given, collects new
    ''' master batch IDs and changes their starting status. The progress bar and label are only
    ''' touched when passed in.
    ''' </summary>
    Private Shared Function CreateBatchCard(ByVal typFormulaLine As cls_VALLATRO_FormulaLine, ByVal typParentBatch As cls_VALLATRO_BatchCard, ByVal bCreateSubLevels As Boolean, ByVal dtvWastage As DataView, ByVal lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), ByVal typConnection As IConnectionVars, Optional ByVal lstExtraMasterBatchIDs As List(Of Long) = Nothing, Optional ByVal lTopMostMasterBatchID As Long = 0, Optional ByVal lTopMostBatchCardID As Long = 0, Optional ByRef prgProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar = Nothing, Optional ByRef lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label = Nothing) As Boolean

        Dim blnSuccess As Boolean
        Dim typBatchCard As New cls_VALLATRO_BatchCard
        Dim lFMWorkCentreID As Long
        Dim typFMWorkCentre As New cls_VALLATRO_FMWorkCentre
        Dim decQty As Decimal
        Dim decFormulaQty As Decimal
        Dim decCapacityBatchQty As Decimal
        Dim typProductUOM As cls_ProdAltUOM
        Dim lProductUOMID As Long = -1 'This function only creates a batch at the minimum quantity so the Prod Alt UOM is unknown.
        Dim typProduct As cls_Product
        Dim iBatchCount As Integer
        Dim decRemainingQty As Decimal
        Dim typProcedure As cls_VALLATRO_Procedure
        Dim typMasterBatch As New cls_VALLATRO_MasterBatch
        Dim iProgressStep As Integer

        Try
            'GetFMWorkCentre for the formulaID
            If lstUseFormWorkCentres IsNot Nothing Then
                ' Prefers the work centre chosen in the caller's list for this sub-formula; the
                ' database lookup below runs only when there is no list or the list gives no work
                ' centre.
                typFMWorkCentre = clsFMWorkCentre.GetFMWCListItem(typFormulaLine.OtherFormulaID, lstUseFormWorkCentres, typConnection)
                If typFMWorkCentre IsNot Nothing Then
                    lFMWorkCentreID = typFMWorkCentre.ID
                End If
            End If
            ' A zero ID means no work centre has been resolved yet, so fall back to the default
            ' work centre stored for the sub-formula.
            If lFMWorkCentreID = 0 Then
                lFMWorkCentreID = clsFMWorkCentre.GetFMWorkCentreID(typFormulaLine.OtherFormulaID, typConnection)
                typFMWorkCentre = clsFMWorkCentre.GetVALLATRO_FMWorkCentre(lFMWorkCentreID, typConnection, True)
            End If
            ' With still no work centre, nothing is created: the formula code is fetched only to
            ' fill the warning message.
            If lFMWorkCentreID = 0 Then
                'return false: no FMWorkCentre or SPANNING relationship exists for the Sub-Formula
                Dim typFormula As New clsFormula
                Dim sFormulaCode As String = ""
                typFormula.GetDetails(typFormulaLine.OtherFormulaID, sFormulaCode, "", "", "", eSearchField.ID, typConnection.chlHandler)
                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_4", MsgBoxStyle.Exclamation, sFormulaCode)
                Return False
            Else
                'Get the batch qty (based on FormulaLine qty) that is just above the capacity qty
                decCapacityBatchQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typFMWorkCentre.CapacityUOMID, typFormulaLine.UOMID, typFormulaLine.ProductID, typFMWorkCentre.MaxQuantity, typConnection)
                ' Product, alternate UOM and the sub-formula's default procedure are loaded once
                ' here and shared by every batch card built in the loop below.
                typProduct = clsProduct.GetProduct(typConnection, typFormulaLine.ProductID, False, True)
                typProductUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lProductUOMID, typFormulaLine.ProductID, typFormulaLine.UOMID)
                typProcedure = clsProcedure.GetVALLATRO_Procedure_Cached("WHERE FormulaID = " & typFormulaLine.OtherFormulaID & " AND DefaultEntry = " & YesNoType.Yes, typConnection, False)
                ' decCapacityBatchQty holds the work centre's MaxQuantity converted from its
                ' capacity UOM into the formula line's UOM, so it compares directly with
                ' decFormulaQty; decQty starts as the whole quantity for the single-batch case.
                decFormulaQty = typFormulaLine.Quantity
                decQty = decFormulaQty

                ' A fixed batch size (Min = Max > 0) gives full-capacity batches. Example with
                ' capacity 100 and formula qty 230: 2.3 rounds to 2 batches, remainder 30 is not
                ' over 50, and 30 > 0.1 with 2 < 2.3 adds a third batch, so three batches of 100
                ' are made.
                If typFMWorkCentre.MinQuantity = typFMWorkCentre.MaxQuantity And typFMWorkCentre.MinQuantity > 0 Then

                    'the fmwc has set values for the min and max and the formulaline qty is larger than the minimum
                    'and the remaining amount majors enough of the capacity batchsize then create another batch

                    iBatchCount = gcmlFunction.RoundNumber(decFormulaQty / decCapacityBatchQty, 0)
                    ' The remainder is written to the debug output only; decQty is recalculated
                    ' from the same Mod on the next step.
                    decRemainingQty = decFormulaQty Mod decCapacityBatchQty

                    clsCommonFunctions.DebugWriteline(decRemainingQty.ToString)
                    decQty = decFormulaQty Mod decCapacityBatchQty
                    'make sure that the number is within 0.1 of a number to require another batch.
                    If decQty > decCapacityBatchQty / 2 And decQty > 1 Then
                        ' A remainder past half the capacity is turned into the shortfall to the
                        ' next whole batch. Example: capacity 100, qty 270 gives remainder 70, so
                        ' decQty becomes 30; 2.7 already rounded up to 3, so no batch is added.
                        decQty = decCapacityBatchQty - decQty
                    End If
                    ' The extra batch is only added when rounding went down, i.e. the count is
                    ' still below the exact ratio.
                    If decQty > 0.1 And iBatchCount < decFormulaQty / decCapacityBatchQty Then
                        iBatchCount = iBatchCount + 1
                    End If
                    ' Every batch in the fixed-size case carries the full capacity quantity,
                    ' whatever the remainder was.
                    decQty = decCapacityBatchQty
                ElseIf decFormulaQty > decCapacityBatchQty And typFMWorkCentre.MaxQuantity > 0 Then
                    'max qty has a value and the qty is larger than the max qty

                    'calculate number of batches 
                    iBatchCount = gcmlFunction.RoundNumber(decFormulaQty / decCapacityBatchQty, 0)
                    'add a batch if there is a remainder
                    If iBatchCount < decFormulaQty / decCapacityBatchQty Then
                        ' Rounding fell below the exact ratio, so one more batch covers the
                        ' remainder. Example: capacity 100, qty 230 gives 2, then 3 batches, each
                        ' 230 / 3 = 76.666..., which is 76.667 after the rounding below.
                        iBatchCount = iBatchCount + 1
                    End If

                    'The Qty of each batch must be the totalformulaline Qty divided by the number of batches
                    decQty = decFormulaQty / iBatchCount

                Else

                    ' The quantity fits in one batch or the work centre has no maximum, so a
                    ' single card takes the whole formula-line quantity.
                    iBatchCount = 1

                End If

                ' Quantities above 10 keep 3 decimal places and smaller ones keep 4, so small
                ' quantities keep more precision.
                If decQty > 10 Then
                    decQty = gcmlFunction.RoundNumber(decQty, 3)
                Else
                    decQty = gcmlFunction.RoundNumber(decQty, 4)
                End If

                'Create the MasterBatch record 
                If iBatchCount > 1 Then
                    ' A master batch is only inserted when the quantity is split; with one batch,
                    ' typMasterBatch stays the new unsaved object and its ID is what each card's
                    ' MasterBatchID receives.
                    typMasterBatch.ProductID = typFormulaLine.ProductID
                    typMasterBatch.FormulaID = typFormulaLine.OtherFormulaID
                    typMasterBatch.FMWorkCentreID = typFMWorkCentre.ID
                    typMasterBatch.ScheduleStartDate = Now
                    typMasterBatch.Quantity = decFormulaQty
                    typMasterBatch.ProcedureID = typProcedure.ID
                    typMasterBatch.UOMID = typFormulaLine.UOMID
                    ' Status follows the parent card: Forced and Hold carry over, a caller
                    ' collecting extra master batch IDs gets Awaiting_Batch_Cards, and anything
                    ' else starts as Scheduled.
                    If typParentBatch.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forced, typConnection, ReturnTypes.ID) Then
                        typMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Forced, ReturnTypes.NumField1, False)
                    ElseIf typParentBatch.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Hold, typConnection, ReturnTypes.ID) Then
                        typMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Hold, ReturnTypes.NumField1, False)
                    ElseIf lstExtraMasterBatchIDs IsNot Nothing Then
                        typMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Awaiting_Batch_Cards, ReturnTypes.NumField1, False)
                    Else
                        typMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Scheduled, ReturnTypes.NumField1, False)
                    End If
                    ' The master batch is saved with an empty line array; its cards are inserted
                    ' separately in the loop below and linked through MasterBatchID.
                    ReDim typMasterBatch.BatchLines(-1)
                    ' The insert must run before the loop because each batch card reads
                    ' typMasterBatch.ID to link itself to the group.
                    blnSuccess = clsMasterBatch.InsertVALLATRO_MasterBatch(typMasterBatch, lstUseFormWorkCentres, typConnection, True, lstExtraMasterBatchIDs, lTopMostMasterBatchID, False, Nothing, Nothing, Nothing, 0)
                    ' The new master batch ID is added to the caller's list before the success
                    ' check.
                    If lstExtraMasterBatchIDs IsNot Nothing Then
                        lstExtraMasterBatchIDs.Add(typMasterBatch.ID)
                    End If
                    If Not blnSuccess Then
                        Return blnSuccess
                    End If
                End If

                'Set up Wastage - want it once rather than for each line
                dtvWastage = clsVALLATRO_Wastage.GetVALLATRO_WastageLinesForFormula_Cached(typFormulaLine.OtherFormulaID, typConnection)
                ' A bar whose Maximum is 1 is treated as not yet set up and is rescaled to the
                ' batch count. Otherwise only the step size is worked out and the existing range
                ' is kept.
                If prgProgress IsNot Nothing AndAlso prgProgress.Maximum = 1 Then
                    prgProgress.Maximum = iBatchCount
                    prgProgress.Value = 0
                    prgProgress.Minimum = 0
                    If iBatchCount > 50 Then
                        ' Limits updates to about 50 per run: 200 batches gives a step of 4, so
                        ' the bar is refreshed on every fourth batch.
                        iProgressStep = CInt(iBatchCount / 50)
                    Else
                        iProgressStep = 1
                    End If
                Else
                    If prgProgress IsNot Nothing Then
                        If iBatchCount > 50 Then
                            iProgressStep = CInt(iBatchCount / 50)
                        Else
                            iProgressStep = 1
                        End If
                    End If
                End If
                ' The label is only set and repainted when hidden, so an already visible label set
                ' by an outer call keeps its text.
                If lblProgress IsNot Nothing AndAlso lblProgress.Visible = False Then
                    lblProgress.Visible = True
                    lblProgress.Text = "Creating batches..."
                    lblProgress.Invalidate()
                    lblProgress.Update()
                End If

                'create a batch card for the number of batches required of max qty
                For iIndex As Integer = 1 To iBatchCount

                    'Create the batch Card
                    typBatchCard = PopulateBatchHeader(typFormulaLine, typParentBatch, typFMWorkCentre, decQty, typProductUOM, typProcedure, typProduct, dtvWastage, typConnection)
                    ' Every batch in this call shares the same master batch ID.
                    typBatchCard.MasterBatchID = typMasterBatch.ID
                    ' The number combines the top-level batch number with the depth: children of
                    ' top-level B100 become B100-1, their children B100-2. Sibling batches at one
                    ' level get the same number.
                    typBatchCard.BatchNumber = typBatchCard._OrigBatchNumber & "-" & typBatchCard._ChildLevel
                    ' A failed insert stops the whole run at once; cards already inserted for
                    ' earlier batches are not removed here.
                    blnSuccess = InsertVALLATRO_BatchCard(typBatchCard, lstUseFormWorkCentres, typConnection, True, True, Nothing, lTopMostBatchCardID, False, Nothing, Nothing, Nothing, 0)
                    If Not blnSuccess Then
                        Return False
                    End If

                    'create any lower level batchcards
                    If bCreateSubLevels Then
                        ' Recursion builds the cards for this card's own sub-formulas, passing the
                        ' top-most IDs down. Its result is not checked inside the loop and only
                        ' becomes the return value if no later step overwrites blnSuccess.
                        blnSuccess = CreateSubBatchCards(typBatchCard, True, lstUseFormWorkCentres, lTopMostMasterBatchID, typBatchCard.TopMostBatchCardID, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress, Nothing)
                    End If
                    ' Progress is only shown for multi-batch runs, and only on iterations that are
                    ' multiples of the step.
                    If (prgProgress IsNot Nothing) AndAlso iBatchCount > 1 AndAlso (iIndex Mod iProgressStep = 0) Then
                        prgProgress.Maximum = iBatchCount
                        prgProgress.Value = iIndex
                        prgProgress.Invalidate()
                        prgProgress.Update()
                    End If
                Next
            End If

            ' Returns the last recorded result: the last card insert or sub-level creation, or the
            ' master batch insert when no batches were looped.
            Return blnSuccess

        Catch ex As Exception
            ' Any exception is reported to the user and turns into a False result; partly created
            ' records are left as they are.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#Region "Create Header Functions"

    ''' <summary>
    ''' Builds an unsaved batch card for decQuantity of the formula line's product, taking dates,
    ''' stock settings and lineage from the parent card. The order of steps matters: Formula,
    ''' FormulaQty, ProductID, WarehouseID, ScheduledDate, UOMID and Quantity must be set before the
    ''' lines and completion line are populated, since those helpers read them. On an exception the
    ''' partly filled card is still returned.
    ''' </summary>
    Public Shared Function PopulateBatchHeader(ByVal typFormulaLine As cls_VALLATRO_FormulaLine, ByVal typParentBatch As cls_VALLATRO_BatchCard, ByVal typFMWorkCentre As cls_VALLATRO_FMWorkCentre, ByVal decQuantity As Decimal, ByVal typProductUOM As cls_ProdAltUOM, ByVal typProcedure As cls_VALLATRO_Procedure, ByVal typProduct As cls_Product, ByVal dtvWastage As DataView, ByVal typConnection As IConnectionVars) As cls_VALLATRO_BatchCard

        Dim typBatchCard As New cls_VALLATRO_BatchCard

        Try
            'Populate the batchcard record 
            typBatchCard.FormulaID = typFormulaLine.OtherFormulaID
            typBatchCard.ProcedureID = typProcedure.ID
            typBatchCard.FMWorkCentreID = typFMWorkCentre.ID
            typBatchCard.FMWorkCentre = typFMWorkCentre
            typBatchCard.EnteredDate = Now
            typBatchCard.EnteredByID = typConnection.chlHandler.UserID
            typBatchCard.ScheduledDate = typParentBatch.ScheduledDate
            typBatchCard.ScheduledEndDate = typParentBatch.ScheduledEndDate
            typBatchCard.Quantity = decQuantity
            typBatchCard.UOMID = typProductUOM.UOMID
            typBatchCard.Active = YesNoType.Yes
            typBatchCard.LastUpdated = Now
            typBatchCard.LastUserID = typConnection.chlHandler.UserID
            ' Forced, Schedule and Hold statuses carry over from the parent; every other parent
            ' status gives a new card the Created status.
            If typParentBatch.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forced, typConnection, ReturnTypes.ID) Then
                typBatchCard.StatusID = typParentBatch.StatusID
            ElseIf typParentBatch.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Schedule, typConnection, ReturnTypes.ID) Then
                typBatchCard.StatusID = typParentBatch.StatusID
            ElseIf typParentBatch.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Hold, typConnection, ReturnTypes.ID) Then
                typBatchCard.StatusID = typParentBatch.StatusID
            Else
                typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Created, typConnection, ReturnTypes.ID)
            End If
            'if the workcentre has a components warehouse then this needs to be used rather than the procedure
            If typFMWorkCentre._WorkCentre.ComponentsWhsID > 0 Then
                ' A components warehouse on the work centre takes priority over the procedure's
                ' warehouse.
                typBatchCard.WarehouseID = typFMWorkCentre._WorkCentre.ComponentsWhsID
            Else
                typBatchCard.WarehouseID = typProcedure.WarehouseID
            End If
            typBatchCard.ProductID = typFormulaLine.ProductID
            ' FormulaQty is always in the formula's UOM. When the product UOM differs, the
            ' quantity is converted and rounded to 2 decimal places, which the parts list then
            ' scales from.
            If typProductUOM.UOMID = typProcedure.Formula.UOMID Then
                'Product UOM = formula (i.e. base) UOM, so no need to convert to base UOM 
                typBatchCard.FormulaQty = decQuantity
            Else
                'make sure qty is in Base UOM
                typBatchCard.FormulaQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typProductUOM.UOMID, typProcedure.Formula.UOMID, typFormulaLine.ProductID, decQuantity, typConnection)
                typBatchCard.FormulaQty = gcmlFunction.RoundNumber(typBatchCard.FormulaQty, 2)
            End If
            ' The product-warehouse dictionary and existing-stock flag are copied from the parent,
            ' so every level of a tree uses the same stock choices.
            typBatchCard._dicProdWH = typParentBatch._dicProdWH
            typBatchCard._UseExistingStock = typParentBatch._UseExistingStock
            typBatchCard.ParentBatchCardID = typParentBatch.ID
            ' The top-level batch number is passed down unchanged: a level-0 parent supplies its
            ' own BatchNumber, and deeper parents pass on the one they inherited.
            If typParentBatch._ChildLevel >= 1 Then
                typBatchCard._OrigBatchNumber = typParentBatch._OrigBatchNumber
            Else
                typBatchCard._OrigBatchNumber = typParentBatch.BatchNumber
            End If

            ' Depth counts from the parent, so children of a top-level card are level 1;
            ' CreateBatchCard uses this value in the batch number suffix.
            typBatchCard._ChildLevel = typParentBatch._ChildLevel + 1
            typBatchCard.FMWorkCentre = typFMWorkCentre
            ' Formula must be assigned before PopulateBatchCardLines runs, because that routine
            ' reads Formula.BaseQty.
            typBatchCard.Formula = typProcedure.Formula
            typBatchCard.Procedure = typProcedure
            typBatchCard.TargetAmount = typProductUOM.TargetWeight
            typBatchCard.TargetUOMID = typProductUOM.UOMID

            'Populate BatchCardLines
            PopulateBatchCardLines(typBatchCard, typProductUOM, dtvWastage, typConnection)

            'Populate BatchCardProcLines
            typBatchCard.BatchProcLines = GetBatchCardProcLines(typProcedure.ID, typConnection)
            ' Materials start empty; only parts lines, procedure lines and the completion line are
            ' filled when the card is built.
            ReDim typBatchCard.BatchCardMaterials(-1)

            'Populate Stock Completion Lines
            PopulateCompletionLines(typBatchCard, typProductUOM, typProduct, typConnection)
            ' These UOM details are set last, after the lines are built, and are the last values
            ' filled on the card.
            typBatchCard._ProdAltUOMID = typProductUOM.ID
            typBatchCard._UOMCode = typProductUOM._UOM_Code

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typBatchCard

    End Function

    ''' <summary>
    ''' Fills typBatchCard.BatchLines from the parts list worked out for the card's FormulaQty. The
    ''' array is resized to the row count, so an empty parts list gives an empty array. A
    ''' Formula.BaseQty of zero throws on the division, and the Catch reports it before any lines
    ''' are built.
    ''' </summary>
    Private Shared Sub PopulateBatchCardLines(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal typProdAltUOM As cls_ProdAltUOM, ByVal dtvWastage As DataView, ByVal typConnection As IConnectionVars)
        'created for the Wastage
        Dim decBatchQty As Decimal
        ' decBaseQty is the formula's base quantity; FormulaQty divided by it gives the
        ' multiplier.
        Dim decBaseQty As Decimal
        Try
            Dim dtvBatchCardLines As DataView = clsBatchCardLine.InitialisePartsDataview(typConnection)
            ' FormulaQty is already in the formula's UOM, set by PopulateBatchHeader.
            decBatchQty = typBatchCard.FormulaQty
            decBaseQty = CDec(typBatchCard.Formula.BaseQty)
            Dim decFormulaLineMultiplier As Decimal = decBatchQty / decBaseQty

            dtvBatchCardLines = clsBatchCardLine.InitialisePartsDataview(typConnection)

            'Populate records 
            GetPartsList(typBatchCard, typProdAltUOM, dtvBatchCardLines, typBatchCard.FormulaQty, dtvWastage, typConnection, False, False, Nothing)

            'Populate & insert the lines.
            ReDim typBatchCard.BatchLines(dtvBatchCardLines.Count - 1)
            Dim typLine As cls_VALLATRO_BatchCardLine
            For iCount As Integer = 0 To dtvBatchCardLines.Count - 1
                ' Each parts-list row becomes one line object at the same index.
                typLine = clsBatchCardLine.Populate_VALLATRO_BatchCardLine(dtvBatchCardLines, typConnection, iCount)
                typBatchCard.BatchLines(iCount) = typLine
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Gives the card exactly one completion line that mirrors the header's product, warehouse,
    ''' schedule date, UOM and quantity. It therefore must run after those header fields are set.
    ''' Any earlier completion lines on the card are replaced.
    ''' </summary>
    Private Shared Sub PopulateCompletionLines(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal typProdAltUOM As cls_ProdAltUOM, ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars)

        Try
            'The batchqty should always match the formula quantity put on the procedure. 
            'The base uom conv qty should always be one, the UOM extra must be the sameas the procedures.
            ReDim typBatchCard.CompletionLines(0) ' Initialise the Completion array to 1 entry
            ' ReDim only sizes the array; the element must be created before its fields are set.
            typBatchCard.CompletionLines(0) = New cls_VALLATRO_BatchCardCompletion
            With typBatchCard.CompletionLines(0)
                .ProductID = typBatchCard.ProductID
                .WarehouseID = typBatchCard.WarehouseID
                .CompletionDate = typBatchCard.ScheduledDate
                .UOMID = typBatchCard.UOMID
                .EstimatedQty = typBatchCard.Quantity
                'Icsservice version of this completion line expects this to default to 1
                ._SOHConvQty = 1
                ._SOH_UOMID = typProdAltUOM.ID
                ' The base conversion comes from the product's alternate UOM, while the
                ' stock-on-hand conversion is fixed at 1.
                ._BaseUOMConvQty = typProdAltUOM.ConversionQty
                ._TraceabilityID = typProduct.TraceabilityID
                ._ProductCode = typProduct.Code
                ._ProductDesc = typProduct.LongDescription
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the default procedure's lines as batch card procedure lines, each with OrigQuantity
    ''' set to its Quantity. The result is an empty array when the procedure has no lines or an
    ''' exception occurs.
    ''' </summary>
    Private Shared Function GetBatchCardProcLines(ByVal lProcedureID As Long, ByVal typConnection As IConnectionVars) As cls_VALLATRO_BatchCardProcLine()

        Dim typProcLines() As cls_VALLATRO_BatchCardProcLine
        ReDim typProcLines(-1)
        Try
            Dim iRowIndex As Integer
            Dim dtvOrderedViews As DataView
            ' The batch-card query for ID 0 is used only for its table layout; its rows are
            ' cleared so only the procedure's rows remain after the merge.
            Dim dtvProcLines As DataView = clsBatchCardProcLine.GetBatchCardLines(0, typConnection, False)
            dtvProcLines.Table.Rows.Clear()

            'get the proc lines
            dtvOrderedViews = clsProcedureLine.GetProcedureLines_Cached(lProcedureID, typConnection)
            ' Merge copies the cached procedure rows into this view's dataset, matching tables by
            ' name, so the edits below change the copy and not the cached data.
            dtvProcLines.Table.DataSet.Merge(dtvOrderedViews.Table.DataSet)
            For iIndex As Integer = 0 To dtvProcLines.Count - 1
                'Copy qty to orig.
                dtvProcLines(iIndex)("OrigQuantity") = dtvProcLines(iIndex)("Quantity")
            Next
            ' Accepting changes leaves the copied rows and the OrigQuantity values in an unchanged
            ' state before they are turned into objects.
            dtvProcLines.Table.AcceptChanges()

            'write each dataview row to a cls_VALLATRO_BatchCardProcLine
            ReDim typProcLines(dtvProcLines.Count - 1)
            For iRowIndex = 0 To dtvProcLines.Count - 1
                typProcLines(iRowIndex) = clsBatchCardProcLine.Populate_VALLATRO_BatchCardProcLine(dtvProcLines, typConnection, iRowIndex)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProcLines

    End Function

    ''' <summary>
    ''' Walks up the ParentBatchCardID chain from lParentBatchID, adding one to iLevel for each
    ''' ancestor visited and setting sTopLevelBatchNum from the first ancestor with no parent.
    ''' iLevel is added to, not reset, so callers pass the starting depth. A parent ID of 0 leaves
    ''' both outputs unchanged.
    ''' </summary>
    Public Shared Sub GetParentDetails(ByVal lParentBatchID As Long, ByRef iLevel As Integer, ByRef sTopLevelBatchNum As String, ByVal typConnection As IConnectionVars)

        Try

            Dim sSQLString As String = ""
            Dim dsParentBatch As DataSet
            Dim lNextBatchIndex As Long = lParentBatchID

            ' Example: a parent whose own ParentBatchCardID is 0 loops once, raising iLevel by 1
            ' and taking that parent's BatchNumber as the top-level number.
            Do While (lNextBatchIndex > 0)
                ' The level is raised before the lookup, so a missing or failed lookup still
                ' counts one level before the loop stops.
                iLevel = iLevel + 1
                sSQLString = "SELECT ParentBatchCardID, BatchNumber" & _
                            " FROM VALLATRO_BatchCard" & _
                            " WHERE ID = " & lNextBatchIndex
                dsParentBatch = typConnection.dbcConnector.GetDataSet(sSQLString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsParentBatch)
                    Case TrueFalseErrorType.True
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Could not find a valid parent record for ParentBatchID " & lParentBatchID, MsgBoxStyle.Critical)
                        Exit Do
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Exit Do
                    Case TrueFalseErrorType.False
                        lNextBatchIndex = CLng(dsParentBatch.Tables(0).Rows(0).Item("ParentBatchCardID"))
                        ' A zero parent ID ends the loop, and that row holds the top of the tree.
                        If lNextBatchIndex = 0 Then
                            sTopLevelBatchNum = dsParentBatch.Tables(0).Rows(0).Item("BatchNumber").ToString
                        End If
                End Select
            Loop
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Parts list functions"

    ''' <summary>
    ''' Builds the parts to pick for a batch card. With bOutstanding, the full formula quantity's
    ''' parts are returned with each Quantity replaced by what is still left to pick. Otherwise the
    ''' parts are scaled to decPickQty, and lines with no full-batch quantity are flagged for
    ''' deletion. Picked amounts are read from the parts-used records. An exception leaves whatever
    ''' view was built so far.
    ''' </summary>
    Public Shared Function GetPickJobPartsList(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal bOutstanding As Boolean, ByVal decPickQty As Decimal, ByVal dtvWastage As DataView, ByVal bExcludeConsumables As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal dicFinishedProds As Dictionary(Of Long, cls_PickProduct) = Nothing) As DataView

        Dim dtvPickParts As New DataView

        Try
            ' GetPartsList receives a dictionary in every call, so an empty one is created when
            ' the caller passes none.
            If dicFinishedProds Is Nothing Then dicFinishedProds = New Dictionary(Of Long, cls_PickProduct)

            Dim dtvBatchCardLines As DataView

            Dim iRowindex As Integer
            Dim typProdAltUOM As cls_ProdAltUOM

            typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, typBatchCard.ProductID, typBatchCard.UOMID)
            If bOutstanding Then
                ' Outstanding mode ignores the passed quantity and uses the whole batch; the pick
                ' quantity is already in the formula UOM, so no conversion is needed.
                decPickQty = typBatchCard.FormulaQty
            Else
                'convert the pickqty to the formula UOM
                If typProdAltUOM.ID > 0 Then
                    ' A partial pick quantity arrives in the card's UOM and is converted to the
                    ' formula UOM when an alternate UOM record exists (ID > 0); otherwise it is
                    ' used as given.
                    decPickQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typProdAltUOM.UOMID, typBatchCard.Formula.UOMID, typBatchCard.ProductID, decPickQty, typConnection)
                End If
            End If

            ' This first list is always for the full FormulaQty and is the baseline the picked
            ' amounts are taken from.
            dtvBatchCardLines = clsBatchCardLine.InitialisePartsDataview(typConnection)

            'Populate records 
            GetPartsList(typBatchCard, typProdAltUOM, dtvBatchCardLines, typBatchCard.FormulaQty, dtvWastage, typConnection, True, bExcludeConsumables, dicFinishedProds)

            'the special parts list is not available to be picked, so add them on to the lines
            AddExtraMaterials(typBatchCard, dtvBatchCardLines, typConnection)

            'Format the quantities to 6dp before subtraction of the picked qty
            Dim dsPartsUsed As DataSet

            ' Outstanding starts equal to the full quantity, and each picked amount below is
            ' subtracted from it.
            For iRowindex = 0 To dtvBatchCardLines.Count - 1
                dtvBatchCardLines(iRowindex)("OutstandingQty") = dtvBatchCardLines(iRowindex)("Quantity")
            Next
            'Get the Pick parts list and Reduce each line qty by qty already picked
            dsPartsUsed = clsBatchCardPartsUsed.GetVALLATRO_BatchCardPartsUsed(typBatchCard.ID, typConnection)

            ' Only the first line matching both product and mix name is reduced. Example: Quantity
            ' 10 and PickedQty 6 with SOHConvQty 2 gives 6 / 2 = 3, so OutstandingQty becomes 7.
            ' With a conversion of 0 or less, PickedQty is subtracted as it is.
            If typConnection.dbcConnector.DatasetIsEmpty(dsPartsUsed) = TrueFalseErrorType.False Then
                For iRowindex = 0 To dsPartsUsed.Tables(0).Rows.Count - 1
                    Dim drowPartsUsed As DataRow = dsPartsUsed.Tables(0).Rows(iRowindex)
                    dtvBatchCardLines.RowFilter = "ProductID = " & drowPartsUsed.Item("ProductID") & " AND MixName = " & typConnection.dbcConnector.Str2RowFilter(drowPartsUsed.Item("MixName").ToString)

                    If dtvBatchCardLines.Count > 0 Then
                        'Convert the picked amounts to the base uom
                        If Val(dtvBatchCardLines(0)("SOHConvQty").ToString) > 0 Then
                            dtvBatchCardLines(0)("OutstandingQty") -= gcmlFunction.RoundNumber(CDec(drowPartsUsed.Item("PickedQty")) / CDec(dtvBatchCardLines(0)("SOHConvQty")), 6)
                        Else
                            dtvBatchCardLines(0)("OutstandingQty") -= drowPartsUsed.Item("PickedQty")
                        End If
                        ' Over-picking cannot make outstanding negative; it stops at 0.
                        If dtvBatchCardLines(0)("OutstandingQty") < 0 Then
                            dtvBatchCardLines(0)("OutstandingQty") = 0
                        End If
                    End If
                Next
            End If

            ' The RowFilter from the last parts-used match is still in place here;
            ' PopulateQtyFromOutstanding or the per-row filter below replaces it before rows are
            ' read.
            dtvBatchCardLines.Table.AcceptChanges()

            If bOutstanding Then
                'Copy the parts to the outstanding dataview - this is the clunky way of doing it but makes the code more obvious
                dtvPickParts = dtvBatchCardLines
                'Add the outstanding amounts
                'use this call to set all not picked products as delete
                PopulateQtyFromOutstanding(dtvPickParts, typConnection)
            Else
                ' The pick-quantity list is built fresh from decPickQty and matched back to the
                ' full list by ProductID only, using the first match.
                dtvPickParts = clsBatchCardLine.InitialisePartsDataview(typConnection)
                GetPartsList(typBatchCard, typProdAltUOM, dtvPickParts, decPickQty, dtvWastage, typConnection, True, bExcludeConsumables, dicFinishedProds)
                dtvPickParts.RowFilter = ""
                dtvPickParts.Table.AcceptChanges()

                For iIndex As Integer = 0 To dtvPickParts.Count - 1
                    dtvBatchCardLines.RowFilter = "ProductID = " & dtvPickParts(iIndex)("ProductID")

                    If dtvBatchCardLines.Count > 0 Then
                        'Altered in case the qty to be picked is showing as 0 at this point
                        If dtvBatchCardLines(0)("Quantity") = 0 Then
                            ' A product with no quantity in the full-batch list is flagged for
                            ' deletion from the pick list.
                            dtvPickParts(iIndex)("Delete") = YesNoType.Yes
                        ElseIf bOutstanding Then
                            'work out if the qty needs to vary from the original qty
                            If dtvPickParts(iIndex)("Quantity") > dtvBatchCardLines(0)("OutstandingQty") Then
                                dtvPickParts(iIndex)("Quantity") = dtvBatchCardLines(0)("OutstandingQty")
                            ElseIf dtvPickParts(iIndex)("Quantity") = 0 Then
                                dtvPickParts(iIndex)("Quantity") = dtvBatchCardLines(0)("OutstandingQty")
                            End If
                        End If
                    End If
                Next
            End If



        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvPickParts

    End Function

    ''' <summary>
    ''' Clears the filter so every row is handled, then turns each line's Quantity into its
    ''' outstanding amount. Lines with a zero Quantity are flagged for deletion instead. A fully
    ''' picked line gets Quantity 0 here but is not flagged, because the check reads Quantity before
    ''' it is replaced.
    ''' </summary>
    Private Shared Sub PopulateQtyFromOutstanding(ByVal dtvOutStanding As DataView, ByVal typConnection As IConnectionVars)
        Try
            dtvOutStanding.RowFilter = ""

            For iCount As Integer = 0 To dtvOutStanding.Count - 1
                'Fault 5273
                'set delete to yes if needs removing upon update

                'give the outstanding qty as the qty here
                'otherwise repercussions elsewhere.
                If dtvOutStanding(iCount)("Quantity") = 0 Then
                    dtvOutStanding(iCount)("Delete") = YesNoType.Yes
                Else
                    dtvOutStanding(iCount)("Quantity") = dtvOutStanding(iCount)("OutstandingQty")
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


#End Region


#End Region


    ''' <summary>
    ''' Looks up a batch card by its batch number for the advanced text boxes (iGetDetails). A Code or Description search
    ''' that matches more than one row fills nothing and returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' The batch card table is searched with BatchNumber passed as both the code column and the
        ' description column.
        Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "VALLATRO_BatchCard", "BatchNumber", "BatchNumber", False, "", chlHandler)
    End Function
End Class
