Imports System.Math
Imports System.Reflection
Imports CentralHandlerLibrary.clsImportLibrary
Imports CentralHandlerLibrary.Handler
Imports LANTAVIA.Interfaces


Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails


    ''' <summary>
    ''' Returns an empty string when the requested job is already completed or cancelled. Returns a
    ''' message when the requested job is found closed inside the loop. Otherwise it returns the
    ''' last failure message, because a failure on one job does not stop the others. bAndChildJobs
    ''' defaults to 1, which converts to True.
    ''' </summary>
    Public Function MFGJobComplete(ByVal lJobID As Long, ByVal lUserID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bAndChildJobs As Boolean = 1, Optional ByVal bGetRelatedJobs As Boolean = False) As String

        Dim strReturn As String = ""

        Try


            Dim typMfgJob As New LANTAVIA.Entities.cls_MFG_Job

            ' This job  is parent job of the job thats requested.
            Dim typParentMfgJob As New LANTAVIA.Entities.cls_MFG_Job

            Dim bReturn As Boolean

            ' Set a default value of True to update all MFG variation columns regardless of  
            ' whether the warehouseID was changed.
            Dim bsaveWarehousedID As Boolean = True
            Dim bSavePartsUsedWarehouse As Boolean = True

            Dim dtvVarCreate As DataView
            Dim dtvExistVariance As DataView
            Dim dtvJobsReqDM As DataView
            Dim dtsVarAlloc As DataSet
            Dim dtsAllJobs As DataSet
            Dim dtsChildJobs As New DataSet

            Dim strSQL As String = ""


            Dim decInitialQty As Decimal
            Dim decThisComplete As Decimal

            ' Formatting to a string and converting back drops fractional seconds. The same
            ' timestamp is stamped on every job completed in this call.
            Dim dtmDateTime As DateTime = Format((DateTime.Now), "yyyy/MM/dd HH:mm:ss")


            Dim lNumChildren As Integer
            Dim lThisJobID As Long = lJobID
            ' These lookups go through the class field _typConnection, not the typConnection
            ' parameter.
            Dim lCompletedStatus As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5)
            Dim lCancelledStatus As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1)


            Dim clsJobProcess As New clsMFGJobProcess(_typConnection)
            Dim blnFromFrmGovern As Boolean = False
            Dim lChassisComplete As Long = clsParamVar.GetID(_typConnection, "CHASSIS_STATUS", 3)

            typMfgJob = GetMFG_Job(lJobID, False, True)

            If typMfgJob.StatusID = lCompletedStatus Or typMfgJob.StatusID = lCancelledStatus Then


                Return ""
            End If

            ' If we do try to complete a sub job directly then a sub job  would come back as the typmfgjob
            '  so we need the parent to check for warehouse.
            typParentMfgJob = GetMFG_Job(typMfgJob.TopMostJobID, False, True)
            If typMfgJob.WarehouseID = 0 Then typMfgJob.WarehouseID = typParentMfgJob.WarehouseID


            dtsAllJobs = GetAllRelatedJobs(lJobID, bGetRelatedJobs)

            For Each rowJobID As DataRow In dtsAllJobs.Tables(0).Rows
                ' lJobID is reused as the loop variable; lThisJobID keeps the requested job for
                ' the checks and the bin reset below.
                lJobID = rowJobID(0)
                If bAndChildJobs Then
                    dtsChildJobs = GetAllChildJobs(lJobID, True, False)
                    lNumChildren = dtsChildJobs.Tables(0).Rows.Count

                Else
                    lNumChildren = 1
                End If

                ' Child rows are processed from the last row to the first, because the counter is
                ' decremented before it is used as the row index. For example, three rows give
                ' indexes 2, 1, 0.
                Do While lNumChildren > 0
                    lNumChildren = lNumChildren - 1

                    ' If the Doing only ONE job then check if this is the job we want to complete.
                    If bAndChildJobs Then
                        lJobID = dtsChildJobs.Tables(0).Rows(lNumChildren)(0)
                    Else
                        ' As we only got the children when we did not pass in the all child jobs then set 
                        ' the index so we get out of the loop . Jobs handled now are the one passed in
                        ' and possibly some other jobs that are in the chain of related jobs such as where
                        ' this jobs scrap is the next jobs mergin in stock.
                        lNumChildren = 0

                    End If

                    typMfgJob = GetMFG_Job(lJobID, False, True)
                    If typMfgJob.WarehouseID = 0 Then typMfgJob.WarehouseID = typParentMfgJob.WarehouseID

                    decInitialQty = typMfgJob.Quantity
                    'Set decThisComplete to the remaining completed quantity
                    decThisComplete = typMfgJob.Quantity - typMfgJob.CompletedQuantity


                    ' Already closed jobs in the chain are skipped. Only the requested job itself
                    ' produces a message, and that ends the whole run.
                    If typMfgJob.StatusID = lCompletedStatus Then
                        If lJobID = lThisJobID Then
                            Return "Job " & typMfgJob.JobNumber & " is completed. "
                        Else
                            Continue Do
                        End If
                    End If


                    If typMfgJob.StatusID = lCancelledStatus Then
                        If lJobID = lThisJobID Then
                            Return "Job " & typMfgJob.JobNumber & " is cancelled. "
                        Else
                            Continue Do
                        End If
                    End If

                    ' Get additional job information such as operation lines etc.
                    GetMFGJob_AdditionalDetails(typMfgJob)


                    'Set field values for the completed  Job. 
                    typMfgJob.LastUserID = lUserID
                    typMfgJob.DateCompleted = dtmDateTime

                    ' Used for the product module status_col   
                    typMfgJob.StatusID = lCompletedStatus
                    typMfgJob.LastCompletionDate = dtmDateTime

                    ' Populate dtvJobsReqDM
                    dtvJobsReqDM = GetBOMParts(typMfgJob, decThisComplete, True)

                    ApplyVariations(typMfgJob, dtvJobsReqDM, True, -1, Nothing)

                    ' AcceptChanges marks the rows from ApplyVariations as unchanged before the
                    ' filter hides zero-quantity lines.
                    dtvJobsReqDM.Table.AcceptChanges()
                    dtvJobsReqDM.RowFilter = "Quantity <> 0"


                    ' Populate dtsVarAlloc
                    dtsVarAlloc = PopulateDtsVarAllocate(typMfgJob, decThisComplete, decInitialQty)

                    ' This must run before CompletedQuantity is set to Quantity below. The
                    ' completion line takes Quantity - CompletedQuantity, so run afterwards it
                    ' would get 0 and no line would be added.
                    If CreateACompletionLine(typMfgJob) = False Then
                        strReturn = "Problem completing Job (Completion Lines)  " & typMfgJob.JobNumber
                        ' The job is left unsaved and the loop goes on; a later failure overwrites
                        ' this message.
                        Continue Do
                    End If


                    Dim blnSaveChainInstructions As Boolean


                    ' Populate dtvVarCreate
                    ' Keep getting the details from the BOM because the BomPart lines are being
                    ' updated with the quantity that has been created. Then the variance will be
                    ' redone even when the job is completed.            
                    dtvVarCreate = GetBOMParts(typMfgJob, decInitialQty, True)

                    ApplyVariations(typMfgJob, dtvVarCreate, True, -1, Nothing)
                    ' Section added since Variance Tab in this module is not populated with Variances.

                    dtvVarCreate.Table.AcceptChanges()
                    dtvVarCreate.RowFilter = "Quantity <> 0"

                    ' On final completion of the job the decThisComplete should equal the remainder
                    ' of the production to be completed.

                    decThisComplete = CDec(typMfgJob.Quantity - typMfgJob.CompletedQuantity)

                    bReturn = PopulatePartsUsed(decThisComplete, typMfgJob, dtsVarAlloc, typConnection)

                    clsCommonFunctions.DebugWriteline("clsMFGJob(3802) Processes:" & typMfgJob.Processes.Count & " dtsVarAlloc:" & dtsVarAlloc.Tables(0).Rows.Count)

                    If bReturn = False Then
                        strReturn = "Problem completing Job (Parts Used) " & typMfgJob.JobNumber
                        Continue Do
                    End If

                    ' These are set only after the parts used are built, since those are computed
                    ' from the remaining quantity.
                    typMfgJob.OutstandingQuantity = 0
                    typMfgJob.CompletedQuantity = typMfgJob.Quantity
                    blnFromFrmGovern = False
                    bSavePartsUsedWarehouse = True

                    bReturn = UpdateMFG_Job(typMfgJob, bsaveWarehousedID, dtsVarAlloc, dtvVarCreate, dtvJobsReqDM, bSavePartsUsedWarehouse, blnFromFrmGovern)
                    If bReturn = False Then
                        strReturn = "Problem completing Job (in Update) " & typMfgJob.JobNumber
                    End If
                    If bReturn = True Then

                        ' The chassis is marked complete only after the job update succeeds, as a
                        ' separate statement.
                        If typMfgJob.ChassisID > 0 Then
                            strSQL = "UPDATE MFG_Chassis set StatusID = " & lChassisComplete & " WHERE ID = " & typMfgJob.ChassisID
                            _dbcConnector.ExecSQL(strSQL)
                        End If


                    End If

                Loop
            Next


            ' Only the bin reset runs inside this transaction; the job, parts used and chassis
            ' updates above are already written. If BeginTransaction returns False, the bin reset
            ' is skipped. It uses lThisJobID, the job originally requested, since lJobID was
            ' reassigned in the loop.
            If _dbcConnector.BeginTransaction Then
                clsJobProcess.UpdateMFG_JobProcessBinID(lThisJobID, typConnection, 0, 0, 0, 0)

                _dbcConnector.CommitTransaction()
            End If

        Catch ex As Exception
            ' Exceptions are logged, not rethrown. The caller gets whatever message was collected,
            ' which may be empty.
            _chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return strReturn


    End Function
    '''<Summary> 
    '''<para>Checks if jobs have negative (overproduction)allocations for materials.</para> 
    '''<para Lang="vb">Description of MFGJobNegativeStock.</para>
    '''<param name="lJobID">?? Top of  jobs stock chain</param> 
    '''<param name="bFix">Activate production of Top jobs stock chain if yes explains if Negative allocation are to be fixed or not.</param>
    '''<param name="bReport">?? Top of jobs stock chain </param>
    '''</summary> 
    Public Function MFGJobNegativeStock(lJobID As Long, ByVal bFix As Boolean, ByVal bReport As Boolean) As Long

        Dim lTopJobID As Long
        Dim typMfgJob As New LANTAVIA.Entities.cls_MFG_Job

        Dim lJobPartID As Long
        Dim dtsLoop As DataSet
        Dim decJobPartQty As Decimal

        '------------------------jobPart----------- -----parent     ---grand----- grand --parent  ---job----parent ----job---grand 
        '------------------------Sent in using UI---- -----top parent -- ts parent-------------------do not know the names---------
        Dim lIsAssembly As Integer
        Dim decJobPartsIsAssemblyMultiplier As Decimal
        Dim decJobPartsIsAssemblyQuantity As Decimal
        Dim decJobPartsIsAssemblySOHQty As Decimal
        Dim dtsLoopParents As DataSet

        Dim decMaxToReduceByParent As Decimal
        Dim decAmountToReduce As Decimal
        Dim decMaxToReduce As Decimal                          '– THE MAX that this job can have taken form it
        Dim decMaxToReduceSOH As Decimal                       '-- the SOH to remove to this job


        Dim strSQL As String
        Dim strReport As String = " "
        Dim strReturn As String = ""

        Dim dtsJobProcess As DataSet
        Dim dtsMoves As DataSet
        Dim lProductID As Long
        Dim decCurrQuantity As Decimal

        Dim lJobComplete As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5)
        Dim lJobCancelled As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1)
        Dim typMFGJobProcess As New LANTAVIA.Entities.cls_MFG_BOMProcess

        ' Returns 0 when no product is negative, when a closed job is asked to be fixed, after
        ' fixing, or after an error. Otherwise it returns a negative product's ID.
        Try
            typMfgJob = GetMFG_Job(lJobID, False, True)

            ' Do not fix if Job is completed or cancelled
            If bFix Then
                ' The closed-job check applies only when fixing; a check or report still runs on
                ' completed or cancelled jobs.
                If typMfgJob.StatusID = lJobComplete Or typMfgJob.StatusID = lJobCancelled Then
                    Return 0
                End If
            End If


            ' TopMostJobID wins over ParentJobID when both are set, so the queries below scan the
            ' chain under that job; otherwise the ID passed in is used.
            If typMfgJob.ParentJobID > 0 Then
                lJobID = typMfgJob.ParentJobID

            End If

            If typMfgJob.TopMostJobID > 0 Then
                lJobID = typMfgJob.TopMostJobID

            End If

            strSQL = "SELECT * FROM "
            strSQL = strSQL & " ( select MAX(JBI.ProductID) as ProductID, SUM(JBI.Quantity) as Quantity, SUM(JBI.SOHQuantity) as SOHQuantity   "
            strSQL = strSQL & " , MAX(PRD.Code) as ProductCode , MAX(PRD.LongDescription) as ProductDescription "
            strSQL = strSQL & " from MFG_JobProcess JBI "
            strSQL = strSQL & " Join MFG_Job JOB on JOB.ID = JBI.JobID "
            strSQL = strSQL & " Join Product PRD on PRD.ID = JBI.ProductID "
            strSQL = strSQL & " WHERE JOB.topmostJobID = " & lJobID
            strSQL = strSQL & " AND JBI.AppliedToSubJobID = 0 "
            ' Totals each product over the chain, ignoring lines with AppliedToSubJobID set, and
            ' keeps only products whose total is negative.
            strSQL = strSQL & " GROUP BY JBI.ProductID  ) as JOBProductTotals WHERE Quantity < 0 "

            ' Find list of products that we need to correct.
            dtsJobProcess = _dbcConnector.GetDataSet(strSQL)

            ' Any result other than FALSE, whether empty or an error, means there is nothing to
            ' correct, and 0 is returned.
            If _dbcConnector.DatasetIsEmpty(dtsJobProcess) <> LANTAVIA.Enums.TrueFalseErrorType.[FALSE] Then Return 0

            'Get the first negative product from the BomParts.
            lProductID = dtsJobProcess.Tables(0).Rows(0)("ProductID")

            ' Check-only mode returns the first negative product. The query has no ORDER BY, so
            ' which product comes first is not fixed.
            If bReport = False And bFix = False Then
                Return lProductID
            End If

            ' Instead of giving the invocation reason to the caller, he caller will check if the value returned is >0 before providing an invocation reason.
            strReport = ""
            If bReport Then

                For Each rowJobPartPrdct As DataRow In dtsJobProcess.Tables(0).Rows
                    strReport = strReport & "[" & rowJobPartPrdct("ProductCode") & "] "
                    strReport = strReport & rowJobPartPrdct("ProductDescription") & " "
                    strReport = strReport & rowJobPartPrdct("Quantity") & ","

                Next

                ' Answering No leaves the data untouched and still returns the product ID, so the
                ' caller knows negatives exist. Answering Yes turns on fixing.
                If _chlHandler.MLMsg_Handler("frmMFgJob_56", vbQuestion Or vbYesNo, strReport) = vbNo Then
                    Return lProductID
                Else
                    bFix = True
                End If
            End If

            For Each rowJobPartPrdct As DataRow In dtsJobProcess.Tables(0).Rows
                lProductID = rowJobPartPrdct("ProductID")
                decCurrQuantity = rowJobPartPrdct("Quantity")

                strSQL = "SELECT JBI.*, JOB.Quantity AS ParentMultiplier, isNUll(JOBP.DebitAssemblyOnly, 0) as ParentDebitAssemblyOnly "
                strSQL = strSQL & " from MFG_JobProcess JBI "
                strSQL = strSQL & " Join MFG_Job JOB on JOB.ID = JBI.JobID "
                strSQL = strSQL & " LEFT Join MFG_JobProcess JOBP on JOBP.ID = JBI.ParentID "
                strSQL = strSQL & " WHERE JOB.topmostJobID = " & lJobID
                strSQL = strSQL & " AND JBI.ProductID = " & lProductID
                strSQL = strSQL & " AND JBI.Quantity < 0 "
                strSQL = strSQL & " AND JBI.AppliedToSubJobID = 0 "

                dtsLoop = _dbcConnector.GetDataSet(strSQL)

                For Each rowJobPart As DataRow In dtsLoop.Tables(0).Rows
                    ' Stop once the running product total is no longer negative.
                    If decCurrQuantity >= 0 Then
                        Exit For
                    End If
                    'This is the BomPart.Quantity.
                    lJobPartID = rowJobPart("ID") '  can also be called bomPartID
                    decJobPartQty = CDec(rowJobPart("Quantity"))
                    decJobPartsIsAssemblyMultiplier = CDec(rowJobPart("ParentMultiplier"))
                    lIsAssembly = CInt(rowJobPart("ParentDebitAssemblyOnly"))

                    ' Lines whose parent line is marked debit-assembly-only (flag 1) are left
                    ' unchanged.
                    If lIsAssembly <> 1 Then

                        ' This remaining quantity removed from a chain Needs to look at whether it is assembly etc
                        '  but this function is not covering this.
                        If decCurrQuantity >= decJobPartQty Then
                            decAmountToReduce = decJobPartQty - decCurrQuantity
                            decCurrQuantity = 0
                        Else
                            decCurrQuantity = decCurrQuantity - decJobPartQty
                            decAmountToReduce = 0
                        End If


                        ' ParentMultiplier is the Quantity of the job that owns the line. For
                        ' example, a job quantity of 4 and decAmountToReduce of -3 give an
                        ' SOHQuantity of -12.
                        If decJobPartsIsAssemblyMultiplier <> 0 And lIsAssembly = 0 Then
                            decMaxToReduceByParent = decJobPartsIsAssemblyMultiplier * decAmountToReduce
                        Else
                            decMaxToReduceByParent = decAmountToReduce
                        End If

                        clsCommonFunctions.DebugWriteline("clsMFGJob(5029) productID to be reduced " & lProductID)
                        ' Quantity and SOHQuantity are overwritten, not adjusted, and each UPDATE
                        ' runs on its own without a transaction.
                        strSQL = "UPDATE MFG_JobProcess SET Quantity = " & decAmountToReduce _
                & ", SOHQuantity = " & decMaxToReduceByParent

                        strSQL = strSQL & " WHERE ID = " & lJobPartID

                        _dbcConnector.ExecSQL(strSQL)


                    End If
                Next
                ' In report mode only the first product is corrected before returning.
                If bReport Then Return lProductID

            Next

        Catch ex As Exception
            _chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)

        End Try

        ' It would never negative if it was, so return 0 to Caller.
        Return 0

    End Function

    ''' <summary>
    ''' The Job passed in is marked as cancelled and therefore its
    ''' child jobs are also marked here as cancelled.
    ''' </summary>
    ''' <param name="lJobID">JobID that we want cancelled</param>
    ''' <param name="bAndChildJobs">We can cancel the child jobs (set as default value or not</param>
    Public Function MFGJobCancel(ByVal lJobID As Long, Optional ByVal bAndChildJobs As Boolean = 1, Optional bRemove As Boolean = False) As String
        ' Cancels the job and, with bAndChildJobs, every other job returned by GetAllChildJobs.
        ' With bRemove, a cancelled job's rows are deleted from its related tables and then the
        ' job row itself.
        Dim lChildJob As Long = 0
        Dim dtsChildJobs As DataSet
        Dim typMfgJob As New LANTAVIA.Entities.cls_MFG_Job
        Dim blnCancel As Boolean
        Dim strReport As String = " "
        Dim strSQL As String = ""

        Try

            dtsChildJobs = GetAllChildJobs(lJobID, True, False)
            For Each rowJobID As DataRow In dtsChildJobs.Tables(0).Rows
                lChildJob = CLng(rowJobID(0))
                If Not bAndChildJobs AndAlso lChildJob <> lJobID Then Continue For
                blnCancel = CancelJob(lChildJob, True)

                ' Dependent tables are cleared before the MFG_Job row. blnCancel is overwritten by
                ' each delete, so only the result of the final MFG_Job delete decides whether a
                ' failure is reported.
                If blnCancel And bRemove Then
                    'remove MFG_JobPartsUsed, 
                    strSQL = "Delete from MFG_JobPartsUsed where JobID = " & lChildJob
                    blnCancel = _dbcConnector.ExecSQL(strSQL)
                    ' remove MFG_JobScrap,
                    strSQL = "Delete from MFG_JobScrap where JobID = " & lChildJob
                    blnCancel = _dbcConnector.ExecSQL(strSQL)
                    ' remove MFG_JobVariance
                    strSQL = "Delete from MFG_JobVariance where JobID = " & lChildJob
                    blnCancel = _dbcConnector.ExecSQL(strSQL)
                    ' remove MFG_JobPickJob
                    strSQL = "Delete from MFG_PickJob where JobID = " & lChildJob
                    blnCancel = _dbcConnector.ExecSQL(strSQL)
                    ' remove MFG_JobOperation
                    strSQL = "Delete from MFG_JobOperation where JobID = " & lChildJob
                    blnCancel = _dbcConnector.ExecSQL(strSQL)
                    'remove  MFG_JobProcess
                    strSQL = "Delete from MFG_JobProcess where JobID = " & lChildJob
                    blnCancel = _dbcConnector.ExecSQL(strSQL)
                    ' remove MFG_Job
                    strSQL = "Delete from MFG_Job where ID = " & lChildJob
                    blnCancel = _dbcConnector.ExecSQL(strSQL)

                End If


                If Not blnCancel Then
                    typMfgJob = GetMFG_Job(lChildJob, False, True)
                    ' strReport keeps only the last failure; when every job cancels it stays a
                    ' single space.
                    strReport = "Could not cancel Job: " & typMfgJob.JobNumber
                End If
            Next

        Catch ex As Exception
            ' Here an exception is returned to the caller as its message instead of going to the
            ' error handler.
            Return ex.Message
        End Try

        Return strReport

    End Function


    ''' <summary>
    ''' Builds allocation rows for variance types 1 and 2 that are not fully allocated, then raises
    ''' AmountAllocated on the job's matching variance lines by ThisAllocation. Returns the empty
    ''' dataset when decThisCompleted is 0 or there are no variance lines.
    ''' </summary>
    Public Function PopulateDtsVarAllocate(ByVal typMFGJob As LANTAVIA.Entities.cls_MFG_Job, ByVal decThisCompleted As Decimal, ByVal decTotalCompleted As Decimal) As DataSet
        Dim dtsVarAlloc As New DataSet
        Dim clsVarJob As New clsMFGJobVariance(_typConnection)

        dtsVarAlloc = clsVarJob.InitAllocationDataset()

        Try
            Dim drowNewVarAlloc As DataRow
            Dim lIndex As Integer
            Dim lSubIndex As Integer
            Dim decPercentToAllocate As Decimal
            Dim decPercentToAllocateThis As Decimal
            Dim dtvBOMPart As New DataView

            If decThisCompleted = 0 Then Return dtsVarAlloc

            ' Set up the dataset
            ' ================================
            If typMFGJob.VarianceLines Is Nothing Then
                ' A zero-length array lets the Length check below treat Nothing as empty.
                ReDim typMFGJob.VarianceLines(-1)
            End If

            If typMFGJob.VarianceLines.Length = 0 Then Return dtsVarAlloc

            dtvBOMPart = GetBOMParts(typMFGJob, decThisCompleted, True)

            Dim lRowType As Integer


            For lIndex = 0 To typMFGJob.VarianceLines.Length - 1
                With typMFGJob.VarianceLines(lIndex)

                    lRowType = typMFGJob.VarianceLines(lIndex).VariationType
                    If lRowType = eMFGJobVariationType.Substitutions Or lRowType = eMFGJobVariationType.CompVariations Then

                        ' If the variance is already allocated then do not include it.
                        If .AmountAllocated <> .Quantity Then

                            drowNewVarAlloc = dtsVarAlloc.Tables(0).NewRow
                            drowNewVarAlloc("ID") = .ID
                            drowNewVarAlloc("ProductID") = .ProductID
                            drowNewVarAlloc("NewProductID") = .NewProductID
                            drowNewVarAlloc("AmountAllocated") = .AmountAllocated
                            drowNewVarAlloc("Outstanding") = .Quantity - .AmountAllocated
                            drowNewVarAlloc("Quantity") = .Quantity
                            drowNewVarAlloc("UOMID") = ._UOMID
                            drowNewVarAlloc("NewUOMID") = ._NewUOMID
                            drowNewVarAlloc("NonInventoryItem") = ._NonInventoryItem
                            drowNewVarAlloc("NewNonInventoryItem") = ._NewNonInventoryItem


                            ' If finalizing then the percentage is not calculated it is 100% of what is
                            ' currently outstanding
                            If decTotalCompleted = typMFGJob.Quantity Then

                                drowNewVarAlloc("ThisAllocation") = typMFGJob.VarianceLines(lIndex).Quantity - typMFGJob.VarianceLines(lIndex).AmountAllocated


                            Else
                                ' A type 2 line with a positive quantity also takes its full
                                ' outstanding amount.
                                If typMFGJob.VarianceLines(lIndex).VariationType = eMFGJobVariationType.CompVariations And typMFGJob.VarianceLines(lIndex).Quantity > 0 Then
                                    drowNewVarAlloc("ThisAllocation") = typMFGJob.VarianceLines(lIndex).Quantity - typMFGJob.VarianceLines(lIndex).AmountAllocated

                                Else
                                    dtvBOMPart.RowFilter = "ProductID = " & typMFGJob.VarianceLines(lIndex).ProductID
                                    If dtvBOMPart.Count > 0 Then
                                        decPercentToAllocate = CDec(dtvBOMPart.Item(0).Item("Quantity") / decThisCompleted)
                                        decPercentToAllocateThis = CDec(typMFGJob.VarianceLines(lIndex).Quantity / typMFGJob.Quantity)
                                        If decPercentToAllocate = decPercentToAllocateThis Then
                                            drowNewVarAlloc("ThisAllocation") = decPercentToAllocate * decThisCompleted
                                        End If
                                    End If
                                End If
                                drowNewVarAlloc("ProductCode") = ._ProductCode
                                drowNewVarAlloc("ProductDesc") = ._ProductDesc
                                drowNewVarAlloc("NewProductCode") = ._NewProductCode
                                drowNewVarAlloc("NewProductDesc") = ._NewProductDesc
                            End If

                            dtsVarAlloc.Tables(0).Rows.Add(drowNewVarAlloc)
                        End If
                        ' End if that does not create the seperate line with the BOm or Chassis part.
                        ' ============================================================

                    End If
                End With
            Next

            If dtsVarAlloc.Tables(0).Rows.Count = 0 Then Return dtsVarAlloc

            ' Fill in the rest of the dataset.
            ' Set the total allocation quantity
            ' ==================================
            For lIndex = 0 To dtsVarAlloc.Tables(0).Rows.Count - 1
                With dtsVarAlloc.Tables(0).Rows(lIndex)

                    ' Populate the AmountAllocated column.
                    If Val(.Item("ThisAllocation").ToString()) <> 0 Then

                        ' Find the items in the typMFGJob array.
                        For lSubIndex = 0 To typMFGJob.VarianceLines.Length - 1

                            If typMFGJob.VarianceLines(lSubIndex).ID = .Item("ID") Then
                                ' Lines are matched by ID, first match only. Calling this twice
                                ' for the same job adds the allocation twice.
                                typMFGJob.VarianceLines(lSubIndex).AmountAllocated += .Item("ThisAllocation")
                                Exit For
                            End If
                        Next
                    End If
                End With
            Next

        Catch ex As Exception
            _chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return dtsVarAlloc
    End Function
    ' It is used to populate the job ( job then updated calling Update__JOb) and it is also called directly from the Ui to mark as complete
    Public Sub GetMFGJob_AdditionalDetails(ByVal typMFGJob As LANTAVIA.Entities.cls_MFG_Job)
        ' It is used to populate the job ( job then updated calling Update__JOb) and it is also called directly from the Ui to mark as complete
        Try
            ' An exception in any step is logged, and the remaining line sets are not populated.
            Dim clsJobVariance As New clsMFGJobVariance(_typConnection)
            Dim clsCompleteLine As New clsMFGJobCompleteLine(_typConnection)

            ' Get the Job operations.
            Dim clsMFGOperation As New clsMFGJobOperation(_typConnection)

            clsMFGOperation.PopulateOperationalLines(typMFGJob)
            clsCommonFunctions.DebugWriteline("clsMFGJob(3120) OperationLines " & typMFGJob.OperationLines.Count)

            clsJobVariance.PopulateVarianceLines(typMFGJob)
            clsCommonFunctions.DebugWriteline("clsMFGJob(3123) VarianceLines " & typMFGJob.VarianceLines.Count)

            Dim clsExtMovement As New clsMFGJobExtMovement(_typConnection)

            clsExtMovement.PopulateExtMovementLines(typMFGJob)
            clsCommonFunctions.DebugWriteline("clsMFGJob(3126) ExtMovementLines " & typMFGJob.ExternalMovementLines.Count)


            'Populate the CompletionLines

            clsCompleteLine.PopulateCompleteLines(typMFGJob)
            clsCommonFunctions.DebugWriteline("clsMFGJob(3130) CompletionLines " & typMFGJob.CompletionLines.Count)

            ' Get the Job scrap lines
            Dim clsScrp As New clsMFGJobScrap(_typConnection)

            clsScrp.PopulateJobScrapLines(typMFGJob)
            clsCommonFunctions.DebugWriteline("clsMFGJob(3133) ScrapLines " & typMFGJob.ScrapLines.Count)


        Catch ex As Exception
            _chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)

        End Try

    End Sub
    ''' <summary>
    ''' Appends one completion line for the remaining quantity. A zero remainder adds nothing but
    ''' still returns True. Returns False only when an exception is raised, for example when
    ''' CompletionLines is Nothing.
    ''' </summary>
    Public Function CreateACompletionLine(ByVal typMfgJob As LANTAVIA.Entities.cls_MFG_Job) As Boolean

        Try

            Dim typCompleteLine As New LANTAVIA.Entities.cls_MFG_JobCompleteLine
            Dim lLastCompleteLine As Integer

            With typCompleteLine
                .ID = 0
                .JobID = typMfgJob.ID
                .BinLocationID = 0
                .Comment = "Completed "
                .CompleteDate = typMfgJob.DateCompleted
                .EmployeeID = Nothing
                ' This keeps the date only, without the time part kept in CompleteDate.
                .EnteredDate = Format(typMfgJob.DateCompleted, "yyyy/MM/dd")
                .UserID = typMfgJob.LastUserID


                ' If there is a FG warehouse assigned use that, otherwise use the Controlling warehouse
                ' This is because in the production module they are not controlled on a warehouse level.
                If typMfgJob.FGWarehouseID > 0 Then
                    .WarehouseID = typMfgJob.FGWarehouseID
                Else
                    .WarehouseID = typMfgJob.WarehouseID
                End If


                .Quantity = (typMfgJob.Quantity - typMfgJob.CompletedQuantity)

            End With

            If typCompleteLine.Quantity <> 0 Then

                lLastCompleteLine = typMfgJob.CompletionLines.Length
                ReDim Preserve typMfgJob.CompletionLines(lLastCompleteLine)
                typMfgJob.CompletionLines(lLastCompleteLine) = typCompleteLine

            End If
            Return True
        Catch ex As Exception
            _chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)

            Return False
        End Try


    End Function

End Class
