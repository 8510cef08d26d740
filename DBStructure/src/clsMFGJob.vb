' Creates manufacturing job records, together with the sub-jobs for the sub-assemblies in a job's
' parts list, and reads, recommits and schedules existing jobs. InsertMFG_Job works out the run
' number and the job number, links a chassis and writes the header. It then calls SaveJobData and,
' for a top-level job, CreateSubJobs, which builds the sub-jobs with GetSubJobs and inserts each
' one through InsertMFG_Job inside the same transaction. The instance fields whose names end in 0
' carry the top-level job's ID, number, run and chassis from the level-0 insert to its sub-job
' inserts, so one instance should build one job tree at a time, starting at level 0. MakeProduct
' loads a product's default routing with LoadRouting, inserts the job through a fresh instance and
' can then complete it. The remaining members read a job back, build its SQL, move stock
' commitments and count working days.
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Top-level job values for the tree being inserted. InsertMFG_Job sets them when it saves a
    ''' level-0 job, and CreateSubJobs and the sub-job inserts read them to fill in the parent
    ''' number, top job, run reference, chassis and run number.
    ''' </summary>
    Private _lParentJobID0 As Long
    Private _sParentJobNumber0 As String
    Private _sRunReference0 As String
    Private _lChassisID0 As Long
    Private _lRunNumber0 As Long
    ''' <summary>
    ''' Set by CreateSubJobs to the current job's ID, or to the top job's ID when the level is 0 or
    ''' 1.
    ''' </summary>
    Private _lParentJobID As Long
    Private _dStartDate0 As Date
    Private _dEndDate0 As Date
    ''' <summary>
    ''' Set just before the chassis link of a top-level job that has a new chassis number.
    ''' </summary>
    Private _lProductID As Long
    ''' <summary>
    ''' Copied from the top-level job's _CreateAllLevels when that job is saved.
    ''' </summary>
    Private _bCreateAllLevels As Boolean
    ''' <summary>
    ''' The handler, connector and connection fields are filled only by the constructor that takes a
    ''' connection. InsertMFG_Job also relies on them (status lookups, insert SQL quoting), so it
    ''' needs that constructor even though it receives typConnection.
    ''' </summary>
    Private _chlHandler As CentralHandlerLibrary.Handler

    Private _dbcConnector As LANTAVIA.Interfaces.IDatabaseInterface
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars


    ''' <summary>
    ''' Inserts one job and, from level 0, its sub-jobs, and returns True when everything was saved
    ''' (and committed, if it owns the transaction). With bWithinTxn False it opens, commits or
    ''' rolls back the transaction itself; with True it leaves all of that to the caller. iLevel 0
    ''' or below marks a top-level job with its own job number, and a positive iLevel marks a
    ''' sub-job numbered from its parent.
    ''' </summary>
    Public Function InsertMFG_Job(ByVal typMFG_Job As cls_MFG_Job, ByVal bAllowNegativeStock As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal dtsVarAllocate As DataSet = Nothing,
                                  Optional ByVal dtvParts As DataView = Nothing, Optional ByVal dtvCompleteJob As DataView = Nothing, Optional ByVal bIsComplete As Boolean = False,
                                  Optional ByVal iLevel As Integer = 0, Optional ByVal bUpdateCommittedStock As Boolean = True) As Boolean
        ' Starts False, so an exception thrown before any step succeeds returns failure.
        Dim bOK As Boolean = False
        Try

            Dim sSQL As String = ""
            Dim dtsGeneric As DataSet
            Dim sJobNumber As String = ""
            Dim JobStatus As Long = typMFG_Job.StatusID
            ' Both status IDs are looked up through the instance connection (_typConnection), not
            ' typConnection. lForecastStatusID decides at the end whether MatchReplacements runs.
            Dim lCompletedStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 6, ReturnTypes.NumField1, False)
            Dim lForecastStatusID As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 6, ReturnTypes.NumField1, False)
            ' Default values of the MFG_JOB group; RUN_NO_BY_PRODUCT switches on per-product run
            ' numbering.
            Dim clsRunNo As clsDefaultValueVar = New clsDefaultValueVar(typConnection, "MFG_JOB")

            ' The transaction is opened only when the caller has none. If it cannot be opened, the
            ' error is reported and nothing is written.
            If bWithinTxn = False Then
                bOK = typConnection.dbcConnector.BeginTransaction
                If bOK = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            End If
            ' Any error while reading the run number is ignored, which leaves typMFG_Job.RunNumber
            ' as it was passed in.
            Try
                ' Val turns a missing or non-numeric setting into 0, so per-product numbering
                ' applies only when the setting equals the ID of YES.
                If CLng(Val(clsRunNo.GetValue("RUN_NO_BY_PRODUCT", EnumReturnValue.Value))) = clsYesNoVar.GetValue(typConnection, YesNoType.YES, ReturnTypes.ID) Then
                    If iLevel <= 0 Then
                        ' Top-level jobs get the next run number of their product. Sub-jobs share
                        ' the run number of the top job through _lRunNumber0.
                        sSQL = GetSQL_LargestRunNo(typMFG_Job.ProductID, typMFG_Job.RunNumber)
                        dtsGeneric = typConnection.dbcConnector.GetDataSet(sSQL)
                        ' DatasetIsEmpty returns something other than False both for no row and
                        ' for an error, so in either case the default run number stays.
                        If typConnection.dbcConnector.DatasetIsEmpty(dtsGeneric) <> TrueFalseErrorType.False Then
                            '-- no value for RunNumber in this MFG_job table, so leave RunNumber as default Param value.
                        Else
                            '-- there are other Jobs for this BOM, so increment the RunNumber by 1.
                            typMFG_Job.RunNumber = CInt(dtsGeneric.Tables(0).Rows(0)("RunNumber").ToString)
                        End If
                    Else
                        '-- for sub-jobs, use parent's RunNumber.
                        typMFG_Job.RunNumber = _lRunNumber0
                    End If

                End If
            Catch ex As Exception
            End Try

            ' The job number comes from one of three sources: the caller's number if it is still
            ' unused, a freshly generated common number, or, for sub-jobs, the parent's number
            ' plus the level.
            Try
                If iLevel <= 0 Then
                    sJobNumber = typMFG_Job.JobNumber
                    ' An empty or single-space number is not greater than " ", so only non-blank
                    ' numbers are checked for reuse.
                    If sJobNumber > " " Then
                        ' A supplied number that already exists on another job is discarded, which
                        ' leads to a new number being generated below. An unused one is kept. A
                        ' failed query also keeps it.
                        sSQL = "SELECT JobNumber FROM MFG_Job WHERE JobNumber = '" & Replace(sJobNumber, "'", "''") & "'"
                        dtsGeneric = typConnection.dbcConnector.GetDataSet(sSQL)
                        If typConnection.dbcConnector.DatasetIsEmpty(dtsGeneric) <> TrueFalseErrorType.False Then
                            '-- no value for JobNumber in this MFG_job table, so Generate a value,
                        Else
                            '-- blank JobNumber as this Job already has a Nr.
                            sJobNumber = " "
                        End If
                    End If

                    ' The number is generated on a cloned connection in its own transaction and
                    ' committed before the job row is written, so the numbering does not depend on
                    ' the outcome of the main transaction.
                    If sJobNumber <= " " Then
                        Dim typSeparateConnection As IConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                        Try
                            typSeparateConnection.dbcConnector.BeginTransaction()
                            sJobNumber = clsCommonNumber.GenerateCommonNumber(typSeparateConnection)
                            ' An empty string means GenerateCommonNumber failed (it reports the error itself).
                            If sJobNumber = "" Then Throw New Exception("No job number was generated.")
                            ' A failed commit is turned into an exception, so the Catch below
                            ' rolls back the clone and the outer handler abandons the insert.
                            If Not typSeparateConnection.dbcConnector.CommitTransaction() Then Throw New Exception("The job number was not committed.")
                        Catch
                            typSeparateConnection.dbcConnector.RollbackTransaction()
                            ' Rethrowing sends control to the outer Catch, which returns False
                            ' before any job row exists.
                            Throw
                        Finally
                            ' The clone is disposed on success and on failure alike.
                            CType(typSeparateConnection, IDisposable).Dispose()
                        End Try
                    End If
                Else

                    ' A sub-job's base number is the top job's number, a hyphen and the level; for
                    ' example, parent "J100" at level 1 gives "J100-1". Format "#0" always writes
                    ' at least one digit.
                    sJobNumber = _sParentJobNumber0 & "-" & Format(iLevel, "#0")
                    ' GenerateNumber turns the base into a query for the MFG_JOB_SUB numbering. If
                    ' that query returns a row, its first column replaces the base number;
                    ' otherwise the base number is used as it stands.
                    sSQL = clsCommonFunctions.GenerateNumber(typConnection, "MFG_JOB_SUB", sJobNumber, "", False, "", 0, False)
                    dtsGeneric = typConnection.dbcConnector.GetDataSet(sSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsGeneric) <> TrueFalseErrorType.False Then
                        '-- no value for JobNumber in this MFG_job table, so Generate a value based on Param Var,
                    Else
                        sJobNumber = dtsGeneric.Tables(0).Rows(0).Item(0).ToString()
                    End If
                End If
            Catch ex As Exception
                ' No job is inserted when the job number cannot be obtained.
                clsCommonFunctions.DebugWriteline("--clsMFGJob(275) ***ERR getting JobNumber: " & sJobNumber & " Level:" & iLevel & " JobID:" & typMFG_Job.ID)
                ' The main transaction is rolled back only when this call opened it; a caller's
                ' transaction is left for the caller.
                If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return False
            End Try

            ' Any error from the chassis link is ignored, and the insert goes on.
            Try
                ' Only a top-level job with a non-blank new chassis number is linked here. The
                ' fields are set before LinkToChassis, and the job's ChassisID is then taken from
                ' _lChassisID0.
                If iLevel <= 0 And typMFG_Job._NewChassisNo > " " Then
                    '-- LINK ChassisNumber
                    _sParentJobNumber0 = typMFG_Job.JobNumber
                    _sRunReference0 = typMFG_Job.RunReference
                    _lProductID = typMFG_Job.ProductID
                    bOK = LinkToChassis(0, 0, 0, typMFG_Job._NewChassisNo, True, typConnection)
                    typMFG_Job.ChassisID = _lChassisID0
                End If
            Catch ex As Exception
            End Try

            ' The resolved number is copied onto the job only now, just before the insert SQL is
            ' built from it.
            typMFG_Job.JobNumber = sJobNumber

            ' GetSQL_Insert_MFG_Job formats values with the instance connector. On an error it
            ' returns a LogCriticalError call instead of an insert.
            sSQL = GetSQL_Insert_MFG_Job(typMFG_Job)
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' A successful statement that yields no identity counts as failure, because the new ID
            ' is needed for the parent links, the job data and the sub-jobs.
            If bOK And IsDBNull(typConnection.dbcConnector.Identity()) Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, "***sql Insert MFG Job OK, but NULL ID returned***")
                bOK = False
            End If
            If bOK Then
                typMFG_Job.ID = typConnection.dbcConnector.Identity
                ' Once a top-level job is saved, its ID, number, run, reference, chassis and dates
                ' are stored in the 0 fields, so the sub-job inserts that follow can read them.
                If iLevel <= 0 Then
                    _lParentJobID0 = typMFG_Job.ID
                    _sParentJobNumber0 = typMFG_Job.JobNumber
                    _lRunNumber0 = typMFG_Job.RunNumber
                    _sRunReference0 = typMFG_Job.RunReference
                    _lChassisID0 = typMFG_Job.ChassisID
                    _dStartDate0 = typMFG_Job.ScheduledStartDate
                    _dEndDate0 = typMFG_Job.ScheduledStartDate
                    _bCreateAllLevels = typMFG_Job._CreateAllLevels
                    ' A top-level job is its own parent and its own topmost job. The row was
                    ' inserted before its ID was known, so it is updated to point at itself.
                    typMFG_Job.ParentJobID = typMFG_Job.ID
                    typMFG_Job.TopMostJobID = typMFG_Job.ID
                    sSQL = "UPDATE MFG_JOB set ParentJobID = ID, TopMostJobID = ID WHERE ID = " & typMFG_Job.ID
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

                    ' The second link passes the new job ID with the previous and current chassis
                    ' IDs, now that the job row exists.
                    If bOK Then bOK = LinkToChassis(typMFG_Job.ID, typMFG_Job._PreviousChassisID, typMFG_Job.ChassisID, " ", True, typConnection)

                End If
            End If

            If bOK Then
                ' Job data is saved only once the header row exists, with the data arguments
                ' passed through unchanged.
                bOK = SaveJobData(typMFG_Job, bAllowNegativeStock, dtsVarAllocate, dtvParts, dtvCompleteJob, bIsComplete, bUpdateCommittedStock)
            End If
            ' Sub-jobs are created only from an iLevel of exactly 0. A negative level is numbered
            ' like a top-level job but builds no sub-jobs, and sub-job inserts (level 1 and up)
            ' never reach CreateSubJobs again.
            If bOK And typMFG_Job._CreateSubJob And iLevel = 0 Then
                bOK = CreateSubJobs(typMFG_Job, bAllowNegativeStock, typConnection, bWithinTxn, dtsVarAllocate, dtvParts, dtvCompleteJob, bIsComplete, iLevel, bUpdateCommittedStock)
            End If


            ' Commit or roll back only when this call owns the transaction. Any False along the
            ' way, including a failed commit, rolls everything back, the generated job number
            ' excepted.
            If bWithinTxn = False Then
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                If bOK = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

            ' MatchReplacements runs after the commit, only for a top-level job whose status is
            ' not lForecastStatusID, and uses the ID of the top job.
            If bOK And iLevel <= 0 And typMFG_Job.StatusID <> lForecastStatusID Then
                MatchReplacements(_lParentJobID0, bWithinTxn)
            End If
        Catch ex As Exception
            ' An exception is reported, and bOK is returned as it last stood.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    '----------------------------------------------------------

    Public Function CreateSubJobs(ByVal typMFG_Job As cls_MFG_Job, ByVal bAllowNegativeStock As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal dtsVarAllocate As DataSet = Nothing,
                                  Optional ByVal dtvParts As DataView = Nothing, Optional ByVal dtvCompleteJob As DataView = Nothing, Optional ByVal bIsComplete As Boolean = False,
                                  Optional ByVal iLevel As Integer = 0, Optional ByVal bUpdateCommittedStock As Boolean = True) As Boolean
        ' Starts True, so a job for which no sub-jobs are built returns success.
        Dim bOK As Boolean = True

        Try
            '--------------------------------------------------------------------------
            '--Create SubJobs
            '--------------------------------------------------------------------------

            If iLevel <= 0 Then
                ' With the WORK_CENTRE setting USE_OFFSET_DAYS equal to YES, GetSubJobs gives each
                ' sub-job its parent's required and finish dates instead of the parent's start
                ' date.
                Dim bUseRootOffsetDays As Boolean
                Dim clsWorkCentre As clsDefaultValueVar = New clsDefaultValueVar(typConnection, "WORK_CENTRE")
                If clsWorkCentre.GetValue_DefaultValue("USE_OFFSET_DAYS") = clsYesNoVar.GetValue(typConnection, YesNoType.YES, ReturnTypes.ID) Then
                    bUseRootOffsetDays = True
                End If
                clsCommonFunctions.DebugWriteline("clsMFGJob(904) BOM " & typMFG_Job.BOMDetails.Processes.Count() & " proc:" & typMFG_Job.Processes.Count())
                ' Sub-jobs are built from the job's own process lines, starting at the top of the
                ' parts list (parent process 0). For a positive level, _SubJobs must already be
                ' filled by the caller.
                typMFG_Job._SubJobs = GetSubJobs(typMFG_Job, iLevel, typConnection, 0, bUseRootOffsetDays, typMFG_Job.Processes)
            End If

            If typMFG_Job._SubJobs IsNot Nothing Then
                ' Starts as the current job's ID, but from a level-0 or level-1 call it becomes
                ' the top job's ID.
                _lParentJobID = typMFG_Job.ID
                Dim lParentJobID As Long = typMFG_Job.ID
                If iLevel <= 1 Then
                    _lParentJobID = _lParentJobID0
                End If
                With typMFG_Job
                    For iSubJob As Integer = 0 To ._SubJobs.Count - 1
                        ' The number is blanked on every sub-job, because InsertMFG_Job builds a
                        ' sub-job's number from _sParentJobNumber0 and the level.
                        ._SubJobs(iSubJob).JobNumber = " "
                        ._SubJobs(iSubJob).ParentJobID = lParentJobID
                        ' Each sub-job carries the top job's ID and run reference, and takes its
                        ' chassis from the top job's 0 fields.
                        ._SubJobs(iSubJob).TopMostJobID = _lParentJobID0
                        ._SubJobs(iSubJob).RunReference = _sRunReference0
                        ._SubJobs(iSubJob).ChassisID = _lChassisID0
                        ' The flag is set on each sub-job, but InsertMFG_Job acts on it only at
                        ' level 0.
                        ._SubJobs(iSubJob)._CreateSubJob = True
                        ' A job under the same top job that already has a process line for this
                        ' product and BOM becomes the parent. When there is none, GetParentJobID
                        ' returns 0 and the sub-job falls back to the calling job.
                        ._SubJobs(iSubJob).ParentJobID = GetParentJobID(typConnection, _lParentJobID0, ._SubJobs(iSubJob).ProductID, ._SubJobs(iSubJob).BOMID)
                        If ._SubJobs(iSubJob).ParentJobID = 0 Then ._SubJobs(iSubJob).ParentJobID = lParentJobID
                        '--------- recursive---------------
                        clsCommonFunctions.DebugWriteline("InsertMFG_Job(1012) level:" & .JobNumber & " " & ._SubJobs(iSubJob)._iLevel & " subJob:" & iSubJob & ._SubJobs(iSubJob).BOMDetails.Name)
                        ' bWithinTxn True keeps every sub-job in the top-level transaction. The
                        ' level comes from the sub-job's own _iLevel, which GetSubJobs sets one
                        ' above its parent.
                        bOK = InsertMFG_Job(._SubJobs(iSubJob), bAllowNegativeStock, typConnection, True, dtsVarAllocate, dtvParts, dtvCompleteJob, bIsComplete, ._SubJobs(iSubJob)._iLevel, bUpdateCommittedStock)

                        ' The first failure stops the loop and returns False; with a caller that
                        ' owns the transaction, the whole tree is then rolled back.
                        If bOK = False Then Exit For
                        '-----------------------------------
                    Next iSubJob
                End With
            End If

        Catch ex As Exception
            ' An exception is reported and the last bOK is returned, so an error before any insert
            ' still returns True.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' sTopJobID is a String converted with Val, so non-numeric text becomes 0. The function
    ''' returns 0 when no row matches or an error occurs.
    ''' </summary>
    Public Shared Function GetParentJobID(ByVal typConnection As IConnectionVars, ByVal sTopJobID As String, ByVal lProductID As Long, ByVal lBOMID As Long) As Long
        Dim sSQL As String = ""
        Dim dtsJobProcess As DataSet
        Dim lJobID As Long = 0
        Try
            sSQL = "SELECT PRC.JobID FROM MFG_JobProcess PRC "
            sSQL = sSQL & " JOIN MFG_Job JOB on JOB.ID = PRC.JobID "
            ' Only jobs under the given top job are searched, joined through their process lines.
            sSQL = sSQL & " WHERE JOB.TopMostJobID = " & CLng(Val(sTopJobID))
            sSQL = sSQL & " AND PRC.ProductID = " & lProductID  ' processing.ProductID/selected item ID
            sSQL = sSQL & " AND PRC.OtherBOMID = " & lBOMID
            ' Newest process row first, so the most recently added matching line decides the
            ' parent job.
            sSQL = sSQL & " ORDER BY PRC.ID DESC "
            dtsJobProcess = typConnection.dbcConnector.GetDataSet(sSQL)
            ' No row and a query error both leave the result at 0.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsJobProcess) <> TrueFalseErrorType.False Then
                '-- no value 
            Else
                lJobID = dtsJobProcess.Tables(0).Rows(0).Item("JobID").ToString()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lJobID
    End Function

    ''' <summary>
    ''' Creates a job to make decSOHQuantity of a product from the product's default routing, with
    ''' its sub-jobs, and when bComplete is set it then completes or requests completion of the new
    ''' job. It returns True without inserting anything when bCheckUnique finds a matching job
    ''' already present. It returns False when the product has no routing or the insert fails.
    ''' </summary>
    Public Shared Function MakeProduct(ByVal typConnection As IConnectionVars,
                                       ByVal lProductID As Long, ByVal decSOHQuantity As Decimal,
                                       ByVal lWarehouseID As Long, ByVal lMFGWarehouseID As Long,
                                       ByVal lSalesOrderLineID As Long, ByVal lChassisID As Long,
                                       ByVal bCheckUnique As Boolean, ByVal bWithinTxn As Boolean,
                                       Optional bComplete As Boolean = True) As Boolean
        Dim bOK As Boolean = False
        Try

            Dim sSQL As String = ""
            Dim dtsData As DataSet
            Dim sRunReference As String = ""
            Dim typMFG_Job As New cls_MFG_Job
            ' These two status IDs come from the MFG_JOB_STATUS parameters. The first is given to
            ' the new job, and jobs with the second are ignored in the chassis check.
            Dim JobNewStatus As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", 2, ReturnTypes.NumField1, False)
            Dim lCancelledStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", -1, ReturnTypes.NumField1, False)

            Dim bCreateAllLevels As Boolean = True
            Dim lWorkCentreID As Long = 0

            ' Without a separate manufacturing warehouse, the job is made in the finished-goods
            ' warehouse.
            If lMFGWarehouseID <= 0 Then lMFGWarehouseID = lWarehouseID

            ' A chassis counts as already served when a job for the product exists on it, or when
            ' a job on it that does not have the excluded status has a process line for the
            ' product. A failed query does not return; the checks go on.
            If lChassisID > 0 And bCheckUnique Then
                sSQL = "SELECT MFG_Job.ID from MFG_Job where ProductID = " & lProductID & " AND ChassisID = " & lChassisID
                dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsData) <> TrueFalseErrorType.False Then
                Else
                    Return True
                End If

                sSQL = "SELECT JOB.ID from MFG_Job JOB "
                sSQL = sSQL & " LEFT JOIN MFG_JobProcess JPR on JPR.JobID = JOB.ID "
                ' The WHERE condition on JPR drops jobs that have no process line, so the LEFT
                ' JOIN returns only jobs that have one.
                sSQL = sSQL & " WHERE JPR.ProductID = " & lProductID & " AND JOB.ChassisID = " & lChassisID
                sSQL = sSQL & " AND JOB.StatusID <> " & lCancelledStatusID
                dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsData) <> TrueFalseErrorType.False Then
                Else
                    Return True
                End If

            End If
            ' The same uniqueness test for a sales order line: one job per product and line.
            If lSalesOrderLineID > 0 And bCheckUnique Then
                sSQL = "SELECT MFG_Job.ID from MFG_Job "
                sSQL = sSQL & " where ProductID = " & lProductID & " AND SalesOrderLineID = " & lSalesOrderLineID
                dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsData) <> TrueFalseErrorType.False Then
                Else
                    Return True
                End If
            End If

            ' The run reference is the highest one among the unfinished jobs on the chassis,
            ' compared as text. MAX returns one NULL row when none match, and the reference then
            ' stays empty.
            sRunReference = ""
            'get New run reference
            sSQL = "SELECT MAX(RunReference) from MFG_Job where ChassisID = " & lChassisID
            sSQL = sSQL & " AND DateCompleted is NULL "
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) <> TrueFalseErrorType.False Then
            Else
                If IsDBNull(dtsData.Tables(0).Rows(0)(0)) Then
                Else
                    sRunReference = dtsData.Tables(0).Rows(0)(0)
                End If
            End If
            ' A new job starts today with nothing completed, so Outstanding equals Quantity; for
            ' example, a decSOHQuantity of 5 gives Quantity 5 and Outstanding 5.
            typMFG_Job = New cls_MFG_Job
            With typMFG_Job
                'header
                .JobDate = Date.Today
                .WarehouseID = lMFGWarehouseID
                .FGWarehouseID = lWarehouseID
                .SalesOrderLineID = lSalesOrderLineID
                .RunReference = sRunReference
                .StatusID = JobNewStatus
                .ChassisID = lChassisID
                .IsRunReleased = YesNoType.YES
                .ScheduledStartDate = Date.Today
                .ScheduledFinishDate = Date.Today
                .DateRequired = Date.Today
                .SpecialJobFlag = 1
                .Quantity = CDbl(decSOHQuantity)
                .ProductID = lProductID
                .CompletedQuantity = 0
                .OutstandingQuantity = .Quantity - .CompletedQuantity
                ._CreateSubJob = True
                ._CreateAllLevels = True
                ._UseExistingStock = True
            End With
            ' The decision rests on RoutingID: 0 means no default routing was found. The product's
            ' code and description are shown, and the method returns before any transaction is
            ' opened.
            bOK = LoadRouting(typConnection, typMFG_Job)
            If typMFG_Job.RoutingID = 0 Then
                Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lProductID, False, True)
                typConnection.chlHandler.MLMsg_Handler("clsMFGJob_14", MsgBoxStyle.Exclamation, "[" & typProduct.Code & "] " & typProduct.ShortDescription)
                Return False
            End If
            Dim iOperation As Integer = 0
            Dim iProcess As Integer
            ' Lines are numbered 1, 2, 3, … in array order to give SortingPosition.
            For iProcess = 0 To typMFG_Job.Processes.Length - 1
                With typMFG_Job.Processes(iProcess)
                    iOperation += 1
                    .SortingPosition = iOperation

                    ' Lines with a BOM of their own are named after their description. When they
                    ' have no work centre, they take the first work centre named on that BOM's
                    ' routings, or 0.
                    If .OtherBOMID > 0 Then
                        .OtherBOMName = ._Description
                        If .WorkCentreID = 0 Then
                            .WorkCentreID = GetJobWorkCentreID(typConnection, .OtherBOMID, lWorkCentreID)
                        End If
                    End If
                    ' On lines below the top, SOHQuantity is the parent multiplier times the
                    ' quantity (multiplier 3, quantity 2 gives 6). A multiplier of 0 gives just
                    ' the quantity, and a parent taken whole from stock gives 0.
                    If .TopLevel = 0 Then
                        ' do not show SOH on subassembly lines
                        With typMFG_Job.Processes(iProcess)
                            If ._ParentDebitAssemblyOnly = False Then
                                If ._ParentMultiplier <> 0 Then
                                    .SOHQuantity = (._ParentMultiplier * .Quantity)
                                Else
                                    .SOHQuantity = .Quantity
                                End If
                            Else
                                .SOHQuantity = 0
                            End If
                        End With
                    End If
                End With
                typMFG_Job.Processes(iProcess) = typMFG_Job.Processes(iProcess)
            Next
            Dim bCreateSubJob As Boolean = True
            Dim typStock As DataSet = Nothing
            Dim dtvVarAllocate As DataView = Nothing
            Dim bIsRoutingComplete As Boolean = False
            Dim bUpdateCommittedStock As Boolean = True

            ' A new job starts with no variance lines.
            typMFG_Job.VarianceLines = New cls_MFG_JobVariance() {}
            ' A separate instance keeps this job tree's 0 fields apart from any other insert;
            ' after the insert, its _lParentJobID0 holds the new top job's ID.
            Dim clsSlaveMFGJob As New clsMFGJob(typConnection)

            bOK = True
            ' If BeginTransaction fails, Exit Try leaves with bOK False and no job inserted.
            If Not bWithinTxn Then
                If typConnection.dbcConnector.BeginTransaction = False Then
                    bOK = False
                    Exit Try
                End If
            End If
            ' The insert always runs inside a transaction, this method's own or the caller's, at
            ' level 0. It passes True as bAllowNegativeStock, Nothing for the three data arguments
            ' and False for bIsComplete.
            bOK = clsSlaveMFGJob.InsertMFG_Job(typMFG_Job, bCreateSubJob, typConnection, True, typStock, Nothing,
                                            dtvVarAllocate, bIsRoutingComplete, 0, bUpdateCommittedStock)
            If Not bWithinTxn Then
                If bOK Then
                    bOK = typConnection.dbcConnector.CommitTransaction
                End If
                If bOK = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                End If
            End If

            ' Completion follows only a successful insert that recorded a top job ID. Inside a
            ' caller's transaction a completion request is made; otherwise the job is completed
            ' directly. Neither result changes the value returned.
            If bOK And bComplete And clsSlaveMFGJob._lParentJobID0 > 0 Then
                'Complete request 
                If bWithinTxn Then
                    clsSlaveMFGJob.MFGJobCompleteRequest(clsSlaveMFGJob._lParentJobID0, typConnection.chlHandler.UserID, True,
                                                         False, False, bWithinTxn)
                Else
                    'complete parent job directly
                    clsSlaveMFGJob.MFGJobComplete(clsSlaveMFGJob._lParentJobID0, typConnection.chlHandler.UserID, typConnection, True, False)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK

    End Function
    ''' <summary>
    ''' Fills a job from its product's default routing: the routing and BOM details, one operation
    ''' line per routing operation, and, on success, the routing, work centre, BOM and process
    ''' lines. Returns True when the operation lines were built.
    ''' </summary>
    Private Shared Function LoadRouting(ByVal typConnection As IConnectionVars, ByRef typMFGJOb As cls_MFG_Job) As Boolean
        Dim bReturnOK As Boolean = False
        Try
            Dim clsJobProcess As New clsMFGJobProcess(typConnection)
            Dim clsJobOperation As New clsMFGJobOperation(typConnection)
            Dim typBOM As New cls_MFG_BOM
            Dim typRoutingDetail As cls_MFG_RoutingDetail
            Dim dtvOuterRoutingOperations As DataView
            Dim dtvOuterJobOperations As DataView = Nothing

            Dim iRoutingOpNr As Integer

            Dim sSQL As String = ""
            Dim dtsGeneric As DataSet

            Dim lRoutingID As Long = 0

            ' No default routing, or a failed query, leaves RoutingID at 0, which MakeProduct
            ' treats as an error.
            sSQL = clsRoutingDetail.GetSQL_GetProductDefaultRoutingID(typMFGJOb.ProductID, typConnection, 0)
            dtsGeneric = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsGeneric) <> TrueFalseErrorType.False Then
                '-- no default Routing. leave RoutingID
            Else
                '-- default Routing.  fill RoutingID
                lRoutingID = dtsGeneric.Tables(0).Rows(0).Item("ID")
            End If
            typMFGJOb.RoutingID = lRoutingID

            Dim bNoErrorMsg As Boolean = True
            ' The routing detail is read even for ID 0, with error messages suppressed through
            ' bNoErrorMsg.
            typRoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(lRoutingID, typConnection, False, bNoErrorMsg)
            typMFGJOb.RoutingDetails = typRoutingDetail
            typMFGJOb.BOMDetails = typRoutingDetail.BOMDetails
            ' A new job has no stored quantity yet to compare against.
            typMFGJOb._PreviousQuantity = 0

            dtvOuterRoutingOperations = clsRoutingOperation.GetRoutingOperationLines(lRoutingID, typConnection, bNoErrorMsg)
            ' dtvOuterJobOperations is declared as Nothing just above, so here it is always filled
            ' with the job-operation view for job 0, into which the routing operations are merged.
            If dtvOuterJobOperations Is Nothing Then
                dtvOuterJobOperations = clsJobOperation.GetMFGJobOperationLines(0)
            Else
                If dtvOuterJobOperations.Count > 0 Then
                    dtvOuterJobOperations.Table.Rows.Clear()
                    dtvOuterJobOperations.Table.AcceptChanges()
                End If
            End If
            ' DataSet.Merge adds the routing rows to the table of the same name, so the job view
            ' now lists the routing operations.
            dtvOuterJobOperations.Table.DataSet.Merge(dtvOuterRoutingOperations.Table.DataSet)

            If dtvOuterJobOperations.Count > 0 Then
                ' Each row keeps the routing's own ID, quantity and setup and fabrication hours in
                ' the Rout columns next to the job's values.
                For iOperations As Integer = 0 To dtvOuterJobOperations.Count - 1
                    With dtvOuterJobOperations(iOperations)
                        .Item("RoutingOpID") = .Item("ID")
                        .Item("RoutQuantity") = .Item("Quantity")
                        .Item("RoutSetupHours") = .Item("SetupHours")
                        .Item("RoutFabHours") = .Item("FabricationHours")
                    End With
                Next
            End If
            Try
                ' The array grows by one element for each operation row, in the view's order.
                typMFGJOb.OperationLines = New cls_MFG_JobOperation() {}
                Dim typOperation As cls_MFG_JobOperation
                Dim iIndex As Integer
                For iRoutingOpNr = 0 To dtvOuterJobOperations.Count - 1
                    typOperation = clsJobOperation.Populate_MFG_JobOperation(dtvOuterJobOperations, iRoutingOpNr)
                    iIndex = typMFGJOb.OperationLines.Length
                    ReDim Preserve typMFGJOb.OperationLines(iIndex)
                    typMFGJOb.OperationLines(iIndex) = typOperation
                Next
                bReturnOK = True
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                bReturnOK = False
            End Try

            ' The routing, work centre, BOM and process lines are copied onto the job only after
            ' the operation lines were built without error.
            If bReturnOK Then
                typMFGJOb.RoutingID = typRoutingDetail.ID
                typMFGJOb.WorkCentreID = typRoutingDetail.WorkCentreID
                typMFGJOb.BOMID = typRoutingDetail.BOMID
                typMFGJOb.Processes = typRoutingDetail.BOMDetails.Processes
                If typMFGJOb.Processes IsNot Nothing Then
                    clsCommonFunctions.DebugWriteline("clsMFGJob(1313) processes?: " & typMFGJOb.Processes.Length)
                End If
                bReturnOK = True
            End If
        Catch ex As Exception
            clsCommonFunctions.DebugWriteline("clsMFGJob(1316)*ERR  " & ex.Message)
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bReturnOK = False
        End Try

        Return bReturnOK
    End Function
    ''' <summary>
    ''' Turns a job with the status from parameter code 6 into a job with the status from code 2. In
    ''' a single transaction it takes its commitments off as a forecast, commits its stock as a
    ''' normal job and sets the new status. It shows a message and returns False when the job has
    ''' another status, and returns False without a message when no transaction can be opened.
    ''' </summary>
    Public Function ConfirmForecastJob(ByVal lJobID As Long) As Boolean
        Dim typMFGJob As cls_MFG_Job
        Dim sSQL As String = ""
        Dim dtvJobAllocated As DataView

        Try
            Dim clsVariance As New clsMFGJobVariance(_typConnection)

            ' The full job is loaded with its _Previous fields set, because the commitment
            ' rollback compares against them.
            typMFGJob = GetMFG_Job(lJobID, False, True)
            If typMFGJob.StatusID <> clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 6, ReturnTypes.NumField1, False) Then
                _chlHandler.MLMsg_Handler("clsMFGJob_4", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Variance lines are filled in before the transaction, and CommitStock uses them.
            clsVariance.PopulateVarianceLines(typMFGJob)

            Dim bOK As Boolean = False
            With _dbcConnector
                If .BeginTransaction Then


                    ' True rolls back the commitments as forecast ones, and CommitStock with False
                    ' then commits them as normal ones; the order of the two cannot be swapped.
                    sSQL = GetSQL_RollbackCommitments(typMFGJob, True)
                    bOK = .ExecTransaction(sSQL)

                    If bOK Then bOK = CommitStock(typMFGJob, False)


                    If bOK Then
                        sSQL = GetSQL_UpdateStatus(typMFGJob.ID, clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 2, ReturnTypes.NumField1, False))
                        bOK = .ExecTransaction(sSQL)
                    End If


                    If bOK Then
                        bOK = .CommitTransaction()
                    End If
                    ' Any failed step, including the commit, rolls back all three steps and
                    ' reports the connector's error.
                    If bOK = False Then
                        .RollbackTransaction()

                        _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End With
            Return bOK

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


