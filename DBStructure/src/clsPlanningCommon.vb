' Shared planning helpers for batch cards. They decide whether a status lets a card be scheduled
' by hand, save or discard unsaved rows in a schedule buffer DataView, and reconcile stored batch
' card plans against completion lines. They also read scheduled start dates, test scheduling flag
' bits and cache batch cards and procedures in sorted dictionaries. Every scheduling-check
' overload pulls a status and a completed quantity from its object and hands them to the
' Long/Decimal overload. In the buffer, a row with ID zero or below is unsaved. Every method of
' the outer class catches exceptions and reports them through
' typConnection.chlHandler.Err_Handler, then returns False or a default value.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsPlanningCommon

#Region "Functions/Subs"

    'Return wether a batch card can be manually scheduled in the current status or not 
    Public Shared Function CanBatchCardBeScheduled(typBatchCard As cls_VALLATRO_BatchCard, typConnection As IConnectionVars, Optional ByRef bInProduction As Boolean = False) As Boolean
        ' Passes the card's StatusID and QtyCompleted to the core overload; bInProduction is
        ' ByRef, so the caller sees the flag the core overload sets.
        Try

            Return CanStatusAllowScheduling(typBatchCard.StatusID, typBatchCard.QtyCompleted, typConnection, bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function


    'Return wether a batch card can be manually scheduled in the current status or not 
    Public Shared Function CanBatchCardBeScheduled(typBatchCardPlan As cls_VALLATRO_BatchCardPlan, typConnection As IConnectionVars, Optional ByRef bInProduction As Boolean = False) As Boolean
        ' Reads the plan's _StatusID and _CompletedQty fields and gives the answer the core
        ' overload gives for those values.
        Try
            Return CanStatusAllowScheduling(typBatchCardPlan._StatusID, typBatchCardPlan._CompletedQty, typConnection, bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function

    'Return wether a batch card can be manually scheduled in the current status or not 
    Public Shared Function CanBatchCardBeScheduled(typBatchToPlan As clsMasterBatchPlanning.clsBatchesToPlan, typConnection As IConnectionVars, Optional ByRef bInProduction As Boolean = False) As Boolean
        ' Gives the same answer as the CanStatusAllowScheduling overload for the same
        ' clsBatchesToPlan type, since both pass lStatusID and dCompletedQty through unchanged.
        Try
            Return CanStatusAllowScheduling(typBatchToPlan.lStatusID, typBatchToPlan.dCompletedQty, typConnection, bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function

    'Return wether a batch card can be manually scheduled in the current status or not 
    Public Shared Function CanStatusAllowScheduling(typItemToMove As clsPlanMoveScheduledItems.clsBatchesToMove.clsMoveItem, typConnection As IConnectionVars, Optional ByRef bInProduction As Boolean = False) As Boolean
        ' bRet is only returned when the delegated call throws, so it can only ever yield False.
        Dim bRet As Boolean = False
        Try

            Return CanStatusAllowScheduling(typItemToMove.StatusID, typItemToMove.QtyCompleted, typConnection, bInProduction)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRet
    End Function
    'Return wether a status allows a Batch Card to be scheduled
    Public Shared Function CanStatusAllowScheduling(typBatchToPlan As clsMasterBatchPlanning.clsBatchesToPlan, typConnection As IConnectionVars, Optional ByRef bInProduction As Boolean = False) As Boolean
        ' Same delegation as the CanBatchCardBeScheduled overload for this type; bRet covers only
        ' the exception path.
        Dim bRet As Boolean = False
        Try

            Return CanStatusAllowScheduling(typBatchToPlan.lStatusID, typBatchToPlan.dCompletedQty, typConnection, bInProduction)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRet
    End Function
    'Return wether a status allows a Batch Card to be scheduled
    Public Shared Function CanStatusAllowScheduling(typBatchCard As cls_VALLATRO_BatchCard, typConnection As IConnectionVars, Optional ByRef bInProduction As Boolean = False) As Boolean
        ' Same delegation as the CanBatchCardBeScheduled overload for cls_VALLATRO_BatchCard.
        Dim bRet As Boolean = False
        Try

            Return CanStatusAllowScheduling(typBatchCard.StatusID, typBatchCard.QtyCompleted, typConnection, bInProduction)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRet
    End Function

    'Return wether a batch card can be manually scheduled in the current status or not 
    Public Shared Function CanStatusAllowScheduling(typBatchCardPlan As cls_VALLATRO_BatchCardPlan, typConnection As IConnectionVars, Optional ByRef bInProduction As Boolean = False) As Boolean
        ' Same delegation as the CanBatchCardBeScheduled overload for cls_VALLATRO_BatchCardPlan.
        Dim bRet As Boolean = False
        Try
            Return CanStatusAllowScheduling(typBatchCardPlan._StatusID, typBatchCardPlan._CompletedQty, typConnection, bInProduction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRet
    End Function


    'Return wether a batch card can be manually scheduled in the current status or not 
    Public Shared Function CanStatusAllowScheduling(lStatus As Long, decCompletedQty As Decimal, typConnection As IConnectionVars, Optional ByRef bInProduction As Boolean = False) As Boolean
        ' Core rule that every overload above reaches. The result says whether scheduling is
        ' allowed, and bInProduction reports whether work has started.
        Try

            ' Seeds the flag from the quantity, so any status not overridden below keeps "in
            ' production" whenever something has been completed.
            bInProduction = (decCompletedQty > 0)

            Select Case lStatus
                ' Case expressions are checked in order, each calling GetValue and parsing the
                ' text with Val and CLng, and the first match wins. If two status settings resolve
                ' to the same number, the earlier case decides.
                Case CLng(Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.eInProductionBatchCardStatus, typConnection))) 'inproduction
                    'nothing to do
                    bInProduction = True
                    Return False
                ' A complete card is refused, but bInProduction keeps the value seeded from the
                ' completed quantity.
                Case CLng(Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.eCompleteBatchCardStatus, typConnection))) 'complete
                    'nothing to do
                    Return False
                ' A closed card counts as in production even when nothing was completed.
                Case CLng(Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.eClosedBatchCardStatus, typConnection))) 'closed
                    'nothing to do
                    bInProduction = True
                    Return False
                Case CLng(Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.eConfirmedBatchCardStatus, typConnection))) 'confirmed
                    ' Example: confirmed with 0 completed gives True with bInProduction False;
                    ' confirmed with 5 completed gives False with bInProduction True.
                    If decCompletedQty > 0 Then
                        'Not allow schedule/plan
                        Return False
                    Else
                        'allow schedule/plan
                        Return True
                    End If

                ' Any other status can be scheduled, even if quantity was completed, and
                ' bInProduction may then be True.
                Case Else
                    'allow schedule/plan
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' Reached only after an exception; bInProduction keeps whatever was assigned before the
        ' failure.
        Return False
    End Function

    'Function to write out buffer table on key press or save form 
    Public Shared Function WriteOutBufferCurrentSchedules(ByRef dtvScheduleBuffer As DataView, typConnection As IConnectionVars, Optional ByRef glNewBatchPlanIDs As List(Of Long) = Nothing, Optional ByRef lBatchCardPlanID As Long = 0, Optional bMergeIfExists As Boolean = False) As Boolean
        Try
            Dim typBatchCardPlan As New cls_VALLATRO_BatchCardPlan
            ' Rows with ID zero or below are the plans not yet saved; saved rows carry their
            ' positive database ID and are skipped.
            dtvScheduleBuffer.RowFilter = "ID <= 0 "
            clsCommonFunctions.DebugWriteline(String.Format("Writing {0} Plans ", dtvScheduleBuffer.Count))
            For Each drvCurr As DataRowView In dtvScheduleBuffer
                ' Builds a plan entity from the buffer row's columns.
                typBatchCardPlan = clsBatchCardPlan.Populate_VALLATRO_BatchCardPlan(drvCurr, typConnection)
                ' Inserts or merges the plan; glNewBatchPlanIDs and lBatchCardPlanID are passed
                ' ByRef, so values set there reach the caller.
                Call clsBatchCardPlan.InsertOrMergeVALLATRO_BatchCardPlan(typBatchCardPlan, typConnection, glNewBatchPlanIDs, lBatchCardPlanID)
                ' Writes the stored ID back into the row, so a later call no longer treats it as
                ' unsaved.
                drvCurr("ID") = typBatchCardPlan.ID
                drvCurr.EndEdit()
            Next
            ' Clears the filter so the caller's view shows every row again.
            dtvScheduleBuffer.RowFilter = ""
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function


    'Function to delete current buffer table on key press, changed bucket scheduling method or changed type radio (master batch form) 
    Public Shared Sub RevertBufferCurrentSchedules(ByRef dtvScheduleBuffer As DataView, bAlsoRevertFixedEntries As Boolean, typConnection As IConnectionVars, Optional lBatchCardID As Long = 0)
        Try
            ' No buffer means nothing to revert.
            If dtvScheduleBuffer Is Nothing Then Exit Sub
            Dim strFilter As String = ""
            ' Example: lBatchCardID = 42 with bAlsoRevertFixedEntries False gives " BatchCardID =
            ' 42 AND ID = 0 ". The flag widens ID = 0 to ID <= 0, so rows with negative IDs are
            ' removed only when it is set.
            If lBatchCardID > 0 Then
                If bAlsoRevertFixedEntries Then
                    strFilter = " BatchCardID = " & lBatchCardID.ToString & " AND ID <= 0 "
                Else
                    strFilter = " BatchCardID = " & lBatchCardID.ToString & " AND ID = 0 "
                End If
            Else
                If bAlsoRevertFixedEntries Then
                    strFilter = "ID <= 0 "
                Else
                    strFilter = "ID = 0 "
                End If
            End If
            dtvScheduleBuffer.RowFilter = strFilter

            ' Deleted rows drop out of the filtered view, so always deleting index 0 shrinks Count
            ' until no matching row is left.
            While dtvScheduleBuffer.Count > 0
                dtvScheduleBuffer.Delete(0)
            End While
            ' Restores the unfiltered view after the deletions.
            dtvScheduleBuffer.RowFilter = ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the card's plans with each one's quantity cut by the completions booked in its
    ''' shift. The result is the quantity still to be produced per plan, and
    ''' ReconcileCompletionSchedules pairs it with the stored plans.
    ''' </summary>
    Private Shared Function GetBatchCardPlansMinusCompletions(typBatchCard As cls_VALLATRO_BatchCard, typConnection As IConnectionVars) As List(Of cls_VALLATRO_BatchCardPlan)
        Dim lstReturn As New List(Of cls_VALLATRO_BatchCardPlan)
        Try

            ' The list comes from the database, so changing these quantities does not alter the
            ' stored plans until something saves them.
            lstReturn = clsBatchCardPlan.GetVALLATRO_BatchCardPlans(typBatchCard.ID, typConnection)


            For Each typBatchcardPlan As cls_VALLATRO_BatchCardPlan In lstReturn

                For Each typBCCompletion As cls_VALLATRO_BatchCardCompletion In typBatchCard.CompletionLines
                    ' Counts only completions that are not reversed, have no reversing completion,
                    ' and whose ActualQty still equals _OrigActualQty. Lines edited since loading
                    ' are left out.
                    If typBCCompletion.IsReversed = 0 _
                    And typBCCompletion.ReverseCompletionID = 0 _
                    And typBCCompletion._OrigActualQty = typBCCompletion.ActualQty Then
                        ' A completion matches a plan when it falls in the 24 hours from the
                        ' plan's shift start, on the same work centre and shift.
                        Dim spn As TimeSpan = typBCCompletion.CompletionDate.Subtract(typBatchcardPlan.ShiftStartDate)

                        If spn.TotalHours >= 0 _
                        And spn.TotalHours < 24 _
                        And typBatchcardPlan.WorkCentreID = typBCCompletion.WorkCentreID _
                        And typBCCompletion.ShiftID = typBatchcardPlan.ShiftID _
                        Then

                            Dim decCompletionQty As Decimal
                            ' Completions in another unit are converted to the card's unit for the
                            ' card's product before they are subtracted.
                            If typBCCompletion.UOMID <> typBatchCard.UOMID Then
                                decCompletionQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typBCCompletion.UOMID, typBatchCard.UOMID, typBatchCard.ProductID, typBCCompletion.ActualQty, typConnection)
                            Else
                                decCompletionQty = typBCCompletion.ActualQty
                            End If
                            'in all cases remove the completed qty from the scheduled qty
                            If decCompletionQty > typBatchcardPlan.Quantity Then
                                ' Quantity floors at zero. Example: a plan of 100 with matching
                                ' completions of 30 and 80 goes to 70, then to 0.
                                typBatchcardPlan.Quantity = 0
                            Else
                                typBatchcardPlan.Quantity -= decCompletionQty
                            End If


                        End If
                    End If
                Next
            Next



        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' After an exception the list may be partly adjusted or empty.
        Return lstReturn
    End Function

    ''' <summary>
    ''' Brings the stored plans in line with the card's completions and returns the result of the
    ''' last save, or True when there is nothing to do. FindBatchSchedule picks the branch. When it
    ''' returns False, each edited completion line is added to the plan for its shift or to a new
    ''' plan, and any excess is removed from other plans. When it succeeds on a full completion,
    ''' each plan is cut to what was actually completed in its shift.
    ''' </summary>
    Public Shared Function ReconcileCompletionSchedules(typBatchCard As cls_VALLATRO_BatchCard, typConnection As IConnectionVars) As Boolean
        Try
            ' Planner for master batch contents limited to batch cards; only its BatchCardID,
            ' dates and quantity are set before FindBatchSchedule is called.
            Dim typBatchPlanning As New clsBatchPlanning(eBatchSchedulingContents.eMasterBatchAll, eBatchSchedulingType.eBatchCardsOnly, typConnection)
            Dim decTotalBatchCardDuration As Decimal = 0
            Dim iDependencyDepth As Integer = 0
            Dim bUpdate As Boolean = True
            ' Cards that are neither completions nor partial completions return True without any
            ' change.
            If typBatchCard._IsCompletion Or typBatchCard._IsPartialCompletion Then
                typBatchPlanning.BatchCardID = typBatchCard.ID
                typBatchPlanning.DatePossibleStart = typBatchCard.ScheduledDate
                typBatchPlanning.DateMustBeReady = typBatchCard.ScheduledEndDate
                typBatchPlanning.PrepareForQuantity = typBatchCard.Quantity

                Dim lstBCPs As List(Of cls_VALLATRO_BatchCardPlan)
                Dim lstBCPCopy As List(Of cls_VALLATRO_BatchCardPlan)
                If typBatchPlanning.FindBatchSchedule(typConnection, decTotalBatchCardDuration) = False Then
                    'In case the batch card is confirmed : (typBatchCard._IsCompletion = False, typBatchCard._IsPartialCompletion = True)
                    Dim decCompletedQty As Decimal = 0  'table completions total in FIF Format
                    Dim decOrigCompletedQty As Decimal = 0  'table completions total in FIF Format
                    Dim lstCompletionLinesToProcess As New List(Of cls_VALLATRO_BatchCardCompletion)
                    For Each aBatchCardCompletion As cls_VALLATRO_BatchCardCompletion In typBatchCard.CompletionLines
                        Dim decCurrACtualQty As Decimal = 0
                        ' Converts every line to the card's unit so that quantities from mixed
                        ' units can be added together.
                        If aBatchCardCompletion.UOMID <> typBatchCard.UOMID Then
                            decCurrACtualQty = clsUnitOfMeasure.GetUnitOfMeasureQty(aBatchCardCompletion.UOMID, typBatchCard.UOMID, typBatchCard.ProductID, aBatchCardCompletion.ActualQty, typConnection)
                        Else
                            decCurrACtualQty = aBatchCardCompletion.ActualQty
                        End If
                        'Table is completed since the quantity has no effect on the original schedule 
                        If aBatchCardCompletion.ActualQty <> aBatchCardCompletion._OrigActualQty _
                        And aBatchCardCompletion.ActualQty > 0 _
                        And aBatchCardCompletion.IsReversed = 0 Then
                            ' Only lines whose ActualQty changed since loading, are positive and
                            ' are not reversed are processed.
                            decCompletedQty += decCurrACtualQty
                            ' Clones, so the adjustments below do not touch the card's own
                            ' completion lines.
                            lstCompletionLinesToProcess.Add(aBatchCardCompletion.Clone)
                        End If
                        'The original quantity completed(good qty) 
                        decOrigCompletedQty += decCurrACtualQty
                    Next
                    For Each typBCCompletion As cls_VALLATRO_BatchCardCompletion In lstCompletionLinesToProcess
                        'Flag for index for adding completion
                        Dim bFoundSched As Boolean = False
                        'Requirements for adding
                        Dim dtCompDate As DateTime = typBCCompletion.CompletionDate
                        Dim decCurrAdd As Decimal = 0
                        Dim typADDPlan As New cls_VALLATRO_BatchCardPlan
                        Dim decCurrACtualQty As Decimal = 0
                        If typBCCompletion.UOMID <> typBatchCard.UOMID Then
                            decCurrACtualQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typBCCompletion.UOMID, typBatchCard.UOMID, typBatchCard.ProductID, typBCCompletion.ActualQty, typConnection)
                        Else
                            decCurrACtualQty = typBCCompletion.ActualQty
                        End If
                        ' Both lists are reloaded for each completion, so each pass sees the plans
                        ' saved by the pass before. The copy leaves out the edited lines being
                        ' processed, because their ActualQty differs from _OrigActualQty.
                        lstBCPs = clsBatchCardPlan.GetVALLATRO_BatchCardPlans(typBatchCard.ID, typConnection)
                        lstBCPCopy = GetBatchCardPlansMinusCompletions(typBatchCard, typConnection)
                        'Find which row to take a sample from to add the excess
                        For Each typBCP As cls_VALLATRO_BatchCardPlan In lstBCPs
                            ' Same 24-hour shift window as GetBatchCardPlansMinusCompletions. With
                            ' no Exit For, the last matching plan is the one used.
                            Dim spn As TimeSpan = dtCompDate.Subtract(typBCP.ShiftStartDate)
                            If spn.TotalHours >= 0 _
                            And spn.TotalHours < 24 _
                            AndAlso typBCP.ShiftID = typBCCompletion.ShiftID _
                            AndAlso typBCP.WorkCentreID = typBCCompletion.WorkCentreID Then
                                typADDPlan = typBCP.Clone
                                bFoundSched = True
                            End If
                            ' Takes the depth of the last plan in the list, whether or not it
                            ' matched; a new plan below inherits it.
                            iDependencyDepth = typBCP.DependencyDepth
                        Next

                        'Add the excess
                        'Reconcile the original batchcardplan
                        For Each typBCPMinusC As cls_VALLATRO_BatchCardPlan In lstBCPCopy
                            ' Total quantity still unproduced across all plans; it decides below
                            ' whether the excess can be taken from existing rows.
                            decCurrAdd = decCurrAdd + typBCPMinusC.Quantity
                        Next


                        ' The shift's duration caps every plan duration set below.
                        Dim typShift As cls_Shift = clsShift.GetShift(typBCCompletion.ShiftID, typConnection)
                        'Add the completed lot for what ever was left if insufficient qty completed we will reduce the scheduled qty as covered below
                        If bFoundSched AndAlso typADDPlan.Quantity > 0 Then
                            Dim typMinusC As New cls_VALLATRO_BatchCardPlan
                            'Get matching rows 
                            For Each typBCPMinusC As cls_VALLATRO_BatchCardPlan In lstBCPCopy
                                ' Pairs the matched plan with its remaining quantity by plan ID;
                                ' with no match typMinusC stays a new, empty plan.
                                If typADDPlan.ID = typBCPMinusC.ID Then
                                    typMinusC = typBCPMinusC.Clone
                                    Exit For
                                End If
                            Next
                            ' Example: a plan of 100 qty over 8 h with 60 remaining and a
                            ' completion of 50 becomes 150 qty over 12 h, capped at the shift
                            ' length. Zeroing the completion quantity skips the removal step
                            ' below.
                            If typMinusC.Quantity >= decCurrACtualQty Then
                                Dim decSchedDuration As Decimal = typADDPlan.DurationHours * (1 + (decCurrACtualQty / typADDPlan.Quantity))
                                typADDPlan.Quantity += decCurrACtualQty
                                typADDPlan.DurationHours = decSchedDuration
                                If typADDPlan.DurationHours > typShift.Duration.TotalHours Then typADDPlan.DurationHours = typShift.Duration.TotalHours
                                bUpdate = clsBatchCardPlan.UpdateVALLATRO_BatchCardPlan(typADDPlan, typConnection)
                                typMinusC.Quantity -= decCurrACtualQty
                                decCurrACtualQty = 0
                            Else
                                ' Example: remaining 20 and completion 50 add only the excess of
                                ' 30 to the plan. The 30 stays in decCurrACtualQty to be taken off
                                ' other plans below.
                                Dim decCurrAddQty As Decimal = decCurrACtualQty - typMinusC.Quantity
                                Dim decSchedDuration As Decimal = typADDPlan.DurationHours * (1 + (decCurrAddQty / typADDPlan.Quantity))
                                typADDPlan.Quantity += decCurrAddQty
                                typADDPlan.DurationHours = decSchedDuration
                                If typADDPlan.DurationHours > typShift.Duration.TotalHours Then typADDPlan.DurationHours = typShift.Duration.TotalHours
                                bUpdate = clsBatchCardPlan.UpdateVALLATRO_BatchCardPlan(typADDPlan, typConnection)
                                typMinusC.Quantity = 0
                                decCurrACtualQty = decCurrAddQty
                            End If

                        Else 'we not found a schedule for the completion shift
                            'we get procedure in making the plan
                            Dim typProcedureFP As New cls_VALLATRO_ProcedureFinProduct
                            ' Looks up the procedure/product pair to get UnitsPerHour for the
                            ' duration of the new plan.
                            typProcedureFP = clsProcedureFinProduct.GetVALLATRO_ProcedureFinProduct(" WHERE [ProcedureID] = " & typBatchCard.ProcedureID & " AND [ProductID] = " & typBatchCard.ProductID, typConnection)
                            'create the planning items
                            typADDPlan = New cls_VALLATRO_BatchCardPlan
                            typADDPlan.Quantity = decCurrACtualQty
                            typADDPlan.BatchCardID = typBatchCard.ID
                            typADDPlan.ShiftID = typBCCompletion.ShiftID
                            typADDPlan.WorkCentreID = typBCCompletion.WorkCentreID
                            ' The new plan starts at the actual start of the completion's shift,
                            ' and BatchDateTime is set to the same value.
                            typADDPlan.ShiftStartDate = clsShift.GetShiftActualStartDateTime(typShift, typBCCompletion.CompletionDate, typConnection, True, True)
                            typADDPlan.TopMostMasterBatchID = typBatchCard._TopMostMasterBatchID
                            typADDPlan.UOMID = typBatchCard.UOMID
                            typADDPlan.WarehouseID = typBatchCard.WarehouseID
                            typADDPlan.BatchDateTime = typADDPlan.ShiftStartDate
                            typADDPlan.DependencyDepth = iDependencyDepth
                            ' A rate of zero gives a zero duration and avoids a division by zero.
                            If typProcedureFP.UnitsPerHour = 0 Then
                                typADDPlan.DurationHours = 0
                            Else
                                ' Example: 40 units at 10 units per hour gives 4 hours, then
                                ' capped at the shift length.
                                typADDPlan.DurationHours = typADDPlan.Quantity / typProcedureFP.UnitsPerHour
                            End If
                            If typADDPlan.DurationHours > typShift.Duration.TotalHours Then typADDPlan.DurationHours = typShift.Duration.TotalHours
                            'save the adding plan
                            bUpdate = clsBatchCardPlan.InsertVALLATRO_BatchCardPlan(typADDPlan, typConnection)
                        End If
                        'Delete from the table rows if completion is higher 
                        If bUpdate AndAlso decCurrAdd >= decCurrACtualQty And decCurrACtualQty > 0 Then
                            ' Pairs rows by index. Both lists come from the same
                            ' GetVALLATRO_BatchCardPlans query, so index i is taken as the same
                            ' plan in each.
                            For i As Integer = 0 To lstBCPCopy.Count - 1
                                'iterate till all quantities have been removed 
                                If decCurrACtualQty <= 0 Then Exit For
                                If i >= lstBCPs.Count Then Exit For
                                If lstBCPCopy(i).Quantity >= decCurrACtualQty Then
                                    'calculate the new duration
                                    If lstBCPs(i).Quantity > 0 Then
                                        ' Duration shrinks in proportion to quantity. Example: 100
                                        ' qty over 10 h, reduced by 30, becomes 70 qty over 7 h.
                                        lstBCPs(i).DurationHours *= (lstBCPs(i).Quantity - decCurrACtualQty) / lstBCPs(i).Quantity
                                    End If
                                    lstBCPs(i).Quantity -= decCurrACtualQty
                                    decCurrACtualQty = 0
                                    If lstBCPs(i).Quantity <= 0 Then
                                        ' A plan with no quantity left is deleted instead of being
                                        ' saved with zero.
                                        bUpdate = clsBatchCardPlan.Delete_VALLATRO_BatchCardPlan(lstBCPs(i), typConnection)
                                    Else
                                        bUpdate = clsBatchCardPlan.UpdateVALLATRO_BatchCardPlan(lstBCPs(i), typConnection)
                                    End If
                                Else 'we continue to minus all quantities
                                    ' Otherwise this row's remaining part is taken off what is
                                    ' left and off the row, whose duration is scaled by the share
                                    ' kept. A row reaching zero is deleted. Rows with nothing
                                    ' remaining are skipped.
                                    If lstBCPCopy(i).Quantity > 0 Then
                                        decCurrACtualQty -= lstBCPCopy(i).Quantity
                                        'calculate the new duration
                                        If lstBCPs(i).Quantity > 0 Then
                                            lstBCPs(i).DurationHours *= (lstBCPs(i).Quantity - lstBCPCopy(i).Quantity) / lstBCPs(i).Quantity
                                        End If
                                        lstBCPs(i).Quantity -= lstBCPCopy(i).Quantity
                                        If lstBCPs(i).Quantity <= 0 Then
                                            bUpdate = clsBatchCardPlan.Delete_VALLATRO_BatchCardPlan(lstBCPs(i), typConnection)
                                        Else
                                            bUpdate = clsBatchCardPlan.UpdateVALLATRO_BatchCardPlan(lstBCPs(i), typConnection)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        If bUpdate Then

                        Else
                            ' Stops processing further completion lines after the first failed
                            ' save.
                            Exit For
                        End If
                    Next
                ElseIf typBatchCard._IsCompletion Then
                    'if completed i must retrieve both all the schedule items for the bc and the bcPlans-completions
                    lstBCPs = clsBatchCardPlan.GetVALLATRO_BatchCardPlans(typBatchCard.ID, typConnection)
                    ' Schedule found and card fully completed: each plan is reduced to what was
                    ' actually produced in its shift.
                    lstBCPCopy = GetBatchCardPlansMinusCompletions(typBatchCard, typConnection)

                    For Each typBCPMinusC1 As cls_VALLATRO_BatchCardPlan In lstBCPCopy.AsEnumerable
                        If typBCPMinusC1.Quantity > 0 Then
                            'find matching table rows 
                            Dim iMatchIndex As Integer = lstBCPCopy.IndexOf(typBCPMinusC1)
                            Dim decTotLeft As Decimal = lstBCPs.ElementAt(iMatchIndex).Quantity
                            ' Completed part = stored quantity minus remaining. Example: stored
                            ' 100 over 10 h with 40 remaining becomes 60 over 6 h; a plan with
                            ' nothing completed drops to 0 and is deleted.
                            decTotLeft -= typBCPMinusC1.Quantity
                            'calculate the new duration
                            lstBCPs(iMatchIndex).DurationHours *= decTotLeft / lstBCPs(iMatchIndex).Quantity
                            lstBCPs(iMatchIndex).Quantity = decTotLeft
                            If decTotLeft = 0 Then
                                lstBCPs(iMatchIndex).Quantity = 0
                                bUpdate = clsBatchCardPlan.Delete_VALLATRO_BatchCardPlan(lstBCPs(iMatchIndex), typConnection)
                            Else
                                bUpdate = clsBatchCardPlan.UpdateVALLATRO_BatchCardPlan(lstBCPs(iMatchIndex), typConnection)
                            End If
                        End If
                    Next

                End If
                ' Partial completions whose schedule was found change nothing and return the
                ' initial True.
                Return bUpdate
            Else
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False

    End Function


    ' Retrieves the scheduled start date and time of the related batchcard
    Public Shared Function GetScheduledStartDate(typBatchCard As cls_VALLATRO_BatchCard, typConnection As IConnectionVars) As DateTime
        ' Nothing for a DateTime is its default value, which the caller gets when no row exists or
        ' an error occurs.
        GetScheduledStartDate = Nothing
        Try
            Dim sSQL As String = ""

            ' The card ID is concatenated into the query text.
            sSQL = " SELECT ScheduledDate FROM [VALLATRO_BatchCard] WHERE ID = " & typBatchCard.ID
            'Run the query
            Dim ods As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ods)
                Case TrueFalseErrorType.False
                    ' Returns the first cell. A DBNull value fails the conversion to DateTime, and
                    ' the exception handler leaves the default in place.
                    Return ods.Tables(0).Rows(0).Item(0)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
            End Select

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, vbCritical)
        End Try
    End Function

    ' Retrieves the scheduled start date and time of the related master batch
    Public Shared Function GetScheduledStartDate(typMasterBatch As cls_VALLATRO_MasterBatch, typConnection As IConnectionVars) As DateTime
        ' Same pattern for a master batch, which reads the ScheduleStartDate column.
        GetScheduledStartDate = Nothing
        Try
            Dim sSQL As String = ""

            sSQL = " SELECT ScheduleStartDate FROM [VALLATRO_MasterBatch] WHERE ID = " & typMasterBatch.ID
            'Run the query
            Dim ods As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ods)
                Case TrueFalseErrorType.False
                    Return ods.Tables(0).Rows(0).Item(0)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
            End Select

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, vbCritical)
        End Try
    End Function

    'Check the planning flag and return if it is set
    Public Shared Function IsFlagSet(eMainScheduleFlags As eBatchSchedulingFlags, eFlagToCheck As eBatchSchedulingFlags, typConnection As IConnectionVars) As Boolean
        Try
            ' Bitwise test: True when any bit of eFlagToCheck is also set in eMainScheduleFlags.
            If (eMainScheduleFlags And eFlagToCheck) > 0 Then Return True
            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function

