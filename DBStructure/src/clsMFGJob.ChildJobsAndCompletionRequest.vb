' Links manufacturing jobs to chassis records, gathers job families, and raises or clears
' completion requests, all by building SQL text and running it through the connection's connector.
' LinkToChassis hands a previous chassis on to another job, finds or creates the new chassis, and
' links it, in its own transaction unless the caller already holds one. GetAllChildJobs and
' GetAllRelatedJobs return tables of job IDs that MFGJobCompleteRequest joins into one comma list
' for a single UPDATE of RequestCompletion. GetListOfAllChildJobs builds a similar list as text.
' ReCalculateJobQuantityWastage replaces the wastage percent on quantities of future jobs for one
' product, and MFGJobAutoCompleteJobs flags overdue jobs on auto-complete work centres.
Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails



    ''' <summary>
    ''' Returns True when every step succeeds. When bWithinTxn is False it begins, commits or rolls
    ''' back its own transaction; when True, a False result leaves the rollback to the caller.
    ''' </summary>
    Public Function LinkToChassis(lJobID As Long, lPreviousChassisID As Long, lNewChassisID As Long, sNewChassisNo As String,
                                  bWithinTxn As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try

            Dim sSQLd As String = ""
            Dim bRtn As Boolean = True
            Dim lNewJobID As Long = 0

            ' The result seeds bRtn, which carries success from step to step; the steps after the
            ' first block check it before running.
            If bWithinTxn = False Then
                bRtn = typConnection.dbcConnector.BeginTransaction()
            End If

            Dim datDS As DataSet
            ' Looked up once up front so it is ready if a chassis has to be created further down.
            Dim lStatusID As Long = clsParamVar.GetID(typConnection, "CHASSIS_STATUS", 5) ' new status when creating

            ' Runs only when the job moves off a real chassis onto a different one. Example: job
            ' 40 moves from chassis 7 to 9; the first other job on chassis 7 by JobNumber, say 41,
            ' takes over chassis 7, or JobID becomes 0 if there is none. The AND JOBID condition
            ' leaves chassis 7 alone unless it currently points at job 40.
            If lJobID > 0 And lPreviousChassisID > 0 And lPreviousChassisID <> lNewChassisID Then
                lNewJobID = 0
                sSQLd = "SELECT TOP 1 ID From MFG_Job Where ID <> " & lJobID
                sSQLd &= " AND ChassisID = " & lPreviousChassisID
                sSQLd &= " Order By JobNumber"
                datDS = typConnection.dbcConnector.GetDataSet(sSQLd)
                If typConnection.dbcConnector.DatasetIsEmpty(datDS) = LANTAVIA.Enums.TrueFalseErrorType.NotEmpty Then
                    ' The string from ToString is converted to Long on assignment by VB's implicit
                    ' conversion.
                    lNewJobID = datDS.Tables(0).Rows(0)("ID").ToString
                End If
                'update OLD chassis to lNewJobID
                sSQLd = "UPDATE MFG_Chassis set JobID = " & lNewJobID & " where ID = " & lPreviousChassisID & " AND JOBID = " & lJobID
                bRtn = typConnection.dbcConnector.ExecTransaction(sSQLd)
            End If

            ' Errors here set bRtn to False, so the link step below is skipped and False is
            ' returned.
            Try 'maybe chassis assigned to new one
                ' Only for a chassis number given without an ID; an empty or Nothing number does
                ' not compare greater than a space, so it skips this block.
                If bRtn = True And sNewChassisNo > " " And lNewChassisID = 0 Then
                    Dim datChassis As New LANTAVIA.Entities.cls_MFG_Chassis
                    Dim typChassis As New DBStructure.clsMFGChassis
                    ' Looks the chassis up by its code, doubling quotes so the value stays a
                    ' string literal.
                    datChassis = typChassis.GetMFG_Chassis(" WHERE Code = '" & Replace(sNewChassisNo, "'", "''") & "'", typConnection)
                    ' An ID of zero or less means no chassis has that code. The new one takes its
                    ' description and product from this instance's _sParentJobNumber0,
                    ' _sRunReference0 and _lProductID, so these must be set before the call.
                    If datChassis.ID <= 0 Then
                        datChassis.Code = sNewChassisNo
                        datChassis.Description = "Added with Job " & _sParentJobNumber0 & ", " & _sRunReference0
                        datChassis.ProductID = _lProductID
                        datChassis.Active = 1
                        datChassis.StatusID = lStatusID
                        bRtn = typChassis.InsertMFG_Chassis(datChassis, typConnection, True)
                        'reload chassis to get ID
                        datChassis = typChassis.GetMFG_Chassis(" WHERE Code = '" & Replace(sNewChassisNo, "'", "''") & "'", typConnection)
                    End If
                    ' This instance's chassis field and the local ID both take the found or newly
                    ' inserted chassis before the link UPDATE runs.
                    _lChassisID0 = datChassis.ID
                    lNewChassisID = datChassis.ID

                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                bRtn = False
            End Try
            If bRtn = True And lJobID > 0 And lNewChassisID > 0 Then
                sSQLd = "UPDATE MFG_Chassis set JobID = " & lJobID & " where ID = " & lNewChassisID
                ' A chassis that already points at another job is not taken over by this UPDATE.
                sSQLd &= " AND JobID = 0"
                bRtn = typConnection.dbcConnector.ExecTransaction(sSQLd)
            End If

            ' Commit and rollback happen only for a transaction this method began.
            If bWithinTxn = False Then
                If bRtn = True Then
                    bRtn = typConnection.dbcConnector.CommitTransaction()
                End If
                If bRtn = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The connector's stored exception is reported only when there is one.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If
            Return bRtn


        Catch ex As Exception
            clsCommonFunctions.DebugWriteline("clsMFGJob(2210)" & ex.Message)
            ' Rolls back only its own transaction; a caller's transaction is left to the caller.
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Shared, so the connection is passed in. Returns the job itself plus jobs whose TopMostJobID
    ''' or ParentJobID equals lJobID, as IDs joined by ", " in ID order. Example: job 100 with
    ''' children 101 and 102 gives "100, 101, 102". For a mid-level job only its direct children
    ''' match, because descendants are found through TopMostJobID. Returns "" when no row matches or
    ''' an error occurs.
    ''' </summary>
    Public Shared Function GetListOfAllChildJobs(typConnection As LANTAVIA.Interfaces.IConnectionVars, lJobID As Long, bIncludeInProgress As Boolean, bIncludeComplete As Boolean) As String
        'used by gui screen and by MFGJob::MFGJobCompleteRequest 
        'Builds sequence of jobs for a parent job ID
        Dim sReturn As String = ""
        ' These lookups sit outside the Try, so their exceptions reach the caller.
        Dim lCompleteStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", 5) 'Job status - complete
        Dim lNotRequiredStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", -1) 'Job status - Not Required
        Dim lInProgressStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", 3) 'Job status - In Progress
        Try
            Dim datDS As New DataSet
            Dim sSQL As String = ""

            sSQL = "SELECT "
            sSQL &= " ID "
            sSQL &= " from MFG_Job "
            sSQL &= " WHERE (TopMostJobID = " & lJobID
            sSQL &= " Or ParentJobID = " & lJobID
            sSQL &= " Or ID = " & lJobID & ")" & ControlChars.NewLine
            ' The status filters apply to the starting job too, so it can be missing from the
            ' list.
            If bIncludeInProgress = False Then
                sSQL &= " AND StatusID <> " & lInProgressStatusID
            End If
            If bIncludeComplete = False Then
                sSQL &= " AND StatusID <> " & lCompleteStatusID
                sSQL &= " AND StatusID <> " & lNotRequiredStatusID
            End If
            sSQL &= " Order by ID"
            datDS = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An error is reported but the method carries on; the second check then finds no rows
            ' and "" is returned.
            If typConnection.dbcConnector.DatasetIsEmpty(datDS) = LANTAVIA.Enums.TrueFalseErrorType.ErrorOccurred Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            If typConnection.dbcConnector.DatasetIsEmpty(datDS) = LANTAVIA.Enums.TrueFalseErrorType.NotEmpty Then
                For Each Row As DataRow In datDS.Tables(0).Rows
                    If sReturn <> "" Then
                        sReturn &= ", "
                    End If
                    ' The ID value is appended through VB's implicit conversion to String.
                    sReturn &= Row("ID")
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Returns the subtree under lJobID as JobID, JobNumber, SequenceNo rows. Candidates are all
    ''' jobs under the same topmost job whose JobNumber sorts at or after this one, read in
    ''' JobNumber, ID order; a row is kept only if its ParentJobID was already accepted. Example:
    ''' start 50; rows 51 (parent 50), 52 (parent 60), 53 (parent 51) give 51 as sequence 1 and 53
    ''' as sequence 2, while 52 is dropped. A child read before its parent is also dropped.
    ''' </summary>
    Public Function GetAllChildJobs(lJobID As Long, bIncludeParent As Boolean, bIncludeComplete As Boolean) As DataSet
        'maybe not required to be listed in this order, but child jobs report should be in order - used by OperationListReport print from Job frm
        Dim dsReturn As New DataSet
        ' The empty table is built first so callers always get one table with these columns, even
        ' after an error.
        Dim dtblJob As New DataTable("Table")
        dtblJob.Columns.Add(New DataColumn("JobID", GetType(Long)))
        dtblJob.Columns.Add(New DataColumn("JobNumber", GetType(String)))
        dtblJob.Columns.Add(New DataColumn("SequenceNo", GetType(Integer)))
        dsReturn.Tables.Add(dtblJob)

        Try

            Dim drwJob As DataRow
            Dim lCompleteStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5) 'Job status - complete
            Dim lNotRequiredStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1) 'Job status - Not Required
            Dim lInProgressStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 3) 'Job status - In Progress

            Dim lParentJobID As Long = 0
            Dim lThisJobID As Long = 0
            Dim lStatusID As Long = 0
            Dim sJobNumber As String = ""
            Dim sChildJobNumber As String = ""
            Dim sSQL As String = ""

            Dim bAddFlg As Boolean = True
            Dim hsJobID As New Hashtable
            Dim lSequence As Integer = 0

            ' Keeps the starting ID, because lJobID is reused for each row inside the loop.
            Dim lMaxJobID As Long = lJobID 'this variable used to limit the listing for load reasons

            Dim intLoop As Integer = -1
            Dim datDS As DataSet
            Dim datRow As DataRow

            Dim datJob As New LANTAVIA.Entities.cls_MFG_Job
            datJob = GetMFG_Job(lJobID, True, True)
            sJobNumber = datJob.JobNumber
            lParentJobID = datJob.TopMostJobID
            ' A job with no topmost job is treated as the top, so its own ID is used in the
            ' TopMostJobID filter.
            If lParentJobID <= 0 Then
                lParentJobID = lMaxJobID
            End If

            intLoop = 0
            ' Seeding the starting job lets its direct children pass the parent check.
            hsJobID.Add(lJobID, intLoop)
            If bIncludeParent = True Then
                'first assign parent job to first sequence number
                datRow = dsReturn.Tables(0).NewRow
                datRow("JobID") = lMaxJobID
                datRow("JobNumber") = sJobNumber
                datRow("SequenceNo") = intLoop
                dsReturn.Tables(0).Rows.Add(datRow)
            End If

            sSQL = "SELECT ID, StatusID, JobNumber, ParentJobID from MFG_Job "
            sSQL &= " WHERE TopMostJobID = " & lParentJobID
            ' Jobs numbered before this one are not read; the comparison is a string comparison in
            ' SQL.
            sSQL &= " AND JobNumber >= '" & Replace(sJobNumber, "'", "''") & "'"
            If bIncludeComplete = False Then '(only if the calling sub does not need completed jobs)
                sSQL &= " AND StatusID <> " & lCompleteStatusID
                sSQL &= " AND StatusID <> " & lNotRequiredStatusID
            End If
            sSQL &= " Order by JobNumber, ID "

            clsCommonFunctions.DebugWriteline("clsMFGJob(2925)ok, child jobs ssql:" & sSQL)

            datDS = _dbcConnector.GetDataSet(sSQL)
            ' intLoop now tracks the For Each position as a row index, so it starts at -1 and the
            ' first row is index 0.
            intLoop = -1
            If _dbcConnector.DatasetIsEmpty(datDS) = LANTAVIA.Enums.TrueFalseErrorType.NotEmpty Then
                For Each datRow0 As DataRow In datDS.Tables(0).Rows
                    intLoop += 1
                    ' Columns are read by position in SELECT order: ID, StatusID, JobNumber,
                    ' ParentJobID. A NULL in any of them raises an error that the Catch reports,
                    ' and the rows gathered so far are returned.
                    lJobID = datDS.Tables(0).Rows(intLoop)(0)
                    lStatusID = datDS.Tables(0).Rows(intLoop)(1)
                    sChildJobNumber = datDS.Tables(0).Rows(intLoop)(2)
                    lThisJobID = datDS.Tables(0).Rows(intLoop)(3)
                    'check that ParentJobID is already in the collection
                    If hsJobID.ContainsKey(lThisJobID) = True Then
                        'check this job is not already in the collection
                        If hsJobID.ContainsKey(lJobID) = False Then
                            ' The sequence moves on for every accepted child, even one filtered
                            ' out below, so SequenceNo can have gaps.
                            lSequence += 1
                            hsJobID.Add(lJobID, lSequence)
                            'check that it is within desired status if complete jobs are not requested
                            bAddFlg = True
                            If bIncludeParent = False And lJobID = lMaxJobID Then bAddFlg = False
                            If bIncludeComplete = False And lStatusID = lCompleteStatusID Then bAddFlg = False
                            If bIncludeComplete = False And lStatusID = lNotRequiredStatusID Then bAddFlg = False
                            If bAddFlg = True Then 'seems it is, add it
                                datRow = dsReturn.Tables(0).NewRow
                                datRow("JobID") = lJobID
                                datRow("JobNumber") = sChildJobNumber
                                datRow("SequenceNo") = lSequence
                                dsReturn.Tables(0).Rows.Add(datRow)
                                clsCommonFunctions.DebugWriteline(lSequence & " clsMFGJob(3106) OK  Parent:" & sJobNumber & " Child Job:" & sChildJobNumber)
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dsReturn

    End Function

    ''' <summary>
    ''' Returns the not-complete jobs of this job's work centre that are grouped with it for
    ''' completion. The grouping mode comes from the work centre's parameter row: 1 gives the job
    ''' alone, 2 jobs on the same chassis, 3 jobs with the same RunReference.
    ''' </summary>
    Public Function GetAllRelatedJobs(lJobID As Long, bGetRelatedJobs As Boolean) As DataSet
        'leave GetRelatedJobs as true, just to spare the need to modify all code that sends bGetRelated():-)
        Dim dsReturn As New DataSet
        ' This preset table is returned only if an error occurs before the query; on success it is
        ' replaced by the query result, which has only JobID and JobNumber columns.
        Dim dtblJob As New DataTable("Table")
        dtblJob.Columns.Add(New DataColumn("JobID", GetType(Long)))
        dtblJob.Columns.Add(New DataColumn("JobNumber", GetType(String)))
        dtblJob.Columns.Add(New DataColumn("SequenceNo", GetType(Integer)))
        dsReturn.Tables.Add(dtblJob)

        Try
            Dim typJob As LANTAVIA.Entities.cls_MFG_Job = New LANTAVIA.Entities.cls_MFG_Job
            Dim typWorkCentre As LANTAVIA.Entities.cls_MFG_WorkCentre = New LANTAVIA.Entities.cls_MFG_WorkCentre
            Dim lCompleteStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5) 'Job status - complete
            Dim sSQL As String = ""

            Dim intGroupJobComplete As Integer = 1
            Dim datDS As DataSet
            typJob = GetMFG_Job(lJobID, False, True)
            typWorkCentre = clsWorkCentre.GetMFG_WorkCentre(typJob.WorkCentreID, _typConnection)
            ' GroupJobComplete holds the ID of a Param row, and that row's NumField1 gives the
            ' mode.
            If typWorkCentre.GroupJobComplete > 0 Then
                sSQL = "Select NumField1 from Param "  ' actually the lookup number is long datatype
                sSQL &= " WHERE ID = " & typWorkCentre.GroupJobComplete
                sSQL &= " AND Param = 'MFG_JOB_GROUP_COMPLETE'"
                datDS = _dbcConnector.GetDataSet(sSQL)
                If _dbcConnector.DatasetIsEmpty(datDS) = LANTAVIA.Enums.TrueFalseErrorType.NotEmpty Then
                    intGroupJobComplete = datDS.Tables(0).Rows(0)(0)
                End If
            End If
            ' A mode that needs a chassis or run reference the job lacks falls back to 1. Example:
            ' mode 2 with ChassisID 0 becomes 0, then 1, so only the job itself is returned.
            If intGroupJobComplete = 2 And typJob.ChassisID <= 0 Then
                intGroupJobComplete = 0
            End If
            If intGroupJobComplete = 3 And typJob.RunReference <= " " Then
                intGroupJobComplete = 0
            End If
            If intGroupJobComplete <= 0 Then
                intGroupJobComplete = 1
            End If
            ' With bGetRelatedJobs False the mode is forced to 1. A mode above 3 adds no extra
            ' filter, so every not-complete job of the work centre is returned.
            If bGetRelatedJobs = False Then
                intGroupJobComplete = 1
            End If
            sSQL = "SELECT ID as JobID, JobNumber from MFG_Job "
            sSQL &= " WHERE WorkCentreID = " & typJob.WorkCentreID
            ' Only the complete status is excluded here; jobs in the Not Required status can still
            ' be returned.
            sSQL &= " AND StatusID <> " & lCompleteStatusID
            If intGroupJobComplete = 1 Then sSQL &= " AND ID = " & lJobID
            If intGroupJobComplete = 2 Then sSQL &= " AND ChassisID = " & typJob.ChassisID
            If intGroupJobComplete = 3 Then sSQL &= " AND RunReference = '" & Replace(typJob.RunReference, "'", "''") & "'"
            sSQL &= " Order by JobNumber, ID "

            dsReturn = _dbcConnector.GetDataSet(sSQL)

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dsReturn

    End Function

    ''' <summary>
    ''' Four statements run one after another through ExecSQL, and the method returns False at the
    ''' first that fails; statements already run are not undone here.
    ''' </summary>
    Public Function ReCalculateJobQuantityWastage(lProductID As Long, decNewPercent As Decimal) As Boolean
        'this sub was written to cope with a wastage quantity error which was making a Job's
        ' Component quantity too large. (happens when producing assy's by changing bom requirements at time of job planning)
        '
        ' This was not entirely fixes due to data from previous Wastage calcs.
        ' There has been some data fix
        ' The sub can now be called from one extra location -  Job|Calc Wastage
        Try

            Dim sSQL As String = ""

            Dim lCompleteStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5) 'Job status - complete
            Dim lNotRequiredStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", -1) 'Job status - NOT REQUIRED
            Dim lThirdStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 3) 'Job status - 3rd status not used
            Dim sStatusIDList As String = lCompleteStatusID & ", " & lNotRequiredStatusID & ", " & lThirdStatusID
            ' The invariant culture keeps a "." decimal point in the SQL whatever the machine's
            ' locale, so 2.5 is written as 2.5 and not 2,5.
            Dim sNewPercent As String = decNewPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)


            ' Removes the wastage already applied. Example: Quantity 105 with
            ' WastagePercentApplied 5 gives 105 / 1.05 = 100, and the percent is reset to 0. Rows
            ' with 0 applied are divided by 1 and stay unchanged.
            sSQL = "UPDATE MFG_JobProcess set Quantity = Quantity / (1+ (WastagePercentApplied * .01)) "
            sSQL &= ", SOHQuantity = SOHQuantity / (1+ (WastagePercentApplied  * .01)) "
            sSQL &= ", WastagePercentApplied = 0 "
            ' Limits the update to jobs whose status is not in the list and that have not yet
            ' started.
            sSQL &= " WHERE EXISTS(Select JOB.ID from MFG_Job JOB WHERE JOB.ID = JobID AND JOB.StatusID NOT IN (" & sStatusIDList & ") AND ScheduledStartDate > GETDATE() )"
            ' Only rows whose parent process row exists and has DebitAssemblyOnly other than 1 are
            ' changed; rows with no matching parent fail the EXISTS and are left as they are.
            sSQL &= "   AND EXISTS(Select PPRC.ID from MFG_JobProcess PPRC WHERE PPRC.ID = MFG_JobProcess.ParentID AND PPRC.DebitAssemblyOnly <> 1)"
            sSQL &= "   AND MFG_JobProcess.ProductID = " & lProductID
            If Not _dbcConnector.ExecSQL(sSQL) Then Return False

            ' Operations get the same removal, without an SOH quantity and without the parent
            ' check.
            sSQL = "UPDATE MFG_JobOperation set Quantity = Quantity / (1+ (WastagePercentApplied * .01)) "
            sSQL &= ", WastagePercentApplied = 0 "
            sSQL &= " WHERE EXISTS(Select JOB.ID from MFG_Job JOB WHERE JOB.ID = JobID AND JOB.StatusID NOT IN (" & sStatusIDList & ") AND ScheduledStartDate > GETDATE() )"
            sSQL &= "   AND MFG_JobOperation.ProductID = " & lProductID
            If Not _dbcConnector.ExecSQL(sSQL) Then Return False


            'now assign new Wastage %
            sSQL = "  UPDATE MFG_JobProcess set Quantity = Quantity * (1+ (" & sNewPercent & " * .01)) "
            ' The removal must run first, or the new percent would be stacked on the old one.
            ' Example: 100 with a new percent of 3 becomes 100 × 1.03 = 103, and
            ' WastagePercentApplied records 3 so a later call can divide it back out.
            sSQL &= ", SOHQuantity = SOHQuantity * (1+ (" & sNewPercent & " * .01)) "
            sSQL &= ", WastagePercentApplied = " & sNewPercent
            sSQL &= " WHERE EXISTS(Select JOB.ID from MFG_Job JOB WHERE JOB.ID = JobID AND JOB.StatusID NOT IN (" & sStatusIDList & ") AND ScheduledStartDate > GETDATE() )"
            sSQL &= "   AND EXISTS(Select PPRC.ID from MFG_JobProcess PPRC WHERE PPRC.ID = MFG_JobProcess.ParentID AND PPRC.DebitAssemblyOnly <> 1)"
            sSQL &= "   AND MFG_JobProcess.ProductID = " & lProductID
            If Not _dbcConnector.ExecSQL(sSQL) Then Return False


            sSQL = "UPDATE MFG_JobOperation set Quantity = Quantity * (1+ (" & sNewPercent & " * .01)) "
            sSQL &= ", WastagePercentApplied = " & sNewPercent
            sSQL &= " WHERE EXISTS(Select JOB.ID from MFG_Job JOB WHERE JOB.ID = JobID AND JOB.StatusID NOT IN (" & sStatusIDList & ") AND ScheduledStartDate > GETDATE() )"
            sSQL &= "   AND MFG_JobOperation.ProductID = " & lProductID
            If Not _dbcConnector.ExecSQL(sSQL) Then Return False


        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Sets the completion request flag and does not change job status. The ExecSQL result is
    ''' ignored and any exception is caught with no handling, so the caller gets no signal either
    ''' way.
    ''' </summary>
    Public Sub MFGJobAutoCompleteJobs(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        'this sub auto completes the jobs from the VB.Net service

        Dim sSQL As String = ""
        Dim lCompleteStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", 5) 'Job status - complete

        Try
            sSQL = "UPDATE MFG_Job SET "
            sSQL &= "RequestCompletion = 1 "
            sSQL &= ", RequestCompletionUserID = " & typConnection.chlHandler.UserID()
            sSQL &= ", RequestCompletionDate = GetDate() "
            ' The cutoff is this machine's clock written as text, while the request date below
            ' comes from the database server's GetDate().
            sSQL &= " WHERE ScheduledFinishDate <= '" & Format(DateTime.Now, "yyyy/MM/dd HH:mm:ss") & "'"
            sSQL &= " AND StatusID <> " & lCompleteStatusID
            sSQL &= " AND RequestCompletion <> 1"
            sSQL &= " AND EXISTS(SELECT WC.ID FROM MFG_WorkCentre WC WHERE WC.IsAutoComplete = 1 AND WC.ID = WorkCentreID) "
            typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns "" on success and the exception message on failure. The flag is set only on jobs not
    ''' yet requested and not complete; bUnDo clears it instead.
    ''' </summary>
    Public Function MFGJobCompleteRequest(lJobID As Long, lUserID As Long, Optional bAndChildJobs As Boolean = True, Optional bGetRelatedJobs As Boolean = False, Optional bUnDo As Boolean = False, Optional bWithinTxn As Boolean = False) As String
        'gui call to this sub does not use  (bGetRelatedJobs = false)  because it makes the gui not user friendly
        'you can see that may parent or child jobs for the family are not complete (so you can't check the complete)
        'however,  if a 'compelete request' button was assigned to a schedule screen lines then it would be ok
        '  and the gui could pick up SCHEDULE lines that the user highlights and issue complete jobs for those
        Dim sReturn As String = ""
        Dim rsDS As DataSet
        Try
            Dim sSQL As String = ""
            Dim sJobIDs As String = ""
            Dim lChildJobID As Long = 0
            Dim hsParentAllocations As New Hashtable

            Dim lCompleteStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 5) 'Job status - complete

            ' GetAllChildJobs with bIncludeParent True also returns lJobID, so the ID can appear
            ' twice; a duplicate does no harm inside IN.
            sJobIDs = lJobID
            If bAndChildJobs = True And bGetRelatedJobs = False Then 'not from sub MFGJobCompleteRequest()
                clsCommonFunctions.DebugWriteline("clsMFGJob(3182) get child jobs for " & lJobID & " " & Format(Date.Now, "hh:mm:ss"))
                ' Child jobs in the complete or Not Required status are left out of the list.
                rsDS = GetAllChildJobs(lJobID, True, False)
                For Each datRow As DataRow In rsDS.Tables(0).Rows()
                    If sJobIDs > " " Then sJobIDs &= ", "
                    sJobIDs &= datRow(0)
                Next
            End If
            If bGetRelatedJobs = True Then 'bAndChildJobs is always true for related jobs complete request
                clsCommonFunctions.DebugWriteline("clsMFGJob(3192) get all related jobs for " & lJobID & " " & Format(Date.Now, "hh:mm:ss"))
                ' GetAllRelatedJobs may return lJobID itself, and then its children are gathered
                ' in the loop below.
                rsDS = GetAllRelatedJobs(lJobID, bGetRelatedJobs)
                For Each datRow As DataRow In rsDS.Tables(0).Rows()
                    lChildJobID = datRow(0)
                    'now get the parent job and all child jobs
                    If bAndChildJobs = True Then
                        clsCommonFunctions.DebugWriteline("clsMFGJob(3199) get child jobs for " & lChildJobID & " " & Format(Date.Now, "hh:mm:ss"))
                        ' rsDS is reassigned inside the loop, but For Each keeps enumerating the
                        ' rows it started with.
                        rsDS = GetAllChildJobs(lChildJobID, True, False)
                        For Each datRow0 As DataRow In rsDS.Tables(0).Rows()
                            If sJobIDs > " " Then sJobIDs &= ", "
                            sJobIDs &= datRow0(0)
                        Next
                    Else
                        If sJobIDs > " " Then sJobIDs &= ", "
                        sJobIDs &= lChildJobID
                    End If
                Next
            End If

            clsCommonFunctions.DebugWriteline("clsMFGJob(3209) start update for main job " & lJobID & " " & Format(Date.Now, "hh:mm:ss"))
            ' The transaction is begun only when the caller does not hold one.
            If bWithinTxn = False Then
                _typConnection.dbcConnector.BeginTransaction()
            End If

            sSQL = "UPDATE MFG_Job SET "
            sSQL &= "RequestCompletion = 1 "
            sSQL &= ", RequestCompletionUserID = " & lUserID
            sSQL &= ", RequestCompletionDate = GetDate() "
            sSQL &= " WHERE ID IN (" & sJobIDs & ")"
            sSQL &= " AND RequestCompletion <> 1"
            sSQL &= " AND StatusID <> " & lCompleteStatusID
            ' Undo replaces the statement and only clears the flag; the stored request user and
            ' date are left as they were.
            If bUnDo = True Then
                sSQL = "UPDATE MFG_Job SET "
                sSQL &= "RequestCompletion = 0 "
                sSQL &= " WHERE ID IN (" & sJobIDs & ")"
                sSQL &= " AND RequestCompletion = 1"
                sSQL &= " AND StatusID <> " & lCompleteStatusID
            End If

            ' A failed update or commit is raised as an exception so the Catch reports it and
            ' returns its message.
            If Not _dbcConnector.ExecTransaction(sSQL) Then
                Throw New ApplicationException("Completion request update failed for job " & lJobID)
            End If
            If bWithinTxn = False AndAlso Not _typConnection.dbcConnector.CommitTransaction() Then
                Throw New ApplicationException("Completion request commit failed for job " & lJobID)
            End If

            clsCommonFunctions.DebugWriteline("clsMFGJob(3229) update completed " & lJobID & " " & Format(Date.Now, "hh:mm:ss"))

            sReturn = "" 'not an error

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Rolls back only a transaction this method began and that is still open. Inside a
            ' caller's transaction, a non-empty return means the caller must roll back.
            If Not bWithinTxn AndAlso _typConnection.dbcConnector.IsInTransaction Then
                _typConnection.dbcConnector.RollbackTransaction()
            End If
            sReturn = ex.Message
        End Try

        Return sReturn

    End Function

End Class
