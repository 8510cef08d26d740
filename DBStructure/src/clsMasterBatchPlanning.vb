' Plans production schedules for every batch card under one master batch and writes them as batch
' card plans. AllocateMasterBatchSchedule runs the whole sequence. It validates the inputs and
' loads cached buffers, checks statuses and record locks, locks the work centres, and deletes the
' old plans of the changeable cards. It then creates or reuses a shared plan header and loads the
' existing plans into a DataView. ScheduleAllSubBatches calls AllocateSubBatches, retrying when
' asked to finish close to the due date. AllocateSubBatches walks the cards from the deepest
' dependency level up to level 1, giving each card its own clsBatchPlanning that receives this
' object's buffers and warning lists. The buffers stay cached per master batch ID until
' RefreshBuffers clears the key.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Drawing

Imports CommonLibrary
Imports System.Text
Imports LANTAVIA.Interfaces

Public Class clsMasterBatchPlanning

#Region "MEMBERS"
    ''' <summary>
    ''' Contents, type and flags all start at 0; InitializeScheduling rejects a run while contents
    ''' is 0 or type is Undefined. InitClass may OR the consecutive flag into the flags before the
    ''' caller sets anything.
    ''' </summary>
    Private _eScheduleContents As eBatchSchedulingContents = 0                                                  'MUST be set by User
    Private _eSchedudeType As eBatchSchedulingType = 0                                                          'MUST be set by User
    Private _eScheduleFlags As eBatchSchedulingFlags = 0                                                        'MUST be set by User
    Private _typProdPlanDefaults As clsDefaultValueVar
    Private _dAltWorkCentreWeighting As Double = 50.0#                                                          'MUST SET FROM CLASS
    Private _lMasterBatchID As Long                                                                             'MUST SET FROM USER
    Private _DateSalesOrderDue As Date?                                                                         'MUST be set by User
    Private _EarliestStartDate As Date?                                                                         'MUST be set by User
    Private _typMasterBatch As cls_VALLATRO_MasterBatch
    Private _typAdvance As clsBatchPlanAdvanceDays

    ''' <summary>
    ''' Advance days of the first depth-1 finished-goods card, taken as a lead time and subtracted
    ''' from the sales order due date to give the latest allowed end. It keeps its previous value
    ''' when no such card is found.
    ''' </summary>
    Private _iFGSalesOrderLeadTime As Integer = 0
    ''' <summary>
    ''' Cards to plan, in the order FillListOfAllBatches returns them. Later steps fill in their
    ''' product flags and their bDoNotChange marks in place.
    ''' </summary>
    Private _alBatches As New List(Of clsBatchesToPlan)
    ''' <summary>
    ''' Begin and end stamps of AllocateMasterBatchSchedule, read by ElapsedTimeToPlanSchedule.
    ''' </summary>
    Private _dtBeginSchedule As Date
    Private _dtEndSchedule As Date
    Private _sdBuffer_Shift As SortedDictionary(Of Long, cls_Shift)
    ''' <summary>
    ''' Cache key: the master batch ID the card buffers were last loaded for.
    ''' LoadBatchCardDetailBuffers reloads only when it differs from MasterBatchID, and
    ''' RefreshBuffers sets it to 0 to force a reload.
    ''' </summary>
    Private _lBufferBatchCardLoadedForMasterBatchID As Long

    ''' <summary>
    ''' Lookup buffers handed to every clsBatchPlanning. Those the planner can change (shifts,
    ''' procedure finished products, completions, unavailable dates, work centres) are read back
    ''' after each card, so the next card starts from the latest state.
    ''' </summary>
    Private _sdBuffer_BatchCard As SortedDictionary(Of Long, cls_VALLATRO_BatchCard)
    Private _sdBuffer_Procedure As SortedDictionary(Of Long, cls_VALLATRO_Procedure)
    Private _sdBuffer_FMWorkCentre As SortedDictionary(Of Long, List(Of cls_VALLATRO_FMWorkCentre))                 'By Formula ID
    Private _sdBuffer_UnavailableDate As SortedDictionary(Of Date, List(Of cls_UnavailableDates))
    Private _sdBuffer_ProcFinProd As SortedDictionary(Of Long, SortedDictionary(Of Long, cls_VALLATRO_ProcedureFinProduct))
    Private _sdBuffer_WorkCentre As SortedDictionary(Of Long, cls_MFG_WorkCentre)                             'By Workcentre ID
    Private _sdBuffer_CompletionsByShift As SortedDictionary(Of Long, DataSet)

    ''' <summary>
    ''' Existing plans in the scheduling window. The per-card planners and clsPlanningCommon add
    ''' rows to it, revert it and write it out, and ControlScheduleDates changes its RowFilter and
    ''' Sort, resetting them afterwards.
    ''' </summary>
    Private _dtvCurrentSchedules As DataView
    Private _bGenerateWARNMessages As Boolean = True
    Private _bGenerateINFOMessages As Boolean = True
    ''' <summary>
    ''' Collects ERROR, WARN and INFO text for the caller. ScheduleAllSubBatches resets it to the
    ''' initialization snapshot before each retry.
    ''' </summary>
    Private _alErrorMessages As ArrayList = New ArrayList                                                       'Error Messages returned from Scheduler

    ''' <summary>
    ''' Copy of the messages produced by InitializeScheduling, so retries can start again from them
    ''' without repeating the checks.
    ''' </summary>
    Private _alInitializationMessages As ArrayList = New ArrayList

    ''' <summary>
    ''' Warning ID lists shared across all cards of one pass; each is cleared at the start of a pass
    ''' and merged back from each planner without duplicates.
    ''' </summary>
    Private _gllProcedureWarn As New List(Of Long)
    Private _gllFormulaWarn As New List(Of Long)
    Private _gllUnavailableDateWarn As New List(Of Long)
    Private _gllWarn_NoPreferredShift_WCWarn As New List(Of Long)
    Private _gllWarn_WCFixedCapacityWarn As New List(Of Long)
    Private _gltypWarn_WCFixedCapacityCannotFitShiftWarn As New List(Of clsPlanningCommon.clsWCShift)

    ''' <summary>
    ''' Defaults to True; InitializeScheduling turns it off for good when no due date is set,
    ''' because the retry loop measures against the due date.
    ''' </summary>
    Private _bMoveCloseToDueDate As Boolean = True
    Private _dtActualStartDate As Date
    ''' <summary>
    ''' Set True when a run stops before writing anything: user declined, records locked, nothing
    ''' schedulable, or locking failed.
    ''' </summary>
    Private _bCanceledWithoutChange As Boolean = False
    'Recordlocks#
    Private _lMasterBatch_RecLockType As Long
    Private _lBatchCard_RecLockType As Long
    Private _lWorkCentreBusyScheduling_RecLockType As Long
    Private _lWorkCentreEdit_RecLockType As Long

    ''' <summary>
    ''' Work centres locked by LockDownWorkCentres; LoadBufferCurrentSchedules also uses this list
    ''' to restrict the plans it loads.
    ''' </summary>
    Private _glWorkCentresID As New List(Of Long)
    ''' <summary>
    ''' Master batch IDs that CheckBatchRecordLocks skips when looking for locks held elsewhere.
    ''' </summary>
    Private _glLeaveLockedMasterBatchIDs As New List(Of Long)
    ''' <summary>
    ''' Shared header for every card planned in one run. ClearMasterBatchSchedules fills it with the
    ''' header of existing plans, and CreateBatchPlanHeader inserts a new one when it is still 0.
    ''' </summary>
    Private _lBatchPlanHeaderID As Long 'Use for All batches that are scheduled including sub-batches

    ''' <summary>
    ''' Optional progress controls; every use checks for Nothing first, so scheduling runs the same
    ''' without them.
    ''' </summary>
    Private _prgProgressBar As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar = Nothing
    Private _lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label = Nothing


    ''' <summary>
    ''' When set, InitializeScheduling requires it to be no earlier than DatePossibleStart, even
    ''' after subtracting the FG advance days. It also becomes the base for the end limit and for
    ''' the plan window.
    ''' </summary>
    Public Property DateSalesOrderDue() As Date?
        Get
            Return _DateSalesOrderDue
        End Get
        Set(value As Date?)

            _DateSalesOrderDue = value
        End Set
    End Property

    'To stop deadlock with IDE if I accidently or otherwise set this to same member name as 
    'one of the property functions below.
#End Region
    ''' <summary>
    ''' Runs InitClass and then sets the contents. Exceptions are reported through the handler and
    ''' not rethrown, so the object can exist with InitClass only partly done.
    ''' </summary>
    Public Sub New(ScheduleContentType As eBatchSchedulingContents, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Call InitClass(typConnection)
            Me.ScheduleContents = ScheduleContentType


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
    ''' <summary>
    ''' Private, so outside code must use the constructor that takes the schedule contents; it only
    ''' runs InitClass.
    ''' </summary>
    Private Sub New(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            'Do not let this MASTERBATCHPLANNING class be created without specifying ScheduleContentType...must be Batch Scheduling
            Call InitClass(typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Loads the production planning defaults, the four record lock type IDs and the advance-day
    ''' calculator. It then turns on consecutive scheduling when the configured default matches the
    ''' Yes value. The defaults object is created only once, even if InitClass runs again.
    ''' </summary>
    Private Sub InitClass(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            If _typProdPlanDefaults Is Nothing Then
                _typProdPlanDefaults = New clsDefaultValueVar(typConnection, "PRODUCTION_PLANNING")
            End If

            _lMasterBatch_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 155, ReturnTypes.NumField1, False)
            _lBatchCard_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 105, ReturnTypes.NumField1, False)
            _lWorkCentreBusyScheduling_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 177, ReturnTypes.NumField1, False)
            _lWorkCentreEdit_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 95, ReturnTypes.NumField1, False)

            _typAdvance = New clsBatchPlanAdvanceDays(typConnection)

            ' Val of the stored default is compared with the ID of Yes; any other value, including
            ' empty text that Val turns into 0, leaves the flag untouched. The OR keeps any flags
            ' already present.
            If Val(_typProdPlanDefaults.GetValue("CONSECUTIVE_SCHEDULING", EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                Me.ScheduleFlags = Me.ScheduleFlags Or eBatchSchedulingFlags.ScheduleConsecutively
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub
    Public Property DatePossibleStart() As Date?
        Get
            Return _EarliestStartDate
        End Get
        Set(value As Date?)

            _EarliestStartDate = value
        End Set
    End Property

    Public Property MasterBatchID() As Long
        Get
            Return _lMasterBatchID
        End Get
        Set(value As Long)

            _lMasterBatchID = value
        End Set
    End Property
    ''' <summary>
    ''' Passes through to the advance-day calculator, so it throws if InitClass failed before
    ''' creating it.
    ''' </summary>
    Public Property DefaultAdvanceDays() As Integer
        Get
            Return _typAdvance.DefaultAdvanceDays
        End Get
        Set(value As Integer)
            _typAdvance.DefaultAdvanceDays = value
        End Set
    End Property
    Public Property ProgressBar As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar
        Get
            Return _prgProgressBar

        End Get
        Set(value As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar)

            _prgProgressBar = value
        End Set
    End Property
    Public Property ProgressLabel As LANTAVIA_DX_Controls.LANTAVIA_DX_Label

        Get
            Return _lblProgress
        End Get
        Set(value As LANTAVIA_DX_Controls.LANTAVIA_DX_Label)

            _lblProgress = value
        End Set
    End Property
    ''' <summary>
    ''' Besides the zero check in InitializeScheduling, the only other use is to pass the type on to
    ''' each per-card planner.
    ''' </summary>
    Public Property ScheduleContents() As eBatchSchedulingContents
        Get
            Return Me._eScheduleContents
        End Get
        Set(value As eBatchSchedulingContents)
            Me._eScheduleContents = value
        End Set
    End Property
    Public Property ScheduleType() As eBatchSchedulingType
        Get
            Return Me._eSchedudeType
        End Get
        Set(value As eBatchSchedulingType)
            Me._eSchedudeType = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning here replaces the whole flag set, including a consecutive flag that InitClass may
    ''' have added, so callers should OR into the current value to keep it.
    ''' </summary>
    Public Property ScheduleFlags() As eBatchSchedulingFlags
        Get
            Return Me._eScheduleFlags
        End Get
        Set(value As eBatchSchedulingFlags)
            Me._eScheduleFlags = value
        End Set
    End Property
    ''' <summary>
    ''' Copied into each clsBatchPlanning so that the per-card messages follow the same setting.
    ''' </summary>
    Public Property GenerateWARNMessages() As Boolean
        Get
            Return _bGenerateWARNMessages
        End Get
        Set(value As Boolean)

            _bGenerateWARNMessages = value
        End Set
    End Property
    Public Property GenerateINFOMessages() As Boolean
        Get
            Return _bGenerateINFOMessages
        End Get
        Set(value As Boolean)

            _bGenerateINFOMessages = value
        End Set
    End Property
    ''' <summary>
    ''' Only the class itself can swap the list; callers read and may clear it. The validation
    ''' failures found before InitializeScheduling clears it are added onto whatever the list
    ''' already holds.
    ''' </summary>
    Public Property ErrorsEncountered() As ArrayList
        Get
            Return _alErrorMessages
        End Get
        Private Set(value As ArrayList)
            _alErrorMessages = value
        End Set
    End Property
    ''' <summary>
    ''' Set only after a successful ScheduleAllSubBatches: the first planned block start of the
    ''' final pass.
    ''' </summary>
    Public ReadOnly Property ActualStartDate() As Date
        Get
            Return _dtActualStartDate

        End Get
    End Property
    Public ReadOnly Property CanceledNoChange() As Boolean
        Get
            Return _bCanceledWithoutChange
        End Get
    End Property
    ''' <summary>
    ''' A VB default property must take a parameter, so obj(connection) reads or sets this flag. The
    ''' connection is used only to report an exception.
    ''' </summary>
    Default Public Property ScheduleCloseToDueDate(typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Get
            Return _bMoveCloseToDueDate
        End Get
        Set(value As Boolean)
            Try
                _bMoveCloseToDueDate = value
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' End minus begin stamp. _dtEndSchedule is set only at the end of a successful allocation, so
    ''' before that the value is measured against whatever the field held before.
    ''' </summary>
    Public ReadOnly Property ElapsedTimeToPlanSchedule(typConnection As LANTAVIA.Interfaces.IConnectionVars) As TimeSpan
        Get
            Try
                Return _dtEndSchedule.Subtract(_dtBeginSchedule)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return New TimeSpan()
            End Try
        End Get

    End Property
    ''' <summary>
    ''' The caller may replace the list; CheckBatchRecordLocks skips the lock check for every master
    ''' batch ID in it.
    ''' </summary>
    Public Property LeaveLocksForMasterBatch() As List(Of Long)
        Get
            Return _glLeaveLockedMasterBatchIDs
        End Get
        Set(value As List(Of Long))
            _glLeaveLockedMasterBatchIDs = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True when no work centre in the formula work-centre buffer is locked. It makes two
    ''' passes over the distinct work centre IDs, first for the scheduling-in-progress lock and then
    ''' for the edit lock. The buffer must already be loaded by LoadBatchCardDetailBuffers. On an
    ''' exception the result reflects only the locks found so far.
    ''' </summary>
    Private Function CheckWorkCentreRecordLocks(bShowMessageIfLocked As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'Continue if all are NOT Locked!
        Dim bLocked As Boolean = False
        Try
            Dim sLockUser As String = String.Empty
            Dim sLockMachine As String = String.Empty
            Dim sbErrMsg As New System.Text.StringBuilder("")

            ' The same work centre can be listed under several formulas; glChecked makes each one
            ' be checked once per pass.
            Dim glChecked As New List(Of Long)

            For Each glFMWorkCentres In _sdBuffer_FMWorkCentre.Values
                For Each FMWorkCentre In glFMWorkCentres
                    If glChecked.Contains(FMWorkCentre.WorkCentreID) = False Then
                        glChecked.Add(FMWorkCentre.WorkCentreID)
                        ' Any result other than enumFalse, including an error, counts as locked.
                        If clsRecordLock.CheckLock(_lWorkCentreBusyScheduling_RecLockType, FMWorkCentre.WorkCentreID, False, typConnection, sLockUser, sLockMachine, 0) <> TrueFalseErrorType.enumFalse Then
                            sbErrMsg.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_13", New String() {sLockMachine, sLockUser}) & vbNewLine)
                            bLocked = True
                        End If
                    End If
                Next
            Next


            ' Cleared so the second pass checks every work centre again, this time for the edit
            ' lock.
            glChecked.Clear()
            For Each glFMWorkCentres In _sdBuffer_FMWorkCentre.Values
                For Each FMWorkCentre In glFMWorkCentres
                    If glChecked.Contains(FMWorkCentre.WorkCentreID) = False Then
                        glChecked.Add(FMWorkCentre.WorkCentreID)
                        If clsRecordLock.CheckLock(_lWorkCentreEdit_RecLockType, FMWorkCentre.WorkCentreID, False, typConnection, sLockUser, sLockMachine, 0) <> TrueFalseErrorType.enumFalse Then
                            sbErrMsg.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_14", New String() {sLockMachine, sLockUser}) & vbNewLine)
                            bLocked = True
                        End If
                    End If
                Next
            Next

            ' The message is optional, but the return value reports the locks either way.
            If bLocked And bShowMessageIfLocked Then
                typConnection.chlHandler.Msg_Handler(sbErrMsg.ToString, MsgBoxStyle.Exclamation, System.Windows.Forms.DialogResult.None)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Inverted: True means nothing was locked and scheduling may go on.
        Return bLocked = False
    End Function

    ''' <summary>
    ''' Locks each distinct work centre in the formula buffer with the scheduling-in-progress lock
    ''' type and records the IDs in _glWorkCentresID. It returns True once at least one lock call
    ''' has been made. With an empty buffer it returns False, and AllocateMasterBatchSchedule then
    ''' cancels without changes. The result of LockRecord itself is not checked.
    ''' </summary>
    Private Function LockDownWorkCentres(typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bLockedDown As Boolean = False
        Try
            _glWorkCentresID.Clear()
            For Each glFMWorkCentres In _sdBuffer_FMWorkCentre.Values
                For Each FMWorkCentre In glFMWorkCentres
                    If Not _glWorkCentresID.Contains(FMWorkCentre.WorkCentreID) Then
                        ' The work centre Code comes from _WorkCentre, which
                        ' FillFormulaWorkCentres loads for every entry it adds.
                        clsRecordLock.LockRecord(_lWorkCentreBusyScheduling_RecLockType, FMWorkCentre.WorkCentreID, typConnection, FMWorkCentre._WorkCentre.Code)
                        _glWorkCentresID.Add(FMWorkCentre.WorkCentreID)
                        bLockedDown = True
                    End If
                Next
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bLockedDown

    End Function
    ''' <summary>
    ''' Walks the formula buffer again rather than _glWorkCentresID, so a work centre listed under
    ''' several formulas is unlocked once per listing. The return value is the result of the last
    ''' unlock call only.
    ''' </summary>
    Private Function UnLockWorkCentres(typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bUnlocked As Boolean = False

        Try

            For Each glFMWorkCentres In _sdBuffer_FMWorkCentre.Values
                For Each FMWorkCentre In glFMWorkCentres
                    bUnlocked = clsRecordLock.UnLockRecord(_lWorkCentreBusyScheduling_RecLockType, FMWorkCentre.WorkCentreID, typConnection)
                Next
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bUnlocked

    End Function

    ''' <summary>
    ''' Returns True when no batch card and no related master batch is locked. It checks each card's
    ''' lock and collects the distinct master batch IDs of the cards, except the one being planned.
    ''' Those are then checked unless listed in LeaveLocksForMasterBatch. Every card in _alBatches
    ''' must have an entry in _sdBuffer_BatchCard, or the lookup throws and the handler takes over.
    ''' </summary>
    Private Function CheckBatchRecordLocks(typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'Continue if all are NOT Locked!
        Dim bLocked As Boolean = False

        Try
            Dim sLockUser As String = String.Empty
            Dim sLockMachine As String = String.Empty
            Dim sbErrMsg As New System.Text.StringBuilder("")
            Dim alLockMasterBatch As New ArrayList
            For idx = 0 To _alBatches.Count - 1
                'Batches assigned to Workcentres
                If clsRecordLock.CheckLock(_lBatchCard_RecLockType, _alBatches(idx).lBatchCardID, False, typConnection, sLockMachine, sLockUser, 0) <> TrueFalseErrorType.enumFalse Then
                    sbErrMsg.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_2", New String() {sLockUser, sLockMachine}) & vbNewLine)
                    bLocked = True
                End If

                ' Sub-batches can belong to other master batches; each of those is collected once,
                ' and the master batch being planned is left out of the check.
                If Not alLockMasterBatch.Contains(_sdBuffer_BatchCard(_alBatches(idx).lBatchCardID).MasterBatchID) Then
                    If _lMasterBatchID <> _sdBuffer_BatchCard(_alBatches(idx).lBatchCardID).MasterBatchID Then
                        alLockMasterBatch.Add(_sdBuffer_BatchCard(_alBatches(idx).lBatchCardID).MasterBatchID)
                    End If
                End If

            Next

            For idx = 0 To alLockMasterBatch.Count - 1
                ' IDs the caller asked to leave locked are not treated as blocking.
                If Not _glLeaveLockedMasterBatchIDs.Contains(CLng(alLockMasterBatch(idx))) Then
                    If clsRecordLock.CheckLock(_lMasterBatch_RecLockType, CLng(alLockMasterBatch(idx)), False, typConnection, sLockMachine, sLockUser, 0) <> TrueFalseErrorType.enumFalse Then
                        sbErrMsg.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_1", New String() {sLockUser, sLockMachine}) & vbNewLine)
                        bLocked = True
                    End If
                End If
            Next


            ' Unlike the work-centre check, the message here is always shown when something is
            ' locked.
            If bLocked = True Then
                typConnection.chlHandler.Msg_Handler(sbErrMsg.ToString, MsgBoxStyle.Exclamation, System.Windows.Forms.DialogResult.None)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bLocked = False
    End Function


    ''' <summary>
    ''' Sets bDoNotChange on every card from clsPlanningCommon.CanBatchCardBeScheduled. A card that
    ''' fails that test but is flagged ready to process stays changeable. It returns False only when
    ''' every card is marked do-not-change. An empty list also gives False, since 0 equals the
    ''' count.
    ''' </summary>
    Private Function CheckStatusOfBatchCards(DoNotShowMessage As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean 'Return TRUE if OK to perform action.
        'btw if none are In process return false and give a message. 
        Dim bOKToProceed As Boolean = True
        Dim bReadytToProcess As Boolean
        Try
            Dim lNoProcessCount As Long = 0
            For idx = 0 To _alBatches.Count - 1

                If Not clsPlanningCommon.CanBatchCardBeScheduled(_alBatches(idx), typConnection, bReadytToProcess) Then
                    If bReadytToProcess Then
                        'All Raw Materials in-material not issed set
                        _alBatches(idx).bDoNotChange = False
                    Else
                        _alBatches(idx).bDoNotChange = True
                        lNoProcessCount += 1
                    End If
                Else
                    _alBatches(idx).bDoNotChange = False
                End If
            Next

            If DoNotShowMessage Then
                If lNoProcessCount = _alBatches.Count Then
                    bOKToProceed = False
                Else
                    bOKToProceed = True

                End If
            Else
                If lNoProcessCount = _alBatches.Count Then
                    ' The question is shown, but its answer is not used; the result is False
                    ' either way.
                    typConnection.chlHandler.MLMsg_Handler("clsMasterBatchPlanning_6", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, {_typMasterBatch.BatchNumber})
                    bOKToProceed = False
                Else
                    bOKToProceed = True

                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return bOKToProceed
    End Function
    ''' <summary>
    ''' Validates the required settings and then clears the messages and warning lists. It checks
    ''' the due date against the start date, with and without the FG advance days. It then loads the
    ''' buffers, marks the card statuses and checks card and work-centre locks, each failure
    ''' stopping the run. Example: start day 5, due day 10, 3 advance days gives day 7, which
    ''' passes; 6 advance days gives day 4, which fails. Returns True only when there are cards to
    ''' schedule.
    ''' </summary>
    Private Function InitializeScheduling(typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean


        InitializeScheduling = False
        Try

            ' These four checks run before ErrorsEncountered is cleared, so their messages are
            ' appended to the list as it stands.
            If Me.ScheduleContents = 0 Then Me.ErrorsEncountered.Add("ERROR: Schedule Contents undefined" & vbNewLine) : Exit Function
            If Me.ScheduleType = eBatchSchedulingType.Undefined Then Me.ErrorsEncountered.Add("ERROR: Schedule Type undefined" & vbNewLine) : Exit Function


            If Me.MasterBatchID = 0 Then Me.ErrorsEncountered.Add("ERROR: Master Batch ID is zero" & vbNewLine) : Exit Function

            If Not Me.DatePossibleStart.HasValue Then Me.ErrorsEncountered.Add("ERROR: DatePossibleStart not set" & vbNewLine) : Exit Function

            ' State from any earlier run is reset here, after the basic settings are known to be
            ' present.
            Me._bCanceledWithoutChange = False
            Me.ErrorsEncountered.Clear()
            Me._alInitializationMessages.Clear()

            _gllFormulaWarn.Clear()
            _gllProcedureWarn.Clear()
            _gllUnavailableDateWarn.Clear()
            _gllWarn_NoPreferredShift_WCWarn.Clear()
            _gllWarn_WCFixedCapacityWarn.Clear()
            _gltypWarn_WCFixedCapacityCannotFitShiftWarn.Clear()

            If Me.DateSalesOrderDue.HasValue Then
                If Date.Compare(Me.DateSalesOrderDue.Value, Me.DatePossibleStart.Value) < 0 Then
                    Me.ErrorsEncountered.Add(String.Format("ERROR: Due date {0} is before start date {1}", Me.DateSalesOrderDue.Value, Me.DatePossibleStart.Value) & vbNewLine)
                    InitializeScheduling = False
                    Exit Function
                End If
            End If

            If Me.DateSalesOrderDue.HasValue Then
                ' The due date moved back by the advance days must still be on or after the
                ' earliest start.
                If Date.Compare(Me.DateSalesOrderDue.Value.AddDays(value:=-Me._typAdvance.GetAdvanceDays("FG", typConnection)), Me.DatePossibleStart.Value) < 0 Then
                    Me.ErrorsEncountered.Add(String.Format("ERROR: Due date {0} minus {1} advance days required, is before start date {2}", Me.DateSalesOrderDue.Value, _typAdvance.GetAdvanceDays("FG", typConnection), Me.DatePossibleStart.Value) & vbNewLine)
                    InitializeScheduling = False
                    Exit Function
                End If
            End If

            If Me.GenerateINFOMessages And Me.DateSalesOrderDue.HasValue Then Me.ErrorsEncountered.Add(String.Format("INFO: Sales Order Due on {0}", Me.DateSalesOrderDue.Value) & vbNewLine)
            ' Closeness to the due date is measured against the due date, so without one the
            ' option is switched off on this object and stays off for later runs.
            If Not Me.DateSalesOrderDue.HasValue And Me.ScheduleCloseToDueDate(typConnection) Then
                If Me.GenerateWARNMessages Then Me.ErrorsEncountered.Add(String.Format("WARN: Cannot move close to Sales Order Due date. No date set.") & vbNewLine)
                Me.ScheduleCloseToDueDate(typConnection) = False
            End If

            ' Returns False only if the card list could not be built at all; an empty list passes
            ' here.
            If Not LoadBatchCardDetailBuffers(typConnection) Then
                _bCanceledWithoutChange = True
                InitializeScheduling = False
                Exit Function
            End If
            ' Statuses are checked before the locks so that bDoNotChange is already set when the
            ' plan deletion builds its card list.
            If Not CheckStatusOfBatchCards(False, typConnection) Then
                _bCanceledWithoutChange = True
                Return False
            End If

            If Not CheckBatchRecordLocks(typConnection) Then
                _bCanceledWithoutChange = True
                Return False
            End If

            If Not CheckWorkCentreRecordLocks(True, typConnection) Then
                _bCanceledWithoutChange = True
                Return False
            End If
            If _alBatches.Count = 0 Then
                Me.ErrorsEncountered.Add("ERROR: No Batches found to Schedule" & vbNewLine)
                InitializeScheduling = False
            Else
                InitializeScheduling = True
            End If

            ' Normally already filled by LoadBatchCardDetailBuffers; loaded here only if it is
            ' still missing.
            If InitializeScheduling AndAlso _sdBuffer_Shift Is Nothing Then
                _sdBuffer_Shift = clsShift.GetAllShifts(typConnection)
            End If

            ' Snapshot used by ScheduleAllSubBatches to restore the messages between retries.
            _alInitializationMessages.AddRange(Me.ErrorsEncountered)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return InitializeScheduling
    End Function
    ''' <summary>
    ''' Inserts or updates the plan header that all scheduled sub-batches share.
    ''' ExistVALLATRO_BatchPlanHeader can set lBatchPlanHeaderID through ByRef, so a matching header is
    ''' updated rather than duplicated.
    ''' </summary>
    Private Function CreateBatchPlanHeader(ByRef lBatchPlanHeaderID As Long, typConnection As IConnectionVars) As Boolean
        ' Stays False if an exception occurs before the insert or update result is assigned.
        CreateBatchPlanHeader = False
        Try
            Dim typHeader As New cls_VALLATRO_BatchPlanHeader
            ' A nonzero ID reloads the stored header, keeping its original run date and user; a
            ' new header is stamped now with the current user.
            If lBatchPlanHeaderID <> 0 Then
                typHeader = clsBatchPlanHeader.GetVALLATRO_BatchPlanHeader(lBatchPlanHeaderID, typConnection)
            Else

                typHeader.DateScheduleRun = Now
                typHeader.ScheduledByUserID = typConnection.chlHandler.UserID

            End If

            ' A master batch with no top-most parent is its own top.
            If _typMasterBatch.TopMostMasterBatchID > 0 Then
                typHeader.TopMostMasterBatchID = _typMasterBatch.TopMostMasterBatchID
            Else
                typHeader.TopMostMasterBatchID = Me.MasterBatchID
            End If

            typHeader.MasterBatchID = Me.MasterBatchID
            typHeader.BatchCardID = 0
            If Me.DateSalesOrderDue.HasValue Then
                typHeader.UsingDueDate = Me.DateSalesOrderDue.Value.Date
            End If

            typHeader.UsingStartDate = Me.DatePossibleStart.Value.Date
            ' Exactly one of the two modes is stored: have-ready-by when moving close to the due
            ' date, start-as-soon-as-possible otherwise.
            If ScheduleCloseToDueDate(typConnection) Then
                typHeader.UsingStartASAP = 0
                typHeader.UsingHaveReadyBy = 1
            Else
                typHeader.UsingStartASAP = 1
                typHeader.UsingHaveReadyBy = 0
            End If


            ' May set lBatchPlanHeaderID through ByRef when a matching header already exists,
            ' which turns the insert below into an update.
            clsBatchPlanHeader.ExistVALLATRO_BatchPlanHeader(typHeader, typConnection, lBatchPlanHeaderID)
            If lBatchPlanHeaderID = 0 Then
                CreateBatchPlanHeader = clsBatchPlanHeader.InsertVALLATRO_BatchPlanHeader(typHeader, typConnection)
                ' Identity must be read right after the insert on the same connector, or it could
                ' return another row's ID.
                lBatchPlanHeaderID = typConnection.dbcConnector.Identity()

            Else
                ' An existing header keeps its ID and gets the updating user and time.
                typHeader.ID = lBatchPlanHeaderID
                typHeader.UpdatedByUserID = typConnection.chlHandler.UserID
                typHeader.DateScheduleUpdated = Now
                CreateBatchPlanHeader = clsBatchPlanHeader.UpdateVALLATRO_BatchPlanHeader(typHeader, typConnection)


            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function
    ''' <summary>
    ''' Entry point for a full run. The steps are, in order: initialize; lock the work centres;
    ''' delete the old plans of changeable cards (with a prompt); create or update the header;
    ''' reload the current plans; and schedule all sub-batches. On success the links are updated and
    ''' a timing message is added. The Finally block releases the work-centre locks whenever the
    ''' lock step ran, on success, on failure or on an exception.
    ''' </summary>
    Public Function AllocateMasterBatchSchedule(typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bLockedDown As Boolean
        AllocateMasterBatchSchedule = False
        Try
            ' Start stamp for the elapsed-time message.
            Me._dtBeginSchedule = Now

            AllocateMasterBatchSchedule = InitializeScheduling(typConnection)
            If Not AllocateMasterBatchSchedule Then Exit Function
            ' When nothing could be locked the run is canceled and its messages are discarded.
            bLockedDown = LockDownWorkCentres(typConnection)
            If Not bLockedDown Then
                _bCanceledWithoutChange = True
                ErrorsEncountered.Clear()
                Exit Function
            End If

            ' Also passes back the header ID of any existing plans for these cards, so
            ' CreateBatchPlanHeader updates that header instead of adding another.
            AllocateMasterBatchSchedule = ClearMasterBatchSchedules(True, typConnection, _lBatchPlanHeaderID)

            If Not AllocateMasterBatchSchedule Then
                _bCanceledWithoutChange = True
                ErrorsEncountered.Clear()
                Exit Function

            End If
            AllocateMasterBatchSchedule = CreateBatchPlanHeader(_lBatchPlanHeaderID, typConnection)
            If Not AllocateMasterBatchSchedule Then Exit Function

            ' Forced reload, so the view no longer holds the plans just deleted. It must come
            ' after LockDownWorkCentres, because _glWorkCentresID limits which work centres are
            ' loaded.
            LoadBufferCurrentSchedules(typConnection, True)

            AllocateMasterBatchSchedule = ScheduleAllSubBatches(typConnection)

            If Not AllocateMasterBatchSchedule Then
                ' On failure, the plans of the changeable cards are deleted without a prompt and
                ' the buffer key is reset, so the next run reloads.
                ClearSchedules(False, typConnection)
                Exit Function
            End If
            If AllocateMasterBatchSchedule Then FixLinksToBatchAndMasterBatches(typConnection)
            Me._dtEndSchedule = Now()
            ' Elapsed seconds to two decimals, e.g. 2.5 seconds is shown as 2.50.
            Me._alErrorMessages.Add(String.Format("Master batch scheduled OK in {0:n2} seconds", Me.ElapsedTimeToPlanSchedule(typConnection).TotalSeconds))
            AllocateMasterBatchSchedule = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If bLockedDown Then
                UnLockWorkCentres(typConnection)
            End If

        End Try

    End Function
    ''' <summary>
    ''' Copies the new schedule onto related records in a fixed order. The steps are: batch cards,
    ''' their work centres, the master batch, the top-level master batch, and finally the estimated
    ''' due dates. Errors are reported but do not undo the plans already written.
    ''' </summary>
    Private Sub FixLinksToBatchAndMasterBatches(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            clsBatchCardPlan.UpdateBatchCardsWithSchedule(typConnection, 0, False)
            clsBatchCardPlan.UpdateBatchCardWorkCentres(typConnection, 0, False)
            clsBatchCardPlan.UpdateMasterBatchWithSchedule(typConnection, 0, False)
            clsBatchCardPlan.UpdateTopLevelMasterBatchWithSchedule(typConnection, 0, False)
            clsBatchCardPlan.UpdateBatchCardWithEstimatedDueDate(typConnection, 0, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Reloads the master batch, card list, card statuses and all detail buffers only when they
    ''' were loaded for another master batch ID. Unavailable dates are read from DatePossibleStart
    ''' at load time, so a later change of start date needs RefreshBuffers to take effect. Returns
    ''' True whenever a card list exists, even an empty one.
    ''' </summary>
    Private Function LoadBatchCardDetailBuffers(typConnection As IConnectionVars) As Boolean
        Try

            If _lBufferBatchCardLoadedForMasterBatchID <> Me.MasterBatchID Then
                Dim sListOfBatchCardIDs As String = String.Empty
                _typMasterBatch = clsMasterBatch.GetVALLATRO_MasterBatch(Me.MasterBatchID, typConnection, False)

                ' Also returns the comma-separated card IDs through ByRef, which the buffer
                ' queries below use in their IN clauses.
                _alBatches = FillListOfAllBatches(_typMasterBatch.ID, typConnection, False, sListOfBatchCardIDs)

                ' Run quietly here, before the buffers are filled, so bDoNotChange is set even
                ' when the buffers are reused later.
                CheckStatusOfBatchCards(True, typConnection)
                ' Besides returning the card buffer, this fills the product flags, batch numbers
                ' and status of each item in _alBatches.
                _sdBuffer_BatchCard = FillBatchCardBuffer(_alBatches, sListOfBatchCardIDs, typConnection)
                _sdBuffer_Procedure = FillProcedureBuffer(sListOfBatchCardIDs, typConnection)
                _sdBuffer_FMWorkCentre = FillFormulaWorkCentres(sListOfBatchCardIDs, typConnection)
                _sdBuffer_UnavailableDate = FillUnavailableDateBuffer(Me.DatePossibleStart, typConnection) 'May need to move this to another place to re-load in case of multiple schedules!!!
                _sdBuffer_Shift = clsShift.GetAllShifts(typConnection)
                ' The key is set from the loaded master batch, so the next call with the same ID
                ' skips all of the loading.
                _lBufferBatchCardLoadedForMasterBatchID = _typMasterBatch.ID

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Not _alBatches Is Nothing
    End Function


    ''' <summary>
    ''' Returns the formula work centres of all listed cards, grouped by FormulaID, with each work
    ''' centre object loaded. One query joins each card to its formula's work centres. An empty ID
    ''' list returns an empty dictionary without a query.
    ''' </summary>
    Private Function FillFormulaWorkCentres(sListOfBatchCardIDs As String, typConnection As IConnectionVars) As SortedDictionary(Of Long, List(Of cls_VALLATRO_FMWorkCentre))
        FillFormulaWorkCentres = New SortedDictionary(Of Long, List(Of cls_VALLATRO_FMWorkCentre))
        Try

            Dim sSQLQuery As String = ""
            If sListOfBatchCardIDs = "" Then Exit Function
            sSQLQuery = "SELECT [VALLATRO_FMWorkCentre].* "
            sSQLQuery &= " FROM [VALLATRO_BatchCard] "
            sSQLQuery &= " LEFT JOIN [VALLATRO_FMWorkCentre] ON [VALLATRO_FMWorkCentre].FormulaID = [VALLATRO_BatchCard].FormulaID "
            sSQLQuery &= " WHERE [VALLATRO_BatchCard].ID IN (" & sListOfBatchCardIDs & ")"

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)
            Dim isDataSetEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsData)
            Select Case isDataSetEmpty
                Case TrueFalseErrorType.enumError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.enumTrue
                    'No Data Yet!
                Case TrueFalseErrorType.enumFalse
                    For idx As Long = 0 To dsData.Tables(0).Rows.Count - 1
                        Dim typFMWCItem As New cls_VALLATRO_FMWorkCentre
                        typFMWCItem = clsFMWorkCentre.Populate_VALLATRO_FMWorkCentre(dsData, typConnection, idx)


                        ' Cards sharing a formula return the same work-centre rows again; only the
                        ' first row for each work centre under a formula is kept, and only new
                        ' entries cost a work-centre lookup.
                        If FillFormulaWorkCentres.ContainsKey(typFMWCItem.FormulaID) Then
                            Dim gllWorkCentres As List(Of cls_VALLATRO_FMWorkCentre)
                            Dim bFound As Boolean = False
                            gllWorkCentres = FillFormulaWorkCentres.Item(typFMWCItem.FormulaID)
                            For Each typChkFMWC As cls_VALLATRO_FMWorkCentre In gllWorkCentres
                                If typFMWCItem.WorkCentreID = typChkFMWC.WorkCentreID Then
                                    bFound = True
                                End If
                            Next
                            If bFound = False Then
                                typFMWCItem._WorkCentre = clsWorkCentre.GetMFG_WorkCentre(typFMWCItem.WorkCentreID, typConnection)
                                gllWorkCentres.Add(typFMWCItem)
                            End If
                        Else
                            Dim gllWorkCentres As New List(Of cls_VALLATRO_FMWorkCentre)

                            typFMWCItem._WorkCentre = clsWorkCentre.GetMFG_WorkCentre(typFMWCItem.WorkCentreID, typConnection)
                            gllWorkCentres.Add(typFMWCItem)
                            FillFormulaWorkCentres.Add(typFMWCItem.FormulaID, gllWorkCentres)

                        End If

                    Next

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the procedures of the listed cards keyed by procedure ID. Cards sharing a procedure
    ''' give repeated rows, so the ID is read from the raw row first and the row is populated only
    ''' once.
    ''' </summary>
    Private Function FillProcedureBuffer(sListOfBatchCardIDs As String, typConnection As IConnectionVars) As SortedDictionary(Of Long, cls_VALLATRO_Procedure)
        FillProcedureBuffer = New SortedDictionary(Of Long, cls_VALLATRO_Procedure)
        Try

            Dim sSQLQuery As String = ""
            If sListOfBatchCardIDs = "" Then Exit Function
            sSQLQuery = "SELECT [VALLATRO_Procedure].* "
            sSQLQuery &= " FROM [VALLATRO_BatchCard] "
            sSQLQuery &= " LEFT JOIN [VALLATRO_Procedure] ON [VALLATRO_Procedure].ID = [VALLATRO_BatchCard].ProcedureID "
            sSQLQuery &= " WHERE [VALLATRO_BatchCard].ID IN (" & sListOfBatchCardIDs & ")"

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)
            Dim isDataSetEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsData)
            Select Case isDataSetEmpty
                Case TrueFalseErrorType.enumError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.enumTrue
                    'No Data Yet!
                Case TrueFalseErrorType.enumFalse
                    For idx As Long = 0 To dsData.Tables(0).Rows.Count - 1
                        Dim typProcedure As New cls_VALLATRO_Procedure
                        If Not FillProcedureBuffer.ContainsKey(CLng(dsData.Tables(0).Rows(CInt(idx))("ID"))) Then
                            typProcedure = clsProcedure.Populate_VALLATRO_Procedure(dsData, typConnection, idx)
                            FillProcedureBuffer.Add(typProcedure.ID, typProcedure)
                        End If
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Public so other callers can load unavailable dates. With a date it keeps active rows of
    ''' TypeID 1 whose day, with the time part stripped, is on or after that date. Without one it
    ''' takes every TypeID 1 row, active or not. On an exception the empty dictionary created first
    ''' is returned.
    ''' </summary>
    Public Function FillUnavailableDateBuffer(dtFromDate As Date?, typConnection As IConnectionVars) As SortedDictionary(Of Date, List(Of cls_UnavailableDates))
        FillUnavailableDateBuffer = New SortedDictionary(Of Date, List(Of cls_UnavailableDates))

        Try
            Dim sWhereClause As String = ""
            If dtFromDate.HasValue Then
                sWhereClause = " WHERE [Active] = 1 AND TypeID = 1 AND DATEADD(dd,0,DATEDIFF(DD,0,DateDayUnavail)) >= " & typConnection.dbcConnector.Date2SQL(dtFromDate.Value.Date)
            Else
                sWhereClause = " WHERE TypeId = 1"
            End If

            FillUnavailableDateBuffer = clsUnavailableDates.Get_AllUnavailableDates(typConnection, sWhereClause)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Builds the list of cards to plan for a master batch. It first tries a stored procedure that
    ''' returns one row holding two parallel comma lists, card IDs and depths. If the empty-check
    ''' gives any other result it falls back to recursing from each card of the master batch. The ID
    ''' list is returned through sBC_ID_List only on the stored-procedure path. A master batch ID of
    ''' 0 gives an empty list.
    ''' </summary>
    Public Shared Function FillListOfAllBatches(lMasterBatchID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bGetIDsOnly As Boolean = False, Optional ByRef sBC_ID_List As String = "") As List(Of clsBatchesToPlan)
        Dim gllBatches As New List(Of clsBatchesToPlan)
        Try
            If lMasterBatchID <> 0 Then

                Dim sWhereClause As String
                Dim sSQLQuery As String = "EXEC VALLATRO_MasterBatchGetSubBatches " & lMasterBatchID.ToString
                Dim dsBatches As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)
                Dim idx As Integer
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsBatches)
                    Case TrueFalseErrorType.enumError
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.enumTrue
                        'No Data
                    Case TrueFalseErrorType.enumFalse

                        ' Items are paired by position: IDs 12,15,20 with depths 1,2,2 become
                        ' (12,1), (15,2) and (20,2).
                        Dim sBCIDS As String = CStr(dsBatches.Tables(0).DefaultView(0).Item(0))
                        Dim sDEPTHS As String = CStr(dsBatches.Tables(0).DefaultView(0).Item(1))
                        Dim alBCIDS As String() = sBCIDS.Split(",")
                        Dim alDepths As String() = sDEPTHS.Split(",")

                        ' Splitting empty text gives one empty element, which means the procedure
                        ' found no cards.
                        If alBCIDS.Length = 1 And alBCIDS(0).Length = 0 Then Return gllBatches

                        ' Built in reverse order of the returned lists, so the example gives 20,
                        ' 15 and then 12.
                        For idx = alBCIDS.Count - 1 To 0 Step -1
                            Dim typBCPlan As New clsBatchesToPlan
                            typBCPlan.lBatchCardID = Long.Parse(alBCIDS(idx))
                            typBCPlan.iDepth = Integer.Parse(alDepths(idx))
                            typBCPlan.sProductGroupCode = ""
                            typBCPlan.sBatchNumber = ""
                            gllBatches.Add(typBCPlan)
                        Next
                        sBC_ID_List = sBCIDS

                    ' The recursive path starts every card of the master batch at depth 1 and
                    ' never sets sBC_ID_List, so FillBatchCardBuffer then loads cards one at a
                    ' time.
                    Case Else
                        sWhereClause = " WHERE [MasterBatchID] = " & lMasterBatchID.ToString
                        sSQLQuery = clsBatchCard.GetSQL_VALLATRO_BatchCard(typConnection, sWhereClause)
                        dsBatches = typConnection.dbcConnector.GetDataSet(sSQLQuery)

                        For idx = 0 To dsBatches.Tables(0).Rows.Count - 1
                            Dim lBatchCardID As Long = CLng(dsBatches.Tables(0).DefaultView(idx).Item("ID"))
                            Dim iDepth As Integer = 1

                            RecurseChildBatchCards(lBatchCardID, bGetIDsOnly, iDepth, gllBatches, typConnection)
                        Next
                End Select

            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return gllBatches
    End Function

    'OK depth of 3 is like this.

    'First Batch is Drying Blend with Hexane - so it is first needs to be made

    'Second Batch is Serine-Hexane-Dried Blend IN which I would place depth of 2 IN the BatchPlan record. So this is third in priority to be made.


    Private Shared Function FillBatchCardBuffer(alBatchDetails As List(Of clsBatchesToPlan), sListOfBatchCardIDs As String, typConnection As IConnectionVars) As SortedDictionary(Of Long, cls_VALLATRO_BatchCard)
        ' Returns the batch card buffer and enriches the plan items. With an ID list, a first
        ' query loads each card with its formula code and top-most master batch fields. A second
        ' query, run only when the first returned rows, copies product group flags, batch number,
        ' product code, status and completed quantity onto the matching plan items. Without a
        ' list, each card is loaded individually and only its batch number is copied.
        Dim bFillDetail As Boolean
        FillBatchCardBuffer = New SortedDictionary(Of Long, cls_VALLATRO_BatchCard)
        Try
            If sListOfBatchCardIDs <> "" Then


                Dim sSQLQuery As String = ""
                sSQLQuery = "SELECT "
                sSQLQuery &= " BC.* "
                sSQLQuery &= " ,ISNULL(MB.ID,0) AS TopMostMasterBatchID "
                sSQLQuery &= " ,ISNULL(MB.Notes,'') AS TopMostMasterBatchNotes "  'Just take the Notes for Time being. Later some other field tha is more useful!
                sSQLQuery &= " ,ISNULL(MB.BatchNumber,'') AS TopMostMasterBatchNumber "
                sSQLQuery &= " ,[VALLATRO_Formula].Code AS FormulaCode "
                sSQLQuery &= " FROM [VALLATRO_BatchCard] BC"
                ' The top-most master batch is reached through the card's TopMostBatchCardID.
                ' ISNULL turns a missing one into ID 0 and empty text.
                sSQLQuery &= " LEFT JOIN VALLATRO_BatchCard BCTOP ON BCTOP.ID = BC.TopMostBatchCardID "
                sSQLQuery &= " LEFT JOIN VALLATRO_MasterBatch MB ON MB.ID = BCTOP .MasterBatchID "
                sSQLQuery &= " LEFT JOIN [VALLATRO_Formula] ON [VALLATRO_Formula].ID = BC.FormulaID "
                sSQLQuery &= " WHERE BC.ID IN (" & sListOfBatchCardIDs & ")"
                sSQLQuery &= " ORDER BY BC.ID DESC "

                Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)
                Dim isDataSetEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Select Case isDataSetEmpty
                    Case TrueFalseErrorType.enumError
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.enumTrue
                        'No Data Yet!
                    Case TrueFalseErrorType.enumFalse
                        For idx As Long = 0 To dsData.Tables(0).Rows.Count - 1
                            Dim typBCItem As New cls_VALLATRO_BatchCard
                            typBCItem = clsBatchCard.Populate_VALLATRO_BatchCard(dsData, typConnection, idx)
                            'This formulacode is the Strict Version - used for ordering the batches. Otherwise
                            'you could read in mixed products into class...rather than load from database
                            'a second time as I have to do next...was a quick fix.
                            typBCItem.Formula.Code = dsData.Tables(0).Rows(CInt(idx))("FormulaCode").ToString
                            FillBatchCardBuffer.Add(typBCItem.ID, typBCItem)
                        Next
                        bFillDetail = True
                End Select
                If bFillDetail Then


                    ' The second query reads the same cards, this time joined to their product and
                    ' its group parameter row for the flags.
                    sSQLQuery = "SELECT [VALLATRO_BatchCard].* "
                    sSQLQuery &= " ,[Param].FlagField1 "
                    sSQLQuery &= " ,[Param].FlagField2 "
                    sSQLQuery &= " ,[Param].FlagField3 "
                    sSQLQuery &= " ,[Param].FlagField4 "
                    sSQLQuery &= " ,[Product].ProductGroupID  "
                    sSQLQuery &= " ,[Product].QATestInterval  "
                    sSQLQuery &= " ,[Product].Code AS ProductCode  "
                    sSQLQuery &= " ,[Param].Code As ProductGroupCode "


                    sSQLQuery &= " FROM [VALLATRO_BatchCard] "
                    sSQLQuery &= " LEFT JOIN [Product] ON [Product].ID = [VALLATRO_BatchCard].ProductID "
                    sSQLQuery &= " LEFT JOIN [Param] ON [Param].ID = [Product].ProductGroupID "
                    sSQLQuery &= " WHERE [VALLATRO_BatchCard].ID IN (" & sListOfBatchCardIDs & ")"
                    sSQLQuery &= " ORDER BY [VALLATRO_BatchCard].ID DESC "

                    dsData = typConnection.dbcConnector.GetDataSet(sSQLQuery)
                    isDataSetEmpty = typConnection.dbcConnector.DatasetIsEmpty(dsData)
                    Select Case isDataSetEmpty
                        Case TrueFalseErrorType.enumError
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Case TrueFalseErrorType.enumTrue
                            'No Data Yet!
                        Case TrueFalseErrorType.enumFalse
                            ' Matches rows to plan items by ID with a nested scan, stopping the
                            ' inner loop at the first match; items with no row keep their
                            ' defaults.
                            For iOuter As Long = 0 To dsData.Tables(0).Rows.Count - 1
                                For iInner As Long = 0 To alBatchDetails.Count - 1
                                    If alBatchDetails(CInt(iInner)).lBatchCardID = dsData.Tables(0).Rows(CInt(iOuter))("ID") Then
                                        ' The four group flags are read as numbers and any
                                        ' positive value counts as set: FlagField2 finished goods,
                                        ' FlagField3 packaging, FlagField4 pre-pack, FlagField1
                                        ' raw material.
                                        alBatchDetails(CInt(iInner)).bIsFinishedGoods = Val(dsData.Tables(0).Rows(CInt(iOuter))("FlagField2").ToString) > 0
                                        alBatchDetails(CInt(iInner)).bIsPackaging = Val(dsData.Tables(0).Rows(CInt(iOuter))("FlagField3").ToString) > 0
                                        alBatchDetails(CInt(iInner)).bIsPrePack = Val(dsData.Tables(0).Rows(CInt(iOuter))("FlagField4").ToString) > 0
                                        alBatchDetails(CInt(iInner)).bIsRawMaterial = Val(dsData.Tables(0).Rows(CInt(iOuter))("FlagField1").ToString) > 0
                                        alBatchDetails(CInt(iInner)).sBatchNumber = dsData.Tables(0).Rows(CInt(iOuter))("BatchNumber")
                                        alBatchDetails(CInt(iInner)).sProductGroupCode = dsData.Tables(0).Rows(CInt(iOuter))("ProductGroupCode").ToString
                                        ' A product with no group gives empty text here, which
                                        ' Val turns into 0.
                                        alBatchDetails(CInt(iInner)).lProductGroupID = CLng(Val(dsData.Tables(0).Rows(CInt(iOuter))("ProductGroupID").ToString))
                                        alBatchDetails(CInt(iInner)).iQATestInterval = CInt(Val(dsData.Tables(0).Rows(CInt(iOuter))("QATestInterval").ToString))
                                        alBatchDetails(CInt(iInner)).sProductCode = dsData.Tables(0).Rows(CInt(iOuter))("ProductCode")
                                        alBatchDetails(CInt(iInner)).lStatusID = dsData.Tables(0).Rows(CInt(iOuter))("StatusID")
                                        alBatchDetails(CInt(iInner)).dCompletedQty = dsData.Tables(0).Rows(CInt(iOuter))("QtyCompleted")

                                        ' Blend and pre-weigh come from the PRODUCT_GROUP_FORMULA
                                        ' parameter row whose NumField1 equals the group ID, read
                                        ' from its FlagField3 and FlagField2. Only a value of
                                        ' exactly 1 counts as set. Each item costs two parameter
                                        ' lookups.
                                        Dim sIsBlend As String = clsParamVar.GetValue(typConnection, "PRODUCT_GROUP_FORMULA", ReturnTypes.NumField1, alBatchDetails(CInt(iInner)).lProductGroupID, ReturnTypes.FlagField3, False, False)
                                        Dim sIsPreWeigh As String = clsParamVar.GetValue(typConnection, "PRODUCT_GROUP_FORMULA", ReturnTypes.NumField1, alBatchDetails(CInt(iInner)).lProductGroupID, ReturnTypes.FlagField2, False, False)

                                        alBatchDetails(CInt(iInner)).bIsBlend = Val(sIsBlend) = 1
                                        alBatchDetails(CInt(iInner)).bIsPreWeigh = Val(sIsPreWeigh) = 1


                                        Exit For
                                    End If


                                Next

                            Next
                        Case Else

                    End Select


                End If

            Else
                Dim typBCItem As New cls_VALLATRO_BatchCard

                ' With no ID list and no items, the empty buffer is returned.
                If alBatchDetails Is Nothing Then Exit Function


                For idx = 0 To alBatchDetails.Count - 1
                    ' On this path the product flags, product code and status of the items are not
                    ' filled.
                    typBCItem = clsBatchCard.GetVALLATRO_BatchCard(alBatchDetails(idx).lBatchCardID, typConnection, False, False)
                    'Changed in Version 5.9.17 
                    alBatchDetails(idx).sBatchNumber = typBCItem.BatchNumber

                    FillBatchCardBuffer.Add(typBCItem.ID, typBCItem)

                Next


            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Depth-first walk that adds a card before its children. Leaf and parent cards are recorded
    ''' the same way, product group lookups are skipped when bGetIDsOnly is set, and the item list
    ''' is extended in place. iDepth is passed by reference: it is incremented once before a card's
    ''' children are visited and decremented after each childless card is added.
    ''' </summary>
    Private Shared Sub RecurseChildBatchCards(lBatchCardID As Long, bGetIDsOnly As Boolean, ByRef iDepth As Integer, ByRef alBatchDetailsArray As List(Of clsBatchesToPlan), typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typBC As New cls_VALLATRO_BatchCard
            Dim typProd As New cls_Product
            Dim sWhereClause As String
            Dim sSQLQuery As String
            Dim typBCPlanItem As New clsBatchesToPlan
            typBC = clsBatchCard.GetVALLATRO_BatchCard(lBatchCardID, typConnection, False, False)


            If typBC._HasChildren Then
                If Not bGetIDsOnly Then
                    typProd = clsProduct.GetProduct(typConnection, typBC.ProductID, False, True)
                    ' GetProductGroupCode also sets lProductGroupID on the item through ByRef.
                    typBCPlanItem.sProductGroupCode = GetProductGroupCode(typProd.ID, typBCPlanItem.lProductGroupID, typConnection)
                Else
                    typBCPlanItem.sProductGroupCode = ""
                End If
                typBCPlanItem.lBatchCardID = lBatchCardID
                typBCPlanItem.iDepth = iDepth
                typBCPlanItem.sBatchNumber = typBC.BatchNumber
                alBatchDetailsArray.Add(typBCPlanItem)


                ' Children are the cards whose ParentBatchCardID is this card.
                sWhereClause = " WHERE [ParentBatchCardID] = " & typBC.ID
                sSQLQuery = clsBatchCard.GetSQL_VALLATRO_BatchCard(typConnection, sWhereClause)
                Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)

                iDepth += 1
                For idx As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                    RecurseChildBatchCards(dsData.Tables(0).DefaultView(idx).Item("ID"), bGetIDsOnly, iDepth, alBatchDetailsArray, typConnection)
                Next
            Else    'Deepest
                'Basically add this into list to schedule as is it has no children so cannot be parent of another batch and we have reached the top level
                'of the batches that must be scheduled before this batch. No further Batchcard Details have to be pulled into the list as this is the last
                'For byte this batch. We must go back up the recursed call and add to list.
                If Not bGetIDsOnly Then
                    typProd = clsProduct.GetProduct(typConnection, typBC.ProductID, False, True)
                    typBCPlanItem.sProductGroupCode = GetProductGroupCode(typProd.ID, typBCPlanItem.lProductGroupID, typConnection)
                Else
                    typBCPlanItem.sProductGroupCode = ""
                End If
                typBCPlanItem.lBatchCardID = lBatchCardID
                typBCPlanItem.iDepth = iDepth
                typBCPlanItem.sBatchNumber = typBC.BatchNumber
                alBatchDetailsArray.Add(typBCPlanItem)

                iDepth -= 1     'To go back to previous level of recursed BCs.
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub
    ''' <summary>
    ''' Deletes the existing plans of every card not marked do-not-change, after a confirmation when
    ''' bPromptIfExist is set and such plans exist. Example: cards 12, 15 (do-not-change) and 20
    ''' give [BatchCardID] IN (12,20). The header of a found plan is passed out through
    ''' lBatchPlanHeaderID. When every card is do-not-change no delete runs and the default False is
    ''' returned.
    ''' </summary>
    Private Function ClearMasterBatchSchedules(bPromptIfExist As Boolean, typConnection As IConnectionVars, Optional ByRef lBatchPlanHeaderID As Long = 0) As Boolean
        Dim lHeaderID As Long
        Try
            Dim sSQLQuery As String = ""
            Dim sWhereClause As String = ""
            ' Loads the card list on demand. A master batch with no cards counts as nothing to
            ' clear, and the function returns True.
            If _alBatches Is Nothing OrElse _alBatches.Count = 0 Then
                If Me.MasterBatchID = 0 Then Return False
                LoadBatchCardDetailBuffers(typConnection)
                If _alBatches.Count = 0 Then
                    Return True
                End If
            End If
            Dim iCnt As Integer = 0
            sWhereClause &= " [BatchCardID] IN ("

            For idx As Integer = 0 To _alBatches.Count - 1
                If _alBatches(idx).bDoNotChange = False Then
                    If iCnt > 0 Then
                        sWhereClause &= ","
                    End If
                    sWhereClause &= _alBatches(idx).lBatchCardID
                    iCnt += 1
                End If
            Next

            sWhereClause &= ")"


            If bPromptIfExist And iCnt > 0 Then
                Dim iCount As Integer = 0
                ' Looks for an existing plan for these cards; on a match it also reports that
                ' plan's header ID, later reused by CreateBatchPlanHeader.
                If clsBatchCardPlan.ExistVALLATRO_BatchCardPlan(" WHERE " & sWhereClause, typConnection, 0, 0, iCount, lHeaderID, 1) Then
                    ' Answering No leaves the plans in place and returns False, which
                    ' AllocateMasterBatchSchedule treats as canceled without change.
                    If typConnection.chlHandler.MLMsg_Handler("clsMasterBatchPlanning_1", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, {_typMasterBatch.BatchNumber}) = MsgBoxResult.No Then
                        Return False
                    End If
                End If
            End If

            'Read existing schedules and "Unschedule" each one
            If iCnt > 0 Then
                sSQLQuery = clsBatchCardPlan.GetSQL_Delete_VALLATRO_BatchCardPlan(sWhereClause, typConnection)
                ' The result of the delete statement becomes the return value.
                ClearMasterBatchSchedules = typConnection.dbcConnector.ExecSQL(sSQLQuery)

            End If

            ' Written back even when no prompt was made; in that case it is 0, which makes
            ' CreateBatchPlanHeader insert a new header.
            lBatchPlanHeaderID = lHeaderID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try


    End Function

    ''' <summary>
    ''' Public way to remove the plans of the current master batch. It loads the buffers, deletes
    ''' plans through ClearMasterBatchSchedules with an optional prompt, and on success resets the
    ''' cache key so the next call reloads everything.
    ''' </summary>
    Public Function ClearSchedules(bPromptIfExist As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ClearSchedules = False
        Try
            ClearSchedules = LoadBatchCardDetailBuffers(typConnection)
            If ClearSchedules Then
                ClearSchedules = ClearMasterBatchSchedules(bPromptIfExist, typConnection)
            End If

            If ClearSchedules Then
                RefreshBuffers(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Only the key is reset; the dictionaries and _dtvCurrentSchedules keep their contents until
    ''' the next load replaces them.
    ''' </summary>
    Public Sub RefreshBuffers(typConnection As IConnectionVars)
        Try
            'when AllocateBatchSchedule is called, this will check if it has already been processed
            'ie need1 to call AllocateBatchSchedule multiple times. and will not repeat if not needed
            'rather leave in buffer. This is set to 0 refreshes buffers when new call is made.

            _lBufferBatchCardLoadedForMasterBatchID = 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Runs AllocateSubBatches from the earliest start, with an end limit of due date minus the
    ''' lead time. When moving close to the due date and the pass ends more than a day before the
    ''' limit, the start is moved later and the pass is repeated on a reverted buffer. If a repeated
    ''' pass fails, one last pass runs from the previous pass's start with moving switched off. The
    ''' DataView is written to the database only after a successful final pass.
    ''' </summary>
    Private Function ScheduleAllSubBatches(typConnection As IConnectionVars) As Boolean

        Dim bAllocatedOK As Boolean = True

        Try
            Dim bRebuild As Boolean = False
            Dim iPrevDepth As Integer = 0
            Dim dtnEndDate As Date?
            Dim dtnStartDate As Date?
            Dim dtActualEndDate As Date
            Dim dtActualStartDate As Date

            Dim bDoMoveCloseToDueDate As Boolean = Me.ScheduleCloseToDueDate(typConnection)
            Dim dtActualStartTime As Date
            ' The first pass starts at midnight of the earliest start date.
            dtActualStartTime = Me.DatePossibleStart.Value.Date  'Set the first time when Start Time is ASAP.
            If Me.DateSalesOrderDue.HasValue Then

                GetTopLevelFinishedProductSalesLeadTime(typConnection)
                ' Example: due day 20 with a 3-day lead time gives an end limit of day 17. Without
                ' a due date the limit stays empty and is never checked.
                dtnEndDate = Me.DateSalesOrderDue.Value.AddDays(Me._iFGSalesOrderLeadTime * -1)
            End If


            Do While bAllocatedOK

                'Start of Actions per Cycle
                If bRebuild Then
                    'Need to revert the Buffer to remove the Schedules that were a partial schedule - incomplete

                    If _dtvCurrentSchedules Is Nothing Then ClearMasterBatchSchedules(False, typConnection)

                    ' Removes the plans the previous pass added to the view, so each retry starts
                    ' from the stored plans only.
                    clsPlanningCommon.RevertBufferCurrentSchedules(_dtvCurrentSchedules, True, typConnection, 0)

                End If

                ' The actual end (last block start) and actual first start come back through
                ' ByRef.
                bAllocatedOK = AllocateSubBatches(dtActualStartTime, dtnEndDate, dtActualEndDate, dtActualStartDate, typConnection)


                If bAllocatedOK And bDoMoveCloseToDueDate Then
                    'We can keep searching of an earlier schedule to match the due date
                    Dim tsBetween As TimeSpan = Me.DateSalesOrderDue.Value.Subtract(dtActualEndDate)


                    ' The gap is measured to the end limit, not to the raw due date computed just
                    ' above.
                    tsBetween = dtnEndDate.Value.Subtract(dtActualEndDate)
                    'in this case dtnEndDate will be The ReadyByDate minus Advanced Days
                    dtnStartDate = dtActualStartTime

                    ' Within one day of the limit the result is kept.
                    If tsBetween.TotalDays > 1.0 Then

                        ' The step is 1 day for gaps up to 30 days; over 30 days it is 7, because
                        ' the gap always exceeds 7 there. Both checks give the same 7.
                        Dim iStepBackDays As Integer = 1
                        If tsBetween.TotalDays > 60 Then
                            iStepBackDays = Math.Min(7, tsBetween.TotalDays)
                        End If

                        If tsBetween.TotalDays > 30 Then

                            iStepBackDays = Math.Min(7, tsBetween.TotalDays)

                        End If

                        ' Counts retries only; it is not read elsewhere in this method.
                        iPrevDepth += 1
                        bRebuild = True
                        ' Moves the start later: with a start of day 1 and a 40-day gap, the next
                        ' pass starts on day 8.
                        dtActualStartTime = dtActualStartTime.AddDays(iStepBackDays)

                        ' Messages go back to the initialization snapshot, so only the final
                        ' pass's messages are reported.
                        Me._alErrorMessages.Clear()
                        Me._alErrorMessages.AddRange(_alInitializationMessages)

                    Else
                        Exit Do
                    End If

                ElseIf bDoMoveCloseToDueDate And bRebuild And Not bAllocatedOK Then
                    ' Returns to the start of the last successful pass. The warning lists are
                    ' cleared, and with moving switched off the next successful pass ends the
                    ' loop.
                    dtActualStartTime = dtnStartDate.Value
                    bDoMoveCloseToDueDate = False

                    Me._alErrorMessages.Clear()
                    Me._alErrorMessages.AddRange(_alInitializationMessages)

                    _gllProcedureWarn.Clear()
                    _gllFormulaWarn.Clear()
                    _gllWarn_NoPreferredShift_WCWarn.Clear()
                    _gllUnavailableDateWarn.Clear()
                    _gllWarn_WCFixedCapacityWarn.Clear()
                    _gltypWarn_WCFixedCapacityCannotFitShiftWarn.Clear()

                    ' bRebuild is still True, so the partial plans are reverted before this final
                    ' attempt.
                    bAllocatedOK = True 'Try a new BatchCard Plan to cycle through....probably a different machine where we 
                    'can get a better fit.

                ElseIf bAllocatedOK Then
                    ' A successful pass without moving to the due date ends the loop.
                    Exit Do
                Else
                    ' A failure on the first pass, or on the final retry, ends the loop with
                    ' False.
                    Exit Do
                End If

            Loop

            'Only Write the Buffer array when we have actually all our data

            If bAllocatedOK Then
                ' All plans built in memory are written here in one step; failed passes never
                ' reach the database.
                clsPlanningCommon.WriteOutBufferCurrentSchedules(_dtvCurrentSchedules, typConnection, Nothing, 0, False)
                _dtActualStartDate = dtActualStartDate

            End If
            ' The progress controls are hidden whether the run succeeded or not.
            If _prgProgressBar IsNot Nothing Then
                _prgProgressBar.Visible = False
                If _lblProgress IsNot Nothing Then
                    _lblProgress.Visible = False
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bAllocatedOK


    End Function

    ''' <summary>
    ''' Takes the advance days of the first card at depth 1 that is finished goods as the lead time,
    ''' and stops there. Without such a card the field is left as it was.
    ''' </summary>
    Private Sub GetTopLevelFinishedProductSalesLeadTime(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try

            For idx As Integer = 0 To _alBatches.Count - 1

                If _alBatches(idx).iDepth = 1 AndAlso _alBatches(idx).bIsFinishedGoods Then

                    _iFGSalesOrderLeadTime = _typAdvance.GetAdvanceDays(_alBatches(idx), typConnection)

                    Exit Sub
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Sums the outstanding quantity (Quantity minus QtyCompleted) of all cards at the given depth
    ''' with the given product; over-completed cards add nothing. Example: 100 with 30 done and 50
    ''' with 60 done give 70.
    ''' </summary>
    Private Function GetTotalQtyThisProduct(iThisDepth As Integer, lProductID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Decimal
        GetTotalQtyThisProduct = 0
        Try

            For idx As Integer = 0 To _alBatches.Count - 1

                If iThisDepth = _alBatches(idx).iDepth AndAlso _sdBuffer_BatchCard(_alBatches(idx).lBatchCardID).ProductID = lProductID Then
                    Dim typBC = _sdBuffer_BatchCard(_alBatches(idx).lBatchCardID)
                    If typBC.QtyCompleted < typBC.Quantity Then
                        GetTotalQtyThisProduct += typBC.Quantity - typBC.QtyCompleted
                    End If
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function
    ''' <summary>
    ''' Plans one pass over all cards. Depths go from the deepest to 1, and within a depth the cards
    ''' follow list order. Each card gets advance days from the previous card and is checked against
    ''' the end limit before and after planning. It is then planned by a new clsBatchPlanning whose
    ''' start dates come from the consecutive flag or ControlScheduleDates. The first failure stops
    ''' the pass. Dates and buffers produced by each card feed into the next.
    ''' </summary>
    Private Function AllocateSubBatches(dStartDate As Date,
                                        dEndDate As Date?,
                                        ByRef dActualEndDate As Date,
                                        ByRef dActualStartDate As Date,
                                        typConnection As IConnectionVars) As Boolean

        AllocateSubBatches = True

        Try
            ' With no cards the maximum depth is 0, the depth loop does not run and the pass
            ' returns True.
            Dim iMaxDepth As Integer = GetMaximumBatchCardDepth(typConnection)
            Dim iPrevDepth As Integer
            Dim dtnStartDate As Date?
            Dim dtnShiftEndDate As Date? 'Sales Order Due date if there is one.
            Dim iAdvanceDays As Integer = 0
            Dim iLastAdvancedDays As Integer
            Dim bNewProduct As Boolean
            Dim tsDateDiff As TimeSpan

            Dim lCurrentMasterBatchID As Long
            Dim lCurrentProductID As Long

            Dim bIsNewMasterBatch As Boolean
            Dim bIsNewProduct As Boolean

            Dim dtnActualStartDate As Date?
            Dim dtActualStartTime As Date

            Dim sWarningWhenAdvanceDaysUsed As String = ""

            Dim typPrevBCPlanItem As New clsBatchesToPlan
            Dim dtnPrevEndDate As Date?         'Actual EndDate
            Dim iIncrement As Integer

            ' Before any card is planned, the previous end is the pass start.
            dtnPrevEndDate = dStartDate
            dtActualStartTime = dStartDate
            dtnStartDate = dStartDate.Date


            ' Each pass starts with empty warning lists; planners then merge into them.
            _gllProcedureWarn.Clear()
            _gllFormulaWarn.Clear()
            _gllUnavailableDateWarn.Clear()
            _gllWarn_NoPreferredShift_WCWarn.Clear()
            _gllWarn_WCFixedCapacityWarn.Clear()
            _gltypWarn_WCFixedCapacityCannotFitShiftWarn.Clear()

            If _alBatches.Count > 0 Then
                ' The first card compares its blend and pre-weigh flags with itself.
                typPrevBCPlanItem = _alBatches(0)
            End If

            If _prgProgressBar IsNot Nothing Then
                _prgProgressBar.Value = 0
                _prgProgressBar.Minimum = 0
                ' Every depth walks the whole list, so the total is count times maximum depth.
                ' Above 100 the bar moves in steps of about 1%: 30 cards at 5 depths gives 150,
                ' and 150/100 rounds to a step of 2.
                _prgProgressBar.Maximum = _alBatches.Count * iMaxDepth
                _prgProgressBar.Visible = True
                _prgProgressBar.Invalidate()
                _prgProgressBar.Update()
                If _prgProgressBar.Maximum <= 100 Then iIncrement = 1 Else iIncrement = _prgProgressBar.Maximum / 100
                If Not _lblProgress Is Nothing Then
                    If Not _lblProgress.Visible Then
                        _lblProgress.Visible = True
                        _lblProgress.Text = "Scheduling..."
                        _lblProgress.Invalidate()
                        _lblProgress.Update()
                    End If
                End If
            End If

            For iDepth As Integer = iMaxDepth To 1 Step -1 'Highest Number First.

                bNewProduct = True

                For idx As Integer = 0 To _alBatches.Count - 1 'Ordered by iDepth DESC


                    If _alBatches(idx).iDepth = iDepth Then 'So Starting with the most complex, First product made, we have the root which will be a finished good...

                        If Not (_prgProgressBar Is Nothing) Then

                            ' Position in the combined walk: card index 4 at depth 3 of 5 with 30
                            ' cards gives 4 + 2 × 30 = 64.
                            Dim iProgressValue As Integer = idx + (iMaxDepth - iDepth) * _alBatches.Count
                            If iProgressValue Mod iIncrement = 0 Then
                                _prgProgressBar.Value = iProgressValue
                                _prgProgressBar.Invalidate()
                                _prgProgressBar.Update()
                            End If
                        End If
                        ' The current master batch and product carry over from one depth to the
                        ' next, so the first card of a depth is compared with the last card of the
                        ' depth before.
                        bIsNewMasterBatch = (lCurrentMasterBatchID <> _sdBuffer_BatchCard(_alBatches(idx).lBatchCardID).MasterBatchID)
                        bIsNewProduct = lCurrentProductID <> _sdBuffer_BatchCard(_alBatches(idx).lBatchCardID).ProductID
                        lCurrentMasterBatchID = _sdBuffer_BatchCard(_alBatches(idx).lBatchCardID).MasterBatchID
                        lCurrentProductID = _sdBuffer_BatchCard(_alBatches(idx).lBatchCardID).ProductID
                        ' Advance days are applied to the first card of every depth except the
                        ' deepest, and to any card from a new master batch. The rules: a
                        ' single-level tree gives 1 day; blend into blend or pre-weigh into
                        ' pre-weigh gives 0; otherwise the previous card's days are used. Every
                        ' other card gets 0.
                        If (bNewProduct And iDepth <> iMaxDepth) Or bIsNewMasterBatch Then
                            'OK so first batch has 0 advance days and batch is some Input Raw Material Allocation Batch

                            If iMaxDepth = 1 Then
                                iAdvanceDays = 1
                            ElseIf typPrevBCPlanItem.bIsBlend And _alBatches(idx).bIsBlend Then
                                iAdvanceDays = 0
                                If Me.GenerateINFOMessages And Me.IsFlagSet(eBatchSchedulingFlags.ScheduleConsecutively, typConnection) Then
                                    Me.ErrorsEncountered.Add(String.Format("INFO: No advance days. Blend into Blend") & vbNewLine)
                                End If
                            ElseIf typPrevBCPlanItem.bIsPreWeigh And _alBatches(idx).bIsPreWeigh Then
                                iAdvanceDays = 0
                                If Me.GenerateINFOMessages And Me.IsFlagSet(eBatchSchedulingFlags.ScheduleConsecutively, typConnection) Then
                                    Me.ErrorsEncountered.Add(String.Format("INFO: No advance days. Pre-Weigh into Pre-Weigh") & vbNewLine)
                                End If
                            Else
                                iAdvanceDays = iLastAdvancedDays
                                ' Adds the message prepared for the previous card; it is Nothing
                                ' unless that card had advance days under consecutive scheduling.
                                If Me.GenerateINFOMessages And sWarningWhenAdvanceDaysUsed IsNot Nothing Then Me.ErrorsEncountered.Add(sWarningWhenAdvanceDaysUsed)
                            End If

                            ' Starts from the shift in which the previous card's last block
                            ' started.
                            If dtnShiftEndDate.HasValue Then
                                dtnStartDate = dtnShiftEndDate
                            End If
                        Else

                            iAdvanceDays = 0

                        End If


                        Dim dSchedule As clsBatchPlanning

                        ' Fails before planning when the previous end plus the advance days is
                        ' already past the limit. Example: limit day 17, previous end day 15 at
                        ' 14:00, 3 advance days gives day 18 at 14:00, which is negative and
                        ' fails.
                        If dEndDate.HasValue And dtnPrevEndDate.HasValue Then
                            tsDateDiff = dEndDate.Value.Subtract(dtnPrevEndDate.Value.AddDays(iAdvanceDays))

                            If tsDateDiff.TotalDays < 0 Then
                                AllocateSubBatches = False

                                Me._alErrorMessages.Add(String.Format("ERROR: Batch Card ID {0} - {1} not scheduled", Me._alBatches(idx).lBatchCardID, Me._alBatches(idx).sBatchNumber) & vbNewLine)
                                Exit For
                            End If
                        End If

                        ' A new planner for each card, given this object's settings, warning
                        ' lists, buffers and current-schedule view.
                        dSchedule = New clsBatchPlanning(eBatchSchedulingContents.BatchSchedule, Me.ScheduleType, typConnection)

                        dSchedule.ScheduleFlags = Me.ScheduleFlags  'Only set for MakeConsecutive and MakeASAP
                        dSchedule.GenerateINFOMessages = Me.GenerateINFOMessages
                        dSchedule.GenerateWARNMessages = Me.GenerateWARNMessages
                        dSchedule._ProcedureWarnings = _gllProcedureWarn
                        dSchedule._FormulaWarnings = _gllFormulaWarn
                        dSchedule._UnavailableDateWarnings = _gllUnavailableDateWarn
                        dSchedule._PreferredShiftWarnings = _gllWarn_NoPreferredShift_WCWarn
                        dSchedule._WorkCentreFixedCapacityWarnings = _gllWarn_WCFixedCapacityWarn
                        dSchedule._WorkCentreFixedCapacityCannotFitShift = _gltypWarn_WCFixedCapacityCannotFitShiftWarn

                        dSchedule._Buffer_Shifts = _sdBuffer_Shift
                        dSchedule._Buffer_BatchCards = _sdBuffer_BatchCard
                        dSchedule._Buffer_Procedures = _sdBuffer_Procedure
                        dSchedule._Buffer_FMWorkCentres = _sdBuffer_FMWorkCentre
                        dSchedule._Buffer_ProcFinProd = _sdBuffer_ProcFinProd
                        dSchedule._Buffer_UnavailableDates = _sdBuffer_UnavailableDate
                        dSchedule._Buffer_CompletionsByShift = _sdBuffer_CompletionsByShift

                        dSchedule._Buffer_WorkCentres = _sdBuffer_WorkCentre
                        dSchedule.CurrentSchedules = _dtvCurrentSchedules

                        'When Scheduling for entire Batch the buffer needs to be reloaded before each FindBatchSchedule

                        dSchedule._UseWriteFileBuffer = True

                        ' Taken from the card buffer's top-most master batch field loaded by
                        ' FillBatchCardBuffer.
                        dSchedule.TopMostMasterBatchID = _sdBuffer_BatchCard(_alBatches(idx).lBatchCardID)._TopMostMasterBatchID
                        dSchedule.DependencyDepth = iDepth
                        dSchedule.BatchCardID = _alBatches(idx).lBatchCardID
                        dSchedule.BatchPlanHeaderID = _lBatchPlanHeaderID  'Use same Plan Header ID

                        ' Consecutive scheduling runs from the previous end plus the advance days.
                        ' Example: previous end day 4 at 16:00 with 2 days gives a possible start
                        ' of day 6 at 16:00, while the shift start moves 2 days from dtnStartDate.
                        ' With no advance days both start at dtnStartDate.
                        If Me.IsFlagSet(eBatchSchedulingFlags.ScheduleConsecutively, typConnection) Then    'In which case the scheduling will occur through the entirety of the Batch

                            dSchedule.DateMustBeReady = dEndDate
                            If iAdvanceDays > 0 Then
                                If dtnPrevEndDate.HasValue Then
                                    dSchedule.DatePossibleStart = dtnPrevEndDate.Value.AddDays(iAdvanceDays)
                                End If
                                If dtnStartDate.HasValue Then
                                    dSchedule.DateShiftCanStart = dtnStartDate.Value.AddDays(iAdvanceDays)
                                End If
                            Else
                                If dtnStartDate.HasValue Then dSchedule.DatePossibleStart = dtnStartDate
                                If dtnStartDate.HasValue Then dSchedule.DateShiftCanStart = dtnStartDate
                            End If
                        ElseIf bIsNewProduct And iPrevDepth <> iDepth Then
                            ControlScheduleDates(dSchedule, bIsNewProduct, dEndDate, dtActualStartTime, typConnection)
                        ElseIf bIsNewProduct Then
                            ' If no earlier card in this run has planned blocks, the current
                            ' start time of the run is used.
                            ControlScheduleDates(dSchedule, bIsNewProduct, dEndDate, dtnActualStartDate.GetValueOrDefault(dtActualStartTime), typConnection)
                        Else
                            ControlScheduleDates(dSchedule, bIsNewProduct, dEndDate, dActualEndDate, typConnection)
                        End If
                        If bIsNewProduct Then
                            ' Set only when the product changes, to the outstanding quantity of
                            ' all cards of that product at this depth.
                            dSchedule.PrepareForQuantity = GetTotalQtyThisProduct(iDepth, _sdBuffer_BatchCard(_alBatches(idx).lBatchCardID).ProductID, typConnection)    'Only Required when IsConsecutive Setting is set.
                        End If


                        ' On success the messages and warnings are merged. When blocks were
                        ' planned, the last block start becomes the actual end, the first start of
                        ' the pass is kept, and the shift and start time move to this card.
                        If dSchedule.FindBatchSchedule(typConnection, 0D) Then

                            Me.ErrorsEncountered.AddRange(dSchedule.ErrorsEncountered)

                            MergeLists(_gllProcedureWarn, dSchedule._ProcedureWarnings, typConnection)
                            MergeLists(_gllFormulaWarn, dSchedule._FormulaWarnings, typConnection)
                            MergeLists(_gllUnavailableDateWarn, dSchedule._UnavailableDateWarnings, typConnection)
                            MergeLists(_gllWarn_NoPreferredShift_WCWarn, dSchedule._PreferredShiftWarnings, typConnection)
                            MergeLists(_gllWarn_WCFixedCapacityWarn, dSchedule._WorkCentreFixedCapacityWarnings, typConnection)

                            MergeLists(_gltypWarn_WCFixedCapacityCannotFitShiftWarn, dSchedule._WorkCentreFixedCapacityCannotFitShift, typConnection)

                            If dSchedule.PlannedNumberOfBlocks > 0 Then
                                dActualEndDate = dSchedule.PlannedStartDates.Last
                                If Not dtnActualStartDate.HasValue Then dtnActualStartDate = dSchedule.PlannedStartDates.First
                                dtnStartDate = dSchedule.PlannedShiftStart.Last
                                dtActualStartTime = dSchedule.PlannedStartDates.First

                            End If
                        Else
                            ' On failure the planner's messages and warnings are still kept for
                            ' the user, and the pass stops; the outer loop then exits because the
                            ' result is False.
                            AllocateSubBatches = False
                            Me.ErrorsEncountered.AddRange(dSchedule.ErrorsEncountered)

                            MergeLists(_gllProcedureWarn, dSchedule._ProcedureWarnings, typConnection)
                            MergeLists(_gllFormulaWarn, dSchedule._FormulaWarnings, typConnection)
                            MergeLists(_gllUnavailableDateWarn, dSchedule._UnavailableDateWarnings, typConnection)
                            MergeLists(_gllWarn_NoPreferredShift_WCWarn, dSchedule._PreferredShiftWarnings, typConnection)
                            MergeLists(_gllWarn_WCFixedCapacityWarn, dSchedule._WorkCentreFixedCapacityWarnings, typConnection)

                            MergeLists(_gltypWarn_WCFixedCapacityCannotFitShiftWarn, dSchedule._WorkCentreFixedCapacityCannotFitShift, typConnection)

                            Me._alErrorMessages.Add(String.Format("ERROR: Batch Card ID {0} - {1} not scheduled", Me._alBatches(idx).lBatchCardID, Me._alBatches(idx).sBatchNumber) & vbNewLine)
                            Exit For
                        End If

                        ' Only writes a debug line; planning goes on.
                        If dSchedule.PlannedNumberOfBlocks <> dSchedule.PlannedStartDates.Count Then
                            clsCommonFunctions.DebugWriteline("Mismatch!! Critical problem...")

                        End If
                        ' For cards that are not real production, the previous end becomes the
                        ' last block start plus its duration in hours; 10:00 with 6.5 hours gives
                        ' 16:30.
                        If dSchedule.PlannedNumberOfBlocks > 0 Then
                            If Not dSchedule.ScheduleOfRealProduction Then
                                dtnPrevEndDate = dSchedule.PlannedStartDates.Last.AddHours(dSchedule.PlannedDuration.Last)
                                dtnShiftEndDate = dSchedule.PlannedShiftStart.Last 'Might not be the end date of production but the end shift where the last schedule started!
                            End If

                        End If

                        ' Same limit check as before planning, now using the end just computed.
                        If dEndDate.HasValue And dtnPrevEndDate.HasValue And Not dSchedule.ScheduleOfRealProduction Then

                            tsDateDiff = dEndDate.Value.Subtract(dtnPrevEndDate.Value.AddDays(iAdvanceDays))

                            If tsDateDiff.TotalDays < 0 Then 'Change this for Schedule Closer to Sales Order Due Date
                                AllocateSubBatches = False


                                Me._alErrorMessages.Add(String.Format("ERROR: Batch Card ID {0} - {1} not scheduled", Me._alBatches(idx).lBatchCardID, Me._alBatches(idx).sBatchNumber) & vbNewLine)
                                Exit For

                            End If
                        End If

                        bNewProduct = False
                        ' The updated buffers are read back so the next card's planner sees what
                        ' this card used up.
                        _sdBuffer_ProcFinProd = dSchedule._Buffer_ProcFinProd
                        _sdBuffer_CompletionsByShift = dSchedule._Buffer_CompletionsByShift
                        _sdBuffer_UnavailableDate = dSchedule._Buffer_UnavailableDates
                        _sdBuffer_Shift = dSchedule._Buffer_Shifts
                        _sdBuffer_WorkCentre = dSchedule._Buffer_WorkCentres

                        typPrevBCPlanItem = _alBatches(idx)
                        ' This card's advance days become the gap before the next card, with an
                        ' INFO message ready when consecutive scheduling is on.
                        iLastAdvancedDays = _typAdvance.GetAdvanceDays(typPrevBCPlanItem, typConnection)
                        sWarningWhenAdvanceDaysUsed = Nothing

                        If iLastAdvancedDays > 0 And IsFlagSet(eBatchSchedulingFlags.ScheduleConsecutively, typConnection) Then

                            If iLastAdvancedDays = 1 Then
                                sWarningWhenAdvanceDaysUsed = String.Format("INFO: Advancing {0} day due to {1} in Batch {2}, Product {3}", iLastAdvancedDays, _typAdvance.DescribeAdvanceDays(typPrevBCPlanItem, typConnection), _alBatches(idx).sBatchNumber, _alBatches(idx).sProductCode) & vbNewLine
                            Else
                                sWarningWhenAdvanceDaysUsed = String.Format("INFO: Advancing {0} days due to {1} in Batch {2}, Product {3}", iLastAdvancedDays, _typAdvance.DescribeAdvanceDays(typPrevBCPlanItem, typConnection), _alBatches(idx).sBatchNumber, _alBatches(idx).sProductCode) & vbNewLine

                            End If
                        End If


                        iPrevDepth = iDepth

                    End If
                Next
                ' The next depth starts from the end of the last planned card.
                dtnStartDate = dtnPrevEndDate
                If Not AllocateSubBatches Then
                    Exit For
                End If

            Next

            If Not (_prgProgressBar Is Nothing) Then
                _prgProgressBar.Value = _prgProgressBar.Maximum
                _prgProgressBar.Invalidate()
                _prgProgressBar.Update()
            End If


            ' When the last card planned is finished goods, its advance days are added to the
            ' ready date: last block on day 14 plus 2 days gives day 16.
            If typPrevBCPlanItem.bIsFinishedGoods And AllocateSubBatches Then
                Dim iAdvanceDays2 As Integer = _typAdvance.GetAdvanceDays(typPrevBCPlanItem, typConnection)
                If iAdvanceDays2 > 0 Then
                    dActualEndDate = dActualEndDate.AddDays(iAdvanceDays2)
                    If iAdvanceDays2 = 1 Then
                        sWarningWhenAdvanceDaysUsed = String.Format("INFO: Batch Card {0} {1} of {2} day results in the Date ready of {3:D}", typPrevBCPlanItem.sBatchNumber, _typAdvance.DescribeAdvanceDays(typPrevBCPlanItem, typConnection), iAdvanceDays2, dActualEndDate) & vbNewLine
                    Else
                        sWarningWhenAdvanceDaysUsed = String.Format("INFO: Batch Card {0} {1} of {2} days results in the Date ready of {3:D}", typPrevBCPlanItem.sBatchNumber, _typAdvance.DescribeAdvanceDays(typPrevBCPlanItem, typConnection), iAdvanceDays2, dActualEndDate) & vbNewLine

                    End If
                    If Me.GenerateINFOMessages And AllocateSubBatches And sWarningWhenAdvanceDaysUsed IsNot Nothing Then

                        Me._alErrorMessages.Add(sWarningWhenAdvanceDaysUsed)
                    End If
                End If
            End If

            ' The actual start is passed out only on success with at least one planned block.
            If AllocateSubBatches And dtnActualStartDate.HasValue Then
                dActualStartDate = dtnActualStartDate.Value
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception fails the pass, so the caller does not write a partial schedule.
            AllocateSubBatches = False
        End Try

    End Function
    ''' <summary>
    ''' Sets the start dates of a card's planner and its must-be-ready date. On a product change it
    ''' looks in the current plans for rows whose parent is this card and takes the latest of each
    ''' formula's earliest time. Example: formula 7 at day 3 08:00 and day 4 08:00, formula 9 at day
    ''' 5 06:00, gives day 5 06:00. With no such rows, or without a product change, it uses
    ''' dtnStartOfLastBatch.
    ''' </summary>
    Private Sub ControlScheduleDates(ByRef typBCPlan As clsBatchPlanning, bProductHasChanged As Boolean, dEndDate As Date?, dtnStartOfLastBatch As Date, typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Dim dtnInitialEndDateForBatch As Date?

        Try
            Dim sWhereClause As String = ""

            If bProductHasChanged Then

                sWhereClause = " ParentBatchCardID = " & typBCPlan.BatchCardID
                ' RowFilter and Sort change the shared view; both are reset afterwards so the
                ' other users of the view see every row again.
                _dtvCurrentSchedules.RowFilter = sWhereClause
                If _dtvCurrentSchedules.Count > 0 Then
                    _dtvCurrentSchedules.Sort = " FormulaID, BatchDateTime "
                    Dim lPrevFormulaID As Long = 0
                    Dim lNextFormulaID As Long
                    lNextFormulaID = _dtvCurrentSchedules(0)("FormulaID")
                    For iCnt As Integer = 0 To _dtvCurrentSchedules.Count - 1
                        lNextFormulaID = _dtvCurrentSchedules(iCnt)("FormulaID")
                        ' lPrevFormulaID starts at 0, so the first row always counts as a new
                        ' formula.
                        If lNextFormulaID <> lPrevFormulaID Then
                            If dtnInitialEndDateForBatch.HasValue Then
                                If dtnInitialEndDateForBatch < _dtvCurrentSchedules(iCnt)("BatchDateTime") Then
                                    dtnInitialEndDateForBatch = _dtvCurrentSchedules(iCnt)("BatchDateTime")
                                End If
                            Else
                                'Check that the Sort works for all cases - that the largest date is that last in the list we collect off
                                dtnInitialEndDateForBatch = _dtvCurrentSchedules(iCnt)("BatchDateTime")
                            End If
                        End If
                        lPrevFormulaID = lNextFormulaID

                    Next


                    _dtvCurrentSchedules.Sort = ""

                Else
                    dtnInitialEndDateForBatch = dtnStartOfLastBatch


                End If

                _dtvCurrentSchedules.RowFilter = ""


                ' When the view holds any row with an ID of zero or less, the chosen start moves 8
                ' hours later, e.g. day 5 06:00 becomes 14:00.
                sWhereClause = " ID <=0 "
                _dtvCurrentSchedules.RowFilter = sWhereClause


                If _dtvCurrentSchedules.Count > 0 Then
                    dtnInitialEndDateForBatch = dtnInitialEndDateForBatch.Value.AddHours(8)
                End If
                _dtvCurrentSchedules.RowFilter = ""


                ' The possible start and the shift start get the same value.
                typBCPlan.DatePossibleStart = dtnInitialEndDateForBatch.Value
                typBCPlan.DateShiftCanStart = dtnInitialEndDateForBatch.Value
            Else
                dtnInitialEndDateForBatch = dtnStartOfLastBatch

                typBCPlan.DatePossibleStart = dtnInitialEndDateForBatch.Value
                typBCPlan.DateShiftCanStart = dtnInitialEndDateForBatch.Value
            End If
            ' Set on every path, including an empty limit when there is no due date.
            typBCPlan.DateMustBeReady = dEndDate
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub
    ''' <summary>
    ''' Returns a product's group code in the current language and sets lProductGroupID through
    ''' ByRef. When the product is not found, the code is empty and the ID is left unchanged.
    ''' </summary>
    Public Shared Function GetProductGroupCode(lProductID As Long, ByRef lProductGroupID As Long, typConnection As IConnectionVars) As String
        GetProductGroupCode = ""
        Try
            Dim sSQLQuery As String = ""
            sSQLQuery = " SELECT "
            sSQLQuery &= "  [Product].[ID] "
            sSQLQuery &= ", [Product].[ProductGroupID] "
            ' The code and description come from the multilingual columns, joined to the current
            ' language ID.
            sSQLQuery &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_Group", "P_Group_ML", "ProductGroupCode")
            sSQLQuery &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_Group", "P_Group_ML", "ProductGroupDesc")

            sSQLQuery &= " FROM [Product] "
            sSQLQuery &= " LEFT JOIN Param AS P_Group ON P_Group.ID = Product.ProductGroupID "
            sSQLQuery &= " LEFT JOIN Param_ML AS P_Group_ML ON (P_Group_ML.ParamID = P_Group.ID "
            sSQLQuery &= " AND P_Group_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"

            sSQLQuery &= " WHERE Product.ID = " & lProductID.ToString

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)

            Dim isDataSetEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsData)
            Select Case isDataSetEmpty
                Case TrueFalseErrorType.enumError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.enumTrue
                    'No Data Yet!
                Case TrueFalseErrorType.enumFalse
                    GetProductGroupCode = dsData.Tables(0).DefaultView(0).Item("ProductGroupCode").ToString
                    lProductGroupID = CLng(Val(dsData.Tables(0).DefaultView(0).Item("ProductGroupID").ToString))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function


    ''' <summary>
    ''' Returns the highest iDepth in the card list, or 0 when the list is empty.
    ''' </summary>
    Private Function GetMaximumBatchCardDepth(typConnection As IConnectionVars) As Integer
        GetMaximumBatchCardDepth = 0
        Try
            For idx As Integer = 0 To _alBatches.Count - 1
                If _alBatches(idx).iDepth > GetMaximumBatchCardDepth Then
                    GetMaximumBatchCardDepth = _alBatches(idx).iDepth
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Appends every right-hand ID that is not already on the left. When both arguments are the
    ''' same list, every item is already present and nothing is added.
    ''' </summary>
    Private Sub MergeLists(ByRef gllLHSList As List(Of Long), ByRef gllRHSList As List(Of Long), typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            For Each lRHSItem As Long In gllRHSList
                If Not gllLHSList.Contains(lRHSItem) Then gllLHSList.Add(lRHSItem)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
    ''' <summary>
    ''' Same merge for work-centre shift entries; Contains uses the type's Equals to decide what
    ''' counts as a duplicate.
    ''' </summary>
    Private Sub MergeLists(ByRef gllLHSList As List(Of clsPlanningCommon.clsWCShift), ByRef gllRHSList As List(Of clsPlanningCommon.clsWCShift), typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            For Each lRHSItem As clsPlanningCommon.clsWCShift In gllRHSList
                If Not gllLHSList.Contains(lRHSItem) Then gllLHSList.Add(lRHSItem)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
    ''' <summary>
    ''' Shows the plans of every card of the current master batch in the grid. It reuses the cached
    ''' card list when it is loaded for this ID, and otherwise fetches the IDs only. An ID of 0, or
    ''' a master batch without cards, shows an empty grid through WHERE 0=1. It returns False only
    ''' when no master batch is set or the list is missing.
    ''' </summary>
    Public Function LoadSchedulesToGrid(ByRef grdToLoad As LANTAVIAGrid.XtraDBGrid, typConnection As IConnectionVars) As Boolean

        LoadSchedulesToGrid = False 'No Workcentres
        Try
            InitializeGrid(grdToLoad, typConnection)
            If _lMasterBatchID = 0 Then
                ListScheduleInGrid(grdToLoad, "WHERE 0=1", typConnection)
                Return False
            Else

                Dim gllBatches As New List(Of clsBatchesToPlan)
                Dim sWhereClause As String = ""
                If _lBufferBatchCardLoadedForMasterBatchID <> Me.MasterBatchID Then
                    gllBatches = FillListOfAllBatches(Me.MasterBatchID, typConnection, True)

                Else
                    gllBatches = _alBatches
                End If
                If gllBatches Is Nothing Then Exit Function

                sWhereClause = "WHERE BatchCardID IN ("
                For iCnt As Integer = 0 To gllBatches.Count - 1
                    If iCnt > 0 Then sWhereClause &= ","
                    sWhereClause &= gllBatches(iCnt).lBatchCardID.ToString
                Next
                sWhereClause &= ")"
                If gllBatches.Count = 0 Then
                    sWhereClause = " WHERE 0=1 "
                End If
                ListScheduleInGrid(grdToLoad, sWhereClause, typConnection)

                LoadSchedulesToGrid = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Shared form of LoadSchedulesToGrid that always fetches the card list for the given ID. It
    ''' returns True unless the ID is 0, even when the list is empty.
    ''' </summary>
    Public Shared Function LoadMasterBatchScheduleToGrid(lMasterBatchID As Long, ByRef grdToLoad As LANTAVIAGrid.XtraDBGrid, typConnection As IConnectionVars) As Boolean

        LoadMasterBatchScheduleToGrid = True
        Try
            InitializeGrid(grdToLoad, typConnection)
            If lMasterBatchID = 0 Then
                ListScheduleInGrid(grdToLoad, "WHERE 0=1", typConnection)
                Return False
            Else

                Dim gllBatches As New List(Of clsBatchesToPlan)
                Dim sWhereClause As String = ""
                gllBatches = FillListOfAllBatches(lMasterBatchID, typConnection, True)

                sWhereClause = "WHERE BatchCardID IN ("
                For iCnt As Integer = 0 To gllBatches.Count - 1
                    If iCnt > 0 Then sWhereClause &= ","
                    sWhereClause &= gllBatches(iCnt).lBatchCardID.ToString
                Next
                sWhereClause &= ")"
                If gllBatches.Count = 0 Then
                    sWhereClause = " WHERE 0=1 "
                End If
                ListScheduleInGrid(grdToLoad, sWhereClause, typConnection)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Applies the grdPlanBatchCards layout to the grid before any data is loaded.
    ''' </summary>
    Private Shared Sub InitializeGrid(ByRef grdToInit As LANTAVIAGrid.XtraDBGrid, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            grdToInit.BeginUpdate()

            grdToInit.InitialiseGrid("grdPlanBatchCards", typConnection.dbcConnector, typConnection.chlHandler)
            grdToInit.EndUpdate()
            grdToInit.SelectFullRow = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
    ''' <summary>
    ''' Puts the WHERE clause into the grid's %WhereClause% SQL variable and refreshes it; always
    ''' returns True.
    ''' </summary>
    Private Shared Function ListScheduleInGrid(ByRef grdToFill As LANTAVIAGrid.XtraDBGrid, sWhereClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Try
            grdToFill.BeginUpdate()
            grdToFill.SQLVariables("%WhereClause%") = sWhereClause
            grdToFill.RefreshData(False)
            grdToFill.EndUpdate()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return True
    End Function


    ''' <summary>
    ''' Loads existing plans into _dtvCurrentSchedules once, or again when forced. The window runs
    ''' from the day before the earliest start to 10 days after the due date, or to one year after
    ''' the start without one. Example: start day 5 and due day 20 give day 4 to day 30. Without an
    ''' earliest start nothing loads.
    ''' </summary>
    Private Sub LoadBufferCurrentSchedules(typConnection As IConnectionVars, Optional ByVal bForceReload As Boolean = False)

        Try


            If _dtvCurrentSchedules Is Nothing Or bForceReload Then
                Dim sSubQueryWhereClause As String = ""
                Dim sSQLQuery As String = ""
                If Me.DatePossibleStart.HasValue = False Then Exit Sub

                sSubQueryWhereClause = " WHERE [ShiftStartDate] >= " & typConnection.dbcConnector.Date2SQL(Me.DatePossibleStart.Value.Date.AddDays(-1))

                If Me.DateSalesOrderDue.HasValue Then
                    sSubQueryWhereClause &= " AND [ShiftStartDate] <= " & typConnection.dbcConnector.Date2SQL(Me.DateSalesOrderDue.Value.Date.AddDays(10))
                Else
                    sSubQueryWhereClause &= " AND [ShiftStartDate] <= " & typConnection.dbcConnector.Date2SQL(Me.DatePossibleStart.Value.Date.AddYears(1))
                End If
                ' Filled by LockDownWorkCentres, so the view then holds only plans on the locked
                ' work centres; an empty list loads every work centre.
                If _glWorkCentresID.Count > 0 Then
                    Dim enumWorkCentres As String = String.Empty
                    For Each iWCID In _glWorkCentresID
                        If enumWorkCentres <> "" Then
                            enumWorkCentres &= ","
                        End If
                        enumWorkCentres &= iWCID.ToString
                    Next
                    sSubQueryWhereClause &= " AND [WorkCentreID] IN (" & enumWorkCentres & ") "
                End If


                ' Rows are ordered by work centre, shift date, shift and time, so the per-card
                ' planners see each work centre's plans in time order.
                sSubQueryWhereClause &= " ORDER BY WorkCentreID,ShiftStartDate, ShiftID, BatchDateTime"

                sSQLQuery = clsBatchCardPlan.GetSQL_VALLATRO_BatchCardPlan(typConnection, sSubQueryWhereClause, 0)


                _dtvCurrentSchedules = typConnection.dbcConnector.GetDataView(sSQLQuery)
                clsCommonFunctions.DebugWriteline(String.Format("Master Batch Loaded {0} Plans : {1}", _dtvCurrentSchedules.Table.Rows.Count, sSubQueryWhereClause))

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)


        End Try
    End Sub

    ''' <summary>
    ''' One card in a planning run. FillListOfAllBatches or the recursion set the ID, depth and
    ''' batch number. FillBatchCardBuffer adds product flags, codes, status and completed quantity.
    ''' CheckStatusOfBatchCards sets bDoNotChange.
    ''' </summary>
    Public Class clsBatchesToPlan

        Public lBatchCardID As Long
        Public sProductGroupCode As String
        Public lProductGroupID As Long
        Public iQATestInterval As Integer
        Public bIsRawMaterial As Boolean
        Public bIsPackaging As Boolean
        Public bIsFinishedGoods As Boolean
        Public bIsPrePack As Boolean

        Public bIsBlend As Boolean
        Public bIsPreWeigh As Boolean

        Public sBatchNumber As String
        Public sProductCode As String
        ''' <summary>
        ''' Dependency level; AllocateSubBatches plans the highest depth first and depth 1 last.
        ''' </summary>
        Public iDepth As Integer
        Public lStatusID As Long
        Public dCompletedQty As Decimal
        ''' <summary>
        ''' When True the card's existing plans are not deleted by ClearMasterBatchSchedules.
        ''' </summary>
        Public bDoNotChange As Boolean

        Public Sub New()

        End Sub
    End Class
    ''' <summary>
    ''' Tests one flag in the current ScheduleFlags through clsPlanningCommon, and returns False if
    ''' that check throws.
    ''' </summary>
    Private Function IsFlagSet(eFlagToCheck As eBatchSchedulingFlags, typConnection As IConnectionVars) As Boolean
        Try
            Return clsPlanningCommon.IsFlagSet(ScheduleFlags, eFlagToCheck, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return False

    End Function
End Class