#End Region

#Region "Data Management Functions"
    'Function to populate the datato collections of control row hierarchy
    Public Shared Function GetBatchCardFromBuffer(BCID As Long, ByRef sdBuffer As SortedDictionary(Of Long, cls_VALLATRO_BatchCard), typConnection As IConnectionVars, Optional bAddToBuffer As Boolean = True) As cls_VALLATRO_BatchCard
        ' If the load throws, this empty card is what the caller receives.
        Dim typBC As New cls_VALLATRO_BatchCard
        Try
            ' A cache hit returns the same instance, so changes made by the caller show up in the
            ' buffer.
            If Not sdBuffer Is Nothing AndAlso (sdBuffer.Count > 0 And sdBuffer.ContainsKey(BCID)) Then
                typBC = sdBuffer.Item(BCID)
            Else
                ' Only cache misses query the database. With bAddToBuffer False, the loaded card
                ' is returned without being cached.
                typBC = clsBatchCard.GetVALLATRO_BatchCard(BCID, typConnection, False, True)
                If bAddToBuffer Then
                    ' sdBuffer is ByRef, so a dictionary created here is handed back to the caller
                    ' for later lookups.
                    If sdBuffer Is Nothing Then sdBuffer = New SortedDictionary(Of Long, cls_VALLATRO_BatchCard)
                    sdBuffer.Add(BCID, typBC)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typBC
    End Function
    'Function to populate the datato collections of control row hierarchy
    Public Shared Function GetProcedureFromBuffer(ProcID As Long, ByRef sdBuffer As SortedDictionary(Of Long, cls_VALLATRO_Procedure), typConnection As IConnectionVars, Optional bAddToBuffer As Boolean = True) As cls_VALLATRO_Procedure
        ' Same cache-or-load pattern as GetBatchCardFromBuffer, applied to procedures.
        Dim typProc As New cls_VALLATRO_Procedure
        Try
            If Not sdBuffer Is Nothing AndAlso (sdBuffer.Count > 0 And sdBuffer.ContainsKey(ProcID)) Then
                typProc = sdBuffer.Item(ProcID)
            Else
                typProc = clsProcedure.GetVALLATRO_Procedure(ProcID, typConnection, True)
                If bAddToBuffer Then
                    If sdBuffer Is Nothing Then sdBuffer = New SortedDictionary(Of Long, cls_VALLATRO_Procedure)
                    sdBuffer.Add(ProcID, typProc)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typProc
    End Function


#End Region


#Region "Classes"
    'Schedule Buffers
    Public Class clsWCShift
        Implements IEquatable(Of clsWCShift)
        ''' <summary>
        ''' The work centre and shift pair that identifies a schedule bucket.
        ''' </summary>
        Public _lWorkCentreID As Long
        Public _lShiftID As Long
        ''' <summary>
        ''' Held only so that Equals can report its own exceptions.
        ''' </summary>
        Private _typConnection As IConnectionVars

        Sub New(lWorkCentreID As Long, lShiftID As Long, typConnection As IConnectionVars)
            _lWorkCentreID = lWorkCentreID
            _lShiftID = lShiftID
            _typConnection = typConnection
        End Sub


        ''' <summary>
        ''' Two instances are equal when both the work centre ID and the shift ID match. Passing
        ''' Nothing throws inside the Try, is reported, and yields False.
        ''' </summary>
        Public Overloads Function Equals(typWCShift As clsWCShift) As Boolean Implements IEquatable(Of clsWCShift).Equals
            Try

                If _lWorkCentreID = typWCShift._lWorkCentreID And _lShiftID = typWCShift._lShiftID Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            End Try
            Return False
        End Function
    End Class

#End Region

End Class