#Region "Job record"

    ''' <summary>The stored columns of [MFG_Job] after [ID], named as the cls_MFG_Job fields.</summary>
    Private Shared ReadOnly _sJobColumns() As String = {"JobNumber", "ProductID", "BOMID", "RoutingID", "SpecialJobFlag", "Quantity", "OriginalQuantity", "DateEntered", "JobDate", "DateRequired", "ScheduledStartDate", "ScheduledFinishDate", "DateCompleted", "WarehouseID", "FGWarehouseID", "BudgetHours", "BudgetAmount", "ActualHours", "ActualHoursEntered", "LabourRate", "ActualAmount", "StatusID", "DebitMaterial", "CreditFinishedGoods", "LastUpdated", "LastUserID", "EnteredByID", "OutstandingQuantity", "CompletedQuantity", "RunNumber", "RunReference", "Drawing", "Notes", "PrintVersion", "SalesOrderLineID", "TotalLabourCost", "TotalOverheadCost", "TotalMaterialCost", "TotalExternalProcCost", "LastCompletionDate", "ActivePickJobID", "PickedQty", "WorkCentreID", "ParentJobID", "TopMostJobID", "ChassisID", "ExternalJobID", "RequestCompletion", "RequestCompletionDate", "RequestCompletionUserID", "UseParentWorkCentre", "RequireDateRecalc", "IsRunReleased", "ProductionSequence", "RunJobSequence"}

    ''' <summary>
    ''' Leaves the connection fields empty, so members that use the instance connector need the
    ''' other constructor.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
    End Sub

    ''' <summary>
    ''' The insert of a job header (read the new ID with dbcConnector.Identity).
    ''' </summary>
    Public Function GetSQL_Insert_MFG_Job(ByVal typMFG_Job As cls_MFG_Job) As String
        ' One value is added for each name in _sJobColumns, in the same order, so a column added
        ' or removed must change in both places. Numbers use the invariant culture, giving a '.'
        ' decimal point in any locale; Date.MinValue means unset and is written as NULL; YesNo
        ' values are written as their integer values.
        Dim sValues As New List(Of String)
        Try
            sValues.Add(_dbcConnector.Str2SQL(typMFG_Job.JobNumber))
            sValues.Add(Convert.ToString(typMFG_Job.ProductID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.BOMID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.RoutingID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.SpecialJobFlag, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.Quantity, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.OriginalQuantity, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(If(typMFG_Job.DateEntered = Date.MinValue, "NULL", _dbcConnector.Date2SQL(typMFG_Job.DateEntered)))
            sValues.Add(If(typMFG_Job.JobDate = Date.MinValue, "NULL", _dbcConnector.Date2SQL(typMFG_Job.JobDate)))
            sValues.Add(If(typMFG_Job.DateRequired = Date.MinValue, "NULL", _dbcConnector.Date2SQL(typMFG_Job.DateRequired)))
            sValues.Add(If(typMFG_Job.ScheduledStartDate = Date.MinValue, "NULL", _dbcConnector.Date2SQL(typMFG_Job.ScheduledStartDate)))
            sValues.Add(If(typMFG_Job.ScheduledFinishDate = Date.MinValue, "NULL", _dbcConnector.Date2SQL(typMFG_Job.ScheduledFinishDate)))
            sValues.Add(If(typMFG_Job.DateCompleted = Date.MinValue, "NULL", _dbcConnector.Date2SQL(typMFG_Job.DateCompleted)))
            sValues.Add(Convert.ToString(typMFG_Job.WarehouseID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.FGWarehouseID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.BudgetHours, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.BudgetAmount, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.ActualHours, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.ActualHoursEntered, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.LabourRate, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.ActualAmount, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.StatusID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(CInt(typMFG_Job.DebitMaterial).ToString)
            sValues.Add(CInt(typMFG_Job.CreditFinishedGoods).ToString)
            sValues.Add(If(typMFG_Job.LastUpdated = Date.MinValue, "NULL", _dbcConnector.Date2SQL(typMFG_Job.LastUpdated)))
            sValues.Add(Convert.ToString(typMFG_Job.LastUserID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.EnteredByID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.OutstandingQuantity, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.CompletedQuantity, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.RunNumber, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(_dbcConnector.Str2SQL(typMFG_Job.RunReference))
            sValues.Add(_dbcConnector.Str2SQL(typMFG_Job.Drawing))
            sValues.Add(_dbcConnector.Str2SQL(typMFG_Job.Notes))
            sValues.Add(Convert.ToString(typMFG_Job.PrintVersion, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.SalesOrderLineID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.TotalLabourCost, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.TotalOverheadCost, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.TotalMaterialCost, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.TotalExternalProcCost, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(If(typMFG_Job.LastCompletionDate = Date.MinValue, "NULL", _dbcConnector.Date2SQL(typMFG_Job.LastCompletionDate)))
            sValues.Add(Convert.ToString(typMFG_Job.ActivePickJobID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.PickedQty, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.WorkCentreID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.ParentJobID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.TopMostJobID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.ChassisID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.ExternalJobID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.RequestCompletion, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(If(typMFG_Job.RequestCompletionDate = Date.MinValue, "NULL", _dbcConnector.Date2SQL(typMFG_Job.RequestCompletionDate)))
            sValues.Add(Convert.ToString(typMFG_Job.RequestCompletionUserID, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(CInt(typMFG_Job.UseParentWorkCentre).ToString)
            sValues.Add(CInt(typMFG_Job.RequireDateRecalc).ToString)
            sValues.Add(CInt(typMFG_Job.IsRunReleased).ToString)
            sValues.Add(Convert.ToString(typMFG_Job.ProductionSequence, Globalization.CultureInfo.InvariantCulture))
            sValues.Add(Convert.ToString(typMFG_Job.RunJobSequence, Globalization.CultureInfo.InvariantCulture))
            ' Column names and values are joined in the same order, so the nth value fills the nth
            ' column.
            Return " INSERT INTO [MFG_Job] ([" & String.Join("], [", _sJobColumns) & "]) VALUES (" & String.Join(", ", sValues) & ") "
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an error: the returned statement calls LogCriticalError instead of
        ' inserting a row.
        Return "EXEC LogCriticalError 'GetSQL_Insert_MFG_Job'"
    End Function

    ''' <summary>
    ''' Sets a job's status (a MFG_JOB_STATUS parameter ID), stamped with the user and time.
    ''' </summary>
    Public Function GetSQL_UpdateStatus(ByVal lJobID As Long, ByVal lStatusID As Long) As String
        ' The time comes from the server (GETDATE), and the user from the handler.
        Return " UPDATE [MFG_Job] SET [StatusID] = " & lStatusID & ", [LastUpdated] = GETDATE(), [LastUserID] = " & _chlHandler.UserID & " WHERE [ID] = " & lJobID & " " & vbNewLine
    End Function

    ''' <summary>
    ''' The next run number of a product: one more than the highest of its jobs, at least
    ''' iRunNumber. No row when the product has no job yet.
    ''' </summary>
    Private Function GetSQL_LargestRunNo(ByVal lProductID As Long, ByVal iRunNumber As Integer) As String
        ' HAVING COUNT(*) > 0 drops the single NULL row MAX would give for a product with no jobs.
        ' For example, a highest run of 7 with iRunNumber 1 gives 8, while iRunNumber 10 gives 10.
        Return " SELECT CASE WHEN MAX([RunNumber]) + 1 > " & iRunNumber & " THEN MAX([RunNumber]) + 1 ELSE " & iRunNumber & " END AS [RunNumber] FROM [MFG_Job] WHERE [ProductID] = " & lProductID & " HAVING COUNT(*) > 0 "
    End Function

    ''' <summary>
    ''' A job with (unless bHeaderOnly) its parts list (Processes) and operation lines; an empty job
    ''' when not found. bSetPrevious keeps the loaded status, warehouses, quantities and chassis in
    ''' the _Previous fields, which the commitment rollback and the update compare with.
    ''' </summary>
    Public Function GetMFG_Job(ByVal lJobID As Long, Optional ByVal bHeaderOnly As Boolean = False, Optional ByVal bSetPrevious As Boolean = True) As cls_MFG_Job
        ' Every value is read from one parameterized query; a job that is not found comes back
        ' with ID 0 and default values.
        Dim typJob As New cls_MFG_Job
        Try
            Dim dtsDataset As DataSet = _dbcConnector.GetDataSet(" SELECT * FROM [MFG_Job] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lJobID}})
            ' A query error is reported; a missing job returns the empty job silently.
            Select Case _dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(0)
                    typJob.ID = CLng(dtrRow("ID"))
                    ' Text columns use ToString, which turns NULL into an empty string. Other
                    ' columns are set only when not NULL and otherwise keep their defaults.
                    typJob.JobNumber = dtrRow("JobNumber").ToString
                    If Not IsDBNull(dtrRow("ProductID")) Then typJob.ProductID = CLng(dtrRow("ProductID"))
                    If Not IsDBNull(dtrRow("BOMID")) Then typJob.BOMID = CLng(dtrRow("BOMID"))
                    If Not IsDBNull(dtrRow("RoutingID")) Then typJob.RoutingID = CLng(dtrRow("RoutingID"))
                    If Not IsDBNull(dtrRow("SpecialJobFlag")) Then typJob.SpecialJobFlag = CInt(dtrRow("SpecialJobFlag"))
                    If Not IsDBNull(dtrRow("Quantity")) Then typJob.Quantity = CDbl(dtrRow("Quantity"))
                    If Not IsDBNull(dtrRow("OriginalQuantity")) Then typJob.OriginalQuantity = CDbl(dtrRow("OriginalQuantity"))
                    If Not IsDBNull(dtrRow("DateEntered")) Then typJob.DateEntered = CDate(dtrRow("DateEntered"))
                    If Not IsDBNull(dtrRow("JobDate")) Then typJob.JobDate = CDate(dtrRow("JobDate"))
                    If Not IsDBNull(dtrRow("DateRequired")) Then typJob.DateRequired = CDate(dtrRow("DateRequired"))
                    If Not IsDBNull(dtrRow("ScheduledStartDate")) Then typJob.ScheduledStartDate = CDate(dtrRow("ScheduledStartDate"))
                    If Not IsDBNull(dtrRow("ScheduledFinishDate")) Then typJob.ScheduledFinishDate = CDate(dtrRow("ScheduledFinishDate"))
                    If Not IsDBNull(dtrRow("DateCompleted")) Then typJob.DateCompleted = CDate(dtrRow("DateCompleted"))
                    If Not IsDBNull(dtrRow("WarehouseID")) Then typJob.WarehouseID = CLng(dtrRow("WarehouseID"))
                    If Not IsDBNull(dtrRow("FGWarehouseID")) Then typJob.FGWarehouseID = CLng(dtrRow("FGWarehouseID"))
                    If Not IsDBNull(dtrRow("BudgetHours")) Then typJob.BudgetHours = CDbl(dtrRow("BudgetHours"))
                    If Not IsDBNull(dtrRow("BudgetAmount")) Then typJob.BudgetAmount = CDbl(dtrRow("BudgetAmount"))
                    If Not IsDBNull(dtrRow("ActualHours")) Then typJob.ActualHours = CDbl(dtrRow("ActualHours"))
                    If Not IsDBNull(dtrRow("ActualHoursEntered")) Then typJob.ActualHoursEntered = CDbl(dtrRow("ActualHoursEntered"))
                    If Not IsDBNull(dtrRow("LabourRate")) Then typJob.LabourRate = CDbl(dtrRow("LabourRate"))
                    If Not IsDBNull(dtrRow("ActualAmount")) Then typJob.ActualAmount = CDbl(dtrRow("ActualAmount"))
                    If Not IsDBNull(dtrRow("StatusID")) Then typJob.StatusID = CLng(dtrRow("StatusID"))
                    If Not IsDBNull(dtrRow("DebitMaterial")) Then typJob.DebitMaterial = CType(CInt(dtrRow("DebitMaterial")), YesNoType)
                    If Not IsDBNull(dtrRow("CreditFinishedGoods")) Then typJob.CreditFinishedGoods = CType(CInt(dtrRow("CreditFinishedGoods")), YesNoType)
                    If Not IsDBNull(dtrRow("LastUpdated")) Then typJob.LastUpdated = CDate(dtrRow("LastUpdated"))
                    If Not IsDBNull(dtrRow("LastUserID")) Then typJob.LastUserID = CLng(dtrRow("LastUserID"))
                    If Not IsDBNull(dtrRow("EnteredByID")) Then typJob.EnteredByID = CLng(dtrRow("EnteredByID"))
                    If Not IsDBNull(dtrRow("OutstandingQuantity")) Then typJob.OutstandingQuantity = CDbl(dtrRow("OutstandingQuantity"))
                    If Not IsDBNull(dtrRow("CompletedQuantity")) Then typJob.CompletedQuantity = CDbl(dtrRow("CompletedQuantity"))
                    If Not IsDBNull(dtrRow("RunNumber")) Then typJob.RunNumber = CInt(dtrRow("RunNumber"))
                    typJob.RunReference = dtrRow("RunReference").ToString
                    typJob.Drawing = dtrRow("Drawing").ToString
                    typJob.Notes = dtrRow("Notes").ToString
                    If Not IsDBNull(dtrRow("PrintVersion")) Then typJob.PrintVersion = CInt(dtrRow("PrintVersion"))
                    If Not IsDBNull(dtrRow("SalesOrderLineID")) Then typJob.SalesOrderLineID = CLng(dtrRow("SalesOrderLineID"))
                    If Not IsDBNull(dtrRow("TotalLabourCost")) Then typJob.TotalLabourCost = CDbl(dtrRow("TotalLabourCost"))
                    If Not IsDBNull(dtrRow("TotalOverheadCost")) Then typJob.TotalOverheadCost = CDbl(dtrRow("TotalOverheadCost"))
                    If Not IsDBNull(dtrRow("TotalMaterialCost")) Then typJob.TotalMaterialCost = CDbl(dtrRow("TotalMaterialCost"))
                    If Not IsDBNull(dtrRow("TotalExternalProcCost")) Then typJob.TotalExternalProcCost = CDbl(dtrRow("TotalExternalProcCost"))
                    If Not IsDBNull(dtrRow("LastCompletionDate")) Then typJob.LastCompletionDate = CDate(dtrRow("LastCompletionDate"))
                    If Not IsDBNull(dtrRow("ActivePickJobID")) Then typJob.ActivePickJobID = CLng(dtrRow("ActivePickJobID"))
                    If Not IsDBNull(dtrRow("PickedQty")) Then typJob.PickedQty = CDbl(dtrRow("PickedQty"))
                    If Not IsDBNull(dtrRow("WorkCentreID")) Then typJob.WorkCentreID = CLng(dtrRow("WorkCentreID"))
                    If Not IsDBNull(dtrRow("ParentJobID")) Then typJob.ParentJobID = CLng(dtrRow("ParentJobID"))
                    If Not IsDBNull(dtrRow("TopMostJobID")) Then typJob.TopMostJobID = CLng(dtrRow("TopMostJobID"))
                    If Not IsDBNull(dtrRow("ChassisID")) Then typJob.ChassisID = CLng(dtrRow("ChassisID"))
                    If Not IsDBNull(dtrRow("ExternalJobID")) Then typJob.ExternalJobID = CLng(dtrRow("ExternalJobID"))
                    If Not IsDBNull(dtrRow("RequestCompletion")) Then typJob.RequestCompletion = CInt(dtrRow("RequestCompletion"))
                    If Not IsDBNull(dtrRow("RequestCompletionDate")) Then typJob.RequestCompletionDate = CDate(dtrRow("RequestCompletionDate"))
                    If Not IsDBNull(dtrRow("RequestCompletionUserID")) Then typJob.RequestCompletionUserID = CLng(dtrRow("RequestCompletionUserID"))
                    If Not IsDBNull(dtrRow("UseParentWorkCentre")) Then typJob.UseParentWorkCentre = CType(CInt(dtrRow("UseParentWorkCentre")), YesNoType)
                    If Not IsDBNull(dtrRow("RequireDateRecalc")) Then typJob.RequireDateRecalc = CType(CInt(dtrRow("RequireDateRecalc")), YesNoType)
                    If Not IsDBNull(dtrRow("IsRunReleased")) Then typJob.IsRunReleased = CType(CInt(dtrRow("IsRunReleased")), YesNoType)
                    If Not IsDBNull(dtrRow("ProductionSequence")) Then typJob.ProductionSequence = CLng(dtrRow("ProductionSequence"))
                    If Not IsDBNull(dtrRow("RunJobSequence")) Then typJob.RunJobSequence = CLng(dtrRow("RunJobSequence"))
                    If Not bHeaderOnly Then
                        ' Process lines are sorted by SortingPosition, then ID. A job with none
                        ' gets an empty array, not Nothing.
                        Dim dtsProcesses As DataSet = _dbcConnector.GetDataSet(" SELECT * FROM [MFG_JobProcess] WHERE [JobID] = @JobID ORDER BY [SortingPosition], [ID] ", "Table", New Hashtable From {{"@JobID", typJob.ID}})
                        Dim lstProcesses As New List(Of cls_MFG_BOMProcess)
                        If _dbcConnector.DatasetIsEmpty(dtsProcesses) = TrueFalseErrorType.False Then
                            For Each dtrProcess As DataRow In dtsProcesses.Tables(0).Rows
                                lstProcesses.Add(clsBOMProcess.Populate_FromRow(dtrProcess))
                            Next
                        End If
                        typJob.Processes = lstProcesses.ToArray
                    End If
                    ' Stores the loaded status, warehouses, quantities and chassis as the values
                    ' last saved.
                    If bSetPrevious Then
                        typJob._PreviousStatusID = typJob.StatusID
                        typJob._PreviousFGWarehouseID = typJob.FGWarehouseID
                        typJob._PreviousWarehouseID = typJob.WarehouseID
                        typJob._PreviousQuantity = typJob.Quantity
                        typJob._PreviousOutstanding = typJob.OutstandingQuantity
                        typJob._PreviousChassisID = typJob.ChassisID
                    End If
            End Select
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typJob
    End Function

    ''' <summary>
    ''' The job select; sCondition (" WHERE ...") is appended as is.
    ''' </summary>
    Public Shared Function GetSQL_MFG_Job(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Return " SELECT * FROM [MFG_Job] " & sCondition
    End Function

    ''' <summary>
    ''' True when a put-away (WMS_PutAway.MfgJobID) has been made for the job.
    ''' </summary>
    Public Function IsJobInPutaway(ByVal lJobID As Long) As Boolean
        ' One row is enough to answer; a query error is reported and returns False.
        Dim dtsDataset As DataSet = _dbcConnector.GetDataSet(" SELECT TOP 1 [ID] FROM [WMS_PutAway] WHERE [MfgJobID] = @MfgJobID", "Table", New Hashtable From {{"@MfgJobID", lJobID}})
        Select Case _dbcConnector.DatasetIsEmpty(dtsDataset)
            Case TrueFalseErrorType.Error
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Case TrueFalseErrorType.False
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Takes a job's commitments off as last stored (_Previous fields) and puts them on again as it
    ''' stands, in the caller's transaction.
    ''' </summary>
    Public Function ReApplyCommittments(ByVal typMFG_Job As cls_MFG_Job, ByVal bIsForecast As Boolean) As Boolean
        ' The order matters: the old commitments are removed using the _Previous fields, the
        ' fields are then set to the current values so that a later rollback removes what is
        ' committed now, and only then is stock committed. A failed rollback statement returns
        ' False and leaves the fields unchanged.
        Try
            If Not _dbcConnector.ExecTransaction(GetSQL_RollbackCommitments(typMFG_Job, bIsForecast)) Then Return False
            typMFG_Job._PreviousOutstanding = typMFG_Job.OutstandingQuantity
            typMFG_Job._PreviousFGWarehouseID = typMFG_Job.FGWarehouseID
            typMFG_Job._PreviousWarehouseID = typMFG_Job.WarehouseID
            Return CommitStock(typMFG_Job, bIsForecast)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

#Region "Operating days"

    ''' <summary>
    ''' A working day: Monday to Friday and not an unavailable date of the warehouse (or of all
    ''' warehouses).
    ''' </summary>
    Public Function fncIsOperatingDay(ByVal lWarehouseID As Long, ByVal lWorkCentreID As Long, ByVal dtDate As Date, ByVal lShiftID As Long) As Boolean
        ' Weekends are rejected without a query.
        If dtDate.DayOfWeek = DayOfWeek.Saturday OrElse dtDate.DayOfWeek = DayOfWeek.Sunday Then Return False
        ' Only active unavailable dates of the Unavailable type on this calendar day are fetched,
        ' with the time of day removed on both sides. Dates in or before 1900 are passed as NULL,
        ' which matches no row.
        Dim sdDates = clsUnavailableDates.Get_AllUnavailableDates(_typConnection, " WHERE [Active] = 1 AND [TypeID] = " & CInt(clsUnavailableDates.eUnavailableDateTypes.Unavailable) &
                                                                 " AND DATEADD(dd, 0, DATEDIFF(dd, 0, [DateDayUnavail])) = @DateDayUnavail", New Hashtable From {{"@DateDayUnavail", If(dtDate.Year > 1900, CObj(dtDate.Date), DBNull.Value)}})
        Return clsUnavailableDates.IsDayUnavailable(dtDate, lWarehouseID, lWorkCentreID, Nothing, sdDates, _typConnection)
    End Function

    ''' <summary>
    ''' dtStart moved by decDays working days (back when negative); a part day moves by that part
    ''' of iHoursPerDay hours.
    ''' </summary>
    Public Function fncAddOperatingDays(ByVal lWarehouseID As Long, ByVal lWorkCentreID As Long, ByVal dtStart As Date, ByVal decDays As Decimal, ByVal iHoursPerDay As Integer) As Date
        ' For example, from a Friday with decDays 2.5 and 8 hours a day, if Monday and Tuesday are
        ' operating days: Saturday and Sunday are skipped, Monday and Tuesday count, and 4 hours
        ' are added, giving Tuesday at the same time plus 4 hours.
        Dim dtResult As Date = dtStart
        Dim iStep As Integer = If(decDays < 0, -1, 1)
        ' Whole days are counted one operating day at a time. A decDays of 0 or less than 1 in
        ' size moves no days.
        Dim iWholeDays As Integer = CInt(Math.Truncate(Math.Abs(decDays)))
        Try
            Do While iWholeDays > 0
                dtResult = dtResult.AddDays(iStep)
                If fncIsOperatingDay(lWarehouseID, lWorkCentreID, dtResult, 0) Then iWholeDays -= 1
            Loop
            ' The fraction keeps its sign (-1.5 gives -0.5, so 4 hours back at 8 a day) and is
            ' added as hours without checking the day it lands on.
            dtResult = dtResult.AddHours(CDbl(decDays - Math.Truncate(decDays)) * iHoursPerDay)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtResult
    End Function

    ''' <summary>
    ''' The working days after dtFrom up to and including dtTo (negative when dtTo is earlier).
    ''' </summary>
    Public Function fncCountOperatingDays(ByVal lWarehouseID As Long, ByVal lWorkCentreID As Long, ByVal dtFrom As Date, ByVal dtTo As Date, ByVal lShiftID As Long) As Integer
        ' The start day is not counted and the end day is. For example, Friday to the next Monday
        ' gives 1 when Monday is an operating day, Monday back to the previous Friday gives -1,
        ' and the same date gives 0. Times of day are ignored.
        Dim iCount As Integer = 0
        Dim iStep As Integer = If(dtTo.Date < dtFrom.Date, -1, 1)
        Dim dtDay As Date = dtFrom.Date
        Do While dtDay <> dtTo.Date
            dtDay = dtDay.AddDays(iStep)
            If fncIsOperatingDay(lWarehouseID, lWorkCentreID, dtDay, lShiftID) Then iCount += iStep
        Loop
        Return iCount
    End Function

