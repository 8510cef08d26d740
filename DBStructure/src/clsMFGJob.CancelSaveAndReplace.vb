Imports ZALDEREN.Utilities
Imports ZALDEREN.Conversions
Imports DBStructure.DemandDateSystem


Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails

    ' this function should be called if Kanban holds 'Wait for JobID'
    ' and the Job has been taken off the Shop Floor
    ' There are 3 scenarios:
    ' STATUS = COMPLETE - the replacement parts have already been issued so DON'T undo anything
    ' the U/M Return to Stock qty will be < 0 (Backflushed qty < Issued qty)
    ' STATUS = IN PROGRESS ONLY - Do nothing - there are no commitments
    ' STATUS = WAITING / IN PROGRESS - the replacement board has not yet been made, so it
    ' does not seem fair to penalise this board, just because it is out-of-stock - 
    ' the Kanban replacement needs to be postponed
    ' so what is needed is to create a new Job or Jobs to replace the missing one
    ' the new Jobs should replace the entire original Job, otherwise MRP backflushing will
    ' kill off the parent component with stock behind it in MRP when it subsequently backflushes
    ' if several new Jobs need to be produced to replace the stock board
    ' there is no requirement to assign Kanban to the new Job / Jobs - the Kanban can just follow
    ' in the standard way - the new Jobs must just be tagged as 'Close when Stock found'
    ' ERROR CONDITION - a Job has counted some delivered qty but some qty is outstanding to the 
    ' Allocations parts list.
    ' This should not happen, but if it does, Kanban will be assigned to the Job as a whole
    ' This will have been flagged in clsKanbanLink as a an error condition ( ErrorLevel = [error] )

    ' DBStruct 1.97
    Public Function CancelJob(lJobID As Long, Optional bOKifCancelled As Boolean = False) As Boolean
        ' Cancels a job only when nothing is completed or picked and no pick job is active. An
        ' already-cancelled job returns True only when bOKifCancelled is set; otherwise the
        ' user is warned and False is returned.
        Dim typMFGJob As LANTAVIA.Entities.cls_MFG_Job
        Dim sSQL As String = ""
        Dim bCancellingComplete As Boolean = False
        Dim iStatus As Integer = 0

        Try

            typMFGJob = GetMFG_Job(lJobID, False, True)
            If typMFGJob.StatusID = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", eMFGJobStatus.ComponentAllocating) Then
                bCancellingComplete = True
            End If

            If typMFGJob.StatusID = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", eMFGJobStatus.Cancelled) Then
                If bOKifCancelled Then
                    Return True 'place Kanban on back-order;  there are NO commitments to roll back
                End If
            End If

            If typMFGJob.StatusID = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", eMFGJobStatus.Cancelled) Then
                _chlHandler.MLMsg_Handler("clsMFGJob_4", MsgBoxStyle.Exclamation)
                Return False
            End If

            If typMFGJob.CompletedQuantity <> 0 Then
                ' This situation should not arise because a completed or partially completed Job should never have an unissued
                ' Allocation list
                ' A partially completed Job with a full allocations list should be handled in CancelPartCompletion()
                _chlHandler.MLMsg_Handler("clsMFGJob_5", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' DBStruct 1.15a 2021/06/07
            If typMFGJob.PickedQty <> 0 Then
                ' This situation should not arise because a completed or partially completed Job should never have an unissued
                ' Allocation list
                ' A partially completed Job with a full allocations list should be handled in CancelPartCompletion()
                _chlHandler.MLMsg_Handler("clsMFGJob_8", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' DBStruct 1.15b 2021/06/21
            If typMFGJob.ActivePickJobID > 0 Then
                _chlHandler.MLMsg_Handler("clsMFGJob_9", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' if we are really getting rid of all or part of this job, then return all parts
            ' to stock.   If we are merging the job into another existing job, then we keep the 
            ' parts where they are so that the merge (RTS) will be spot-on
            ' actually only roll back to stock the difference between current time for the job and
            ' the start-time of the process - the quantity required for that which has already been made
            ' remains Allocated on the Job

            ' roll back the allocated parts list which depends to some extent on the current JobStatus
            iStatus = clsParamVar.GetEnum(_typConnection, "MFG_JOB_STATUS", typMFGJob.StatusID)
            'DBStruct 2.13.6
            bCancellingComplete = False
            ' Recomputed from the enum so that the rollback matches how commitments were made
            ' in the reserving state; the value set above is overwritten.
            If iStatus = eMFGJobStatus.ComponentAllocating Then
                bCancellingComplete = True
            End If
            ' DBStruct 2.13.6
            If iStatus = eMFGJobStatus.WaitingForComponents _
                Or iStatus = eMFGJobStatus.ComponentAllocating _
                Or iStatus = eMFGJobStatus.PartPicked _
                Or iStatus = eMFGJobStatus.ComponentInProgress Then

                ' Only statuses that hold commitments produce rollback SQL. For other statuses
                ' sSQL stays empty and only the status changes.
                sSQL = GetSQL_RollbackCommitments(typMFGJob, bCancellingComplete)
            End If

            ' we already have undone the replacement parts issues as part of UndoIssue
            ' note that the Job is 'onhold' and reload The KanbanControl in the Allocation Form 
            ' with options of 'Back-Order' and 'Replace-Part'

            sSQL = sSQL & GetSQL_UpdateStatus(typMFGJob.ID, clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", eMFGJobStatus.Cancelled))

            ' The rollback and the status change are passed as one SQL string in a single
            ' call.
            Return clsCommonFunctions.CompleteTransaction(_typConnection, sSQL)

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Rewrites a job's process tree, operations, completion lines, scrap and external
    ''' movements by deleting and reinserting them. When bUpdateCommittedStock is set, it also
    ''' adjusts committed stock around the rewrite. It returns False at the first failed step,
    ''' and steps already executed are not undone here.
    ''' </summary>
    Private Function SaveJobData(typJob As LANTAVIA.Entities.cls_MFG_Job,
                                 bAllowNegativeStock As Boolean,
                                 dtsVarAllocate As DataSet,
                                 dtvParts As DataView,
                                 dtvCompleteJob As DataView,
                                 bIsComplete As Boolean,
                                 bUpdateCommittedStock As Boolean) As Boolean

        'DBStruct 2.13.6

        Dim bValid As Boolean = True

        Try

            Dim sSQL As String = ""
            Dim lNewID As Long
            Dim typProcess As New LANTAVIA.Entities.cls_MFG_BOMProcess
            Dim iResourceCount As Integer
            Dim htBOMProcessIDs As New Hashtable 'to update Parent ID as we go through
            Dim htJobOperationLineIDs As New Hashtable 'to update ID as we go through
            Dim lJobID As Long
            Dim iOperationCount As Integer
            Dim iNewJobStatus As Integer
            Dim eNewJobStatus As eMFGJobStatus
            Dim eOldJobStatus As eMFGJobStatus
            Dim typJobRecord As LANTAVIA.Entities.cls_MFG_Job
            ' DBStruct 2.0.1
            Dim bReservingParts As Boolean
            Dim bPrevStatusWasReserving As Boolean

            Dim objVariance As New clsMFGJobVariance(_typConnection)
            Dim objJobProcess As New clsMFGJobProcess(_typConnection)
            Dim objJobCompleteLine As New clsMFGJobCompleteLine(_typConnection)
            Dim objJobOperation As New clsMFGJobOperation(_typConnection)
            Dim objJobPartsUsed As New clsMFGJobPartsUsed(_typConnection)
            Dim objJobMaterial As New clsMFGJobScrap(_typConnection)
            Dim objJobExtMovement As New clsMFGJobExtMovement(_typConnection)

            lJobID = typJob.ID

            ' A missing process list is treated as empty, so the loop below inserts nothing
            ' and the tree stays deleted.
            If typJob.Processes Is Nothing Then typJob.Processes =
                New LANTAVIA.Entities.cls_MFG_BOMProcess() {}

            eNewJobStatus = clsParamVar.GetEnum(_typConnection, "MFG_JOB_STATUS", typJob.StatusID)
            eOldJobStatus = clsParamVar.GetEnum(_typConnection, "MFG_JOB_STATUS", typJob._PreviousStatusID)

            If eNewJobStatus = eMFGJobStatus.ComponentAllocating Then
                bReservingParts = True
            End If

            If eOldJobStatus = eMFGJobStatus.ComponentAllocating Then
                bPrevStatusWasReserving = True
            End If

            ' DBStruct 2.0.1 do this regardless of completion because the parts scanned in
            If bUpdateCommittedStock Then
                'DBStruct 2.13.6
                'Add back the current committed stock.
                If eOldJobStatus = eMFGJobStatus.WaitingForComponents _
                  Or eOldJobStatus = eMFGJobStatus.PartPicked _
                  Or eOldJobStatus = eMFGJobStatus.ComponentInProgress _
                  Or eOldJobStatus = eMFGJobStatus.ComponentAllocating Then

                    ' The rollback uses the previous status and reserving flag, since those
                    ' describe how the existing commitments were made. The new status and flag
                    ' are used only when committing again below.
                    sSQL = GetSQL_RollbackCommitments(typJob, bPrevStatusWasReserving)
                End If
            End If


            ' Deleting the whole process tree is sent in the same batch as the rollback, so
            ' both happen before CommitStock. Every process row is then reinserted with a new
            ' ID.
            sSQL = sSQL & "DELETE FROM MFG_JobProcess WHERE JobID = " & typJob.ID

            bValid = _dbcConnector.ExecTransaction(sSQL)

            If Not bValid Then
                Return False
            End If

            ' now remove any current committed stock
            If bUpdateCommittedStock Then
                If eNewJobStatus = eMFGJobStatus.WaitingForComponents _
                  Or eNewJobStatus = eMFGJobStatus.ComponentAllocating _
                  Or eNewJobStatus = eMFGJobStatus.PartPicked _
                  Or eNewJobStatus = eMFGJobStatus.ComponentInProgress Then

                    ' Only statuses that hold parts get new commitments. For any other new
                    ' status the commitments rolled back above are not replaced.
                    bValid = CommitStock(typJob, bReservingParts)
                    If Not bValid Then
                        Return False
                    End If
                End If

            End If

            '===================================================================
            ' now resave the BOM tree from the clipboard including any changes
            '===================================================================
            For iResourceCount = 0 To typJob.Processes.Length - 1

                typProcess = typJob.Processes(iResourceCount)
                typProcess.BOMID = lJobID

                ' first refresh parent ID in case we have changed it
                ' the search for JobProcessID will be successful if the
                ' parent process was encountered earlier on the list - bottom-up recursion
                If typProcess.ParentID > 0 Then
                    ' Parents must come earlier in Processes than their children, because only
                    ' rows already inserted are in htBOMProcessIDs. A missing key gives
                    ' Nothing, which converts to a ParentID of 0.
                    typProcess.ParentID = htBOMProcessIDs(typProcess.ParentID)
                End If

                sSQL = objJobProcess.GetSQL_Insert_MFG_JobProcess(typProcess)
                bValid = _dbcConnector.ExecTransaction(sSQL)
                If Not bValid Then
                    Return False
                End If

                ' The identity is the key for remapping children and operation lines, so a
                ' NULL here stops the save.
                If bValid And IsDBNull(_dbcConnector.Identity) Then
                    _chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, "***sql Insert MFGJobProcess OK, but NULL ID returned***") ' DBStruct 4.8b
                    Return False
                End If

                lNewID = _dbcConnector.Identity
                ' When _OtherBOMNodeID is set, the new ID is stored under that node instead of
                ' under the process's own ID. Children and operation lines that point at the
                ' old process ID are then not remapped. Several processes may share one node,
                ' and each insert overwrites the entry, so the last one wins: two processes
                ' with node 40 inserted as 101 and then 102 leave 40 mapped to 102.
                If typProcess._OtherBOMNodeID > 0 Then 'there is an alternative node specified
                    ' there may be more than one pointer here if it has been applied to more than one sub-job
                    htBOMProcessIDs.Item(typProcess._OtherBOMNodeID) = lNewID
                    typProcess._OtherBOMNodeID = lNewID
                Else
                    htBOMProcessIDs.Item(typProcess.ID) = lNewID
                    typProcess.ID = lNewID
                End If


                ' Only negative-quantity process rows get their replacement product ID updated
                ' after insertion, and only in an incomplete job that is waiting for or
                ' allocating components.
                If typProcess.Quantity < 0 And Not bIsComplete _
                  AndAlso (eNewJobStatus = eMFGJobStatus.WaitingForComponents Or eNewJobStatus = eMFGJobStatus.ComponentAllocating) Then
                    ' we are completing a parts list which completes the original but also a 3rd party step 1 which
                    ' may at some stage have been changed for a different (complete) product
                    ' we must not delete the disassembly of this part - the reversing user may want to split the parts
                    ' if he stops at the 3rd party change step

                    objJobProcess.UpdateMFG_JobReplaceProductID(typProcess)

                End If

            Next

            ' ==============================
            ' now save the operation lines
            ' ==============================
            sSQL = "DELETE FROM MFG_JobOperation WHERE JobID = " & typJob.ID
            bValid = _dbcConnector.ExecTransaction(sSQL)
            If Not bValid Then
                Return False
            End If

            For iOperationCount = 0 To typJob.OperationLines.Length - 1
                typJob.OperationLines(iOperationCount).JobID = typJob.ID

                ' now refresh the BOM ID
                If typJob.OperationLines(iOperationCount).BOMNodeID > 0 Then
                    ' This is the same remap as for process parents. An operation whose node
                    ' was not inserted in this save gets BOMNodeID 0.
                    typJob.OperationLines(iOperationCount).BOMNodeID = htBOMProcessIDs(typJob.OperationLines(iOperationCount).BOMNodeID)
                End If

                sSQL = objJobOperation.GetSQL_Insert_MFG_JobOperation(typJob.OperationLines(iOperationCount))

                If typJob.OperationLines(iOperationCount)._Offsite = LANTAVIA.Enums.YesNoType.No Then
                    'dbstruct 2.04
                    sSQL = sSQL & vbNewLine & " DELETE FROM MFG_JobExtMovement "
                    ' This uses the operation's ID as held before this save, since the
                    ' object's ID is not changed after the insert. Operations that are not
                    ' off-site lose their external movements.
                    sSQL = sSQL & " WHERE OperationID = " & typJob.OperationLines(iOperationCount).ID
                End If

                bValid = _dbcConnector.ExecTransaction(sSQL)

                If Not bValid Then
                    Return False
                End If

                If bValid And IsDBNull(_dbcConnector.Identity) Then
                    _chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, "***sql Insert MFGJobExtMovement OK, but NULL ID returned***") ' DBStruct 4.8b
                    Return False
                End If

                lNewID = _dbcConnector.Identity
                ' Maps old to new operation IDs; the external movements are remapped through
                ' this below.
                htJobOperationLineIDs.Item(typJob.OperationLines(iOperationCount).ID) = lNewID

            Next

            '================
            ' Save Parts Used
            '================
            bValid = objJobPartsUsed.SaveJobPartsUsed(typJob, bIsComplete, bAllowNegativeStock, _typConnection)
            ' Exit Function returns the function's own default value, False, not bValid.
            If Not bValid Then Exit Function

            '============================================
            ' Save Completion Lines - there may be none
            '============================================
            sSQL = "DELETE FROM MFG_JobCompleteLine WHERE JobID = " & typJob.ID
            bValid = _dbcConnector.ExecTransaction(sSQL)
            If Not bValid Then
                Return False
            End If

            'DBStruct 1.9 include further option to save partial completions
            ' DBStruct 1.97 ObjectState parameter
            Select Case eNewJobStatus

                ' DBStruct 1.9
                Case eMFGJobStatus.WaitingForComponents, eMFGJobStatus.PartPicked,
                  eMFGJobStatus.ComponentInProgress, eMFGJobStatus.PartComplete

                    ' Only these four statuses rewrite completion lines and call
                    ' UpdateStockLevels. For any other status the completion lines deleted
                    ' above stay deleted.
                    If bValid Then
                        If typJob.CompletionLines Is Nothing Then _
                          typJob.CompletionLines = New LANTAVIA.Entities.cls_MFG_JobCompleteLine() {}

                        For iOperationCount = 0 To typJob.CompletionLines.Length - 1
                            typJob.CompletionLines(iOperationCount).JobID = typJob.ID
                            sSQL = objJobCompleteLine.GetSQL_Insert_MFG_JobCompleteLine(typJob.CompletionLines(iOperationCount))

                            'DBStruct 1.8
                            bValid = _dbcConnector.ExecTransaction(sSQL)
                            If Not bValid Then
                                Return False
                            End If

                            If bValid And IsDBNull(_dbcConnector.Identity) Then
                                _chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, "***sql Insert MFGJobCompleteLine OK, but NULL ID returned***") ' DBStruct 4.8b
                                Return False
                            End If

                            ' The new identity goes in _NewID, and the line's ID keeps its
                            ' value from before the save.
                            typJob.CompletionLines(iOperationCount)._NewID = _dbcConnector.Identity
                        Next    ' the completion line loop

                        ' resend any back-order transaction
                        bValid = UpdateStockLevels(typJob, bAllowNegativeStock, dtsVarAllocate, dtvParts, dtvCompleteJob,
                                                 bIsComplete)
                        If Not bValid Then
                            Return False
                        End If
                    Else
                        Return False
                    End If

            End Select

            '==================================================================
            ' External Movement may only be created or deleted on the save tab
            '==================================================================

            ' ==============================
            ' now save the scrap lines
            ' ==============================
            sSQL = "DELETE FROM MFG_JobScrap WHERE JobID = " & typJob.ID
            bValid = _dbcConnector.ExecTransaction(sSQL)
            If Not bValid Then
                Return False
            End If

            If typJob.ScrapLines Is Nothing Then typJob.ScrapLines = New LANTAVIA.Entities.cls_MFG_JobScrap() {}

            For iOperationCount = 0 To typJob.ScrapLines.Length - 1
                typJob.ScrapLines(iOperationCount).JobID = typJob.ID
                sSQL = objJobMaterial.GetSQL_Insert_MFG_JobScrap(typJob.ScrapLines(iOperationCount))
                bValid = _dbcConnector.ExecTransaction(sSQL)
                If Not bValid Then
                    Return False
                End If
            Next

            '' ==============================
            '' now save the External Movement lines
            '' ==============================
            If typJob.ExternalMovementLines Is Nothing Then typJob.ExternalMovementLines = New LANTAVIA.Entities.cls_MFG_JobExtMovement() {}
            For iOperationCount = 0 To typJob.ExternalMovementLines.Length - 1
                typJob.ExternalMovementLines(iOperationCount).JobID = typJob.ID

                ' need to make sure that the operationID is correctly assigned -this may not be the case here
                ' because the operation could have been saved in the current transaction update from
                ' the tab object on the JobForm, without being saved at database level as part of this transaction
                lNewID = htJobOperationLineIDs.Item(typJob.ExternalMovementLines(iOperationCount).OperationID)
                typJob.ExternalMovementLines(iOperationCount).OperationID = lNewID
                ' Movement rows are not cleared before this loop, unlike the other line
                ' tables. Rows that already have an ID are updated in place, and only new ones
                ' are inserted.
                If typJob.ExternalMovementLines(iOperationCount).ID > 0 Then
                    sSQL = objJobExtMovement.GetSQL_Update_MFG_JobExtMovement(typJob.ExternalMovementLines(iOperationCount))
                Else
                    sSQL = objJobExtMovement.GetSQL_Insert_MFG_JobExtMovement(typJob.ExternalMovementLines(iOperationCount))
                End If
                bValid = _dbcConnector.ExecTransaction(sSQL)
                If Not bValid Then
                    Return False
                End If
            Next

            ' now cleanup the old Extmvt lines where the corresponding operation has 
            ' been removed/re-set

            sSQL = "DELETE FROM MFG_JobExtMovement WHERE JobID = " & lJobID & " AND OperationID NOT IN("

            ' This must run after the operations are reinserted and the movements remapped to
            ' the new operation IDs. Any movement still pointing at an operation ID no longer
            ' present for this job is deleted.
            sSQL = sSQL & "SELECT ID FROM MFG_JobOperation WHERE JobID = " & lJobID & ") "

            bValid = _dbcConnector.ExecTransaction(sSQL)
            If Not bValid Then
                Return False
            End If

            ' save variance here because it applies to complete and incomplete jobs
            bValid = objVariance.SaveVariances(typJob)

        Catch ex As Exception
            CommonLibrary.clsCommonFunctions.DebugWriteline("clsMFG(556)" & ex.Message)
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        ' When every step succeeds, the result is that of SaveVariances.
        Return bValid

    End Function


    Public Function MatchReplacements(lJobID As Long, bWithinTxn As Boolean) As Boolean

        Dim bValid As Boolean = True

        Return True
    End Function    ' MatchReplacements

    ' these lines are all at top-level of the FROM Job and will normally have ParentID = 0
    ' they must all descend from the same replacement line at level = 1
    Private Function DoesJobContainAllComponents(dicJobProducts As Dictionary(Of Long, Decimal),
                                                 dicProducts As Dictionary(Of Long, Decimal)) As Boolean

        ' Returns True only when both dictionaries hold the same number of products and each
        ' job quantity is at least the required one. For example, job {A:5, B:2} against {A:4,
        ' B:2} gives True, while {A:3, B:2} gives False. A product missing from dicProducts
        ' throws KeyNotFoundException, which is reported and gives False.
        Try

            If dicJobProducts.Count <> dicProducts.Count Then Return False

            DoesJobContainAllComponents = True

            For Each lProductID In dicJobProducts.Keys
                If dicJobProducts(lProductID) < dicProducts.Item(lProductID) Then
                    Return False
                End If
            Next

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try


    End Function    ' DoesJobContainAllComponents

    ' these parts will always have the same product
    ' lJobFrom may contain the same product arising out of partial completions of a different one
    ' lJobTo must form the complete parts list to be backflushed so he whole of this list must be included
    Private Function SaveReplaceProduct(lParentIDFrom As Long, lSubJobIDTo As Long, bWithinTxn As Boolean) As Boolean
        ' Copies a parent process line and its direct children into sub-job lSubJobIDTo as
        ' added rows under that sub-job's top-level line. It then marks the source rows as
        ' applied to that sub-job with SOHQuantity 0. It opens and commits its own transaction
        ' only when bWithinTxn is False.
        Dim dtsJob As DataSet
        Dim sSQL As String = ""
        Dim dtsTo As DataSet
        Dim lSortingPos As Long
        Dim lNewJobProcessID As Long
        Dim bSaveReplaceProduct As Boolean = False

        Try
            Dim objMFGJobProcess As New clsMFGJobProcess(_typConnection)

            'DBStruct 3,23,24

            ' lSubJobIDTo must be an existing sub-job of any higher order circus as described above
            ' get the current max sorting position
            sSQL = "SELECT MAX(SortingPosition) AS SortingPosition FROM MFG_JOBProcess WHERE JobID = " & lSubJobIDTo

            dtsJob = _dbcConnector.GetDataSet(sSQL)
            Dim eReturnCode = _dbcConnector.DatasetIsEmpty(dtsJob)
            If eReturnCode = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Exit Function here returns False, the function's default value.
                Exit Function
            ElseIf eReturnCode = LANTAVIA.Enums.TrueFalseErrorType.True Then
                Exit Function
            End If
            ' A sub-job with no process rows makes MAX return NULL. The function then returns
            ' False, either at the empty check or when converting that value to Long throws.
            lSortingPos = dtsJob.Tables(0).Rows(0)("SortingPosition")

            ' you need the reference to the top-level record in the To-Sub-Job
            sSQL = "SELECT ID FROM MFG_JOBProcess WHERE ParentID = 0 AND TopLevel = 1 AND JobID = " & lSubJobIDTo

            dtsJob = _dbcConnector.GetDataSet(sSQL)
            eReturnCode = _dbcConnector.DatasetIsEmpty(dtsJob)
            If eReturnCode = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            ElseIf eReturnCode = LANTAVIA.Enums.TrueFalseErrorType.True Then
                Exit Function
            End If
            Dim lNewParentID As Long = dtsJob.Tables(0).Rows(0)("ID")

            ' Both lookups above run outside the transaction. When bWithinTxn is True, the
            ' caller owns commit and rollback.
            If Not bWithinTxn Then
                If Not _dbcConnector.BeginTransaction Then
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                End If
            End If


            ' get the parent line and all the members of its circus
            sSQL = "SELECT ID FROM MFG_JOBProcess "
            sSQL = sSQL & " WHERE (ParentID = " & lParentIDFrom & " OR ID = " & lParentIDFrom & ")"

            ' null SortingPosition is the top-level line
            sSQL = sSQL & " Order by SortingPosition, ID"

            dtsTo = _dbcConnector.GetDataSet(sSQL)
            ' If no source rows are found, bSaveReplaceProduct stays False and nothing is
            ' marked.
            If _dbcConnector.DatasetIsEmpty(dtsTo) = LANTAVIA.Enums.TrueFalseErrorType.False Then
                For Each drow As DataRow In dtsTo.Tables(0).Rows
                    Dim lOldID As Long = drow("ID")

                    Dim typJobProcess As LANTAVIA.Entities.cls_MFG_BOMProcess
                    typJobProcess = objMFGJobProcess.GetMFG_JobProcess(lOldID)  ' GetEmpty record

                    typJobProcess.BOMID = lSubJobIDTo
                    typJobProcess.ParentID = lNewParentID
                    ' Copies are numbered on from the sub-job's current maximum: with a
                    ' maximum of 12 and three rows, they get 13, 14 and 15.
                    lSortingPos = lSortingPos + 1
                    typJobProcess.SortingPosition = lSortingPos
                    typJobProcess.Level = 1
                    ' The source parent becomes level 1 under the top-level line, and its
                    ' children level 2.
                    If lOldID <> lParentIDFrom Then typJobProcess.Level = 2

                    ' DBStruct 1.0 flags that this is an ad-hoc addition which will be wiped out when the sub-job is uncompleted
                    typJobProcess.IsAddedProduct = 1
                    sSQL = objMFGJobProcess.GetSQL_Insert_MFG_JobProcess(typJobProcess)
                    bSaveReplaceProduct = _dbcConnector.ExecTransaction(sSQL)
                    ' A failed insert leaves bSaveReplaceProduct False. That skips the marking
                    ' update and, when this function owns the transaction, leads to a
                    ' rollback.
                    If Not bSaveReplaceProduct Then Exit For
                    If lOldID = lParentIDFrom Then
                        ' capture the ID of the new parent
                        If bSaveReplaceProduct And IsDBNull(_dbcConnector.Identity) Then
                            _chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, "***sql Insert MFGJobProcess OK, but NULL ID returned***") ' DBStruct 4.8b
                            bSaveReplaceProduct = False
                        End If
                        If bSaveReplaceProduct Then
                            lNewParentID = _dbcConnector.Identity
                        End If
                    End If

                Next
            End If

            ' Marks the source's direct children, and the source parent itself only when its
            ' OtherBOMID is positive, so these rows record lSubJobIDTo.
            If bSaveReplaceProduct Then
                ' the ID of the parent line in the From-Sub-Job now becomes the Parent ID here
                ' Identity will get the ID of the first record (which is the From-Job)
                sSQL = "Update MFG_JobProcess SET AppliedToSubJobID = " & lSubJobIDTo      ' we know where to revert this portion of the Allocations List too
                ' DBStruct 1.7f
                sSQL = sSQL & ", SOHQuantity = 0 "

                ' the Add portion of the data is the parent of the newly created parts list
                sSQL = sSQL & " WHERE ParentID = " & lParentIDFrom

                ' there may be some nodes that are being replaced that are not descendants of the top-level node
                sSQL = sSQL & " OR (OtherBOMID > 0 AND ID = " & lParentIDFrom & ")"

                bSaveReplaceProduct = _dbcConnector.ExecTransaction(sSQL)
            End If

            If Not bWithinTxn Then

                If bSaveReplaceProduct Then
                    bSaveReplaceProduct = _dbcConnector.CommitTransaction
                End If

                ' Rolls back on any failure, including a failed commit, then reports and
                ' clears any stored connector error.
                If Not bSaveReplaceProduct Then
                    _dbcConnector.RollbackTransaction()
                    If _dbcConnector.GetErrorException IsNot Nothing Then
                        _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                            _dbcConnector.GetErrorException,
                                            MsgBoxStyle.Critical)
                        Call _dbcConnector.ClearErrorException()
                    End If
                End If
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSaveReplaceProduct

    End Function    ' SaveReplaceProduct

End Class
