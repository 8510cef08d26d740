Imports AdvancedTextBox
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA_DX_Controls


''' <summary>
''' Shared routines that read and write VALLATRO_MasterBatch rows and keep their batch cards and nested
''' master batches in step, plus the iGetDetails lookup. Failures are reported through Err_Handler
''' and come back as False or an object with ID 0 rather than as exceptions.
''' </summary>
Public Class clsMasterBatch
    Implements iGetDetails
    ''' <summary>
    ''' Builds a master batch from row lRow of the first table. An empty or unexpected dataset gives
    ''' a new object with ID 0, which GetVALLATRO_MasterBatch treats as not found.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_MasterBatch(dtsDataset As DataSet, typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_VALLATRO_MasterBatch
        Dim typVALLATRO_MasterBatch As New cls_VALLATRO_MasterBatch

        Try

            Dim eRetVal As TrueFalseErrorType
            Dim drVALLATRO_MasterBatch As DataRow
            ' DatasetIsEmpty gives a three-way answer. Only TrueFalse_FALSE (rows present) fills
            ' the object; TrueFalse_TRUE falls through and returns the blank object untouched.
            eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eRetVal
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.TrueFalse_FALSE

                    ' lRow is not range-checked here. An index past the last row throws and is
                    ' handled by the Catch, which reports it and still returns the object.
                    drVALLATRO_MasterBatch = dtsDataset.Tables(0).Rows(lRow)

                    ' The non-date columns are converted directly with no DBNull test. A null in
                    ' any of them makes the conversion throw, so the object stops filling at that
                    ' column and keeps the values assigned so far.
                    typVALLATRO_MasterBatch.ID = CLng(drVALLATRO_MasterBatch("ID"))
                    typVALLATRO_MasterBatch.BatchNumber = drVALLATRO_MasterBatch("BatchNumber").ToString
                    typVALLATRO_MasterBatch.SalesOrderLineID = CLng(drVALLATRO_MasterBatch("SalesOrderLineID"))
                    typVALLATRO_MasterBatch.ProductID = CLng(drVALLATRO_MasterBatch("ProductID"))
                    typVALLATRO_MasterBatch.FormulaID = CLng(drVALLATRO_MasterBatch("FormulaID"))
                    typVALLATRO_MasterBatch.FMWorkCentreID = CLng(drVALLATRO_MasterBatch("FMWorkCentreID"))
                    ' The four date columns may be null. When they are, the property keeps its
                    ' default value, and GetSQL_Update_VALLATRO_MasterBatch later passes that
                    ' value to Date2SQL as it stands.
                    If Not IsDBNull(drVALLATRO_MasterBatch("ScheduleStartDate")) Then
                        typVALLATRO_MasterBatch.ScheduleStartDate = CDate(drVALLATRO_MasterBatch("ScheduleStartDate"))
                    End If
                    If Not IsDBNull(drVALLATRO_MasterBatch("ScheduleDueDate")) Then
                        typVALLATRO_MasterBatch.ScheduleDueDate = CDate(drVALLATRO_MasterBatch("ScheduleDueDate"))
                    End If
                    typVALLATRO_MasterBatch.Quantity = CDbl(drVALLATRO_MasterBatch("Quantity"))
                    If Not IsDBNull(drVALLATRO_MasterBatch("LastUpdated")) Then
                        typVALLATRO_MasterBatch.LastUpdated = CDate(drVALLATRO_MasterBatch("LastUpdated"))
                    End If
                    typVALLATRO_MasterBatch.ProcedureID = CLng(drVALLATRO_MasterBatch("ProcedureID"))
                    ' ToString turns a null Notes column into an empty string, so a loaded object
                    ' always carries a string in Notes; AddRegenerateMasterBatchNotes calls Trim
                    ' on it.
                    typVALLATRO_MasterBatch.Notes = drVALLATRO_MasterBatch("Notes").ToString
                    typVALLATRO_MasterBatch.UOMID = CLng(drVALLATRO_MasterBatch("UOMID"))
                    typVALLATRO_MasterBatch.StatusID = CLng(drVALLATRO_MasterBatch("StatusID"))
                    typVALLATRO_MasterBatch.EnteredByID = CLng(drVALLATRO_MasterBatch("EnteredByID"))
                    If Not IsDBNull(drVALLATRO_MasterBatch("EnteredDate")) Then
                        typVALLATRO_MasterBatch.EnteredDate = CDate(drVALLATRO_MasterBatch("EnteredDate"))
                    End If
                    typVALLATRO_MasterBatch.LastUserID = CLng(drVALLATRO_MasterBatch("LastUserID"))
                    typVALLATRO_MasterBatch.TopMostMasterBatchID = CLng(drVALLATRO_MasterBatch("TopMostMasterBatchID"))
                    typVALLATRO_MasterBatch.DoNotSchedule = CType(drVALLATRO_MasterBatch("DoNotSchedule"), YesNoType)

                    drVALLATRO_MasterBatch = Nothing


            End Select

        Catch ex As Exception
            ' The object filled so far is still returned after an exception. If the failure came
            ' after ID was assigned, the caller sees a non-zero ID on a partly filled object.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typVALLATRO_MasterBatch
    End Function

    ''' <summary>
    ''' Updates a row on the VALLATRO_MasterBatch table.
    ''' </summary>
    Public Shared Function UpdateVALLATRO_MasterBatch(typVALLATRO_MasterBatch As cls_VALLATRO_MasterBatch, lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), lTopMostMasterBatchID As Long, typConnection As IConnectionVars, Optional ByRef prgProgress As LANTAVIA_DX_ProgressBar = Nothing, Optional ByRef lblProgress As LANTAVIA_DX_Label = Nothing, Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing, Optional iRetryNumber As Integer = 0) As Boolean

        ' Runs the master UPDATE and then SaveBatches inside one transaction opened here, and
        ' commits only when both succeed. On failure it rolls back. A deadlock makes the method
        ' call itself with iRetryNumber + 1 for as long as ShouldRetryDeadlock allows. Any other
        ' stored database error is reported and then cleared.
        Dim bRetVal As Boolean = False

        Try

            Dim sSQL As String = ""

            'Need to capture batch qty changed notes here so that it can be overwritten on update
            If Not typConnection.dbcConnector.BeginTransaction Then Return False
            ' Must run before GetSQL_Update_VALLATRO_MasterBatch, which takes Notes from the object
            ' when building the statement.
            Dim sNotesBeforeRegenerate As String = typVALLATRO_MasterBatch.Notes
            AddRegenerateMasterBatchNotes(typVALLATRO_MasterBatch, typConnection)

            ' The UPDATE writes every column from the object, including BatchNumber, StatusID and
            ' TopMostMasterBatchID. The object must therefore carry all current values, not only
            ' the ones the user changed.
            sSQL = GetSQL_Update_VALLATRO_MasterBatch(typVALLATRO_MasterBatch, typConnection)
            ' ExecTransaction runs inside the transaction opened above. A False result skips
            ' SaveBatches and the commit and goes straight to the rollback branch.
            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bRetVal = True Then
                ' SaveBatches is called with bFromUpdate True. It either resizes the existing
                ' cards in place when any child has completions, or cancels the existing cards and
                ' inserts BatchLines afresh. lTopMostMasterBatchID is passed through to stamp the
                ' cards.
                bRetVal = SaveBatches(typVALLATRO_MasterBatch, True, lstUseFormWorkCentres, lTopMostMasterBatchID, typConnection, Nothing, prgProgress, lblProgress, lstNewBCQty)
            End If
            ' The commit is attempted only after full success. A commit that returns False also
            ' falls into the rollback branch below.
            If bRetVal Then bRetVal = typConnection.dbcConnector.CommitTransaction

            If bRetVal = False Then
                ' The rollback comes before the deadlock test, so a retry always starts a new
                ' transaction rather than continuing the failed one.
                typConnection.dbcConnector.RollbackTransaction()

                ' A False result with no stored exception is rolled back without any message. This
                ' happens, for example, when a child routine already reported its own error.
                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                    If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException(), typConnection) Then

                        ' ShouldRetryDeadlock decides from iRetryNumber whether another attempt is
                        ' allowed. When it refuses, the method returns False without passing the
                        ' deadlock to Err_Handler here.
                        If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                            ' The notes are put back to their value from before
                            ' AddRegenerateMasterBatchNotes ran. Otherwise the retry would append
                            ' the regenerated-quantity sentence a second time.
                            typVALLATRO_MasterBatch.Notes = sNotesBeforeRegenerate
                            Return UpdateVALLATRO_MasterBatch(typVALLATRO_MasterBatch, lstUseFormWorkCentres, lTopMostMasterBatchID, typConnection, prgProgress, lblProgress, lstNewBCQty, iRetryNumber + 1)
                        Else
                            Return False
                        End If

                    Else
                        ' A non-deadlock failure is shown to the user. The exception is then
                        ' cleared so the next call on this connector does not find it and treat it
                        ' as its own.
                        typConnection.chlHandler.Err_Handler(
                            System.Reflection.MethodInfo.GetCurrentMethod.Name,
                            typConnection.dbcConnector.GetErrorException(),
                            MsgBoxStyle.Critical)

                        typConnection.dbcConnector.ClearErrorException()
                    End If
                End If
            End If

        Catch ex As Exception
            ' A managed exception rolls back the open transaction and is reported. No deadlock
            ' retry is tried for exceptions caught here.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Appends a note recording a quantity change, but only when a child card already has
    ''' completions and Quantity differs from _OrigQuantity as captured by SetSubLevelFlags.
    ''' Example: _OrigQuantity 500 and Quantity 650 append "Regenerated batch Quantity from 500 to
    ''' 650". The object is changed in place, and the caller then writes Notes into the UPDATE.
    ''' </summary>
    Private Shared Sub AddRegenerateMasterBatchNotes(typVALLATRO_MasterBatch As cls_VALLATRO_MasterBatch, typConnection As IConnectionVars)
        Try
            If typVALLATRO_MasterBatch._ChildHasAnyCompletions = True Then
                If typVALLATRO_MasterBatch.Quantity <> typVALLATRO_MasterBatch._OrigQuantity Then
                    Dim sNotes As String = ""
                    sNotes = "Regenerated batch Quantity from " & typVALLATRO_MasterBatch._OrigQuantity & " to " & typVALLATRO_MasterBatch.Quantity
                    ' The new sentence is put on its own line only when existing notes hold
                    ' visible text. A blank or whitespace-only Notes gets the sentence with no
                    ' leading line break.
                    If typVALLATRO_MasterBatch.Notes.Trim.Length > 0 Then
                        sNotes = vbCrLf & sNotes
                    End If
                    typVALLATRO_MasterBatch.Notes &= sNotes
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetMBFormulaWorkCentres(typVALLATRO_MasterBatch As cls_VALLATRO_MasterBatch, typConnection As IConnectionVars) As SortedDictionary(Of Long, cls_VALLATRO_FMWorkCentre)
        Dim sdicMBFormWorkCentres As New SortedDictionary(Of Long, cls_VALLATRO_FMWorkCentre)
        Try
            Dim iNumBatches As Integer
            iNumBatches = typVALLATRO_MasterBatch.BatchLines.Length
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sdicMBFormWorkCentres
    End Function


    ''' <summary>
    ''' Collects capacity breaches for the master's batch cards through
    ''' clsBatchCard.CheckCapacityAllBatchCards and asks the user how to resolve them. It returns
    ''' True when nothing breaches. When the breach is on the master's own product, it proposes a
    ''' new master quantity through decNewMasterBatchQTY. Otherwise it asks once per breached
    ''' product and builds forced per-product quantities in lstNewBCQty.
    ''' </summary>
    Public Shared Function CapacityCheckForNewMaster(typVALLATRO_MasterBatch As cls_VALLATRO_MasterBatch, lstMBFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), typConnection As IConnectionVars, Optional ByRef decNewMasterBatchQTY As Decimal = Nothing, Optional iNumBatches As Integer = 1, Optional ByRef lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean

        Dim bOK As Boolean = True
        Dim lstCapacityBreaches As New List(Of clsBatchCard.clsCapacityBreach)
        Dim bMBProductIsRawMaterial As Boolean = True
        Try
            'Needs to check only defined raw materials
            Dim dv As New clsDefaultValueVar(typConnection, "BATCH_CARD")
            ' When the BATCH_CARD default SAME_SIZED_BATCHES equals the Yes ID, only BatchLines(0)
            ' is checked and stands for every card. Otherwise each card is checked, and all
            ' breaches collect in the one list. With an empty BatchLines, the first branch throws
            ' on index 0; the Catch reports it and bOK is still True.
            If Val(dv.GetValue("SAME_SIZED_BATCHES", EnumReturnValue.FIRST_ITEM)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                clsBatchCard.CheckCapacityAllBatchCards(typVALLATRO_MasterBatch.BatchLines(0), lstCapacityBreaches, lstMBFormWorkCentres, typConnection)
            Else

                For iBatchCount As Integer = 0 To typVALLATRO_MasterBatch.BatchLines.Length - 1
                    clsBatchCard.CheckCapacityAllBatchCards(typVALLATRO_MasterBatch.BatchLines(iBatchCount), lstCapacityBreaches, lstMBFormWorkCentres, typConnection)
                Next
            End If

            ' The flag is reset to False here. It becomes True only if at least one breach is for
            ' the same ProductID as the master batch, and that choice picks which of the two
            ' branches below runs.
            bMBProductIsRawMaterial = False
            For Each typBreach As clsBatchCard.clsCapacityBreach In lstCapacityBreaches
                If typBreach.ProductID = typVALLATRO_MasterBatch.ProductID Then
                    bMBProductIsRawMaterial = True
                End If
            Next

            ' No breaches leave bOK True and skip every prompt.
            If lstCapacityBreaches.Count > 0 Then
                Dim sCapacityMessage As String = ""
                bOK = False

                ' Breach on the master's own product: every breach is listed in a single message,
                ' and one Yes/No answer decides whether a new master quantity is proposed.
                If bMBProductIsRawMaterial Then
                    Dim sUOM As String
                    Dim decPreviousQty As Decimal
                    ' The unit code is looked up from the master's UOMID. It is used for every
                    ' line of this message, because all the quantities here are in the master's
                    ' unit.
                    sUOM = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.ID, typVALLATRO_MasterBatch.UOMID, SearchParam_SortByTypes.CODE)
                    For iCBCount As Integer = 0 To lstCapacityBreaches.Count - 1
                        If sCapacityMessage <> "" Then sCapacityMessage &= vbCrLf
                        sCapacityMessage &= lstCapacityBreaches(iCBCount).ErrorMessage & vbCrLf
                        ' decPreviousQty is overwritten for each breach. After the loop it holds
                        ' the value from the last breach only, and that value alone sizes
                        ' decNewMasterBatchQTY.
                        decPreviousQty = lstCapacityBreaches(iCBCount).BatchScaledQty

                        ' With multiplier 1 the suggestion is BatchScaledQty × iNumBatches.
                        ' Otherwise each batch must hold BatchScaledQty × BatchMultiplier.
                        ' Example: BatchScaledQty 200, BatchMultiplier 3 and iNumBatches 2 give
                        ' 600 per batch and a suggested master quantity of 1200.
                        If lstCapacityBreaches(iCBCount).BatchMultiplier = 1 Then
                            sCapacityMessage &= vbCrLf & typConnection.chlHandler.GetMLMessage("clsMasterBatch_7", typConnection.mlpProcessor.FormatNumber(CDbl(decPreviousQty * iNumBatches), "Round_3"), sUOM) & vbCrLf
                        Else
                            'Each batch of the master will have to have the base mult
                            'FORMULA QTY
                            decPreviousQty = lstCapacityBreaches(iCBCount).BatchScaledQty * lstCapacityBreaches(iCBCount).BatchMultiplier
                            sCapacityMessage &= vbCrLf & typConnection.chlHandler.GetMLMessage("clsMasterBatch_8", typConnection.mlpProcessor.FormatNumber(CDbl(lstCapacityBreaches(iCBCount).BatchScaledQty), "Round_3"), sUOM) & vbCrLf

                            sCapacityMessage &= typConnection.chlHandler.GetMLMessage("clsMasterBatch_7", typConnection.mlpProcessor.FormatNumber(CDbl(decPreviousQty * iNumBatches), "Round_3"), sUOM) & vbCrLf
                        End If
                    Next

                    sCapacityMessage &= vbCrLf & typConnection.chlHandler.GetMLMessage("clsMasterBatch_9")
                    Dim eRetVal As MsgBoxResult
                    eRetVal = typConnection.chlHandler.Msg_Handler(sCapacityMessage, MsgBoxStyle.Question + MsgBoxStyle.YesNo)
                    ' Only Yes sets the ByRef quantity, and bOK stays False in this branch either
                    ' way. A caller must therefore look at decNewMasterBatchQTY to see that the
                    ' user accepted.
                    If eRetVal = MsgBoxResult.Yes Then
                        decNewMasterBatchQTY = decPreviousQty * iNumBatches
                    End If
                Else

                    ' Breaches on other products: each breached product gets its own message and
                    ' answer, and every accepted answer adds a forced quantity to lstNewBCQty.
                    Dim decPreviousQty As Decimal
                    Dim sUOM As String = ""
                    Dim iQtyMult As Integer
                    Dim NewBCQty As Decimal
                    Dim NewBCQtyDown As Decimal
                    ' A new list replaces whatever the caller passed in, so the ByRef argument
                    ' comes back holding only the answers from this call.
                    lstNewBCQty = New List(Of clsBatchCard.clsForceBatchQty)
                    lstNewBCQty.Clear()
                    For iCBCount As Integer = 0 To lstCapacityBreaches.Count - 1

                        sUOM = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.ID, lstCapacityBreaches(iCBCount).ProductUOMID, SearchParam_SortByTypes.CODE)

                        Dim typProduct As cls_Product
                        ' The product is loaded only for its Code, which the messages below show.
                        typProduct = clsProduct.GetProduct(typConnection, lstCapacityBreaches(iCBCount).ProductID, False, True)

                        If sCapacityMessage <> "" Then sCapacityMessage &= vbCrLf
                        sCapacityMessage &= lstCapacityBreaches(iCBCount).ErrorMessage & vbCrLf
                        ' This branch works from ScaledQty and the breach's own ProductUOMID, not
                        ' from BatchScaledQty and the master's unit as above.
                        decPreviousQty = lstCapacityBreaches(iCBCount).ScaledQty

                        If lstCapacityBreaches(iCBCount).BatchMultiplier = 1 Then
                            sCapacityMessage &= vbCrLf & typConnection.chlHandler.GetMLMessage("clsMasterBatch_7", typConnection.mlpProcessor.FormatNumber(CDbl(decPreviousQty * iNumBatches), "Round_3"), sUOM) & vbCrLf
                            ' Both multiplier cases compute the same pair of options. iQtyMult =
                            ' iNumBatches × BatchMultiplier, NewBCQty = ScaledQty × iQtyMult
                            ' (round up) and NewBCQtyDown = ScaledQty × (iQtyMult − 1) (round
                            ' down). Example: ScaledQty 50, multiplier 1 and iNumBatches 4 give
                            ' 200 up and 150 down.
                            iQtyMult = iNumBatches * lstCapacityBreaches(iCBCount).BatchMultiplier
                            NewBCQty = lstCapacityBreaches(iCBCount).ScaledQty * iQtyMult
                            NewBCQtyDown = lstCapacityBreaches(iCBCount).ScaledQty * (iQtyMult - 1)

                        Else
                            'Each batch of the master will have to have the base mult
                            'FORMULA QTY
                            decPreviousQty = lstCapacityBreaches(iCBCount).ScaledQty * lstCapacityBreaches(iCBCount).BatchMultiplier
                            sCapacityMessage &= vbCrLf & typConnection.chlHandler.GetMLMessage("clsMasterBatch_12", typProduct.Code, typConnection.mlpProcessor.FormatNumber(CDbl(lstCapacityBreaches(iCBCount).ScaledQty), "Round_3"), sUOM) & vbCrLf

                            iQtyMult = iNumBatches * lstCapacityBreaches(iCBCount).BatchMultiplier
                            NewBCQty = lstCapacityBreaches(iCBCount).ScaledQty * iQtyMult
                            NewBCQtyDown = lstCapacityBreaches(iCBCount).ScaledQty * (iQtyMult - 1)

                            sCapacityMessage &= typConnection.chlHandler.GetMLMessage("clsMasterBatch_11", typConnection.mlpProcessor.FormatNumber(CDbl(NewBCQty), "Round_3"), sUOM) & vbCrLf
                            sCapacityMessage &= typConnection.chlHandler.GetMLMessage("clsMasterBatch_10", typConnection.mlpProcessor.FormatNumber(CDbl(NewBCQtyDown), "Round_3"), sUOM) & vbCrLf
                        End If
                        ' The final question names the product and offers both totals, so the
                        ' answer below chooses between NewBCQty and NewBCQtyDown for this product
                        ' only.
                        sCapacityMessage &= vbCrLf & typConnection.chlHandler.GetMLMessage("clsMasterBatch_13", typProduct.Code, typConnection.mlpProcessor.FormatNumber(CDbl(NewBCQty), "Round_3"), typConnection.mlpProcessor.FormatNumber(CDbl(NewBCQtyDown), "Round_3"), sUOM)


                        Dim eRetVal As MsgBoxResult
                        eRetVal = typConnection.chlHandler.Msg_Handler(sCapacityMessage, MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question + MsgBoxStyle.OkCancel)
                        ' Yes forces the rounded-up total for this product and No forces the
                        ' rounded-down total; both set bOK True. Any other answer clears every
                        ' choice made so far, sets bOK False and stops asking about the remaining
                        ' breaches.
                        If eRetVal = MsgBoxResult.Yes Then

                            Dim typNewBCQty As New clsBatchCard.clsForceBatchQty
                            typNewBCQty.ProductID = lstCapacityBreaches(iCBCount).ProductID
                            typNewBCQty.NewQTY = NewBCQty
                            lstNewBCQty.Add(typNewBCQty)
                            bOK = True
                        ElseIf eRetVal = MsgBoxResult.No Then

                            Dim typNewBCQty As New clsBatchCard.clsForceBatchQty
                            typNewBCQty.ProductID = lstCapacityBreaches(iCBCount).ProductID
                            typNewBCQty.NewQTY = NewBCQtyDown
                            lstNewBCQty.Add(typNewBCQty)
                            bOK = True
                        Else
                            ' Clearing the list means that earlier accepted breaches are dropped
                            ' as well, so the caller gets either every answer or none.
                            bOK = False
                            lstNewBCQty.Clear()
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' An exception leaves bOK as it stood. It is True if the failure came before any
            ' breach was found, for example while the default value was read.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Inserts a row on the VALLATRO_MasterBatch table.
    ''' </summary>
    Public Shared Function InsertVALLATRO_MasterBatch(typVALLATRO_MasterBatch As cls_VALLATRO_MasterBatch, lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), typConnection As IConnectionVars, bWithinTxn As Boolean) As Boolean
        ' Short form for a top-level insert. The master becomes its own top-most batch, and there
        ' is no extra-ID list, no progress controls and no forced quantities.
        Return InsertVALLATRO_MasterBatch(typVALLATRO_MasterBatch, lstUseFormWorkCentres, typConnection, bWithinTxn, Nothing, 0, True)
    End Function

    ''' <summary>
    ''' Inserts a row on the VALLATRO_MasterBatch table.
    ''' </summary>
    Public Shared Function InsertVALLATRO_MasterBatch(typVALLATRO_MasterBatch As cls_VALLATRO_MasterBatch, lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre),
                                                typConnection As IConnectionVars, Optional bWithinTxn As Boolean = False,
                                                         Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing, Optional lTopMostMasterBatchID As Long = 0,
                                                         Optional bThisIsTheTopMostMB As Boolean = False, Optional ByRef prgProgress As LANTAVIA_DX_ProgressBar = Nothing,
                                                         Optional ByRef lblProgress As LANTAVIA_DX_Label = Nothing,
                                                         Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing, Optional iRetryNumber As Integer = 0) As Boolean

        ' Runs the INSERT with a number generated on the server, reads back the identity, and
        ' inserts BatchLines through SaveBatches with bFromUpdate False. It then reads back the
        ' generated BatchNumber. When bWithinTxn is True the caller owns commit, rollback and
        ' deadlock handling, and a failure here just returns False.
        Dim bRetVal As Boolean = False

        Try

            Dim sSQL As String = ""
            Dim eRetVal As TrueFalseErrorType
            If bWithinTxn = False Then
                If Not typConnection.dbcConnector.BeginTransaction Then Return False
            End If

            ' A nested master takes its top-most ID from the caller. The top-most master cannot
            ' know its own ID before the INSERT, so it is stamped after the identity comes back.
            If bThisIsTheTopMostMB = False Then
                typVALLATRO_MasterBatch.TopMostMasterBatchID = lTopMostMasterBatchID
            End If

            ' The number is generated into @BatchNumber in the same SQL batch as the INSERT. The
            ' statement from GetSQL_Insert_VALLATRO_MasterBatch only works appended after this
            ' declaration.
            sSQL = "DECLARE @BatchNumber AS NVarchar(20) "
            ' GenerateNumber returns SQL that yields the next MASTER_BATCH number. It is wrapped
            ' in parentheses and assigned on the server, so the client only learns the number by
            ' reading it back after the insert.
            sSQL &= " SET @BatchNumber = (" &
             clsCommonFunctions.GenerateNumber(typConnection, "MASTER_BATCH") & ")"
            sSQL &= GetSQL_Insert_VALLATRO_MasterBatch(typVALLATRO_MasterBatch, typConnection)
            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bRetVal = True Then
                ' The identity is read straight after the INSERT batch, before any further
                ' statement runs on the connector.
                typVALLATRO_MasterBatch.ID = typConnection.dbcConnector.Identity

                If bThisIsTheTopMostMB = True Then
                    ' The top-most master points at itself. The local lTopMostMasterBatchID is
                    ' updated too, so that SaveBatches stamps the new ID on every card and marks
                    ' the first card as the top-most card.
                    typVALLATRO_MasterBatch.TopMostMasterBatchID = typVALLATRO_MasterBatch.ID
                    lTopMostMasterBatchID = typVALLATRO_MasterBatch.ID
                End If
            End If

            If bRetVal = True Then
                ' bFromUpdate False makes SaveBatches go straight to inserting BatchLines. It
                ' never cancels existing cards for a new master.
                bRetVal = SaveBatches(typVALLATRO_MasterBatch, False, lstUseFormWorkCentres, lTopMostMasterBatchID, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress, lstNewBCQty)
            End If

            Dim dtsCode As DataSet

            If bRetVal = True Then
                ' BatchNumber is reread because it was generated on the server. A missing row
                ' (TrueFalse_TRUE) leaves BatchNumber unchanged while bRetVal stays True; only an
                ' Unexpected result fails the insert.
                dtsCode = typConnection.dbcConnector.GetDataSet("SELECT BatchNumber FROM VALLATRO_MasterBatch WHERE ID = " & typVALLATRO_MasterBatch.ID)
                eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsCode)

                Select Case eRetVal
                    Case TrueFalseErrorType.Unexpected
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        bRetVal = False
                    Case TrueFalseErrorType.TrueFalse_FALSE
                        typVALLATRO_MasterBatch.BatchNumber = dtsCode.Tables(0).Rows(0)("BatchNumber").ToString
                End Select
            End If

            ' Commit, rollback and deadlock retry happen only when this call opened the
            ' transaction itself.
            If bWithinTxn = False Then
                If bRetVal Then bRetVal = typConnection.dbcConnector.CommitTransaction
                If bRetVal = False Then
                    typConnection.dbcConnector.RollbackTransaction()

                    If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                        If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException(), typConnection) Then

                            If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                                ' The retry repeats the whole insert with the same object. ID,
                                ' BatchNumber and TopMostMasterBatchID on the object are assigned
                                ' again by the new attempt.
                                Return InsertVALLATRO_MasterBatch(typVALLATRO_MasterBatch, lstUseFormWorkCentres, typConnection, bWithinTxn, lstExtraMasterBatchIDs, lTopMostMasterBatchID, bThisIsTheTopMostMB, prgProgress, lblProgress, lstNewBCQty, iRetryNumber + 1)
                            Else
                                Return False
                            End If

                        Else

                            typConnection.chlHandler.Err_Handler(
                                System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                typConnection.dbcConnector.GetErrorException(),
                                MsgBoxStyle.Critical)

                            typConnection.dbcConnector.ClearErrorException()
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' An exception rolls back only a transaction this call opened. Inside a caller's
            ' transaction, the rollback is left to the caller.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Writes the child batch cards after the master row has been inserted or updated, inside the
    ''' caller's transaction, and never commits. There are three paths. An update whose children
    ''' have completions resizes the tree in place. Any other update cancels the existing non-NotSet
    ''' cards and then inserts BatchLines again. An insert only inserts BatchLines.
    ''' </summary>
    Private Shared Function SaveBatches(typVALLATRO_MasterBatch As cls_VALLATRO_MasterBatch, bFromUpdate As Boolean, lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre),
                                lTopMostMasterBatchID As Long, typConnection As IConnectionVars, Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing,
                                Optional ByRef prgProgress As LANTAVIA_DX_ProgressBar = Nothing, Optional ByRef lblProgress As LANTAVIA_DX_Label = Nothing,
                                 Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean

        Dim bRetVal As Boolean = True
        Try
            Dim iBatchCount As Integer
            Dim lTopMostBatchCardID As Long
            Dim bMakeThisTheTop As Boolean = False

            ' The resize path keeps completed work. On success the current quantity and notes
            ' become the new originals for the next comparison. On failure both are reset to the
            ' loaded values, so the object matches the row the caller is about to roll back.
            If bFromUpdate And typVALLATRO_MasterBatch._ChildHasAnyCompletions Then
                bRetVal = UpdateChildBatchCards(typVALLATRO_MasterBatch, lstUseFormWorkCentres, lTopMostMasterBatchID, typVALLATRO_MasterBatch._IsForecast, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress, lstNewBCQty)

                'If True then update all the OrigFields

                If bRetVal = True Then
                    typVALLATRO_MasterBatch._OrigQuantity = typVALLATRO_MasterBatch.Quantity
                    typVALLATRO_MasterBatch._OrigNotes = typVALLATRO_MasterBatch.Notes
                Else
                    typVALLATRO_MasterBatch.Quantity = typVALLATRO_MasterBatch._OrigQuantity
                    typVALLATRO_MasterBatch.Notes = typVALLATRO_MasterBatch._OrigNotes
                End If

                ' Returning here means the cancel-and-reinsert path below never runs once a child
                ' has completions.
                Return bRetVal
            End If


            If bFromUpdate Then
                Dim sSQL As String = ""
                ' Cards in NotSet status are left out. Every other card on this master is
                ' cancelled before the lines in BatchLines are inserted again.
                sSQL = "SELECT ID FROM VALLATRO_BatchCard WHERE MasterBatchID = " & typVALLATRO_MasterBatch.ID
                sSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.NotSet, typConnection, ReturnTypes.ID)
                Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                Dim eRetVal As TrueFalseErrorType
                eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Select Case eRetVal
                    Case TrueFalseErrorType.Unexpected
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.TrueFalse_FALSE
                        For iBatch As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                            If lblProgress IsNot Nothing Then
                                lblProgress.Visible = True
                                lblProgress.Text = "Cleaning up batches..."
                                lblProgress.Invalidate()
                                lblProgress.Update()
                            End If
                            'Delete Batch Cards on the master Batch
                            bRetVal = clsBatchCard.CancelBatchCard(CLng(dtsDataset.Tables(0).Rows(iBatch).Item("ID")), True, typConnection, True, typVALLATRO_MasterBatch.ID, prgProgress, lblProgress, False)
                            If bRetVal = False Then
                                Return False
                            End If
                        Next iBatch
                End Select

            End If

            ' The bar counts BatchLines. Invalidate and Update force a repaint because the loop
            ' below runs synchronously on the calling thread.
            If prgProgress IsNot Nothing Then
                prgProgress.Maximum = typVALLATRO_MasterBatch.BatchLines.Length
                prgProgress.Value = 0
                prgProgress.Minimum = 0
                prgProgress.Visible = True

                If lblProgress IsNot Nothing Then
                    lblProgress.Visible = True
                    lblProgress.Text = "Creating batches..."
                    lblProgress.Invalidate()
                    lblProgress.Update()
                End If
            End If

            ' Each card is tied to this master before it is inserted. For a new master, this is
            ' the identity that was just read back.
            For iBatchCount = 0 To typVALLATRO_MasterBatch.BatchLines.Length - 1
                typVALLATRO_MasterBatch.BatchLines(iBatchCount).MasterBatchID = typVALLATRO_MasterBatch.ID
                ' Only the first card of the top-most master is marked as the top card. Its new ID
                ' is then captured in lTopMostBatchCardID and passed to every later insert. This
                ' order matters: the flag is set before the insert and the capture happens after
                ' it, using the same test.
                If iBatchCount = 0 And (typVALLATRO_MasterBatch.ID = lTopMostMasterBatchID) Then
                    bMakeThisTheTop = True
                Else
                    bMakeThisTheTop = False
                End If

                typVALLATRO_MasterBatch.BatchLines(iBatchCount)._TopMostMasterBatchID = lTopMostMasterBatchID
                ' The fifth argument is True when the master sits under a parent card
                ' (_ParentBatchCardID > 0).
                bRetVal = clsBatchCard.InsertVALLATRO_BatchCard(typVALLATRO_MasterBatch.BatchLines(iBatchCount), lstUseFormWorkCentres, typConnection, True, typVALLATRO_MasterBatch._ParentBatchCardID > 0, lstExtraMasterBatchIDs, lTopMostBatchCardID, bMakeThisTheTop, prgProgress, lblProgress, lstNewBCQty)
                If iBatchCount = 0 And (typVALLATRO_MasterBatch.ID = lTopMostMasterBatchID) Then
                    lTopMostBatchCardID = typVALLATRO_MasterBatch.BatchLines(iBatchCount).ID
                End If

                ' The bar moves only when there is more than one card. Its value shows the index
                ' of the card just inserted.
                If prgProgress IsNot Nothing Then
                    If typVALLATRO_MasterBatch.BatchLines.Length > 1 Then
                        prgProgress.Maximum = typVALLATRO_MasterBatch.BatchLines.Length
                        prgProgress.Value = iBatchCount

                        prgProgress.Invalidate()
                        prgProgress.Update()
                    End If

                End If

                ' The loop stops at the first failed insert. Cards already inserted stay in the
                ' caller's transaction until it rolls back.
                If bRetVal = False Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bRetVal = False
        Finally
            ' The Finally block hides the progress controls on every exit, including the early
            ' Returns above.
            If prgProgress IsNot Nothing Then prgProgress.Visible = False
            If lblProgress IsNot Nothing Then lblProgress.Visible = False
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Resizes the cards of a master whose children have completions, without cancelling finished
    ''' work. Each card is classed as changeable or not from its product group flags, its status and
    ''' any stock issues, and changeable cards go through UpdateTopLevelBatchCard. The quantities of
    ''' all cards are summed. Any shortfall against the master quantity is filled with new cards,
    ''' and the master's stored quantity is then set to the total actually reached.
    ''' </summary>
    Public Shared Function UpdateChildBatchCards(typMasterBatch As cls_VALLATRO_MasterBatch, lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre),
                                                lTopMostMasterBatchID As Long, bIsForecast As Boolean, typConnection As IConnectionVars, Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing,
                                                Optional ByRef prgProgress As LANTAVIA_DX_ProgressBar = Nothing, Optional ByRef lblProgress As LANTAVIA_DX_Label = Nothing, Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean

        Dim bRetVal As Boolean = True
        ' When BatchLines is empty, the For Each below leaves this blank card in place, and it
        ' becomes the template for any new cards.
        Dim typBatchCard As New cls_VALLATRO_BatchCard
        Try

            Dim sSQL As String = ""
            Dim bCanChangeQTY As Boolean
            Dim bProductIsRawMaterial As Boolean
            Dim decTotalQty As Decimal = 0

            'Update all lines attached to the Master Batch (plus Create sub batchcards if necessary)
            If prgProgress IsNot Nothing Then
                prgProgress.Maximum = typMasterBatch.BatchLines.Length
                prgProgress.Value = 0
                prgProgress.Minimum = 0
                prgProgress.Visible = True
                If lblProgress IsNot Nothing Then
                    lblProgress.Visible = True
                    lblProgress.Text = "Updating batches..."
                    lblProgress.Invalidate()
                    lblProgress.Update()
                End If
            End If

            'Check Each Batch 
            For Each typBatchCard In typMasterBatch.BatchLines

                ' The product group ID is looked up only once and kept on the card object for
                ' later passes.
                If typBatchCard._ProductGroupID = 0 Then
                    typBatchCard._ProductGroupID = clsProduct.GetProductGroupID(typBatchCard.ProductID, typConnection)
                End If

                bCanChangeQTY = False
                ' A product counts as raw material when its group's FlagField2 or FlagField4
                ' parameter equals 1. FlagField4 is read only when FlagField2 is not set.
                bProductIsRawMaterial = CDbl(clsParamVar.GetValue(typConnection, "PRODUCT_GROUP", ReturnTypes.ID, typBatchCard._ProductGroupID, ReturnTypes.FlagField2, False, False)) = 1
                If bProductIsRawMaterial = False Then
                    bProductIsRawMaterial = CDbl(clsParamVar.GetValue(typConnection, "PRODUCT_GROUP", ReturnTypes.ID, typBatchCard._ProductGroupID, ReturnTypes.FlagField4, False, False)) = 1
                End If


                ' InProgress and Completed cards keep their quantity. Forecast cards can always
                ' change. Any other status can change for raw materials, or for other products
                ' only while no stock has been issued.
                Select Case clsParamVar.GetEnum(typConnection, "BATCH_CARD_STATUS", typBatchCard.StatusID)
                    Case eBatchCardStatus.InProgress, eBatchCardStatus.Completed
                        bCanChangeQTY = False
                    Case eBatchCardStatus.Forecast
                        bCanChangeQTY = True
                    Case Else
                        If bProductIsRawMaterial = True Then
                            bCanChangeQTY = True
                        Else
                            'If it has no Material issue then it is OK to change it....
                            Select Case clsBatchCard.HasBatchCardHadStockIssued(typBatchCard.ID, typConnection)
                                ' An Unexpected answer abandons the whole update. TrueFalse_TRUE
                                ' (stock issued) leaves bCanChangeQTY False, so that card keeps
                                ' its quantity.
                                Case TrueFalseErrorType.Unexpected
                                    Return False
                                Case TrueFalseErrorType.TrueFalse_FALSE
                                    bCanChangeQTY = True
                            End Select
                        End If
                End Select

                If prgProgress IsNot Nothing Then
                    prgProgress.Increment(1)
                    prgProgress.Invalidate()
                    prgProgress.Update()
                End If


                'Update all the Batch Cards and LINES
                If bCanChangeQTY Then
                    ' The card is reloaded and rewritten with its lines and commitments. When it
                    ' builds sub-batches, the change also cascades into its children.
                    bRetVal = UpdateTopLevelBatchCard(typBatchCard, lstUseFormWorkCentres, lTopMostMasterBatchID, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress, lstNewBCQty)
                    'Apply to All Levels Below Avoids the Quantity to be changed on lower levels
                    If bRetVal = False Then
                        Return False
                    End If
                End If

                ' Every card adds the Quantity held on its line object, whether it changed or not.
                ' Fixed cards therefore count at their current size when the shortfall is worked
                ' out.
                decTotalQty += typBatchCard.Quantity

            Next typBatchCard

            'If the Top level qty has increased then either add the missing qty to any batchcard
            'or create a new batch.

            Dim dtvWastage As New DataView

            ' Wastage lines are loaded only when new cards will be created to fill a shortfall.
            If decTotalQty < typMasterBatch.Quantity Then
                dtvWastage = clsVALLATRO_Wastage.GetVALLATRO_WastageLinesForFormula_Cached(typMasterBatch.FormulaID, typConnection)
            End If

            ' The loop compares at 2 decimals, so tiny rounding gaps do not create cards. Each
            ' pass reuses typBatchCard, the last line object from the For Each, as the template
            ' for a new card. That line object is overwritten. Example: master 1000 with cards
            ' summing 800 asks for a new card of 200.
            While gcmlFunction.RoundNumber(decTotalQty, 2) < gcmlFunction.RoundNumber(typMasterBatch.Quantity, 2)
                clsCommonFunctions.DebugWriteline("Create new BC for increased Qty", "D:\AzureDevopsAgent\_work\3\s\DBStructure\VALLATRO\Master Batch\clsMasterBatch.vb", 590, "UpdateChildBatchCards")
                typBatchCard.Quantity = typMasterBatch.Quantity - decTotalQty
                typBatchCard.QtyCompleted = 0
                ' ID 0 makes UpdateChildBatchCard insert a new card rather than update the card
                ' this object came from. The status follows the master's forecast flag.
                typBatchCard.ID = 0
                If typMasterBatch._IsForecast Then
                    typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.FORECAST, typConnection, ReturnTypes.ID)
                Else
                    typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.SCHEDULED, typConnection, ReturnTypes.ID)
                End If

                ' Creating a master is not allowed here. A request larger than one work-centre
                ' batch is therefore capped to one batch per pass, and the loop keeps adding cards
                ' until the remainder is covered.
                bRetVal = UpdateChildBatchCard(typBatchCard, typBatchCard._CreateSubBatches, dtvWastage,
                                                lstUseFormWorkCentres, False, bIsForecast, typConnection, lstExtraMasterBatchIDs, lTopMostMasterBatchID,
                                                0, prgProgress, lblProgress, lstNewBCQty)

                If bRetVal = False Then
                    Return False
                End If

                decTotalQty += typBatchCard.Quantity
            End While


            ' If the rounded totals still differ, the master is rewritten to the real total,
            ' rounded to 3 decimals above 10 and to 4 decimals at 10 or below. Example: a master
            ' set to 1000 whose fixed card holds 600 while the changeable card was given 450 is
            ' rewritten as 1050.
            If bRetVal AndAlso gcmlFunction.RoundNumber(typMasterBatch.Quantity, 2) <> gcmlFunction.RoundNumber(decTotalQty, 2) Then
                If decTotalQty > 10 Then
                    typMasterBatch.Quantity = gcmlFunction.RoundNumber(decTotalQty, 3)
                Else
                    typMasterBatch.Quantity = gcmlFunction.RoundNumber(decTotalQty, 4)
                End If

                ' This direct UPDATE runs in the caller's transaction and changes Quantity only.
                ' It does not set LastUpdated or LastUserID.
                sSQL = "UPDATE VALLATRO_MasterBatch "
                sSQL &= " SET Quantity = " & typMasterBatch.Quantity
                sSQL &= " WHERE ID = " & typMasterBatch.ID
                bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            bRetVal = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If prgProgress IsNot Nothing Then prgProgress.Visible = False
            If lblProgress IsNot Nothing Then lblProgress.Visible = False
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Applies a requested quantity to one existing card. It reloads the card from the database,
    ''' copies the requested quantity and sub-batch flags onto it, and rolls back its stock
    ''' commitments. It then writes the card and its lines and reapplies the commitments. Finally,
    ''' it cascades to the card's children when _CreateSubBatches is set.
    ''' </summary>
    Private Shared Function UpdateTopLevelBatchCard(typBatchCard As cls_VALLATRO_BatchCard, lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre),
                                                   lTopMostMasterBatchID As Long, typConnection As IConnectionVars,
                                                   Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing,
                                                   Optional ByRef prgProgress As LANTAVIA_DX_ProgressBar = Nothing, Optional ByRef lblProgress As LANTAVIA_DX_Label = Nothing, Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean

        Dim bRetVal As Boolean

        Try
            Dim sSQL As String = ""
            ' The work is done on a fresh copy from the database. Status, warehouse and dates
            ' therefore come from the stored row, and only the fields copied below come from the
            ' caller's object.
            Dim typCurrBatchCard As cls_VALLATRO_BatchCard = clsBatchCard.GetVALLATRO_BatchCard(typBatchCard.ID, typConnection, True, False)
            clsCommonFunctions.DebugWriteline("Updating " & typCurrBatchCard.BatchNumber, "D:\AzureDevopsAgent\_work\3\s\DBStructure\VALLATRO\Master Batch\clsMasterBatch.vb", 651, "UpdateTopLevelBatchCard")

            ' A quantity below what has already been completed is refused with a message. Exit Try
            ' returns bRetVal, which is still False.
            If typBatchCard.Quantity < typCurrBatchCard.QtyCompleted Then
                typConnection.chlHandler.MLMsg_Handler("Cannot change to less than the amount already completed", MsgBoxStyle.Exclamation)
                Exit Try
            End If

            typCurrBatchCard._CreateSubBatches = typBatchCard._CreateSubBatches
            typCurrBatchCard._CreateAllLevels = typBatchCard._CreateAllLevels
            ' The stored quantity is kept in _OldQuantity before it is overwritten, so code that
            ' compares Quantity with _OldQuantity can tell a decrease from an increase.
            typCurrBatchCard._OldQuantity = typCurrBatchCard.Quantity
            typCurrBatchCard.Quantity = typBatchCard.Quantity
            typCurrBatchCard.FormulaQty = typBatchCard.FormulaQty
            typCurrBatchCard._UpdateAllChildren = False

            clsCommonFunctions.DebugWriteline("Updating " & typCurrBatchCard.BatchNumber & " with Qty " & typCurrBatchCard.Quantity, "D:\AzureDevopsAgent\_work\3\s\DBStructure\VALLATRO\Master Batch\clsMasterBatch.vb", 671, "UpdateTopLevelBatchCard")

            ' Commitments are rolled back before the card and lines are saved and reapplied
            ' afterwards. Each step runs only if the one before it succeeded, and the first False
            ' is returned for the caller to roll back.
            bRetVal = clsBatchCard.RollbackCommitments(typCurrBatchCard.ID, typCurrBatchCard.WarehouseID, False, typConnection)

            If bRetVal = True Then
                sSQL = clsBatchCard.GetSQL_Update_VALLATRO_BatchCard(typCurrBatchCard, "", typConnection)
                bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bRetVal = True Then
                bRetVal = clsBatchCardLine.SaveBatchCardLines(typCurrBatchCard, typConnection)
            End If

            If bRetVal = True Then
                bRetVal = clsBatchCard.ReApplyCommittments(typCurrBatchCard.ID, False, typCurrBatchCard.WarehouseID, typConnection)
            End If

            'Check the _ChildCreateLevels flag and update children if necessary

            If bRetVal = True And typCurrBatchCard._CreateSubBatches Then
                ' Forecast and Pending both count as forecast for the cascade, so children created
                ' below it get Forecast status.
                Dim bForecast As Boolean = False
                Select Case typCurrBatchCard.StatusID
                    Case clsBatchCardStatusVar.GetValue(eBatchCardStatus.FORECAST, typConnection, ReturnTypes.ID), clsBatchCardStatusVar.GetValue(eBatchCardStatus.PENDING, typConnection, ReturnTypes.ID)

                        bForecast = True
                End Select

                ' The card itself becomes the parent for the private overload, together with its
                ' _CreateAllLevels flag.
                bRetVal = UpdateChildBatchCards(typCurrBatchCard, lstUseFormWorkCentres, lTopMostMasterBatchID, typCurrBatchCard._CreateAllLevels, bForecast, typConnection, prgProgress, lblProgress, lstExtraMasterBatchIDs, lstNewBCQty)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Updates a row on the VALLATRO_BatchCard table. All lines below this batch are also updated with the factor applied to this level.
    ''' </summary>
    Private Shared Function UpdateChildBatchCards(typParentBatch As cls_VALLATRO_BatchCard, lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre),
                                                 lTopMostMasterBatchID As Long, bCreateAllLevels As Boolean, bIsForecast As Boolean, typConnection As IConnectionVars, Optional ByRef prgProgress As LANTAVIA_DX_ProgressBar = Nothing, Optional ByRef lblProgress As LANTAVIA_DX_Label = Nothing,
                                                 Optional ByRef lstExtraMasterBatchIDs As List(Of Long) = Nothing, Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean
        ' Recomputes the live children of one parent card. Children on the same master as the
        ' parent are resized or split directly. Children on other masters are handled by reloading
        ' that master and running the public UpdateChildBatchCards on it. A parent with no live
        ' children returns True.
        Dim bRetVal As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim dtsChildBatchCards As DataSet
            Dim lstChildBatchCards As New List(Of cls_VALLATRO_BatchCard)
            Dim lstChildMasterBatchIDs As New List(Of Long)
            Dim lMasterBatchID As Long
            Dim lStatusID As Long = -1


            'Check if there are any current child batchcards
            Dim lCancelStatusID As Long = clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", eBatchCardStatus.Cancelled)
            ' Cancelled children are left out, so they are neither resized nor counted.
            sSQL = clsBatchCard.GetSQL_VALLATRO_BatchCard(typConnection, "WHERE BC.ParentBatchCardID = " & typParentBatch.ID & " AND BC.StatusID <> " & lCancelStatusID)

            dtsChildBatchCards = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsChildBatchCards)

                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.TrueFalse_TRUE
                    ' No child batch cards based on this parent.
                    Return True

                Case TrueFalseErrorType.TrueFalse_FALSE
                    'Create a single batch card object for each batch card
                    lstChildBatchCards.Clear()
                    lstChildMasterBatchIDs.Clear()


                    'For each batch card - if it is linked to this parent then make a child batch
                    'if it is linked to a parent master batch that also has a parent batch then add the lines to that master
                    For Each drvBCRow As DataRowView In dtsChildBatchCards.Tables(0).DefaultView
                        Dim typBatch As cls_VALLATRO_BatchCard = Nothing
                        ' The child's master decides how it is handled. Rows whose MasterBatchID
                        ' is 0 fall into neither branch and are skipped.
                        lMasterBatchID = drvBCRow("MasterBatchID")

                        If lMasterBatchID = typParentBatch.MasterBatchID Then
                            typBatch = clsBatchCard.GetVALLATRO_BatchCard(drvBCRow("ID"), typConnection, True, False)

                            lstChildBatchCards.Add(typBatch)
                        ElseIf lMasterBatchID > 0 Then
                            ' Each child master is added only once, even when several of its cards
                            ' hang off this parent.
                            If Not lstChildMasterBatchIDs.Contains(lMasterBatchID) Then
                                lstChildMasterBatchIDs.Add(lMasterBatchID)

                            End If
                        End If


                    Next

                    ' FormulaQty becomes the parent quantity in the formula's unit. It is copied
                    ' directly when the product's alternative unit matches the formula unit, and
                    ' otherwise converted and rounded to 2 decimals. It is set before the child
                    ' totals below are requested from this parent object.
                    If clsProdAltUOM.GetProdAltUOM(typConnection, lStatusID, typParentBatch.ProductID, typParentBatch.UOMID).UOMID = typParentBatch.Formula.UOMID Then
                        typParentBatch.FormulaQty = typParentBatch.Quantity
                    Else
                        typParentBatch.FormulaQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typParentBatch.UOMID, typParentBatch.Formula.UOMID, typParentBatch.ProductID, typParentBatch.Quantity, typConnection)
                        typParentBatch.FormulaQty = gcmlFunction.RoundNumber(typParentBatch.FormulaQty, 2)
                    End If

                    ' The wastage lines for the parent's formula are fetched once from the cache
                    ' and shared by every child.
                    Dim dtvWastage As DataView = clsVALLATRO_Wastage.GetVALLATRO_WastageLinesForFormula_Cached(typParentBatch.FormulaID, typConnection)
                    'Process each batch card line
                    For Each typBatchCard As cls_VALLATRO_BatchCard In lstChildBatchCards

                        Dim dcmChildBCQty As Decimal = 0

                        ' The required total for this child's product and formula comes from
                        ' GetChildTotalBatchQty. It is given the parent and any forced quantities
                        ' from lstNewBCQty.
                        dcmChildBCQty = clsBatchCard.GetChildTotalBatchQty(typParentBatch, typBatchCard.ProductID, typBatchCard.FormulaID, typConnection, lstNewBCQty)
                        typBatchCard.Quantity = dcmChildBCQty

                        ' Creating a master is allowed here. If the required total needs several
                        ' work-centre batches, the card is replaced by a new master batch instead
                        ' of being resized.
                        bRetVal = UpdateChildBatchCard(typBatchCard, bCreateAllLevels, dtvWastage,
                                                       lstUseFormWorkCentres, True, bIsForecast, typConnection, lstExtraMasterBatchIDs, lTopMostMasterBatchID,
                                                       Nothing, prgProgress, lblProgress, lstNewBCQty)

                        ' UpdateChildBatchCard leaves in Quantity what it actually placed: one
                        ' batch size, the raised completed quantity, or 0 when cancelled. The
                        ' remainder drives the loop below.
                        dcmChildBCQty -= typBatchCard.Quantity
                        'There may be a full batch remaining - so call UpdateChildBatchCard again if there is.
                        While bRetVal AndAlso Math.Round(dcmChildBCQty, 2) > 0
                            ' Each extra pass turns the same object into a new card. ID 0 forces
                            ' an insert, completions are reset, and the number is built from the
                            ' parent's original number and the child level. Example: a required
                            ' 100.05 on a fixed batch size of 100 places 100, leaving 0.05, which
                            ' rounds above 0, so one more pass runs.
                            typBatchCard.ID = 0
                            typBatchCard.Quantity = dcmChildBCQty
                            typBatchCard.QtyCompleted = 0
                            typBatchCard.BatchNumber = typParentBatch._OrigBatchNumber & "-" & typBatchCard._ChildLevel
                            If bIsForecast Then
                                typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.FORECAST, typConnection, ReturnTypes.ID)
                            Else
                                typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.SCHEDULED, typConnection, ReturnTypes.ID)
                            End If

                            bRetVal = UpdateChildBatchCard(typBatchCard, bCreateAllLevels, dtvWastage,
                                                                      lstUseFormWorkCentres, True, bIsForecast, typConnection, lstExtraMasterBatchIDs, lTopMostMasterBatchID,
                                                                      Nothing, prgProgress, lblProgress, lstNewBCQty)

                            dcmChildBCQty -= typBatchCard.Quantity
                        End While


                        ' The failure check comes after the remainder loop, because the loop
                        ' condition already stops on a False result.
                        If bRetVal = False Then
                            Return False
                        End If

                    Next typBatchCard

                    'Process Child Batch Card Masters
                    For Each lMBID As Long In lstChildMasterBatchIDs
                        ' Each child master is reloaded with its lines, and its parent card is
                        ' fetched to work out the quantity it should now hold. The public routine
                        ' then resizes or adds that master's own cards.
                        Dim typChildBCMaster As cls_VALLATRO_MasterBatch = GetVALLATRO_MasterBatch(lMBID, typConnection, True)
                        Dim typChildParentBatchCard As cls_VALLATRO_BatchCard = clsBatchCard.GetVALLATRO_BatchCard(typChildBCMaster._ParentBatchCardID, typConnection, True, False)
                        typChildBCMaster.Quantity = clsBatchCard.GetChildTotalBatchQty(typChildParentBatchCard, typChildBCMaster.ProductID, typChildBCMaster.FormulaID, typConnection, lstNewBCQty)

                        bRetVal = UpdateChildBatchCards(typChildBCMaster, lstUseFormWorkCentres, lTopMostMasterBatchID, bIsForecast, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress, lstNewBCQty)

                        If bRetVal = False Then
                            Return False
                        End If
                    Next

            End Select

            ' Reaching this line means every child and child master succeeded, because each
            ' failure returned earlier.
            bRetVal = True

        Catch ex As Exception
            bRetVal = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return bRetVal

    End Function

    ''' <summary>
    ''' Changes quantitys, recalculates the dates on the BatchCard
    ''' </summary>
    Private Shared Function UpdateChildBatchCard(ByRef typBatchCard As cls_VALLATRO_BatchCard, bCreateSubLevels As Boolean,
                                                dtvWastage As DataView,
                                                lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), bAllowCreationOfMasterBatch As Boolean, bIsForecast As Boolean, typConnection As IConnectionVars,
                                                Optional lstExtraMasterBatchIDs As List(Of Long) = Nothing, Optional ByVal lTopMostMasterBatchID As Long = 0, Optional ByVal lTopMostBatchCardID As Long = 0,
                                                Optional ByRef prgProgress As LANTAVIA_DX_ProgressBar = Nothing, Optional ByRef lblProgress As LANTAVIA_DX_Label = Nothing, Optional lstNewBCQty As List(Of clsBatchCard.clsForceBatchQty) = Nothing) As Boolean

        ' Sizes one child card against its formula's work centre and then does one of four things:
        ' insert, update, cancel, or replace it with a new master batch. After that it recurses
        ' into the card's own children. The work centre comes from the caller's list first and
        ' then from the formula default. With neither, the user gets a message and the method
        ' returns False.
        Dim bRetVal As Boolean = False
        Dim lFMWorkCentreID As Long
        Try

            Dim bCancelled As Boolean = False
            Dim dcmCurrQty, dcmQty As Decimal
            Dim iQuantity As Integer
            Dim typVALLATRO_FMWorkCentre As cls_VALLATRO_FMWorkCentre = Nothing
            Dim lStatusID As Long = -1

            ' Rules for a decrease: a card cut to 0 with nothing completed is marked for
            ' cancelling, and a card cut below its completed quantity is raised back to
            ' QtyCompleted. Increases are kept as requested.
            If typBatchCard.Quantity <= typBatchCard._OldQuantity Then
                If typBatchCard.Quantity = 0 And typBatchCard.QtyCompleted = 0 Then
                    bCancelled = True
                ElseIf typBatchCard.Quantity < typBatchCard.QtyCompleted Then
                    typBatchCard.Quantity = typBatchCard.QtyCompleted
                End If
            End If

            If lstUseFormWorkCentres IsNot Nothing Then
                'Get the first default work centre from the list for this Formula
                'There can at most only be one
                typVALLATRO_FMWorkCentre = clsFMWorkCentre.GetFMWCListItem(typBatchCard.FormulaID, lstUseFormWorkCentres, typConnection)

                If typVALLATRO_FMWorkCentre IsNot Nothing Then
                    lFMWorkCentreID = typVALLATRO_FMWorkCentre.ID
                End If
            End If

            If lFMWorkCentreID = 0 Then
                'Get the default Work Centre for it
                lFMWorkCentreID = clsFMWorkCentre.GetFMWorkCentreID(typBatchCard.FormulaID, typConnection)
                typVALLATRO_FMWorkCentre = clsFMWorkCentre.GetVALLATRO_FMWorkCentre(lFMWorkCentreID, typConnection, False)

            End If

            If lFMWorkCentreID = 0 Then
                'Can't process without a work centre
                'This if for formulas without a BOM
                Dim typFormula As New clsFormula
                Dim sCode As String = ""
                ' GetDetails is called only to fetch the formula code shown in the message.
                typFormula.GetDetails(typBatchCard.FormulaID, sCode, "", "", "", eSearchField.ID, typConnection.chlHandler)
                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_4", MsgBoxStyle.Exclamation, sCode)
                Return False

            End If

            typBatchCard.FMWorkCentreID = lFMWorkCentreID
            typBatchCard.FMWorkCentre = CType(typVALLATRO_FMWorkCentre.Clone, cls_VALLATRO_FMWorkCentre)

            ' The work centre's MaxQuantity is converted from its capacity unit into the card's
            ' unit, so all the batch arithmetic below is done in the card's unit.
            Dim decWorkCentreCapUOM As Decimal = clsUnitOfMeasure.GetUnitOfMeasureQty(typVALLATRO_FMWorkCentre.CapacityUOMID, typBatchCard.UOMID, typBatchCard.ProductID, typVALLATRO_FMWorkCentre.MaxQuantity, typConnection)


            clsProduct.GetProduct(typConnection, typBatchCard.ProductID, False, True)
            clsProdAltUOM.GetProdAltUOM(typConnection, lStatusID, typBatchCard.ProductID, typBatchCard.UOMID)

            ' The formula's default procedure is used only if a new master batch is created below.
            Dim typProcedure As cls_VALLATRO_Procedure = clsProcedure.GetVALLATRO_Procedure_Cached("WHERE FormulaID = " & typBatchCard.FormulaID & " AND DefaultEntry = " & YesNoType.Yes, typConnection, False)

            dcmQty = CDec(typBatchCard.Quantity)
            dcmCurrQty = dcmQty

            Dim dcmRemainder As Decimal
            ' Fixed-size work centre (Min = Max > 0): the batch count is quantity ÷ capacity,
            ' rounded. It goes up by one when the leftover is over 0.1 and the rounding went down,
            ' and each batch is exactly the capacity. Example: 130 at capacity 100 rounds to 1,
            ' leftover 30, and 1 < 1.3, so there are 2 batches of 100.
            If typVALLATRO_FMWorkCentre.MinQuantity = typVALLATRO_FMWorkCentre.MaxQuantity And typVALLATRO_FMWorkCentre.MinQuantity > 0 Then
                'Exactly one batch size
                'Get number of batches to make
                iQuantity = CInt(gcmlFunction.RoundNumber(dcmQty / decWorkCentreCapUOM, 0))
                dcmRemainder = dcmQty Mod decWorkCentreCapUOM
                clsCommonFunctions.DebugWriteline(dcmRemainder.ToString, "D:\AzureDevopsAgent\_work\3\s\DBStructure\VALLATRO\Master Batch\clsMasterBatch.vb", 944, "UpdateChildBatchCard")

                dcmRemainder = dcmQty Mod decWorkCentreCapUOM
                ' A leftover of more than half a batch (and more than 1) is measured as the
                ' distance up to the next full batch instead.
                If dcmRemainder > decWorkCentreCapUOM / 2 And dcmRemainder > 1 Then
                    dcmRemainder = decWorkCentreCapUOM - dcmRemainder
                End If

                If dcmRemainder > 0.1 And iQuantity < dcmQty / decWorkCentreCapUOM Then
                    iQuantity += 1
                End If
                dcmCurrQty = decWorkCentreCapUOM

            ElseIf dcmQty > decWorkCentreCapUOM And typVALLATRO_FMWorkCentre.MaxQuantity > 0 Then
                ' Variable work centre with a positive maximum that the quantity exceeds: the
                ' count is rounded up and the quantity split evenly. Example: 230 at capacity 100
                ' rounds to 2, and 2 < 2.3 gives 3 batches of 76.6667, stored as 76.667.
                iQuantity = CInt(gcmlFunction.RoundNumber(dcmQty / decWorkCentreCapUOM, 0))
                If iQuantity < dcmQty / decWorkCentreCapUOM Then
                    iQuantity += 1
                End If
                dcmCurrQty = dcmQty / iQuantity

            Else
                ' A quantity within capacity, or a work centre with no maximum, stays one card at
                ' the requested size.
                iQuantity = 1
            End If

            ' The per-batch quantity is rounded to 3 decimals above 10 and to 4 decimals at 10 or
            ' below, the same rule used for master totals.
            If dcmCurrQty > 10 Then
                dcmCurrQty = gcmlFunction.RoundNumber(dcmCurrQty, 3)
            Else
                dcmCurrQty = gcmlFunction.RoundNumber(dcmCurrQty, 4)
            End If

            ' Several batches with creation allowed: a new master batch takes the whole unrounded
            ' quantity and the current card is cancelled. The new master is inserted with an empty
            ' BatchLines, so no cards are created under it here.
            If iQuantity > 1 And bAllowCreationOfMasterBatch Then
                clsCommonFunctions.DebugWriteline("Hmmmmm need a Master Batch card?", "D:\AzureDevopsAgent\_work\3\s\DBStructure\VALLATRO\Master Batch\clsMasterBatch.vb", 969, "UpdateChildBatchCard")
                Dim typNewMasterBatch As New cls_VALLATRO_MasterBatch
                typNewMasterBatch.ProductID = typBatchCard.ProductID
                typNewMasterBatch.FormulaID = typBatchCard.FormulaID
                typNewMasterBatch.FMWorkCentreID = typVALLATRO_FMWorkCentre.ID
                typNewMasterBatch.ScheduleStartDate = Now
                typNewMasterBatch.Quantity = dcmQty

                typNewMasterBatch.ProcedureID = typProcedure.ID
                typNewMasterBatch.UOMID = typBatchCard.UOMID

                ' The new master's status follows the card: Forecast, Pending, Extra when the
                ' caller is collecting extra master IDs, and Scheduled otherwise.
                If typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.FORECAST, typConnection, ReturnTypes.ID) Then
                    typNewMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Forecast)
                ElseIf typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.PENDING, typConnection, ReturnTypes.ID) Then
                    typNewMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.PENDING)
                ElseIf lstExtraMasterBatchIDs IsNot Nothing Then
                    typNewMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.EXTRA)
                Else
                    typNewMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Scheduled)
                End If

                ReDim typNewMasterBatch.BatchLines(-1)

                ' bWithinTxn True means the insert neither commits nor retries. It inherits
                ' lTopMostMasterBatchID instead of becoming a top-most master itself.
                bRetVal = InsertVALLATRO_MasterBatch(typNewMasterBatch, lstUseFormWorkCentres, typConnection, True, lstExtraMasterBatchIDs, lTopMostMasterBatchID, False)

                If lstExtraMasterBatchIDs IsNot Nothing Then
                    lstExtraMasterBatchIDs.Add(typNewMasterBatch.ID)
                End If

                If bRetVal = False Then
                    Exit Try
                End If

                'The Batch card should be deleted 
                bRetVal = clsBatchCard.CancelBatchCard(typBatchCard.ID, True, typConnection, False, 0, Nothing, Nothing, False)
                Exit Try

            Else
                ' Single-card path: the card takes the rounded per-batch size. When master
                ' creation is not allowed, this caps an oversized request to one batch and leaves
                ' the caller to loop for the rest.
                typBatchCard.Quantity = CDbl(dcmCurrQty)

                ' A cancelled card reports Quantity 0, so the caller's remainder sum treats it as
                ' placing nothing.
                If bCancelled Then
                    clsCommonFunctions.DebugWriteline("Cancelling " & typBatchCard.BatchNumber & " with Qty " & typBatchCard.Quantity, "D:\AzureDevopsAgent\_work\3\s\DBStructure\VALLATRO\Master Batch\clsMasterBatch.vb", 1017, "UpdateChildBatchCard")

                    bRetVal = clsBatchCard.CancelBatchCard(typBatchCard.ID, True, typConnection, False, 0, Nothing, Nothing, False)
                    typBatchCard.Quantity = 0
                ElseIf typBatchCard.ID = 0 Then
                    clsCommonFunctions.DebugWriteline("Inserting " & typBatchCard.BatchNumber & " with Qty " & typBatchCard.Quantity, "D:\AzureDevopsAgent\_work\3\s\DBStructure\VALLATRO\Master Batch\clsMasterBatch.vb", 1022, "UpdateChildBatchCard")
                    typBatchCard._CreateSubBatches = False
                    typBatchCard.QtyCompleted = 0
                    typBatchCard.Notes = typBatchCard.Notes
                    typBatchCard.BatchNumber = typBatchCard._OrigBatchNumber & "-" & typBatchCard._ChildLevel
                    bRetVal = clsBatchCard.InsertVALLATRO_BatchCard(typBatchCard, lstUseFormWorkCentres, typConnection, True, True, lstExtraMasterBatchIDs, 0, False, prgProgress, lblProgress, lstNewBCQty)
                Else
                    clsCommonFunctions.DebugWriteline("Updating " & typBatchCard.BatchNumber & " with Qty " & typBatchCard.Quantity, "D:\AzureDevopsAgent\_work\3\s\DBStructure\VALLATRO\Master Batch\clsMasterBatch.vb", 1032, "UpdateChildBatchCard")
                    ' For an existing card, FormulaQty is set equal to Quantity before the update
                    ' is written.
                    typBatchCard.FormulaQty = typBatchCard.Quantity
                    bRetVal = clsBatchCard.UpdateVALLATRO_BatchCard(typBatchCard, lstUseFormWorkCentres, typConnection, prgProgress, lblProgress, True, False)
                End If
            End If

            ' The recursion into this card's children runs after an insert, update or cancel,
            ' using the card's _CreateAllLevels flag. It ends at cards that have no live children.
            If bRetVal = True Then
                bRetVal = UpdateChildBatchCards(typBatchCard, lstUseFormWorkCentres, lTopMostMasterBatchID, typBatchCard._CreateAllLevels, bIsForecast, typConnection, prgProgress, lblProgress, lstExtraMasterBatchIDs)
            End If

        Catch ex As Exception
            bRetVal = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal

    End Function


    ''' <summary>
    ''' Changes the status of a Master Batch
    ''' </summary>
    Public Shared Function ChangeStatus(lMasterBatchID As Long, eStatus As eMasterBatchStatus, typConnection As IConnectionVars, Optional bMasterBatchResult As Boolean = False) As Boolean

        ' Sets StatusID to the MASTER_BATCH_STATUS parameter ID for eStatus. bMasterBatchResult
        ' True means the caller already holds a transaction, so nothing is begun, committed or
        ' rolled back here.
        Dim bRetVal As Boolean = False

        Try

            Dim sSQL As String = ""


            ' An ID of 0 returns False without touching the database.
            If lMasterBatchID = 0 Then Exit Try

            If Not bMasterBatchResult Then
                'Add transaction
                bRetVal = typConnection.dbcConnector.BeginTransaction
                If bRetVal = False Then Return bRetVal
            End If

            sSQL = GetSQL_UpdateMasterBatchStatus(lMasterBatchID, eStatus, typConnection)
            clsCommonFunctions.DebugWriteline(sSQL, "D:\AzureDevopsAgent\_work\3\s\DBStructure\VALLATRO\Master Batch\clsMasterBatch.vb", 1068, "ChangeStatus")
            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bRetVal = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

            If bRetVal AndAlso Not bMasterBatchResult Then
                bRetVal = typConnection.dbcConnector.CommitTransaction
            End If

            If bRetVal = False Then
                If Not bMasterBatchResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                End If

                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                        typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            bRetVal = False
            If Not bMasterBatchResult Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Fills sJoinedIDString with the comma-separated IDs in the first column of the first row
    ''' returned by VALLATRO_MasterBatchGetSubBatches. Returns False for an ID of 0 or below, for no
    ''' rows, or for an empty list, leaving sJoinedIDString empty. Callers splice the string
    ''' straight into IN (...) lists, so a False result must stop them.
    ''' </summary>
    Public Shared Function GetAllChildBatchCardIDs(lMasterBatchID As Long, ByRef sJoinedIDString As String, typConnection As IConnectionVars) As Boolean
        Dim bRetVal As Boolean = False


        Try

            Dim sSQL As String = ""
            sJoinedIDString = ""
            If lMasterBatchID <= 0 Then Return False
            ' The stored procedure is expected to return one row whose first column holds the
            ' comma-separated IDs of the descendant cards.
            sSQL = "EXEC VALLATRO_MasterBatchGetSubBatches " & lMasterBatchID.ToString
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eRetVal As TrueFalseErrorType

            eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eRetVal

                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Unexpected and empty results both leave by Exit Try, so they skip the line
                    ' that sets bRetVal True.
                    Exit Try

                Case TrueFalseErrorType.TrueFalse_TRUE
                    'There are no records in the Dataset.
                    Exit Try

                Case TrueFalseErrorType.TrueFalse_FALSE

                    ' The first row's value is assigned straight to a String. A null there throws
                    ' and is handled by the Catch, so the result is False.
                    Dim sfirstcolumn As String = dtsDataset.Tables(0).DefaultView(0)(0)
                    Dim sSecondCOlumn As String = dtsDataset.Tables(0).DefaultView(0)(1)
                    Dim arrBatchIDsFirstCol() As String = sfirstcolumn.Split(",")
                    Dim arrBatchIDsSecondCol() As String = sSecondCOlumn.Split(",")

                    ' Splitting an empty string gives one empty element, and that is how an empty
                    ' list is recognised.
                    If arrBatchIDsFirstCol.Length = 1 And arrBatchIDsFirstCol(0).Length = 0 Then
                        Return False
                    End If

                    sJoinedIDString = sfirstcolumn

            End Select

            bRetVal = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal

    End Function

    ''' <summary>
    ''' Turns the joined ID string into a Long array with one element per comma-separated part. Val
    ''' tolerates surrounding spaces and yields 0 for a non-numeric part. On a False result,
    ''' alBatchCardID is left as the caller passed it.
    ''' </summary>
    Public Shared Function GetAllChildBatchCardIDs(typMasterBatch As cls_VALLATRO_MasterBatch, ByRef alBatchCardID() As Long, typConnection As IConnectionVars) As Boolean
        Dim bRetVal As Boolean = False

        Try

            'This is so that it can support the flags in MasterBatch
            'Pass those values in typMasterBatch....when it calls this call
            Dim sJoinedIDString As String = ""
            bRetVal = GetAllChildBatchCardIDs(typMasterBatch.ID, sJoinedIDString, typConnection)
            If bRetVal Then
                Dim arrBatchIDs() As String = sJoinedIDString.Split(",")
                ReDim alBatchCardID(arrBatchIDs.Count - 1)

                For i As Integer = 0 To arrBatchIDs.Count - 1
                    alBatchCardID(i) = CLng(Val(arrBatchIDs(i)))
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal

    End Function

    Public Shared Function ChangeStatusOnSubBatchCards(lMasterBatchID As Long, eNewBCStatus As eBatchCardStatus, typConnection As IConnectionVars) As Boolean

        Try
            ' The master is loaded by ID first. A missing master comes back with ID 0, so the
            ' overload returns without updating anything.
            Return ChangeStatusOnSubBatchCards(GetVALLATRO_MasterBatch(lMasterBatchID, typConnection), eNewBCStatus, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Changes the status of Batch Cards attached to a Master Batch
    ''' </summary>
    Public Shared Function ChangeStatusOnSubBatchCards(typMasterBatch As cls_VALLATRO_MasterBatch, eNewBCStatus As eBatchCardStatus, typConnection As IConnectionVars) As Boolean

        ' A single UPDATE sets every descendant card listed by VALLATRO_MasterBatchGetSubBatches
        ' to the new status, and CompleteTransaction runs it. The result is False when the master
        ' is missing or has no descendants.
        Dim bRetVal As Boolean

        Try

            Dim sSQL As String = ""
            Dim sAllChildrenIDs As String = ""

            If typMasterBatch Is Nothing OrElse typMasterBatch.ID = 0 Then Exit Try
            If Not GetAllChildBatchCardIDs(typMasterBatch.ID, sAllChildrenIDs, typConnection) Then Exit Try

            sSQL = "UPDATE VALLATRO_BatchCard SET StatusID = " & clsBatchCardStatusVar.GetValue(eNewBCStatus, typConnection, ReturnTypes.ID)
            sSQL &= " WHERE VALLATRO_BatchCard.ID IN(" & sAllChildrenIDs & ")"

            bRetVal = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Changes the Schedule Date of Batch Cards attached to a Master Batch
    ''' </summary>
    Public Shared Function ChangeSchedDateOnSubBatchCards(typMasterBatch As cls_VALLATRO_MasterBatch, dtNewScheduleStartDate As Date, typConnection As IConnectionVars) As Boolean

        ' Moves every descendant card's start and end to the same date. It also sets
        ' ScheduleStartDate on each master that owns one of those cards, and runs everything as
        ' one batch through CompleteTransaction. Dates in or before 1900 are rejected, which also
        ' rejects an unset Date.
        Dim bRetVal As Boolean

        Try

            Dim sSQL As String = ""
            Dim sAllChildrenIDs As String = ""

            'Check for not dtNewScheduleStartDate.Year
            If typMasterBatch Is Nothing OrElse typMasterBatch.ID = 0 OrElse dtNewScheduleStartDate.Year <= 1900 Then Exit Try
            If Not GetAllChildBatchCardIDs(typMasterBatch.ID, sAllChildrenIDs, typConnection) Then
                'If there are no batch card lines then we need to exit the batch card table without running this routine
                Exit Try
            End If

            ' Start and end are both set to the new date, so after this call each card spans a
            ' single point in time.
            sSQL = " UPDATE VALLATRO_BatchCard SET ScheduledDate = " & typConnection.dbcConnector.Date2SQL(dtNewScheduleStartDate)
            sSQL &= " ,ScheduledEndDate = " & typConnection.dbcConnector.Date2SQL(dtNewScheduleStartDate)
            sSQL &= " WHERE VALLATRO_BatchCard.ID IN(" & sAllChildrenIDs & ") " & vbCrLf

            sSQL &= " UPDATE VALLATRO_MasterBatch SET ScheduleStartDate = " & typConnection.dbcConnector.Date2SQL(dtNewScheduleStartDate)
            ' The masters to move are found through the cards' MasterBatchID, so nested masters
            ' inside the tree move with the top one.
            sSQL &= " WHERE VALLATRO_MasterBatch.ID IN "
            sSQL &= " (SELECT MasterBatchID FROM VALLATRO_BatchCard WHERE ID IN(" & sAllChildrenIDs & ")) " & vbCrLf


            bRetVal = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Gets the SQL insert statement for the specified VALLATRO_MasterBatch.
    ''' </summary>
    ''' <returns> A string containing the SQL insert statement </returns>
    Public Shared Function GetSQL_Insert_VALLATRO_MasterBatch(typVALLATRO_MasterBatch As cls_VALLATRO_MasterBatch, typConnection As IConnectionVars) As String
        ' Values are joined into the SQL text. Notes goes through Str2SQL and dates through
        ' Date2SQL. LastUpdated and EnteredDate use the server clock, and EnteredByID and
        ' LastUserID come from the handler's UserID.
        Dim sSQL As String = ""
        Try

            With typVALLATRO_MasterBatch

                sSQL = " INSERT INTO [VALLATRO_MasterBatch] "
                sSQL &= " ( "
                sSQL &= "  [BatchNumber] "
                sSQL &= ", [SalesOrderLineID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [FormulaID] "
                sSQL &= ", [FMWorkCentreID] "
                sSQL &= ", [ScheduleStartDate] "
                sSQL &= ", [ScheduleDueDate] "
                sSQL &= ", [Quantity] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [ProcedureID] "
                sSQL &= ", [Notes] "
                sSQL &= ", [UOMID] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [TopMostMasterBatchID] "
                sSQL &= ", [DoNotSchedule] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' @BatchNumber is not declared in this statement. It must come from SQL placed
                ' before it, as InsertVALLATRO_MasterBatch does.
                sSQL &= "  @BatchNumber "
                sSQL &= ", " & .SalesOrderLineID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & .FormulaID
                sSQL &= ", " & .FMWorkCentreID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ScheduleStartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ScheduleDueDate)
                sSQL &= ", " & .Quantity
                sSQL &= ", getdate() "
                sSQL &= ", " & .ProcedureID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .UOMID
                sSQL &= ", " & .StatusID
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", GetDate() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & .TopMostMasterBatchID
                sSQL &= ", " & .DoNotSchedule
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On an exception the caller gets a LogCriticalError call instead of the INSERT, and
            ' that is what ExecTransaction then runs.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Gets the SQL update statement for the specified VALLATRO_MasterBatch.
    ''' </summary>
    ''' <returns> A string containing the SQL update statement </returns>
    Public Shared Function GetSQL_Update_VALLATRO_MasterBatch(typVALLATRO_MasterBatch As cls_VALLATRO_MasterBatch, typConnection As IConnectionVars) As String
        ' Every column except EnteredByID and EnteredDate is overwritten from the object, and the
        ' row is chosen by the object's ID. LastUpdated comes from the server clock and LastUserID
        ' from the current user.
        Dim sSQL As String = ""
        Try


            With typVALLATRO_MasterBatch
                sSQL = " UPDATE [VALLATRO_MasterBatch] "
                sSQL &= " SET "
                sSQL &= "  [BatchNumber] = " & typConnection.dbcConnector.Str2SQL(.BatchNumber)
                sSQL &= ", [SalesOrderLineID] = " & .SalesOrderLineID
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [FormulaID] = " & .FormulaID
                sSQL &= ", [FMWorkCentreID] = " & .FMWorkCentreID
                sSQL &= ", [ScheduleStartDate] = " & typConnection.dbcConnector.Date2SQL(.ScheduleStartDate)
                sSQL &= ", [ScheduleDueDate] = " & typConnection.dbcConnector.Date2SQL(.ScheduleDueDate)
                sSQL &= ", [Quantity] = " & .Quantity
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [ProcedureID] = " & .ProcedureID
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [UOMID] = " & .UOMID
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID.ToString
                sSQL &= ", [TopMostMasterBatchID] = " & .TopMostMasterBatchID
                sSQL &= ", [DoNotSchedule] = " & .DoNotSchedule
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Gets the SQL delete statement for the specified VALLATRO_MasterBatch.
    ''' </summary>
    ''' <returns> A string containing the SQL delete statement </returns>
    Public Shared Function GetSQL_Delete_VALLATRO_MasterBatch(lMasterBatchID As Long, typConnection As IConnectionVars) As String
        ' The orphan correction is appended to the DELETE. Any master that named the deleted row
        ' as its top-most batch gets TopMostMasterBatchID 0 in the same batch.
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [VALLATRO_MasterBatch] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lMasterBatchID.ToString() & vbCrLf

            sSQL &= GetSQL_CorrectOrphanedMasterBatch(typConnection)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Workaround for the fact that some MBs are getting deleted without going through the DeleteVALLATRO_MasterBatch function.
    ''' </summary>
    ''' <returns> A string containing the SQL for correcting orphaned master batches </returns>
    Public Shared Function GetSQL_CorrectOrphanedMasterBatch(typConnection As IConnectionVars) As String
        ' Clears TopMostMasterBatchID for every master whose positive top-most ID no longer
        ' matches a row. It covers the whole table, not just one tree.
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE VALLATRO_MasterBatch SET TopMostMasterBatchID = 0 " & vbCrLf
            sSQL &= " FROM VALLATRO_MasterBatch MB " & vbCrLf
            sSQL &= " WHERE " & vbCrLf
            sSQL &= "    (NOT EXISTS (SELECT ID FROM VALLATRO_MasterBatch WHERE MB.TopMostMasterBatchID  = VALLATRO_MasterBatch.ID) " & vbCrLf
            sSQL &= "     AND MB.TopMostMasterBatchID>0) " & vbCrLf
            sSQL &= " " & vbCrLf

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function


    ''' <summary>
    ''' Gets records from the VALLATRO_MasterBatch table.
    ''' </summary>
    ''' <returns> String containing SQL SELECT statement. </returns>
    Public Shared Function GetSQL_VALLATRO_MasterBatch(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        ' sCondition is appended word for word after FROM, so it must begin with WHERE. The column
        ' list matches the columns Populate_VALLATRO_MasterBatch reads.
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [BatchNumber] "
            sSQL &= ", [SalesOrderLineID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [FormulaID] "
            sSQL &= ", [FMWorkCentreID] "
            sSQL &= ", [ScheduleStartDate] "
            sSQL &= ", [ScheduleDueDate] "
            sSQL &= ", [Quantity] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [ProcedureID] "
            sSQL &= ", [Notes] "
            sSQL &= ", [UOMID] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [EnteredDate] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [TopMostMasterBatchID] "
            sSQL &= ", [DoNotSchedule] "
            sSQL &= " FROM [VALLATRO_MasterBatch] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    Public Shared Function GetSQL_UpdateMasterBatchStatus(lMasterBatchID As Long, eStatus As eMasterBatchStatus, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            ' The enum value is turned into the row ID from the MASTER_BATCH_STATUS parameter list
            ' before being written.
            sSQL = " UPDATE VALLATRO_MasterBatch SET StatusID = " & clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", CInt(eStatus))
            sSQL &= " WHERE ID = " & lMasterBatchID


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Get a VALLATRO_MasterBatch object from the database.
    ''' </summary>
    ''' <returns> A VALLATRO_MasterBatch object containing the returned values from the database. </returns>
    Public Shared Function GetVALLATRO_MasterBatch(lVALLATRO_MasterBatchID As Long, typConnection As IConnectionVars, Optional bAlsoLoadBatchLines As Boolean = False) As cls_VALLATRO_MasterBatch

        Dim typVALLATRO_MasterBatch As New cls_VALLATRO_MasterBatch

        Try

            ' The search clause is built from the ID and passed to the string overload, which adds
            ' the flags and optionally the lines.
            typVALLATRO_MasterBatch = GetVALLATRO_MasterBatch(" WHERE [ID] = " & lVALLATRO_MasterBatchID, bAlsoLoadBatchLines, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typVALLATRO_MasterBatch
    End Function

    ''' <summary>
    ''' Gets a VALLATRO_MasterBatch from the database using the specified where clause.
    ''' </summary>
    ''' <returns> cls_VALLATRO_MasterBatch object containing the database record details. </returns>
    Public Shared Function GetVALLATRO_MasterBatch(sSearchClause As String, bAlsoLoadBatchLines As Boolean, typConnection As IConnectionVars) As cls_VALLATRO_MasterBatch
        Dim typVALLATRO_MasterBatch As New cls_VALLATRO_MasterBatch
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_VALLATRO_MasterBatch(typConnection, sSearchClause)

            ' Populate reads only the first row, so a clause matching several rows yields
            ' whichever row the server returns first.
            typVALLATRO_MasterBatch = Populate_VALLATRO_MasterBatch(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' The working flags are filled only for a master that was found.
            If typVALLATRO_MasterBatch.ID > 0 Then
                SetSubLevelFlags(typVALLATRO_MasterBatch, typConnection)
            End If

            ' Lines load even when nothing was found. For ID 0, LoadMasterBatchLines just empties
            ' BatchLines.
            If bAlsoLoadBatchLines = True Then
                LoadMasterBatchLines(typVALLATRO_MasterBatch, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typVALLATRO_MasterBatch

    End Function

    ''' <summary>
    ''' Fills the underscore fields that the update, delete and cancel logic read, with one small
    ''' query for each flag.
    ''' </summary>
    Private Shared Sub SetSubLevelFlags(ByRef typMasterBatch As cls_VALLATRO_MasterBatch, typConnection As IConnectionVars)

        Try

            Dim sSQL As String
            Dim dtsDataset As DataSet
            Dim eRetVal As TrueFalseErrorType
            Dim sAllChildrenIDs As String = ""

            ' This snapshot of quantity and notes is what AddRegenerateMasterBatchNotes compares
            ' with and what SaveBatches restores after a failed resize.
            typMasterBatch._OrigQuantity = typMasterBatch.Quantity
            typMasterBatch._OrigNotes = typMasterBatch.Notes

            ' The parent card is taken from any one of this master's cards (TOP 1 with no ORDER
            ' BY), so all cards of a master are expected to share one parent.
            sSQL = "SELECT TOP 1 ParentBatchCardID FROM VALLATRO_BatchCard WHERE MasterBatchID = " & typMasterBatch.ID
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case eRetVal
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.TrueFalse_FALSE
                    typMasterBatch._ParentBatchCardID = CLng(dtsDataset.Tables(0).Rows(0)("ParentBatchCardID"))


            End Select

            ' _HasChildren is set when any card on this master has a child card whose status is
            ' not NotSet.
            sSQL = "SELECT TOP 1 ID FROM VALLATRO_BatchCard WHERE ParentBatchCardID IN(SELECT ID FROM VALLATRO_BatchCard WHERE MasterBatchID = "
            sSQL &= typMasterBatch.ID & ") AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.NotSet, typConnection, ReturnTypes.ID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case eRetVal
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.TrueFalse_FALSE
                    typMasterBatch._HasChildren = True
            End Select

            ' The top-most master's batch number is looked up only for a nested master, meaning
            ' one whose top-most ID is set and is not its own ID.
            If typMasterBatch.TopMostMasterBatchID <> 0 And typMasterBatch.TopMostMasterBatchID <> typMasterBatch.ID Then
                sSQL = "SELECT TOP 1 BatchNumber FROM VALLATRO_MasterBatch WHERE ID = " & typMasterBatch.TopMostMasterBatchID
                dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

                eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Select Case eRetVal
                    Case TrueFalseErrorType.Unexpected
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.TrueFalse_FALSE
                        typMasterBatch._TopMostMasterBatchNumber = CStr(dtsDataset.Tables(0).Rows(0)("BatchNumber"))
                End Select
            End If

            sSQL = "SELECT TOP 1 ID FROM VALLATRO_BatchCard WHERE StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.NotSet, typConnection, ReturnTypes.ID)

            ' _MasterBatchLineNotScheduled is set when a card on this master has a status outside
            ' Scheduled, NotSet, Forecast, Cancelled and Pending. DeleteMasterBatch and
            ' CancelMasterBatch refuse such masters.
            If BatchCardExistNotScheduled(" AND MasterBatchID = " & typMasterBatch.ID, typConnection) Then
                typMasterBatch._MasterBatchLineNotScheduled = True
            End If

            ' The descendant ID list is cached on the object and reused when already present, so
            ' CheckChildBatchLocks and the completion test need no further lookup.
            If typMasterBatch._ChildBatchCardIDs = "" Then
                GetAllChildBatchCardIDs(typMasterBatch.ID, sAllChildrenIDs, typConnection)
                typMasterBatch._ChildBatchCardIDs = sAllChildrenIDs
            Else
                sAllChildrenIDs = typMasterBatch._ChildBatchCardIDs
            End If

            If sAllChildrenIDs <> "" Then
                sSQL = "SELECT TOP 1 ID FROM VALLATRO_BatchCard StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.NotSet, typConnection, ReturnTypes.ID)

                ' The same status test is applied across all descendants to set
                ' _ChildIsNotScheduled.
                If BatchCardExistNotScheduled(" AND ID IN(" & sAllChildrenIDs & ")", typConnection) Then
                    typMasterBatch._ChildIsNotScheduled = True
                End If

                typMasterBatch._ChildBatchCardIDs = sAllChildrenIDs
                ' _ChildHasAnyCompletions chooses the resize-in-place path in SaveBatches and
                ' enables the regenerate note, and it reuses the ID list fetched above.
                typMasterBatch._ChildHasAnyCompletions = AnyChildrenHaveCompletions(typMasterBatch.ID, typConnection, sAllChildrenIDs)
            Else
                clsCommonFunctions.DebugWriteline("Something very wrong - no child Batch Cards for " & typMasterBatch.BatchNumber, "D:\AzureDevopsAgent\_work\3\s\DBStructure\VALLATRO\Master Batch\clsMasterBatch.vb", 1552, "SetSubLevelFlags")
            End If

            ' GetParentDetails fills _ChildLevel and _TopBatchNumber by reference from the parent
            ' card ID.
            clsBatchCard.GetParentDetails(typMasterBatch._ParentBatchCardID, typMasterBatch._ChildLevel, typMasterBatch._TopBatchNumber, typConnection)
            ' _IsForecast sets the status given to cards created while resizing this master.
            typMasterBatch._IsForecast = IsMasterBatchForecast(typMasterBatch.ID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    ''' <summary>
    ''' Returns True when at least one of the listed cards has completions with a positive actual
    ''' quantity that are not reversed. Without a list it fetches the descendant IDs. An empty list
    ''' gives False without running the query.
    ''' </summary>
    Public Shared Function AnyChildrenHaveCompletions(lMasterBatchID As Long, typConnection As IConnectionVars, Optional sAllChildrenIDs As String = "") As Boolean

        Dim bRetVal As Boolean = False

        Try

            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim eRetVal As TrueFalseErrorType

            If sAllChildrenIDs = "" Then
                GetAllChildBatchCardIDs(lMasterBatchID, sAllChildrenIDs, typConnection)
            End If

            If sAllChildrenIDs <> "" Then

                sSQL = " SELECT TOP 1 BC.ID FROM VALLATRO_BatchCard BC"
                sSQL &= " INNER JOIN"
                sSQL &= " ("
                sSQL &= " SELECT BatchCardID ,SUM(ActualQty) AS SumQty FROM VALLATRO_BatchCardCompletion "
                ' Only positive, unreversed completions are summed, so a card whose completions
                ' were all reversed does not count.
                sSQL &= " WHERE(ActualQty > 0 And IsReversed = 0) AND BatchCardID IN (" & sAllChildrenIDs & ")"
                sSQL &= " GROUP BY BatchCardID "
                sSQL &= " ) AS BCC ON BCC.BatchCardID = BC.ID "
                sSQL &= " WHERE BC.ID IN (" & sAllChildrenIDs & ")"


                dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
                eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Select Case eRetVal
                    Case TrueFalseErrorType.Unexpected
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    Case TrueFalseErrorType.TrueFalse_FALSE
                        bRetVal = True

                End Select
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function

    Private Shared Function BatchCardExistNotScheduled(sWhere As String, typConnection As IConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""
            ' Returns True only when the query finds a row. An error or an empty result gives
            ' False.
            sSQL = "SELECT TOP 1 ID FROM VALLATRO_BatchCard WHERE StatusID NOT IN ("
            sSQL &= clsBatchCardStatusVar.GetValue(eBatchCardStatus.SCHEDULED, typConnection, ReturnTypes.ID)
            sSQL &= ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.NotSet, typConnection, ReturnTypes.ID)
            sSQL &= ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.FORECAST, typConnection, ReturnTypes.ID)
            sSQL &= ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.CANCELLED, typConnection, ReturnTypes.ID)
            sSQL &= ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.PENDING, typConnection, ReturnTypes.ID)

            ' sWhere is appended after the NOT IN list, so it must begin with AND.
            sSQL &= ") " & sWhere

            Dim dtsDataset As DataSet
            Dim eRetVal As TrueFalseErrorType
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eRetVal
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.TrueFalse_FALSE
                    Return True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False

    End Function

    Private Shared Function IsMasterBatchForecast(lMasterBatchID As Long, typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim lStatusID As Long
            ' Only one card decides (TOP 1, no ORDER BY). A master with no cards leaves lStatusID
            ' at its default.
            sSQL = "SELECT TOP 1 StatusID FROM VALLATRO_BatchCard WHERE MasterBatchID = " & lMasterBatchID
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eRetVal As TrueFalseErrorType
            eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eRetVal
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.TrueFalse_FALSE
                    lStatusID = CLng(dtsDataset.Tables(0).Rows(0)("StatusID"))

            End Select

            ' Pending counts as forecast here, just as in UpdateTopLevelBatchCard.
            If lStatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.FORECAST, typConnection, ReturnTypes.ID) Or lStatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.PENDING, typConnection, ReturnTypes.ID) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Pre-check before changing a master's tree. It returns False when a descendant card holds a
    ''' record lock of type lBatchLockID, after listing each card and user. It also returns False
    ''' when stock has been picked on a non-raw-material descendant and the user answers No. With no
    ''' descendants it returns True. Missing child IDs are fetched and stored on the object.
    ''' </summary>
    Public Shared Function CheckChildBatchLocks(typMasterBatch As cls_VALLATRO_MasterBatch,
                                           lBatchLockID As Long,
                                           typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim sChildBatchNumbersStockIssued As String = ""
            Dim sChildBatchNumbersLocked As String = ""
            If typMasterBatch._ChildBatchCardIDs = String.Empty Then
                'Need to get all child Batch Card Lines and check those too!!!
                GetAllChildBatchCardIDs(typMasterBatch.ID, typMasterBatch._ChildBatchCardIDs, typConnection)
            End If
            ' A master with no descendant cards has nothing to lock or issue, so it passes at
            ' once.
            If typMasterBatch._ChildBatchCardIDs = String.Empty Then Return True

            'Get all Record Locks for the child Batch Card Lines
            ' THIS SECTION CHECKS FOR ANY LOCKED CHILD BATCH CARD LINES
            sSQL = "SELECT ReferenceID, ReferenceCode "
            ' The user's Name is shown when UserName is blank.
            sSQL &= " , CASE WHEN [User].[UserName] = '' THEN [User].[Name] ELSE [User].[UserName] END AS UserName "
            sSQL &= " FROM RecordLock "
            sSQL &= " LEFT JOIN [User] ON [User].ID = RecordLock.UserID "
            sSQL &= " WHERE RefTypeID = " & lBatchLockID
            sSQL &= " AND ReferenceID IN ( " & typMasterBatch._ChildBatchCardIDs & ")"

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.TrueFalse_FALSE
                    Dim sLockedBy As String = typConnection.chlHandler.GetMLMessage("stdLockedBy")
                    For Each drwLockedRefs As DataRow In dtsDataset.Tables(0).Rows
                        If sChildBatchNumbersLocked <> "" Then sChildBatchNumbersLocked &= vbCrLf

                        sChildBatchNumbersLocked &= clsCommonFunctions.DoReplacements(sLockedBy, typConnection,
                             drwLockedRefs("ReferenceCode").ToString,
                             drwLockedRefs("UserName").ToString)
                    Next
                    typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_RecordsLocked",
                      MsgBoxStyle.Exclamation, sChildBatchNumbersLocked)
                    Return False

            End Select

            ' THIS SECTION CHECKS FOR ANY STOCK ISSUED TO THE CHILD BATCH CARD LINES
            sSQL = "SELECT * FROM ( " & vbCrLf
            sSQL &= " SELECT SUM(VALLATRO_BatchCardPartsUsed.PickedQty) AS QtyPicked, VALLATRO_BatchCard.BatchNumber "
            sSQL &= " FROM VALLATRO_BatchCardPartsUsed "
            sSQL &= " INNER JOIN VALLATRO_BatchCard ON VALLATRO_BatchCard.ID = VALLATRO_BatchCardPartsUsed.BatchCardID "
            sSQL &= " INNER JOIN Product ON Product.ID = VALLATRO_BatchCard.ProductID "
            sSQL &= " INNER JOIN Param AS P_ProdGroup ON P_ProdGroup.ID = Product.ProductGroupID "
            sSQL &= " WHERE VALLATRO_BatchCardPartsUsed.BatchCardID IN " & " (" & typMasterBatch._ChildBatchCardIDs & ")"
            ' Groups with FlagField2 or FlagField4 set are left out, matching the raw-material
            ' test in UpdateChildBatchCards, so only picks of non-raw-material products matter.
            sSQL &= " AND P_ProdGroup.FlagField2 = 0 AND P_ProdGroup.FlagField4 = 0 "
            sSQL &= " GROUP BY VALLATRO_BatchCard.ID, VALLATRO_BatchCard.BatchNumber " & vbCrLf
            sSQL &= ") AS Lines "
            ' Picks are summed per card, so picks and returns that cancel out to zero do not
            ' prompt.
            sSQL &= " WHERE QtyPicked <> 0 "

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.TrueFalse_FALSE
                    Dim sStockIssued As String = "clsMasterBatch_StockIssued"
                    sChildBatchNumbersStockIssued = String.Empty
                    For Each drwLockedRefs As DataRow In dtsDataset.Tables(0).Rows
                        If sChildBatchNumbersStockIssued <> "" Then sChildBatchNumbersStockIssued &= vbCrLf
                        sChildBatchNumbersStockIssued &= drwLockedRefs("BatchNumber").ToString
                    Next
                    ' The user may carry on despite issued stock. Only No stops the change.
                    If typConnection.chlHandler.MLMsg_Handler(sStockIssued,
                    vbYesNo + MsgBoxStyle.Question,
                    sChildBatchNumbersStockIssued) = MsgBoxResult.No Then
                        Return False
                    End If

            End Select

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Generates a empty dataset to hold Master Batch Lines.
    ''' </summary>
    ''' <returns> A dataset containing the lines structure </returns>
    Public Shared Function InitialiseLinesDataset(typConnection As IConnectionVars) As DataSet
        ' Builds an empty table whose columns match the aliases in GetMasterBatchLines, so both
        ' datasets have the same shape.
        Dim dtsDataset As New DataSet
        Try
            Dim dtwTable As DataTable

            dtsDataset.Tables.Add(New DataTable("Table"))
            dtwTable = dtsDataset.Tables(0)
            dtwTable.Columns.Add(New DataColumn("ID", GetType(System.Int64)))
            dtwTable.Columns.Add(New DataColumn("ScheduledStartDate", GetType(System.DateTime)))
            dtwTable.Columns.Add(New DataColumn("ScheduledStartTime", GetType(System.DateTime)))
            dtwTable.Columns.Add(New DataColumn("ScheduledEndDate", GetType(System.DateTime)))

            dtwTable.Columns.Add(New DataColumn("ScheduledEndTime", GetType(System.DateTime)))
            dtwTable.Columns.Add(New DataColumn("Quantity", GetType(System.Decimal)))
            dtwTable.Columns.Add(New DataColumn("BelowMinFlag", GetType(System.Int32)))
            dtwTable.Columns.Add(New DataColumn("StatusID", GetType(System.Int64)))
            dtwTable.Columns.Add(New DataColumn("QtyCompleted", GetType(System.Decimal)))
            gcmlFunction.SetDefault(dtsDataset, "")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsDataset

    End Function

    ''' <summary>
    ''' Get the Master Batch Lines.
    ''' </summary>
    ''' <returns> DataSet object containing the database record details. </returns>
    Public Shared Function GetMasterBatchLines(lMasterBatchID As Long, typConnection As IConnectionVars) As DataSet
        Try

            Dim sSQL As String = ""

            'get all the sub batches
            sSQL = "SELECT ID"
            ' The start and end columns are each selected twice, once as a date column and once as
            ' a time column, both taken from the same stored value.
            sSQL &= " , ScheduledDate AS ScheduledStartDate, ScheduledDate AS ScheduledStartTime "
            sSQL &= " , ScheduledEndDate, ScheduledEndDate AS ScheduledEndTime "
            sSQL &= " , Quantity "
            ' BelowMinFlag is always 0 from this query.
            sSQL &= " , 0 AS BelowMinFlag "
            sSQL &= " , StatusID "
            sSQL &= " , QtyCompleted "
            sSQL &= " FROM VALLATRO_BatchCard WHERE MasterBatchID = " & lMasterBatchID
            sSQL &= " AND VALLATRO_BatchCard.StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.NotSet, typConnection, ReturnTypes.ID)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Unexpected returns Nothing, while no rows returns the empty dataset, so
                    ' callers must handle both.
                    Return Nothing
            End Select

            Return dtsDataset

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The function has no declared return type and returns a Boolean value as Object. It rebuilds
    ''' BatchLines from scratch with one fully loaded card per ID. An unsaved master (ID 0) returns
    ''' True with no lines.
    ''' </summary>
    Public Shared Function LoadMasterBatchLines(typMasterBatch As cls_VALLATRO_MasterBatch, typConnection As IConnectionVars)
        Dim bIsOK As Boolean = False

        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""

            ' ReDim to -1 gives a zero-length array rather than Nothing, so Length is 0 and later
            ' loops do nothing.
            ReDim typMasterBatch.BatchLines(-1)

            'If typMasterBatch is not saved then there is no more to do...
            If typMasterBatch.ID = 0 Then Return True

            sSQL = " SELECT ID FROM VALLATRO_BatchCard "
            sSQL &= " WHERE MasterBatchID = " & typMasterBatch.ID
            sSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.NotSet, typConnection, ReturnTypes.ID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    bIsOK = False

                Case TrueFalseErrorType.TrueFalse_TRUE
                    bIsOK = True

                Case TrueFalseErrorType.TrueFalse_FALSE

                    For Each drvBatchCard As DataRowView In dtsDataset.Tables(0).DefaultView
                        Dim typVALLATRO_BatchCard As cls_VALLATRO_BatchCard = clsBatchCard.GetVALLATRO_BatchCard(drvBatchCard("ID"), typConnection, True)
                        ' The array grows by one element per card, in the order the query returned
                        ' them. An error part way through leaves the lines already added and
                        ' returns False.
                        ReDim Preserve typMasterBatch.BatchLines(typMasterBatch.BatchLines.Length)
                        typMasterBatch.BatchLines(typMasterBatch.BatchLines.Length - 1) = typVALLATRO_BatchCard
                    Next
                    bIsOK = True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK

    End Function
    ''' <summary>
    ''' Deletes a VALLATRO_MasterBatch record using the specified primary key value.
    ''' </summary>
    ''' <returns> Boolean flag to indicate changes have been made </returns>
    Public Shared Function DeleteMasterBatch(lMasterBatchID As Long, lExpectedStatusID As Long, bPromptToDeleteSchedules As Boolean,
                                             typConnection As IConnectionVars, Optional ByRef prgProgressBar As LANTAVIA_DX_ProgressBar = Nothing,
                                             Optional ByRef lblProgress As LANTAVIA_DX_Label = Nothing) As Boolean

        Dim bRetVal As Boolean
        Try
            ' The master is loaded only to read its working flags. An ID that is not found loads
            ' with default flags.
            Dim typMasterBatch As cls_VALLATRO_MasterBatch = GetVALLATRO_MasterBatch(lMasterBatchID, typConnection)
            Dim sSQL As String = ""
            Dim sLockedUser As String = ""

            ' Deletion is refused when any card on the master is in a status other than Scheduled,
            ' NotSet, Forecast, Cancelled or Pending.
            If typMasterBatch._MasterBatchLineNotScheduled Then
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Check lock on the master batch
            If clsRecordLock.CheckLock(CLng(Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Code_EqualTo, "FORM_MASTER_BATCH", SearchParam_SortByTypes.ID))), lMasterBatchID, False,
                                       typConnection, sLockedUser) <> TrueFalseErrorType.TrueFalse_FALSE Then

                ' Reached when CheckLock returns anything but TrueFalse_FALSE. A lock held by
                ' someone else and an Unexpected result both stop the delete, naming the user when
                ' one is known.
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_3", MsgBoxStyle.Exclamation, sLockedUser)
                Return False

            End If

            Dim typMasterBatchPlanning As New clsMasterBatchPlanning(eBatchSchedulingContents.BATCH_CARDS_AND_PROCESSES, typConnection)
            typMasterBatchPlanning.MasterBatchID = lMasterBatchID

            ' Schedules are cleared before the transaction is opened, and the user may be prompted
            ' depending on bPromptToDeleteSchedules.
            If Not typMasterBatchPlanning.ClearSchedules(bPromptToDeleteSchedules, typConnection) Then Return False

            ' The card IDs are read before the master row is deleted, because the delete removes
            ' the row they are linked to.
            sSQL = "SELECT ID FROM VALLATRO_BatchCard WHERE MasterBatchID = " & lMasterBatchID
            sSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.NotSet, typConnection, ReturnTypes.ID)
            Dim dtsBCs As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBCs)
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

            End Select


            bRetVal = typConnection.dbcConnector.BeginTransaction

            If bRetVal Then
                ' The master row is deleted and the orphaned top-most links are reset in the same
                ' statement.
                sSQL = GetSQL_Delete_VALLATRO_MasterBatch(lMasterBatchID, typConnection)
                bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bRetVal Then

                If prgProgressBar IsNot Nothing Then
                    prgProgressBar.Visible = True
                    prgProgressBar.Minimum = 0
                    prgProgressBar.Maximum = dtsBCs.Tables(0).Rows.Count
                    prgProgressBar.Value = 0
                    prgProgressBar.Invalidate()
                    prgProgressBar.Update()
                    If lblProgress IsNot Nothing Then
                        lblProgress.Visible = True
                        lblProgress.Text = "Cleaning up Batch cards..."
                        lblProgress.Invalidate()
                        lblProgress.Update()
                    End If
                End If

                For iMasterBatch As Integer = 0 To dtsBCs.Tables(0).Rows.Count - 1
                    ' The cards are cancelled one at a time inside the same transaction. The first
                    ' failure stops the loop and leads to a rollback of the delete too.
                    bRetVal = clsBatchCard.CancelBatchCard(CLng(dtsBCs.Tables(0).Rows(iMasterBatch).Item("ID")), True, typConnection, True, 0, prgProgressBar, lblProgress, False)
                    If bRetVal = False Then
                        Exit For
                    End If

                    If prgProgressBar IsNot Nothing AndAlso dtsBCs.Tables(0).Rows.Count > 1 Then
                        prgProgressBar.Maximum = dtsBCs.Tables(0).Rows.Count
                        prgProgressBar.Value = iMasterBatch
                        prgProgressBar.Invalidate()
                        prgProgressBar.Update()
                    End If

                Next iMasterBatch

                If prgProgressBar IsNot Nothing Then
                    prgProgressBar.Visible = False
                End If
                If lblProgress IsNot Nothing Then
                    lblProgress.Visible = False
                End If
            End If

            ' The commit runs only when the delete and every cancel succeeded. Otherwise
            ' everything is rolled back and any stored error is reported.
            If bRetVal Then bRetVal = typConnection.dbcConnector.CommitTransaction
            If bRetVal = False Then
                typConnection.dbcConnector.RollbackTransaction()

                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                            typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                End If
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Cancels all BatchCards attached to the Master Batch
    ''' </summary>
    Public Shared Function CancelMasterBatch(lMasterBatchID As Long, lExpectedStatusID As Long, typConnection As IConnectionVars, Optional bPromptToDeleteSchedules As Boolean = True, Optional ByRef prgProgressBar As LANTAVIA_DX_ProgressBar = Nothing, Optional ByRef lblProgress As LANTAVIA_DX_Label = Nothing) As Boolean

        ' Keeps the master row but marks it Cancelled and cancels each of its cards in one
        ' transaction. A non-zero lExpectedStatusID must equal the stored status. This stops the
        ' cancel when someone else changed the status after the caller loaded it.
        Dim bRetVal As Boolean

        Try
            Dim typMasterBatch As cls_VALLATRO_MasterBatch = GetVALLATRO_MasterBatch(lMasterBatchID, typConnection)
            Dim sSQL As String = ""
            Dim sLockedUser As String = ""

            If lExpectedStatusID <> 0 Then
                'Check that the Entered Status matches the one held on the database.....
                'If current status is greater than what was entered then somebody has overwritten it.....
                If typMasterBatch.StatusID <> lExpectedStatusID Then
                    typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_1", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If

            'If the Master Batch is already cancelled then show an error
            If typMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Cancelled) Then
                'Can not performed if already in Deleted state.
                'If you require this functionality then please Reinstate the Master Batch back to a Forecast state prior to Cancellation.
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_4", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Like deletion, cancelling is refused when a card is in a working status outside the
            ' allowed set.
            If typMasterBatch._MasterBatchLineNotScheduled Then
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_2", MsgBoxStyle.Exclamation)
                Return False
            End If


            ' Check lock on the master batch
            If clsRecordLock.CheckLock(CLng(Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Code_EqualTo, "FORM_MASTER_BATCH", SearchParam_SortByTypes.ID))), lMasterBatchID, False,
                                       typConnection, sLockedUser) <> TrueFalseErrorType.TrueFalse_FALSE Then

                ' Reached when CheckLock returns anything but TrueFalse_FALSE, so a lock or an
                ' error stops the cancel.
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_3", MsgBoxStyle.Exclamation, sLockedUser)
                Return False

            End If

            Dim typMasterBatchPlanning As New clsMasterBatchPlanning(eBatchSchedulingContents.BATCH_CARDS_AND_PROCESSES, typConnection)
            typMasterBatchPlanning.MasterBatchID = lMasterBatchID

            If Not typMasterBatchPlanning.ClearSchedules(bPromptToDeleteSchedules, typConnection) Then Return False


            sSQL = "SELECT ID FROM VALLATRO_BatchCard WHERE MasterBatchID = " & lMasterBatchID
            sSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.NotSet, typConnection, ReturnTypes.ID)
            Dim dtsBCs As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBCs)
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

            End Select


            bRetVal = typConnection.dbcConnector.BeginTransaction

            If bRetVal Then
                ' The master status changes first. The card cancels follow, and a failure rolls
                ' back both.
                sSQL = GetSQL_UpdateMasterBatchStatus(lMasterBatchID, eMasterBatchStatus.CANCELLED, typConnection)
                bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bRetVal Then
                For iMasterBatch As Integer = 0 To dtsBCs.Tables(0).Rows.Count - 1
                    bRetVal = clsBatchCard.CancelBatchCard(CLng(dtsBCs.Tables(0).Rows(iMasterBatch).Item("ID")), True, typConnection, False, 0, prgProgressBar, lblProgress, False)
                    'DO NOT insert the Cancel transaction....  Move them to History when Archiving
                    If bRetVal = False Then
                        Exit For
                    End If
                Next iMasterBatch

            End If
            ' The progress controls are hidden before the commit, whether or not the work
            ' succeeded.
            If prgProgressBar IsNot Nothing Then
                prgProgressBar.Visible = False
            End If
            If lblProgress IsNot Nothing Then
                lblProgress.Visible = False
            End If
            If bRetVal Then bRetVal = typConnection.dbcConnector.CommitTransaction
            If bRetVal = False Then
                typConnection.dbcConnector.RollbackTransaction()

                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                            typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                End If
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetVal
    End Function

    Public Shared Function ConfirmMasterBatch(lMasterBatchID As Long, typConnection As IConnectionVars, Optional bCheckForTopLevel As Boolean = True) As Boolean

        Dim bRetVal As Boolean

        Try
            ' Only a Forecast master can be confirmed. It moves to Pending, and each of its cards
            ' is confirmed in the same transaction.
            Dim typMasterBatch As cls_VALLATRO_MasterBatch = GetVALLATRO_MasterBatch(lMasterBatchID, typConnection)
            Dim sSQL As String = ""

            'Only a Forecast Master Batch can be confirmed
            If typMasterBatch.StatusID <> clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Forecast) Then
                typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_5", MsgBoxStyle.Exclamation)
                Return False
            End If

            If bCheckForTopLevel Then
                'The FORECAST can only be confirmed at the highest level.  Not at an inner level.
                If typMasterBatch._ParentBatchCardID > 0 Then

                    ' A nested master (one with a parent card) is refused unless bCheckForTopLevel
                    ' is False. The parent card's code is fetched only for the message.
                    Dim typBatchcard As New clsBatchCard
                    Dim sCode As String = "", sDescription As String = ""
                    typBatchcard.GetDetails(typMasterBatch._ParentBatchCardID, sCode, sDescription, "", "", eSearchField.ID, typConnection.chlHandler)
                    typConnection.chlHandler.MLMsg_Handler("clsMasterBatch_6", MsgBoxStyle.Exclamation, sCode)
                    Return False

                End If

            End If

            sSQL = "SELECT ID FROM VALLATRO_BatchCard WHERE MasterBatchID = " & lMasterBatchID
            sSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.NotSet, typConnection, ReturnTypes.ID)
            Dim dtsBCs As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBCs)
                Case TrueFalseErrorType.Unexpected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

            End Select


            bRetVal = typConnection.dbcConnector.BeginTransaction

            If bRetVal Then
                ' The master goes to Pending before its cards are confirmed, and a failure on any
                ' card rolls back that status change too.
                sSQL = GetSQL_UpdateMasterBatchStatus(lMasterBatchID, eMasterBatchStatus.PENDING, typConnection)
                bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bRetVal Then
                For iMasterBatch As Integer = 0 To dtsBCs.Tables(0).Rows.Count - 1
                    bRetVal = clsBatchCard.ConfirmForecast(CLng(dtsBCs.Tables(0).Rows(iMasterBatch).Item("ID")), typConnection, True, True)
                    If bRetVal = False Then
                        Exit For
                    End If
                Next iMasterBatch

            End If

            ' Here the rollback check comes first and the commit runs in the Else branch, so the
            ' commit happens only when every step succeeded.
            If bRetVal = False Then
                typConnection.dbcConnector.RollbackTransaction()

                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                            typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                End If
            Else
                bRetVal = typConnection.dbcConnector.CommitTransaction
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Lookup for iGetDetails. A search by ID matches exactly. A search by code or description
    ''' matches exactly on the batch number or the formula description. On a single match it fills
    ''' lID, sCode and sDescription and returns True.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        'Template function for iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            sSQL &= " SELECT "
            If eSearch <> eSearchField.ID Then
                ' TOP 2 is enough to tell one match from several, and a second row makes the call
                ' return False without filling anything.
                sSQL &= " TOP 2 "
            End If
            sSQL &= "  [VALLATRO_MasterBatch].[ID] "
            sSQL &= "  , [VALLATRO_MasterBatch].[BatchNumber] "
            sSQL &= "  , [VALLATRO_Formula].[Description]"
            sSQL &= " FROM "
            sSQL &= "   VALLATRO_MasterBatch "
            sSQL &= "   LEFT JOIN [VALLATRO_Formula] ON VALLATRO_MasterBatch.FormulaID = VALLATRO_Formula.ID "

            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [VALLATRO_MasterBatch].[ID] = " & lID
            Else
                sSQL &= " WHERE "

                Select Case eSearch
                    Case eSearchField.CODE
                        sSQL &= " [VALLATRO_MasterBatch].[BatchNumber] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case eSearchField.DESCRIPTION
                        sSQL &= " [VALLATRO_Formula].[Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)

                End Select
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Unexpected
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    ' Nothing returned from a Boolean function becomes False, so a database error
                    ' looks the same as no match.
                    Return Nothing

                Case TrueFalseErrorType.TrueFalse_FALSE
                    ' An ID search can return at most one row. For code or description, two rows
                    ' mean the value is ambiguous, and the ByRef arguments are left unchanged.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = CStr(dtsDataset.Tables(0).Rows(0)("BatchNumber"))
                        sDescription = dtsDataset.Tables(0).Rows(0)("Description").ToString
                        lID = CLng(dtsDataset.Tables(0).Rows(0)("ID"))
                        Return True
                    End If

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

End Class