#End Region

    ''' <summary>
    ''' Saves a job being completed in its own transaction (SaveJobData with the committed stock
    ''' moved). The completion has checked the stock beforehand (MFGJobNegativeStock), so the stock
    ''' levels may go below zero here. bSaveWarehouseID, bSavePartsUsedWarehouse and bFromGovern say
    ''' where the call comes from; the saving is the same for all.
    ''' </summary>
    Public Function UpdateMFG_Job(ByVal typMfgJob As cls_MFG_Job, ByVal bSaveWarehouseID As Boolean, ByVal dtsVarAllocate As DataSet, ByVal dtvParts As DataView,
                                  ByVal dtvCompleteJob As DataView, ByVal bSavePartsUsedWarehouse As Boolean, ByVal bFromGovern As Boolean) As Boolean
        Dim bOK As Boolean = False
        Try
            ' A job counts as complete only when nothing is outstanding and the completed quantity
            ' has reached the quantity; for example, Quantity 10 with Completed 10 and Outstanding
            ' 0 is complete, while Completed 8 is not.
            Dim bIsComplete As Boolean = typMfgJob.OutstandingQuantity <= 0 AndAlso typMfgJob.CompletedQuantity >= typMfgJob.Quantity
            ' When no transaction can be opened, the method returns False without a message.
            If Not _dbcConnector.BeginTransaction() Then Return False
            ' SaveJobData gets True both for allowing negative stock and for updating committed
            ' stock.
            bOK = SaveJobData(typMfgJob, True, dtsVarAllocate, dtvParts, dtvCompleteJob, bIsComplete, True)
            If bOK Then
                bOK = _dbcConnector.CommitTransaction()
            Else
                _dbcConnector.RollbackTransaction()
            End If
        Catch ex As Exception
            bOK = False
            ' An exception rolls back the transaction opened above before it is reported.
            _dbcConnector.RollbackTransaction()
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' The jobs for the sub-assemblies of a job: one for each process line under lParentProcessID
    ''' (0 = the top of the parts list; the top node itself is left out) that is made from a BOM of its own (OtherBOMID) and not
    ''' taken whole from stock (DebitAssemblyOnly). Each sub-job makes the line's quantity for the
    ''' job's quantity, in the job's warehouses and status, at level iLevel + 1, with its BOM's
    ''' parts list. A sub-job is required, and due to finish, when its parent starts;
    ''' bUseRootOffsetDays keeps the parent's required and finish dates instead.
    ''' </summary>
    Public Function GetSubJobs(ByVal typMFG_Job As cls_MFG_Job, ByVal iLevel As Integer, ByVal typConnection As IConnectionVars, ByVal lParentProcessID As Long,
                               ByVal bUseRootOffsetDays As Boolean, ByVal typProcesses() As cls_MFG_BOMProcess) As List(Of cls_MFG_Job)
        ' Returns an empty list, never Nothing, when there are no process lines. After an error it
        ' returns the sub-jobs built so far.
        Dim lstSubJobs As New List(Of cls_MFG_Job)
        Try
            If typProcesses Is Nothing Then Return lstSubJobs
            ' Under the top (lParentProcessID 0) the lines hang from no line or from the top node
            ' itself (TopLevel), which is the job's own product and gets no sub-job.
            Dim lstTopIDs As New List(Of Long) From {0}
            ' At the top, the IDs of the top nodes are added to 0, so lines hanging from no line
            ' or from a top node both count as direct children.
            If lParentProcessID = 0 Then lstTopIDs.AddRange(From typTop In typProcesses Where typTop IsNot Nothing AndAlso typTop.TopLevel <> 0 Select typTop.ID)
            For Each typProcess As cls_MFG_BOMProcess In typProcesses
                ' Top nodes are skipped, since they stand for the job's own product.
                If typProcess Is Nothing OrElse typProcess.TopLevel <> 0 Then Continue For
                If lParentProcessID = 0 Then
                    If Not lstTopIDs.Contains(typProcess.ParentID) Then Continue For
                ElseIf typProcess.ParentID <> lParentProcessID Then
                    Continue For
                End If
                ' Lines without a BOM of their own, and lines taken whole from stock, get no
                ' sub-job.
                If typProcess.OtherBOMID <= 0 OrElse typProcess.DebitAssemblyOnly = YesNoType.Yes Then Continue For
                Dim lMaxPosition As Long = 0
                Dim typSubJob As New cls_MFG_Job
                With typSubJob
                    .ProductID = typProcess.ProductID
                    .BOMID = typProcess.OtherBOMID
                    .BOMDetails = clsBOM.GetBOMHeader(typProcess.OtherBOMID, typConnection)
                    ' The sub-job's parts list is read from its own BOM, so a later GetSubJobs for
                    ' it would find its sub-assemblies.
                    Dim dtsProcesses As DataSet = clsBOMProcess.GetBOMProcesses(typProcess.OtherBOMID, lMaxPosition, False, typConnection)
                    Dim lstProcesses As New List(Of cls_MFG_BOMProcess)
                    If _dbcConnector.DatasetIsEmpty(dtsProcesses) = TrueFalseErrorType.False Then
                        For iRow As Integer = 0 To dtsProcesses.Tables(0).Rows.Count - 1
                            lstProcesses.Add(clsBOMProcess.Populate_MFG_BOMProcess(dtsProcesses, typConnection, iRow))
                        Next
                    End If
                    .Processes = lstProcesses.ToArray
                    .OperationLines = {}
                    ' The line quantity is per unit of the parent; for example, 2 per unit for a
                    ' job of 5 gives 10.
                    .Quantity = typProcess.Quantity * typMFG_Job.Quantity
                    .OriginalQuantity = .Quantity
                    .OutstandingQuantity = .Quantity
                    .WarehouseID = typMFG_Job.WarehouseID
                    ' Both warehouse fields take the parent's WarehouseID, not its FGWarehouseID.
                    .FGWarehouseID = typMFG_Job.WarehouseID
                    .StatusID = typMFG_Job.StatusID
                    .DateEntered = Now
                    .JobDate = typMFG_Job.JobDate
                    ' By default a sub-job is required and due to finish on the parent's start
                    ' date. With bUseRootOffsetDays it keeps the parent's required and finish
                    ' dates.
                    .DateRequired = If(bUseRootOffsetDays, typMFG_Job.DateRequired, typMFG_Job.ScheduledStartDate)
                    .ScheduledStartDate = typMFG_Job.ScheduledStartDate
                    .ScheduledFinishDate = If(bUseRootOffsetDays, typMFG_Job.ScheduledFinishDate, typMFG_Job.ScheduledStartDate)
                    ' The work centre is the line's own if set, else the first work centre on the
                    ' BOM's routings, else the parent's.
                    .WorkCentreID = If(typProcess.WorkCentreID > 0, typProcess.WorkCentreID, GetJobWorkCentreID(typConnection, typProcess.OtherBOMID, typMFG_Job.WorkCentreID))
                    .SalesOrderLineID = typMFG_Job.SalesOrderLineID
                    .EnteredByID = _chlHandler.UserID
                    ' One level below the caller; CreateSubJobs passes this level to InsertMFG_Job
                    ' for the sub-job's number.
                    ._iLevel = iLevel + 1
                    ._CreateAllLevels = typMFG_Job._CreateAllLevels
                    ._UseExistingStock = typMFG_Job._UseExistingStock
                End With
                lstSubJobs.Add(typSubJob)
            Next
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstSubJobs
    End Function

    ''' <summary>
    ''' The work centre of a BOM's routing (the first routing of the BOM that names one), else
    ''' lDefaultWorkCentreID.
    ''' </summary>
    Public Shared Function GetJobWorkCentreID(ByVal typConnection As IConnectionVars, ByVal lBOMID As Long, ByVal lDefaultWorkCentreID As Long) As Long
        Try
            ' The lowest routing ID with a work centre wins. No such routing, or an error, gives
            ' lDefaultWorkCentreID.
            Dim dtsRouting As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT TOP 1 [WorkCentreID] FROM [MFG_RoutingDetail] WHERE [BOMID] = @BOMID AND [WorkCentreID] > 0 ORDER BY [ID] ", "Table", New Hashtable From {{"@BOMID", lBOMID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsRouting) = TrueFalseErrorType.False Then Return CLng(dtsRouting.Tables(0).Rows(0)("WorkCentreID"))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lDefaultWorkCentreID
    End Function

End Class
